''' <summary>
''' Check control styles: Undefined is 0, CheckBox 1, OptionButton 2.
''' </summary>
Public Enum CheckModeType
    Undefined
    CheckBox
    OptionButton
End Enum
