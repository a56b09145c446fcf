' Gives activation price-direction choices with display text. Undefined shows as empty.
Imports System.ComponentModel

Public Enum ActivationAtPriceType
    <Description("")>
    Undefined
    <Description("At or Above")>
    AtOrAbove
    <Description("At or Below")>
    AtOrBelow
End Enum
