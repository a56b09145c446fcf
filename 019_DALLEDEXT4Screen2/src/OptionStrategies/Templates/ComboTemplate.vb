' Recognises a two-leg option combo whose legs have different contract types, and sets or reads
' which leg is bought. Both legs are ordered with SpreadPremiumComparer. IsApplicable and
' IsBuySideBiased sort copies, while ApplyStrategy sorts the caller's list and writes sides by
' position. SortToCMEStandards changes nothing and always returns False.
Imports DALLEDEX.T4Screen2.OptionStrategies.Definitions

Namespace OptionStrategies.Templates
    Friend Class ComboTemplate
        Inherits StrategyTemplateBase

        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType, "Combo")
            End Get
        End Property

        Public Overrides Function IsApplicable(poLegs As System.Collections.Generic.List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
            Dim lReturn As Boolean = False
            '1. 2 legs only
            '2. different Call or Put Option Type
            If poLegs.Count = 2 AndAlso AllOptionLegs(poLegs) Then
                ' There is no Try in this method, so an exception from a Nothing list or from the
                ' comparer reaches the caller.
                Dim lSortedLegs As List(Of IStrategyLeg) = New Generic.List(Of IStrategyLeg)
                lSortedLegs.AddRange(poLegs)
                lSortedLegs.Sort(New Comparers.SpreadPremiumComparer)
                lReturn = (lSortedLegs(0).Market.ContractType <> lSortedLegs(1).Market.ContractType)
                If lReturn AndAlso CheckBuySell Then
                    lReturn = Me.LegBuySellIsApplicable(lSortedLegs)
                End If
            End If
            Return lReturn
        End Function

        Private Function LegBuySellIsApplicable(ByVal poLegs As List(Of IStrategyLeg)) As Boolean
            Dim lReturn As Boolean = False
            Try
                ' Only the first two legs are compared; the sides of any legs past index 1 do not
                ' affect the result.
                If Not poLegs Is Nothing AndAlso poLegs.Count >= 2 Then
                    lReturn = (poLegs(0).BuySell <> poLegs(1).BuySell)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lReturn
        End Function

        Public Overrides Sub ApplyStrategy(ByRef poLegs As List(Of IStrategyLeg), ByVal buySideBiased As Boolean)
            Try
                If Not poLegs Is Nothing AndAlso poLegs.Count >= 2 Then
                    ' Buy-biased means the leg sorted second is bought and the first is sold; the
                    ' other branch is the exact mirror.
                    poLegs.Sort(New Comparers.SpreadPremiumComparer)
                    If buySideBiased Then
                        poLegs(0).BuySell = BuySell.Sell
                        poLegs(1).BuySell = BuySell.Buy
                    Else
                        poLegs(1).BuySell = BuySell.Sell
                        poLegs(0).BuySell = BuySell.Buy
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides Function IsBuySideBiased(ByVal poLegs As List(Of IStrategyLeg)) As Boolean
            ' Starts as True, so a Nothing list or one with fewer than two legs reports
            ' buy-biased.
            Dim lReturn As Boolean = True
            Try
                If Not poLegs Is Nothing AndAlso poLegs.Count >= 2 Then
                    Dim lLegs As New List(Of IStrategyLeg)
                    lLegs.AddRange(poLegs)
                    lLegs.Sort(New Comparers.SpreadPremiumComparer)
                    ' Only the second sorted leg's side decides the result; leg 0 is never
                    ' inspected.
                    If lLegs(1).BuySell = BuySell.Buy Then
                        lReturn = True
                    Else
                        lReturn = False
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lReturn
        End Function

        Public Overrides Function SortToCMEStandards(ByRef poLegs As List(Of IStrategyLeg)) As Boolean
            Return False
        End Function
    End Class
End Namespace
