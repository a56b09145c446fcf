' Holds the account activity window's one option, highlighting changes, and serves two consumers:
' the configuration UI through IConfigurable and XML persistence through ISettings. The UI side
' gets a per-instance GUID id, a fixed name and category, no filtered properties and every
' property enabled. The XML side stores the flag as the short attribute "HC". It writes the
' attribute only when the flag is True and falls back to False when reading, so the default state
' leaves nothing in the node and reloads unchanged.
Imports System.ComponentModel
Imports System.Xml
Imports DALLEDEX.T4Grid.Configuration

Namespace Settings
''' <summary>
''' class AccountActivitySettings
''' </summary>
<Configurable("Account Activity Settings")> _
Public Class AccountActivitySettings
    Implements APIPlus.ISettings
    Implements IConfigurable

    ''' <summary>
    ''' New instance
    ''' </summary>
    Public Sub New()
        mConfigID = Guid.NewGuid.ToString()
    End Sub

    ''' <summary>
    ''' Assigned once in the constructor and never written by SaveSettings, so an instance rebuilt
    ''' from XML gets a new id, not the old one.
    ''' </summary>
    Private mConfigID As String

    ''' <summary>
    ''' ObjectId() implements IConfigurable
    ''' </summary>
    <Browsable(False)> _
    ReadOnly Property ObjectId() As String Implements T4Grid.Configuration.IConfigurable.ObjectId
        Get
            Return mConfigID
        End Get
    End Property

    ''' <summary>
    ''' ObjectName() implements IConfigurable
    ''' </summary>
    <Browsable(False)> _
    ReadOnly Property ObjectName() As String Implements T4Grid.Configuration.IConfigurable.ObjectName
        Get
            Return "Account Activity"
        End Get
    End Property

    ''' <summary>
    ''' Category() implements IConfigurable
    ''' </summary>
    <Browsable(False)> _
    ReadOnly Property Category() As String Implements T4Grid.Configuration.IConfigurable.Category
        Get
            Return "Windows.Account Activity"
        End Get
    End Property

    ''' <summary>
    ''' FilterProperty() implements IConfigurable
    ''' </summary>
    Public Function FilterProperty(propertyname As String) As Boolean Implements T4Grid.Configuration.IConfigurable.FilterProperty
        ' Returning False means no property of this class is filtered out of the configuration
        ' view.
        Return False
    End Function

    ''' <summary>
    ''' IsEnabled() implements IConfigurable()
    ''' </summary>
    Public Function IsEnabled(propertyname As String) As Boolean Implements T4Grid.Configuration.IConfigurable.IsEnabled
        Return True
    End Function

    ''' <summary>
    ''' HighlightChanges
    ''' </summary>
    <PropertyConfig("Highlight Changes", "<h4>Highlight changes</h4><hr><p>Temporarily highlight changes as they occur in the account activity window.</p>")> _
    Public Property HighlightChanges As Boolean = False

    ''' <summary>
    ''' LoadSettings
    ''' </summary>
    Public Sub LoadSettings(Optional poNode As XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
        ' The False passed here must agree with SaveSettings, which skips the attribute for False;
        ' a node without "HC" therefore reads back as False.
        HighlightChanges = GetAttribute(poNode, "HC", False)
    End Sub

    ''' <summary>
    ''' SaveSettings
    ''' </summary>
    Public Sub SaveSettings(poNode As XmlNode, Optional pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
        ' Only a True value is written, so with the default False the node gets no "HC" attribute
        ' at all.
        If HighlightChanges Then SaveAttribute(poNode, "HC", HighlightChanges)
    End Sub

End Class
End Namespace
