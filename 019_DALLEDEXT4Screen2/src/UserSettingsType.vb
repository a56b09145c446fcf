''' <summary>
''' User settings sources: primary, secondary, local file or zipped local file; Undefined is 0.
''' </summary>
Public Enum UserSettingsType
    Undefined
    Primary
    Secondary
    LocalFile
    LocalZipFile
End Enum
