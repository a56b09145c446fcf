''' <summary>
''' Two scroll speed ranges: Normal (0, the default) and Fast.
''' </summary>
Public Enum ScrollSpeedRangeType
    Normal
    Fast
End Enum
