' Left or right pad orientation, each with display text.
Imports System.ComponentModel

Public Enum PadOrientationType
    <Description("Left")>
    Left
    <Description("Right")>
    Right
End Enum
