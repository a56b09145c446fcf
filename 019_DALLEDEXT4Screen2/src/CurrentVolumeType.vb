''' <summary>
''' Two current volume sides: RIGHT is 0, LEFT is 1.
''' </summary>
Public Enum CurrentVolumeType
    RIGHT
    LEFT
End Enum
