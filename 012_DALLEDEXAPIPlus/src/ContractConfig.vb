' Holds user-editable display settings for contracts, currently one titlebar style, for the T4Grid
' configuration framework. The framework reads the attributes for its labels, default and help
' text, and calls the IConfigurable members to find the category, identity and which properties to
' show.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration

<Configurable("Contract Config", "User configurable settings.")>
Public Class ContractConfig
    Implements IConfigurable

    ''' <summary>
    ''' A new Guid is made per instance, so each ContractConfig reports a different ObjectId.
    ''' </summary>
    Private mConfigId As Guid = Guid.NewGuid()

    Public Sub New()
        MyBase.New()
        TitlebarStyle = New StyleTitlebar()
    End Sub

    ''' <summary>
    ''' The default string must match the text form StyleTitlebar converts from; here every colour
    ''' is left empty.
    ''' </summary>
    <DefaultValue(GetType(StyleTitlebar), "FontColor=, BackColor=, BorderColor=")>
    <PropertyConfig("Titlebar Style", "<h4>TITLEBAR STYLE</h4><hr><p>A style to be applied to the titlebar of windows representing a specific contract.</p>", CustomGroup:="Contract")>
    Public Property TitlebarStyle() As StyleTitlebar

    Public ReadOnly Property Category() As String Implements IConfigurable.Category
        Get
            Return "Display"
        End Get
    End Property

    ''' <summary>
    ''' Returning False for every name keeps all properties visible in the editor.
    ''' </summary>
    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return False
    End Function

    ''' <summary>
    ''' Every property is editable; no name is ever disabled.
    ''' </summary>
    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
        Get
            Return mConfigId.ToString
        End Get
    End Property

    Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
        Get
            Return "Contract Config"
        End Get
    End Property
End Class
