''' <summary>
''' Integer-backed levels: Alpha is 0 and Beta is 1.
''' </summary>
Public Enum BetaLevel As Integer
    Alpha
    Beta
End Enum
