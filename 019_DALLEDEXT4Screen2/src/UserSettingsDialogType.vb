''' <summary>
''' Direction of a user settings dialog: Save (0) or Load.
''' </summary>
Public Enum UserSettingsDialogType
    Save
    Load
End Enum
