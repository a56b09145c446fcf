Namespace Settings
    Partial Friend Class SharedSettingsHost
        ''' <summary>
        ''' The settings host's own face: the settings it saves and loads plus the display themes
        ''' (the themes' types are this program's, so the interface is declared here, not in APIPlus).
        ''' </summary>
        Public Interface ISettings
            Inherits APIPlus.ISettings
            Function TryGetDisplaySettings(theme As String, ByRef displaysettings As DisplaySettings) As Boolean
            Sub SetTheme(theme As String)
            Sub ResetTheme(theme As String)
            ReadOnly Property DisplayThemes As DisplayTheme
            ReadOnly Property DisplaySettings As DisplaySettings
            ReadOnly Property AccountSearch As ListSearchConfig
            Sub UpdateT4Colors()
        End Interface
    End Class
End Namespace
