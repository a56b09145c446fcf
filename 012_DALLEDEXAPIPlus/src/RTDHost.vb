' Serves a local RTD client over a loopback socket, answering its requests from the Host's market
' and account data and pushing updates for what it has subscribed to. The server accepts one
' connection at a time and verifies it with a fingerprint carried in a Connection message; until
' that succeeds, only Connection messages are handled in either direction. Incoming requests pass
' through moConnection_Message to the Process methods. Replies and pushed updates from the market
' and account subscription lists all leave through SendMessage, which checks that RTD is enabled,
' that a client is connected and verified, and that the message type is on its allowed list. The
' Host must construct this class, call Initialise and then Start. When a client disconnects, all
' per-client state is cleared and listening resumes for the next client.
Imports DALLEDEX.Connections
Imports DALLEDEX.Messages

''' <summary>
''' Owns the listening server and the current client connection and disposes both. Per-client state
''' lives in the subscription lists and flags below.
''' </summary>
Public Class RTDHost

    Implements IDisposable 'Do not change or add Overridable to these methods.
    'Put cleanup code in Dispose(ByVal disposing As Boolean) below.


    'MUST CALL HOST CONSTRUCTOR WITHIN T4
    'MUST CALL HOST INITIALISE METHOD PRIOR TO Start()
    'MUST CALL HOST.SendMessage() WITHIN API FOR SERVER BASED APP

    'Passed in from Host
    Private WithEvents moHost As Host

    'Only required for remote apps 
    Private WithEvents moConnectionSvr As ConnectionSvr
    ''' <summary>
    ''' The one client connection currently served. Because it is a WithEvents field, assigning a
    ''' connection here wires its Connected, Disconnected, ConnectFailed and Message events to the
    ''' handlers below.
    ''' </summary>
    Private WithEvents moConnection As Connection
    ''' <summary>
    ''' The latest status of the link to the T4 server. It is rebuilt on each login event and sent
    ''' to every client as soon as it connects, so the client learns the status without asking.
    ''' </summary>
    Private mmsgLastT4ToServer As MsgRTDConnection
    ''' <summary>
    ''' Markets the client has asked about, looked up by exchange, contract and market IDs. Its
    ''' depth and settlement events drive pushed updates. It is cleared when the client disconnects.
    ''' </summary>
    Private WithEvents moMarketList As New RTDMarketListSubscription
    ''' <summary>
    ''' Market IDs whose details were already sent ahead of a position update, so those details go
    ''' out once per market per connection. Keyed by MarketID alone.
    ''' </summary>
    Private WithEvents moMarketDetailsSent As New HashSet(Of String)
    ''' <summary>
    ''' Accounts the client has asked about, keyed by account number. Its details, update, notify
    ''' and position events are forwarded to the client.
    ''' </summary>
    Private WithEvents moAccountList As New RTDAccountList
    ''' <summary>
    ''' True only after the client's fingerprint has matched. It is reset by every incoming
    ''' Connection message and by a disconnect, and it gates both dispatch and SendMessage.
    ''' </summary>
    Private mblnConnectionVerified As Boolean = False
    ''' <summary>
    ''' Ensures Initialise builds the server at most once for the life of this instance.
    ''' </summary>
    Private mblnInitialized As Boolean = False
    ''' <summary>
    ''' Takes requests for markets that are not yet in moMarketList. Each request carries a callback
    ''' for the loaded market and a callback for a market that cannot be found.
    ''' </summary>
    Private moMarketLoaderSyncList As New MarketLoaderSyncList
    ''' <summary>
    ''' Raised after the stored status message has been offered to a newly connected client.
    ''' </summary>
    Public Event Connected(poCon As Connection)
    ''' <summary>
    ''' Raised after all per-client state has been cleared and listening has resumed.
    ''' </summary>
    Public Event Disconnected(poCon As Connection, psReason As String)

    ''' <summary>
    ''' Storing the host in a WithEvents field starts its login and notification handlers at once.
    ''' The default status message means a client that connects before any login event still
    ''' receives one.
    ''' </summary>
    Friend Sub New(poHost As Host)
        moHost = poHost
        mmsgLastT4ToServer = New MsgRTDConnection("T4ToServer")
    End Sub

    ''' <summary>
    ''' Prepares the listening server without starting it; Start must follow. On a repeat call, an
    ''' existing server is only stopped from listening. It is not rebuilt, and listening does not
    ''' resume until Start or StartListening is called.
    ''' </summary>
    Friend Sub Initialise()
        Try


            If Not moConnectionSvr Is Nothing Then


                moConnectionSvr.StopListening()


            End If


            ' The flag is set before the build. If the build throws, a later call does not try
            ' again and moConnectionSvr stays Nothing, which turns Start, Stop and the listening
            ' methods into no-ops.
            If moConnectionSvr Is Nothing AndAlso Not mblnInitialized Then

                mblnInitialized = True

                Dim loCnfSvr As New ConnectionSvrConfiguration
                Dim loCnf = loCnfSvr.Add("T4RTDConnection", True)
                loCnf.Add("Type", "SocketConnectionSvr")
                ' The listening port is built from the server type as two padded digits after
                ' "111". ServerType 3 gives ":11103", and a value of 100 or more adds digits,
                ' for example ":111100". The RTD clients (Excel) run on this machine: loopback only.
                Dim HostAddress As String = String.Format("127.0.0.1:111{0:00}", CInt(moHost.Settings.ServerType))

                loCnf.Add("HostAddress", HostAddress)
                loCnf.Add("Timer", "5000")

                moConnectionSvr = ConnectionSvr.CreateConnectionSvr(loCnf)


            End If

        Catch ex As Exception
            ' Failures are traced and swallowed, so the caller is never told that the server was
            ' not created.
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Begins accepting clients. Does nothing if Initialise did not produce a server.
    ''' </summary>
    Public Sub Start()

        Try

            If Not moConnectionSvr Is Nothing Then

                moConnectionSvr.StartListening()


            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Drops the current client, then stops accepting new ones. Listening is stopped after the
    ''' disconnect, so that if the Disconnected handler runs here and calls StartListening, the
    ''' server still ends up stopped.
    ''' </summary>
    Public Sub [Stop]()

        Try

            If moConnection IsNot Nothing Then

                moConnection.Disconnect()

            End If

            If Not moConnectionSvr Is Nothing Then

                moConnectionSvr.StopListening()

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Called when a client's fingerprint is accepted, so that no other client is taken while one
    ''' is verified.
    ''' </summary>
    Public Sub StopListening()


        Try


            If Not moConnectionSvr Is Nothing Then

                moConnectionSvr.StopListening()


            End If


        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try


    End Sub


    ''' <summary>
    ''' Called after a disconnect or a failed connect so the next client can be accepted.
    ''' </summary>
    Public Sub StartListening()

        Try

            If Not moConnectionSvr Is Nothing Then

                moConnectionSvr.StartListening()

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    ''' <summary>
    ''' True only when a connection exists and reports itself connected. Every other path, including
    ''' an exception, falls off the end and returns the Boolean default, False.
    ''' </summary>
    Public Function IsConnected() As Boolean

        Try

            If moConnection IsNot Nothing AndAlso
               moConnection.IsConnected Then

                Return True

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try


    End Function

    Private Sub moConnectionSvr_Connection(ByVal poConnectionSvr As ConnectionSvr, ByVal poConnection As Connection) Handles moConnectionSvr.Connection

        ' A new accepted connection replaces the stored one. Any earlier connection is closed
        ' and disposed first, since as a WithEvents field its events would stop reaching this class.
        If moConnection IsNot Nothing AndAlso moConnection IsNot poConnection Then
            moConnection.Disconnect()
            moConnection.Dispose()
        End If
        moConnection = poConnection
        moConnection.Name = "T4RTDConnection"
        moConnection.ReadyForMessages = True
        Trace.WriteLine("RTDHost::moConnectionSvr_Connection New Connection from " & poConnection.HostAddress, "T4APIPlus")

    End Sub

    ''' <summary>
    ''' Server errors are only traced. Listening state and the current connection are left as they
    ''' are.
    ''' </summary>
    Private Sub moConnectionSvr_ConnectionError(ByVal poConnectionSvr As ConnectionSvr, ByRef Description As String, ByRef Source As String) Handles moConnectionSvr.ConnectionError
        Trace.WriteLine("RTDHost::moConnectionSvr_ConnectionError Error: " & Source & ", " & Description, "Error")
    End Sub

    ''' <summary>
    ''' Offers the stored link status to the new client before it has sent its fingerprint.
    ''' Listeners are then told through the Connected event.
    ''' </summary>
    Private Sub moConnection_Connected(ByVal poConnection As Connection) Handles moConnection.Connected

        Try



            ' The client is not yet verified at this point, so SendMessage passes this message
            ' only if its MessageType is Connection.
            SendMessage(mmsgLastT4ToServer)

            RaiseEvent Connected(moConnection)

            Trace.WriteLine(String.Format("RTDHost::moConnection_Connected [{0}]", poConnection.HostAddress), "T4APIPlus")


        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Resets everything tied to the dropped client so the next client starts with no subscriptions
    ''' and must verify again. pbRetry is left as received.
    ''' </summary>
    Private Sub moConnection_Disconnected(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean) Handles moConnection.Disconnected

        ' With the lists emptied, market details and account details are sent afresh when the next
        ' client asks for them.
        moMarketList.Clear()
        moAccountList.Clear()
        moMarketDetailsSent.Clear()
        mblnConnectionVerified = False
        ' Listening was stopped when the fingerprint was accepted. Restarting it lets a new client
        ' connect.
        StartListening()
        ' moConnection still refers to the dropped connection here, so listeners receive that
        ' connection object.
        RaiseEvent Disconnected(moConnection, psReason)
        Trace.WriteLine(String.Format("RTDHost::moConnection_Disconnected [{0}] [{1}]", poConnection.HostAddress, psReason), "Error")

    End Sub

    ''' <summary>
    ''' A failed connection only resumes listening. The per-client state is not cleared here.
    ''' </summary>
    Private Sub moConnection_ConnectFailed(ByVal poConnection As Connection, ByVal psReason As String, ByRef pbRetry As Boolean) Handles moConnection.ConnectFailed
        StartListening()
        Trace.WriteLine(String.Format("RTDHost::moConnection_ConnectFailed [{0}]", poConnection.HostAddress), "Error")
    End Sub

    ''' <summary>
    ''' Routes each client request by its MessageType. While the client is unverified, everything
    ''' except a Connection message is dropped without a reply. A Connection message that arrives
    ''' after verification is still handled, and it makes the client verify again.
    ''' </summary>
    Private Sub moConnection_Message(ByVal poConnection As Connection, ByVal poMessage As Message) Handles moConnection.Message

        If mblnConnectionVerified Then

            Select Case poMessage.MessageType

                Case MessageType.MarketDetailsRequest

                    ProcessMarketDetailsRequest(poMessage)

                Case MessageType.MarketSubscription

                    ProcessMarketSubscription(poMessage)

                Case MessageType.MarketRemove

                    ProcessMarketRemove(poMessage)

                Case MessageType.AccountDetailsRequest

                    ProcessAccountDetailsRequest(poMessage)

                Case MessageType.AccountSubscription

                    ProcessAccountSubscription(poMessage)

                Case MessageType.AccountRemove

                    ProcessAccountRemove(poMessage)

                Case MessageType.Connection

                    ProcessConnection(poMessage)

                Case MessageType.RTDExchangeListRequest

                    ProcessExchangeListRequest(poMessage)

                Case MessageType.RTDContractListRequest

                    ProcessContractListRequest(poMessage)

                Case MessageType.RTDMarketListRequest

                    ProcessMarketListRequest(poMessage)


            End Select

        Else

            ' Only the fingerprint handshake is accepted before verification.
            Select Case poMessage.MessageType

                Case MessageType.Connection

                    ProcessConnection(poMessage)

            End Select

        End If

    End Sub


    ''' <summary>
    ''' Replies with one message that lists every exchange in the host's sorted order, giving each
    ''' exchange's ID and description. Nothing in the request is read.
    ''' </summary>
    Private Sub ProcessExchangeListRequest(ByVal poMessage As Message)

        Try

            Dim lmsgExchangeList As New MsgRTDExchangeList
            For Each loExchange As Exchange In moHost.MarketData.Exchanges.GetSortedList()
                lmsgExchangeList.Items.Add(New MsgRTDExchangeList.Item With {.ExchangeID = loExchange.ExchangeID, .Description = loExchange.Description})
            Next
            SendMessage(lmsgExchangeList)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    ''' <summary>
    ''' One list a exchange; ExchangeID "%" asks for every exchange. An unknown exchange gets an
    ''' empty list.
    ''' </summary>
    Private Sub ProcessContractListRequest(ByVal poMessage As Message)

        Try

            Dim lmsgRequest As MsgRTDContractListRequest = TryCast(poMessage, MsgRTDContractListRequest)
            ' A message of another class under this MessageType is ignored and gets no reply.
            If lmsgRequest Is Nothing Then Exit Sub

            Dim lblnFound As Boolean = False
            For Each loExchange As Exchange In moHost.MarketData.Exchanges.GetSortedList()
                ' With "%", each exchange gets its own contract list message: three exchanges
                ' produce three messages. With any other ID, only the exchange whose ID matches
                ' exactly is answered.
                If lmsgRequest.ExchangeID = "%" OrElse loExchange.ExchangeID = lmsgRequest.ExchangeID Then
                    lblnFound = True
                    Dim lmsgContractList As New MsgRTDContractList With {.ExchangeID = loExchange.ExchangeID}
                    For Each loContract As Contract In loExchange.Contracts.GetSortedList()
                        lmsgContractList.Items.Add(New MsgRTDContractList.Item With {.ContractID = loContract.ContractID, .Description = loContract.Display.Description(True)})
                    Next
                    SendMessage(lmsgContractList)
                End If
            Next

            ' When "%" is asked for and the host has no exchanges, nothing at all is sent.
            If Not lblnFound AndAlso lmsgRequest.ExchangeID <> "%" Then
                SendMessage(New MsgRTDContractList With {.ExchangeID = lmsgRequest.ExchangeID})
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    ''' <summary>
    ''' The contract's markets of the strategy type asked for, sent once they are loaded. The
    ''' answer carries the IDs of the request, which the client files it under.
    ''' </summary>
    Private Sub ProcessMarketListRequest(ByVal poMessage As Message)

        Try

            Dim lmsgRequest As MsgRTDMarketListRequest = TryCast(poMessage, MsgRTDMarketListRequest)
            If lmsgRequest Is Nothing Then Exit Sub

            Dim loContract As Contract = moHost.MarketData.GetContract(lmsgRequest.ExchangeID, lmsgRequest.ContractID)
            ' An unknown exchange and contract pair is answered at once with an empty list
            ' carrying the requested IDs and strategy type, so the client's pending request is
            ' closed.
            If loContract Is Nothing Then
                SendMessage(New MsgRTDMarketList With {.ExchangeID = lmsgRequest.ExchangeID, .ContractID = lmsgRequest.ContractID, .StrategyType = lmsgRequest.StrategyType})
                Exit Sub
            End If

            ' The callback captures the request and builds the reply from the contract's markets
            ' once the loader supplies them. Whether the reply can be sent is decided by
            ' SendMessage at that moment, so a reply to a client that has since disconnected is
            ' dropped.
            Dim loLoader As New ContractMarketsLoader(loContract,
                Sub(c As Contract)
                    Dim lmsgMarketList As New MsgRTDMarketList With {.ExchangeID = lmsgRequest.ExchangeID, .ContractID = lmsgRequest.ContractID, .StrategyType = lmsgRequest.StrategyType}
                    For Each loMarket As Market In c.Markets
                        ' Only markets whose StrategyType equals the requested one are listed. If
                        ' none match, the list is sent empty.
                        If loMarket.StrategyType = lmsgRequest.StrategyType Then
                            lmsgMarketList.Items.Add(New MsgRTDMarketList.Item With {.MarketID = loMarket.MarketID, .Description = loMarket.Display.Description(True)})
                        End If
                    Next
                    SendMessage(lmsgMarketList)
                End Sub)
            loLoader.Load()

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Sends a market's details straight away if the market is already listed. Otherwise it asks
    ''' the loader list, which later either supplies the market or reports it as not found.
    ''' </summary>
    Private Sub ProcessMarketDetailsRequest(ByVal poMessage As Message)

        Try

            Dim lmsgMarketDetailsRequest As MsgRTDMarketDetailsRequest

            lmsgMarketDetailsRequest = TryCast(poMessage, MsgRTDMarketDetailsRequest)
            If lmsgMarketDetailsRequest Is Nothing Then Exit Sub

            Dim moMarketSubscriptionItem As MarketSubscriptionItem = Nothing
            If moMarketList.TryGetValue(lmsgMarketDetailsRequest.ExchangeID, lmsgMarketDetailsRequest.ContractID, lmsgMarketDetailsRequest.MarketID, moMarketSubscriptionItem) Then


                SendMarketDetails(moMarketSubscriptionItem.Market)

            Else

                Trace.WriteLine(String.Format("RTDHost::ProcessMarketDetailsRequest Requesting market list.  ExchangeID: {0} ContractID: {1} MarketID: {2}", lmsgMarketDetailsRequest.ExchangeID, lmsgMarketDetailsRequest.ContractID, lmsgMarketDetailsRequest.MarketID), "RTD")

                ' The success callback adds the market to moMarketList with no depth buffer, so
                ' the market is known without streaming depth. A later subscription message finds
                ' it and applies the buffer it asks for.
                moMarketLoaderSyncList.Add(moHost, lmsgMarketDetailsRequest.ExchangeID, lmsgMarketDetailsRequest.ContractID, lmsgMarketDetailsRequest.MarketID,
                    Sub(m As Market)

                        Dim moMarket As MarketSubscriptionItem = Nothing
                        ' If the market is already listed when this callback runs, this callback
                        ' sends nothing.
                        If Not moMarketList.TryGetValue(m.Exchange.ExchangeID, m.Contract.ContractID, m.MarketID, moMarket) Then
                            ' Because the buffer is DepthBuffer.None, ProcessMarketSubscription
                            ' later takes its already-listed branch, resends the snapshot and
                            ' calls DepthSubscribe.
                            moMarketList.Add(New MarketSubscriptionItem(m, DepthBuffer.None, DepthLevels.Depth10))
                            Trace.WriteLine(String.Format("RTDHost::ProcessMarketDetailsRequest Market loaded.  ExchangeID: {0} ContractID: {1} MarketID: {2} MarketList Count:{3}", m.Exchange.ExchangeID, m.Contract.ContractID, m.MarketID, moMarketList.Count), "RTD")
                            SendMarketDetails(m)

                        End If


                    End Sub,
                   Sub(e, c, m)

                       ' The not-found reply carries the identifiers the loader hands back, so the
                       ' client can match it to its request.
                       SendMessage(New MsgRTDMarketDetailsResponse(e, c, m, "Market not found."))

                   End Sub)


            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Sends the static description of one market, drawn from the market, its contract, its
    ''' exchange and its display values. A Nothing market is skipped.
    ''' </summary>
    Private Sub SendMarketDetails(market As Market)

        Try


            If Not market Is Nothing Then

                With market

                    ' The arguments are positional. Their order must match the MsgRTDMarketDetails
                    ' constructor exactly, because swapping two values of the same type would
                    ' compile and silently mislabel fields.
                    Dim msgRTDMarketDetails As New MsgRTDMarketDetails(.MarketID,
                    .MsgMarketDetails.MarketIdent,
                    .Display.ExchangeDescription,
                    .Display.ContractDescription,
                    .Display.Description(True),
                    .Display.ShortDescription,
                    .Contract.Currency,
                    .Enabled,
                    .Exchange.ExchangeID,
                    .Contract.ContractID,
                    .ExpiryDate,
                    .LastTradingDate,
                    .PointValue,
                    .PriceCode,
                    .OrderTypes,
                    .ContractType,
                    .StrategyType,
                    .RealDecimals,
                    .MsgMarketDetails.VTT,
                    .DisplayDecimals,
                    .ClearingDecimals,
                    .MinCabPrice,
                    .StrikePrice,
                     .Decimals,
                    .MinPriceIncrement,
                    .Contract.YieldYears,
                    .YieldParValue,
                    .YieldRate,
                    .YieldValueDenominator,
                    .YieldRedemption,
                    .YieldPaymentsPerYear,
                    .YieldBasis)

                    SendMessage(msgRTDMarketDetails)


                End With

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Sends the link between a market ident and its exchange, contract and market IDs. The link is
    ''' sent only when the depth holds an ident above zero.
    ''' </summary>
    Private Sub SendMarketIdent(market As Market)

        Try


            If market IsNot Nothing Then

                Dim loMarketDepth = market.GetDepth()

                ' With an ident of zero, nothing is sent here. The depth, settlement and high-low
                ' messages then carry MarketID instead.
                If loMarketDepth.MarketIdent > 0 Then

                    Dim loMsgRTDMarketIdent As New MsgRTDMarketIdent

                    loMsgRTDMarketIdent.MarketIdent = market.GetDepth().MarketIdent
                    loMsgRTDMarketIdent.ExchangeID = market.Exchange.ExchangeID
                    loMsgRTDMarketIdent.ContractID = market.Contract.ContractID
                    loMsgRTDMarketIdent.MarketID = market.MarketID
                    SendMessage(loMsgRTDMarketIdent)

                End If

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try


    End Sub

    ''' <summary>
    ''' Builds one depth message for a market. It merges plain levels with implied levels into a
    ''' single price-ordered book for each side, and adds the mode and the last trade. The whole
    ''' step is skipped when the client is not connected.
    ''' </summary>
    Private Sub SendMarketDepth(market As Market)


        Try

            If moConnection.IsConnected Then

                'Send the depth
                Dim msgLs As New MsgRTDMarketDepth

                Dim loDepthData As New MsgRTDMarketDepth.DepthData
                Dim loTradeData As New MsgRTDMarketDepth.TradeData
                Dim loModeData As New MsgRTDMarketDepth.ModeData
                Dim loDepth = market.GetDepth()

                With msgLs

                    .MarketIdent = loDepth.MarketIdent

                    ' MarketID is filled in only when there is no ident, which pairs with
                    ' SendMarketIdent sending only positive idents.
                    If loDepth.MarketIdent = 0 Then .MarketID = market.MarketID

                    .Time = loDepth.Time
                    .DepthLevels = market.DepthLevels


                    .SetChangeLevel(loDepth.ChangeLevel)
                    .SetChangeBuffer(loDepth.ChangeBuffer)

                End With

                '****** Add net of implied (so don't just pass IB)
                Dim completeBids As Dictionary(Of Decimal, PriceVolume) = New Dictionary(Of Decimal, PriceVolume)()
                Dim completeOffers As Dictionary(Of Decimal, PriceVolume) = New Dictionary(Of Decimal, PriceVolume)()


                ' Levels without a price are skipped. A later level with the same price overwrites
                ' an earlier one.
                For i As Integer = 0 To loDepth.Bids.Count - 1

                    Dim loBidData As PriceVolume = loDepth.Bids.GetByIndex(i)

                    If loBidData.Price IsNot Nothing Then

                        ' Bid keys are negated so that the ascending sort below puts the highest
                        ' bid first. Bids of 101.5 and 101.0 become keys -101.5 and -101.0, and
                        ' -101.5 sorts first.
                        Dim bidPrice As Decimal = loBidData.Price.Value * -1

                        completeBids(bidPrice) = New PriceVolume(market, loBidData.Price, loBidData.Volume, loBidData.NumOfOrders, False)
                    End If
                Next

                ' Implied levels are merged only when the host setting asks for implied prices to
                ' be shown at all.
                If moHost.Settings.ImpliedPriceDisplay <> ImpliedPriceType.None Then

                    For i As Integer = 0 To loDepth.ImpliedBids.Count - 1

                        Dim loBidData As PriceVolume = loDepth.ImpliedBids.GetByIndex(i)

                        If loBidData.Price IsNot Nothing Then

                            Dim lastBid As PriceVolume = Nothing
                            Dim bidPrice As Decimal = loBidData.Price.Value * -1

                            ' At a price that already holds plain volume, the volumes and order
                            ' counts are added and the level is flagged implied. For example, 5
                            ' lots from 2 orders plus 3 implied lots from 1 order at 101.0 becomes
                            ' 8 lots from 3 orders.
                            If completeBids.TryGetValue(bidPrice, lastBid) Then
                                completeBids(bidPrice) = New PriceVolume(market, loBidData.Price, lastBid.Volume + loBidData.Volume, lastBid.NumOfOrders + loBidData.NumOfOrders, True)
                            Else
                                ' A price that has only implied volume keeps the received
                                ' PriceVolume, together with its own Implied flag.
                                completeBids(bidPrice) = loBidData
                            End If
                        End If

                    Next

                End If
                For i As Integer = 0 To loDepth.Offers.Count - 1

                    Dim loOfferData As PriceVolume = loDepth.Offers.GetByIndex(i)
                    If loOfferData.Price IsNot Nothing Then

                        ' Offer keys keep their sign, so the ascending sort puts the lowest offer
                        ' first.
                        Dim offerPrice As Decimal = loOfferData.Price.Value
                        completeOffers(offerPrice) = New PriceVolume(market, loOfferData.Price, loOfferData.Volume, loOfferData.NumOfOrders, False)
                    End If
                Next

                If moHost.Settings.ImpliedPriceDisplay <> ImpliedPriceType.None Then

                    For i As Integer = 0 To loDepth.ImpliedOffers.Count - 1

                        Dim loOfferData As PriceVolume = loDepth.ImpliedOffers.GetByIndex(i)

                        If loOfferData.Price IsNot Nothing Then

                            Dim lastOffer As PriceVolume = Nothing
                            Dim offerPrice As Decimal = loOfferData.Price.Value
                            If completeOffers.TryGetValue(offerPrice, lastOffer) Then
                                ' The offer side follows the same summing rule as the bids.
                                completeOffers(offerPrice) = _
                                    New PriceVolume(market, loOfferData.Price, lastOffer.Volume + loOfferData.Volume, lastOffer.NumOfOrders + loOfferData.NumOfOrders, True)
                            Else
                                completeOffers(offerPrice) = loOfferData

                            End If
                        End If

                    Next

                End If

                ' SortedList orders the Decimal keys numerically in ascending order. Together with
                ' the sign choices above, this puts the best price first on each side.
                Dim sortedBid As SortedList = New SortedList(DirectCast(completeBids, IDictionary))
                Dim sortedOffers As SortedList = New SortedList(DirectCast(completeOffers, IDictionary))

                For Each loBidData As PriceVolume In sortedBid.Values

                    Dim implied As ImpliedPriceType = ImpliedPriceType.None
                    ' A level flagged as implied is marked Corrected when the market supports
                    ' SimulateFromBookSpreadBuy, and Uncorrected otherwise. Plain levels stay
                    ' None.
                    If loBidData.Implied Then
                        If market.IsOrderTypeSupported(OrderType.SimulateFromBookSpreadBuy) Then
                            implied = ImpliedPriceType.Corrected

                        Else
                            implied = ImpliedPriceType.Uncorrected
                        End If

                    End If

                    ' The line carries the level's own positive price, not the negated sort key.
                    Dim loDepthLine As New MsgRTDMarketDepth.DepthLine(loBidData.Price.Value, loBidData.Volume, loBidData.NumOfOrders, implied)

                    loDepthData.Bids.Add(loDepthLine)

                Next

                For Each loOfferData As PriceVolume In sortedOffers.Values


                    Dim implied As ImpliedPriceType = ImpliedPriceType.None
                    ' Offers are classified by the same rule as bids.
                    If loOfferData.Implied Then
                        If market.IsOrderTypeSupported(OrderType.SimulateFromBookSpreadBuy) Then
                            implied = ImpliedPriceType.Corrected

                        Else
                            implied = ImpliedPriceType.Uncorrected
                        End If

                    End If

                    Dim loDepthLine As New MsgRTDMarketDepth.DepthLine(loOfferData.Price.Value, loOfferData.Volume, loOfferData.NumOfOrders, implied)
                    loDepthData.Offers.Add(loDepthLine)

                Next

                ' The depth, mode and trade sections are set separately on the one message before
                ' it is sent.
                msgLs.SetDepth(loDepthData)

                loModeData.Mode = loDepth.Mode
                loModeData.Flags = loDepth.Flags

                msgLs.SetMode(loModeData)

                ' The last trade price and volume are taken from the display values of the trade.
                Dim loTrade As MarketTrade = market.GetTrade


                loTradeData.LastTradePrice = loTrade.DisplayLastTradePrice
                loTradeData.LastTradeVolume = loTrade.DisplayLastTradeVolume
                loTradeData.NetChange = loTrade.NetChange
                loTradeData.TotalTradedVolume = loTrade.TotalTradedVolume
                loTradeData.Time = loTrade.Time

                msgLs.SetTrade(loTradeData)

                SendMessage(msgLs)

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Copies the market's settlement, open interest, cleared volume and implied-price figures into
    ''' one message. Nothing is sent when no client is connected.
    ''' </summary>
    Private Sub SendMarketSettlement(market As Market)

        Try

            If moConnection.IsConnected Then

                Dim msgRTDMarketSettlement As New MsgRTDMarketSettlement
                Dim loDepth = market.GetDepth()

                Dim loSettlement As MarketSettlement = market.GetSettlement

                msgRTDMarketSettlement.MarketIdent = loDepth.MarketIdent

                ' As with depth, MarketID is set only when the market has no ident.
                If loDepth.MarketIdent = 0 Then msgRTDMarketSettlement.MarketID = market.MarketID

                With msgRTDMarketSettlement

                    .ClearedVolume = loSettlement.ClearedVolume
                    .ClearedVolumeTime = loSettlement.ClearedVolumeTime
                    .ClearedVolumeTradeDate = loSettlement.ClearedVolumeTradeDate
                    ' The exchange ID is taken from the market's contract.
                    .ExchangeID = market.Contract.ExchangeID
                    .ImpliedHeldPrice = loSettlement.ImpliedHeldPrice
                    .ImpliedPrice = loSettlement.ImpliedPrice
                    .ImpliedTime = loSettlement.ImpliedTime
                    .OpenInterest = loSettlement.OpenInterest
                    .OpenInterestTime = loSettlement.OpenInterestTime
                    .OpenInterestTradeDate = loSettlement.OpenInterestTradeDate
                    .PrevOpenInterest = loSettlement.PrevOpenInterest
                    .PrevOpenInterestTime = loSettlement.PrevOpenInterestTime
                    .PrevOpenInterestTradeDate = loSettlement.PrevOpenInterestTradeDate
                    .SettlementHeldPrice = loSettlement.HeldPrice
                    .SettlementPrice = loSettlement.Price
                    .SettlementTime = loSettlement.Time
                    .SettlementTradeDate = loSettlement.SettlementTradeDate
                    .SettlementHeldTime = loSettlement.HeldTime

                End With

                SendMessage(msgRTDMarketSettlement)


            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Sends the day's high, low and open prices. Depth updates also call this, so high-low values
    ''' follow every depth change.
    ''' </summary>
    Private Sub SendMarketHighLow(ByVal market As Market)

        Try


            If moConnection.IsConnected Then

                Dim lmsgHighLow As New MsgRTDMarketHighLow
                Dim loDepth = market.GetDepth()

                Dim loHighLow As MarketHighLow = market.GetHighLow


                lmsgHighLow.MarketIdent = loDepth.MarketIdent


                ' The same ident-or-MarketID rule as for depth and settlement applies here.
                If loDepth.MarketIdent = 0 Then lmsgHighLow.MarketID = market.MarketID


                With lmsgHighLow

                    .HighPrice = loHighLow.HighPrice
                    .LowPrice = loHighLow.LowPrice
                    .OpenPrice = loHighLow.OpenPrice
                    .Time = loHighLow.Time
                    .TradeDate = loHighLow.TradeDate


                End With

                SendMessage(lmsgHighLow)


            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Handles the request to start, change or stop a market's depth stream. An unlisted market
    ''' with DepthBuffer.None gets no reply. An unlisted market with a buffer is loaded, sent a full
    ''' snapshot and subscribed. A listed market is either unsubscribed or sent the snapshot again
    ''' and re-subscribed.
    ''' </summary>
    Private Sub ProcessMarketSubscription(ByVal poMessage As Message)

        Try

            Dim lmsgMarketSubscription As MsgRTDMarketDepthSubscribe = TryCast(poMessage, MsgRTDMarketDepthSubscribe)

            If lmsgMarketSubscription IsNot Nothing Then

                Dim moMarketSubscriptionItem As MarketSubscriptionItem = Nothing
                If Not moMarketList.TryGetValue(lmsgMarketSubscription.ExchangeID, lmsgMarketSubscription.ContractID, lmsgMarketSubscription.MarketID, moMarketSubscriptionItem) Then
                    ' create initial market subscription as not already exists.

                    If lmsgMarketSubscription.DepthBuffer <> DepthBuffer.None Then


                        ' The snapshot sends details and the ident first, so that the client can
                        ' resolve the depth, settlement and high-low messages that follow, which
                        ' may carry only the ident.
                        moMarketLoaderSyncList.Add(moHost, lmsgMarketSubscription.ExchangeID, lmsgMarketSubscription.ContractID, lmsgMarketSubscription.MarketID,
                            Sub(m)
                                ' send market details
                                SendMarketDetails(m)

                                ' send market Id  
                                SendMarketIdent(m)

                                ' send market depth 
                                SendMarketDepth(m)

                                ' send market settlement  
                                SendMarketSettlement(m)

                                ' send market Highlow  
                                SendMarketHighLow(m)

                                Dim loMarketSubscriptionItem As MarketSubscriptionItem = Nothing
                                ' The market is checked again because it may have been listed
                                ' while it was loading, for example by a details request's
                                ' callback. In that case the existing item is reused.
                                If Not moMarketList.TryGetValue(m.Exchange.ExchangeID, m.Contract.ContractID, m.MarketID, loMarketSubscriptionItem) Then
                                    loMarketSubscriptionItem = New MarketSubscriptionItem(m, lmsgMarketSubscription.DepthBuffer, lmsgMarketSubscription.DepthLevels)
                                    moMarketList.Add(loMarketSubscriptionItem)
                                End If
                                ' DepthSubscribe runs whether the item is new or was found, so the
                                ' requested buffer and levels apply in both cases.
                                loMarketSubscriptionItem.DepthSubscribe(lmsgMarketSubscription.DepthBuffer, lmsgMarketSubscription.DepthLevels)

                            End Sub,
                           Sub(e, c, m)

                               ' The not-found reply uses the identifiers that the loader returns.
                               SendMessage(New MsgRTDMarketDetailsResponse(e, c, m, "Market not found."))

                           End Sub)

                    End If

                Else


                    ' DepthBuffer.None only stops the depth stream. The item stays listed, so
                    ' details requests are still answered from it, and only a MarketRemove message
                    ' takes it out.
                    If lmsgMarketSubscription.DepthBuffer = DepthBuffer.None Then

                        moMarketSubscriptionItem.DepthUnsubscribe()

                    Else

                        ' resend data as already exists in subscription list. 
                        ' send market details

                        SendMarketDetails(moMarketSubscriptionItem.Market)

                        ' send market Id  

                        SendMarketIdent(moMarketSubscriptionItem.Market)

                        ' send market depth 

                        SendMarketDepth(moMarketSubscriptionItem.Market)

                        ' send market settlement  

                        SendMarketSettlement(moMarketSubscriptionItem.Market)

                        ' send market Highlow  

                        SendMarketHighLow(moMarketSubscriptionItem.Market)

                        ' The snapshot is resent before subscribing, and the requested buffer and
                        ' levels replace the earlier ones.
                        moMarketSubscriptionItem.DepthSubscribe(lmsgMarketSubscription.DepthBuffer, lmsgMarketSubscription.DepthLevels)

                    End If

                End If

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try


    End Sub


    ''' <summary>
    ''' Takes a market out of the subscription list by its three IDs. moMarketDetailsSent is not
    ''' touched, so position updates do not send those details again.
    ''' </summary>
    Private Sub ProcessMarketRemove(ByVal poMessage As Message)

        Try

            Dim lmsgMarketRemove As MsgRTDMarketRemove = TryCast(poMessage, MsgRTDMarketRemove)

            If lmsgMarketRemove IsNot Nothing Then

                moMarketList.Remove(lmsgMarketRemove.ExchangeID, lmsgMarketRemove.ContractID, lmsgMarketRemove.MarketID)

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Drops an account from the subscription list by its account number.
    ''' </summary>
    Private Sub ProcessAccountRemove(ByVal poMessage As Message)

        Try

            Dim lmsgAccountRemove As MsgRTDAccountRemove = TryCast(poMessage, MsgRTDAccountRemove)

            If lmsgAccountRemove IsNot Nothing Then

                moAccountList.Remove(lmsgAccountRemove.AccountNumber)

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Answers a one-off request for an account's static details without subscribing to it.
    ''' Accounts are matched by account number ignoring case, using the current culture. Exactly one
    ''' match sends details, more than one sends an error reply, and none sends "Account Not Found".
    ''' </summary>
    Private Sub ProcessAccountDetailsRequest(ByVal poMessage As Message)


        Try

            Dim loAccountDetailsRequest = TryCast(poMessage, MsgRTDAccountDetailsRequest)
            If loAccountDetailsRequest Is Nothing Then Exit Sub

            Dim accountList As List(Of Account) = New List(Of Account)

            For Each acc As Account In moHost.AccountData.Accounts

                If acc.AccountNumber.ToLower().Equals(loAccountDetailsRequest.AccountNumber.ToLower()) Then
                    accountList.Add(acc)
                End If

            Next


            If accountList.Count = 1 Then

                ' send account details
                SendAccountDetails(accountList(0))

            ElseIf accountList.Count > 1 Then

                ' Error replies echo the request's AccountID and AccountNumber so the client can
                ' match them.
                SendMessage(New MsgRTDAccountDetailsResponse(loAccountDetailsRequest.AccountID, loAccountDetailsRequest.AccountNumber, "Multiple Accounts Found With The Same Account Number"))

            Else

                SendMessage(New MsgRTDAccountDetailsResponse(loAccountDetailsRequest.AccountID, loAccountDetailsRequest.AccountNumber, "Account Not Found"))


            End If


        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Starts or stops updates for an account. An account not yet listed is looked up, added and
    ''' sent its details, plus an update if the subscribe flag is set. For an account already
    ''' listed, only the subscription state changes and nothing is sent here.
    ''' </summary>
    Private Sub ProcessAccountSubscription(ByVal poMessage As Message)

        Try
            'Account i am now interested in
            Dim loAccountSubscription As MsgRTDAccountSubscribe = TryCast(poMessage, MsgRTDAccountSubscribe)

            If loAccountSubscription IsNot Nothing Then

                Dim moAccountSubscription As AccountSubscriptionItem = Nothing

                If Not moAccountList.TryGetValue(loAccountSubscription.AccountNumber, moAccountSubscription) Then

                    Dim accountList As List(Of Account) = New List(Of Account)

                    For Each acc As Account In moHost.AccountData.Accounts

                        ' String.Equals compares ordinally, so case matters here. "abc" does not
                        ' match "ABC", whereas the details request treats them as equal.
                        If acc.AccountNumber.Equals(loAccountSubscription.AccountNumber) Then
                            accountList.Add(acc)
                        End If

                    Next

                    If accountList.Count = 1 Then

                        ' The host's read lock is held while the item is created, sent and
                        ' subscribed. Finally releases it even if one of those steps throws. The
                        ' same name is passed on entry and on exit.
                        moHost.EnterReadLock("RTDHost::ProcessAccountSubscription")
                        Try
                            ' create initial account subscription as not already exists.
                            moAccountSubscription = New AccountSubscriptionItem(accountList(0), True)
                            ' The account is listed even when Subscribed is False. A later
                            ' subscribe message then takes the already-listed branch.
                            moAccountList.Add(moAccountSubscription)
                            ' send account details
                            SendAccountDetails(moAccountSubscription.Account)
                            If loAccountSubscription.Subscribed Then
                                ' The full update goes out before Subscribe, so the client holds a
                                ' snapshot before any incremental events arrive.
                                SendAccountUpdate(moAccountSubscription.Account)
                                moAccountSubscription.Subscribe()
                            End If
                        Finally
                            moHost.ExitLock("RTDHost::ProcessAccountSubscription")
                        End Try


                    ElseIf accountList.Count > 1 Then

                        SendMessage(New MsgRTDAccountDetailsResponse(loAccountSubscription.AccountID, loAccountSubscription.AccountNumber, "Multiple Accounts Found With The Same Account Number"))

                    Else

                        SendMessage(New MsgRTDAccountDetailsResponse(loAccountSubscription.AccountID, loAccountSubscription.AccountNumber, "Account Not Found"))


                    End If

                Else

                    ' resend data as already exists in subscription list. 

                    If loAccountSubscription.Subscribed Then
                        moAccountSubscription.Subscribe()
                    Else
                        moAccountSubscription.Unsubscribe()
                    End If

                End If

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Sends an account's static details and limits. A Nothing account is skipped.
    ''' </summary>
    Private Sub SendAccountDetails(account As Account)

        Try

            If Not account Is Nothing Then

                With account


                    ' The arguments are positional and must follow the MsgRTDAccountDetails
                    ' constructor's parameter order.
                    Dim msgRTDAccountDetails As New MsgRTDAccountDetails(.AccountID,
                                                                         .AccountName,
                                                                         .AccountNumber,
                                                                         .Firm,
                                                                         .WarningThresholdMargin,
                                                                         .WarningThresholdPL,
                                                                         .WarningThresholdLossLimit,
                                                                         .Display.WarningThresholdWorst,
                                                                         .Mode,
                                                                         .MaxPosition)
                    Trace.WriteLine("SendAccountDetails AccountName=" & .AccountName & "  Max Position=" & .MaxPosition)
                    SendMessage(msgRTDAccountDetails)


                End With

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Sends the full balance, P&amp;L and risk figures for an account. There is no Nothing check
    ''' here. A Nothing account throws inside the Try, and the exception is traced, so nothing is
    ''' sent.
    ''' </summary>
    Private Sub SendAccountUpdate(account As Account)

        Try

            With account

                ' The long argument list is positional. Adding or moving a value requires the same
                ' change in the MsgRTDAccountUpdate constructor.
                Dim lmsgRTDAccountUpdate As New MsgRTDAccountUpdate(.AccountID,
                    .AccountNumber,
                    .Balance,
                    .Margin,
                    .WorkingDelta,
                    .FilledDelta,
                    .PL,
                    .OvernightUPL,
                    .RPL,
                    .UPL,
                     .Status,
                     .AvailableCash,
                     .Display.NetEquity,
                     .MinBalance,
                     .LossLimitPC,
                     .LossLimit,
                    .WarningMargin,
                    .WarningPL,
                    .WarningLossLimit,
                    .Display.WarningSummary,
                    .Display.WarningWorst,
                    .TotalWorkingOrders,
                    .TotalWorkingVolume,
                    .TotalDayBuys,
                    .TotalDaySells,
.Premium,
.Display.SettlementPL,
                    .Display.PLPercent, .FeesAndCommissions, .Display.NetSettlementPL, .Display.NetPL, .Display.DayPL, .Display.NetLiq, .ImportedNetLiq, .ImportedNetLiqDate, .PrevImportedNetLiq, .PrevImportedNetLiqDate,
.Display.NetEquitySettlement,
.Display.NetEquityMidpoint,
.Display.NetEquityAtTheo,
.UPLPrevDayHeldSettleSettle,
.UPLCurDayHeldSettle,
.UPLTotalSettle,
.UPLPrevDayMidPrice,
.UPLCurDayMidPrice,
.UPLTotalMidPrice,
.UPLPrevDayTheo,
.UPLCurDayTheo,
.UPLTotalTheo)


                SendMessage(lmsgRTDAccountUpdate)


            End With

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Performs the fingerprint handshake. A match verifies the client and stops accepting others.
    ''' A mismatch replies with a denial and switches the RTD server off for the host.
    ''' </summary>
    Private Sub ProcessConnection(ByVal poMessage As Message)

        Try

            Dim lmsgT4ToServerConnection As MsgRTDConnection = TryCast(poMessage, MsgRTDConnection)

            'Reset the connection as if client disconnects unexpectedly a verified will not be resent on client reconnection
            mblnConnectionVerified = False

            ' A Connection message of another class leaves the client unverified and gets no
            ' reply.
            If lmsgT4ToServerConnection IsNot Nothing Then


                Dim sCurrentFingerPrint = FingerPrint.FingerPrint


                ' The comparison is ordinal. A Nothing fingerprint in the message compares as not
                ' equal and is refused.
                If sCurrentFingerPrint.Equals(lmsgT4ToServerConnection.FingerPrint) Then
                    ' The acceptance reply goes out before the flag is set. SendMessage lets
                    ' Connection messages through unverified, so this order is not needed for delivery.
                    SendMessage(New MsgRTDConnection("T4ToServer", True, "RTD Connected to T4 - Secure Token Accepted", lmsgT4ToServerConnection.FingerPrint))
                    ' While a verified client is served, no other client is accepted. The
                    ' Disconnected handler resumes listening.
                    StopListening()
                    mblnConnectionVerified = True
                Else
                    ' The denial must go out before EnableRTDServer is cleared, because
                    ' SendMessage refuses every message once it is False.
                    SendMessage(New MsgRTDConnection("T4ToServer", False, "RTD Could Not Establish Connection to T4 - Secure Token Denied", lmsgT4ToServerConnection.FingerPrint))
                    ' Setting this flag to False silences every later send, including pushed
                    ' updates, even though the connection itself stays open.
                    moHost.EnableRTDServer = False
                    Trace.WriteLine("RTDHost::ProcessLogin RTD server fingerprint not accepted.  RTD disabled.", "Error")
                End If


            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Lets the host forward a message of its own to the client. The message passes only if RTD is
    ''' enabled and SendMessage's connection, verification and type rules also accept it.
    ''' </summary>
    Friend Sub Message(poMessage As Message)


        Try

            If moHost.EnableRTDServer Then

                SendMessage(poMessage)

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    ''' <summary>
    ''' The single exit point for every message to the client. It returns the connection's send
    ''' result, or False when RTD is disabled, the message is Nothing, no client is connected, the
    ''' client is unverified and the message is not a Connection message, or the type is not
    ''' allowed. On an exception it falls through and returns the Boolean default, False.
    ''' </summary>
    Private Function SendMessage(ByVal poMessage As Message) As Boolean

        Try


            If moHost.EnableRTDServer AndAlso poMessage IsNot Nothing Then


                ' Before verification, only the handshake messages can go out.
                If IsConnected() AndAlso (mblnConnectionVerified OrElse poMessage.MessageType = MessageType.Connection) Then

                    Select Case poMessage.MessageType

                        ' Only the types listed here reach the connection. Any new outgoing RTD
                        ' message type must be added to this list, or it is traced as unsupported
                        ' and dropped.
                        Case MessageType.None,
                            MessageType.Connection,
                            messagetype.CurrencyInternalsDetailsResponse,
                            messagetype.CurrencyInternalsSubscriptionResponse,
                            MessageType.RTDMarketDetailsResponse,
                            MessageType.RTDMarketDetails,
                            MessageType.RTDMarketIdent,
                            MessageType.RTDMarketDepth,
                            MessageType.RTDMarketSettlement,
                            MessageType.RTDMarketHighLow,
                            MessageType.MarketSubscriptionResponse,
                            MessageType.RTDAccountDetailsResponse,
                            MessageType.RTDAccountDetails,
                            MessageType.RTDAccountUpdate,
                            MessageType.RTDPositionUpdate,
                            MessageType.AccountSubscriptionResponse,
                            MessageType.RTDNotification,
                            messagetype.RTDAccountNotify,
                            MessageType.RTDExchangeList,
                            MessageType.RTDContractList,
                            MessageType.RTDMarketList


                            Return moConnection.SendMessage(poMessage)

                        Case Else

                            Trace.WriteLine(String.Format("RTDHost::SendMessage [{0}] MessgeType not supported so cannot send message: {1}", moConnection.HostAddress, poMessage.MessageType.ToString), "Warning")
                            Return False

                    End Select

                Else

                    Trace.WriteLine(String.Format("RTDHost::SendMessage [{0}] Not logged in so cannot send message: {1}", moConnection.HostAddress, poMessage.MessageType.ToString), "Warning")
                    Return False


                End If

            Else

                Trace.WriteLine(String.Format("RTDHost::SendMessage RTD not enabled so cannot send message: {0}", poMessage.MessageType.ToString), "Warning")
                Return False


            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Function


#Region "IDisposable Support"
    ''' <summary>
    ''' Set at the end of the first Dispose call, so later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)


        If Not disposedValue Then


            If disposing Then

                ' The server is disposed before the client connection. Setting each WithEvents
                ' field to Nothing also detaches its handlers from this class.
                If moConnectionSvr IsNot Nothing Then

                    moConnectionSvr.Dispose()
                    moConnectionSvr = Nothing

                End If

                If moConnection IsNot Nothing Then

                    moConnection.Dispose()
                    moConnection = Nothing

                End If


            End If

        End If
        disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

#Region "Host Events"

    ''' <summary>
    ''' Rebuilds the status message from the host's current connection state and marks it
    ''' unverified. It is pushed now if a client is attached, and it is kept for clients that
    ''' connect later.
    ''' </summary>
    Private Sub moHost_LoginSuccess() Handles moHost.LoginSuccess

        mmsgLastT4ToServer = New MsgRTDConnection("T4ToServer")

        If moHost.IsConnected() Then
            mmsgLastT4ToServer.ConnectionDetail = "T4 Connected to T4 Server"
        Else
            mmsgLastT4ToServer.ConnectionDetail = "T4 Disconnected from T4 Server"
        End If
        mmsgLastT4ToServer.Verified = False
        ' Checking first avoids the "not logged in" warning that SendMessage traces when no client
        ' is connected.
        If IsConnected() Then
            SendMessage(mmsgLastT4ToServer)
        End If

    End Sub

    ''' <summary>
    ''' Builds the same status message as the login success handler. The failure reason does not go
    ''' into the message.
    ''' </summary>
    Private Sub moHost_LoginFailure(ByVal penReason As LoginResult) Handles moHost.LoginFailure

        mmsgLastT4ToServer = New MsgRTDConnection("T4ToServer")

        If moHost.IsConnected() Then
            mmsgLastT4ToServer.ConnectionDetail = "T4 Connected to T4 Server"
        Else
            mmsgLastT4ToServer.ConnectionDetail = "T4 Disconnected from T4 Server"
        End If
        mmsgLastT4ToServer.Verified = False
        If IsConnected() Then
            SendMessage(mmsgLastT4ToServer)
        End If

    End Sub


    ''' <summary>
    ''' Forwards a host notification to the client, tagged with its exchange, market and importance.
    ''' It is dropped unless the client is verified.
    ''' </summary>
    Private Sub moHost_Notification(psText As String, pbImportant As Boolean, psExchangeID As String, psMarketID As String) Handles moHost.Notification

        Dim loMsg As New MsgRTDNotification(psExchangeID, psMarketID, pbImportant, psText)
        SendMessage(loMsg)

    End Sub

#End Region


#Region "Market List Events"

    ''' <summary>
    ''' Fired by the market subscription list. An ident message is sent only when the ident changed,
    ''' ahead of the depth that may use it, and high-low values are resent with every depth change.
    ''' </summary>
    Private Sub moMarketList_MarketDepthUpdate(poMarket As Market, poDepth As MarketDepth, pblnIdentChanged As Boolean) Handles moMarketList.MarketDepthUpdate


        If pblnIdentChanged Then
            SendMarketIdent(poMarket)
        End If

        SendMarketDepth(poMarket)
        SendMarketHighLow(poMarket)

    End Sub

    ''' <summary>
    ''' Settlement changes arrive separately from depth and resend only the settlement message.
    ''' </summary>
    Private Sub moMarketList_MarketSettlement(poMarket As Market, poSettlement As MarketSettlement) Handles moMarketList.MarketSettlement

        SendMarketSettlement(poMarket)


    End Sub

    ''' <summary>
    ''' Resends depth, settlement and high-low for every listed market, including markets listed
    ''' only through a details request. Details and ident messages are not resent.
    ''' </summary>
    Public Sub RefreshDepth()

        For Each loMarketSubscriptionItem As MarketSubscriptionItem In moMarketList

            If loMarketSubscriptionItem.Market IsNot Nothing Then

                SendMarketDepth(loMarketSubscriptionItem.Market)

                SendMarketSettlement(loMarketSubscriptionItem.Market)

                SendMarketHighLow(loMarketSubscriptionItem.Market)
            End If
        Next

    End Sub

#End Region


#Region "Account List Events"

    ''' <summary>
    ''' The account list's details event resends the account's static details.
    ''' </summary>
    Private Sub moAccountList_AccountDetails(item As AccountSubscriptionItem) Handles moAccountList.AccountDetails

        SendAccountDetails(item.Account)

    End Sub

    ''' <summary>
    ''' Every account update resends the full update, whatever the value of duetoposition.
    ''' </summary>
    Private Sub moAccountList_AccountUpdate(item As AccountSubscriptionItem, duetoposition As Boolean) Handles moAccountList.AccountUpdate

        SendAccountUpdate(item.Account)

    End Sub

    ''' <summary>
    ''' Account notifications carry the account's ID and number so the client can attach the text to
    ''' that account.
    ''' </summary>
    Private Sub moAccountList_AccountNotify(item As AccountSubscriptionItem, text As String, important As Boolean) Handles moAccountList.AccountNotify

        With item.Account

            SendMessage(New MsgRTDAccountNotify(.AccountID, .AccountNumber, text, important))

        End With

    End Sub


    ''' <summary>
    ''' Position changes from subscribed accounts are passed on one position at a time.
    ''' </summary>
    Private Sub moAccountList_PositionUpdate(item As AccountSubscriptionItem, position As Position) Handles moAccountList.PositionUpdate

        SendPositionUpdate(position)

    End Sub


    ''' <summary>
    ''' Sends one position. The first time a market appears in a position on this connection, that
    ''' market's details are sent ahead of it so the client can resolve the MarketID. A Nothing
    ''' position is ignored.
    ''' </summary>
    Private Sub SendPositionUpdate(ByVal position As Position)

        If position IsNot Nothing Then

            With position

                'send details if not been sent
                If Not moMarketDetailsSent.Contains(position.Market.MarketID) Then

                    ' The details are sent before the MarketID is recorded and before the position
                    ' message that refers to it.
                    SendMarketDetails(position.Market)
                    moMarketDetailsSent.Add(position.Market.MarketID)

                End If

                ' The arguments are positional and must follow the MsgRTDPositionUpdate
                ' constructor's parameter order. The account and market values are taken from the
                ' position itself.
                Dim loMsgPosition As New MsgRTDPositionUpdate(.Account.AccountID,
                    .Account.AccountNumber,
                    .Market.MarketID,
                    .Buys,
                    .Sells,
                    .WorkingBuys,
                    .WorkingSells,
                    .OvernightUPL,
                    .Margin,
                    .MP,
                    .OvernightPosition,
                    .DayBuys,
                    .DaySells,
                    .TradeDate,
                    .Premium,
                    .TotalOpenVolume,
                    .FeesAndCommissions,
                    .PrevNet,
                    .PrevMargin,
                    .AverageOpenPrice,
                    .TotalOpenPrice,
                    .TotalBuyFillPrice,
                    .TotalSellFillPrice,
                    .DayTotalBuyFillPrice,
                    .DayTotalSellFillPrice,
                    .TotalOvernightPrice,
                    .UPLPrevDayTheo,
                    .UPLCurDayTheo,
                    .UPL,
                    .RPL,
                    .UPLTrade,
                    .UPLUSD,
                    .UPLTUSD,
                    .DayRPL,
                    .DayRPLUSD,
                    .DayUPL,
                    .DayUPLUSD,
                    .DayUPLTrade,
                    .DayUPLTUSD,
                    .UPLPrevDayHeldSettleSettle,
                    .UPLCurDayHeldSettle,
                    .UPLPrevDayMidPrice,
                    .UPLCurDayMidPrice)

                ' Like every other message, the position update reaches the client only through
                ' the checks in SendMessage.
                SendMessage(loMsgPosition)

            End With

        End If

    End Sub

#End Region


End Class
