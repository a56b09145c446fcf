' Recognises four same-type option legs on one contract, strike and ratio at distinct expiries
' falling in months divisible by three, all on one side. ApplyStrategy, IsApplicable and
' IsBuySideBiased each sort by ExpiryComparer and then reverse, so they share one leg order.
' SortToCMEStandards requires a full match including uniform sides. It then rewrites the caller's
' list to that order with every leg Buy.
Imports T4.Utils
Imports DALLEDEX.T4Screen2.OptionStrategies.Comparers

Namespace OptionStrategies.Templates.CME

    Friend Class StripTemplate
        Inherits StrategyTemplateBase

#Region "properties"
        Public Overrides ReadOnly Property name As String
            Get
                ' The display name comes from resources keyed by this type and a fixed string.
                Return ResourceManager.GetResourceString(Me.GetType, "Strip")
            End Get
        End Property

#End Region

#Region "methods"


        Public Overrides Sub ApplyStrategy(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg),
                                  ByVal buySideBiased As Boolean)
            Try
                ' Only exactly four legs are handled. The caller's list is sorted and reversed in
                ' place, then every leg gets the same side.
                If poLegs IsNot Nothing AndAlso
                   poLegs.Count = 4 Then
                    poLegs.Sort(New ExpiryComparer)
                    ' Reversing after the comparer sort gives the order that IsApplicable and
                    ' IsBuySideBiased also index by. Dropping it here alone would desynchronise
                    ' this method from them.
                    poLegs.Reverse()
                    If buySideBiased = True Then
                        poLegs(0).BuySell = BuySell.Buy
                        poLegs(1).BuySell = BuySell.Buy
                        poLegs(2).BuySell = BuySell.Buy
                        poLegs(3).BuySell = BuySell.Buy
                    Else
                        poLegs(0).BuySell = BuySell.Sell
                        poLegs(1).BuySell = BuySell.Sell
                        poLegs(2).BuySell = BuySell.Sell
                        poLegs(3).BuySell = BuySell.Sell
                    End If
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

        End Sub

        Private Function LegBuySellIsApplicable(ByVal poLegs As List(Of IStrategyLeg)) As Boolean

            ' Starts True and is cleared at the first leg whose side differs from leg 0, so a
            ' uniform list returns True.
            Dim LBSIA As Boolean = True

            Try
                For Each leg As IStrategyLeg In poLegs
                    If (leg.BuySell <> poLegs(0).BuySell) Then
                        LBSIA = False
                        Exit For
                    End If
                Next

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return LBSIA

        End Function

        Public Overrides Function IsApplicable(ByVal poLegs As List(Of IStrategyLeg), Optional ByVal CheckBuySell As Boolean = False) As Boolean
            Dim isStrip As Boolean = False

            Try
                ' A null list throws at Count and is caught, returning False. Counts other than
                ' four return False directly.
                If poLegs.Count = 4 AndAlso AllOptionLegs(poLegs) Then

                    Dim copy As New List(Of IStrategyLeg)
                    copy.AddRange(poLegs)
                    copy.Sort(New ExpiryComparer)
                    copy.Reverse()

                    ' Any mismatch against the first leg exits with False, since the function's
                    ' return value is never assigned on that path.
                    For Each leg As IStrategyLeg In copy
                        If Not leg.Market.Contract.Equals(copy(0).Market.Contract) Then Exit Function
                        If Not leg.Market.ContractType = copy(0).Market.ContractType Then Exit Function
                        If Not leg.Market.StrikePriceValue.Value = copy(0).Market.StrikePriceValue.Value Then Exit Function
                        If Not leg.Ratio = copy(0).Ratio Then Exit Function
                        ' The expiry month must divide by three. Months 3, 6, 9 and 12 pass; month
                        ' 5 gives 5 Mod 3 = 2 and returns False.
                        If Not leg.Market.GetExpiryDate.Month Mod 3 = 0 Then Exit Function
                    Next

                    ' Only neighbouring legs in the sorted order are compared. Expiries A, B, C, D
                    ' with each adjacent pair different pass; A, A, B, C fails at the first test.
                    isStrip = copy(0).Market.ExpiryDate <> copy(1).Market.ExpiryDate AndAlso
                                copy(1).Market.ExpiryDate <> copy(2).Market.ExpiryDate AndAlso
                                copy(2).Market.ExpiryDate <> copy(3).Market.ExpiryDate

                    ' The side check runs only after the shape matches and when CheckBuySell is
                    ' True.
                    If (isStrip AndAlso
                        CheckBuySell = True) Then
                        isStrip = Me.LegBuySellIsApplicable(copy)
                    End If

                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return isStrip
        End Function

        ''' <summary>
        ''' True only when all four legs are Buy. A count other than four leaves the default False,
        ''' and a null list is caught as False.
        ''' </summary>
        Public Overrides Function IsBuySideBiased(ByVal legs As List(Of IStrategyLeg)) As Boolean
            Dim buySideBiased As Boolean
            Try
                Dim copy As New List(Of IStrategyLeg)
                copy.AddRange(legs)
                copy.Sort(New ExpiryComparer)
                copy.Reverse()

                If copy.Count = 4 Then
                    buySideBiased = copy(0).BuySell = BuySell.Buy AndAlso
                                    copy(1).BuySell = BuySell.Buy AndAlso
                                    copy(2).BuySell = BuySell.Buy AndAlso
                                    copy(3).BuySell = BuySell.Buy

                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return buySideBiased
        End Function

        ''' <summary>
        ''' Because the check demands uniform sides, an all-Sell strip qualifies and is rewritten to
        ''' all Buy. Non-matching lists return False unchanged.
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
