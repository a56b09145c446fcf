' Recognises and normalises a two-leg option spread whose legs share contract, ratio and expiry
' but differ in contract type, with the second leg (after call/put ordering) struck at or below
' the first. IsApplicable checks this shape on a sorted copy and, when asked, also requires the
' two legs to be on opposite sides. IsBuySideBiased reads the side pattern back in the same order.
' SortToCMEStandards chains these: only legs that pass the full check are reordered in place by
' ApplyStrategy and given the Buy-then-Sell pattern.
Imports T4.Utils
Imports DALLEDEX.T4Screen2.OptionStrategies.Comparers

Namespace OptionStrategies.Templates.CME

    Friend Class RiskReversalTemplate
        Inherits StrategyTemplateBase

#Region "properties"
        Public Overrides ReadOnly Property name As String
            Get
                ' The display name is looked up from resources by this type and a fixed key, so
                ' the text shown comes from the resource file rather than the code.
                Return ResourceManager.GetResourceString(Me.GetType, "RiskReversal")
            End Get
        End Property

#End Region

#Region "methods"
        ''' <summary>
        ''' Sorts the caller's list in place with CallPutComparer, so the caller sees the new leg
        ''' order. The first sorted leg then takes the requested side and the second takes the
        ''' opposite. A null list or one without exactly two legs is left unchanged.
        ''' </summary>
        Public Overrides Sub ApplyStrategy(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg),
                                  ByVal buySideBiased As Boolean)
            Try
                If poLegs IsNot Nothing AndAlso
                   poLegs.Count = 2 Then
                    poLegs.Sort(New CallPutComparer)
                    If buySideBiased = True Then
                        poLegs(0).BuySell = BuySell.Buy
                        poLegs(1).BuySell = BuySell.Sell
                    Else
                        poLegs(0).BuySell = BuySell.Sell
                        poLegs(1).BuySell = BuySell.Buy
                    End If
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Function LegBuySellIsApplicable(ByVal poLegs As List(Of IStrategyLeg)) As Boolean

            Dim LBSIA As Boolean = False

            Try
                If (poLegs IsNot Nothing AndAlso poLegs.Count = 2) Then
                    ' Only opposite sides pass; Buy/Buy or Sell/Sell gives False.
                    LBSIA = (poLegs(0).BuySell <> poLegs(1).BuySell)
                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return LBSIA

        End Function

        ''' <summary>
        ''' Checks a sorted copy, so the caller's order is kept. A null list throws at Count, and
        ''' the exception is caught, so the result is False.
        ''' </summary>
        Public Overrides Function IsApplicable(ByVal poLegs As List(Of IStrategyLeg), Optional ByVal CheckBuySell As Boolean = False) As Boolean

            Dim isRiskReversal As Boolean = False
            Try

                If (poLegs.Count = 2 AndAlso AllOptionLegs(poLegs)) Then
                    Dim ValidateLegs As New List(Of IStrategyLeg)

                    ValidateLegs.AddRange(poLegs)
                    ValidateLegs.Sort(New CallPutComparer)

                    ' The strike test allows equality. Second-sorted strike 100 with first 100
                    ' passes, and second 95 with first 100 passes, but second 100 with first 95
                    ' fails.
                    isRiskReversal = (ValidateLegs(0).Market.Contract.Equals(ValidateLegs(1).Market.Contract) AndAlso
                                      ValidateLegs(0).Market.ContractType <> ValidateLegs(1).Market.ContractType AndAlso
                                      ValidateLegs(0).Ratio = ValidateLegs(1).Ratio AndAlso
                                      ValidateLegs(1).Market.StrikePriceValue.Value <= ValidateLegs(0).Market.StrikePriceValue.Value AndAlso
                                      ValidateLegs(0).Market.ExpiryDate = ValidateLegs(1).Market.ExpiryDate)

                    ' The side check runs only when the shape already matches. With the default
                    ' CheckBuySell of False, legs on any sides qualify.
                    If (isRiskReversal AndAlso
                        CheckBuySell = True) Then

                        isRiskReversal = LegBuySellIsApplicable(ValidateLegs)

                    End If
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return isRiskReversal
        End Function

        ''' <summary>
        ''' True only for Buy then Sell in call/put order. Sell/Buy, any other pattern, or a count
        ''' other than two gives False. A null list throws at AddRange and is caught as False.
        ''' </summary>
        Public Overrides Function IsBuySideBiased(ByVal legs As List(Of IStrategyLeg)) As Boolean
            Dim buySideBiased As Boolean
            Try
                Dim copy As New List(Of IStrategyLeg)
                copy.AddRange(legs)
                copy.Sort(New CallPutComparer)

                If copy.Count = 2 Then
                    buySideBiased = copy(0).BuySell = BuySell.Buy AndAlso
                                    copy(1).BuySell = BuySell.Sell
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return buySideBiased
        End Function

        ''' <summary>
        ''' Passing True makes opposite sides a precondition; the legs are then rewritten to
        ''' Buy/Sell. A Sell/Buy risk reversal therefore comes back flipped and True, while a
        ''' non-matching list stays untouched and returns False.
        ''' </summary>
        Public Overrides Function SortToCMEStandards(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg)) As Boolean
            Dim Sorted As Boolean = False

            If IsApplicable(poLegs, True) Then
                Me.ApplyStrategy(poLegs, True)
                Sorted = True
            End If
            Return Sorted
        End Function
#End Region

    End Class
End Namespace
