Imports System.ComponentModel

Namespace News
    ''' <summary>
    ''' The category of an economic-calendar indicator (MsgNewsIndicatorList.Indicator.Category holds the
    ''' name); the indicator calendar filters on a set of them, saved by name.
    ''' </summary>
    Public Enum NewsIndicatorCategory
        <Description("Central Bank")> CentralBank
        <Description("Consumer")> Consumer
        <Description("Employment")> Employment
        <Description("Energy")> Energy
        <Description("Government")> Government
        <Description("Growth")> Growth
        <Description("Housing")> Housing
        <Description("Inflation")> Inflation
        <Description("Manufacturing")> Manufacturing
        <Description("Sentiment")> Sentiment
        <Description("Trade")> Trade
    End Enum
End Namespace
