' Recognizes a four-option iron condor with two calls and distinct neighbouring strikes, and
' assigns its sides. Legs are put in OptionStrategyLegComparer order, with the outer two as wings
' and the inner two as body. Comparing summed wing premium with summed body premium decides
' whether the wings are bought and the body sold or the reverse, and a sell-side request mirrors
' every leg. Checks sort copies, while ApplyStrategy reorders the caller's list.
Imports System.Linq
Imports DALLEDEX.T4Screen2.OptionStrategies.Comparers
Imports T4.Usertype

Namespace OptionStrategies.Templates

    Friend Class IronCondorTemplate
        Inherits StrategyTemplateBase

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType(), "Iron Condor")
            End Get
        End Property

        Public Overrides Function IsApplicable(poLegs As System.Collections.Generic.List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
            Dim ret As Boolean = False
            ' Exactly four legs are required, all options, before any sorting.
            If (poLegs.Count = 4 AndAlso AllOptionLegs(poLegs)) Then
                Dim legs As New List(Of IStrategyLeg)
                legs.AddRange(poLegs)
                legs.Sort(New OptionStrategyLegComparer)
                ' Exactly two of the four legs must be calls.
                If countCalls(legs) = 2 Then
                    ' Each sorted strike must differ from the next; only neighbours are compared,
                    ' so the first and last strikes are not checked against each other.
                    ret = (legs(0).Market.StrikePriceValue.Value <> legs(1).Market.StrikePriceValue.Value AndAlso legs(1).Market.StrikePriceValue.Value <> legs(2).Market.StrikePriceValue.Value AndAlso legs(2).Market.StrikePriceValue.Value <> legs(3).Market.StrikePriceValue.Value)
                Else
                    ret = False
                End If
                If ret AndAlso CheckBuySell Then
                    ret = LegBuySellIsApplicable(legs)
                End If
            End If
            Return ret
        End Function

        Private Function LegBuySellIsApplicable(poLegs As List(Of IStrategyLeg)) As Boolean
            Dim ret As Boolean = False
            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count >= 4 Then
                    ' Each wing must differ from the body leg next to it while both body legs
                    ' share one side, as in Buy, Sell, Sell, Buy.
                    ret = (poLegs(0).BuySell <> poLegs(1).BuySell AndAlso poLegs(1).BuySell = poLegs(2).BuySell AndAlso poLegs(2).BuySell <> poLegs(3).BuySell)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return ret
        End Function

        Private Function countCalls(poLegs As List(Of IStrategyLeg)) As Integer
            Dim ret As Integer
            For Each leg As IStrategyLeg In poLegs
                ' Counts legs whose contract type is Call; every other type adds nothing.
                ret += If(leg.Market.ContractType = ContractType.Call, 1, 0)
            Next
            Return ret
        End Function

        Public Overrides Sub ApplyStrategy(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg), buysidebiased As Boolean)
            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count >= 4 Then
                    ' Sorting the caller's list in place fixes indexes 0 and 3 as wings and 1 and
                    ' 2 as body for the assignment below.
                    poLegs.Sort(New OptionStrategyLegComparer)
                    'wings vs body premium check to deterine wings buy sell direction
                    If wingsVsBodyPremiumChecker(poLegs) Then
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

                    ' Mirrors the pattern for a sell-side bias; any side that is not Buy,
                    ' Undefined included, becomes Buy.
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
                If poLegs IsNot Nothing AndAlso poLegs.Count >= 2 Then
                    Dim lgs As New List(Of IStrategyLeg)
                    lgs.AddRange(poLegs)
                    lgs.Sort(New OptionStrategyLegComparer)

                    Dim bisWingsPremiumGreater As Boolean = wingsVsBodyPremiumChecker(lgs)

                    ' True when the first wing has the side ApplyStrategy would give it for a
                    ' buy-side bias, so the result matches the legs' current orientation.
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

        ''' <summary>
        ''' Example: wings 0.40 + 0.30 = 0.70 against body 0.90 + 0.80 = 1.70 give 0.70 &lt; 1.70,
        ''' so False and the wings are sold. A tie returns True. Missing premiums are taken as the
        ''' default value before conversion.
        ''' </summary>
        Private Function wingsVsBodyPremiumChecker(poLegs As List(Of IStrategyLeg)) As Boolean
            'wings greater than or equal to body premiums
            If ((poLegs(0).PremiumPrice.GetValueOrDefault.ToRealDecimal(poLegs(0).Market) + poLegs(3).PremiumPrice.GetValueOrDefault.ToRealDecimal(poLegs(3).Market)) < (poLegs(1).PremiumPrice.GetValueOrDefault.ToRealDecimal(poLegs(1).Market) + poLegs(2).PremiumPrice.GetValueOrDefault.ToRealDecimal(poLegs(2).Market))) Then
                'WingsLessThanBodyPremiumCallBySellWings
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
