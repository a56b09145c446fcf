' Holds the Fills window settings and persists them through ConfigUtil, reading from and writing
' to an XML node passed in by the caller. Through IConfigurable it reports the Windows.Fills
' category, with no property filtered or disabled. ShowFilterBar is the one setting that depends
' on the user. It keeps a three-state value so that users in the all-accounts role see the bar
' unless they turn it off.
Imports System.ComponentModel
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.Configuration


Namespace Settings

    <Configurable("Fills Settings")> _
    Public Class FillsSettings
        Implements ISettings
        Implements IConfigurable

        ''' <summary>
        ''' Nothing means no explicit choice, so ShowFilterBar falls back on the user's role; a
        ''' stored True or False is a choice that overrides the role.
        ''' </summary>
        Private mblnShowFilterBar As New Boolean?

        <PropertyConfig("Highlight Changes", "<h4>Highlight changes</h4><hr>" & _
                        "<p>Temporarily highlight changes as they occur in the order book window.</p>"), DefaultValue(False)>
        Public Property HighlightChanges As Boolean

        <PropertyConfig("Show Filter Bar", "<h4>Show Filter Bar</h4><hr>" & _
                "<p>Displays an additional filter tool strip helpful for narrowing the number of orders " & _
                "displayed.</p>"), DefaultValue(False)>
        Public Property ShowFilterBar As Boolean
            Get
                ' True when an explicit True is stored, or when nothing is stored and the user is
                ' in the all-accounts role. The role is checked on every read, so with no stored
                ' choice the result follows the current user.
                If (mblnShowFilterBar.HasValue AndAlso mblnShowFilterBar.Value) OrElse _
                  (Not mblnShowFilterBar.HasValue _
                   AndAlso GlobalCore.Host.UserData.InRoleAllAccounts) Then Return True
                Return False
            End Get
            Set(ByVal Value As Boolean)
                ' For a role user, turning the bar on clears the stored choice instead of storing
                ' True, since the role already yields True; turning it off stores False. Example:
                ' a role user sets False and get returns False; they then set True, the field
                ' becomes Nothing, and get returns True. A user outside the role has True or False
                ' stored as given.
                If Value AndAlso _
                    GlobalCore.Host.UserData.InRoleAllAccounts Then
                    mblnShowFilterBar = Nothing
                Else
                    mblnShowFilterBar = Value
                End If

            End Set
        End Property

        <DefaultValue(4), PropertyConfig("Average Price Precision", "Average Price Precision. This is the number of additional decimal places to show on an average price.")> _
        Public Property AveragePricePrecision As Int32 = 4

        ''' <summary>
        ''' Restores the configurable properties from poNode through ConfigUtil; poNode may be
        ''' omitted, in which case it is Nothing.
        ''' </summary>
        Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements ISettings.LoadSettings
            ConfigUtil.RestoreConfigSettings(Me, poNode, False, ConfigContext.Default)
        End Sub

        Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
            ConfigUtil.SaveConfigSettings(Me, poNode, False, False, ConfigContext.Default, True)
        End Sub

#Region " IConfigurable Properties "


        ReadOnly Property Category() As String Implements IConfigurable.Category
            Get
                Return "Windows.Fills"
            End Get
        End Property

        Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function

        Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function

        Private mConfigID As String = Guid.NewGuid.ToString
        ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return mConfigID
            End Get
        End Property

        ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "Fills"
            End Get
        End Property

#End Region

    End Class

End Namespace
