Imports DALLEDEX.T4Screen2.OptionStrategies.Comparers

Namespace OptionStrategies.Templates.CME

    ''' <summary>
    ''' Two options of one type, contract, expiry and ratio at different strikes, both on one side.
    ''' Buy-biased buys both.
    ''' </summary>
    Friend Class DoubleTemplate
        Inherits StrategyTemplateBase

        Public Overrides ReadOnly Property name As String
            Get
                ' The name is read from resources under the type and a fixed key, so each subclass
                ' overrides this property to give its own key.
                Return ResourceManager.GetResourceString(Me.GetType, "Double")
            End Get
        End Property

        ''' <summary>Contract types of the lower and the higher strike; Undefined lets either type in.</summary>
        Protected Overridable Function StrikeTypesFit(ByVal lower As ContractType, ByVal higher As ContractType) As Boolean
            ' Both legs must have the same contract type here. GutsTemplate overrides this to
            ' require a call at the lower strike and a put at the higher one.
            Return lower = higher
        End Function

        ''' <summary>
        ''' The caller's list itself is sorted by strike. Both legs get one side, chosen by the
        ''' bias. A list with any count but two is left untouched.
        ''' </summary>
        Public Overrides Sub ApplyStrategy(ByRef poLegs As List(Of IStrategyLeg), ByVal buySideBiased As Boolean)
            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count = 2 Then
                    poLegs.Sort(New StrikePriceComparer)
                    Dim side As BuySell = If(buySideBiased, BuySell.Buy, BuySell.Sell)
                    poLegs(0).BuySell = side
                    poLegs(1).BuySell = side
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides Function IsApplicable(ByVal poLegs As List(Of IStrategyLeg), Optional ByVal CheckBuySell As Boolean = False) As Boolean
            Dim ret As Boolean = False
            Try
                ' A Nothing list throws on Count. The exception is caught and traced, and the
                ' method returns False.
                If poLegs.Count = 2 AndAlso AllOptionLegs(poLegs) Then
                    ' The check sorts a copy, so the caller's leg order is never changed here.
                    Dim legs As New List(Of IStrategyLeg)(poLegs)
                    legs.Sort(New StrikePriceComparer)
                    ' A leg without a strike value throws on .Value and so counts as not
                    ' applicable. Equal strikes are refused, since the template needs two
                    ' different strikes.
                    ret = legs(0).Market.Contract.Equals(legs(1).Market.Contract) AndAlso
                          legs(0).Ratio = legs(1).Ratio AndAlso
                          legs(0).Market.ExpiryDate = legs(1).Market.ExpiryDate AndAlso
                          legs(0).Market.StrikePriceValue.Value <> legs(1).Market.StrikePriceValue.Value AndAlso
                          StrikeTypesFit(legs(0).Market.ContractType, legs(1).Market.ContractType)
                    ' Sides are checked only when asked. By default, a matching pair of legs
                    ' qualifies whatever sides it has.
                    If ret AndAlso CheckBuySell Then ret = (legs(0).BuySell = legs(1).BuySell)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return ret
        End Function

        Public Overrides Function IsBuySideBiased(ByVal legs As List(Of IStrategyLeg)) As Boolean
            ' This reads the legs in their given order. Two bought legs count as buy-biased, and
            ' one bought with one sold counts as sell-biased.
            Return legs IsNot Nothing AndAlso legs.Count = 2 AndAlso legs(0).BuySell = BuySell.Buy AndAlso legs(1).BuySell = BuySell.Buy
        End Function

        Public Overrides Function SortToCMEStandards(ByRef poLegs As List(Of IStrategyLeg)) As Boolean
            ' The legs must match with the same side on both. Re-applying the bias the legs
            ' already have only sorts them by strike and leaves each side as it was. On False the
            ' list is untouched.
            If IsApplicable(poLegs, True) Then
                Me.ApplyStrategy(poLegs, IsBuySideBiased(poLegs))
                Return True
            End If
            Return False
        End Function
    End Class

    ''' <summary>
    ''' A call at the lower strike and a put at the higher strike (both in the money), on one side.
    ''' </summary>
    Friend Class GutsTemplate
        Inherits DoubleTemplate

        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType, "Guts")
            End Get
        End Property

        Protected Overrides Function StrikeTypesFit(ByVal lower As ContractType, ByVal higher As ContractType) As Boolean
            ' The call must sit at the lower strike and the put at the higher strike. A put-below,
            ' call-above pair is refused.
            Return lower = ContractType.Call AndAlso higher = ContractType.Put
        End Function
    End Class

    ''' <summary>
    ''' A straddle in one expiry against a straddle at the same strike in a later expiry. Sorted
    ''' near call, near put, far call, far put; buy-biased buys the near straddle and sells the far
    ''' one, as the calendar does.
    ''' </summary>
    Friend Class HorizontalStraddleTemplate
        Inherits StrategyTemplateBase

        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType, "HorizontalStraddle")
            End Get
        End Property

        Public Overrides Sub ApplyStrategy(ByRef poLegs As List(Of IStrategyLeg), ByVal buySideBiased As Boolean)
            Try
                If poLegs IsNot Nothing AndAlso poLegs.Count = 4 Then
                    ' IsApplicable expects this comparer to give near call, near put, far call,
                    ' far put. ApplyStrategy relies on that order for the side assignment below.
                    poLegs.Sort(New JellyRollComparer)
                    Dim near As BuySell = If(buySideBiased, BuySell.Buy, BuySell.Sell)
                    Dim far As BuySell = If(buySideBiased, BuySell.Sell, BuySell.Buy)
                    poLegs(0).BuySell = near
                    poLegs(1).BuySell = near
                    poLegs(2).BuySell = far
                    poLegs(3).BuySell = far
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides Function IsApplicable(ByVal poLegs As List(Of IStrategyLeg), Optional ByVal CheckBuySell As Boolean = False) As Boolean
            Dim ret As Boolean = False
            Try
                If poLegs.Count = 4 AndAlso AllOptionLegs(poLegs) Then
                    Dim legs As New List(Of IStrategyLeg)(poLegs)
                    legs.Sort(New JellyRollComparer)
                    ' Every leg must share the first leg's contract, ratio and strike. One
                    ' mismatch returns False at once.
                    For Each leg As IStrategyLeg In legs
                        If Not leg.Market.Contract.Equals(legs(0).Market.Contract) OrElse leg.Ratio <> legs(0).Ratio OrElse
                           leg.Market.StrikePriceValue.Value <> legs(0).Market.StrikePriceValue.Value Then Return False
                    Next
                    ' Legs 0 and 1 must share the near expiry, and legs 2 and 3 the later one.
                    ' Calls and puts must alternate. Four legs in a single expiry fail the "<"
                    ' test.
                    ret = legs(0).Market.ExpiryDate = legs(1).Market.ExpiryDate AndAlso
                          legs(2).Market.ExpiryDate = legs(3).Market.ExpiryDate AndAlso
                          legs(0).Market.ExpiryDate < legs(2).Market.ExpiryDate AndAlso
                          legs(0).Market.ContractType = ContractType.Call AndAlso legs(1).Market.ContractType = ContractType.Put AndAlso
                          legs(2).Market.ContractType = ContractType.Call AndAlso legs(3).Market.ContractType = ContractType.Put
                    If ret AndAlso CheckBuySell Then
                        ' Each straddle's two legs share a side, and the near and far straddles
                        ' take opposite sides. For example, buy, buy, sell, sell passes but buy,
                        ' sell, buy, sell fails.
                        ret = legs(0).BuySell = legs(1).BuySell AndAlso legs(2).BuySell = legs(3).BuySell AndAlso legs(0).BuySell <> legs(2).BuySell
                    End If
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return ret
        End Function

        Public Overrides Function IsBuySideBiased(ByVal legs As List(Of IStrategyLeg)) As Boolean
            Dim ret As Boolean = False
            Try
                ' A Nothing list makes the copy throw. That is traced and gives False.
                Dim copy As New List(Of IStrategyLeg)(legs)
                copy.Sort(New JellyRollComparer)
                ' The bias is read from the near call alone, as the first leg after sorting. A
                ' list of any count but four gives False.
                ret = copy.Count = 4 AndAlso copy(0).BuySell = BuySell.Buy
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return ret
        End Function

        Public Overrides Function SortToCMEStandards(ByRef poLegs As List(Of IStrategyLeg)) As Boolean
            If IsApplicable(poLegs, True) Then
                Me.ApplyStrategy(poLegs, IsBuySideBiased(poLegs))
                Return True
            End If
            Return False
        End Function
    End Class

    ''' <summary>
    ''' A CME template with futures beside it: the option legs are put in the CME order by the
    ''' wrapped template and the futures follow them.
    ''' </summary>
    Friend Class CoveredStrategyTemplate
        Inherits Templates.CoveredStrategyTemplate

        ''' <summary>
        ''' The wrapped template is also passed to the base class. It is kept here so the CME sort
        ''' can be delegated to it.
        ''' </summary>
        Private ReadOnly moCMETemplate As StrategyTemplateBase

        Public Sub New(underlyingtemplate As StrategyTemplateBase)
            MyBase.New(underlyingtemplate)
            moCMETemplate = underlyingtemplate
        End Sub

        Public Overrides Function SortToCMEStandards(ByRef poLegs As List(Of IStrategyLeg)) As Boolean
            If poLegs Is Nothing Then Return False
            ' Legs are split into option legs and all others, each group keeping its current
            ' relative order.
            Dim oopts As List(Of IStrategyLeg) = GetOptionLegs(poLegs)
            Dim others As List(Of IStrategyLeg) = poLegs.FindAll(Function(a) Not a.IsOption)
            ' Only the option legs go to the wrapped template, which may reorder and re-side them.
            Dim sorted As Boolean = moCMETemplate.SortToCMEStandards(oopts)
            ' The caller's list is rebuilt even when the wrapped template returns False. The
            ' option legs always move first, so future, call becomes call, future.
            poLegs.Clear()
            poLegs.AddRange(oopts)
            poLegs.AddRange(others)
            ' The result tells whether the wrapped template recognised the option legs, not
            ' whether the list changed.
            Return sorted
        End Function
    End Class

    ''' <summary>
    ''' One option with futures beside it (a covered call or put), which CME does not list on its
    ''' own as an outright.
    ''' </summary>
    Friend Class CoveredOptionTemplate
        Inherits CoveredStrategyTemplate

        Public Sub New()
            ' The option leg is matched and ordered by an OutrightTemplate. The futures legs are
            ' then placed after it by SortToCMEStandards.
            MyBase.New(New OutrightTemplate)
        End Sub

        Public Overrides ReadOnly Property name As String
            Get
                Return ResourceManager.GetResourceString(Me.GetType, "CoveredOption")
            End Get
        End Property
    End Class
End Namespace
