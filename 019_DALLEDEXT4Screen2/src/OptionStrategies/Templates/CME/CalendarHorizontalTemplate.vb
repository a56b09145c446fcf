' Recognises a two-leg option combination with the same contract, strike, call/put type and ratio
' at two different expiries, and gives the legs opposite sides. Every method orders legs with
' ExpiryComparer: IsApplicable and IsBuySideBiased on copies, ApplyStrategy on the caller's list.
' IsApplicable requires position 0 to hold the strictly later expiry. The standardising method
' validates with side checking, then applies the buy-side assignment, which buys the later-dated
' leg.
Namespace OptionStrategies.Templates.CME

    Friend Class CalendarHorizontalTemplate
        Inherits StrategyTemplateBase

        Public Overrides ReadOnly Property name() As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType(), "Horizontal")
            End Get
        End Property

        ''' <summary>
        ''' Only lists of exactly two legs are changed. After the in-place sort, the first leg gets
        ''' Buy when buySideBiased and Sell otherwise, and the second gets the opposite.
        ''' </summary>
        Public Overrides Sub ApplyStrategy(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg), buySideBiased As Boolean)
            Try
                If poLegs Is Nothing OrElse poLegs.Count <> 2 Then
                    Return
                End If
                poLegs.Sort(New OptionStrategies.Comparers.ExpiryComparer)
                If buySideBiased Then
                    poLegs(0).BuySell = BuySell.Buy
                    poLegs(1).BuySell = BuySell.Sell
                Else
                    poLegs(0).BuySell = BuySell.Sell
                    poLegs(1).BuySell = BuySell.Buy
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Accepts either order of opposite sides; matching sides fail. The checks run in the
        ''' reverse order of the diagonal template's but give the same result.
        ''' </summary>
        Private Function LegBuySellIsApplicable(ByVal poLegs As List(Of IStrategyLeg)) As Boolean
            Dim bCorrectBuySellSpecification As Boolean = False
            Try

                If poLegs Is Nothing OrElse poLegs.Count <> 2 Then Return False

                If poLegs(0).BuySell = BuySell.Sell AndAlso poLegs(1).BuySell = BuySell.Buy Then bCorrectBuySellSpecification = True
                If poLegs(0).BuySell = BuySell.Buy AndAlso poLegs(1).BuySell = BuySell.Sell Then bCorrectBuySellSpecification = True

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return bCorrectBuySellSpecification
        End Function

        Public Overrides Function IsApplicable(ByVal poLegs As System.Collections.Generic.List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
            Dim bApplicable As Boolean = False

            Try
                ' A Nothing list throws on Count, and the Catch turns that into False.
                If poLegs.Count <> 2 OrElse Not AllOptionLegs(poLegs) Then
                    Return False
                End If
                Dim legs As New List(Of IStrategyLeg)
                legs.AddRange(poLegs)
                legs.Sort(New OptionStrategies.Comparers.ExpiryComparer)
                ' Strike, type and ratio must match, and legs(0) must expire strictly later than
                ' legs(1). For example, two calls at strike 100 with a later and an earlier expiry
                ' pass. A strike of 105 on either leg fails here and falls to the diagonal
                ' template instead.
                bApplicable = legs(0).Market.Contract.Equals(legs(1).Market.Contract) AndAlso (legs(0).Market.StrikePriceValue.value = legs(1).Market.StrikePriceValue.value AndAlso legs(0).Market.ContractType = legs(1).Market.ContractType AndAlso legs(0).Ratio = legs(1).Ratio) AndAlso legs(0).Market.ExpiryDate > legs(1).Market.ExpiryDate
                If bApplicable AndAlso CheckBuySell Then
                    bApplicable = LegBuySellIsApplicable(legs)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return bApplicable
        End Function

        ''' <summary>
        ''' True only for two legs whose expiry order reads Buy, Sell; a copy is sorted, so the
        ''' caller's order is kept.
        ''' </summary>
        Public Overrides Function IsBuySideBiased(legs As System.Collections.Generic.List(Of IStrategyLeg)) As Boolean
            Dim bBuySideBiased As Boolean = False
            Try
                Dim sortedlegs As New List(Of IStrategyLeg)
                sortedlegs.AddRange(legs)
                sortedlegs.Sort(New OptionStrategies.Comparers.ExpiryComparer)
                If sortedlegs.Count = 2 Then
                    bBuySideBiased = sortedlegs(0).BuySell = BuySell.Buy AndAlso sortedlegs(1).BuySell = BuySell.Sell
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return bBuySideBiased
        End Function

        ''' <summary>
        ''' Side-checked validation followed by ApplyStrategy rewrites a Sell/Buy pair to Buy/Sell.
        ''' On failure the list is untouched and False is returned.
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
