' Recognises and normalises a three-leg option strategy: one call and one put at a shared strike,
' plus a second put at another strike, all on the same contract, expiry and ratio. The private
' Sort sets the order that every method reads, so indexes 0 and 1 are the equal-strike pair and
' index 2 is the odd put. IsApplicable and IsBuySideBiased work on sorted copies. ApplyStrategy
' and SortToCMEStandards reorder the caller's list and overwrite sides on its legs. Exceptions are
' traced and give False or leave the list as it was.
Imports DALLEDEX.T4Screen2.OptionStrategies.Definitions
Imports DALLEDEX.T4Screen2.OptionStrategies.Templates

Namespace OptionStrategies.Templates.CME
    Friend Class ThreeWayStraddlevsPutTemplate
        Inherits StrategyTemplateBase

        Overrides ReadOnly Property name() As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType, "ThreeWayStraddleVsPut")
            End Get
        End Property

        ''' <summary>
        ''' Sorts the caller's list in place, then sets sides by position: Buy, Buy, Sell when
        ''' buy-biased, and Sell, Sell, Buy otherwise. A list that is Nothing or does not hold
        ''' exactly three legs is left unchanged.
        ''' </summary>
        Public Overrides Sub ApplyStrategy(ByRef poLegs As List(Of IStrategyLeg), ByVal buySideBiased As Boolean)
            Try
                If Not poLegs Is Nothing AndAlso poLegs.Count = 3 Then
                    Sort(poLegs)
                    If buySideBiased Then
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
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Expects an already sorted list and accepts only the two patterns ApplyStrategy can
        ''' write; any other mix of sides returns False.
        ''' </summary>
        Private Function LegBuySellIsApplicable(ByVal poLegs As List(Of IStrategyLeg)) As Boolean
            Dim lReturn As Boolean = False
            Try
                If Not poLegs Is Nothing AndAlso poLegs.Count = 3 Then
                    If poLegs(0).BuySell = BuySell.Buy AndAlso _
                       poLegs(1).BuySell = BuySell.Buy AndAlso _
                       poLegs(2).BuySell = BuySell.Sell Then
                        lReturn = True
                    End If
                    If poLegs(0).BuySell = BuySell.Sell AndAlso _
                       poLegs(1).BuySell = BuySell.Sell AndAlso _
                       poLegs(2).BuySell = BuySell.Buy Then
                        lReturn = True
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lReturn
        End Function

        Public Overrides Function IsApplicable(ByVal poLegs As List(Of IStrategyLeg), _
            Optional ByVal CheckBuySell As Boolean = False) As Boolean
            Dim lReturn As Boolean = False
            Try
                ' A Nothing list throws on Count, and the Catch below turns that into False.
                If poLegs.Count = 3 AndAlso AllOptionLegs(poLegs) Then
                    Dim lSortedList As List(Of IStrategyLeg) = New List(Of IStrategyLeg)
                    lSortedList.AddRange(poLegs)
                    Sort(lSortedList)
                    ' Every leg is compared with the first sorted leg, so a single difference in
                    ' contract, expiry or ratio rejects the whole set.
                    For Each leg As IStrategyLeg In lSortedList
                        If Not leg.Market.Contract.Equals(lSortedList(0).Market.Contract) OrElse leg.Market.ExpiryDate <> lSortedList(0).Market.ExpiryDate OrElse leg.Ratio <> lSortedList(0).Ratio Then
                            Return False
                        End If
                    Next

                    ' After Sort, legs 0 and 1 must share a strike and leg 2 must differ from it.
                    ' Only then are the types required to read Call, Put, Put.
                    If lSortedList(0).Market.StrikePriceValue.Value = lSortedList.Item(1).Market.StrikePriceValue.Value And _
                        Not lSortedList(1).Market.StrikePriceValue.Value = lSortedList(2).Market.StrikePriceValue.Value Then
                        lReturn = (lSortedList(0).Market.ContractType = ContractType.Call) And _
                        (lSortedList(1).Market.ContractType = ContractType.Put) And _
                        (lSortedList(2).Market.ContractType = ContractType.Put)

                        If lReturn AndAlso CheckBuySell Then
                            lReturn = Me.LegBuySellIsApplicable(lSortedList)
                        End If
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lReturn
        End Function

        Public Overrides Function IsBuySideBiased(ByVal legs As List(Of IStrategyLeg)) As Boolean
            Dim lReturn As Boolean = False
            Try
                ' Works on a copy so the caller's order is kept. A Nothing list makes AddRange
                ' throw, which is caught and gives False.
                Dim copy As New List(Of IStrategyLeg)
                copy.AddRange(legs)
                Sort(copy)
                If copy.Count = 3 Then
                    ' Only Buy, Buy, Sell counts as buy-biased; the mirror Sell, Sell, Buy and
                    ' every other pattern return False.
                    lReturn = copy(0).BuySell = BuySell.Buy AndAlso copy(1).BuySell = BuySell.Buy AndAlso copy(2).BuySell = BuySell.Sell
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lReturn
        End Function

        Private Sub Sort(ByVal poLegs As List(Of IStrategyLeg))
            poLegs.Sort(New Comparers.StraddlevsPutComparer)
            If poLegs.Count = 3 Then
                ' When leg 1 does not share leg 0's strike, it is moved to the end. Example:
                ' strikes 100, 95, 100 become 100, 95, 100, 95 after Add, and 100, 100, 95 after
                ' RemoveAt(1).
                If Not poLegs(0).Market.StrikePriceValue.Value = poLegs(1).Market.StrikePriceValue.Value Then
                    poLegs.Add(poLegs(1))
                    poLegs.RemoveAt(1)
                End If
            End If
        End Sub

        Public Overrides Function SortToCMEStandards(ByRef poLegs As List(Of IStrategyLeg)) As Boolean
            Dim lReturn As Boolean = False

            ' With CheckBuySell True, only sets already in one of the two valid patterns pass, and
            ' both patterns are then rewritten to Buy, Buy, Sell.
            If IsApplicable(poLegs, True) Then
                ApplyStrategy(poLegs, True)
                lReturn = True
            End If

            Return lReturn
        End Function
    End Class
End Namespace
