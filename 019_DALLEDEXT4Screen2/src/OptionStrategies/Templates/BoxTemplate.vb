' Recognizes and builds a box of four option legs, two of them calls, whose legs, sorted by
' OptionStrategyLegComparer, pair into two equal strikes. IsApplicable matches that shape and, on
' request, the side pattern. ApplyStrategy writes the pattern, choosing which end is bought by
' comparing wing and body premiums. IsBuySideBiased reads existing legs back through the same
' premium check, so it agrees with ApplyStrategy on which ordering counts as buy-biased.
Namespace OptionStrategies.Templates
Friend Class BoxTemplate
    Inherits StrategyTemplateBase

    ''' <summary>
    ''' StrategyTemplates uses this resource text as the dictionary key, so it must differ from
    ''' every other registered template's name.
    ''' </summary>
    Public Overrides ReadOnly Property name As String
        Get
            Return ResourceManager.GetResourceString(Me.GetType(), "Box")
        End Get
    End Property


    ''' <summary>
    ''' Example: sorted strikes 100,100,110,110 with two calls pass; 100,105,110,110 fail. poLegs
    ''' must not be Nothing; StrategyTemplates ensures that through CheckLegsLoaded.
    ''' </summary>
    Public Overrides Function IsApplicable(poLegs As List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
        Dim llRes = False
        '4 call/put different strikes
        If poLegs.Count = 4 AndAlso AllOptionLegs(poLegs) Then
            'sort it
            Dim loSortedLegs As New List(Of IStrategyLeg)
            ' Sorting a copy leaves the caller's list order unchanged.
            loSortedLegs.AddRange(poLegs)
            loSortedLegs.Sort(New OptionStrategyLegComparer)

            If countCalls(loSortedLegs) = 2 Then
                llRes = (loSortedLegs(0).Market.StrikePriceValue.Value = loSortedLegs(1).Market.StrikePriceValue.Value And loSortedLegs(2).Market.StrikePriceValue.Value = loSortedLegs(3).Market.StrikePriceValue.Value)
            Else
                llRes = False
            End If
            If llRes AndAlso CheckBuySell Then
                llRes = LegBuySellIsApplicable(loSortedLegs)
            End If
        End If
        Return llRes
    End Function

    ''' <summary>
    ''' Accepts exactly Buy,Sell,Sell,Buy or Sell,Buy,Buy,Sell, the two patterns ApplyStrategy
    ''' writes.
    ''' </summary>
    Private Function LegBuySellIsApplicable(poLegs As List(Of IStrategyLeg)) As Boolean
        Dim llRet As Boolean = False
        'expects the poLegs sorted by strike and by callput
        Try
            llRet = poLegs(0).BuySell <> poLegs(1).BuySell AndAlso poLegs(1).BuySell = poLegs(2).BuySell AndAlso poLegs(2).BuySell <> poLegs(3).BuySell
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return llRet
    End Function


    Private Function countCalls(poLegs As List(Of IStrategyLeg)) As Integer
        Dim llCount As Integer
        For Each loLeg In poLegs
            llCount += If(loLeg.Market.ContractType = ContractType.CallOption, 1, 0)
        Next
        Return llCount
    End Function

    ''' <summary>
    ''' Sorts the caller's list in place, then writes sides to indexes 0 to 3; with fewer than four
    ''' legs nothing changes.
    ''' </summary>
    Public Overrides Sub ApplyStrategy(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg), buySideBiased As Boolean)
        Try
            If Not poLegs Is Nothing AndAlso poLegs.Count >= 4 Then
                poLegs.Sort(New OptionStrategyLegComparer)
                'same strike detection, it will be buy-biased that why we'v changed their order
                ' so try to get the "buy biased casse first...
                If wingsVsBodyPremiumChecker(poLegs) Then
                    'so we're in the case 0: +1 , 1: -1, 2: -1, 3: +1
                    'system buy/long biased
                    poLegs(0).BuySell = BuySell.Buy
                    poLegs(1).BuySell = BuySell.Sell
                    poLegs(2).BuySell = BuySell.Sell
                    poLegs(3).BuySell = BuySell.Buy
                Else
                    'system selling biased or made it selling biased
                    poLegs(0).BuySell = BuySell.Sell
                    poLegs(1).BuySell = BuySell.Buy
                    poLegs(2).BuySell = BuySell.Buy
                    poLegs(3).BuySell = BuySell.Sell
                End If
                'reverse if not buy biased
                If Not buySideBiased Then
                    ' Flips every leg, including any beyond index 3, so Buy,Sell,Sell,Buy becomes
                    ' Sell,Buy,Buy,Sell.
                    For Each loLeg In poLegs
                        If loLeg.BuySell = BuySell.Buy Then
                            loLeg.BuySell = BuySell.Sell
                        Else
                            loLeg.BuySell = BuySell.Buy
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns whether leg 0 already has the side a buy-biased ApplyStrategy would give it under
    ''' the same premiums. With two or three legs the premium check indexes past the end, and the
    ''' exception is traced, leaving True.
    ''' </summary>
    Public Overrides Function IsBuySideBiased(poLegs As List(Of IStrategyLeg)) As Boolean
        Dim llRet As Boolean = True 'by default system buy biased
        Try
            If Not poLegs Is Nothing AndAlso poLegs.Count >= 2 Then
                'sort it
                Dim loSortedLegs As New List(Of IStrategyLeg)
                loSortedLegs.AddRange(poLegs)
                loSortedLegs.Sort(New OptionStrategyLegComparer)
                'big premium difference shoud go first...
                Dim llWingsPremiumBigger As Boolean = wingsVsBodyPremiumChecker(loSortedLegs)
                If (llWingsPremiumBigger AndAlso loSortedLegs(0).BuySell = BuySell.Buy) OrElse (Not llWingsPremiumBigger AndAlso loSortedLegs(0).BuySell = BuySell.Sell) Then
                    llRet = True
                Else
                    llRet = False
                End If
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return llRet
    End Function

    ''' <summary>
    ''' False only when legs 0+3 sum strictly below legs 1+2; equal sums, larger wings, or a
    ''' comparison yielding Nothing give True. Example: 2+3=5 against 4+4=8 gives False, so a
    ''' buy-biased ApplyStrategy writes Sell,Buy,Buy,Sell.
    ''' </summary>
    Private Function wingsVsBodyPremiumChecker(poLegs As List(Of IStrategyLeg)) As Boolean
        Dim llRet As Boolean
        Dim loWingPremium As Price? = poLegs(0).PremiumPrice + poLegs(3).PremiumPrice
        Dim loBodyPremium = poLegs(1).PremiumPrice + poLegs(2).PremiumPrice
        Dim llWingsPremiumBigger As Boolean? = loWingPremium < loBodyPremium
        If llWingsPremiumBigger IsNot Nothing AndAlso llWingsPremiumBigger Then
            llRet = False
        Else
            'buy wings vs sell body
            llRet = True
        End If
        Return llRet
    End Function

    ''' <summary>
    ''' Reports False and leaves poLegs as they are.
    ''' </summary>
    Public Overrides Function SortToCMEStandards(ByRef poLegs As System.Collections.Generic.List(Of IStrategyLeg)) As Boolean
        Return False
    End Function

End Class
End Namespace
