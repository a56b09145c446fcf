' Recognises and normalises a two-leg option straddle: both legs share contract, ratio, strike and
' expiry and differ in contract type. IsApplicable validates a CallPutComparer-sorted copy and,
' when asked, requires both legs on the same side. IsBuySideBiased reports whether both legs are
' Buy. SortToCMEStandards runs the full check and then has ApplyStrategy reorder the caller's list
' and mark both legs Buy.
Imports T4.Utils
Imports DALLEDEX.T4Screen2.OptionStrategies.Comparers

Namespace OptionStrategies.Templates.CME

    Friend Class StraddleTemplate
        Inherits StrategyTemplateBase

#Region "properties"
        Public Overrides ReadOnly Property name As String
            Get
                ' The display name comes from resources keyed by this type and a fixed string.
                Return ResourceManager.GetResourceString(Me.GetType, "Straddle")
            End Get
        End Property

#End Region

#Region "methods"
        Public Overrides Sub ApplyStrategy(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg),
                                  ByVal buySideBiased As Boolean)
            Try
                ' Sorts the caller's list in place with CallPutComparer, then sets both legs to
                ' the same side. Unlike a risk reversal, the side is not split. A null list or one
                ' with a count other than two is left alone.
                If poLegs IsNot Nothing AndAlso
                   poLegs.Count = 2 Then
                    poLegs.Sort(New CallPutComparer)
                    If buySideBiased = True Then
                        poLegs(0).BuySell = BuySell.Buy
                        poLegs(1).BuySell = BuySell.Buy
                    Else
                        poLegs(0).BuySell = BuySell.Sell
                        poLegs(1).BuySell = BuySell.Sell
                    End If
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Function LegBuySellIsApplicable(ByVal poLegs As List(Of IStrategyLeg)) As Boolean

            Dim LBSIA As Boolean = False

            Try
                If (poLegs IsNot Nothing AndAlso poLegs.Count = 2) Then
                    ' Same side on both legs passes, whether Buy/Buy or Sell/Sell.
                    LBSIA = (poLegs(0).BuySell = poLegs(1).BuySell)
                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return LBSIA

        End Function
        ''' <summary>
        ''' Works on a copy, so the caller's order is kept. A null list throws at Count, which is
        ''' caught, so the result is False.
        ''' </summary>
        Public Overrides Function IsApplicable(ByVal poLegs As List(Of IStrategyLeg), Optional ByVal CheckBuySell As Boolean = False) As Boolean
            Dim StraddleSet As Boolean = False

            Try
                If (poLegs.Count = 2 AndAlso AllOptionLegs(poLegs)) Then
                    Dim ValidateLegs As New List(Of IStrategyLeg)

                    ValidateLegs.AddRange(poLegs)
                    ValidateLegs.Sort(New CallPutComparer)

                    ' Equal strikes are required. Strikes 100/100 pass, while 100/105 fail here
                    ' even with matching contract, ratio and expiry.
                    StraddleSet = (ValidateLegs(0).Market.Contract.Equals(ValidateLegs(1).Market.Contract) AndAlso
                                ValidateLegs(0).Market.ContractType <> ValidateLegs(1).Market.ContractType AndAlso
                                ValidateLegs(0).Ratio = ValidateLegs(1).Ratio AndAlso
                                ValidateLegs(0).Market.StrikePriceValue.Value = ValidateLegs(1).Market.StrikePriceValue.Value AndAlso
                                ValidateLegs(0).Market.ExpiryDate = ValidateLegs(1).Market.ExpiryDate)

                    ' The side check is applied only after the shape matches and only when
                    ' CheckBuySell is True.
                    If (StraddleSet AndAlso
                        CheckBuySell = True) Then
                        StraddleSet = LegBuySellIsApplicable(ValidateLegs)
                    End If
                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return StraddleSet
        End Function

        ''' <summary>
        ''' True only when both sorted legs are Buy. Sell/Sell and mixed sides give False, as does a
        ''' count other than two. A null list is caught as False.
        ''' </summary>
        Public Overrides Function IsBuySideBiased(ByVal legs As List(Of IStrategyLeg)) As Boolean
            Dim buySideBiased As Boolean
            Try
                Dim copy As New List(Of IStrategyLeg)
                copy.AddRange(legs)
                copy.Sort(New CallPutComparer)

                If copy.Count = 2 Then
                    buySideBiased = copy(0).BuySell = BuySell.Buy AndAlso
                                    copy(1).BuySell = BuySell.Buy
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return buySideBiased
        End Function

        ''' <summary>
        ''' Because the check demands equal sides, Sell/Sell straddles qualify and are rewritten to
        ''' Buy/Buy. Mixed-side pairs fail and stay untouched.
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
