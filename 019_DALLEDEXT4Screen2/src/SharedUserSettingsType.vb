''' <summary>
''' Settings kinds as single bits 1, 2 and 4; Undefined is -1.
''' </summary>
Public Enum SharedUserSettingsType
    Undefined = -1
    AccountGroups = 1 << 0
    Scripts = 1 << 1
    ClientSpreader = 1 << 2
End Enum
