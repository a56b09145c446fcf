''' <summary>
''' Pad value sets: first tab, second tab or custom, numbered 0 to 2.
''' </summary>
Public Enum PadType
    First_Tab_Values
    Second_Tab_Values
    Custom_Tab_Values
End Enum
