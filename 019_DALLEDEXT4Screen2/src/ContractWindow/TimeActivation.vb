Namespace TimeActivation
    ''' <summary>
    ''' The span of one lettered bracket on the time-activation scale (TimeActivationConfig.TimeBracket).
    ''' </summary>
    Public Enum TimeBracketType
        FifteenMinutes = 0
        HalfHour = 1
        Hour = 2
    End Enum

    ''' <summary>
    ''' How the time-activation scale is drawn: minor tick by major tick.
    ''' </summary>
    Public Enum TimeStandardDisplayType
        OneMinByThirtyMin = 0
        FiveMinByHour = 1
    End Enum
End Namespace
