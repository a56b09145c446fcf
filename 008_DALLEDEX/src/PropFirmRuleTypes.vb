''' <summary>
''' Type tags are matched case-sensitively by PropFirmRules.Validate, and any other tag fails
''' validation.
''' </summary>
Public Class PropFirmRuleTypes

    ''' <summary>
    ''' Trailing drawdown rule type. Params are <see cref="TrailingDrawdownParams"/>.
    ''' </summary>
    Public Const TrailingDrawdown As String = "TrailingDrawdown"

End Class
