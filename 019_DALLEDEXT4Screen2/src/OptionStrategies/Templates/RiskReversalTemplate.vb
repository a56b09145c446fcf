' Recognizes a two-option risk reversal with one leg of each contract type and gives the two legs
' opposite sides. Legs are ordered with CallPutComparer, and the bias is defined by the first leg
' in that order: bought means buy-side biased. Checks sort a copy, while ApplyStrategy reorders
' the caller's list.
Imports System.Linq
Imports DALLEDEX.T4Screen2.OptionStrategies.Comparers
Imports T4.Usertype

Namespace OptionStrategies.Templates

    Friend Class RiskReversalTemplate
        Inherits StrategyTemplateBase

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType(), "Risk Reversal")
            End Get
        End Property

        Public Overrides Function IsApplicable(poLegs As System.Collections.Generic.List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
            Dim ret As Boolean = False
            If (poLegs.Count = 2 AndAlso AllOptionLegs(poLegs)) Then
                Dim legs As New List(Of IStrategyLeg)
                legs.AddRange(poLegs)
                legs.Sort(New CallPutComparer)
                ' The two legs must differ in contract type; strikes are not compared.
                ret = (legs(0).Market.ContractType <> legs(1).Market.ContractType)

                If ret AndAlso CheckBuySell Then
                    ret = LegBuySellIsApplicable(legs)
                End If
            End If
            Return ret
        End Function

        Private Function LegBuySellIsApplicable(poLegs As List(Of IStrategyLeg)) As Boolean
            Dim ret As Boolean = False
            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count >= 2 Then
                    ' The two legs must be on opposite sides.
                    ret = (poLegs(0).BuySell <> poLegs(1).BuySell)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return ret
        End Function

        Public Overrides Sub ApplyStrategy(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg), buySideBiased As Boolean)
            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count >= 2 Then
                    ' Sorting first makes index 0 the same leg that IsBuySideBiased reads, so
                    ' applying True and then reading the bias back yields True.
                    poLegs.Sort(New CallPutComparer)

                    If buySideBiased Then
                        poLegs(0).BuySell = BuySell.Buy
                        poLegs(1).BuySell = BuySell.Sell
                    Else
                        poLegs(0).BuySell = BuySell.Sell
                        poLegs(1).BuySell = BuySell.Buy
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
                    Dim legs As New List(Of IStrategyLeg)
                    legs.AddRange(poLegs)
                    legs.Sort(New CallPutComparer)

                    ' Reads the first leg of a sorted copy, leaving the caller's order untouched;
                    ' fewer than two legs reports True.
                    ret = (legs(0).BuySell = BuySell.Buy)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return ret
        End Function

        Public Overrides Function SortToCMEStandards(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg)) As Boolean
            Return False
        End Function
    End Class
End Namespace
