' Recognises eight option legs that form four same-strike straddles on one contract at successive
' expiries, and can set every leg to one side. IsApplicable sorts a copy with
' OptionStrategyLegComparer and reads it as four consecutive pairs. Each pair shares an expiry,
' expiries rise strictly from pair to pair, and each pair is ordered put then call. ApplyStrategy
' applies the same comparer to the caller's list in place. The CheckBuySell argument is not
' consulted here.
Imports T4.Utils
Imports DALLEDEX.T4Screen2.OptionStrategies.Comparers

Namespace OptionStrategies.Templates.CME

    Friend Class StraddleStripsTemplate
        Inherits StrategyTemplateBase

#Region "properties"
        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType, "StraddleStrip")
            End Get
        End Property

#End Region

#Region "methods"


        Public Overrides Sub ApplyStrategy(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg),
                                  ByVal buySideBiased As Boolean)
            Try
                ' Accepts any non-empty list, not only eight legs. It sorts in place, then gives
                ' every leg the same side: all Buy or all Sell.
                If poLegs IsNot Nothing AndAlso poLegs.Count > 0 Then
                    poLegs.Sort(New OptionStrategyLegComparer)
                    For Each leg As IStrategyLeg In poLegs
                        If (buySideBiased) = True Then
                            leg.BuySell = BuySell.Buy
                        Else
                            leg.BuySell = BuySell.Sell
                        End If
                    Next
                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' A null list throws at Count and is caught, returning False.
        ''' </summary>
        Public Overrides Function IsApplicable(ByVal poLegs As List(Of IStrategyLeg), Optional ByVal CheckBuySell As Boolean = False) As Boolean
            Dim StripStraddleSet As Boolean = False

            Try
                If poLegs.Count = 8 AndAlso AllOptionLegs(poLegs) Then

                    Dim ValidateLegs As New List(Of IStrategyLeg)
                    ValidateLegs.AddRange(poLegs)
                    ValidateLegs.Sort(New OptionStrategyLegComparer)

                    ' Every leg is compared against the first sorted leg. On any mismatch, Exit
                    ' Function returns False because the function's own return value was never
                    ' assigned.
                    For Each leg As IStrategyLeg In ValidateLegs
                        If Not leg.Market.Contract.Equals(ValidateLegs(0).Market.Contract) Then Exit Function
                        If Not leg.Market.StrikePriceValue.Value = ValidateLegs(0).Market.StrikePriceValue.Value Then Exit Function
                        If Not leg.Ratio = ValidateLegs(0).Ratio Then Exit Function
                    Next
                    ' Reads the sorted legs as pairs (0,1), (2,3), (4,5), (6,7). Expiries
                    ' E1,E1,E2,E2,E3,E3,E4,E4 with E1<E2<E3<E4 pass. E1,E1,E1,E1,… fails because
                    ' legs 0 and 2 must differ.
                    If (ValidateLegs(0).Market.ExpiryDate = ValidateLegs(1).Market.ExpiryDate AndAlso
                        ValidateLegs(2).Market.ExpiryDate = ValidateLegs(3).Market.ExpiryDate AndAlso
                        ValidateLegs(4).Market.ExpiryDate = ValidateLegs(5).Market.ExpiryDate AndAlso
                        ValidateLegs(6).Market.ExpiryDate = ValidateLegs(7).Market.ExpiryDate AndAlso
                        ValidateLegs(0).Market.ExpiryDate < ValidateLegs(2).Market.ExpiryDate AndAlso
                        ValidateLegs(2).Market.ExpiryDate < ValidateLegs(4).Market.ExpiryDate AndAlso
                        ValidateLegs(4).Market.ExpiryDate < ValidateLegs(6).Market.ExpiryDate) Then

                        ' Uses And rather than AndAlso, so all eight tests run. The sorted order
                        ' must alternate exactly Put, Call; if the comparer places a call first
                        ' within any pair, the result is False.
                        StripStraddleSet = (ValidateLegs(0).Market.ContractType = ContractType.Put And
                                       ValidateLegs(1).Market.ContractType = ContractType.Call And
                                       ValidateLegs(2).Market.ContractType = ContractType.Put And
                                       ValidateLegs(3).Market.ContractType = ContractType.Call And
                                       ValidateLegs(4).Market.ContractType = ContractType.Put And
                                       ValidateLegs(5).Market.ContractType = ContractType.Call And
                                       ValidateLegs(6).Market.ContractType = ContractType.Put And
                                       ValidateLegs(7).Market.ContractType = ContractType.Call)
                    End If
                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return StripStraddleSet
        End Function

        Public Overrides Function SortToCMEStandards(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg)) As Boolean

        End Function

#End Region

    End Class
End Namespace
