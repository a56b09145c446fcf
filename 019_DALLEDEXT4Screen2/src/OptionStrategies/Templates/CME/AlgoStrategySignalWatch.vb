' Recognises and normalises multi-leg option strategies (iron butterfly, iron condor, jelly roll,
' and 1x2, 1x3 and 2x3 ratio spreads), with one template class per strategy. Each template sorts
' the legs with its own comparer and then reads them by position. IsApplicable checks a sorted
' copy for shared contract, expiry and ratio rules, strike shape and put/call pattern, and can
' also check buy/sell sides through the private LegBuySellIsApplicable. ApplyStrategy sorts the
' caller's list in place and writes sides by position, and IsBuySideBiased tests a sorted copy for
' the buy-side pattern. SortToCMEStandards chains IsApplicable(…, True) into ApplyStrategy(…,
' True), so a valid list in either side orientation comes out in the buy-side layout. Exceptions
' are traced and swallowed, and the methods then return False or leave the list as it is.
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports System.Linq

Imports T4.SharedCMQL
Imports T4.TradeArea
Imports T4.API.AlgoTradeDefinitions
Imports T4.API.Algo
Imports T4.API.CMQL
Imports T4.API.Definitions
Imports T4.API.Extensions
Imports T4.API.Financial

Imports T4.API.AlgoTradeDefinitions.OptionChainDefinitions

Imports T4.API.DateTimeUtilities



Namespace OptionStrategies.Templates.CME
    ''' <summary>
    ''' Iron Butterfly Strategy
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class IronButterflyTemplate
        Inherits StrategyTemplateBase
        ''' <summary>
        ''' The display name is looked up in resources under the key "IronButterfly" for this type
        ''' rather than being a fixed literal, so it follows the resource culture.
        ''' </summary>
        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType(), "IronButterfly")
            End Get
        End Property


        ''' <summary>
        ''' Sorts the caller's list itself, not a copy, so its order changes. It then overwrites
        ''' every leg's side by sorted position: buy-side bias gives Sell, Buy, Buy, Sell and
        ''' otherwise the mirror Buy, Sell, Sell, Buy. A list that is Nothing or does not have
        ''' exactly four legs is left untouched.
        ''' </summary>
        Public Overrides Sub ApplyStrategy(ByRef poLegs As List(Of IStrategyLeg), buySideBiased As Boolean)
            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count = 4 Then
                    ' Sides are assigned by index, so this sort must come first. It uses the same
                    ' comparer as IsApplicable and IsBuySideBiased so that position 0 here is the
                    ' same leg those methods treat as position 0.
                    poLegs.Sort(New Comparers.IronButterflyComparer)
                    If buySideBiased Then
                        poLegs.Item(0).BuySell = BuySell.Sell
                        poLegs.Item(1).BuySell = BuySell.Buy
                        poLegs.Item(2).BuySell = BuySell.Buy
                        poLegs.Item(3).BuySell = BuySell.Sell
                    Else
                        poLegs.Item(0).BuySell = BuySell.Buy
                        poLegs.Item(1).BuySell = BuySell.Sell
                        poLegs.Item(2).BuySell = BuySell.Sell
                        poLegs.Item(3).BuySell = BuySell.Buy
                    End If
                End If
            Catch ex As Exception
                ' Failures are only traced. If a leg throws partway through the assignments, the
                ' legs before it keep their new sides and the rest keep their old ones.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Expects legs already sorted by the caller's comparer. It accepts either mirror pattern,
        ''' Sell/Buy/Buy/Sell or Buy/Sell/Sell/Buy, so orientation is not judged here. Any other
        ''' mix, such as all four legs Buy, returns False, as does a list that is not exactly four
        ''' legs.
        ''' </summary>
        Private Function LegBuySellIsApplicable(poLegs As List(Of IStrategyLeg)) As Boolean
            Dim result As Boolean = False

            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count = 4 Then
                    If poLegs.Item(0).BuySell = BuySell.Sell AndAlso
                      poLegs.Item(1).BuySell = BuySell.Buy AndAlso
                      poLegs.Item(2).BuySell = BuySell.Buy AndAlso
                      poLegs.Item(3).BuySell = BuySell.Sell Then

                        result = True
                    End If

                    ' This check is independent of the one above. The two patterns differ at every
                    ' position, so at most one can set result.
                    If poLegs.Item(0).BuySell = BuySell.Buy AndAlso
                       poLegs.Item(1).BuySell = BuySell.Sell AndAlso
                       poLegs.Item(2).BuySell = BuySell.Sell AndAlso
                       poLegs.Item(3).BuySell = BuySell.Buy Then

                        result = True
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Works on a copy so the caller's order is not disturbed. If poLegs is Nothing, reading
        ''' Count throws, the exception is traced, and the method returns False.
        ''' </summary>
        Public Overrides Function IsApplicable(poLegs As List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
            Dim result As Boolean = False

            Try
                ' Both the four-leg count and the base class's option-leg test must pass before
                ' any leg's market is read.
                If poLegs.Count = 4 AndAlso AllOptionLegs(poLegs) Then
                    Dim lstLegs As New List(Of IStrategyLeg)

                    'Copy and sort legs
                    lstLegs.AddRange(poLegs)
                    lstLegs.Sort(New Comparers.IronButterflyComparer)

                    ' Each leg is compared with the first sorted leg on contract, expiry and
                    ' ratio. Any mismatch leaves through Exit Function, which returns the
                    ' function's default value of False.
                    For Each leg As IStrategyLeg In lstLegs
                        If Not leg.Market.Contract.Equals(lstLegs.Item(0).Market.Contract) Then
                            Exit Function
                        ElseIf leg.Market.ExpiryDate <> lstLegs.Item(0).Market.ExpiryDate Then
                            Exit Function
                        ElseIf leg.Ratio <> lstLegs.Item(0).Ratio Then
                            Exit Function
                        End If
                    Next

                    ' Strike shape: the middle two strikes are equal and each outer strike differs
                    ' from them. For example, 90/100/100/110 passes and 100/100/100/110 fails the
                    ' first test. The two outer strikes are never compared with each other.
                    If lstLegs.Item(0).Market.StrikePriceValue.Value <> lstLegs.Item(1).Market.StrikePriceValue.Value AndAlso
                        lstLegs.Item(1).Market.StrikePriceValue.Value = lstLegs.Item(2).Market.StrikePriceValue.Value AndAlso
                        lstLegs.Item(2).Market.StrikePriceValue.Value <> lstLegs.Item(3).Market.StrikePriceValue.Value Then

                        ' Positions 0 and 1 must be puts and positions 2 and 3 calls. A 90 put,
                        ' 100 put, 100 call and 110 call, sorted in that order, gives True.
                        result = lstLegs.Item(0).Market.ContractType = ContractType.Put AndAlso
                                 lstLegs.Item(1).Market.ContractType = ContractType.Put AndAlso
                                 lstLegs.Item(2).Market.ContractType = ContractType.Call AndAlso
                                 lstLegs.Item(3).Market.ContractType = ContractType.Call

                        ' Sides are checked only once the structure matches, and on the sorted
                        ' copy, so the positions line up with the patterns in
                        ' LegBuySellIsApplicable.
                        If result AndAlso CheckBuySell Then result = LegBuySellIsApplicable(lstLegs)
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' True only for Sell, Buy, Buy, Sell by sorted position, the same layout that
        ''' ApplyStrategy writes for buy-side bias. The mirror pattern and any count other than four
        ''' give False. No strike or type check is made here.
        ''' </summary>
        Public Overrides Function IsBuySideBiased(legs As List(Of IStrategyLeg)) As Boolean
            Dim result As Boolean = False

            Try
                Dim lstLegs As New List(Of IStrategyLeg)

                'Copy and sort legs
                lstLegs.AddRange(legs)
                ' If legs is Nothing, AddRange has already thrown before this sort. The catch
                ' below then leaves result False.
                lstLegs.Sort(New Comparers.IronButterflyComparer)

                If lstLegs.Count = 4 Then
                    result = lstLegs.Item(0).BuySell = BuySell.Sell AndAlso
                             lstLegs.Item(1).BuySell = BuySell.Buy AndAlso
                             lstLegs.Item(2).BuySell = BuySell.Buy AndAlso
                             lstLegs.Item(3).BuySell = BuySell.Sell
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Both mirror side patterns pass IsApplicable with CheckBuySell set, and
        ''' ApplyStrategy(True) then rewrites the sides. A list entered as Buy, Sell, Sell, Buy
        ''' therefore comes back as Sell, Buy, Buy, Sell. Returns True only when the list was
        ''' reordered.
        ''' </summary>
        Public Overrides Function SortToCMEStandards(ByRef poLegs As List(Of IStrategyLeg)) As Boolean
            Dim result As Boolean = False
            If IsApplicable(poLegs, True) Then
                Me.ApplyStrategy(poLegs, True)
                result = True
            End If
            Return result
        End Function
    End Class
    ''' <summary>
    ''' Iron Condor Strategy
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class IronCondorTemplate
        Inherits StrategyTemplateBase
        ''' <summary>
        ''' The resource key "IronCondor" selects the display name for this type.
        ''' </summary>
        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType(), "IronCondor")
            End Get
        End Property


        ''' <summary>
        ''' Same position-based side assignment as the butterfly, but the order comes from the
        ''' strike-price comparer. The list is sorted in place, and lists that are not exactly four
        ''' legs are ignored.
        ''' </summary>
        Public Overrides Sub ApplyStrategy(ByRef poLegs As List(Of IStrategyLeg), buySideBiased As Boolean)
            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count = 4 Then
                    ' Must use the same comparer as IsApplicable and IsBuySideBiased below, or the
                    ' sides would land on different legs than the ones those methods validated.
                    poLegs.Sort(New Comparers.StrikePriceComparer())
                    If buySideBiased Then
                        poLegs.Item(0).BuySell = BuySell.Sell
                        poLegs.Item(1).BuySell = BuySell.Buy
                        poLegs.Item(2).BuySell = BuySell.Buy
                        poLegs.Item(3).BuySell = BuySell.Sell
                    Else
                        poLegs.Item(0).BuySell = BuySell.Buy
                        poLegs.Item(1).BuySell = BuySell.Sell
                        poLegs.Item(2).BuySell = BuySell.Sell
                        poLegs.Item(3).BuySell = BuySell.Buy
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Accepts either mirror four-leg pattern on already sorted legs. Mixed or same-side
        ''' patterns return False.
        ''' </summary>
        Private Function LegBuySellIsApplicable(poLegs As List(Of IStrategyLeg)) As Boolean
            Dim result As Boolean = False

            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count = 4 Then
                    If poLegs.Item(0).BuySell = BuySell.Sell AndAlso
                      poLegs.Item(1).BuySell = BuySell.Buy AndAlso
                      poLegs.Item(2).BuySell = BuySell.Buy AndAlso
                      poLegs.Item(3).BuySell = BuySell.Sell Then

                        result = True
                    End If

                    If poLegs.Item(0).BuySell = BuySell.Buy AndAlso
                       poLegs.Item(1).BuySell = BuySell.Sell AndAlso
                       poLegs.Item(2).BuySell = BuySell.Sell AndAlso
                       poLegs.Item(3).BuySell = BuySell.Buy Then

                        result = True
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Copies and sorts the legs, requires the same contract, expiry and ratio on all four,
        ''' then checks the strike and put/call layout. A Nothing list throws on Count and yields
        ''' False through the catch.
        ''' </summary>
        Public Overrides Function IsApplicable(poLegs As List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
            Dim result As Boolean = False

            Try
                If poLegs.Count = 4 AndAlso AllOptionLegs(poLegs) Then
                    Dim lstLegs As New List(Of IStrategyLeg)

                    'Copy and sort legs
                    lstLegs.AddRange(poLegs)
                    lstLegs.Sort(New Comparers.StrikePriceComparer())

                    ' The first mismatch in contract, expiry or ratio against the first sorted leg
                    ' exits with the default False.
                    For Each leg As IStrategyLeg In lstLegs
                        If Not leg.Market.Contract.Equals(lstLegs.Item(0).Market.Contract) Then
                            Exit Function
                        ElseIf leg.Market.ExpiryDate <> lstLegs.Item(0).Market.ExpiryDate Then
                            Exit Function
                        ElseIf leg.Ratio <> lstLegs.Item(0).Ratio Then
                            Exit Function
                        End If
                    Next

                    ' Each adjacent pair of strikes must differ. For example, 90/95/105/110
                    ' passes, while 90/100/100/110, the butterfly shape, fails the middle test.
                    ' Only neighbours are compared.
                    If lstLegs.Item(0).Market.StrikePriceValue.Value <> lstLegs.Item(1).Market.StrikePriceValue.Value AndAlso
                        lstLegs.Item(1).Market.StrikePriceValue.Value <> lstLegs.Item(2).Market.StrikePriceValue.Value AndAlso
                        lstLegs.Item(2).Market.StrikePriceValue.Value <> lstLegs.Item(3).Market.StrikePriceValue.Value Then

                        ' Puts in the two lower positions and calls in the two upper ones, read
                        ' from the sorted copy.
                        result = lstLegs.Item(0).Market.ContractType = ContractType.Put AndAlso
                                 lstLegs.Item(1).Market.ContractType = ContractType.Put AndAlso
                                 lstLegs.Item(2).Market.ContractType = ContractType.Call AndAlso
                                 lstLegs.Item(3).Market.ContractType = ContractType.Call

                        ' The side pattern is tested only after the structure passes. Either
                        ' orientation is accepted.
                        If result AndAlso CheckBuySell Then result = LegBuySellIsApplicable(lstLegs)
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Only Sell, Buy, Buy, Sell on the strike-sorted copy counts as buy-side. Any count other
        ''' than four gives False without further checks.
        ''' </summary>
        Public Overrides Function IsBuySideBiased(legs As List(Of IStrategyLeg)) As Boolean
            Dim result As Boolean = False

            Try
                Dim lstLegs As New List(Of IStrategyLeg)

                'Copy and sort legs
                lstLegs.AddRange(legs)
                lstLegs.Sort(New Comparers.StrikePriceComparer())

                If lstLegs.Count = 4 Then
                    result = lstLegs.Item(0).BuySell = BuySell.Sell AndAlso
                             lstLegs.Item(1).BuySell = BuySell.Buy AndAlso
                             lstLegs.Item(2).BuySell = BuySell.Buy AndAlso
                             lstLegs.Item(3).BuySell = BuySell.Sell
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' IsApplicable(…, True) accepts both orientations, and ApplyStrategy(…, True) then forces
        ''' the buy-side sides, so the mirror orientation comes back flipped. Returns False with the
        ''' list untouched when the legs do not match.
        ''' </summary>
        Public Overrides Function SortToCMEStandards(ByRef poLegs As List(Of IStrategyLeg)) As Boolean
            Dim result As Boolean = False
            If IsApplicable(poLegs, True) Then
                Me.ApplyStrategy(poLegs, True)
                result = True
            End If
            Return result
        End Function
    End Class
    ''' <summary>
    ''' Jelly Roll Strategy
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class JellyRollTemplate
        Inherits StrategyTemplateBase
        ''' <summary>
        ''' The resource key "JellyRoll" selects the display name.
        ''' </summary>
        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType(), "JellyRoll")
            End Get
        End Property


        ''' <summary>
        ''' Sorts the caller's four legs with the jelly-roll comparer and writes sides by position.
        ''' Buy-side gives Sell, Buy, Buy, Sell and the other bias gives the mirror. Any other leg
        ''' count is left unchanged.
        ''' </summary>
        Public Overrides Sub ApplyStrategy(ByRef poLegs As List(Of IStrategyLeg), buySideBiased As Boolean)
            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count = 4 Then
                    poLegs.Sort(New Comparers.JellyRollComparer)
                    If buySideBiased Then
                        poLegs.Item(0).BuySell = BuySell.Sell
                        poLegs.Item(1).BuySell = BuySell.Buy
                        poLegs.Item(2).BuySell = BuySell.Buy
                        poLegs.Item(3).BuySell = BuySell.Sell
                    Else
                        poLegs.Item(0).BuySell = BuySell.Buy
                        poLegs.Item(1).BuySell = BuySell.Sell
                        poLegs.Item(2).BuySell = BuySell.Sell
                        poLegs.Item(3).BuySell = BuySell.Buy
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Checks the Buy-first pattern and then the Sell-first pattern. Either passes, so
        ''' orientation is decided only by IsBuySideBiased.
        ''' </summary>
        Private Function LegBuySellIsApplicable(poLegs As List(Of IStrategyLeg)) As Boolean
            Dim result As Boolean = False

            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count = 4 Then
                    If poLegs.Item(0).BuySell = BuySell.Buy AndAlso
                      poLegs.Item(1).BuySell = BuySell.Sell AndAlso
                      poLegs.Item(2).BuySell = BuySell.Sell AndAlso
                      poLegs.Item(3).BuySell = BuySell.Buy Then

                        result = True
                    End If

                    If poLegs.Item(0).BuySell = BuySell.Sell AndAlso
                       poLegs.Item(1).BuySell = BuySell.Buy AndAlso
                       poLegs.Item(2).BuySell = BuySell.Buy AndAlso
                       poLegs.Item(3).BuySell = BuySell.Sell Then

                        result = True
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Unlike the iron templates, expiry is not required to match across all legs. The jelly
        ''' roll needs two expiries, which are checked pairwise after the loop.
        ''' </summary>
        Public Overrides Function IsApplicable(poLegs As List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
            Dim result As Boolean = False

            Try
                If poLegs.Count = 4 AndAlso AllOptionLegs(poLegs) Then
                    Dim lstLegs As New List(Of IStrategyLeg)

                    'Copy and sort legs
                    lstLegs.AddRange(poLegs)
                    lstLegs.Sort(New Comparers.JellyRollComparer)

                    ' Only contract and ratio must match the first sorted leg here. A mismatch
                    ' exits with the default False.
                    For Each leg As IStrategyLeg In lstLegs
                        If Not leg.Market.Contract.Equals(lstLegs.Item(0).Market.Contract) Then
                            Exit Function
                        ElseIf leg.Ratio <> lstLegs.Item(0).Ratio Then
                            Exit Function
                        End If
                    Next

                    ' Strikes must match in pairs: legs 0 and 1 share one strike and legs 2 and 3
                    ' share another. The two pairs may have the same strike or different strikes.
                    If lstLegs.Item(0).Market.StrikePriceValue.Value = lstLegs.Item(1).Market.StrikePriceValue.Value AndAlso
                        lstLegs.Item(2).Market.StrikePriceValue.Value = lstLegs.Item(3).Market.StrikePriceValue.Value Then
                        ' Each pair shares an expiry and the first pair's expiry is strictly
                        ' earlier. For example, a near pair and a far pair pass, but two pairs on
                        ' the same expiry fail the last test.
                        If lstLegs.Item(0).Market.ExpiryDate = lstLegs.Item(1).Market.ExpiryDate AndAlso
                             lstLegs.Item(2).Market.ExpiryDate = lstLegs.Item(3).Market.ExpiryDate AndAlso
                             lstLegs.Item(0).Market.ExpiryDate < lstLegs.Item(2).Market.ExpiryDate Then

                            ' Position types must run Call, Put, Call, Put. The non-short-circuit
                            ' And evaluates all four comparisons, but the result is the same as
                            ' AndAlso.
                            result = lstLegs.Item(0).Market.ContractType = ContractType.Call And
                                     lstLegs.Item(1).Market.ContractType = ContractType.Put And
                                     lstLegs.Item(2).Market.ContractType = ContractType.Call And
                                     lstLegs.Item(3).Market.ContractType = ContractType.Put

                            If result AndAlso CheckBuySell Then result = LegBuySellIsApplicable(lstLegs)
                        End If
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Buy-side means Sell, Buy, Buy, Sell on the sorted copy, matching what ApplyStrategy
        ''' writes when buySideBiased is True. It returns False when the count is not four.
        ''' </summary>
        Public Overrides Function IsBuySideBiased(legs As List(Of IStrategyLeg)) As Boolean
            Dim result As Boolean = False

            Try
                Dim lstLegs As New List(Of IStrategyLeg)

                'Copy and sort legs
                lstLegs.AddRange(legs)
                lstLegs.Sort(New Comparers.JellyRollComparer)

                If lstLegs.Count = 4 Then
                    result = lstLegs.Item(0).BuySell = BuySell.Sell AndAlso
                             lstLegs.Item(1).BuySell = BuySell.Buy AndAlso
                             lstLegs.Item(2).BuySell = BuySell.Buy AndAlso
                             lstLegs.Item(3).BuySell = BuySell.Sell
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return result
        End Function
        ''' <summary>
        ''' Valid legs in either side orientation are accepted and then set to the buy-side pattern.
        ''' The return value says only whether the list matched and was reordered.
        ''' </summary>
        Public Overrides Function SortToCMEStandards(ByRef poLegs As List(Of IStrategyLeg)) As Boolean
            Dim result As Boolean = False
            If IsApplicable(poLegs, True) Then
                Me.ApplyStrategy(poLegs, True)
                result = True
            End If
            Return result
        End Function
    End Class
    ''' <summary>
    ''' ratio 1 x 2 Strategy
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class Ratio1x2Template
        Inherits StrategyTemplateBase
        ''' <summary>
        ''' The resource key "Ratio1x2" selects the display name.
        ''' </summary>
        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType(), "Ratio1x2")
            End Get
        End Property


        ''' <summary>
        ''' Accepts two or more legs, sorts them all in place, and sets sides only on the first two
        ''' sorted legs. Buy-side gives Buy then Sell, and the other bias gives Sell then Buy. Any
        ''' further legs keep their existing sides.
        ''' </summary>
        Public Overrides Sub ApplyStrategy(ByRef poLegs As List(Of IStrategyLeg), buySideBiased As Boolean)
            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count >= 2 Then
                    poLegs.Sort(New Comparers.StrikePriceWithPutComparer)
                    If buySideBiased Then
                        poLegs.Item(0).BuySell = BuySell.Buy
                        poLegs.Item(1).BuySell = BuySell.Sell
                    Else
                        poLegs.Item(0).BuySell = BuySell.Sell
                        poLegs.Item(1).BuySell = BuySell.Buy
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Any two legs on opposite sides pass. Which leg buys is not checked here.
        ''' </summary>
        Private Function LegBuySellIsApplicable(poLegs As List(Of IStrategyLeg)) As Boolean
            Dim result As Boolean = False

            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count >= 2 Then
                    result = poLegs.Item(0).BuySell <> poLegs.Item(1).BuySell
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Requires exactly two option legs. Comparing a sorted copy means the comparer decides
        ''' which leg must carry the smaller ratio.
        ''' </summary>
        Public Overrides Function IsApplicable(poLegs As List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
            Dim result As Boolean = False

            Try
                If poLegs.Count = 2 AndAlso AllOptionLegs(poLegs) Then
                    Dim lstLegs As New List(Of IStrategyLeg)

                    'Copy and sort legs
                    lstLegs.AddRange(poLegs)
                    ' After this sort, the conditions read leg 0 as the single side and leg 1 as
                    ' the doubled side. Ratios 1 and 2 give 1*2=2 and pass. If the comparer
                    ' instead puts the ratio-2 leg first, 2*2=4≠1 and the check fails.
                    lstLegs.Sort(New Comparers.StrikePriceWithPutComparer)

                    ' logic: 
                    ' - both sides are calls or puts
                    ' - the second side has 2x the ratio of the first
                    ' - strikes are different
                    ' - expiries are the same
                    result = lstLegs.Item(0).Market.Contract.Equals(lstLegs.Item(1).Market.Contract) AndAlso
                        lstLegs.Item(0).Market.ContractType = lstLegs.Item(1).Market.ContractType AndAlso
                        lstLegs.Item(0).Ratio * 2 = lstLegs.Item(1).Ratio AndAlso
                        lstLegs.Item(0).Market.StrikePriceValue.Value <> lstLegs.Item(1).Market.StrikePriceValue.Value AndAlso
                        lstLegs.Item(0).Market.ExpiryDate = lstLegs.Item(1).Market.ExpiryDate
                    ' The side check runs only after the structural conditions hold, and requires
                    ' only opposite sides.
                    If result AndAlso CheckBuySell Then result = LegBuySellIsApplicable(lstLegs)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' True only when the first sorted leg is Buy and the second is Sell. Any count other than
        ''' two gives False.
        ''' </summary>
        Public Overrides Function IsBuySideBiased(legs As List(Of IStrategyLeg)) As Boolean
            Dim result As Boolean = False

            Try
                Dim lstLegs As New List(Of IStrategyLeg)

                'Copy and sort legs
                lstLegs.AddRange(legs)
                lstLegs.Sort(New Comparers.StrikePriceWithPutComparer)

                If lstLegs.Count = 2 Then result = lstLegs.Item(0).BuySell = BuySell.Buy AndAlso lstLegs.Item(1).BuySell = BuySell.Sell
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Since LegBuySellIsApplicable accepts either orientation, a valid Sell/Buy pair is
        ''' rewritten to Buy/Sell by ApplyStrategy(True). Returns True only when that happens.
        ''' </summary>
        Public Overrides Function SortToCMEStandards(ByRef poLegs As List(Of IStrategyLeg)) As Boolean
            Dim result As Boolean = False
            If IsApplicable(poLegs, True) Then
                Me.ApplyStrategy(poLegs, True)
                result = True
            End If
            Return result
        End Function
    End Class
    ''' <summary>
    ''' ratio 1 x 3 Strategy
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class Ratio1x3Template
        Inherits StrategyTemplateBase
        ''' <summary>
        ''' The resource key "Ratio1x3" selects the display name.
        ''' </summary>
        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType(), "Ratio1x3")
            End Get
        End Property


        ''' <summary>
        ''' Sorts two or more legs in place and sets sides on the first two sorted legs only: Buy
        ''' then Sell for buy-side, otherwise Sell then Buy.
        ''' </summary>
        Public Overrides Sub ApplyStrategy(ByRef poLegs As List(Of IStrategyLeg), buySideBiased As Boolean)
            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count >= 2 Then
                    poLegs.Sort(New Comparers.StrikePriceWithPutComparer)
                    If buySideBiased Then
                        poLegs.Item(0).BuySell = BuySell.Buy
                        poLegs.Item(1).BuySell = BuySell.Sell
                    Else
                        poLegs.Item(0).BuySell = BuySell.Sell
                        poLegs.Item(1).BuySell = BuySell.Buy
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Passes whenever the first two legs are on opposite sides, whatever the orientation.
        ''' </summary>
        Private Function LegBuySellIsApplicable(poLegs As List(Of IStrategyLeg)) As Boolean
            Dim result As Boolean = False

            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count >= 2 Then
                    result = poLegs.Item(0).BuySell <> poLegs.Item(1).BuySell
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Exactly two option legs on the same contract and type, with different strikes and the
        ''' same expiry. The second sorted leg's ratio must be three times the first's.
        ''' </summary>
        Public Overrides Function IsApplicable(poLegs As List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
            Dim result As Boolean = False

            Try
                If poLegs.Count = 2 AndAlso AllOptionLegs(poLegs) Then
                    Dim lstLegs As New List(Of IStrategyLeg)

                    'Copy and sort legs
                    lstLegs.AddRange(poLegs)
                    ' The ratio test reads positions from this sort. For example, ratios 1 and 3
                    ' pass (1*3=3) and 2 and 6 pass, but the reverse order 3 and 1 gives 9≠1.
                    lstLegs.Sort(New Comparers.StrikePriceWithPutComparer)

                    ' logic: 
                    ' - both sides are calls or puts
                    ' - the second side has 3x the ratio of the first
                    ' - strikes are different
                    ' - expiries are the same
                    result = lstLegs.Item(0).Market.Contract.Equals(lstLegs.Item(1).Market.Contract) AndAlso
                        lstLegs.Item(0).Market.ContractType = lstLegs.Item(1).Market.ContractType AndAlso
                        lstLegs.Item(0).Ratio * 3 = lstLegs.Item(1).Ratio AndAlso
                        lstLegs.Item(0).Market.StrikePriceValue.Value <> lstLegs.Item(1).Market.StrikePriceValue.Value AndAlso
                        lstLegs.Item(0).Market.ExpiryDate = lstLegs.Item(1).Market.ExpiryDate
                    ' Opposite sides are required only when CheckBuySell is set and the structure
                    ' already matched.
                    If result AndAlso CheckBuySell Then result = LegBuySellIsApplicable(lstLegs)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Buy on the first sorted leg and Sell on the second counts as buy-side. Any count other
        ''' than two gives False.
        ''' </summary>
        Public Overrides Function IsBuySideBiased(legs As List(Of IStrategyLeg)) As Boolean
            Dim result As Boolean = False

            Try
                Dim lstLegs As New List(Of IStrategyLeg)

                'Copy and sort legs
                lstLegs.AddRange(legs)
                lstLegs.Sort(New Comparers.StrikePriceWithPutComparer)

                If lstLegs.Count = 2 Then result = lstLegs.Item(0).BuySell = BuySell.Buy AndAlso lstLegs.Item(1).BuySell = BuySell.Sell
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Matching legs in either orientation are accepted and left as Buy then Sell by position.
        ''' </summary>
        Public Overrides Function SortToCMEStandards(ByRef poLegs As List(Of IStrategyLeg)) As Boolean
            Dim result As Boolean = False
            If IsApplicable(poLegs, True) Then
                Me.ApplyStrategy(poLegs, True)
                result = True
            End If
            Return result
        End Function
    End Class
    ''' <summary>
    ''' ratio 2 x 3 Strategy
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class Ratio2x3Template
        Inherits StrategyTemplateBase
        ''' <summary>
        ''' The resource key "Ratio2x3" selects the display name.
        ''' </summary>
        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType(), "Ratio2x3")
            End Get
        End Property


        ''' <summary>
        ''' Unlike the 1x2 and 1x3 templates, this acts only when there are exactly two legs. Other
        ''' counts leave the list unsorted and unchanged.
        ''' </summary>
        Public Overrides Sub ApplyStrategy(ByRef poLegs As List(Of IStrategyLeg), buySideBiased As Boolean)
            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count = 2 Then
                    poLegs.Sort(New Comparers.StrikePriceWithPutComparer)
                    If buySideBiased Then
                        poLegs.Item(0).BuySell = BuySell.Buy
                        poLegs.Item(1).BuySell = BuySell.Sell
                    Else
                        poLegs.Item(0).BuySell = BuySell.Sell
                        poLegs.Item(1).BuySell = BuySell.Buy
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Requires exactly two legs on opposite sides. Either orientation passes.
        ''' </summary>
        Private Function LegBuySellIsApplicable(poLegs As List(Of IStrategyLeg)) As Boolean
            Dim result As Boolean = False

            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count = 2 Then
                    result = poLegs.Item(0).BuySell <> poLegs.Item(1).BuySell
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' The same shared conditions as the other ratio templates, except that the second sorted
        ''' leg's ratio must be 1.5 times the first.
        ''' </summary>
        Public Overrides Function IsApplicable(poLegs As List(Of IStrategyLeg), Optional CheckBuySell As Boolean = False) As Boolean
            Dim result As Boolean = False

            Try
                If poLegs.Count = 2 AndAlso AllOptionLegs(poLegs) Then
                    Dim lstLegs As New List(Of IStrategyLeg)

                    'Copy and sort legs
                    lstLegs.AddRange(poLegs)
                    ' VB's / performs floating division, so the ratio test is (r0*3)/2. A first
                    ' ratio of 2 gives 3.0 and matches a second ratio of 3, and 4 pairs with 6. A
                    ' first ratio of 3 gives 4.5, which only a second ratio of 4.5 can equal.
                    lstLegs.Sort(New Comparers.StrikePriceWithPutComparer)

                    ' logic: 
                    ' - both sides are calls or puts
                    ' - the second side has 1.5x the ratio of the first
                    ' - strikes are different
                    ' - expiries are the same
                    result = lstLegs.Item(0).Market.Contract.Equals(lstLegs.Item(1).Market.Contract) AndAlso
                        lstLegs.Item(0).Market.ContractType = lstLegs.Item(1).Market.ContractType AndAlso
                        (lstLegs.Item(0).Ratio * 3) / 2 = lstLegs.Item(1).Ratio AndAlso
                        lstLegs.Item(0).Market.StrikePriceValue.Value <> lstLegs.Item(1).Market.StrikePriceValue.Value AndAlso
                        lstLegs.Item(0).Market.ExpiryDate = lstLegs.Item(1).Market.ExpiryDate
                    ' The side check runs only after the structural match, and requires only that
                    ' the two legs differ.
                    If result AndAlso CheckBuySell Then result = LegBuySellIsApplicable(lstLegs)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Buy then Sell on the sorted copy means buy-side. Any other pattern, or a count other
        ''' than two, gives False.
        ''' </summary>
        Public Overrides Function IsBuySideBiased(legs As List(Of IStrategyLeg)) As Boolean
            Dim result As Boolean = False

            Try
                Dim lstLegs As New List(Of IStrategyLeg)

                'Copy and sort legs
                lstLegs.AddRange(legs)
                lstLegs.Sort(New Comparers.StrikePriceWithPutComparer)

                If lstLegs.Count = 2 Then result = lstLegs.Item(0).BuySell = BuySell.Buy AndAlso lstLegs.Item(1).BuySell = BuySell.Sell
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' A valid pair in either orientation is reordered and set to Buy then Sell. Returns False
        ''' with the list untouched otherwise.
        ''' </summary>
        Public Overrides Function SortToCMEStandards(ByRef poLegs As List(Of IStrategyLeg)) As Boolean
            Dim result As Boolean = False
            If IsApplicable(poLegs, True) Then
                Me.ApplyStrategy(poLegs, True)
                result = True
            End If
            Return result
        End Function
    End Class

End Namespace
