Imports System.ComponentModel

'NOTE: This type drives the order of showing pull precedence 0 (undefined) means hidden, 1(left), 2(right)
Public Enum PullLocation
    ''' <summary>
    ''' Undefined is zero and shows as Hidden, so an unset location stays hidden.
    ''' </summary>
    <Description("Hidden")> Undefined
    <Description("Left")> Left
    <Description("Right")> Right
End Enum
