Namespace News

    ''' <summary>
    ''' How an indicator's values are written (MsgNewsIndicatorList.Indicator.DisplayFormatFlags):
    ''' as a percentage, as currency, with a "+" on positive values.
    ''' </summary>
    <Flags()>
    Public Enum IndicatorFormat As Integer
        None = 0
        Percentage = 1
        Currency = 2
        SignForPositive = 4
    End Enum

    ''' <summary>
    ''' The levels an indicator is shown at (Indicator.DisplayLevelFlags); the calendar's
    ''' high-impact filter keeps only HighImpact ones.
    ''' </summary>
    <Flags()>
    Public Enum DisplayLevels As Integer
        None = 0
        HighImpact = 1
    End Enum

End Namespace
