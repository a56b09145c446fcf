' Handles a strategy of one option leg, whose side alone carries the bias: a bought leg means
' buy-side biased. Its name comes from the localized description of the Outright strategy type
' instead of a fixed resource key, and the display name ignores the legs.
Imports DALLEDEX.T4Grid.Configuration
Imports T4.Usertype

Namespace OptionStrategies.Templates

    Friend Class OutrightTemplate
        Inherits StrategyTemplateBase

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Sub ApplyStrategy(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg), buySideBiased As Boolean)
            Try
                If Not poLegs Is Nothing AndAlso poLegs.Count >= 1 Then
                    ' Only the first leg is set; any further legs are left as they are.
                    poLegs(0).BuySell = If(buySideBiased, BuySell.Buy, BuySell.Sell)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides Function IsBuySideBiased(poLegs As System.Collections.Generic.List(Of IStrategyLeg)) As Boolean
            Dim ret As Boolean = True
            Try
                If Not poLegs Is Nothing AndAlso poLegs.Count >= 1 Then
                    ' An empty or Nothing list reports True, as does a logged exception.
                    ret = (poLegs(0).BuySell = BuySell.Buy)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return ret
        End Function
        Public Overrides Function IsApplicable(poLegs As List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
            ' Exactly one leg is required, and it must be an option; the buy/sell flag is ignored.
            Return poLegs.Count = 1 AndAlso AllOptionLegs(poLegs)
        End Function
        Public Overrides ReadOnly Property name As String
            Get
                ' ConfigUtil resolves the Outright description and is given a Localize callback
                ' that looks strings up in the StrategyType resources.
                Return ConfigUtil.GetEnumValueDescription(StrategyType.Outright, New ConfigContext With {.Localize = Function(s) ResourceManager.GetResourceString(GetType(StrategyType), s)})
            End Get
        End Property

        Public Overrides Function GetDisplayName(legs As System.Collections.Generic.List(Of IStrategyLeg)) As String
            Return name
        End Function

        Public Overrides Function SortToCMEStandards(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg)) As Boolean
            Return False
        End Function


    End Class
End Namespace
