''' <summary>
''' Whether rendering inherits from the parent or enforces global settings.
''' </summary>
Public Enum RenderModeType
    InheritFromParent
    EnforceGlobalSettings
End Enum
