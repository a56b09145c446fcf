' Gives activation time modes with display text. None is the zero default.
Imports System.ComponentModel

Public Enum ActivationTimeType
    <Description("None")> None
    <Description("Date/Time")> DateTime
    <Description("Time-lapse")> TimeLapse
End Enum
