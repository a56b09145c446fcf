' Recognises a four-leg option combination built from two strike pairs, each pair holding a call
' and a put at one strike, and assigns buy and sell sides to its legs. IsApplicable works on a
' copy of the legs. It checks that they share contract, expiry and ratio, orders them with the
' private Sort, and then tests strikes and call/put types by position. IsBuySideBiased and
' ApplyStrategy use the same Sort, so positions 0 to 3 refer to the same legs in every method.
' Exceptions are traced, and the method then returns False or makes no change.
Namespace OptionStrategies.Templates.CME

    Friend Class BoxTemplate
        Inherits StrategyTemplateBase
    
        Public Overrides ReadOnly Property name() As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType(), "Box")
            End Get
        End Property

        ''' <summary>
        ''' Sorts the caller's list in place, then writes alternating sides by position: Buy, Sell,
        ''' Buy, Sell when buySideBiased, and the mirror otherwise. A Nothing list or one with fewer
        ''' than four legs is left untouched. A longer list passes the guard, but only its first
        ''' four legs get sides, and Sort skips its swap.
        ''' </summary>
        Public Overrides Sub ApplyStrategy(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg), buySideBiased As Boolean)
            Try
                If poLegs Is Nothing OrElse poLegs.Count < 4 Then
                    Return
                End If
                Sort(poLegs)
                If buySideBiased Then
                    poLegs(0).BuySell = BuySell.Buy
                    poLegs(1).BuySell = BuySell.Sell
                    poLegs(2).BuySell = BuySell.Buy
                    poLegs(3).BuySell = BuySell.Sell
                Else

                    poLegs(0).BuySell = BuySell.Sell
                    poLegs(1).BuySell = BuySell.Buy
                    poLegs(2).BuySell = BuySell.Sell
                    poLegs(3).BuySell = BuySell.Buy
                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Accepts only the two alternating patterns, Buy-Sell-Buy-Sell or its mirror, on legs
        ''' already in Sort order; a run such as Buy, Buy fails. IsApplicable passes its sorted
        ''' copy, so positions match the ones ApplyStrategy writes.
        ''' </summary>
        Private Function LegBuySellIsApplicable(ByVal poLegs As List(Of IStrategyLeg)) As Boolean
            Dim bCorrectBuySellSpecification As Boolean = False
            Try

                If poLegs Is Nothing OrElse poLegs.Count < 4 Then Return False

                If poLegs(0).BuySell = BuySell.Buy AndAlso poLegs(1).BuySell = BuySell.Sell AndAlso poLegs(2).BuySell = BuySell.Buy AndAlso poLegs(3).BuySell = BuySell.Sell Then bCorrectBuySellSpecification = True
                If poLegs(0).BuySell = BuySell.Sell AndAlso poLegs(1).BuySell = BuySell.Buy AndAlso poLegs(2).BuySell = BuySell.Sell AndAlso poLegs(3).BuySell = BuySell.Buy Then bCorrectBuySellSpecification = True

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return bCorrectBuySellSpecification
        End Function

        Public Overrides Function IsApplicable(ByVal poLegs As System.Collections.Generic.List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
            Dim bApplicable As Boolean = False

            Try
                ' Exactly four option legs are required. A Nothing list throws on Count, and the
                ' Catch turns that into False.
                If poLegs.Count <> 4 OrElse Not AllOptionLegs(poLegs) Then
                    Return False
                End If
                ' Copying keeps the caller's list order unchanged while Sort reorders this local
                ' list; the leg objects themselves are shared.
                Dim legs As New List(Of IStrategyLeg)
                legs.AddRange(poLegs)
                ' Every leg is compared with the first, so all four must share contract, expiry
                ' date and ratio; any mismatch returns False at once.
                For Each leg In legs
                    If Not leg.IsOption Then
                        Return False
                    End If
                    If Not leg.Market.Contract.Equals(legs(0).Market.Contract) Then
                        Return False
                    End If
                    If leg.Market.ExpiryDate <> legs(0).Market.ExpiryDate Then
                        Return False
                    End If
                    If leg.Ratio <> legs(0).Ratio Then
                        Return False
                    End If
                Next
                Sort(legs)
                ' Strikes must pair up as legs 0/1 and legs 2/3, with the two pairs at different
                ' strikes. For example, 100, 100, 110, 110 passes, while 100, 100, 100, 100 fails
                ' on the last clause. The sorted types must then read Call, Put, Put, Call.
                If (legs(0).Market.StrikePriceValue.value = legs(1).Market.StrikePriceValue.value AndAlso legs(2).Market.StrikePriceValue.value = legs(3).Market.StrikePriceValue.value) AndAlso Not (legs(1).Market.StrikePriceValue.value = legs(2).Market.StrikePriceValue.value) Then
                    bApplicable = (legs(0).Market.ContractType = ContractType.Call AndAlso legs(1).Market.ContractType = ContractType.Put AndAlso legs(2).Market.ContractType = ContractType.Put AndAlso legs(3).Market.ContractType = ContractType.Call)
                    If bApplicable AndAlso CheckBuySell Then
                        bApplicable = LegBuySellIsApplicable(legs)
                    End If
                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return bApplicable
        End Function

        ''' <summary>
        ''' True only for exactly four legs whose Sort order reads Buy, Sell, Buy, Sell; the mirror
        ''' pattern, other counts and errors all give False.
        ''' </summary>
        Public Overrides Function IsBuySideBiased(legs As System.Collections.Generic.List(Of IStrategyLeg)) As Boolean
            Dim bBuySideBiased As Boolean = False
            Try
                Dim sortedlegs As New List(Of IStrategyLeg)
                sortedlegs.AddRange(legs)
                Sort(sortedlegs)
                If sortedlegs.Count = 4 Then
                    bBuySideBiased = sortedlegs(0).BuySell = BuySell.Buy AndAlso sortedlegs(1).BuySell = BuySell.Sell AndAlso sortedlegs(2).BuySell = BuySell.Buy AndAlso sortedlegs(3).BuySell = BuySell.Sell
                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return bBuySideBiased
        End Function

        ''' <summary>
        ''' Validates with side checking on, then normalises. Either accepted pattern is rewritten
        ''' to Buy, Sell, Buy, Sell, so a Sell, Buy, Sell, Buy input comes out flipped. If
        ''' validation fails, the list is left alone and False is returned.
        ''' </summary>
        Public Overrides Function SortToCMEStandards(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg)) As Boolean
            Dim bSuccess As Boolean = False
            If IsApplicable(poLegs, True) Then
                ApplyStrategy(poLegs, True)
                bSuccess = True
            End If
            Return bSuccess
        End Function

        ''' <summary>
        ''' ByVal still passes the list reference, so the caller's list is the one sorted. With
        ''' exactly four legs, Reverse(2, 2) swaps only positions 2 and 3. The strike and type
        ''' checks in IsApplicable and the side patterns elsewhere all assume the order that
        ''' results.
        ''' </summary>
        Private Sub Sort(ByVal poLegs As List(Of IStrategyLeg))
            poLegs.Sort(New OptionStrategies.Comparers.StraddlevsCallComparer)
            If poLegs.Count = 4 Then
                poLegs.Reverse(2, 2)
            End If
        End Sub
    End Class

End Namespace
