Imports DALLEDEX.T4Screen2.OptionStrategies.Definitions
Imports DALLEDEX.T4Screen2.OptionStrategies.Templates

Namespace OptionStrategies.Templates.CME
    ''' <summary>
    ''' Recognizes three legs of one contract, expiry, option type and ratio with evenly spaced
    ''' strikes.
    ''' </summary>
    Friend Class XmasTreeTemplate
        Inherits StrategyTemplateBase

        Overrides ReadOnly Property name() As String
            Get
                ' The display name is looked up through the resource manager with this type and
                ' the key "XmasTree", not hard-coded.
                Return ResourceManager.GetResourceString(Me.GetType, "XmasTree")
            End Get
        End Property

        ''' <summary>
        ''' Sides are written onto the leg objects themselves, so the caller sees them even without
        ''' the ByRef. A list that is Nothing or does not have exactly three legs is left unsorted
        ''' and unchanged.
        ''' </summary>
        Public Overrides Sub ApplyStrategy(ByRef poLegs As List(Of IStrategyLeg), ByVal buySideBiased As Boolean)
            Try
                If Not poLegs Is Nothing AndAlso poLegs.Count = 3 Then
                    ' Buy-biased buys the first leg after sorting and sells the other two; the
                    ' caller's list is reordered in place.
                    poLegs.Sort(New Comparers.StrikePriceWithPutComparer)
                    If buySideBiased Then
                        poLegs(0).BuySell = BuySell.Buy
                        poLegs(1).BuySell = BuySell.Sell
                        poLegs(2).BuySell = BuySell.Sell
                    Else
                        poLegs(0).BuySell = BuySell.Sell
                        poLegs(1).BuySell = BuySell.Buy
                        poLegs(2).BuySell = BuySell.Buy
                    End If
                End If
            Catch ex As Exception
                ' Errors are traced and swallowed, so the caller gets no signal and any side
                ' already set before the failure stays set.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Function LegBuySellIsApplicable(ByVal poLegs As List(Of IStrategyLeg)) As Boolean
            Dim lReturn As Boolean = False
            Try
                ' A list that is Nothing or does not have three legs gives False. The caller must
                ' pass legs already in comparer order, because positions are read as they stand.
                If Not poLegs Is Nothing AndAlso poLegs.Count = 3 Then
                    ' Only Buy, Sell, Sell or its mirror Sell, Buy, Buy passes, on the sorted
                    ' order.
                    If poLegs(0).BuySell = BuySell.Buy AndAlso _
                       poLegs(1).BuySell = BuySell.Sell AndAlso _
                       poLegs(2).BuySell = BuySell.Sell Then
                        lReturn = True
                    End If
                    ' This is a separate If, not an ElseIf. The two patterns exclude each other,
                    ' so either one alone sets True.
                    If poLegs(0).BuySell = BuySell.Sell AndAlso _
                       poLegs(1).BuySell = BuySell.Buy AndAlso _
                       poLegs(2).BuySell = BuySell.Buy Then
                        lReturn = True
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lReturn
        End Function

        ''' <summary>
        ''' A list that is Nothing makes Count throw. The Catch below traces that and the result is
        ''' False.
        ''' </summary>
        Public Overrides Function IsApplicable(ByVal poLegs As List(Of IStrategyLeg), _
            Optional ByVal CheckBuySell As Boolean = False) As Boolean
            Dim lReturn As Boolean = False
            Try
                If poLegs.Count = 3 AndAlso AllOptionLegs(poLegs) Then
                    ' Sorting a copy keeps the caller's order untouched, since this is only a
                    ' test.
                    Dim lSortedList As List(Of IStrategyLeg) = New List(Of IStrategyLeg)
                    lSortedList.AddRange(poLegs)
                    lSortedList.Sort(New Comparers.StrikePriceWithPutComparer)
                    For Each leg As IStrategyLeg In lSortedList
                        ' Ratio must match as well, so legs of unequal size reject the spread
                        ' here.
                        If Not leg.Market.Contract.Equals(lSortedList(0).Market.Contract) OrElse leg.Market.ExpiryDate <> lSortedList(0).Market.ExpiryDate OrElse leg.Market.ContractType <> lSortedList(0).Market.ContractType OrElse leg.Ratio <> lSortedList(0).Ratio Then
                            ' Each leg is compared with the first sorted leg, which trivially
                            ' matches itself. The first mismatch returns False straight out of the
                            ' Try.
                            Return False
                        End If
                    Next

                    ' Absolute differences make the test hold in either sort direction. Example:
                    ' 90, 100, 110 gives 10 and 10 and passes; 90, 100, 115 gives 10 and 15 and
                    ' fails.
                    lReturn = (Math.Abs(lSortedList(0).Market.StrikePriceValue.Value - lSortedList(1).Market.StrikePriceValue.Value) = _
                               Math.Abs(lSortedList(1).Market.StrikePriceValue.Value - lSortedList(2).Market.StrikePriceValue.Value))

                    ' The side pattern is checked on the sorted copy, so it uses the same order
                    ' that ApplyStrategy will impose.
                    If lReturn AndAlso CheckBuySell Then
                        lReturn = Me.LegBuySellIsApplicable(lSortedList)
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lReturn
        End Function

        ''' <summary>
        ''' Only Buy, Sell, Sell on the sorted copy counts as buy-biased. The mirror pattern and any
        ''' count other than three give False, and a list that is Nothing is traced and gives False.
        ''' </summary>
        Public Overrides Function IsBuySideBiased(ByVal legs As List(Of IStrategyLeg)) As Boolean
            Dim lReturn As Boolean = False
            Try
                Dim copy As New List(Of IStrategyLeg)
                copy.AddRange(legs)
                copy.Sort(New Comparers.StrikePriceWithPutComparer)
                ' Sorting happens before the count check, so lists of any size are sorted but only
                ' three legs are judged.
                If copy.Count = 3 Then
                    lReturn = copy(0).BuySell = BuySell.Buy AndAlso copy(1).BuySell = BuySell.Sell AndAlso copy(2).BuySell = BuySell.Sell
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lReturn
        End Function

        ''' <summary>
        ''' The result is True only when the full test, including sides, passes. Otherwise the list
        ''' keeps its order and sides.
        ''' </summary>
        Public Overrides Function SortToCMEStandards(ByRef poLegs As List(Of IStrategyLeg)) As Boolean
            Dim lReturn As Boolean = False

            ' Either side pattern passes, then the legs always come back buy-biased.
            If IsApplicable(poLegs, True) Then
                ' ApplyStrategy sorts the caller's list in place and then overwrites the sides.
                ' For example, Sell, Buy, Buy comes back as Buy, Sell, Sell in comparer order.
                ApplyStrategy(poLegs, True)
                lReturn = True
            End If

            Return lReturn
        End Function
    End Class
End Namespace
