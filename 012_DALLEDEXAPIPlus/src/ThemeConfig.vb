' Holds the display settings, such as theme name, title bar, image scheme and menu layout, that
' the configuration framework finds through attributes. Each setting has a ThemeDefaultValue for
' each theme name, "" and "Dark". Theme.UpdateConfig copies only properties carrying that
' attribute. Through IConfigurable, the object reports a fixed category and name and an id that is
' new for each instance. FilterProperty and IsEnabled give opposite answers for a fixed list of
' names.
#Region " Option Statements "

Option Strict On
Option Explicit On
Option Infer Off

#End Region

#Region " Imports "

Imports DALLEDEX.T4Grid.Configuration

#End Region

<Configurable("Config", "Config")> Public Class ThemeConfig
    Implements IConfigurable
#Region " Locals "

    ''' <summary>
    ''' An empty name means the classic theme, according to Theme.IsClassicTheme.
    ''' </summary>
    Private mstrThemeName As String = ""
    ''' <summary>
    ''' A new GUID is made for each instance, so each instance reports its own ObjectId.
    ''' </summary>
    Private mConfigID As String = Guid.NewGuid.ToString()

#End Region

#Region " Properties "

    ''' <summary>
    ''' The classic ("") default is an empty name and the Dark default is "Dark".
    ''' </summary>
    <PropertyConfig("Theme Name", "")>
    <System.ComponentModel.DefaultValue("")>
    <ThemeDefaultValue("", "")>
    <ThemeDefaultValue("Dark", "Dark")>
    Public Property ThemeName() As String
        Get
            Return mstrThemeName
        End Get
        Set(Value As String)
            mstrThemeName = Value
        End Set
    End Property

    <PropertyConfig("Custom Title Bar", "<h4>Use the custom title bar</h4><hr><p></p>", CustomGroup:="Title Bar")>
    <System.ComponentModel.DefaultValue(False)>
    <ThemeDefaultValue("", False)>
    <ThemeDefaultValue("Dark", True)>
    Public Property ShowCustomTitleBar() As Boolean = False

    ''' <summary>
    ''' The uppercased theme name is appended, so "Dark" gives "T4CFLDARK" and the classic "" gives
    ''' "T4CFL".
    ''' </summary>
    Public Function GetEditorHighlightingMode() As String
        Return $"T4CFL{ThemeName.ToUpper()}"
    End Function

    ''' <summary>
    '''     The image folder scheme to use.
    ''' </summary>
    <PropertyConfig("Frontend Images", "<h4>Frontend Images</h4><hr><p>The image scheme desired.</p>", CustomGroup:="Misc", Restorable:=True)>
    <System.ComponentModel.DefaultValue(GetType(FrontendImagesType), "0")>
    <ThemeDefaultValue("", GetType(FrontendImagesType), "0")>
    <ThemeDefaultValue("Dark", GetType(FrontendImagesType), "1")>
    Public Property FrontendImages() As FrontendImagesType

    ''' <summary>
    ''' Whether the new window menu on the main form is displayed as a single list or as a shortened list and sub menus.
    ''' </summary>
    <PropertyConfig("New Window Sub Menus", "<h4>New Window Sub Menus</h4><hr><p>Whether the new window menu on the main form is displayed as a single list or as a shortened list and sub menus.</p>", CustomGroup:="Misc", Restorable:=False)>
    <System.ComponentModel.DefaultValue(False)>
    <ThemeDefaultValue("", False)>
    <ThemeDefaultValue("Dark", True)>
    Public Property NewWindowSubMenus() As Boolean

#End Region

#Region " IConfigurable Implementation "

    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "Display"
        End Get
    End Property

    ''' <summary>
    ''' Returns False for the four listed names and True for any other name. IsEnabled below returns
    ''' the exact opposite. For example, ThemeName gives True here and False there.
    ''' </summary>
    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Select Case propertyname
            Case "FrontendImages", "ShowCustomTitleBar", "NewWindowSubMenus", "ApplyStylesToExcelExports"
                Return False
        End Select

        Return True
    End Function

    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Select Case propertyname
            Case "FrontendImages", "ShowCustomTitleBar", "NewWindowSubMenus", "ApplyStylesToExcelExports"
                Return True
        End Select

        Return False
    End Function


    Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
        Get
            Return mConfigID
        End Get
    End Property

    Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
        Get
            Return "Config"
        End Get
    End Property

#End Region

End Class
