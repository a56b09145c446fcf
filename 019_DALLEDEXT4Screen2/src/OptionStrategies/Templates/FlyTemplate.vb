' Recognizes a three-leg fly of options sharing one contract type and assigns its sides. Legs are
' put in OptionStrategyLegComparer order, and the middle leg's premium is compared with the summed
' premiums of the outer two to decide whether the outer legs are bought or sold. A sell-side
' request then mirrors the whole pattern. Applicability and bias checks sort copies, while
' ApplyStrategy sorts the caller's list in place.
Imports DALLEDEX.T4Screen2.OptionStrategies.Comparers
Imports T4.Usertype

Namespace OptionStrategies.Templates

    Friend Class FlyTemplate
        Inherits StrategyTemplateBase


        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType(), "Fly")
            End Get
        End Property


        Public Overrides Function IsApplicable(poLegs As System.Collections.Generic.List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
            Dim ret As Boolean = False
            ' Exactly three legs are required, all options.
            If poLegs.Count = 3 AndAlso AllOptionLegs(poLegs) Then
                Dim legs As New List(Of IStrategyLeg)
                legs.AddRange(poLegs)
                ' Sorting a copy leaves the caller's order untouched while the index checks below
                ' work in comparer order.
                legs.Sort(New OptionStrategyLegComparer)


                ' All three legs must share one contract type; strikes are not compared here.
                ret = (legs(0).Market.ContractType = legs(1).Market.ContractType And legs(0).Market.ContractType = legs(2).Market.ContractType)
                If ret AndAlso CheckBuySell Then
                    ret = LegBuySellIsApplicable(legs)
                End If
            End If

            Return ret
        End Function


        Private Function LegBuySellIsApplicable(poLegs As List(Of IStrategyLeg)) As Boolean
            Dim ret As Boolean = False
            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count >= 3 Then
                    ' Sides must alternate between neighbours, for example Buy, Sell, Buy or Sell,
                    ' Buy, Sell.
                    ret = (poLegs(0).BuySell <> poLegs(1).BuySell AndAlso poLegs(1).BuySell <> poLegs(2).BuySell)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return ret
        End Function


        Public Overrides Sub ApplyStrategy(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg), buysidebiased As Boolean)
            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count >= 3 Then
                    ' The caller's list is reordered in place, so after this call its legs stay in
                    ' comparer order.
                    poLegs.Sort(New OptionStrategyLegComparer)
                    ' Example: outer premiums 1.00 and 0.50 against a middle premium of 2.00 give
                    ' 2.00 > 1.50, so the check is False and the outer legs are sold and the
                    ' middle bought.
                    If wingsPremiumCheck(poLegs) Then
                        poLegs(0).BuySell = BuySell.Buy
                        poLegs(1).BuySell = BuySell.Sell
                        poLegs(2).BuySell = BuySell.Buy
                    Else
                        poLegs(0).BuySell = BuySell.Sell
                        poLegs(1).BuySell = BuySell.Buy
                        poLegs(2).BuySell = BuySell.Sell
                    End If

                    ' Mirrors the pattern for a sell-side bias; every side that is not Buy becomes
                    ' Buy.
                    If Not buysidebiased Then
                        For Each leg As IStrategyLeg In poLegs
                            If leg.BuySell = BuySell.Buy Then
                                leg.BuySell = BuySell.Sell
                            Else
                                leg.BuySell = BuySell.Buy
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

        End Sub
        Public Overrides Function IsBuySideBiased(poLegs As System.Collections.Generic.List(Of IStrategyLeg)) As Boolean
            Dim ret As Boolean = True
            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count >= 3 Then
                    Dim lgs As New List(Of IStrategyLeg)
                    lgs.AddRange(poLegs)
                    lgs.Sort(New OptionStrategyLegComparer)

                    Dim bisWingsPremiumGreater As Boolean = wingsPremiumCheck(lgs)

                    ' True when the first sorted leg has the side ApplyStrategy would give it for
                    ' a buy-side bias, so applying with the returned value keeps the first leg's
                    ' current side.
                    If (bisWingsPremiumGreater AndAlso lgs(0).BuySell = BuySell.Buy) OrElse
                    (bisWingsPremiumGreater = False AndAlso lgs(0).BuySell = BuySell.Sell) Then
                        ret = True
                    Else
                        ret = False
                    End If
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return ret
        End Function

        Private Function wingsPremiumCheck(poLegs As List(Of IStrategyLeg)) As Boolean
            ' Expects at least three legs in comparer order. A missing premium is taken as the
            ' default value before conversion, and a tie counts as wings greater or equal,
            ' returning True.
            If (poLegs(1).PremiumPrice.GetValueOrDefault.ToRealDecimal(poLegs(1).Market) > (poLegs(0).PremiumPrice.GetValueOrDefault.ToRealDecimal(poLegs(0).Market) + poLegs(2).PremiumPrice.GetValueOrDefault.ToRealDecimal(poLegs(2).Market))) Then
                'BodyGreaterThanWingsPremum
                Return False
            Else
                'WingsGreaterThanOrEqualBodyPremiums
                Return True
            End If
        End Function

        Public Overrides Function SortToCMEStandards(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg)) As Boolean
            Return False
        End Function
    End Class
End Namespace
