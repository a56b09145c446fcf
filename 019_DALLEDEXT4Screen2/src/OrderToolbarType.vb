''' <summary>
''' Toolbar bits; Default (-130) sets every bit except Flatten (1) and Reverse (128).
''' </summary>
Public Enum OrderToolbarType
    None = 0
    Flatten = 1
    Trailing = 2
    OrderTypes = 4
    OCOs = 8
    GTCs = 16
    Activation = 32
    MaxShow = 64
    Reverse = 128
    [Default] = -130
End Enum
