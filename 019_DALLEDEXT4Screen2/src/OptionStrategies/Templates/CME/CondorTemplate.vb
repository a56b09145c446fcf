' Recognises a four-leg option combination of one contract, expiry, ratio and call/put type with
' evenly spaced strikes, and assigns sides so the outer legs oppose the inner pair. Legs are
' ordered with StrikePriceWithPutComparer. IsApplicable also reverses its copy when the first
' sorted leg is a put, while ApplyStrategy and IsBuySideBiased do not. The reversal changes no
' result, because both side patterns (Buy-Sell-Sell-Buy and Sell-Buy-Buy-Sell) read the same
' backwards and the spacing test uses absolute gaps. The standardising method validates with side
' checking, then applies the buy-side pattern to the caller's list.
Namespace OptionStrategies.Templates.CME

    Friend Class CondorTemplate
        Inherits StrategyTemplateBase

        Public Overrides ReadOnly Property name() As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType(), "Condor")
            End Get
        End Property

        ''' <summary>
        ''' Only lists of exactly four legs are changed. After the in-place sort, the wings
        ''' (positions 0 and 3) get one side and the body (positions 1 and 2) the other.
        ''' </summary>
        Public Overrides Sub ApplyStrategy(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg), buySideBiased As Boolean)
            Try
                If poLegs Is Nothing OrElse poLegs.Count <> 4 Then
                    Return
                End If
                poLegs.Sort(New OptionStrategies.Comparers.StrikePriceWithPutComparer)
                If buySideBiased Then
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
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Accepts only wings opposite the body, in either direction; for example Buy, Sell, Buy,
        ''' Sell fails because legs 2 and 3 break the pattern.
        ''' </summary>
        Private Function LegBuySellIsApplicable(ByVal poLegs As List(Of IStrategyLeg)) As Boolean
            Dim bCorrectBuySellSpecification As Boolean = False
            Try
                If poLegs Is Nothing OrElse poLegs.Count <> 4 Then Return False

                If poLegs(0).BuySell = BuySell.Buy AndAlso poLegs(1).BuySell = BuySell.Sell AndAlso poLegs(2).BuySell = BuySell.Sell AndAlso poLegs(3).BuySell = BuySell.Buy Then bCorrectBuySellSpecification = True
                If poLegs(0).BuySell = BuySell.Sell AndAlso poLegs(1).BuySell = BuySell.Buy AndAlso poLegs(2).BuySell = BuySell.Buy AndAlso poLegs(3).BuySell = BuySell.Sell Then bCorrectBuySellSpecification = True

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return bCorrectBuySellSpecification
        End Function

        Public Overrides Function IsApplicable(ByVal poLegs As System.Collections.Generic.List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
            Dim bApplicable As Boolean = False
            Try
                ' A Nothing list throws on Count, and the Catch turns that into False.
                If poLegs.Count <> 4 OrElse Not AllOptionLegs(poLegs) Then
                    Return False
                End If
                ' The copy lets the sort and the reversal below work without reordering the
                ' caller's list.
                Dim legs As New List(Of IStrategyLeg)
                legs.AddRange(poLegs)
                legs.Sort(New OptionStrategies.Comparers.StrikePriceWithPutComparer)
                'Reverse order if call spread vs. put spread
                If legs(0).Market.ContractType = ContractType.Put Then
                    ' Reversing the whole list keeps gap sizes and the symmetric side patterns
                    ' unchanged, so only which leg sits at index 0 differs.
                    legs.Reverse()
                End If
                ' Every leg must match legs(0) on contract, expiry, ratio and call/put type, so
                ' after this loop all four legs are calls or all four are puts.
                For Each leg In legs
                    If Not leg.Market.Contract.Equals(legs(0).Market.Contract) Then
                        Return False
                    End If
                    If leg.Market.ExpiryDate <> legs(0).Market.ExpiryDate Then
                        Return False
                    End If
                    If leg.Ratio <> legs(0).Ratio Then
                        Return False
                    End If
                    If leg.Market.ContractType <> legs(0).Market.ContractType Then
                        Return False
                    End If
                Next
                ' Three equal absolute gaps are required. For example, strikes 90, 100, 110, 120
                ' give 10, 10, 10 and pass, while 90, 100, 105, 120 give 10, 5, 15 and fail.
                bApplicable = Math.Abs(legs(0).Market.StrikePriceValue.value - legs(1).Market.StrikePriceValue.value) = Math.Abs(legs(1).Market.StrikePriceValue.value - legs(2).Market.StrikePriceValue.value) AndAlso Math.Abs(legs(1).Market.StrikePriceValue.value - legs(2).Market.StrikePriceValue.value) = Math.Abs(legs(2).Market.StrikePriceValue.value - legs(3).Market.StrikePriceValue.value)
                If bApplicable AndAlso CheckBuySell Then
                    bApplicable = LegBuySellIsApplicable(legs)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return bApplicable
        End Function

        ''' <summary>
        ''' Sorts without the put reversal. Buy, Sell, Sell, Buy reads the same either way, so the
        ''' answer agrees with the order IsApplicable checks.
        ''' </summary>
        Public Overrides Function IsBuySideBiased(legs As System.Collections.Generic.List(Of IStrategyLeg)) As Boolean
            Dim bBuySideBiased As Boolean = False
            Try
                Dim sortedlegs As New List(Of IStrategyLeg)
                sortedlegs.AddRange(legs)
                sortedlegs.Sort(New OptionStrategies.Comparers.StrikePriceWithPutComparer)
                If sortedlegs.Count = 4 Then
                    bBuySideBiased = sortedlegs(0).BuySell = BuySell.Buy AndAlso sortedlegs(1).BuySell = BuySell.Sell AndAlso sortedlegs(2).BuySell = BuySell.Sell AndAlso sortedlegs(3).BuySell = BuySell.Buy
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return bBuySideBiased
        End Function

        ''' <summary>
        ''' Side-checked validation followed by ApplyStrategy rewrites Sell, Buy, Buy, Sell to Buy,
        ''' Sell, Sell, Buy. On failure nothing changes and False is returned.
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
