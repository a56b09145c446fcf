' Holds the order-book window settings and the free-text list of order tags, persisted as XML
' attributes through GetAttribute and SaveAttribute. SaveSettings writes only values that differ
' from their defaults, and LoadSettings falls back to those defaults. ShowFilterBar is backed by a
' nullable flag, so an unset choice follows the user's all-accounts role. GetOrderTagList turns
' the stored tag text into a cleaned, de-duplicated list for pickers.
Imports DALLEDEX.APIPlus
Imports System.Text.RegularExpressions
Imports System.Xml
Imports DALLEDEX.T4Grid.Configuration

Namespace Settings

    <DALLEDEX.T4Grid.Configuration.Configurable("Order Book Settings")> _
    Public Class OrderbookSettings : Implements ISettings, IConfigurable

#Region "Members"
        ''' <summary>
        ''' Nothing means no explicit choice, so ShowFilterBar follows the all-accounts role; True
        ''' or False is an explicit choice that overrides the role.
        ''' </summary>
        Private mblnShowFilterBar As Boolean? = Nothing
        Private mConfigID As String = Guid.NewGuid.ToString
#End Region

#Region "Constructors & Initialization"
        Public Sub New()
        End Sub

#End Region

#Region "Properties"

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Highlight Changes", "<h4>Highlight changes</h4><hr><p>Temporarily highlight changes as they occur in the order book window.</p>")> _
        Public Property HighlightChanges() As Boolean = False

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Shade Finished", "<h4>Shade Finished</h4><hr><p>Orders that are finished, meaning they can no longer be manipulated, are displayed in gray so they don't stand out compared to orders that are still active.</p>")> _
        Public Property ShadeFinished() As Boolean = False

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Show Pull All", "<h4>Show Pull All</h4><hr><p>Displays a Pull All button on order book views that contain active orders.</p>")> _
        Public Property ShowPullAll() As Boolean = True

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Show Filter Bar", "<h4>Show Filter Bar</h4><hr><p>Displays an additional filter tool strip helpful for narrowing the number of orders displayed.</p>")> _
        Public Property ShowFilterBar() As Boolean
            Get
                ' An explicit False wins over the role: unset with the role returns True, while a
                ' stored False with the role returns False.
                If (mblnShowFilterBar.HasValue AndAlso mblnShowFilterBar.Value) OrElse _
                    Not mblnShowFilterBar.HasValue AndAlso GlobalCore.Host.UserData.InRoleAllAccounts Then
                    Return True
                End If
                Return False
            End Get
            Set(ByVal value As Boolean)
                ' While the stored value is True and the user is in the all-accounts role, assigning
                ' True clears it to Nothing. The getter then returns True from the role. In
                ' all other cases the assigned value is stored explicitly.
                If value AndAlso mblnShowFilterBar.HasValue AndAlso mblnShowFilterBar.Value AndAlso GlobalCore.Host.UserData.InRoleAllAccounts Then
                    mblnShowFilterBar = Nothing
                Else
                    mblnShowFilterBar = value
                End If
            End Set
        End Property

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Order Tags", "<h4>Order Tags</h4><hr><p>Preconfigured list of order tags that are made available to the order ticket and order book for quick revision.</p>", CustomEditor:="OrderTagEditor")> _
        Public Property OrderTags() As String = ""

#End Region

#Region "Functions & Subs"

        ''' <summary>
        ''' Line breaks become ";". Quotes, apostrophes, "&lt;", "&gt;" and "&amp;" are removed,
        ''' runs of spaces shrink to one, and a single space on either side of ";" is dropped. Blank
        ''' items and exact, case-sensitive repeats are skipped, and " " is inserted first. Example:
        ''' "Alpha ;  Beta" CRLF "Alpha" becomes "Alpha;Beta;Alpha" and yields {" ", "Alpha",
        ''' "Beta"}.
        ''' </summary>
        Public Function GetOrderTagList() As List(Of String)
            Dim rslt As New List(Of String)

            Dim strrep As String = OrderTags
            strrep = strrep.Replace(vbCrLf, ";")
            strrep = strrep.Replace(Chr(34), "")
            strrep = strrep.Replace("'", "")
            strrep = strrep.Replace("<", "")
            strrep = strrep.Replace(">", "")
            strrep = strrep.Replace("&", "")
            strrep = Regex.Replace(strrep, " {2,}", " ")
            strrep = strrep.Replace("; ", ";")
            strrep = strrep.Replace(" ;", ";")
            Dim items As String() = Split(strrep, ";")
            Dim checklist As New HashSet(Of String)
            If items.Length > 0 Then
                For Each s In items
                    If checklist.Contains(s) = False AndAlso Not String.IsNullOrWhiteSpace(s) Then
                        checklist.Add(s)
                        rslt.Add(s)
                    End If
                Next
                rslt.Insert(0, " ")
                Return rslt
            Else
                Return Nothing
            End If
        End Function

        '   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##
        '   Name:   LoadSettings
        '   Desc:   Loads the desired settings from the given node.
        '   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##
        Public Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing) Implements ISettings.LoadSettings

            ' This method has no Try, so a value CBool cannot convert throws to the caller and the
            ' later settings are not read.
            HighlightChanges = CBool(GetAttribute(poNode, "HC", CStr(False)))
            ShadeFinished = CBool(GetAttribute(poNode, "SF", CStr(False)))
            ' "SFB" takes precedence. Only "1" turns the filter bar on; any other non-blank value
            ' leaves ShowFilterBar as it was. "SFBBOOL" is consulted only when "SFB" is missing or
            ' blank.
            Dim str As String = GetAttribute(poNode, "SFB", "")
            If Not String.IsNullOrWhiteSpace(str) Then
                If str = "1" Then
                    ShowFilterBar = True
                End If
            Else
                Dim strbool As String = GetAttribute(poNode, "SFBBOOL", "")
                If String.IsNullOrWhiteSpace(strbool) Then
                    ' Assigning False stores an explicit False, so after loading a node with
                    ' neither attribute the bar is off even for users in the all-accounts role.
                    ShowFilterBar = False
                Else
                    ShowFilterBar = CBool(strbool)
                End If
            End If
            ShowPullAll = CBool(GetAttribute(poNode, "SPA", CStr(True)))
            OrderTags = GetAttribute(poNode, "TAGS", "")
        End Sub

        '       ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##
        '       Name:   SaveSettings
        '       Desc:   Saves the settings that differ from the defaults to the given node.
        '       ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##   ##
        Public Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
            If HighlightChanges Then
                SaveAttribute(poNode, "HC", CStr(HighlightChanges))
            End If
            If ShadeFinished <> False Then
                SaveAttribute(poNode, "SF", CStr(ShadeFinished))
            End If
            ' The getter's effective value is saved, so a True that came only from the role
            ' becomes explicit on the next load. False is never written; it comes back through the
            ' missing-attribute branch of LoadSettings.
            If ShowFilterBar Then SaveAttribute(poNode, "SFBBOOL", CStr(ShowFilterBar))
            If ShowPullAll = False Then
                SaveAttribute(poNode, "SPA", CStr(ShowPullAll))
            End If
            ' Whitespace-only tag text is not saved, but non-blank text is saved untrimmed.
            If OrderTags.Trim.Equals("") = False Then
                SaveAttribute(poNode, "TAGS", OrderTags)
            End If
        End Sub

#End Region

#Region "IConfigurable"

        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Windows.Order Book"
            End Get
        End Property

        ''' <summary>
        ''' Returns False for every property name, and IsEnabled returns True for every name, so no
        ''' property is hidden or disabled by this class.
        ''' </summary>
        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function

        Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function

        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return mConfigID
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "Order Book"
            End Get
        End Property

#End Region

    End Class
End Namespace
