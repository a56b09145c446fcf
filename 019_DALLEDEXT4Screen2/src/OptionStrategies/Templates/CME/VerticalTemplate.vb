' Recognises and normalises a two-leg vertical spread that meets the numbered rules in
' IsApplicable. Every method orders the legs with StrikePriceWithPutComparer, so index 0 and index
' 1 mean the same thing in the checks and in ApplyStrategy. IsApplicable and IsBuySideBiased read
' sorted copies. ApplyStrategy and SortToCMEStandards reorder the caller's list and overwrite the
' sides of its legs. Exceptions are traced and give False or leave the list unchanged.
Imports DALLEDEX.T4Screen2.OptionStrategies.Definitions
Imports DALLEDEX.T4Screen2.OptionStrategies.Templates

Namespace OptionStrategies.Templates.CME
    Friend Class VerticalTemplate
        Inherits StrategyTemplateBase

        Overrides ReadOnly Property name() As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType, "Vertical")
            End Get
        End Property

        ''' <summary>
        ''' Only the first two sorted legs get sides: Buy then Sell when buy-biased, Sell then Buy
        ''' otherwise. Any further legs are reordered by the sort but keep their sides.
        ''' </summary>
        Public Overrides Sub ApplyStrategy(ByRef poLegs As List(Of IStrategyLeg), ByVal buySideBiased As Boolean)
            Try
                If Not poLegs Is Nothing AndAlso poLegs.Count >= 2 Then
                    poLegs.Sort(New Comparers.StrikePriceWithPutComparer)
                    If buySideBiased Then
                        poLegs(0).BuySell = BuySell.Buy
                        poLegs(1).BuySell = BuySell.Sell
                    Else
                        poLegs(0).BuySell = BuySell.Sell
                        poLegs(1).BuySell = BuySell.Buy
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Function LegBuySellIsApplicable(ByVal poLegs As List(Of IStrategyLeg)) As Boolean
            Dim lReturn As Boolean = False
            Try
                ' Any pair with opposite sides passes, so both Buy, Sell and Sell, Buy are
                ' accepted.
                If Not poLegs Is Nothing AndAlso poLegs.Count >= 2 Then
                    lReturn = (poLegs(0).BuySell <> poLegs(1).BuySell)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lReturn
        End Function

        Public Overrides Function IsApplicable(ByVal poLegs As List(Of IStrategyLeg), _
            Optional ByVal CheckBuySell As Boolean = False) As Boolean
            Dim lReturn As Boolean = False
            ' A Nothing list throws on Count inside this Try, so it yields False rather than an
            ' exception.
            Try
                '1. 2 legs only
                '2. same Contract
                '3. same Call or Put Option Type
                '4. same Ratio
                '5. different StrikePrice
                '6. same ExpiryDate
                If poLegs.Count = 2 AndAlso AllOptionLegs(poLegs) Then
                    Dim lSortedList As List(Of IStrategyLeg) = New List(Of IStrategyLeg)
                    lSortedList.AddRange(poLegs)
                    lSortedList.Sort(New Comparers.StrikePriceWithPutComparer)

                    ' Every condition must hold. The strike test alone rejects two legs at the
                    ' same strike even when contract, type, ratio and expiry all match.
                    lReturn = lSortedList(0).Market.Contract.Equals(lSortedList(1).Market.Contract) AndAlso _
                         lSortedList(0).Market.ContractType = lSortedList(1).Market.ContractType AndAlso _
                         lSortedList(0).Ratio = lSortedList(1).Ratio AndAlso _
                         lSortedList(0).Market.StrikePriceValue.Value <> lSortedList(1).Market.StrikePriceValue.Value AndAlso _
                         lSortedList(0).Market.ExpiryDate = lSortedList(1).Market.ExpiryDate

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
                Dim copy As New List(Of IStrategyLeg)
                copy.AddRange(legs)
                copy.Sort(New Comparers.StrikePriceWithPutComparer)
                ' A copy holding anything other than two legs is never buy-biased. With two legs,
                ' only Buy at index 0 and Sell at index 1 counts.
                If copy.Count = 2 Then
                    lReturn = copy(0).BuySell = BuySell.Buy AndAlso copy(1).BuySell = BuySell.Sell
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lReturn
        End Function

        Public Overrides Function SortToCMEStandards(ByRef poLegs As List(Of IStrategyLeg)) As Boolean
            Dim lReturn As Boolean = False

            ' Any valid pair with opposite sides passes and is then rewritten to Buy, Sell in
            ' sorted order.
            If IsApplicable(poLegs, True) Then
                ApplyStrategy(poLegs, True)
                lReturn = True
            End If

            Return lReturn
        End Function
    End Class
End Namespace
