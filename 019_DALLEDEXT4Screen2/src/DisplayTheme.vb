' Exposes the display theme to the configuration dialog as a configurable object. Four button
' fields hold lambdas. The two Apply buttons first store a theme name in Theme and then pass that
' name to the shared settings host. The two Reset buttons only ask the host to reset the classic
' ("") or "Dark" theme. Theme holds the saved value, and ThemeDisplay derives a read-only label
' from it. LoadSettings and SaveSettings hand the whole object to ConfigUtil.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration

''' <summary>
''' Allow users to set display theme from the configuration dialog
''' </summary>
<Configurable("Display Themes", "Display Themes")>
Public Class DisplayTheme : Implements IConfigurable, APIPlus.ISettings

    ''' <summary>
    ''' Backing store for Theme. An empty string means the classic theme, which is how ThemeDisplay
    ''' reads it.
    ''' </summary>
    Private mstrTheme As String = ""
    ''' <summary>
    ''' Classic Apply clears Theme before calling SetTheme, so the value saved later by SaveSettings
    ''' is the one the host was just given.
    ''' </summary>
    Private moApplyNormalTheme As New ButtonValue(ResourceManager.GetResourceString(Me.GetType(), "Apply"), Sub()
                                                                                                                 Theme = ""
                                                                                                                 Settings.SharedSettingsHost.Instance.SetTheme(Theme)
                                                                                                             End Sub)
    ''' <summary>
    ''' Dark Apply follows the same order: it stores "Dark" in Theme, then passes it to SetTheme.
    ''' </summary>
    Private moApplyDarkTheme As New ButtonValue(ResourceManager.GetResourceString(Me.GetType(), "Apply"), Sub()
                                                                                                               Theme = "Dark"
                                                                                                               Settings.SharedSettingsHost.Instance.SetTheme(Theme)
                                                                                                           End Sub)
    ''' <summary>
    ''' The reset buttons leave Theme unchanged. They only pass a theme name to ResetTheme: "" for
    ''' classic here, "Dark" in the next field.
    ''' </summary>
    Private moResetClassicTheme As New ButtonValue(ResourceManager.GetResourceString(Me.GetType(), "Reset"), Sub()
                                                                                                                  Settings.SharedSettingsHost.Instance.ResetTheme("")
                                                                                                              End Sub)
    Private moResetDarkTheme As New ButtonValue(ResourceManager.GetResourceString(Me.GetType(), "Reset"), Sub()
                                                                                                               Settings.SharedSettingsHost.Instance.ResetTheme("Dark")
                                                                                                           End Sub)

    ''' <summary>
    ''' The stored theme name that ConfigUtil restores and saves. Its DefaultValue of "" matches the
    ''' field initializer, so a fresh instance is on the classic theme.
    ''' </summary>
    <PropertyConfig("Theme - Internal")> <DefaultValue("")> Public Property Theme As String
        Get
            Return mstrTheme
        End Get
        Set(value As String)
            mstrTheme = value
        End Set
    End Property

    ''' <summary>
    ''' Derived label: "" is shown as "Classic" and any other value as is, so "Dark" stays "Dark".
    ''' The setter discards its input, and Restorable is False, so neither the dialog nor a restore
    ''' can change it.
    ''' </summary>
    <PropertyConfig("Theme", Restorable:=False, CustomGroup:="Current Theme")> <DefaultValue("")> Public Property ThemeDisplay As String
        Get
            If Theme = "" Then
                Return "Classic"
            Else
                Return Theme
            End If
        End Get
        Set(value As String)

        End Set
    End Property

    ''' <summary>
    ''' Button properties. A setter swaps in a new ButtonValue, which replaces the click action set
    ''' up in the field initializers.
    ''' </summary>
    <PropertyConfig("Classic Theme", "Normal Theme", Restorable:=False, CustomGroup:="Themes")> Public Property NormalTheme As ButtonValue
        Get
            Return moApplyNormalTheme
        End Get
        Set(value As ButtonValue)
            moApplyNormalTheme = value
        End Set
    End Property

    <PropertyConfig("Dark Theme", "Dark Theme", Restorable:=False, CustomGroup:="Themes")> Public Property DarkTheme As ButtonValue
        Get
            Return moApplyDarkTheme
        End Get
        Set(value As ButtonValue)
            moApplyDarkTheme = value
        End Set
    End Property

    <PropertyConfig("Classic Theme Reset", "Classic Theme Reset", Restorable:=False, CustomGroup:="Theme Reset")> Public Property ClassicThemeReset As ButtonValue
        Get
            Return moResetClassicTheme
        End Get
        Set(value As ButtonValue)
            moResetClassicTheme = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same caption as DarkTheme but sits in the "Theme Reset" group, so the group tells
    ''' the two apart.
    ''' </summary>
    <PropertyConfig("Dark Theme", "Dark Theme Reset", Restorable:=False, CustomGroup:="Theme Reset")> Public Property DarkThemeReset As ButtonValue
        Get
            Return moResetDarkTheme
        End Get
        Set(value As ButtonValue)
            moResetDarkTheme = value
        End Set
    End Property

    ''' <summary>
    ''' Category and ObjectName both return "Display Themes", the same text as the Configurable
    ''' attribute.
    ''' </summary>
    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "Display Themes"
        End Get
    End Property

    ''' <summary>
    ''' Returns True only for the exact name "Theme", the internal stored property. Every other name
    ''' returns False.
    ''' </summary>
    Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        If propertyname = "Theme" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Only ThemeDisplay is disabled, so the current-theme label is read-only while all the buttons
    ''' stay clickable.
    ''' </summary>
    Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        If propertyname = "ThemeDisplay" Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' A new GUID is made for each instance, so every instance reports its own ObjectId.
    ''' </summary>
    Private mConfigID As String = System.Guid.NewGuid().ToString()
    Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
        Get
            Return mConfigID
        End Get
    End Property

    Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
        Get
            Return "Display Themes"
        End Get
    End Property

    ''' <summary>
    ''' Reload all settings for this object
    ''' </summary>
    ''' <param name="poNode">Optional xml object node to load settings from.</param>
    ''' <remarks></remarks>
    Public Sub LoadSettings(Optional poNode As Xml.XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
        ' Delegates the restore to ConfigUtil. When poNode is omitted, Nothing is passed on
        ' unchanged.
        ConfigUtil.RestoreConfigSettings(Me, poNode)
    End Sub

    ''' <summary>
    ''' Save all settings for this object
    ''' </summary>
    ''' <param name="poNode">Xml object node to save settings in</param>
    ''' <param name="pblnMinimum">If true, only save minimum settings (True settings)</param>
    Public Sub SaveSettings(poNode As Xml.XmlNode, Optional pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
        ' Delegates to ConfigUtil with the middle arguments left at their defaults and a fixed
        ' True as the last one.
        ConfigUtil.SaveConfigSettings(Me, poNode,,,, True)
    End Sub
End Class
