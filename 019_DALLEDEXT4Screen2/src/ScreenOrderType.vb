' Gives screen order types as bit flags with display text. All is 0 and each type takes its own
' power of two, from 1 to 128.
Imports System.ComponentModel

Public Enum ScreenOrderType
    <Description("All")> All = 0
    <Description("Stop Market")> SM = 1
    <Description("Stop Limit")> SL = 2
    <Description("Stop Same Limit")> SSL = 4
    <Description("Market If Touched")> MIT = 8
    <Description("Market")> Market = 16
    <Description("Hit")> Hit = 32
    <Description("Join")> Join = 64
    <Description("RFQ")> RFQ = 128
End Enum
