' Recognises and normalises a three-leg option position on one contract, expiry and ratio: a call
' and a put sharing one strike, plus a second call at another strike. The private Sort helper
' orders legs with StraddlevsCallComparer and then rotates the odd-strike leg to the end, so the
' straddle occupies positions 0 and 1 and the lone call position 2. Every method indexes legs
' through that helper. SortToCMEStandards validates including sides and then rewrites the caller's
' list to Buy, Buy, Sell.
Imports T4.Utils
Imports DALLEDEX.T4Screen2.OptionStrategies.Comparers

Namespace OptionStrategies.Templates.CME

    Friend Class ThreeWayStraddlevsCallTemplate
        Inherits StrategyTemplateBase

#Region "properties"
        Public Overrides ReadOnly Property name As String
            Get
                ' The display name comes from resources keyed by this type and a fixed string.
                Return ResourceManager.GetResourceString(Me.GetType, "ThreeWayStraddleVsCall")
            End Get
        End Property

#End Region

#Region "methods"
        Public Overrides Sub ApplyStrategy(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg),
                                  ByVal buySideBiased As Boolean)
            Try
                If poLegs IsNot Nothing AndAlso
                    poLegs.Count = 3 Then
                    ' Reorders the caller's list in place through the Sort helper. The straddle
                    ' legs then take the requested side and the third leg takes the opposite.
                    Sort(poLegs)
                    If buySideBiased = True Then
                        poLegs(0).BuySell = BuySell.Buy
                        poLegs(1).BuySell = BuySell.Buy
                        poLegs(2).BuySell = BuySell.Sell
                    Else
                        poLegs(0).BuySell = BuySell.Sell
                        poLegs(1).BuySell = BuySell.Sell
                        poLegs(2).BuySell = BuySell.Buy
                    End If
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Exactly two patterns are accepted in sorted order: Buy, Buy, Sell or Sell, Sell, Buy.
        ''' Anything else, including all three on one side, gives False.
        ''' </summary>
        Private Function LegBuySellIsApplicable(ByVal poLegs As List(Of IStrategyLeg)) As Boolean

            Dim LBSIA As Boolean = False

            Try
                If (poLegs IsNot Nothing AndAlso poLegs.Count = 3) Then

                    If (poLegs(0).BuySell = BuySell.Buy AndAlso poLegs(1).BuySell = BuySell.Buy AndAlso poLegs(2).BuySell = BuySell.Sell) Then
                        LBSIA = True
                    End If

                    If (poLegs(0).BuySell = BuySell.Sell AndAlso poLegs(1).BuySell = BuySell.Sell AndAlso poLegs(2).BuySell = BuySell.Buy) Then
                        LBSIA = True
                    End If

                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return LBSIA

        End Function

        ''' <summary>
        ''' Validates a sorted copy, so the caller's order is untouched. A null list throws at Count
        ''' and is caught, returning False.
        ''' </summary>
        Public Overrides Function IsApplicable(ByVal poLegs As List(Of IStrategyLeg), Optional ByVal CheckBuySell As Boolean = False) As Boolean
            Dim StraddleSet As Boolean = False

            Try
                If poLegs.Count = 3 AndAlso AllOptionLegs(poLegs) Then
                    Dim ValidateLegs As New List(Of IStrategyLeg)
                    ValidateLegs.AddRange(poLegs)
                    Sort(ValidateLegs)

                    For Each Leg As IStrategyLeg In ValidateLegs
                        ' base leg defines valid strategy parameters
                        If Not Leg.Market.Contract.Equals(ValidateLegs(0).Market.Contract) Then Exit Function
                        ' A leg that fails any of these tests causes Exit Function to return
                        ' False.
                        If Not Leg.Market.ExpiryDate = ValidateLegs(0).Market.ExpiryDate Then Exit Function
                        If Not Leg.Ratio = ValidateLegs(0).Ratio Then Exit Function
                    Next

                    ' The straddle legs share one strike, which must differ from the third leg's strike
                    If (ValidateLegs(0).Market.StrikePriceValue.Value = ValidateLegs(1).Market.StrikePriceValue.Value And ValidateLegs(1).Market.StrikePriceValue.Value <> ValidateLegs(2).Market.StrikePriceValue.Value) Then

                        ' Uses And, so all three type tests run. After Sort, the required order is
                        ' Call, Put, Call; if the comparer places the put first, the test fails.
                        StraddleSet = (ValidateLegs(0).Market.ContractType = ContractType.Call And
                                   ValidateLegs(1).Market.ContractType = ContractType.Put And
                                   ValidateLegs(2).Market.ContractType = ContractType.Call)

                        ' The side check applies only to a matching shape and only when
                        ' CheckBuySell is True.
                        If (StraddleSet AndAlso
                        CheckBuySell = True) Then
                            StraddleSet = LegBuySellIsApplicable(ValidateLegs)
                        End If
                    End If
                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return StraddleSet
        End Function

        ''' <summary>
        ''' True only for Buy, Buy, Sell in helper order. The mirror pattern Sell, Sell, Buy gives
        ''' False, as does a count other than three.
        ''' </summary>
        Public Overrides Function IsBuySideBiased(ByVal legs As List(Of IStrategyLeg)) As Boolean
            Dim buySideBiased As Boolean
            Try
                Dim copy As New List(Of IStrategyLeg)
                copy.AddRange(legs)
                Sort(copy)

                If copy.Count = 3 Then
                    buySideBiased = copy(0).BuySell = BuySell.Buy AndAlso copy(1).BuySell = BuySell.Buy AndAlso
                    copy(2).BuySell = BuySell.Sell
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return buySideBiased
        End Function

        ''' <summary>
        ''' Sorts in place, then fixes up the result. If the first two legs do not share a strike,
        ''' the first leg is moved to the end. For example, strikes 110, 100, 100 become 100, 100,
        ''' 110.
        ''' </summary>
        Private Sub Sort(poLegs As List(Of IStrategyLeg))
            poLegs.Sort(New StraddlevsCallComparer)
            ' The rotation happens only with exactly three legs; other counts get just the
            ' comparer sort.
            If (poLegs.Count = 3 AndAlso poLegs(0).Market.StrikePriceValue.Value <> poLegs(1).Market.StrikePriceValue.Value) Then
                ' Adding before removing keeps the reference available without a temporary. The
                ' list briefly holds four entries, and RemoveAt(0) then drops the original first
                ' slot.
                poLegs.Add(poLegs(0))
                poLegs.RemoveAt(0)
            End If
        End Sub

        ''' <summary>
        ''' Because the check demands one of the two side patterns, a Sell, Sell, Buy position
        ''' qualifies and is rewritten to Buy, Buy, Sell. Other lists return False unchanged.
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
