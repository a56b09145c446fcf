' Recognises and normalises a three-way option strategy: three legs on the same contract, expiry
' and ratio at three distinct strikes, where two legs share a contract type and the third has a
' different one. The private Sort fixes the positions that every other method indexes, so the
' checks and ApplyStrategy agree on which leg is which. IsApplicable and IsBuySideBiased read
' sorted copies, while ApplyStrategy and SortToCMEStandards reorder the caller's list and
' overwrite sides. Exceptions are traced and yield False or an unchanged list.
Imports DALLEDEX.T4Screen2.OptionStrategies.Definitions
Imports DALLEDEX.T4Screen2.OptionStrategies.Templates

Namespace OptionStrategies.Templates.CME
    Friend Class ThreeWayTemplate
        Inherits StrategyTemplateBase

        Overrides ReadOnly Property name() As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType, "ThreeWay")
            End Get
        End Property

        ''' <summary>
        ''' Sides are set by sorted position: Buy, Sell, Sell when buy-biased, and Sell, Buy, Buy
        ''' otherwise. Lists that are not exactly three legs are left alone.
        ''' </summary>
        Public Overrides Sub ApplyStrategy(ByRef poLegs As List(Of IStrategyLeg), ByVal buySideBiased As Boolean)
            Try
                If Not poLegs Is Nothing AndAlso poLegs.Count = 3 Then
                    Sort(poLegs)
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
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Valid only as Buy, Sell, Sell or its mirror Sell, Buy, Buy, read on a list already
        ''' ordered by Sort.
        ''' </summary>
        Private Function LegBuySellIsApplicable(ByVal poLegs As List(Of IStrategyLeg)) As Boolean
            Dim lReturn As Boolean = False
            Try
                If Not poLegs Is Nothing AndAlso poLegs.Count = 3 Then
                    If poLegs(0).BuySell = BuySell.Buy AndAlso _
                       poLegs(1).BuySell = BuySell.Sell AndAlso _
                       poLegs(2).BuySell = BuySell.Sell Then
                        lReturn = True
                    End If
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

        Public Overrides Function IsApplicable(ByVal poLegs As List(Of IStrategyLeg), _
                             Optional ByVal CheckBuySell As Boolean = False) As Boolean
            Dim lReturn As Boolean = False
            Try
                ' A Nothing list fails on Count and is caught, so the result is False.
                If poLegs.Count = 3 AndAlso AllOptionLegs(poLegs) Then
                    Dim lSortedList As List(Of IStrategyLeg) = New List(Of IStrategyLeg)
                    lSortedList.AddRange(poLegs)
                    Sort(lSortedList)

                    ' The first leg that differs from leg 0 in contract, expiry or ratio ends the
                    ' check at once with False.
                    For Each leg As IStrategyLeg In lSortedList
                        If Not leg.Market.Contract.Equals(lSortedList(0).Market.Contract) OrElse leg.Market.ExpiryDate <> lSortedList(0).Market.ExpiryDate OrElse leg.Ratio <> lSortedList(0).Ratio Then
                            Return False
                        End If
                    Next

                    ' Legs 0 and 1 must have the same type and leg 2 a different one. All three
                    ' strikes must differ pairwise, so any two equal strikes reject the set.
                    lReturn = lSortedList(0).Market.ContractType = lSortedList(1).Market.ContractType AndAlso _
                        lSortedList(2).Market.ContractType <> lSortedList(1).Market.ContractType AndAlso _
                        lSortedList(0).Market.StrikePriceValue.Value <> lSortedList(1).Market.StrikePriceValue.Value AndAlso _
                        lSortedList(1).Market.StrikePriceValue.Value <> lSortedList(2).Market.StrikePriceValue.Value AndAlso _
                        lSortedList(0).Market.StrikePriceValue.Value <> lSortedList(2).Market.StrikePriceValue.Value

                    If lReturn AndAlso CheckBuySell Then
                        lReturn = Me.LegBuySellIsApplicable(lSortedList)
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
                ' Works on a sorted copy, so the caller's order is untouched.
                Dim copy As New List(Of IStrategyLeg)
                copy.AddRange(legs)
                Sort(copy)
                If copy.Count = 3 Then
                    ' True only for Buy, Sell, Sell; the mirror pattern and any other mix return
                    ' False.
                    lReturn = copy(0).BuySell = BuySell.Buy AndAlso copy(1).BuySell = BuySell.Sell AndAlso copy(2).BuySell = BuySell.Sell
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lReturn
        End Function

        Private Sub Sort(ByVal poLegs As List(Of IStrategyLeg))
            poLegs.Sort(New Comparers.StrikePriceComparer())

            ' Example: if the comparer yields A, B, C and B is a call, Reverse gives C, B, A and
            ' Reverse(0, 2) gives B, C, A. Otherwise only the swap runs, giving B, A, C. In both
            ' cases the comparer's middle leg ends up at index 0.
            If poLegs.Count = 3 Then
                If poLegs(1).Market.ContractType = ContractType.Call Then
                    poLegs.Reverse()
                End If
                poLegs.Reverse(0, 2)
            End If
        End Sub

        Public Overrides Function SortToCMEStandards(ByRef poLegs As List(Of IStrategyLeg)) As Boolean
            Dim lReturn As Boolean = False

            ' Only sets already in a valid side pattern pass, and both patterns are then rewritten
            ' to Buy, Sell, Sell.
            If IsApplicable(poLegs, True) Then
                ApplyStrategy(poLegs, True)
                lReturn = True
            End If

            Return lReturn
        End Function
    End Class
End Namespace
