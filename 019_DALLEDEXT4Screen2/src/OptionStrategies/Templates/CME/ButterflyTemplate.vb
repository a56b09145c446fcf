' Recognises a three-leg option combination of one contract, expiry and call/put type, whose
' middle strike lies equally far from the outer two and carries twice their ratio, and assigns its
' sides. Each method orders legs with StrikePriceWithPutComparer. IsApplicable and IsBuySideBiased
' sort a copy, while ApplyStrategy sorts the caller's list, so positions 0 to 2 refer to the same
' legs in all of them. The standardising method runs IsApplicable with side checking and then
' ApplyStrategy, which leaves the sides as Buy, Sell, Buy. Exceptions are traced and yield False
' or no change.
Namespace OptionStrategies.Templates.CME

    Friend Class ButterflyTemplate
        Inherits StrategyTemplateBase

        Public Overrides ReadOnly Property name() As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType(), "Butterfly")
            End Get
        End Property

        ''' <summary>
        ''' Only lists of exactly three legs are touched. After sorting, the outer legs (positions 0
        ''' and 2) share one side and the middle leg gets the other.
        ''' </summary>
        Public Overrides Sub ApplyStrategy(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg), buySideBiased As Boolean)
            Try
                If poLegs Is Nothing OrElse poLegs.Count <> 3 Then
                    Return
                End If
                poLegs.Sort(New OptionStrategies.Comparers.StrikePriceWithPutComparer)
                If buySideBiased Then
                    poLegs(0).BuySell = BuySell.Buy
                    poLegs(1).BuySell = BuySell.Sell
                    poLegs(2).BuySell = BuySell.Buy
                Else
                    poLegs(0).BuySell = BuySell.Sell
                    poLegs(1).BuySell = BuySell.Buy
                    poLegs(2).BuySell = BuySell.Sell
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Both accepted patterns have matching outer legs and an opposite middle, so any input
        ''' where the wings differ, or where the middle matches a wing, fails.
        ''' </summary>
        Private Function LegBuySellIsApplicable(ByVal poLegs As List(Of IStrategyLeg)) As Boolean
            Dim bCorrectBuySellSpecification As Boolean = False
            Try

                If poLegs Is Nothing OrElse poLegs.Count <> 3 Then Return False

                If poLegs(0).BuySell = BuySell.Buy AndAlso poLegs(1).BuySell = BuySell.Sell AndAlso poLegs(2).BuySell = BuySell.Buy Then bCorrectBuySellSpecification = True
                If poLegs(0).BuySell = BuySell.Sell AndAlso poLegs(1).BuySell = BuySell.Buy AndAlso poLegs(2).BuySell = BuySell.Sell Then bCorrectBuySellSpecification = True

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return bCorrectBuySellSpecification
        End Function

        Public Overrides Function IsApplicable(ByVal poLegs As System.Collections.Generic.List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
            Dim bApplicable As Boolean = False

            Try

                ' The copy is sorted before the count check, so the comparer runs even on lists
                ' that are then rejected. A Nothing list fails in AddRange, and the Catch returns
                ' False.
                Dim legs As New List(Of IStrategyLeg)
                legs.AddRange(poLegs)
                legs.Sort(New OptionStrategies.Comparers.StrikePriceWithPutComparer)
                If legs.Count <> 3 OrElse Not AllOptionLegs(poLegs) Then
                    Return False
                End If
                ' Every leg must match the first sorted leg on contract, expiry and call/put type,
                ' so a mix of calls and puts is rejected here.
                For Each leg In legs
                    If Not leg.Market.Contract.Equals(legs(0).Market.Contract) Then
                        Return False
                    End If
                    If leg.Market.ExpiryDate <> legs(0).Market.ExpiryDate Then
                        Return False
                    End If
                    If leg.Market.ContractType <> legs(0).Market.ContractType Then
                        Return False
                    End If
                Next
                ' Ratios must be in 1:2:1 proportion and the strike gaps equal in size. For
                ' example, strikes 90, 100, 110 with ratios 1, 2, 1 give gaps of 10 and 10 and
                ' pass, while ratios 1, 2, 2 fail. Math.Abs makes the gap test independent of the
                ' direction in which the comparer orders strikes.
                bApplicable = legs(0).Ratio = legs(2).Ratio AndAlso legs(1).Ratio = 2 * legs(0).Ratio AndAlso Math.Abs(legs(0).Market.StrikePriceValue.value - legs(1).Market.StrikePriceValue.value) = Math.Abs(legs(1).Market.StrikePriceValue.value - legs(2).Market.StrikePriceValue.value)
                If bApplicable AndAlso CheckBuySell Then
                    bApplicable = LegBuySellIsApplicable(legs)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return bApplicable
        End Function

        ''' <summary>
        ''' True only for three legs reading Buy, Sell, Buy in sorted order; a copy is sorted, so
        ''' the caller's order is kept.
        ''' </summary>
        Public Overrides Function IsBuySideBiased(legs As System.Collections.Generic.List(Of IStrategyLeg)) As Boolean
            Dim bBuySideBiased As Boolean = False
            Try
                Dim sortedlegs As New List(Of IStrategyLeg)
                sortedlegs.AddRange(legs)
                sortedlegs.Sort(New OptionStrategies.Comparers.StrikePriceWithPutComparer)
                If sortedlegs.Count = 3 Then
                    bBuySideBiased = sortedlegs(0).BuySell = BuySell.Buy AndAlso sortedlegs(1).BuySell = BuySell.Sell AndAlso sortedlegs(2).BuySell = BuySell.Buy
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return bBuySideBiased
        End Function

        ''' <summary>
        ''' Side-checked validation followed by ApplyStrategy turns a Sell, Buy, Sell input into
        ''' Buy, Sell, Buy. On failure nothing changes and False is returned.
        ''' </summary>
        Public Overrides Function SortToCMEStandards(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg)) As Boolean
            Dim bSuccess As Boolean = False
            If IsApplicable(poLegs, True) Then
                ApplyStrategy(poLegs, True)
                bSuccess = True
            End If
            Return bSuccess
        End Function
    End Class

End Namespace
