' Routes incoming RTD messages to per-market Market objects, keyed by exchange, contract and
' market ID, and creates those objects when they are first needed. Details and ident messages also
' fill two extra indexes, one by numeric ident and one by market ID string. Depth, settlement and
' high/low messages are found only through those two indexes, so they are dropped until a details
' or ident message has registered their market. Topics parsed by TryAddTopic are stored by topic
' ID and attached to their market, and each market's TopicUpdate is raised again from MarketData.
' MarketDepth wraps one depth message, builds MarketDepthList views of its bids and offers on
' first use, and caches the best bid and offer.
Imports System.Collections.Concurrent
Imports DALLEDEX.Messages

Friend Class MarketData
    ' All Markets
    Private moTopicsByID As New Dictionary(Of Int32, TopicMarket)
    ''' <summary>
    ''' Tuple keys compare by their component values, so a new tuple built from the same three
    ''' strings finds the stored entry. The string comparison is case-sensitive.
    ''' </summary>
    Private moMarkets As New ConcurrentDictionary(Of Tuple(Of String, String, String), Market)
    ''' <summary>
    ''' Filled only by ProcessMarketDetails and ProcessMarketIdent, and only for idents greater than
    ''' zero. It holds the same Market instances as moMarkets.
    ''' </summary>
    Private moT4DefinedMarketsByIdent As New ConcurrentDictionary(Of Int32, Market)
    Private moT4DefinedMarketsByID As New ConcurrentDictionary(Of String, Market)
    Friend Function TryGetT4Market(marketid As String, ByRef market As Market) As Boolean
        Return moT4DefinedMarketsByID.TryGetValue(marketid, market)
    End Function
    Friend Function TryGetMarket(exchangeid As String, contractid As String, marketid As String, ByRef market As Market) As Boolean
        Dim oTuple = New Tuple(Of String, String, String)(exchangeid, contractid, marketid)
        Return moMarkets.TryGetValue(oTuple, market)
    End Function
    ''' <summary>
    ''' Returns False and changes nothing if any ID is null or whitespace. Otherwise any Market
    ''' already stored under the triple is replaced, so the caller always receives a freshly
    ''' constructed Market.
    ''' </summary>
    Private Function TryAddMarket(exchangeid As String, contractid As String, marketid As String, ByRef market As Market) As Boolean
        Dim result = False
        If (Not String.IsNullOrWhiteSpace(exchangeid) AndAlso Not String.IsNullOrWhiteSpace(contractid) AndAlso Not String.IsNullOrWhiteSpace(marketid)) Then
            Dim oTuple = New Tuple(Of String, String, String)(exchangeid, contractid, marketid)
            Dim tempMarket As Market = Nothing
            ' Removing the old entry first also detaches its TopicUpdate handler, so a replaced
            ' Market no longer forwards updates through this class.
            TryRemoveMarket(oTuple, tempMarket)
            market = New Market(moRTDServer, exchangeid, contractid, marketid)
            AddHandler market.TopicUpdate, AddressOf OnTopicUpdate
            moMarkets(oTuple) = market
            result = True
        End If
        Return result
    End Function
    ''' <summary>
    ''' Detaches the handler only when the removal succeeds. A Nothing tuple returns False without
    ''' touching the dictionary.
    ''' </summary>
    Private Function TryRemoveMarket(tuple As Tuple(Of String, String, String), ByRef market As Market) As Boolean
        If tuple IsNot Nothing AndAlso moMarkets.TryRemove(tuple, market) Then
            RemoveHandler market.TopicUpdate, AddressOf OnTopicUpdate
            Return True
        End If
        Return False
    End Function
    Private Function TryRemoveMarket(exchangeid As String, contractid As String, marketid As String, ByRef market As Market) As Boolean
        Dim oTuple = New Tuple(Of String, String, String)(exchangeid, contractid, marketid)
        Return TryRemoveMarket(oTuple, market)
    End Function


    ''' <summary>
    ''' Raised for every TopicUpdate coming from a Market created by TryAddMarket, with that
    ''' Market's sender and arguments unchanged.
    ''' </summary>
    Public Event TopicUpdate(sender As Object, e As TopicUpdateEventArgs)

    Private WithEvents moRTDServer As RTD
    Public ReadOnly Property RTDServer As RTD
        Get
            Return moRTDServer
        End Get
    End Property
    Friend Sub New(rtdserver As RTD)
        moRTDServer = rtdserver
    End Sub
    ''' <summary>
    ''' A topic that is not a TopicMarket returns False and is not recorded. A valid one is stored
    ''' by ID before its market is resolved, so it stays recorded even if the market cannot be
    ''' created because its IDs are blank. A second topic with the same ID overwrites the first.
    ''' </summary>
    Private Function AddTopic(oTopic As Topic, ByRef oUpdate As UpdateData) As Boolean
        Dim result As Boolean = False
        Dim oTopicMarket = TryCast(oTopic, TopicMarket)
        If oTopicMarket IsNot Nothing Then
            moTopicsByID(oTopic.TopicID) = oTopicMarket
            Dim oMarket As Market = Nothing
            With oTopicMarket
                ' OrElse short-circuits, so an existing Market is reused and TryAddMarket runs
                ' only when none is stored under the triple.
                If TryGetMarket(.ExchangeID, .ContractID, .MarketID, oMarket) OrElse TryAddMarket(.ExchangeID, .ContractID, .MarketID, oMarket) Then
                    If oMarket.TryAddTopic(oTopicMarket, oUpdate) Then
                        result = True
                    End If
                End If
            End With
        End If
        Return result
    End Function
    ''' <summary>
    ''' Looks up the market again from the topic's IDs rather than a stored reference. It returns
    ''' True only if that market still exists, although the topic is dropped from the index either
    ''' way.
    ''' </summary>
    Friend Function TryRemoveTopic(topicid As Int32) As Boolean
        Dim result = False
        Dim topic As TopicMarket = Nothing
        If moTopicsByID.TryGetValue(topicid, topic) Then
            moTopicsByID.Remove(topicid)
            Dim market As Market = Nothing
            With topic
                If TryGetMarket(.ExchangeID, .ContractID, .MarketID, market) Then
                    market.RemoveTopic(topic.TopicID)
                    result = True
                End If
            End With
        End If
        Return result
    End Function

    ''' <summary>
    ''' Any exception from a handler is caught and traced here, so a bad message never reaches the
    ''' caller. Message types not listed are only traced.
    ''' </summary>
    Friend Sub Message(poMessage As Message)
        Try
            Select Case poMessage.MessageType
                Case MessageType.RTDMarketDetails
                    ProcessMarketDetails(poMessage)
                Case MessageType.RTDMarketDetailsResponse
                    ProcessMarketDetailsResponse(poMessage)
                Case MessageType.RTDMarketDepth
                    ProcessMarketDepth(poMessage)
                Case MessageType.RTDMarketIdent
                    ProcessMarketIdent(poMessage)
                Case MessageType.RTDMarketSettlement
                    ProcessMarketSettlement(poMessage)
                Case MessageType.RTDMarketHighLow
                    ProcessMarketHighLow(poMessage)
                Case Else
                    Tracing.ErrorTrace("MarketData::Message Unexpected MessageType: " & poMessage.MessageType)
            End Select
        Catch ex As Exception
            Tracing.ErrorTrace($"MarketData::Message Error: {ex.ToString}")
        End Try
    End Sub

    ''' <summary>
    ''' Creates the market if needed and forwards the response. The full XML of every response is
    ''' traced through ErrorTrace, including successful ones.
    ''' </summary>
    Private Sub ProcessMarketDetailsResponse(ByVal poMessage As Message)
        Dim msg As MsgRTDMarketDetailsResponse = TryCast(poMessage, MsgRTDMarketDetailsResponse)
        If msg IsNot Nothing Then
            Dim oMarket As Market = Nothing
            With msg
                If TryGetMarket(.ExchangeID, .ContractID, .MarketID, oMarket) OrElse TryAddMarket(.ExchangeID, .ContractID, .MarketID, oMarket) Then
                    oMarket.Message(poMessage)
                End If
            End With
            Tracing.ErrorTrace("MarketData::MsgRTDMarketDetailsResponse: " & poMessage.ToXML)
        End If
    End Sub
    ''' <summary>
    ''' Before re-indexing, the ident entry of whichever Market is currently registered under this
    ''' market ID is removed, so an old ident no longer resolves. Example: ID "X" was earlier
    ''' indexed with ident 5; new details for "X" whose Market has ident 0 remove key 5 and add no
    ''' ident entry, and "X" points at the current Market.
    ''' </summary>
    Private Sub ProcessMarketDetails(ByVal poMessage As Message)
        Dim oMDT = TryCast(poMessage, MsgRTDMarketDetails)
        If oMDT IsNot Nothing Then
            Dim oMarket As Market = Nothing
            With oMDT
                If TryGetMarket(oMDT.ExchangeID, oMDT.ContractID, oMDT.MarketID, oMarket) OrElse TryAddMarket(.ExchangeID, .ContractID, .MarketID, oMarket) Then
                    Dim localoMarket As Market = Nothing
                    If moT4DefinedMarketsByID.TryGetValue(oMarket.MarketID, localoMarket) Then
                        moT4DefinedMarketsByIdent.TryRemove(localoMarket.Ident, Nothing)
                    End If
                    ' An ident of zero or less counts as unassigned and is kept out of the ident
                    ' index. The Ident read here is the value before this message is forwarded at
                    ' the next steps.
                    If oMarket.Ident > 0 Then moT4DefinedMarketsByIdent(oMarket.Ident) = oMarket
                    moT4DefinedMarketsByID(oMarket.MarketID) = oMarket
                    oMarket.Message(poMessage)
                End If
            End With
        End If
    End Sub
    ''' <summary>
    ''' Never creates a market. The ident index is tried first, then the market ID when it is not
    ''' Nothing, because a null key would make ConcurrentDictionary throw. If neither lookup
    ''' matches, the message is dropped.
    ''' </summary>
    Private Sub ProcessMarketSettlement(ByVal poMessage As Message)
        Dim oMDT = TryCast(poMessage, MsgRTDMarketSettlement)
        If oMDT IsNot Nothing Then
            Dim oMarket As Market = Nothing
            If moT4DefinedMarketsByIdent.TryGetValue(oMDT.MarketIdent, oMarket) OrElse
                    (oMDT.MarketID IsNot Nothing AndAlso moT4DefinedMarketsByID.TryGetValue(oMDT.MarketID, oMarket)) Then
                oMarket.Message(oMDT)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same lookup as settlement. The local Try traces failures under this method's own name before
    ''' the outer handler in Message would see them.
    ''' </summary>
    Private Sub ProcessMarketHighLow(ByVal poMessage As Message)
        Try
            Dim oMDT = TryCast(poMessage, MsgRTDMarketHighLow)
            If oMDT IsNot Nothing Then
                Dim oMarket As Market = Nothing
                If moT4DefinedMarketsByIdent.TryGetValue(oMDT.MarketIdent, oMarket) OrElse
                        (oMDT.MarketID IsNot Nothing AndAlso moT4DefinedMarketsByID.TryGetValue(oMDT.MarketID, oMarket)) Then
                    oMarket.Message(oMDT)
                End If
            End If
        Catch ex As Exception
            Tracing.ErrorTrace($"MarketData::ProcessMarketHighLow Error: {ex.ToString}")
        End Try
    End Sub

    ''' <summary>
    ''' Sets and indexes the ident only when it is positive. The market ID entry is always written,
    ''' so a later depth message can still be found by ID.
    ''' </summary>
    Private Sub ProcessMarketIdent(ByVal poMessage As Message)
        Dim oSecIdent = TryCast(poMessage, MsgRTDMarketIdent)
        If oSecIdent IsNot Nothing Then
            Dim replyident As Int32 = -1
            Dim oMarket As Market = Nothing
            With oSecIdent
                If TryGetMarket(.ExchangeID, .ContractID, .MarketID, oMarket) OrElse TryAddMarket(.ExchangeID, .ContractID, .MarketID, oMarket) Then
                    If (oSecIdent.MarketIdent > 0) Then
                        oMarket.SetIdent(oSecIdent.MarketIdent)
                        moT4DefinedMarketsByIdent(oSecIdent.MarketIdent) = oMarket
                    End If
                    moT4DefinedMarketsByID(oSecIdent.MarketID) = oMarket
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Looks up the Market by ident, then by market ID, as for settlement. The message is forwarded
    ''' only when a Market is found and is otherwise discarded.
    ''' </summary>
    Private Sub ProcessMarketDepth(ByVal poMessage As Message)
        Dim oMDT = TryCast(poMessage, MsgRTDMarketDepth)
        If oMDT IsNot Nothing Then
            Dim oMarket As Market = Nothing
            If moT4DefinedMarketsByIdent.TryGetValue(oMDT.MarketIdent, oMarket) OrElse
                    (oMDT.MarketID IsNot Nothing AndAlso moT4DefinedMarketsByID.TryGetValue(oMDT.MarketID, oMarket)) Then
                oMarket.Message(oMDT)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Null or empty strings return False and leave topic as the caller passed it, while a parse
    ''' failure sets topic to Nothing. The result reflects parsing only: AddTopic's own result is
    ''' ignored, so True can come with an update of Nothing.
    ''' </summary>
    Public Function TryAddTopic(topicid As Int32, strings As Array, ByRef topic As Topic, ByRef update As UpdateData) As Boolean
        Dim result As Boolean = False
        If strings IsNot Nothing AndAlso strings.Length > 0 Then
            Dim oTopic As Topic = Nothing
            Dim oUpdate As UpdateData = Nothing
            If TopicMarket.TryCreateTopic(topicid, strings, oTopic) Then
                AddTopic(oTopic, oUpdate)
                topic = oTopic
                update = oUpdate
                result = True
            Else
                topic = Nothing
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Forwards each market's event unchanged, so subscribers see the Market as sender.
    ''' </summary>
    Private Sub OnTopicUpdate(sender As Object, e As TopicUpdateEventArgs)
        RaiseEvent TopicUpdate(sender, e)
    End Sub
End Class

''' <summary>
''' The first constructor builds an empty depth message stamped with the market's ID. The second
''' wraps a received message.
''' </summary>
Friend Class MarketDepth
    Private ReadOnly moRTDServer As RTD
    Private ReadOnly moMarket As Market
    Private moBids As MarketDepthList
    Private moOffers As MarketDepthList
    Private ReadOnly moDepth As MsgRTDMarketDepth
    ''' <summary>
    ''' Affects only Age, which reports zero for the empty placeholder.
    ''' </summary>
    Private ReadOnly mbEmptyDepth As Boolean

    Friend Sub New(poRTDServer As RTD, poMarket As Market)
        moRTDServer = poRTDServer
        moMarket = poMarket
        moDepth = New MsgRTDMarketDepth()
        mbEmptyDepth = True
        moDepth.MarketID = poMarket.MarketID
    End Sub
    Friend Sub New(poRTDServer As RTD, poMarket As Market, poMessage As MsgRTDMarketDepth)
        moRTDServer = poRTDServer
        moMarket = poMarket
        moDepth = poMessage
        mbEmptyDepth = False
    End Sub
    Public ReadOnly Property RTDServer() As RTD
        Get
            Return moRTDServer
        End Get
    End Property
    Public ReadOnly Property Age As Decimal
        Get
            If mbEmptyDepth Then Return 0
            Return moDepth.TagAge
        End Get
    End Property
    Public ReadOnly Property Market As Market
        Get
            Return moMarket
        End Get
    End Property
    Public ReadOnly Property Time As DateTime
        Get
            Return moDepth.Time
        End Get
    End Property
    ''' <summary>
    ''' GetMode is called again on every read of Mode or Flags; neither value is cached.
    ''' </summary>
    Public ReadOnly Property Mode() As MarketMode
        Get
            Dim oModeData = moDepth.GetMode
            Return oModeData.Mode
        End Get
    End Property
    Public ReadOnly Property Flags As MarketFlags2
        Get
            Dim oModeData = moDepth.GetMode
            Return oModeData.Flags
        End Get
    End Property
    ''' <summary>
    ''' Built on first access and the same instance is returned afterwards, so later changes to the
    ''' wrapped message are not picked up.
    ''' </summary>
    Public ReadOnly Property Bids As MarketDepthList
        Get
            If moBids Is Nothing Then
                moBids = New MarketDepthList(Market, moDepth.GetDepth.Bids)
            End If
            Return moBids
        End Get
    End Property
    Public ReadOnly Property Offers As MarketDepthList
        Get
            If moOffers Is Nothing Then
                moOffers = New MarketDepthList(Market, moDepth.GetDepth.Offers)
            End If
            Return moOffers
        End Get
    End Property
    Private moBestBid As PriceVolume
    ''' <summary>
    ''' The line at index 0 is taken as the best bid. With no bids a default PriceVolume is returned
    ''' instead of Nothing, and the value is cached after the first read.
    ''' </summary>
    Public ReadOnly Property BestBid As PriceVolume
        Get
            If moBestBid Is Nothing Then
                If Bids.Count > 0 Then
                    moBestBid = Bids.GetByIndex(0)
                Else
                    moBestBid = New PriceVolume
                End If
            End If
            Return moBestBid
        End Get
    End Property
    Private moBestOffer As PriceVolume
    Public ReadOnly Property BestOffer As PriceVolume
        Get
            If moBestOffer Is Nothing Then
                If Offers.Count > 0 Then
                    moBestOffer = Offers.GetByIndex(0)
                Else
                    moBestOffer = New PriceVolume
                End If
            End If
            Return moBestOffer
        End Get
    End Property
    Public ReadOnly Property ChangeBuffer As DepthBuffer
        Get
            Return moDepth.ChangeBuffer
        End Get
    End Property
    Public ReadOnly Property ChangeLevel As DepthLevels
        Get
            Return moDepth.ChangeLevel
        End Get
    End Property
    ''' <summary>
    ''' Formats the best bid price with the market's display rules through Price.ToDisplay.
    ''' </summary>
    Public ReadOnly Property DisplayBestBidString As String
        Get
            Return Price.ToDisplay(Market, DisplayBestBid.Price)
        End Get
    End Property
    ''' <summary>
    ''' Same value as BestBid, exposed under a display name.
    ''' </summary>
    Public ReadOnly Property DisplayBestBid As PriceVolume
        Get
            Return BestBid
        End Get
    End Property
    Public ReadOnly Property DisplayBestOfferString As String
        Get
            Return Price.ToDisplay(Market, DisplayBestOffer.Price)
        End Get
    End Property
    Public ReadOnly Property DisplayBestOffer As PriceVolume
        Get
            Return BestOffer
        End Get
    End Property
End Class

''' <summary>
''' Read-only view over depth lines that builds a new PriceVolume on each access and carries the
''' market along for pricing context.
''' </summary>
Friend Class MarketDepthList
    Private ReadOnly moMarket As Market
    Private ReadOnly moList As List(Of MsgRTDMarketDepth.DepthLine)

    Friend Sub New(poMarket As Market, poList As List(Of MsgRTDMarketDepth.DepthLine))
        moMarket = poMarket
        moList = poList
    End Sub
    ''' <summary>
    ''' An index outside the list throws from List(Of T). A Nothing line returns Nothing, which
    ''' BestBid and BestOffer would cache as absent and recompute on the next read.
    ''' </summary>
    Public Function GetByIndex(index As Int32) As PriceVolume
        Dim oDeptLine = moList(index)
        If oDeptLine Is Nothing Then
            Return Nothing
        Else
            Return New PriceVolume(moMarket, oDeptLine.Price, oDeptLine.Volume, oDeptLine.NumOfOrders, oDeptLine.ImpliedPriceType)
        End If
    End Function
    ''' <summary>
    ''' Linear scan that returns the first line whose price equals poPrice, or Nothing if no line
    ''' matches.
    ''' </summary>
    <Obsolete("This method is very inefficient.")> Public Function GetByPrice(poPrice As Price) As PriceVolume
        For Each oLine In moList
            If oLine.Price.Equals(poPrice) Then Return New PriceVolume(moMarket, oLine.Price, oLine.Volume, oLine.NumOfOrders, oLine.ImpliedPriceType)
        Next
        Return Nothing
    End Function
    Public ReadOnly Property Count As Int32
        Get
            Return moList.Count
        End Get
    End Property
End Class
