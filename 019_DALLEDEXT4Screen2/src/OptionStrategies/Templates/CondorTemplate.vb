' Recognises a four-leg condor whose legs all share one contract type, and assigns sides based on
' leg premiums. Legs are ordered with OptionStrategyLegComparer, and wingsVsBodyPremiumChecker
' sums indexes 0 and 3 as the wings and 1 and 2 as the body. ApplyStrategy picks its base pattern
' from that premium check and inverts it when the strategy is not buy-biased. IsBuySideBiased
' repeats the check on a sorted copy to tell which of the two patterns is present.
' SortToCMEStandards always returns False without touching the list.
Imports DALLEDEX.T4Screen2.OptionStrategies.Definitions

Namespace OptionStrategies.Templates
    Friend Class CondorTemplate
        Inherits StrategyTemplateBase

        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType, "Condor")
            End Get
        End Property

        ''' <summary>Check if Option Legs fit condor strategy.</summary>
        ''' <param name="poLegs">Strategy Leg collection.</param>
        ''' <returns>
        ''' True - Option Legs are valid condor strategy.<br></br>
        ''' False - Option Legs are not valid condor strategy.<br></br>
        ''' </returns>
        Public Overrides Function IsApplicable(poLegs As System.Collections.Generic.List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
            Dim lReturn As Boolean = False
            '1. 4 legs only
            '2. same Option Type
            If poLegs.Count = 4 AndAlso AllOptionLegs(poLegs) Then
                ' Apart from the leg count and AllOptionLegs, only contract type is compared here,
                ' and there is no Try, so a Nothing list throws to the caller.
                Dim lLegList As List(Of IStrategyLeg) = New Generic.List(Of IStrategyLeg)
                lLegList.AddRange(poLegs)
                lLegList.Sort(New OptionStrategyLegComparer)

                ' And evaluates all three comparisons, and together they chain so that all four
                ' types must be equal.
                lReturn = (lLegList(0).Market.ContractType = lLegList(1).Market.ContractType And _
                           lLegList(1).Market.ContractType = lLegList(2).Market.ContractType And _
                           lLegList(2).Market.ContractType = lLegList(3).Market.ContractType)
                If lReturn AndAlso CheckBuySell Then
                    lReturn = Me.LegBuySellIsApplicable(lLegList)
                End If
            End If
            Return lReturn
        End Function

        Private Function LegBuySellIsApplicable(ByVal poLegs As List(Of IStrategyLeg)) As Boolean
            Dim lReturn As Boolean = False
            Try
                If Not poLegs Is Nothing AndAlso poLegs.Count >= 4 Then
                    ' Legs 1 and 2 must match, and each outer leg must differ from its neighbour,
                    ' as in Buy, Sell, Sell, Buy or Sell, Buy, Buy, Sell.
                    lReturn = poLegs(0).BuySell <> poLegs(1).BuySell AndAlso _
                        poLegs(1).BuySell = poLegs(2).BuySell AndAlso _
                        poLegs(2).BuySell <> poLegs(3).BuySell
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lReturn
        End Function

        Public Overrides Sub ApplyStrategy(ByRef poLegs As List(Of IStrategyLeg), ByVal buySideBiased As Boolean)
            ' Legs past index 3 get no side from the pattern, but the flip loop below still
            ' inverts them when the strategy is not buy-biased.
            If Not poLegs Is Nothing AndAlso poLegs.Count >= 4 Then
                poLegs.Sort(New OptionStrategyLegComparer)
                ' Example: premiums 2, 5, 4, 1 give wings 3 against body 9, so buyWings is False
                ' and the legs become Sell, Buy, Buy, Sell.
                Dim buyWings As Boolean = Me.wingsVsBodyPremiumChecker(poLegs)
                If buyWings Then
                    poLegs(0).BuySell = BuySell.Buy
                    poLegs(1).BuySell = BuySell.Sell
                    poLegs(2).BuySell = BuySell.Sell
                    poLegs(3).BuySell = BuySell.Buy
                Else
                    poLegs(0).BuySell = BuySell.Sell
                    poLegs(1).BuySell = BuySell.Buy
                    poLegs(2).BuySell = BuySell.Buy
                    poLegs(3).BuySell = BuySell.Sell
                End If

                ' Flipping every leg turns the pattern into its mirror. For the example above, a
                ' False bias therefore yields Buy, Sell, Sell, Buy.
                If Not buySideBiased Then
                    For Each leg As IStrategyLeg In poLegs
                        If leg.BuySell = BuySell.Buy Then
                            leg.BuySell = BuySell.Sell
                        Else
                            leg.BuySell = BuySell.Buy
                        End If
                    Next
                End If
            End If
        End Sub

        Public Overrides Function IsBuySideBiased(ByVal poLegs As List(Of IStrategyLeg)) As Boolean
            ' Starts as True, so a Nothing list or one with fewer than two legs counts as
            ' buy-biased.
            Dim lReturn As Boolean = True
            Try
                If Not poLegs Is Nothing AndAlso poLegs.Count >= 2 Then
                    Dim lList As New List(Of IStrategyLeg)
                    lList.AddRange(poLegs)
                    lList.Sort(New OptionStrategyLegComparer)

                    Dim buyWings As Boolean = Me.wingsVsBodyPremiumChecker(lList)
                    ' Buy-biased when leg 0 holds the side ApplyStrategy gives it with
                    ' buySideBiased True: Buy when the wings cost at least as much as the body,
                    ' Sell otherwise.
                    If (buyWings AndAlso lList(0).BuySell = BuySell.Buy) OrElse (Not buyWings AndAlso lList(0).BuySell = BuySell.Sell) Then
                        lReturn = True
                    Else
                        lReturn = False
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lReturn
        End Function

        ''' <summary>Check wings vs. body premiums.</summary>
        ''' <param name="poLegs">Strategy Leg collection.</param>
        ''' <returns>
        ''' True - Wings premium larger than body.<br></br>
        ''' False - Body premium larger than wings.</returns>
        ''' <remarks>This method return true when wings premium = body premium.</remarks>
        Private Function wingsVsBodyPremiumChecker(ByVal poLegs As List(Of IStrategyLeg)) As Boolean
            ' A missing premium becomes its type's default before ToRealDecimal converts it using
            ' that leg's own market, and only the two sums are compared.
            If poLegs(0).PremiumPrice.GetValueOrDefault.ToRealDecimal(poLegs(0).Market) + _
               poLegs(3).PremiumPrice.GetValueOrDefault.ToRealDecimal(poLegs(3).Market) < _
               poLegs(1).PremiumPrice.GetValueOrDefault.ToRealDecimal(poLegs(1).Market) + _
               poLegs(2).PremiumPrice.GetValueOrDefault.ToRealDecimal(poLegs(2).Market) Then
                Return False
            End If
            Return True
        End Function

        Public Overrides Function SortToCMEStandards(ByRef poLegs As List(Of IStrategyLeg)) As Boolean
            ' Always False and the list is left as given, so this template never supplies a CME
            ' ordering.
            Return False
        End Function
    End Class
End Namespace
