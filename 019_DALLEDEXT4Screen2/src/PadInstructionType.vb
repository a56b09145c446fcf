''' <summary>
''' Pad combining modes: Concatinate is 0 and Add is 1.
''' </summary>
Public Enum PadInstructionType
    Concatinate
    Add
End Enum
