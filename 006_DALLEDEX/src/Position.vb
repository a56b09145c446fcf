' Holds the latest position figures for one account in one market and passes each change on to the
' topics watching that position. Topics join through TryAddTopic and leave through RemoveTopic,
' and these two methods keep the topic dictionary and the subscription flag in step.
' ProcessPositionUpdate copies the fields of a position update message into private fields, asks
' each topic to build its own value from this object, and raises TopicUpdate with the whole batch.
' The derived properties (net, worst case, combined P&L, averages, totals) are computed from those
' fields on every read, so they reflect only the last processed message.
Imports DALLEDEX.Messages


Friend Class Position

#Region "Position data update Interface"

    ''' <summary>Indicates that ProcessPositionUpdate() has been called at least once since the object was created</summary>
    ''' <remarks>
    ''' This property when true indicates that the server has loaded the data for this object and is actively maintaining it. The 
    ''' data itself is accessible via a number of public properties on this object.
    ''' </remarks>
    Public ReadOnly Property ProcessedDetails() As Boolean
        Get
            Return mblnProcessedDetails
        End Get
    End Property
    ''' <summary>
    ''' True while a registered topic has asked for a subscription. TryAddTopic only ever raises
    ''' this flag; RemoveTopic rebuilds it from the topics that remain.
    ''' </summary>
    Public ReadOnly Property Subscribe() As Boolean
        Get
            Return mblnSubscribed
        End Get
    End Property
    ''' <summary>
    ''' The market is not passed in. It stays Nothing until the first position update resolves it,
    ''' and no update is applied before then.
    ''' </summary>
    Friend Sub New(ByVal rtdserver As RTD, ByVal account As Account)
        moRTDServer = rtdserver
        moAccount = account
    End Sub
    ''' <summary>
    ''' Registers a topic and fills update with its current value. The topic's own TryGetTopicUpdate
    ''' runs first, and its result is kept only if details have also been processed; otherwise
    ''' update is overwritten with an "Awaiting Position Data" message naming the account, market
    ''' and field. Returns True for any non-null topic, and False for Nothing, in which case update
    ''' is left untouched.
    ''' </summary>
    Public Function TryAddTopic(ByVal oTopic As TopicPosition, ByRef update As UpdateData) As Boolean
        Dim blnReturn As Boolean = False
        If oTopic IsNot Nothing Then
            If oTopic.Subscribe Then
                mblnSubscribed = True
            End If
            ' Indexer assignment rather than Add, so re-adding a topic with the same TopicID
            ' replaces the earlier entry instead of throwing.
            moTopicList.Item(oTopic.TopicID) = oTopic
            If Not (oTopic.TryGetTopicUpdate(Me, update) AndAlso ProcessedDetails) Then
                update = New UpdateData(oTopic.TopicID, String.Format("Awaiting Position Data: Account ({0}) Market {1}) Field ({2})", oTopic.AccountNumber, oTopic.MarketID, oTopic.Field))
            End If
            blnReturn = True
        End If
        Return blnReturn
    End Function

    ''' <summary>
    ''' If a topic exists within the object delete it
    ''' </summary>
    ''' <param name="topicid"></param>
    ''' <returns>On success true is returned, otherwise false.</returns>
    Public Function RemoveTopic(ByVal topicid As Integer) As Boolean
        Dim blnReturn As Boolean = False
        Dim oTopic As TopicPosition = Nothing
        If moTopicList.TryGetValue(topicid, oTopic) Then
            moTopicList.Remove(topicid)
            ' The flag is cleared and then set again at the first remaining topic that still
            ' subscribes. With no topics left it stays False.
            mblnSubscribed = False
            For Each tp As TopicPosition In moTopicList.Values
                If tp.Subscribe Then
                    mblnSubscribed = True
                    Exit For
                End If
            Next
            blnReturn = True
        End If
        Return blnReturn
    End Function
    Friend ReadOnly Property TopicCount() As Integer
        Get
            ' Number of registered topics; it drops to zero after the last RemoveTopic.
            Return moTopicList.Count
        End Get
    End Property
    ''' <summary>
    ''' Messages of any other type are ignored. If the market is still unknown, it is looked up by
    ''' the message's MarketID. When that lookup fails, the message is dropped without touching any
    ''' field, so ProcessedDetails stays False and each later message retries the lookup.
    ''' </summary>
    Friend Sub ProcessPositionUpdate(ByVal poMessage As Messages.Message)

        Dim moPositionUpdate As MsgRTDPositionUpdate = TryCast(poMessage, MsgRTDPositionUpdate)
        If moPositionUpdate Is Nothing = False Then
            ' try and resolve the market if its not been done yet
            If moMarket Is Nothing Then
                moRTDServer.MarketData.TryGetT4Market(moPositionUpdate.MarketID, moMarket)
            End If
            If moMarket Is Nothing = False Then
                With moPositionUpdate
                    miBuys = .Buys
                    miSells = .Sells
                    miDayBuys = .DayBuys
                    miDaySells = .DaySells
                    miWorkingBuys = .WorkingBuys
                    miWorkingSells = .WorkingSells
                    mdecUPL = .UPL
                    mdecRPL = .RPL
                    mdecUPLT = .UPLT
                    moOvernightUPL = .OvernightUPL
                    miTotalOpenVolume = .TotalOpenVolume
                    moTotalOvernightPrice = .TotalOvernightPrice
                    miOvernightPosition = .OvernightPosition
                    mdecMargin = .Margin
                    mdecPrevMargin = .PrevMargin
                    mdecMP = .MP
                    mdecPremium = .Premium
                    mdecUPLUSD = .UPLUSD
                    mdecUPLTUSD = .UPLTUSD
                    mdecDayRPL = .DayRPL
                    mdecDayRPLUSD = .DayRPLUSD
                    mdecDayUPL = .DayUPL
                    mdecDayUPLUSD = .DayUPLUSD
                    mdecDayUPLT = .DayUPLT
                    mdecDayUPLTUSD = .DayUPLTUSD
                    mdecUPLPrevDayHeldSettleSettle = .UPLPrevDayHeldSettleSettle
                    mdecUPLCurDayHeldSettle = .UPLCurDayHeldSettle
                    mdecUPLPrevDayMidPrice = .UPLPrevDayMidPrice
                    mdecUPLCurDayMidPrice = .mUPLCurDayMidPrice
                    mdecUPLPrevDayTheo = .UPLPrevDayTheo
                    mdecUPLCurDayTheo = .UPLCurDayTheo
                    mdecFeesAndCommissions = .FeesAndCommissions
                    mdtTradeDate = .TradeDate
                    ' The fill and open price totals are converted using the resolved market,
                    ' which is why the market has to be known before any field is copied.
                    moTotalBuyFillPrice = New Nullable(Of Price)(.TotalBuyFillPrice(moMarket))
                    moTotalSellFillPrice = New Nullable(Of Price)(.TotalSellFillPrice(moMarket))
                    moDayTotalBuyFillPrice = New Nullable(Of Price)(.DayTotalBuyFillPrice(moMarket))
                    moDayTotalSellFillPrice = New Nullable(Of Price)(.DayTotalSellFillPrice(moMarket))
                    moTotalOpenPrice = New Nullable(Of Price)(.TotalOpenPrice(moMarket))
                    moAverageOpenPrice = New Nullable(Of Price)(.AverageOpenPrice(moMarket))
                End With
                Dim blnSendEmpty As Boolean = False
                ' Captured before the flag is set, so this is True only on the first processed
                ' update. On that update, topics that cannot yet produce a value receive "--",
                ' replacing the awaiting text from TryAddTopic. On later updates such topics are
                ' simply left out.
                blnSendEmpty = Not mblnProcessedDetails
                mblnProcessedDetails = True
                ' build the update data
                Dim oUpdates As New Dictionary(Of Integer, UpdateData)
                For Each p As TopicPosition In moTopicList.Values
                    Dim oUpdate As UpdateData = Nothing
                    If p.TryGetTopicUpdate(Me, oUpdate) Then
                        oUpdates(oUpdate.TopicID) = oUpdate
                    Else
                        If blnSendEmpty Then
                            oUpdates(p.TopicID) = New UpdateData(p.TopicID, "--")
                        End If
                    End If
                Next
                ' No event is raised when no topic produced a value, for example after the first
                ' update if every TryGetTopicUpdate returns False.
                If oUpdates.Count > 0 Then
                    RaiseEvent TopicUpdate(Me, New TopicUpdateEventArgs(oUpdates))
                End If

            End If
        End If
    End Sub
    ''' <summary>
    ''' Raised at most once per processed update, carrying every topic value gathered for that
    ''' update.
    ''' </summary>
    Public Event TopicUpdate(ByVal sender As Object, ByVal e As TopicUpdateEventArgs)

#End Region

#Region "Positions updates"
    ' collection of topics that are interested in this position
    Private moTopicList As New Dictionary(Of Integer, TopicPosition)
    ' reference to the server object that created this object
    Private WithEvents moRTDServer As RTD
    ' The account for which the position is held
    Private moAccount As Account
    ' Indicates whether the object has been fully initialised with market data
    Private mblnProcessedDetails As Boolean = False
    ' indicates whether any of the topics that are watching this position require a subscription
    Private mblnSubscribed As Boolean = False

    ' values to describe the position
    Private moAverageOpenPrice As Nullable(Of Price)
    ''' <summary>
    ''' Assigned only by ProcessPositionUpdate, and only while it is still Nothing, so once resolved
    ''' it keeps the same market.
    ''' </summary>
    Private WithEvents moMarket As Market
    ''' <summary>
    ''' Fill counts for the whole position. Net, Worst and the average long and short prices are
    ''' derived from these.
    ''' </summary>
    Private miBuys As Integer
    Private miSells As Integer
    Private miDayBuys As Integer
    Private miDaySells As Integer
    ''' <summary>
    ''' Working order quantities; within this class they are read only by Worst.
    ''' </summary>
    Private miWorkingBuys As Integer
    Private miWorkingSells As Integer
    ''' <summary>
    ''' Nullable P&amp;L figures. PL and PLTrade treat Nothing as absent rather than as zero.
    ''' </summary>
    Private mdecUPL As Nullable(Of Decimal)
    Private mdecRPL As Nullable(Of Decimal)
    Private mdecUPLT As Nullable(Of Decimal)
    Private moOvernightUPL As Decimal
    Private moTotalBuyFillPrice As Nullable(Of Price)
    Private moTotalSellFillPrice As Nullable(Of Price)
    Private moDayTotalBuyFillPrice As Nullable(Of Price)
    Private moDayTotalSellFillPrice As Nullable(Of Price)
    Private moTotalOpenPrice As Nullable(Of Price)
    Private miTotalOpenVolume As Integer
    Private moTotalOvernightPrice As Nullable(Of Price)
    Private miOvernightPosition As Integer
    Private mdecMargin As Decimal
    Private mdecPrevMargin As Decimal
    Private mdecMP As Decimal
    Private mdecPremium As Decimal
    Private mdecUPLUSD As Nullable(Of Decimal)
    Private mdecUPLTUSD As Nullable(Of Decimal)
    Private mdecDayRPL As Nullable(Of Decimal)
    Private mdecDayRPLUSD As Nullable(Of Decimal)
    Private mdecDayUPL As Nullable(Of Decimal)
    Private mdecDayUPLUSD As Nullable(Of Decimal)
    Private mdecDayUPLT As Nullable(Of Decimal)
    Private mdecDayUPLTUSD As Nullable(Of Decimal)
    ''' <summary>
    ''' Settle, mid-price and theo components, each split into a previous-day part and a current-day
    ''' part that the matching UPLTotal property adds together.
    ''' </summary>
    Private mdecUPLPrevDayHeldSettleSettle As Nullable(Of Decimal)
    Private mdecUPLCurDayHeldSettle As Nullable(Of Decimal)
    Private mdecUPLPrevDayMidPrice As Nullable(Of Decimal)
    Private mdecUPLCurDayMidPrice As Nullable(Of Decimal)
    Private mdecUPLPrevDayTheo As Nullable(Of Decimal)
    Private mdecUPLCurDayTheo As Nullable(Of Decimal)
    Private mdecFeesAndCommissions As Decimal
    Private mdtTradeDate As Date
    Public ReadOnly Property Account() As Account
        Get
            Return moAccount
        End Get
    End Property

#End Region

    Public ReadOnly Property Market() As Market
        Get
            Return moMarket
        End Get
    End Property
    Public ReadOnly Property AverageOpenPrice() As Nullable(Of Price)
        Get
            Return moAverageOpenPrice
        End Get
    End Property
    Public ReadOnly Property Buys() As Integer
        Get
            Return miBuys
        End Get
    End Property
    Public ReadOnly Property Sells() As Integer
        Get
            Return miSells
        End Get
    End Property
    Public ReadOnly Property DayBuys() As Integer
        Get
            Return miDayBuys
        End Get
    End Property
    Public ReadOnly Property DaySells() As Integer
        Get
            Return miDaySells
        End Get
    End Property
    Public ReadOnly Property WorkingBuys() As Integer
        Get
            Return miWorkingBuys
        End Get
    End Property
    Public ReadOnly Property WorkingSells() As Integer
        Get
            Return miWorkingSells
        End Get
    End Property
    Public ReadOnly Property UPL() As Nullable(Of Decimal)
        Get
            Return mdecUPL
        End Get
    End Property

    Public ReadOnly Property RPL() As Nullable(Of Decimal)
        Get
            Return mdecRPL
        End Get
    End Property

    Public ReadOnly Property UPLTrade() As Nullable(Of Decimal)
        Get
            Return mdecUPLT
        End Get
    End Property
    Public ReadOnly Property OvernightUPL() As Decimal
        Get
            Return moOvernightUPL
        End Get
    End Property
    Public ReadOnly Property TotalBuyFillPrice() As Nullable(Of Price)
        Get
            Return moTotalBuyFillPrice
        End Get
    End Property
    Public ReadOnly Property TotalSellFillPrice() As Nullable(Of Price)
        Get
            Return moTotalSellFillPrice
        End Get
    End Property
    Public ReadOnly Property DayTotalBuyFillPrice() As Nullable(Of Price)
        Get
            Return moDayTotalBuyFillPrice
        End Get
    End Property
    Public ReadOnly Property DayTotalSellFillPrice() As Nullable(Of Price)
        Get
            Return moDayTotalSellFillPrice
        End Get
    End Property
    Public ReadOnly Property TotalOpenPrice() As Nullable(Of Price)
        Get
            Return moTotalOpenPrice
        End Get
    End Property
    Public ReadOnly Property TotalOpenVolume() As Integer
        Get
            Return miTotalOpenVolume
        End Get
    End Property
    Public ReadOnly Property TotalOvernightPrice() As Nullable(Of Price)
        Get
            Return moTotalOvernightPrice
        End Get
    End Property
    Public ReadOnly Property OvernightPosition() As Integer
        Get
            Return miOvernightPosition
        End Get
    End Property
    Public ReadOnly Property Margin() As Decimal
        Get
            Return mdecMargin
        End Get
    End Property
    Public ReadOnly Property PrevMargin() As Decimal
        Get
            Return mdecPrevMargin
        End Get
    End Property
    Public ReadOnly Property MP() As Decimal
        Get
            Return mdecMP
        End Get
    End Property
    Public ReadOnly Property Premium() As Decimal
        Get
            Return mdecPremium
        End Get
    End Property
    ''' <summary>
    ''' Buys minus Sells; for example, 7 buys and 3 sells give 4.
    ''' </summary>
    Public ReadOnly Property Net() As Integer
        Get
            Return Me.Buys - Me.Sells
        End Get
    End Property
    ''' <summary>
    ''' DayBuys minus DaySells; for example, 4 and 1 give 3. PrevNet subtracts this value from Net.
    ''' </summary>
    Public ReadOnly Property DayNet() As Integer
        Get
            Return Me.DayBuys - Me.DaySells
        End Get
    End Property
    ''' <summary>
    ''' Net minus DayNet. For example, DayNet 2 and Net 5 give 3.
    ''' </summary>
    Public ReadOnly Property PrevNet() As Integer
        Get
            Return Me.Net - Me.DayNet
        End Get
    End Property
    ''' <summary>
    ''' Returns whichever of Net+WorkingBuys and Net-WorkingSells is larger in size, keeping its
    ''' sign; only the second is passed through Math.Abs. For example, Net 2, WorkingBuys 3,
    ''' WorkingSells 10 compares 5 with 8 and gives -8, while WorkingSells 1 compares 5 with 1 and
    ''' gives 5. A tie gives Net-WorkingSells. IIf evaluates both branches and returns Object, hence
    ''' the Convert.ToInt32.
    ''' </summary>
    Public ReadOnly Property Worst() As Integer
        Get
            Return Convert.ToInt32(IIf(Me.Net + Me.WorkingBuys > Math.Abs(Me.Net - Me.WorkingSells), Me.Net + Me.WorkingBuys, Me.Net - Me.WorkingSells)) ' work out the worst case scenario for the volume when all working orders are filled
        End Get
    End Property
    ''' <summary>
    ''' RPL plus UPL, where either may be missing. If one is Nothing the other is returned on its
    ''' own, and the result is Nothing when both are. For example, RPL 100 with UPL Nothing gives
    ''' 100, and RPL 100 with UPL -30 gives 70.
    ''' </summary>
    Public ReadOnly Property PL() As Nullable(Of Decimal)
        Get
            If Me.RPL Is Nothing Then
                Return Me.UPL
            ElseIf Me.UPL Is Nothing Then
                Return Me.RPL
            Else
                Return Me.RPL + Me.UPL
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same fallback rule as PL, but using the trade-based unrealised figure.
    ''' </summary>
    Public ReadOnly Property PLTrade() As Nullable(Of Decimal)
        Get
            If Me.RPL Is Nothing Then
                Return Me.UPLTrade
            ElseIf Me.UPLTrade Is Nothing Then
                Return Me.RPL
            Else
                Return Me.RPL + Me.UPLTrade
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same fallback rule as PL, applied to the day's realised and unrealised figures.
    ''' </summary>
    Public ReadOnly Property DayPL() As Nullable(Of Decimal)
        Get
            If Me.DayRPL Is Nothing Then
                Return Me.DayUPL
            ElseIf Me.DayUPL Is Nothing Then
                Return Me.DayRPL
            Else
                Return Me.DayRPL + Me.DayUPL
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same fallback rule, combining the day's realised figure with the day's trade-based
    ''' unrealised figure.
    ''' </summary>
    Public ReadOnly Property DayPLTrade() As Nullable(Of Decimal)
        Get
            If Me.DayRPL Is Nothing Then
                Return Me.DayUPLTrade
            ElseIf Me.DayUPLTrade Is Nothing Then
                Return Me.DayRPL
            Else
                Return Me.DayRPL + Me.DayUPLTrade
            End If
        End Get
    End Property
    Friend ReadOnly Property UPLUSD() As Nullable(Of Decimal)
        Get
            Return mdecUPLUSD
        End Get
    End Property

    Friend ReadOnly Property UPLTUSD() As Nullable(Of Decimal)
        Get
            Return mdecUPLTUSD
        End Get
    End Property
    Friend ReadOnly Property DayRPL() As Nullable(Of Decimal)
        Get
            Return mdecDayRPL
        End Get
    End Property
    Friend ReadOnly Property DayRPLUSD() As Nullable(Of Decimal)
        Get
            Return mdecDayRPLUSD
        End Get
    End Property
    Friend ReadOnly Property DayUPL() As Nullable(Of Decimal)
        Get
            Return mdecDayUPL
        End Get
    End Property
    Friend ReadOnly Property DayUPLUSD() As Nullable(Of Decimal)
        Get
            Return mdecDayUPLUSD
        End Get
    End Property
    Friend ReadOnly Property DayUPLTrade() As Nullable(Of Decimal)
        Get
            Return mdecDayUPLT
        End Get
    End Property
    Friend ReadOnly Property DayUPLTUSD() As Nullable(Of Decimal)
        Get
            Return mdecDayUPLTUSD
        End Get
    End Property
    Public ReadOnly Property UPLPrevDayHeldSettleSettle() As Nullable(Of Decimal)
        Get
            Return Me.mdecUPLPrevDayHeldSettleSettle
        End Get
    End Property
    Public ReadOnly Property UPLCurDayHeldSettle() As Nullable(Of Decimal)
        Get
            Return Me.mdecUPLCurDayHeldSettle
        End Get
    End Property
    ''' <summary>
    ''' Uses lifted Nullable addition, so the total is Nothing whenever either day part is Nothing;
    ''' PL instead falls back to whichever part is present. For example, 40 and 10 give 50, and 40
    ''' and Nothing give Nothing.
    ''' </summary>
    Public ReadOnly Property UPLTotalSettle() As Nullable(Of Decimal)
        Get
            Return Me.mdecUPLCurDayHeldSettle + Me.mdecUPLPrevDayHeldSettleSettle
        End Get
    End Property
    Public ReadOnly Property UPLPrevDayMidPrice() As Nullable(Of Decimal)
        Get
            Return Me.mdecUPLPrevDayMidPrice
        End Get
    End Property
    Public ReadOnly Property UPLCurDayMidPrice() As Nullable(Of Decimal)
        Get
            Return Me.mdecUPLCurDayMidPrice
        End Get
    End Property
    ''' <summary>
    ''' Same lifted addition as UPLTotalSettle, applied to the mid-price parts.
    ''' </summary>
    Public ReadOnly Property UPLTotalMidPrice() As Nullable(Of Decimal)
        Get
            Return Me.mdecUPLCurDayMidPrice + Me.mdecUPLPrevDayMidPrice
        End Get
    End Property
    Public ReadOnly Property UPLPrevDayTheo() As Nullable(Of Decimal)
        Get
            Return Me.mdecUPLPrevDayTheo
        End Get
    End Property
    Public ReadOnly Property UPLCurDayTheo() As Nullable(Of Decimal)
        Get
            Return Me.mdecUPLCurDayTheo
        End Get
    End Property
    ''' <summary>
    ''' Same lifted addition as UPLTotalSettle, applied to the theo parts.
    ''' </summary>
    Public ReadOnly Property UPLTotalTheo() As Nullable(Of Decimal)
        Get
            Return Me.mdecUPLCurDayTheo + Me.mdecUPLPrevDayTheo
        End Get
    End Property

    Public ReadOnly Property FeesAndCommissions() As Decimal
        Get
            Return Me.mdecFeesAndCommissions
        End Get
    End Property
    Public ReadOnly Property TradeDate() As Date
        Get
            Return Me.mdtTradeDate
        End Get
    End Property
    ''' <summary>
    ''' Buys is checked to be above zero first, so the division never sees a zero count. With no
    ''' buys, or no total buy fill price, the result is an empty Nullable.
    ''' </summary>
    Public ReadOnly Property AverageLongPrice() As Nullable(Of Price)
        Get
            If Me.Buys > 0 AndAlso Me.TotalBuyFillPrice.HasValue Then
                Return New Nullable(Of Price)(Me.TotalBuyFillPrice.Value / CLng(Me.Buys))
            Else
                Return New Nullable(Of Price)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same guard as AverageLongPrice, dividing the total sell fill price by Sells.
    ''' </summary>
    Public ReadOnly Property AverageShortPrice() As Nullable(Of Price)
        Get
            If Me.Sells > 0 AndAlso Me.TotalSellFillPrice.HasValue Then
                Return New Nullable(Of Price)(Me.TotalSellFillPrice.Value / CLng(Me.Sells))
            Else
                Return New Nullable(Of Price)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same guard, using the day's buy count and the day's total buy fill price.
    ''' </summary>
    Public ReadOnly Property DayAverageLongPrice() As Nullable(Of Price)
        Get
            If Me.DayBuys > 0 AndAlso Me.DayTotalBuyFillPrice.HasValue Then
                Return New Nullable(Of Price)(Me.DayTotalBuyFillPrice.Value / CLng(Me.DayBuys))
            Else
                Return New Nullable(Of Price)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same guard, using the day's sell count and the day's total sell fill price.
    ''' </summary>
    Public ReadOnly Property DayAverageShortPrice() As Nullable(Of Price)
        Get
            If Me.DaySells > 0 AndAlso Me.DayTotalSellFillPrice.HasValue Then
                Return New Nullable(Of Price)(Me.DayTotalSellFillPrice.Value / CLng(Me.DaySells))
            Else
                Return New Nullable(Of Price)
            End If
        End Get
    End Property
End Class
