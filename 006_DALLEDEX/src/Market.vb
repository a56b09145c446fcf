''' <summary>T4 Message Market</summary>
Friend Class Market
    Implements Price.IMarketConversion


#Region " Events "
    Public Event TopicUpdate(ByVal sender As Object, ByVal e As TopicUpdateEventArgs)
#End Region

#Region " Declarations "
    Private WithEvents moRTDServer As RTD

    Private moTopicList As New Dictionary(Of Integer, TopicMarket)

    Private mblnDetailsRequested As Boolean = False
#End Region

#Region " Constructor "
    ''' <summary>
    ''' Fills the depth, trade, high/low and settlement holders with empty instances so their
    ''' getters return objects before any market data message arrives. Any exception here is logged
    ''' and not rethrown, so a caller always gets a Market back.
    ''' </summary>
    Public Sub New(ByVal rtdserver As RTD, ByVal exchangeid As String, ByVal contractid As String, ByVal marketid As String)

        Me.moRTDServer = rtdserver
        Try
            Me.mstrExchangeID = exchangeid
            Me.mstrContractID = contractid
            Me.mstrMarketID = marketid
            Me.moDepth = New MarketDepth(Me.RTDServer, Me)
            Me.moTrade = New MarketTrade(Me.RTDServer, Me)
            Me.moHighLow = New HighLow(Me.RTDServer, Me)
            Me.moSettlement = New Settlement(Me.RTDServer, Me)

        Catch ex As Exception
            Tracing.ErrorTrace("Market::New Error: " + ex.ToString)
        End Try
    End Sub

#End Region

#Region " Methods > Public "
    ''' <summary>Handle Market Messages</summary>
    Friend Sub Message(ByVal poMessage As Messages.Message)
        ' Routes one incoming message to its handler by type. Message types not listed are ignored
        ' without error.
        Select Case poMessage.MessageType
            Case Messages.MessageType.RTDMarketDetails
                Me.ProcessDetails(poMessage)
            Case Messages.MessageType.RTDMarketDetailsResponse
                Me.ProcessMarketDetailsResponse(poMessage)
            Case Messages.MessageType.RTDMarketDepth
                Me.ProcessDepth(poMessage)
            Case Messages.MessageType.rtdMarketSettlement
                Me.ProcessSettlement(poMessage)
            Case Messages.MessageType.rtdMarketHighLow
                Me.ProcessHighLow(poMessage)
            Case Messages.MessageType.MarketSnapshotD
                ' A snapshot message holds several market messages, and each one is fed back
                ' through this same Select, so a snapshot is handled exactly as if its parts had
                ' arrived one by one.
                For Each oMsgMarket As Messages.MsgMarketBase In CType(poMessage, Messages.MsgMarketSnapshotD)
                    Me.Message(oMsgMarket)
                Next
        End Select
    End Sub

    Protected Sub ProcessDepth(ByVal poMessage As Messages.Message)
        ' Depth, settlement and high/low handlers all run only while menDepthBuffer is not none.
        ' It starts as base, so these messages are processed unless the buffer mode is changed
        ' elsewhere.
        If Me.menDepthBuffer <> DepthBuffer.none Then
            Dim oMsgDepth As Messages.MsgRTDMarketDepth = CType(poMessage, Messages.MsgRTDMarketDepth)
            ' The old mode is captured before the holders are replaced so a mode change can be
            ' logged after the topics are updated.
            Dim OldDepthMode As MarketMode = Me.Depth.Mode
            ' One depth message rebuilds both the depth and the trade holders. Any earlier
            ' MarketTrade, along with its cached last trade, is dropped.
            moDepth = New MarketDepth(Me.RTDServer, Me, oMsgDepth)
            moTrade = New MarketTrade(Me.RTDServer, Me, oMsgDepth)

            Dim oUpdates As New Dictionary(Of Integer, UpdateData)
            For Each oTopicMarket As TopicMarket In moTopicList.Values
                Dim oUpdate As UpdateData = Nothing
                ' Each topic gets at most one update per message. ElseIf means the depth view
                ' wins, and trade is asked only when the topic produced nothing from depth. Keying
                ' by TopicID keeps one entry per topic.
                If oTopicMarket.TryGetTopicUpdate(Me.moDepth, oUpdate) Then
                    oUpdates(oUpdate.TopicID) = oUpdate
                ElseIf oTopicMarket.TryGetTopicUpdate(Me.moTrade, oUpdate) Then
                    oUpdates(oUpdate.TopicID) = oUpdate
                End If
            Next

            ' One batched event is raised for all affected topics. No event fires when no topic
            ' accepted the new data.
            If oUpdates.Count > 0 Then
                RaiseEvent TopicUpdate(Me, New TopicUpdateEventArgs(oUpdates))
            End If

            If Not OldDepthMode = Me.Depth.Mode Then
                Tracing.InfoTrace("Market::ProcessDepth [{0}] Mode changed from [{1}] to [{2}]", MarketID, OldDepthMode.ToString, Me.Depth.Mode.ToString)
            End If
        End If

    End Sub

    Protected Sub ProcessSettlement(ByVal poMessage As Messages.Message)
        If Me.menDepthBuffer <> DepthBuffer.none Then
            Dim oMsgDepth As Messages.MsgRTDMarketSettlement = CType(poMessage, Messages.MsgRTDMarketSettlement)
            ' The settlement holder is replaced wholesale by the new message, and only
            ' settlement-interested topics are offered the update.
            moSettlement = New Settlement(Me.RTDServer, Me, oMsgDepth)

            Dim oUpdates As New Dictionary(Of Integer, UpdateData)
            For Each oTopicMarket As TopicMarket In moTopicList.Values
                Dim oUpdate As UpdateData = Nothing
                If oTopicMarket.TryGetTopicUpdate(Me.moSettlement, oUpdate) Then
                    oUpdates(oUpdate.TopicID) = oUpdate
                End If
            Next

            If oUpdates.Count > 0 Then
                RaiseEvent TopicUpdate(Me, New TopicUpdateEventArgs(oUpdates))
            End If
        End If

    End Sub

    Protected Sub ProcessHighLow(ByVal poMessage As Messages.Message)
        If Me.menDepthBuffer <> DepthBuffer.none Then
            Dim oMsgDepth As Messages.MsgRTDMarketHighLow = CType(poMessage, Messages.MsgRTDMarketHighLow)
            ' Same batching pattern as settlement: replace the high/low holder, collect per-topic
            ' updates, and raise one event if there are any.
            moHighLow = New HighLow(Me.RTDServer, Me, oMsgDepth)

            Dim oUpdates As New Dictionary(Of Integer, UpdateData)
            For Each oTopicMarket As TopicMarket In moTopicList.Values
                Dim oUpdate As UpdateData = Nothing
                If oTopicMarket.TryGetTopicUpdate(Me.moHighLow, oUpdate) Then
                    oUpdates(oUpdate.TopicID) = oUpdate
                End If
            Next

            If oUpdates.Count > 0 Then
                RaiseEvent TopicUpdate(Me, New TopicUpdateEventArgs(oUpdates))
            End If
        End If

    End Sub

    Private Sub ProcessMarketDetailsResponse(ByVal poMessage As Messages.Message)
        ' TryCast yields Nothing for any other message type, and in that case nothing happens.
        Dim oMessage As Messages.MsgRTDMarketDetailsResponse = TryCast(poMessage, Messages.MsgRTDMarketDetailsResponse)
        If oMessage IsNot Nothing Then
            Dim oUpdates As New Dictionary(Of Integer, UpdateData)

            ' Unlike the other handlers, every registered topic receives this response text
            ' whether or not it asked for it. Topics are enumerated through their Topic base type.
            For Each oTopicMarket As Topic In moTopicList.Values
                oUpdates(oTopicMarket.TopicID) = New UpdateData(oTopicMarket.TopicID, String.Format("Exchange={0} Contract={1} Market={2} {3}", oMessage.ExchangeID, oMessage.ContractID, oMessage.MarketID, oMessage.Text))
            Next

            If oUpdates.Count > 0 Then
                RaiseEvent TopicUpdate(Me, New TopicUpdateEventArgs(oUpdates))
            End If
        End If
    End Sub

    ''' <summary>Process Market Details Message</summary>
    Private Sub ProcessDetails(ByVal poMessage As Messages.Message)
        Try
            'Map Message topics to market topics
            'Update Topics

            Dim poMessageDetails As Messages.MsgRTDMarketDetails = TryCast(poMessage, Messages.MsgRTDMarketDetails)
            ' The right side evaluates to Nothing, so the block runs only when the message really
            ' is a details message.
            If poMessageDetails IsNot TryCast(Nothing, Messages.MsgRTDMarketDetails) Then

                ' A VPT is built only when the details carry a non-empty VTT or a MinCabPrice.
                ' Otherwise it is reset to Nothing so a VPT from earlier details does not outlive
                ' them.
                If String.IsNullOrEmpty(poMessageDetails.VTT) = False OrElse poMessageDetails.MinCabPrice.HasValue Then
                    moVPT = New VPT(poMessageDetails.VTT, poMessageDetails.MarketID, poMessageDetails.MinCabPrice, poMessageDetails.MinPriceIncrement)
                Else
                    moVPT = Nothing
                End If

                msExchangeDescription = poMessageDetails.ExchangeDescription
                msContractDescription = poMessageDetails.ContractDescription
                msMarketDescription = poMessageDetails.MarketDescription
                msMarketShortDescription = poMessageDetails.MarketShortDescription
                msCurrency = poMessageDetails.Currency
                miExpiryDate = poMessageDetails.ExpiryDate
                mdLastTradingDate = poMessageDetails.LastTradingDate
                msPriceCode = poMessageDetails.PriceCode
                miDecimals = poMessageDetails.Decimals
                moMinPriceIncrement = poMessageDetails.MinPriceIncrement
                miOrderTypes = poMessageDetails.OrderTypes
                menContractType = poMessageDetails.ContractType
                menStrategyType = poMessageDetails.StrategyType
                miRealDecimals = poMessageDetails.RealDecimals
                miDisplayDecimals = poMessageDetails.DisplayDecimals
                miClearingDecimals = poMessageDetails.ClearingDecimals
                mbEnabled = poMessageDetails.Enabled
                msVTT = poMessageDetails.VTT
                moMinCabPrice = poMessageDetails.MinCabPrice
                moStrikePrice = poMessageDetails.StrikePrice
                miYieldYears = poMessageDetails.YieldYears
                mdblYieldParValue = poMessageDetails.YieldParValue
                mdblYieldRate = poMessageDetails.YieldRate
                miYieldValueDenominator = poMessageDetails.YieldValueDenominator
                mdblYieldRedemption = poMessageDetails.YieldRedemption
                mdblYieldPaymentsPerYear = poMessageDetails.YieldPaymentsPerYear
                miYieldBasis = poMessageDetails.YieldBasis
                mdecPointValue = poMessageDetails.PointValue
                ' Set only after all detail fields are copied. ProcessedDetails therefore turns
                ' True once a details message has been stored.
                mblnProcessedDetails = True

                Tracing.InfoTrace("Market::ProcessDetails Market: " + poMessageDetails.MarketDescription + ", [" + poMessageDetails.MarketID + "]")

                Dim oUpdates As New Dictionary(Of Integer, UpdateData)
                For Each oTopicMarket As TopicMarket In moTopicList.Values
                    Dim oUpdate As UpdateData = Nothing
                    ' The Market itself is passed, so topics read the freshly stored detail
                    ' properties.
                    If oTopicMarket.TryGetTopicUpdate(Me, oUpdate) Then
                        oUpdates(oTopicMarket.TopicID) = oUpdate
                    End If
                Next

                If oUpdates.Count > 0 Then
                    RaiseEvent TopicUpdate(Me, New TopicUpdateEventArgs(oUpdates))
                End If
            End If

        Catch ex As Exception
            ' Errors are logged with the market ID and swallowed, so one bad details message does
            ' not stop dispatch of later messages.
            Tracing.ErrorTrace("Market::ProcessDetails [{0}] Error: {1}", Me.MarketID, ex.ToString)
        End Try

    End Sub

    Public Overrides Function ToString() As String
        Return msMarketDescription
    End Function

    ''' <summary>
    ''' Two Market objects are equal when their MarketIDs match, regardless of exchange or contract
    ''' ID. GetHashCode hashes the same MarketID to keep dictionary and set lookups consistent with
    ''' this rule.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim Compare As Market = TryCast(obj, Market)
        If Compare IsNot Nothing Then
            Return Compare.MarketID = Me.MarketID
        End If
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.MarketID.GetHashCode
    End Function

#End Region

#Region " Methods > Public > Part Of Parent Class Interface "
    Public Sub SetIdent(ByVal ident As Integer)
        miIdent = ident
    End Sub

    Public ReadOnly Property RTDServer() As RTD
        Get
            Return Me.moRTDServer
        End Get
    End Property

#Region "Market Data"
    Public Function Depth() As MarketDepth
        Return Me.moDepth
    End Function

    Public Function Trade() As MarketTrade
        Return Me.moTrade
    End Function

    Public Function HighLow() As HighLow
        Return Me.moHighLow
    End Function

    Public Function Settlement() As Settlement
        Return Me.moSettlement
    End Function

    Public ReadOnly Property DepthBuffer() As DepthBuffer
        Get
            Return Me.menDepthBuffer
        End Get
    End Property

    Public ReadOnly Property DepthLevels() As DepthLevels
        Get
            Return Me.menDepthLevels
        End Get
    End Property
#End Region

#Region "Market Details"
    Public ReadOnly Property ExchangeDescription() As String
        Get
            Return Me.msExchangeDescription
        End Get
    End Property

    Public ReadOnly Property ContractDescription() As String
        Get
            Return Me.msContractDescription
        End Get
    End Property

    Public ReadOnly Property MarketDescription() As String
        Get
            Return Me.msMarketDescription
        End Get
    End Property

    Public ReadOnly Property MarketShortDescription() As String
        Get
            Return Me.msMarketShortDescription
        End Get
    End Property

    Public ReadOnly Property Currency() As String
        Get
            Return Me.msCurrency
        End Get
    End Property

    Public ReadOnly Property ExpiryDate() As Integer
        Get
            Return Me.miExpiryDate
        End Get
    End Property

    Public ReadOnly Property LastTradingDate() As Date
        Get
            Return Me.mdLastTradingDate
        End Get
    End Property

    Public ReadOnly Property OrderTypes() As Integer
        Get
            Return Me.miOrderTypes
        End Get
    End Property

    Public Function IsOrderTypeSupported(ByVal penOrderType As OrderType) As Boolean
        ' OrderTypes is a bit mask, and every bit of the requested type must be set. For example,
        ' with OrderTypes = 5, type 4 gives 5 And 4 = 4 (supported), type 2 gives 0 (not
        ' supported), and a combined type 6 gives 4, which is not 6, so it is not supported.
        Return ((Me.OrderTypes And penOrderType) = penOrderType)
    End Function

    Public ReadOnly Property ContractType() As ContractType
        Get
            Return Me.menContractType
        End Get
    End Property

    Public ReadOnly Property StrategyType() As StrategyType
        Get
            Return Me.menStrategyType
        End Get
    End Property

    Public Function GetExpiryDate() As Date
        ' The integer expiry is turned into text and read as yyyyMMdd: digits 1–4 are the year,
        ' 5–6 the month and 7–8 the day. This needs at least eight digits, or Substring throws.
        Dim lsExpiryDate As String = Me.ExpiryDate
        Dim liYear As Integer = Convert.ToInt32(lsExpiryDate.Substring(0, 4))
        Dim liMonth As Integer = Convert.ToInt32(lsExpiryDate.Substring(4, 2))
        Dim liDay As Integer = Convert.ToInt32(lsExpiryDate.Substring(6, 2))

        ' A day part of 00 is raised to 1 so the Date constructor accepts it, giving the first of
        ' the month.
        liDay = Math.Max(1, liDay)
        Return New Date(liYear, liMonth, liDay)
    End Function

    Public ReadOnly Property DisplayDecimals() As Integer
        Get
            Return miDisplayDecimals
        End Get
    End Property

    Public ReadOnly Property Enabled() As Boolean
        Get
            Return mbEnabled
        End Get
    End Property

    Friend ReadOnly Property IsOption() As Boolean
        Get
            ' Only the four put and call contract types count as options. Every other contract
            ' type, including the default, returns False.
            Select Case menContractType
                Case DALLEDEX.ContractType.AmericanPut, _
                     DALLEDEX.ContractType.EuropeanPut, _
                     DALLEDEX.ContractType.AmericanCall, _
                     DALLEDEX.ContractType.EuropeanCall
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property


    Public ReadOnly Property StrikePrice() As Nullable(Of Price)
        Get
            StrikePrice = moStrikePrice
        End Get
    End Property

    Public ReadOnly Property IsDaily() As Boolean
        Get
            ' An expiry whose last two digits are 00 has no day part and counts as not daily. Any
            ' other ending counts as daily.
            Return Not ExpiryDate.ToString.EndsWith("00")
        End Get
    End Property

#End Region
#End Region

#Region " Declarations "
    Private mstrExchangeID As String
    Private mstrContractID As String
    Private mstrMarketID As String

    'Depth
    Protected menDepthBuffer As DepthBuffer = DepthBuffer.base
    ''' <summary>
    ''' Depth mode fields here describe the market's own processing. The meDepthBuffer and
    ''' meDepthLevels fields further down track what was last subscribed on the server.
    ''' </summary>
    Protected mbTradeFeed As Boolean = False

#Region "Depth Levels per Contract Type"
    Protected menDepthLevels As DepthLevels = DepthLevels.oneentry
#End Region

#Region "Depth Buffers"
    Private moDepth As MarketDepth
    Private moTrade As MarketTrade
    Private moSettlement As Settlement
    Private moHighLow As HighLow

#End Region

#Region "Market Details"
    Private msExchangeDescription As String
    Private msContractDescription As String
    Private msMarketDescription As String
    Private msMarketShortDescription As String
    Private msCurrency As String

    Private msExchangeID As String
    Private msContractID As String
    Private miExpiryDate As Integer
    Private mdLastTradingDate As Date
    Private msPriceCode As String
    Private miDecimals As Integer
    Private moMinPriceIncrement As Price
    Private miOrderTypes As Integer
    Private menContractType As ContractType
    Private menStrategyType As StrategyType
    Private miRealDecimals As Integer
    Private miDisplayDecimals As Integer
    Private miClearingDecimals As Integer
    Private mbEnabled As Boolean
    Private msVTT As String
    Private moMinCabPrice As Nullable(Of Price)
    Private moStrikePrice As Nullable(Of Price)

    Private miYieldYears As Integer
    Private mdblYieldParValue As Double
    Private mdblYieldRate As Double
    Private miYieldValueDenominator As Integer
    Private mdblYieldRedemption As Double
    Private mdblYieldPaymentsPerYear As Double
    Private miYieldBasis As Integer

    Private mdecPointValue As Decimal
#End Region

#Region " VPT "
    ''' <summary>
    ''' Nothing until a details message supplies a VTT or MinCabPrice. Price conversions reading VPT
    ''' must allow for Nothing.
    ''' </summary>
    Private moVPT As VPT = Nothing
#End Region

#End Region

#Region " Properties "
    Public ReadOnly Property Ident() As Integer
        Get
            Return miIdent
        End Get
    End Property

    Public ReadOnly Property ProcessedDetails() As Boolean
        Get
            Return mblnProcessedDetails
        End Get
    End Property

    Private miIdent As Integer
    Private mblnProcessedDetails As Boolean
    ''' <summary>
    ''' mblnProcessedDetails flips to True in ProcessDetails and is not reset by a disconnect, so
    ''' details stay available across reconnects.
    ''' </summary>
    Private mblnProcessedIdent As Boolean


    Public ReadOnly Property ExchangeID() As String
        Get
            Return Me.mstrExchangeID
        End Get
    End Property

    Public ReadOnly Property ContractID() As String
        Get
            Return Me.mstrContractID
        End Get
    End Property

#Region " Market Interface Implementation "
    Public ReadOnly Property ClearingDecimals() As Integer Implements Price.IMarketConversion.ClearingDecimals
        Get
            Return Me.miClearingDecimals
        End Get
    End Property

    Public ReadOnly Property Decimals() As Integer Implements Price.IMarketConversion.Decimals
        Get
            Return Me.miDecimals
        End Get
    End Property

    Public ReadOnly Property MarketID() As String Implements Price.IMarketConversion.MarketID
        Get
            Return Me.mstrMarketID
        End Get
    End Property

    Public ReadOnly Property MinPriceIncrement() As Price Implements Price.IMarketConversion.MinPriceIncrement
        Get
            Return Me.moMinPriceIncrement
        End Get
    End Property

    Public ReadOnly Property PointValue() As Decimal Implements Price.IMarketConversion.PointValue
        Get
            Return Me.mdecPointValue
        End Get
    End Property

    Public ReadOnly Property PriceCode() As String Implements Price.IMarketConversion.PriceCode
        Get
            Return Me.msPriceCode
        End Get
    End Property

    Public ReadOnly Property RealDecimals() As Integer Implements Price.IMarketConversion.RealDecimals
        Get
            Return Me.miRealDecimals
        End Get
    End Property

    Public ReadOnly Property VPT() As VPT Implements Price.IMarketConversion.VPT
        Get
            Return Me.moVPT
        End Get
    End Property

    Public ReadOnly Property MinCabPrice() As Price? Implements Price.IMarketConversion.MinCabPrice
        Get
            MinCabPrice = moMinCabPrice
        End Get
    End Property

    Public ReadOnly Property YieldBasis() As Integer Implements Price.IMarketConversion.YieldBasis
        Get
            Return Me.miYieldBasis
        End Get
    End Property

    Public ReadOnly Property YieldParValue() As Double Implements Price.IMarketConversion.YieldParValue
        Get
            Return Me.mdblYieldParValue
        End Get
    End Property

    Public ReadOnly Property YieldPaymentsPerYear() As Double Implements Price.IMarketConversion.YieldPaymentsPerYear
        Get
            Return Me.mdblYieldPaymentsPerYear
        End Get
    End Property

    Public ReadOnly Property YieldRate() As Double Implements Price.IMarketConversion.YieldRate
        Get
            Return Me.mdblYieldRate
        End Get
    End Property

    Public ReadOnly Property YieldRedemption() As Double Implements Price.IMarketConversion.YieldRedemption
        Get
            Return Me.mdblYieldRedemption
        End Get
    End Property

    Public ReadOnly Property YieldValueDenominator() As Integer Implements Price.IMarketConversion.YieldValueDenominator
        Get
            Return Me.miYieldValueDenominator
        End Get
    End Property

    Public ReadOnly Property YieldYears() As Integer Implements Price.IMarketConversion.YieldYears
        Get
            Return Me.miYieldYears
        End Get
    End Property
#End Region

#End Region

#Region " Add / Remove Topics "
    ''' <summary>
    ''' Returns False and leaves oUpdate untouched only for a Nothing topic. Otherwise it returns
    ''' True, and oUpdate always holds an initial value for the new topic.
    ''' </summary>
    Public Function TryAddTopic(ByVal oTopic As TopicMarket, ByRef oUpdate As UpdateData) As Boolean
        Dim success As Boolean = False
        If oTopic IsNot Nothing Then
            ' Indexer assignment means a second topic with the same TopicID replaces the first
            ' rather than throwing.
            moTopicList(oTopic.TopicID) = oTopic

            ' When not connected, the details request and subscription are left to
            ' moRTDServer_ConnectionVerified.
            If Me.moRTDServer.IsConnected Then
                'If We're Connected Already - Handle We're changes here, if we're not connected, ConnectionVerified will handle it
                RequestMarketDetails()
                UpdateSubscription()
            End If

            ' The initial update is taken from the first source that yields one, in this order:
            ' details, depth, trade, settlement, high/low. AndAlso stops at the first success.
            If (oTopic.TryGetTopicUpdate(Me, oUpdate) = False _
            AndAlso oTopic.TryGetTopicUpdate(Me.Depth, oUpdate) = False _
            AndAlso oTopic.TryGetTopicUpdate(Me.Trade, oUpdate) = False _
            AndAlso oTopic.TryGetTopicUpdate(Me.Settlement, oUpdate) = False _
            AndAlso oTopic.TryGetTopicUpdate(Me.HighLow, oUpdate) = False) Then

                ' Placeholder text shown until real data arrives, naming the exchange, contract
                ' and market.
                oUpdate = New UpdateData(oTopic.TopicID, String.Format("Awaiting Data Exchange={0} Contract={1} Market={2}", Me.ExchangeID, Me.ContractID, Me.MarketID))
            End If

            success = True
        End If
        Return success
    End Function

    ''' <summary>
    ''' Sends at most one details request per connection. The flag is cleared on disconnect, so a
    ''' reconnect requests details again. Returns True only when a request was actually sent.
    ''' </summary>
    Private Function RequestMarketDetails() As Boolean
        Dim success As Boolean = False
        If Not mblnDetailsRequested Then

            mblnDetailsRequested = True

            Dim oMessage As New Messages.MsgRTDMarketDetailsRequest(Me.ExchangeID, Me.ContractID, Me.MarketID)
            Me.moRTDServer.SendMessage(oMessage)
            success = True
        End If
        Return success
    End Function

    ''' <summary>
    ''' Last depth subscription sent to the server. UpdateSubscription compares against these to
    ''' avoid resending an identical subscribe.
    ''' </summary>
    Private meDepthBuffer As DepthBuffer = DepthBuffer.none
    Private meDepthLevels As DepthLevels = DepthLevels.oneentry
    ''' <summary>
    ''' Merges all topics' needs into one subscription. Levels become tenentries if any topic wants
    ''' ten. The buffer becomes the last non-none buffer met in dictionary order, so topics with
    ''' buffers none, A and B in that order subscribe B.
    ''' </summary>
    Private Sub UpdateSubscription(Optional ByVal force As Boolean = False)
        Dim subscriptionDepthLevels As DALLEDEX.DepthLevels = DepthLevels.oneentry
        Dim subscriptionBuffer As DALLEDEX.DepthBuffer = DepthBuffer.none

        ' The enumerator is used directly and disposed in Finally so it is released even if a
        ' topic property throws.
        Dim oTopics As Dictionary(Of Integer, TopicMarket).ValueCollection.Enumerator = moTopicList.Values.GetEnumerator
        Try
            While oTopics.MoveNext()
                Dim oTopic As TopicMarket = oTopics.Current
                If oTopic.DepthLevels = DALLEDEX.DepthLevels.tenentries Then
                    subscriptionDepthLevels = DALLEDEX.DepthLevels.tenentries
                End If
                If oTopic.DepthBuffer <> DepthBuffer.none Then
                    subscriptionBuffer = oTopic.DepthBuffer
                End If
            End While
        Finally
            oTopics.Dispose()
        End Try

        ' A subscribe is sent only when forced or when the merged buffer or levels differ from
        ' what was last sent. With no topics, the result is none/oneentry.
        If force = True OrElse meDepthBuffer <> subscriptionBuffer OrElse meDepthLevels <> subscriptionDepthLevels Then
            meDepthBuffer = subscriptionBuffer
            meDepthLevels = subscriptionDepthLevels
            Dim oMessage As New Messages.MsgRTDMarketDepthSubscribe(Me.ExchangeID, Me.ContractID, Me.MarketID, meDepthBuffer, meDepthLevels)
            Me.moRTDServer.SendMessage(oMessage)
        End If
    End Sub

    Public Function RemoveTopic(ByVal topicid As Integer) As Boolean
        Dim success As Boolean = False
        Dim oTopic As TopicMarket = Nothing

        ' An unknown topic ID sends nothing and returns False.
        If moTopicList.TryGetValue(topicid, oTopic) Then
            moTopicList.Remove(topicid)

            ' Removing the last topic sends a market remove instead of a depth subscribe. The
            ' stored meDepthBuffer and meDepthLevels go back to their starting values, and the
            ' details flag stays set.
            If moTopicList.Count > 0 Then
                UpdateSubscription()
            Else
                Dim oMessage As New Messages.MsgRTDMarketRemove(Me.ExchangeID, Me.ContractID, Me.MarketID)
                Me.moRTDServer.SendMessage(oMessage)
                meDepthBuffer = DepthBuffer.none
                meDepthLevels = DepthLevels.oneentry
            End If

            success = True
        End If

        Return success
    End Function

    ''' <summary>
    ''' Fires after a (re)connection. Forcing the subscribe resends it even when the merged state
    ''' matches the stored state, since the server side may have lost it.
    ''' </summary>
    Private Sub moRTDServer_ConnectionVerified() Handles moRTDServer.ConnectionVerified
        RequestMarketDetails()
        UpdateSubscription(True)
    End Sub

    Private Sub moRTDServer_Disconnected(ByVal reason As String) Handles moRTDServer.Disconnected
        ' Only the details flag is reset here. The stored subscription state is kept, which is why
        ' ConnectionVerified forces a resend.
        mblnDetailsRequested = False
    End Sub

    ''' <summary>
    ''' After clearing, UpdateSubscription computes none/oneentry and sends a depth subscribe only
    ''' if that differs from the last one sent. No market remove message is sent here.
    ''' </summary>
    Public Sub ClearTopics()
        moTopicList.Clear()
        UpdateSubscription()
    End Sub
#End Region

End Class

Friend Class MarketTrade
    Public ReadOnly moRTDServer As RTD
    Public ReadOnly Market As Market

    ''' <summary>
    ''' Starts as a default TradeData, so the property getters work before any depth message
    ''' arrives.
    ''' </summary>
    Private moTrade As New Messages.MsgRTDMarketDepth.TradeData
    Friend Sub New(ByVal rtdserver As RTD, ByVal poMarket As Market)
        Me.moRTDServer = rtdserver
        Me.Market = poMarket
    End Sub

    Friend Sub New(ByVal rtdserver As RTD, ByVal poMarket As Market, ByVal poMessage As Messages.MsgRTDMarketDepth)
        Me.moRTDServer = rtdserver
        Me.Market = poMarket
        ' Trade fields are taken from the depth message. Market builds a new MarketTrade for each
        ' depth message.
        Me.moTrade = poMessage.GetTrade
    End Sub

    Public ReadOnly Property Time() As DateTime
        Get
            Return Me.moTrade.Time
        End Get
    End Property

    Public ReadOnly Property TotalTradedVolume() As Integer
        Get
            Return Me.moTrade.TotalTradedVolume
        End Get
    End Property

    Public ReadOnly Property LastTrade() As PriceVolume
        Get
            ' Built once on first access and cached. The trade data is fixed for this instance, so
            ' the cached value stays consistent.
            If moLastTrade Is Nothing Then
                ' A last-trade volume of zero or less yields an empty PriceVolume instead of one
                ' priced from the trade data.
                If Me.moTrade.LastTradeVolume > 0 Then
                    moLastTrade = New PriceVolume(Me.Market, Me.moTrade.LastTradePrice, Me.moTrade.LastTradeVolume, 0, CType(2, ImpliedPriceType))
                Else
                    moLastTrade = New PriceVolume()
                End If
            End If
            Return moLastTrade
        End Get
    End Property
    Private moLastTrade As PriceVolume
End Class
