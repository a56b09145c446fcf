Option Compare Binary

Imports Newtonsoft.Json

''' <summary>
''' Params for the TrailingDrawdown rule type.
''' </summary>
<Serializable()>
Public Class TrailingDrawdownParams

    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Drawdown amount in account currency.
    ''' One and only one of DrawdownAmount / DrawdownPercent must be set.
    ''' Example: 10000 = 10K fixed.
    ''' </summary>
    Property DrawdownAmount As Decimal?

    ''' <summary>
    ''' Drawdown as percent of the starting balance.
    ''' One and only one of DrawdownAmount / DrawdownPercent must be set.
    ''' Example: 5 = 5%.
    ''' </summary>
    Property DrawdownPercent As Decimal?

    ''' <summary>
    ''' Written as the enum name, not its number. When omitted from the JSON, the value is Intraday.
    ''' </summary>
    <JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Property [Variant] As PropFirmDrawdownVariant = PropFirmDrawdownVariant.Intraday

    ''' <summary>
    ''' Resolves <see cref="DrawdownAmount"/> / <see cref="DrawdownPercent"/> 
    ''' to a drawdown in account currency.
    ''' </summary>
    Public Function EffectiveDrawdown(pdecStartingBalance As Decimal) As Decimal
        ' Amount wins if both are set, a case Validate rejects.
        If Me.DrawdownAmount IsNot Nothing Then Return Me.DrawdownAmount.Value
        ' Example: a starting balance of 50000 and a percent of 5 give 2500.
        If Me.DrawdownPercent IsNot Nothing Then Return pdecStartingBalance * Me.DrawdownPercent.Value / 100D
        ' Neither set yields 0, which Validate rejects.
        Return 0
    End Function

    Public Function Validate() As List(Of String)
        Dim oErrors As New List(Of String)
        ' True when both are set or neither is set.
        If (Me.DrawdownAmount IsNot Nothing) = (Me.DrawdownPercent IsNot Nothing) Then
            oErrors.Add("Exactly one of DrawdownAmount or DrawdownPercent must be set.")
        End If
        If Me.DrawdownAmount IsNot Nothing AndAlso Me.DrawdownAmount.Value <= 0 Then
            oErrors.Add("DrawdownAmount must be greater than 0.")
        End If
        ' The range is (0, 100], so 100 allows the whole starting balance.
        If Me.DrawdownPercent IsNot Nothing AndAlso (Me.DrawdownPercent.Value <= 0 OrElse Me.DrawdownPercent.Value > 100) Then
            oErrors.Add("DrawdownPercent must be greater than 0 and at most 100.")
        End If
        Return oErrors
    End Function

End Class
