' Serves market, account, position and chart values, plus a few window and timer commands, over
' DDE through an NDde server whose callbacks become four events handled here. Each topic string is
' parsed by Topic, and its type prefix routes the call to a per-topic wrapper. Wrappers sit in
' name-keyed tables and are created only when a client starts an advise. They cache every value as
' text, refresh it on API events and report changed, subscribed items into a shared advise cache.
' Start registers the server; each OnTimer call pushes the cached topic-item pairs, and the server
' pulls the current text back through ItemRequest.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Chart
Imports System.Text

' Class to [Advertise data using DDE [Dynamic Data Exchange]

Public Class DDE
    Implements IDisposable

    ' When a new Topic is added make certain to check the following functions:
    ' - Topic.New()
    ' - Topic.GenerateName()
    ' - moServer_ItemSubscribe() via ItemSubscribeMarket/Account/Position/Chart
    ' - moServer_ItemRequest() via ItemRequestMarket/Account/Position/Chart
    ' - moServer_ItemUnsubscribe  


    Private moSync As frmCore

    ''' <summary>
    ''' Declared WithEvents so the four Server events reach the Handles methods of this class. The
    ''' server is built in the constructor but serves nothing until Start registers it.
    ''' </summary>
    Private WithEvents moServer As Server

    ''' <summary>
    ''' Topic and item of the most recent command request, used to answer an identical repeat
    ''' without running the command again. It is cleared on a command topic's disconnect or
    ''' unsubscribe, so the same command can then run once more.
    ''' </summary>
    Private moLastCommand As Topic
    Private msLastCommandItem As String

    ''' <summary>
    ''' Pending notifications keyed by "topic.item". The wrapper and chart change handlers fill it
    ''' and OnTimer drains it. Every access locks its SyncRoot because producers and the drain are
    ''' separate entry points. The key makes repeated changes to one item between ticks collapse
    ''' into a single entry.
    ''' </summary>
    Private moAdviseCache As New Hashtable
    ''' <summary>
    ''' Market wrappers keyed by full topic name, created on first advise and removed on topic
    ''' disconnect; the account and position tables below follow the same pattern, each with its own
    ''' lock.
    ''' </summary>
    Private moMarkets As New Hashtable
    Private moAccounts As New Hashtable
    Private moPositions As New Hashtable
    ''' <summary>
    ''' Advise count per chart topic name. While a topic has an entry, OnChartDataUpdated is
    ''' attached to that chart's ChartDDE once, however many items are advised.
    ''' </summary>
    Private moChartSubscriptions As New Dictionary(Of String, Integer)

    ''' <summary>
    ''' Keeps the given form and creates the server; assigning the WithEvents field here is what
    ''' wires the server's events to this instance.
    ''' </summary>
    Public Sub New(ByVal poSync As frmCore)
        moSync = poSync
        moServer = New Server()
    End Sub

    ''' <summary>
    ''' Registers the DDE service so clients can connect; until this runs no request, advise or
    ''' disconnect callback reaches the handlers below.
    ''' </summary>
    Public Sub Start()

        moServer.Register()
    End Sub

    ''' <summary>
    ''' Disconnects the server's conversations and then disposes it. Any exception during shutdown
    ''' is swallowed, so callers cannot tell whether teardown finished.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not moServer Is Nothing Then
                moServer.Disconnect()
                moServer.Dispose()
            End If
        Catch ex As Exception

        End Try
    End Sub

#Region " Event Processing "

    ''' <summary>
    ''' Entry point for every data request, whether a one-off request or the server pulling a value
    ''' after an advise. The topic string is parsed, and its type prefix picks a handler whose text
    ''' is written back through the ByRef psData. On an exception psData keeps what it held, and the
    ''' server sends "#N/A" for an empty value. Types that are not data topics, including unparsable
    ''' ones marked ERR, fall to the command path.
    ''' </summary>
    Private Sub moServer_ItemRequest(ByVal psTopic As String, ByVal psItem As String, ByRef psData As String) Handles moServer.ItemRequest
        Try
            Dim oTopic As New Topic(psTopic)
            Select Case oTopic.Type
                Case Topic.MARKET_TOPIC
                    psData = ItemRequestMarket(oTopic, psItem)
                Case Topic.ACCOUNT_TOPIC
                    psData = ItemRequestAccount(oTopic, psItem)
                Case Topic.POSITION_TOPIC
                    psData = ItemRequestPosition(oTopic, psItem)
                Case Topic.CHART_TOPIC
                    psData = ItemRequestChart(oTopic, psItem)
                Case Else
                    psData = ItemRequestCommand(oTopic, psItem)
            End Select
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Looks up an existing wrapper without creating one. A request for a market topic that has
    ''' never been advised therefore answers "&lt;Market Not Found&gt;" even when the market exists,
    ''' because only ItemSubscribeMarket creates wrappers. A found wrapper answers from its cached
    ''' text, not from a live read of the market.
    ''' </summary>
    Private Function ItemRequestMarket(ByVal poTopic As Topic, ByVal psItem As String) As String

        Dim oWrapper As MarketWrapper = GetMarketWrapper(poTopic, False)

        If Not oWrapper Is Nothing Then
            Return oWrapper.GetData(psItem)
        Else
            Trace.WriteLine(String.Format("DDE::ItemRequestMarket Topic: [{0}], Item: [{1}] Market Not Found", poTopic, psItem), "T4Screen")
            Return "<Market Not Found>"
        End If
    End Function

    ''' <summary>
    ''' Same lookup-only rule as markets: an account topic with no wrapper yields "&lt;Account Not
    ''' Found&gt;", otherwise the wrapper's cached value.
    ''' </summary>
    Private Function ItemRequestAccount(ByVal poTopic As Topic, ByVal psItem As String) As String

        Dim oWrapper As AccountWrapper = GetAccountWrapper(poTopic, False)

        If Not oWrapper Is Nothing Then
            Return oWrapper.GetData(psItem)
        Else
            Return "<Account Not Found>"
        End If
    End Function

    ''' <summary>
    ''' Lookup-only as well; a position wrapper exists only after some item on this exact account
    ''' and market topic was advised.
    ''' </summary>
    Private Function ItemRequestPosition(ByVal poTopic As Topic, ByVal psItem As String) As String
        Dim oWrapper As PositionWrapper = GetPositionWrapper(poTopic, False)

        If Not oWrapper Is Nothing Then
            Return oWrapper.GetData(psItem)
        Else
            Return "<Position Not Found>"
        End If
    End Function

    ''' <summary>
    ''' Chart values are not cached in this class. The ChartDDE registered for the topic's form ID
    ''' answers directly, and a form with no registered source gives "&lt;Not Available&gt;".
    ''' </summary>
    Private Function ItemRequestChart(ByVal poTopic As Topic, ByVal psItem As String) As String
        Dim oChartDDE As DataExport.ChartDDE = DataExport.ChartDDE.GetChartDDE(poTopic.ChartFormID)

        If oChartDDE IsNot Nothing Then
            Return oChartDDE.GetData(psItem)
        Else
            Return "<Not Available>"
        End If
    End Function

    ''' <summary>
    ''' Runs a command encoded in the topic and item and returns a status text in angle brackets.
    ''' DDE clients can repeat a request, so one whose topic name and item both equal the previous
    ''' command's returns "&lt;Command Already Processed&gt;" without running. For example,
    ''' requesting TMR_500 with the same item twice updates the timer only once. That holds until a
    ''' disconnect or unsubscribe on a command topic clears the memory.
    ''' </summary>
    Private Function ItemRequestCommand(ByVal poTopic As Topic, ByVal psItem As String) As String
        ' The memory is updated before the command runs, so a command that fails still counts as
        ' processed for an identical repeat.
        If moLastCommand Is Nothing OrElse (moLastCommand.Name <> poTopic.Name) OrElse (msLastCommandItem <> psItem) Then
            moLastCommand = poTopic
            msLastCommandItem = psItem

            ' CLEAR, in any letter case, only records itself as the last command. Sending it lets
            ' a following repeat of the earlier command run again, because that command no longer
            ' matches the stored one.
            If UCase(psItem) = "CLEAR" Then
                Return "<Command Cleared>"
            Else
                Select Case poTopic.Type
                    Case Topic.CONTRACT_WINDOW
                        ' The market is resolved through GetMarket, which can fall back to an
                        ' old-format ID or a leg match. The item text is then handed to the forms
                        ' layer, whose Boolean result picks success or failure.
                        Dim oMarket As Market = GetMarket(poTopic.MarketID)

                        If Not oMarket Is Nothing Then
                            If GlobalCore.Forms.DDEAcivateContractWindow(oMarket, psItem) = True Then
                                Return "<Command Succeeded>"
                            Else
                                Return "<Command Failed>"
                            End If
                        Else
                            Return "<Market Not Found>"
                        End If

                    Case Topic.TIMER
                        ' Only intervals from 10 to 60000 inclusive reach UpdateDDETimer. For
                        ' example, TMR_5 gets the range message, while TMR_1000 is applied if the
                        ' main form exists. A topic whose interval failed to parse never gets
                        ' here, because the Topic constructor turns it into type ERR.
                        If (poTopic.Interval >= 10) AndAlso poTopic.Interval <= 60000 Then
                            If Not GlobalCore.Forms.MainForm Is Nothing Then
                                If GlobalCore.Forms.MainForm.UpdateDDETimer(poTopic.Interval) = True Then
                                    Return "<Command Succeeded>"
                                Else
                                    Return "<Command Failed>"
                                End If
                            Else
                                Return "<Command Failed>"
                            End If
                        Else
                            Return "<Interval outside allowed range>"
                        End If

                    Case Else
                        Return "<Command Not Recognized>"
                End Select
            End If
        Else
            Return "<Command Already Processed>"
        End If
    End Function

    ''' <summary>
    ''' Called when a client conversation on a topic ends. Market wrappers are removed only while
    ''' their subscription count is zero. Account and position wrappers are removed outright, and
    ''' chart topics drop their handler and count. A later advise recreates any of them, and other
    ''' topic types just forget the last command.
    ''' </summary>
    Private Sub moServer_TopicDisconnect(ByVal psTopic As String) Handles moServer.TopicDisconnect

        Try
            Dim oTopic As New Topic(psTopic)
            Select Case oTopic.Type
                Case Topic.MARKET_TOPIC
                    RemoveMarketWrapper(oTopic)
                Case Topic.ACCOUNT_TOPIC
                    RemoveAccountWrapper(oTopic)
                Case Topic.POSITION_TOPIC
                    RemovePositionWrapper(oTopic)
                Case Topic.CHART_TOPIC
                    RemoveChartWrapper(oTopic)
                Case Else
                    moLastCommand = Nothing
            End Select

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Called when a client starts an advise on a text item. Each data topic type gets a count of
    ''' +1 for that item, which creates the wrapper or chart source on demand. Command and
    ''' unparsable topics are ignored here, so advising them changes nothing until they are
    ''' requested.
    ''' </summary>
    Private Sub moServer_ItemSubscribe(ByVal psTopic As String, ByVal psItem As String) Handles moServer.ItemSubscribe

        Try
            Dim oTopic As New Topic(psTopic)
            Select Case oTopic.Type
                Case Topic.MARKET_TOPIC
                    ItemSubscribeMarket(oTopic, psItem, 1)
                Case Topic.ACCOUNT_TOPIC
                    ItemSubscribeAccount(oTopic, psItem, 1)
                Case Topic.POSITION_TOPIC
                    ItemSubscribePosition(oTopic, psItem, 1)
                Case Topic.CHART_TOPIC
                    ItemSubscribeChart(oTopic, psItem, 1)
                Case Else

            End Select

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of ItemSubscribe with a count of -1, reusing the same ItemSubscribe helpers. An
    ''' unsubscribe on a topic without a wrapper therefore goes through the get-or-create lookup
    ''' before the count is applied. A resulting count of zero or less keeps no entry for the item.
    ''' Command topics reset the last-command memory.
    ''' </summary>
    Private Sub moServer_ItemUnsubscribe(ByVal psTopic As String, ByVal psItem As String) Handles moServer.ItemUnsubscribe

        Try
            Dim oTopic As New Topic(psTopic)
            Select Case oTopic.Type
                Case Topic.MARKET_TOPIC
                    ItemSubscribeMarket(oTopic, psItem, -1)
                Case Topic.ACCOUNT_TOPIC
                    ItemSubscribeAccount(oTopic, psItem, -1)
                Case Topic.POSITION_TOPIC
                    ItemSubscribePosition(oTopic, psItem, -1)
                Case Topic.CHART_TOPIC
                    ItemSubscribeChart(oTopic, psItem, -1)
                Case Else
                    moLastCommand = Nothing
            End Select

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Gets or creates the wrapper for the topic and passes it the signed count. If the market
    ''' cannot be resolved, no wrapper is made and the advise has no effect, so requests keep
    ''' answering "&lt;Market Not Found&gt;".
    ''' </summary>
    Private Sub ItemSubscribeMarket(ByVal poTopic As Topic, ByVal psItem As String, ByVal piCount As Integer)
        Dim oWrapper As MarketWrapper = GetMarketWrapper(poTopic, True)

        If Not oWrapper Is Nothing Then
            oWrapper.Subscribe(psItem, piCount)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for accounts; an account ID missing from GlobalCore.Accounts leaves the advise
    ''' without effect.
    ''' </summary>
    Private Sub ItemSubscribeAccount(ByVal poTopic As Topic, ByVal psItem As String, ByVal piCount As Integer)
        Dim oWrapper As AccountWrapper = GetAccountWrapper(poTopic, True)

        If Not oWrapper Is Nothing Then
            oWrapper.Subscribe(psItem, piCount)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for positions; a wrapper needs the account, the market and an existing position
    ''' for that pair.
    ''' </summary>
    Private Sub ItemSubscribePosition(ByVal poTopic As Topic, ByVal psItem As String, ByVal piCount As Integer)
        Dim oWrapper As PositionWrapper = GetPositionWrapper(poTopic, True)

        If Not oWrapper Is Nothing Then
            oWrapper.Subscribe(psItem, piCount)
        End If
    End Sub

    ''' <summary>
    ''' Chart advises are counted per topic name in moChartSubscriptions rather than inside a
    ''' wrapper, and the item name plays no part in the count. The first positive count attaches
    ''' OnChartDataUpdated to the chart's ChartDDE. When the running total returns to zero, the
    ''' handler is detached and the entry removed.
    ''' </summary>
    Private Sub ItemSubscribeChart(ByVal poTopic As Topic, ByVal psItem As String, ByVal piCount As Integer)

        Dim oChartDDE As DataExport.ChartDDE = DataExport.ChartDDE.GetChartDDE(poTopic.ChartFormID)

        ' A ChartDDE is built only when subscribing, never on an unsubscribe. The open forms are
        ' scanned for a frmChart whose UniqueID equals the topic's form ID. The new source is
        ' registered so later lookups by form ID, including plain requests, find it.
        If oChartDDE Is Nothing AndAlso piCount > 0 Then

            'make a new ChartDDE object
            For Each oCore As frmCore In GlobalCore.Forms

                If oCore.UniqueID = poTopic.ChartFormID AndAlso TypeOf oCore Is frmChart Then

                    Dim oCharts As frmChart = DirectCast(oCore, frmChart)

                    ' The new ChartDDE receives the DDEOpenOffice value as it stands at creation
                    ' time.
                    Dim bUseOpenOffice As Boolean = GlobalCore.Settings.DDESettings.DDEOpenOffice

                    oChartDDE = New DataExport.ChartDDE(oCharts.Chart.ChartControl, bUseOpenOffice, oCore.UniqueID)
                    DataExport.ChartDDE.RegisterChartDDE(oChartDDE)

                End If

            Next
        End If

        'subscribe to the event
        If oChartDDE IsNot Nothing Then
            Dim iSubs As Integer = 0

            ' Existing entry: the signed count is added. For example, two advised items followed
            ' by one unsubscribe leave 1 and keep the handler, while reaching exactly 0 detaches
            ' the handler and forgets the topic.
            If moChartSubscriptions.TryGetValue(poTopic.Name, iSubs) Then
                moChartSubscriptions(poTopic.Name) = iSubs + piCount
                If iSubs + piCount = 0 Then
                    Tracing.InfoTrace("DDE.ItemSubscribeChart(), Removing subscription for chart topic '{0}'", poTopic.Name)
                    RemoveHandler oChartDDE.DataUpdated, AddressOf OnChartDataUpdated
                    moChartSubscriptions.Remove(poTopic.Name)
                End If
            Else
                ' No entry yet: only a positive count creates one and attaches the handler, so an
                ' unsubscribe for an unknown chart topic does nothing.
                If piCount > 0 Then
                    Tracing.InfoTrace("DDE.ItemSubscribeChart(), Subscribing for chart topic '{0}'", poTopic.Name)
                    AddHandler oChartDDE.DataUpdated, AddressOf OnChartDataUpdated
                    moChartSubscriptions(poTopic.Name) = piCount
                End If
            End If
        Else
            ' Reached when no chart form with that ID is open, or on an unsubscribe for a form
            ' whose source was never created.
            Tracing.ErrorTrace("DDE.ItemSubscribeChart(), Chart DDE source not found for chart topic '{0}'", poTopic.Name)
        End If
    End Sub

#End Region

#Region " DDE Advise Processing "

    ''' <summary>
    ''' One pending notification; topic and item are kept as given, so OnTimer can pass them back to
    ''' the server verbatim.
    ''' </summary>
    Private Class Advise
        Public ReadOnly Topic As String
        Public ReadOnly Item As String

        Public Sub New(ByVal psTopic As String, ByVal psItem As String)
            Topic = psTopic
            Item = psItem
        End Sub

        Public ReadOnly Property Key() As String
            Get
                ' Cache key: topic "MKT_ABC" and item "BID_PRICE" give "MKT_ABC.BID_PRICE", so
                ' identical pairs map to one entry.
                Return String.Format("{0}.{1}", Topic, Item)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Flushes the pending notifications by passing each cached topic and item to the server's
    ''' Advise; the server then pulls fresh text through OnAdvise and ItemRequest. The cache is
    ''' emptied and the number of pairs sent is returned. The lock is held for the whole loop, so
    ''' change handlers cannot add entries mid-flush; an entry added after Clear waits for the next
    ''' call. For example, three bid changes on one market between calls produce one notification
    ''' and a return of 1.
    ''' </summary>
    Public Function OnTimer() As Integer
        SyncLock moAdviseCache.SyncRoot
            For Each oAdvise As Advise In moAdviseCache.Values
                moServer.Advise(oAdvise.Topic, oAdvise.Item)
            Next

            OnTimer = moAdviseCache.Count
            ' The function name is assigned before Clear, so the returned count reflects what was
            ' sent rather than the emptied table.
            moAdviseCache.Clear()
        End SyncLock
    End Function

    ''' <summary>
    ''' Receives the changed, subscribed items from a market wrapper and queues one Advise per item
    ''' under the wrapper's topic name. An item already queued since the last OnTimer is skipped, so
    ''' repeated reports between flushes add nothing.
    ''' </summary>
    Private Sub OnMarketItemChanged(ByVal poWrapper As MarketWrapper, ByVal poItems As ArrayList)
        SyncLock moAdviseCache.SyncRoot
            For Each sItem As String In poItems
                Dim oAdvise As New Advise(poWrapper.Topic.Name, sItem)

                If Not moAdviseCache.Contains(oAdvise.Key) Then
                    moAdviseCache.Add(oAdvise.Key, oAdvise)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same queuing as for markets, applied to account wrapper changes.
    ''' </summary>
    Private Sub OnAccountItemChanged(ByVal poWrapper As AccountWrapper, ByVal poItems As ArrayList)
        SyncLock moAdviseCache.SyncRoot
            For Each sItem As String In poItems
                Dim oAdvise As New Advise(poWrapper.Topic.Name, sItem)

                If Not moAdviseCache.Contains(oAdvise.Key) Then
                    moAdviseCache.Add(oAdvise.Key, oAdvise)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same queuing applied to position wrapper changes.
    ''' </summary>
    Private Sub OnPositionItemChanged(ByVal poWrapper As PositionWrapper, ByVal poItems As ArrayList)
        SyncLock moAdviseCache.SyncRoot
            For Each sItem As String In poItems
                Dim oAdvise As New Advise(poWrapper.Topic.Name, sItem)

                If Not moAdviseCache.Contains(oAdvise.Key) Then
                    moAdviseCache.Add(oAdvise.Key, oAdvise)
                End If
            Next
        End SyncLock
    End Sub

#End Region

#Region " DDE Link Generation "

    ''' <summary>
    ''' True when the alias has a market item mapping; the mapped name itself is discarded.
    ''' </summary>
    Public Shared Function IsMarketFieldSupported(ByVal fieldalias As String) As Boolean
        Dim sField As String = Nothing
        Return TryGetMarketField(fieldalias, sField)
    End Function

    ''' <summary>
    ''' Builds a spreadsheet link formula for one market field. With DDEOpenOffice set the form is
    ''' =DDE(service;topic;item), otherwise service|'topic'!item. The topic is MKT_ followed by the
    ''' MarketID unchanged, so alias BestBidPrice on market ABC gives topic MKT_ABC and item
    ''' Bid_Price. An unknown alias returns False and leaves link untouched. The item differs in
    ''' case from the wrapper's keys, which still matches because GetData upper-cases the item.
    ''' </summary>
    Public Shared Function TryGetMarketLink(ByVal market As Market, ByVal fieldalias As String, ByRef link As String) As Boolean
        Dim bResult As Boolean = False
        Dim sField As String = ""

        If TryGetMarketField(fieldalias, sField) Then
            If GlobalCore.Settings.DDESettings.DDEOpenOffice Then
                link = String.Format("=DDE(""T4Screen"";""{0}"";""{1}"")", New Topic(Topic.MARKET_TOPIC, "", market.MarketID).Name, sField)
                bResult = True
            Else
                link = String.Format("=T4Screen|'{0}'!{1}", New Topic(Topic.MARKET_TOPIC, "", market.MarketID).Name, sField)
                bResult = True
            End If
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Maps a user-facing alias to the item name a market wrapper serves. On an unknown alias,
    ''' field is not assigned and False is returned; callers such as IsMarketFieldSupported rely
    ''' only on the Boolean.
    ''' </summary>
    Public Shared Function TryGetMarketField(ByVal fieldalias As String, ByRef field As String) As Boolean
        Dim bResult As Boolean = True

        Select Case fieldalias
            Case "Contract"
                field = "Description"
            Case "LastSettlement"
                field = "Settlement_Price"
            Case "LastSettlementDecimal"
                field = "Settlement_Decimal"
            Case "LastSettlementTicks"
                field = "Settlement_Ticks"
            Case "HeldSettlement"
                field = "HeldSettlement_Price"
            Case "HeldSettlementDecimal"
                field = "HeldSettlement_Decimal"
            Case "Open"
                field = "Open_Price"
            Case "High"
                field = "High_Price"
            Case "Low"
                field = "Low_Price"
            Case "BestBidPrice"
                field = "Bid_Price"
            Case "BestOfferPrice"
                field = "Offer_Price"
            Case "BestBidVolume"
                field = "Bid_Volume"
            Case "BestOfferVolume"
                field = "Offer_Volume"
            Case "LastTradePrice"
                field = "Last_Trade_Price"
            Case "TotalTradedVolume"
                field = "Total_Traded_Volume"
            Case "NetChange"
                field = "Net_Change_Price"
            Case "LastTradeVolume"
                field = "Last_Trade_Volume"
            Case "MarketMode"
                field = "Mode"
            Case "OpenInterest"
                field = "Open_Interest"
            ' Two aliases map to one item.
            Case "Strike", "StrikePrice"
                field = "Strike_Price"
            Case "NetChangePercent"
                field = "Net_Change_Percent"
            Case "NetChangeSession"
                field = "Net_Change_Session_Price"
            Case "NetChangeSessionPercent"
                field = "Net_Change_Session_Percent"
            Case "SessionSettlement"
                field = "Session_Settlement_Price"
            Case "ExpiryDate"
                field = "Expiry_Date"
            Case "LastTradingDate"
                field = "Last_Trading_Date"
            Case Else
                bResult = False
        End Select

        Return bResult
    End Function

    Public Shared Function IsAccountFieldSupported(ByVal fieldalias As String) As Boolean
        Dim sField As String = Nothing
        Return TryGetAccountField(fieldalias, sField)
    End Function

    ''' <summary>
    ''' Account counterpart of TryGetMarketLink. The topic is ACT_ plus the AccountID exactly as
    ''' stored, hyphens included, which the Topic parser keeps unchanged because it re-inserts
    ''' hyphens only when none are present.
    ''' </summary>
    Public Shared Function TryGetAccountLink(ByVal account As Account, ByVal fieldalias As String, ByRef link As String) As Boolean
        Dim bResult As Boolean = False
        Dim sField As String = ""

        If TryGetAccountField(fieldalias, sField) Then
            If GlobalCore.Settings.DDESettings.DDEOpenOffice Then
                link = String.Format("=DDE(""T4Screen"";""{0}"";""{1}"")", New Topic(Topic.ACCOUNT_TOPIC, account.AccountID, "").Name, sField)
                bResult = True
            Else
                link = String.Format("=T4Screen|'{0}'!{1}", New Topic(Topic.ACCOUNT_TOPIC, account.AccountID, "").Name, sField)
                bResult = True
            End If
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Maps account aliases onto the items AccountWrapper.GetData answers after upper-casing; for
    ''' example, AccountNetEquity becomes Net_Equity, read as NET_EQUITY.
    ''' </summary>
    Public Shared Function TryGetAccountField(ByVal fieldalias As String, ByRef field As String) As Boolean
        Dim bResult As Boolean = True

        Select Case fieldalias
            Case "AccountNumber"
                field = "Account"
            Case "AccountName"
                field = "Description"
            Case "AccountFirm"
                field = "Firm"
            Case "AccountStatus"
                field = "Status"
            Case "AccountPL"
                field = "PL"
            Case "AccountUPL"
                field = "UPL"
            Case "AccountRPL"
                field = "RPL"
            Case "AccountOvernightUPL"
                field = "Overnight_UPL"
            Case "AccountCash"
                field = "Cash"
            Case "AccountNetEquity"
                field = "Net_Equity"
            Case "AccountMargin"
                field = "Margin"
            Case "AccountBalance"
                field = "Balance"
            Case Else
                bResult = False
        End Select

        Return bResult
    End Function

    Public Shared Function IsPositionFieldSupported(ByVal fieldalias As String) As Boolean
        Dim sField As String = Nothing
        Return TryGetPositionField(fieldalias, sField)
    End Function

    ''' <summary>
    ''' Position counterpart, with topic POS_, account ID, another underscore, then market ID. The
    ''' Topic parser splits on the first underscore after the prefix, so the account ID must not
    ''' contain an underscore, while one inside the market ID survives.
    ''' </summary>
    Public Shared Function TryGetPositionLink(ByVal position As Position, ByVal fieldalias As String, ByRef link As String) As Boolean
        Dim bResult As Boolean = False
        Dim sField As String = ""

        If TryGetPositionField(fieldalias, sField) Then
            If GlobalCore.Settings.DDESettings.DDEOpenOffice Then
                link = String.Format("=DDE(""T4Screen"";""{0}"";""{1}"")", New Topic(Topic.POSITION_TOPIC, position.Account.AccountID, position.Market.MarketID).Name, sField)
                bResult = True
            Else
                link = String.Format("=T4Screen|'{0}'!{1}", New Topic(Topic.POSITION_TOPIC, position.Account.AccountID, position.Market.MarketID).Name, sField)
                bResult = True
            End If
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Maps position aliases onto PositionWrapper items; several items accept two aliases, such as
    ''' PositionNet and NetPosition both giving Net.
    ''' </summary>
    Public Shared Function TryGetPositionField(ByVal fieldalias As String, ByRef field As String) As Boolean
        Dim bResult As Boolean = True

        Select Case fieldalias
            Case "PositionMarket"
                field = "Description"
            Case "PositionNet", "NetPosition"
                field = "Net"
            Case "PositionPL"
                field = "PL"
            Case "PositionUPL"
                field = "UPL"
            Case "PositionRPL"
                field = "RPL"
            Case "PositionOvernightUPL"
                field = "Overnight_UPL"
            Case "PositionMargin"
                field = "Margin"
            Case "PositionBuys"
                field = "Buys"
            Case "PositionSells"
                field = "Sells"
            Case "PositionWorkingBuys", "WorkingBuys"
                field = "Working_Buys"
            Case "PositionWorkingSells", "WorkingSells"
                field = "Working_Sells"
            Case "PositionWorst"
                field = "Worst"
            Case "PositionAvgLongFillPrice"
                field = "AvgLongFill"
            Case "PositionAvgShortFillPrice"
                field = "AvgShortFill"
            Case "PositionAvgLongFillTicks"
                field = "AvgLongFillTicks"
            Case "PositionAvgShortFillTicks"
                field = "AvgShortFillTicks"
            Case Else
                bResult = False
        End Select

        Return bResult
    End Function

#End Region

#Region " Text Encoding "

    ''' <summary>
    ''' Re-encodes text through ASCII. The string's UTF-16 bytes are converted with
    ''' Encoding.Convert, whose ASCII encoder replaces each character above 127 with '?', and the
    ''' result is decoded back into a string. An é in the input therefore comes back as '?'. On any
    ''' exception the error is traced and the input is returned unchanged.
    ''' </summary>
    Public Shared Function UnicodeToAscii(ByVal value As String) As String
        Dim sResult As String = value

        Try
            Dim oTarget As Encoding = Encoding.ASCII
            Dim oSource As Encoding = Encoding.Unicode
            Dim abSource As Byte() = oSource.GetBytes(value)
            Dim abTarget As Byte() = Encoding.Convert(oSource, oTarget, abSource)
            Dim acChars(oTarget.GetCharCount(abTarget, 0, abTarget.Length)) As Char
            oTarget.GetChars(abTarget, 0, abTarget.Length, acChars, 0)
            sResult = New String(acChars)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Same round trip through UTF-8 instead of ASCII, with the same fallback to the input on
    ''' failure.
    ''' </summary>
    Public Shared Function UnicodeToUTF8(ByVal value As String) As String
        Dim sResult As String = value

        Try
            Dim oTarget As Encoding = Encoding.UTF8
            Dim oSource As Encoding = Encoding.Unicode
            Dim abSource As Byte() = oSource.GetBytes(value)
            Dim abTarget As Byte() = Encoding.Convert(oSource, oTarget, abSource)
            Dim acChars(oTarget.GetCharCount(abTarget, 0, abTarget.Length)) As Char
            oTarget.GetChars(abTarget, 0, abTarget.Length, acChars, 0)
            sResult = New String(acChars)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return sResult
    End Function

    ''' <summary>
    ''' Same round trip through UTF-32; the wrappers' GetNewData uses it when the DDETextEncoding
    ''' setting is UTF32.
    ''' </summary>
    Public Shared Function UnicodeToUTF32(ByVal value As String) As String
        Dim sResult As String = value

        Try
            Dim oTarget As Encoding = Encoding.UTF32
            Dim oSource As Encoding = Encoding.Unicode
            Dim abSource As Byte() = oSource.GetBytes(value)
            Dim abTarget As Byte() = Encoding.Convert(oSource, oTarget, abSource)
            Dim acChars(oTarget.GetCharCount(abTarget, 0, abTarget.Length)) As Char
            oTarget.GetChars(abTarget, 0, abTarget.Length, acChars, 0)
            sResult = New String(acChars)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return sResult
    End Function

#End Region

#Region " Wrapper Management "

    ''' <summary>
    ''' Returns the cached wrapper for the topic name; with pbCreate set, it builds one for the
    ''' resolved market. Lookup and creation run under the table's lock, so two advises on one topic
    ''' cannot both add a wrapper. The wrapper is stored and its ItemChanged handler attached before
    ''' Init fills every cached value, so the first request after the advise already has data.
    ''' Returns Nothing when absent and not creating, or when the market cannot be resolved.
    ''' </summary>
    Private Function GetMarketWrapper(ByVal poTopic As Topic, ByVal pbCreate As Boolean) As MarketWrapper
        SyncLock moMarkets.SyncRoot
            Dim oWrapper As MarketWrapper = DirectCast(moMarkets(poTopic.Name), MarketWrapper)

            If oWrapper Is Nothing AndAlso pbCreate Then
                Dim oMarket As Market = GetMarket(poTopic.MarketID)

                If Not oMarket Is Nothing Then
                    oWrapper = New MarketWrapper(oMarket, poTopic)
                    moMarkets.Add(poTopic.Name, oWrapper)
                    AddHandler oWrapper.ItemChanged, AddressOf OnMarketItemChanged
                    oWrapper.Init()
                End If
            End If

            Return oWrapper
        End SyncLock
    End Function

    ''' <summary>
    ''' Removes and disposes the wrapper only while its SubscriptionCount is zero; a wrapper still
    ''' counting subscribers stays in the table and keeps serving. The table entry and handler are
    ''' removed before Dispose resets the market's depth request.
    ''' </summary>
    Private Sub RemoveMarketWrapper(ByVal poTopic As Topic)
        SyncLock moMarkets.SyncRoot
            Dim oWrapper As MarketWrapper = DirectCast(moMarkets(poTopic.Name), MarketWrapper)

            If Not oWrapper Is Nothing AndAlso oWrapper.SubscriptionCount = 0 Then
                moMarkets.Remove(poTopic.Name)
                RemoveHandler oWrapper.ItemChanged, AddressOf OnMarketItemChanged
                oWrapper.Dispose()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Account version of the get-or-create pattern. The account comes from GlobalCore.Accounts by
    ''' the topic's AccountID, which the Topic parser has already put into hyphenated form.
    ''' </summary>
    Private Function GetAccountWrapper(ByVal poTopic As Topic, ByVal pbCreate As Boolean) As AccountWrapper
        SyncLock moAccounts.SyncRoot
            Dim oWrapper As AccountWrapper = DirectCast(moAccounts(poTopic.Name), AccountWrapper)

            If oWrapper Is Nothing AndAlso pbCreate Then
                Dim oAccount As Account = GlobalCore.Accounts(poTopic.AccountID)

                If Not oAccount Is Nothing Then
                    oWrapper = New AccountWrapper(oAccount, poTopic)
                    moAccounts.Add(poTopic.Name, oWrapper)
                    AddHandler oWrapper.ItemChanged, AddressOf OnAccountItemChanged
                    oWrapper.Init()
                End If
            End If

            Return oWrapper
        End SyncLock
    End Function

    ''' <summary>
    ''' Unlike market wrappers, account wrappers are removed and disposed on disconnect whatever
    ''' their remaining subscriptions.
    ''' </summary>
    Private Sub RemoveAccountWrapper(ByVal poTopic As Topic)
        SyncLock moAccounts.SyncRoot
            Dim oWrapper As AccountWrapper = DirectCast(moAccounts(poTopic.Name), AccountWrapper)

            If Not oWrapper Is Nothing Then
                moAccounts.Remove(poTopic.Name)
                RemoveHandler oWrapper.ItemChanged, AddressOf OnAccountItemChanged
                oWrapper.Dispose()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Creates a position wrapper only when the account, the market (via GetMarket and its
    ''' fallbacks) and that account's position in the market all exist; any missing link returns
    ''' Nothing and the advise has no effect. The account is passed along so the wrapper can react
    ''' to account reloads.
    ''' </summary>
    Private Function GetPositionWrapper(ByVal poTopic As Topic, ByVal pbCreate As Boolean) As PositionWrapper
        SyncLock moPositions.SyncRoot
            Dim oWrapper As PositionWrapper = DirectCast(moPositions(poTopic.Name), PositionWrapper)

            If oWrapper Is Nothing AndAlso pbCreate Then
                Dim oAccount As Account = GlobalCore.Accounts(poTopic.AccountID)

                If Not oAccount Is Nothing Then
                    Dim oMarket As Market = GetMarket(poTopic.MarketID)

                    If Not oMarket Is Nothing Then
                        Dim oPosition As Position = oAccount.Positions(oMarket)

                        If Not oPosition Is Nothing Then
                            oWrapper = New PositionWrapper(oPosition, oAccount, poTopic)
                            moPositions.Add(poTopic.Name, oWrapper)
                            AddHandler oWrapper.ItemChanged, AddressOf OnPositionItemChanged
                            oWrapper.Init()
                        End If
                    End If
                End If
            End If

            Return oWrapper
        End SyncLock
    End Function

    ''' <summary>
    ''' Removed and disposed on disconnect unconditionally, as accounts are.
    ''' </summary>
    Private Sub RemovePositionWrapper(ByVal poTopic As Topic)
        SyncLock moPositions.SyncRoot
            Dim oWrapper As PositionWrapper = DirectCast(moPositions(poTopic.Name), PositionWrapper)

            If Not oWrapper Is Nothing Then
                moPositions.Remove(poTopic.Name)
                RemoveHandler oWrapper.ItemChanged, AddressOf OnPositionItemChanged
                oWrapper.Dispose()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' On a chart topic disconnect, the handler is detached and the count forgotten whatever its
    ''' value. The ChartDDE stays registered, so a later advise reattaches to the same source.
    ''' </summary>
    Private Sub RemoveChartWrapper(ByVal poTopic As Topic)
        Dim oChartDDE As DataExport.ChartDDE = DataExport.ChartDDE.GetChartDDE(poTopic.ChartFormID)

        If oChartDDE IsNot Nothing Then
            RemoveHandler oChartDDE.DataUpdated, AddressOf OnChartDataUpdated
            moChartSubscriptions.Remove(poTopic.Name)
        Else
            Tracing.WarnTrace("DDE.ItemSubscribeChart(), Chart DDE source not found for chart topic '{0}'", poTopic.Name)
        End If
    End Sub

    ''' <summary>
    ''' Turns a ChartDDE update into pending advises. The sender's FormId rebuilds the topic name
    ''' through the helper Topic itself uses, so the key matches the CHART_ topic clients advised.
    ''' Each updated item is queued once until the next OnTimer.
    ''' </summary>
    Private Sub OnChartDataUpdated(ByVal poSender As Object, ByVal poArgs As DataExport.DDEDataUpdatedArgs)
        Dim oChartDDE As DataExport.ChartDDE = DirectCast(poSender, DataExport.ChartDDE)
        Dim sTopic As String = Topic.GetChartTopicName(oChartDDE.FormId)

        SyncLock moAdviseCache.SyncRoot
            For Each sItem As String In poArgs.UpdatedItems
                Dim oAdvise As New Advise(sTopic, sItem)

                If Not moAdviseCache.Contains(oAdvise.Key) Then
                    moAdviseCache.Add(oAdvise.Key, oAdvise)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Resolves a market ID against the loaded market data, with fallbacks for IDs that begin with
    ''' X. It first tries the old-format ID produced by MarketIDGenerator, then searches the
    ''' contract's loaded markets for one whose legs match those encoded in the ID. Any exception in
    ''' the fallback is traced and treated as not found. Returns Nothing when nothing matched.
    ''' </summary>
    Private Function GetMarket(ByVal psMarketID As String) As Market
        Dim oMarket As Market = GlobalCore.Host.MarketData.Markets(psMarketID)

        If oMarket Is Nothing Then
            ' Only X-prefixed IDs are handed to MarketIDGenerator; any other unknown ID goes
            ' straight to the not-found trace.
            If psMarketID.StartsWith("X") Then
                Try
                    Dim oGenerator As New MarketIDGenerator(psMarketID)
                    Dim sOldID As String = oGenerator.GetOldFormatID()

                    ' An empty or whitespace old-format ID skips the direct retry and leaves the
                    ' leg search to decide.
                    If Not String.IsNullOrWhiteSpace(sOldID) Then
                        Trace.WriteLine(String.Format("DDE::GetMarket [{0}] not found, trying [{1}]", psMarketID, sOldID), "T4Screen")
                        oMarket = GlobalCore.Host.MarketData.Markets(sOldID)
                    End If

                    ' The leg search runs only if the direct retry failed and the generator
                    ' produced at least one leg; it needs the generator's exchange and contract to
                    ' exist in the loaded data.
                    If oMarket Is Nothing AndAlso oGenerator.Legs.Count > 0 Then
                        Trace.WriteLine(String.Format("DDE::GetMarket [{0}] not found, searching loaded markets", psMarketID), "T4Screen")

                        Dim oExchange As Exchange = GlobalCore.Host.MarketData.Exchanges(oGenerator.ExchangeID, True)

                        If oExchange IsNot Nothing Then
                            Dim oContract As Contract = oExchange.Contracts(oGenerator.ContractID, True)

                            If oContract IsNot Nothing Then
                                ' The search runs only over a contract whose market list is
                                ' Complete. Otherwise a warning is traced and the market stays
                                ' unresolved, rather than being matched against a partial list.
                                If oContract.Markets.Complete Then
                                    For Each oCandidate As Market In oContract.Markets
                                        ' A single generated leg is matched against markets with
                                        ' StrategyType.None. The candidate must have equal expiry
                                        ' and contract type, with details compared
                                        ' case-insensitively, and the first match wins.
                                        If oGenerator.Legs.Count = 1 Then
                                            If oCandidate.StrategyType = StrategyType.None AndAlso oCandidate.ExpiryDate = oGenerator.Legs(0).ExpiryDate AndAlso oCandidate.ContractType = oGenerator.Legs(0).ContractType AndAlso oCandidate.Details.ToUpper() = oGenerator.Legs(0).Details.ToUpper() Then
                                                oMarket = oCandidate
                                                Exit For
                                            End If
                                        Else
                                            ' Several legs: the candidate must have the same leg
                                            ' count, and every leg, compared in order, must agree
                                            ' on exchange, contract, contract type, expiry,
                                            ' details, delta, price and volume. The text fields
                                            ' are compared case-insensitively. One mismatch
                                            ' rejects the candidate, and the first candidate whose
                                            ' legs all agree is taken.
                                            If oCandidate.Legs.Count = oGenerator.Legs.Count Then
                                                Dim bMatch As Boolean = True

                                                For iLeg As Integer = 0 To oCandidate.Legs.Count - 1
                                                    Dim oMarketLeg As MarketLeg = oCandidate.Legs(iLeg)
                                                    Dim oGeneratorLeg As MarketIDGenerator.Leg = oGenerator.Legs(iLeg)

                                                    If Not (oMarketLeg.Market.Exchange.ExchangeID.ToUpper() = oGeneratorLeg.ExchangeID.ToUpper() AndAlso oMarketLeg.Market.Contract.ContractID.ToUpper() = oGeneratorLeg.ContractID.ToUpper() AndAlso oMarketLeg.Market.ContractType = oGeneratorLeg.ContractType AndAlso oMarketLeg.Market.ExpiryDate = oGeneratorLeg.ExpiryDate AndAlso oMarketLeg.Market.Details.ToUpper() = oGeneratorLeg.Details.ToUpper() AndAlso oMarketLeg.Delta.ToUpper() = oGeneratorLeg.LegDelta.ToUpper() AndAlso oMarketLeg.Price = oGeneratorLeg.LegPrice AndAlso oMarketLeg.Volume = oGeneratorLeg.LegVolume) Then
                                                        bMatch = False
                                                        Exit For
                                                    End If
                                                Next

                                                If bMatch Then
                                                    oMarket = oCandidate
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next
                                Else
                                    Trace.WriteLine(String.Format("DDE::GetMarket [{0}] not found, Contract [{1}\{2}] markets not complete", psMarketID, oGenerator.ExchangeID, oGenerator.ContractID), "Warning")
                                End If
                            Else
                                Trace.WriteLine(String.Format("DDE::GetMarket [{0}] not found, Contract [{1}\{2}] not found", psMarketID, oGenerator.ExchangeID, oGenerator.ContractID), "Warning")
                            End If
                        Else
                            Trace.WriteLine(String.Format("DDE::GetMarket [{0}] not found, Exchange [{1}] not found", psMarketID, oGenerator.ExchangeID), "Warning")
                        End If
                    Else
                        Trace.WriteLine(String.Format("DDE::GetMarket [{0}] not found, no legs generated from new format", psMarketID), "Warning")
                    End If
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End If
        End If

        ' A fallback match has a different ID from the one requested, so that case is traced with
        ' the substitute's ID and description.
        If oMarket Is Nothing Then
            Trace.WriteLine(String.Format("DDE::GetMarket [{0}] not found", psMarketID), "Warning")
        ElseIf oMarket.MarketID <> psMarketID Then
            Trace.WriteLine(String.Format("DDE::GetMarket [{0}] not found, using [{1}], [{2}] instead", psMarketID, oMarket.MarketID, oMarket.Display.Description(True)), "T4Screen")
        End If

        Return oMarket
    End Function

#End Region

#Region " Topic Class Definition "
    ''' <summary>
    ''' Parses and builds DDE topic names of the form TYPE_rest, where the constants are the
    ''' recognised type prefixes. The parsing constructor fills only the fields its type uses, and
    ''' the two building constructors derive Name through GenerateName. A parse failure sets Type to
    ''' ERR instead of throwing, so every topic string yields an object.
    ''' </summary>
    Private Class Topic
        Public Const MARKET_TOPIC As String = "MKT"
        Public Const ACCOUNT_TOPIC As String = "ACT"
        Public Const POSITION_TOPIC As String = "POS"
        Public Const CONTRACT_WINDOW As String = "CW"
        Public Const CHART_TOPIC As String = "CHART"
        Public Const TIMER As String = "TMR"

        ''' <summary>
        ''' The full topic as received or generated. It is the key for the wrapper tables, the chart
        ''' counts and the advise cache, so subscribe, request and disconnect for one client topic
        ''' must see the same text.
        ''' </summary>
        Public ReadOnly Name As String
        Public ReadOnly [Type] As String
        Public ReadOnly MarketID As String
        Public ReadOnly AccountID As String
        Public ReadOnly ChartFormID As String
        Public ReadOnly Interval As Integer

        ''' <summary>
        ''' Parsing constructor. Name is stored before anything can fail, and the text before the
        ''' first underscore, upper-cased, becomes Type. For example, "mkt_ABC" gives Type MKT and
        ''' MarketID from SafeToMarketID("ABC"), while "TMR_500" gives Interval 500. An unknown
        ''' prefix is kept as Type and later answered as an unrecognised command.
        ''' </summary>
        Public Sub New(ByVal psTopic As String)
            Try
                Name = psTopic

                ' The limit of 2 keeps every later underscore in the second part, so "POS_a_b_c"
                ' splits into "POS" and "a_b_c". For the known types, a topic with no underscore
                ' yields one part, so reading asParts(1) throws and the catch sets ERR.
                Dim asParts() As String = Split(psTopic, "_", 2)

                [Type] = UCase(asParts(0))

                Select Case [Type]
                    Case MARKET_TOPIC
                        MarketID = ChartFormat.SafeToMarketID(asParts(1))
                    Case ACCOUNT_TOPIC
                        AccountID = DDEToAccountID(asParts(1))
                    Case POSITION_TOPIC
                        'safe to find the next underscore
                        Dim parts() As String = Split(asParts(1), "_", 2, CompareMethod.Text)
                        AccountID = DDEToAccountID(parts(0))
                        MarketID = ChartFormat.SafeToMarketID(parts(1))
                    Case CHART_TOPIC
                        ChartFormID = asParts(1)
                    Case CONTRACT_WINDOW
                        MarketID = ChartFormat.SafeToMarketID(asParts(1))
                    Case TIMER
                        ' A non-numeric interval such as "TMR_abc" marks the topic ERR; the
                        ' allowed range is checked later in ItemRequestCommand.
                        If Integer.TryParse(asParts(1), Interval) = False Then
                            [Type] = "ERR"
                        End If

                End Select


            Catch ex As Exception
                ' Any exception while parsing, including one from DDEToAccountID or
                ' SafeToMarketID, leaves the topic as ERR with Name intact. It still reaches the
                ' command path and is answered there.
                [Type] = "ERR"
            End Try
        End Sub

        ''' <summary>
        ''' Building constructor for market, account, position and contract-window topics. Pass an
        ''' empty string for an ID the type does not use, as the link builders do.
        ''' </summary>
        Public Sub New(ByVal psTopic As String, ByVal psAccountID As String, ByVal psMarketID As String)
            [Type] = psTopic
            AccountID = psAccountID
            MarketID = psMarketID
            Name = GenerateName()
        End Sub

        ''' <summary>
        ''' Building constructor that also sets ChartFormID, so a CHART topic can be named.
        ''' </summary>
        Public Sub New(ByVal psTopic As String, ByVal psChartID As String)
            [Type] = psTopic
            AccountID = String.Empty
            MarketID = String.Empty
            ChartFormID = psChartID
            Name = GenerateName()
        End Sub

        ''' <summary>
        ''' Removes hyphens from an account ID; used only when GenerateName's pbSafe flag is set.
        ''' </summary>
        Private Function AccountIDToDDE(ByVal psAccountID As String) As String
            Return psAccountID.Replace("-", "")
        End Function

        ''' <summary>
        ''' Accepts either form of an account ID. Text already containing a hyphen is returned as
        ''' is. Otherwise a 32-character string is cut into groups of 8, 4, 4, 4 and 12 and rejoined
        ''' with hyphens, so 0123456789abcdef0123456789abcdef becomes
        ''' 01234567-89ab-cdef-0123-456789abcdef. A shorter string makes Substring throw, which the
        ''' parsing constructor turns into ERR.
        ''' </summary>
        Private Function DDEToAccountID(ByVal psDDE As String) As String
            If psDDE.Contains("-") Then
                Return psDDE
            End If
            Dim p1 As String = psDDE.Substring(0, 8)
            Dim p2 As String = psDDE.Substring(8, 4)
            Dim p3 As String = psDDE.Substring(12, 4)
            Dim p4 As String = psDDE.Substring(16, 4)
            Dim p5 As String = psDDE.Substring(20, 12)

            Return String.Format("{0}-{1}-{2}-{3}-{4}", p1, p2, p3, p4, p5)
        End Function

        ''' <summary>
        ''' Builds Name from the fields. The default, used by both building constructors, embeds the
        ''' IDs unchanged; pbSafe switches market IDs to ChartFormat.MarketIDToSafe and account IDs
        ''' to the hyphen-free form. Chart topics always use GetChartTopicName, and TIMER or unknown
        ''' types give an empty name.
        ''' </summary>
        Private Function GenerateName(Optional ByVal pbSafe As Boolean = False) As String
            Select Case [Type]
                Case MARKET_TOPIC
                    If (pbSafe = True) Then
                        Return String.Format("{0}_{1}", [Type], ChartFormat.MarketIDToSafe(MarketID))
                    Else
                        Return String.Format("{0}_{1}", [Type], MarketID)
                    End If
                Case ACCOUNT_TOPIC
                    If (pbSafe = True) Then
                        Return String.Format("{0}_{1}", [Type], AccountIDToDDE(AccountID))
                    Else
                        Return String.Format("{0}_{1}", [Type], AccountID)
                    End If
                Case POSITION_TOPIC
                    If (pbSafe = True) Then
                        Return String.Format("{0}_{1}_{2}", [Type], AccountIDToDDE(AccountID), ChartFormat.MarketIDToSafe(MarketID))
                    Else
                        Return String.Format("{0}_{1}_{2}", [Type], AccountID, MarketID)
                    End If
                Case CHART_TOPIC
                    Return GetChartTopicName(ChartFormID)
                Case CONTRACT_WINDOW
                    If (pbSafe = True) Then
                        Return String.Format("{0}_{1}", [Type], ChartFormat.MarketIDToSafe(MarketID))
                    Else
                        Return String.Format("{0}_{1}", [Type], MarketID)
                    End If
                Case Else
                    Return String.Empty
            End Select
        End Function
        ''' <summary>
        ''' Shared, so OnChartDataUpdated can name a chart topic from a form ID without building a
        ''' Topic; form ID 7 gives CHART_7.
        ''' </summary>
        Public Shared Function GetChartTopicName(ByVal psChartID As String) As String
            Return String.Format("{0}_{1}", CHART_TOPIC, psChartID)
        End Function
    End Class

    ''' <summary>
    ''' NDde DdeServer subclass that turns its overridable callbacks into events for the outer class
    ''' and serves only the text clipboard format. One-off requests and advise pulls both end in
    ''' OnAdvise, so every value leaves through the ItemRequest event and an ASCII byte conversion.
    ''' </summary>
    Private Class Server
        Inherits NDde.Server.DdeServer

        ''' <summary>
        ''' The standard DDE clipboard format number for plain text, the only format this server
        ''' serves or accepts advises for.
        ''' </summary>
        Private Const Ddeml_CF_TEXT As Integer = 1

        Public Event ItemRequest(ByVal psTopic As String, ByVal psItem As String, ByRef psData As String)
        Public Event TopicDisconnect(ByVal psTopic As String)
        Public Event ItemSubscribe(ByVal psTopic As String, ByVal psItem As String)
        Public Event ItemUnsubscribe(ByVal psTopic As String, ByVal psItem As String)

        ''' <summary>
        ''' Registers under the same fixed service name that the outer class's link builders write
        ''' into their formulas; changing one means changing the other.
        ''' </summary>
        Public Sub New()
            MyBase.New("T4Screen")


        End Sub

        ''' <summary>
        ''' Every topic is accepted at connect time; an invalid topic is detected only when a
        ''' request or advise parses it.
        ''' </summary>
        Protected Overrides Function OnBeforeConnect(ByVal topic As String) As Boolean
            Trace.WriteLine(String.Format("DDE::Server::OnBeforeConnect Topic: [{0}]", topic), "T4Screen")
            Return True
        End Function

        ''' <summary>
        ''' Raises TopicDisconnect first, so the outer class can drop the topic's wrappers, and then
        ''' calls Advise on the topic with the item "*".
        ''' </summary>
        Protected Overrides Sub OnDisconnect(ByVal conversation As NDde.Server.DdeConversation)
            Trace.WriteLine(String.Format("DDE::Server::OnDisconnect Topic: [{0}]", conversation.Topic), "T4Screen")

            RaiseEvent TopicDisconnect(conversation.Topic)
            Me.Advise(conversation.Topic, "*")
        End Sub

        ''' <summary>
        ''' Answers one-off text requests by reusing OnAdvise, so requests and advise updates
        ''' produce identical bytes. Other formats get the default result without raising any event.
        ''' </summary>
        Protected Overrides Function OnRequest(ByVal conversation As NDde.Server.DdeConversation, ByVal item As String, ByVal format As Integer) As NDde.Server.DdeServer.RequestResult
            Dim oResult As NDde.Server.DdeServer.RequestResult = Nothing

            If format = Ddeml_CF_TEXT Then
                oResult = New NDde.Server.DdeServer.RequestResult(OnAdvise(conversation.Topic, item, format))
            End If

            Return oResult
        End Function

        ''' <summary>
        ''' Raises ItemRequest to fill oData through the ByRef parameter, then returns its ASCII
        ''' bytes. If the format is not text, no handler set a value, or the value is empty, the
        ''' client gets "#N/A". The ASCII step turns any character above 127 into '?', whatever
        ''' conversion the wrappers already applied.
        ''' </summary>
        Protected Overrides Function OnAdvise(ByVal topic As String, ByVal item As String, ByVal format As Integer) As Byte()
            Dim oData As String = ""
            If (format = Ddeml_CF_TEXT) Then
                RaiseEvent ItemRequest(topic, item, oData)
            End If
            If Not String.IsNullOrEmpty(oData) Then
                Return System.Text.Encoding.ASCII.GetBytes(oData)
            Else
                Return System.Text.Encoding.ASCII.GetBytes("#N/A")
            End If
        End Function

        Protected Overrides Sub OnAfterConnect(ByVal conversation As NDde.Server.DdeConversation)
            Trace.WriteLine(String.Format("DDE::Server::OnAfterConnect Topic: [{0}]", conversation.Topic), "T4Screen")
        End Sub

        ''' <summary>
        ''' Accepts an advise only for the text format and raises ItemSubscribe for it. Returning
        ''' False refuses advises in other formats, so no count is taken for them.
        ''' </summary>
        Protected Overrides Function OnStartAdvise(ByVal conversation As NDde.Server.DdeConversation, ByVal item As String, ByVal format As Integer) As Boolean
            If (format = Ddeml_CF_TEXT) Then
                RaiseEvent ItemSubscribe(conversation.Topic, item)
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Raises ItemUnsubscribe for each stopped advise; the outer class applies a count of -1
        ''' for the item.
        ''' </summary>
        Protected Overrides Sub OnStopAdvise(ByVal conversation As NDde.Server.DdeConversation, ByVal item As String)
            Trace.WriteLine(String.Format("DDE::Server::OnStopAdvise Topic: [{0}], Item: [{1}]", conversation.Topic, item), "T4Screen")

            RaiseEvent ItemUnsubscribe(conversation.Topic, item)
        End Sub

    End Class

#End Region

#Region " MarketWrapper Class Definition "
    ''' <summary>
    ''' Caches the DDE items of one market as text. GetNewData computes the values when Init runs or
    ''' a market event fires, each is stored in its own field, and GetData reads them back, so DDE
    ''' requests never touch the market directly. Event handlers refresh the cache only while
    ''' something is subscribed, and ItemChanged reports just the changed items that have a
    ''' subscription. Subscribe raises or lowers the market's depth request as the total leaves or
    ''' returns to zero.
    ''' </summary>
    Private Class MarketWrapper
        Implements IDisposable

        Public Event ItemChanged(ByVal poWrapper As MarketWrapper, ByVal poItems As ArrayList)

        Private WithEvents moMarket As Market

        ''' <summary>
        ''' Each ms field holds the last text computed for the item of the same name. A new item
        ''' must be handled in Init, in the relevant event handler and in GetData to be both served
        ''' and notified.
        ''' </summary>
        Private msDESCRIPTION As String

        Private msNUMERATOR As String
        Private msDENOMINATOR As String

        Private msSETTLEMENT_TICKS As String
        Private msSETTLEMENT_PRICE As String
        Private msSETTLEMENT_DECIMAL As String
        Private msSETTLEMENT_REALDECIMAL As String

        Private msHELDSETTLEMENT_PRICE As String
        Private msHELDSETTLEMENT_DECIMAL As String
        Private msHELDSETTLEMENT_REALDECIMAL As String

        Private msOPEN_TICKS As String
        Private msOPEN_PRICE As String
        Private msOPEN_DECIMAL As String
        Private msOPEN_REALDECIMAL As String

        Private msHIGH_TICKS As String
        Private msHIGH_PRICE As String
        Private msHIGH_DECIMAL As String
        Private msHIGH_REALDECIMAL As String

        Private msLOW_TICKS As String
        Private msLOW_PRICE As String
        Private msLOW_DECIMAL As String
        Private msLOW_REALDECIMAL As String

        Private msMODE As String

        Private msTOTAL_TRADED_VOLUME As String

        Private msLAST_TRADE_VOLUME As String
        Private msLAST_TRADE_TICKS As String
        Private msLAST_TRADE_PRICE As String
        Private msLAST_TRADE_DECIMAL As String
        Private msLAST_TRADE_REALDECIMAL As String
        Private msLAST_TRADE_CASH As String

        Private msBID_VOLUME As String
        Private msBID_TICKS As String
        Private msBID_PRICE As String
        Private msBID_DECIMAL As String
        Private msBID_REALDECIMAL As String

        Private msBID_CASH As String

        Private msOFFER_VOLUME As String
        Private msOFFER_TICKS As String
        Private msOFFER_PRICE As String
        Private msOFFER_DECIMAL As String
        Private msOFFER_REALDECIMAL As String

        Private msOFFER_CASH As String

        Private msNET_CHANGE_TICKS As String
        Private msNET_CHANGE_PRICE As String
        Private msNET_CHANGE_DECIMAL As String
        Private msNET_CHANGE_REALDECIMAL As String

        Private msOPEN_INTEREST As String

        Private msSTRIKE_PRICE As String
        Private msNET_CHANGE_PERCENT As String
        Private msSESSION_CHANGE_PRICE As String
        Private msSESSION_CHANGE_DECIMAL As String
        Private msSESSION_CHANGE_REALDECIMAL As String
        Private msSESSION_CHANGE_PERCENT As String

        Private msSESSIONSETTLEMENT_PRICE As String
        Private msSESSIONSETTLEMENT_DECIMAL As String
        Private msSESSIONSETTLEMENT_REALDECIMAL As String

        Private msEXPIRY_DATE As String
        Private msLAST_TRADING_DATE As String


        ''' <summary>
        ''' Subscription count per upper-cased item name. An item appears only while its count is
        ''' positive, which UpdateIfChanged's Contains check relies on.
        ''' </summary>
        Private moSubscriptions As New Hashtable

        ''' <summary>
        ''' Nonzero while DDE holds a depth subscription on the market. It changes only when the
        ''' total across items moves from zero to positive or back, so after totals of 1 and then 2
        ''' it still holds 1; compare it only against zero.
        ''' </summary>
        Private miSubCount As Integer = 0

        Public ReadOnly Topic As Topic
        ''' <summary>
        ''' Set once by Dispose. Every event handler and Subscribe check it, so a disposed wrapper
        ''' neither reacts to market events nor changes the depth request.
        ''' </summary>
        Public mbIsDisposed As Boolean = False

        Public Sub New(ByVal poMarket As Market, ByVal poTopic As Topic)
            moMarket = poMarket
            Topic = poTopic
        End Sub

        ''' <summary>
        ''' The flag makes this run at most once. Clearing the WithEvents field before the depth
        ''' call detaches the market event handlers, so no update reaches this wrapper while the
        ''' market is being reset. Exceptions are traced and swallowed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                If (mbIsDisposed = False) Then
                    mbIsDisposed = True
                    Dim oMarket As Market = moMarket
                    moMarket = Nothing
                    If Not oMarket Is Nothing Then 'got to make sure that we set this back to no depth / levels
                        oMarket.DepthSubscribe(DepthBuffer.Buffer0, DepthLevels.Level1)
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Recomputes every cached item without raising ItemChanged. It runs when the wrapper is
        ''' created and again whenever subscriptions rise from zero, because the event handlers stop
        ''' refreshing the cache while nothing is subscribed.
        ''' </summary>
        Public Sub Init()
            msMODE = GetNewData("MODE")
            msTOTAL_TRADED_VOLUME = GetNewData("TOTAL_TRADED_VOLUME")

            msLAST_TRADE_PRICE = GetNewData("LAST_TRADE_PRICE")
            msLAST_TRADE_DECIMAL = GetNewData("LAST_TRADE_DECIMAL")
            msLAST_TRADE_REALDECIMAL = GetNewData("LAST_TRADE_REALDECIMAL")
            msLAST_TRADE_TICKS = GetNewData("LAST_TRADE_TICKS")

            msLAST_TRADE_VOLUME = GetNewData("LAST_TRADE_VOLUME")

            msLAST_TRADE_CASH = GetNewData("LAST_TRADE_CASH")

            msBID_PRICE = GetNewData("BID_PRICE")
            msBID_DECIMAL = GetNewData("BID_DECIMAL")
            msBID_REALDECIMAL = GetNewData("BID_REALDECIMAL")
            msBID_TICKS = GetNewData("BID_TICKS")

            msBID_CASH = GetNewData("BID_CASH")

            msBID_VOLUME = GetNewData("BID_VOLUME")

            msOFFER_PRICE = GetNewData("OFFER_PRICE")
            msOFFER_DECIMAL = GetNewData("OFFER_DECIMAL")
            msOFFER_REALDECIMAL = GetNewData("OFFER_REALDECIMAL")
            msOFFER_TICKS = GetNewData("OFFER_TICKS")

            msOFFER_CASH = GetNewData("OFFER_CASH")

            msOFFER_VOLUME = GetNewData("OFFER_VOLUME")

            msNET_CHANGE_PRICE = GetNewData("NET_CHANGE_PRICE")
            msNET_CHANGE_DECIMAL = GetNewData("NET_CHANGE_DECIMAL")
            msNET_CHANGE_REALDECIMAL = GetNewData("NET_CHANGE_REALDECIMAL")
            msNET_CHANGE_TICKS = GetNewData("NET_CHANGE_TICKS")

            msDESCRIPTION = GetNewData("DESCRIPTION")

            msNUMERATOR = GetNewData("NUMERATOR")
            msDENOMINATOR = GetNewData("DENOMINATOR")

            msOPEN_TICKS = GetNewData("OPEN_TICKS")
            msOPEN_PRICE = GetNewData("OPEN_PRICE")
            msOPEN_DECIMAL = GetNewData("OPEN_DECIMAL")
            msOPEN_REALDECIMAL = GetNewData("OPEN_REALDECIMAL")

            msHIGH_TICKS = GetNewData("HIGH_TICKS")
            msHIGH_PRICE = GetNewData("HIGH_PRICE")
            msHIGH_DECIMAL = GetNewData("HIGH_DECIMAL")
            msHIGH_REALDECIMAL = GetNewData("HIGH_REALDECIMAL")

            msLOW_TICKS = GetNewData("LOW_TICKS")
            msLOW_PRICE = GetNewData("LOW_PRICE")
            msLOW_DECIMAL = GetNewData("LOW_DECIMAL")
            msLOW_REALDECIMAL = GetNewData("LOW_REALDECIMAL")

            msSETTLEMENT_TICKS = GetNewData("SETTLEMENT_TICKS")
            msSETTLEMENT_PRICE = GetNewData("SETTLEMENT_PRICE")
            msSETTLEMENT_DECIMAL = GetNewData("SETTLEMENT_DECIMAL")
            msSETTLEMENT_REALDECIMAL = GetNewData("SETTLEMENT_REALDECIMAL")

            msHELDSETTLEMENT_PRICE = GetNewData("HELDSETTLEMENT_PRICE")
            msHELDSETTLEMENT_DECIMAL = GetNewData("HELDSETTLEMENT_DECIMAL")
            msHELDSETTLEMENT_REALDECIMAL = GetNewData("HELDSETTLEMENT_REALDECIMAL")



            msOPEN_INTEREST = GetNewData("OPEN_INTEREST")

            msSTRIKE_PRICE = GetNewData("STRIKE_PRICE")
            msNET_CHANGE_PERCENT = GetNewData("NET_CHANGE_PERCENT")
            msSESSION_CHANGE_PRICE = GetNewData("NET_CHANGE_SESSION_PRICE")
            msSESSION_CHANGE_DECIMAL = GetNewData("NET_CHANGE_SESSION_DECIMAL")
            msSESSION_CHANGE_REALDECIMAL = GetNewData("NET_CHANGE_SESSION_REALDECIMAL")
            msSESSION_CHANGE_PERCENT = GetNewData("NET_CHANGE_SESSION_PERCENT")

            msSESSIONSETTLEMENT_PRICE = GetNewData("SESSION_SETTLEMENT_PRICE")
            msSESSIONSETTLEMENT_DECIMAL = GetNewData("SESSION_SETTLEMENT_DECIMAL")
            msSESSIONSETTLEMENT_REALDECIMAL = GetNewData("SESSION_SETTLEMENT_REALDECIMAL")

            msEXPIRY_DATE = GetNewData("EXPIRY_DATE")
            msLAST_TRADING_DATE = GetNewData("LAST_TRADING_DATE")

        End Sub

        ''' <summary>
        ''' Applies a signed count to one item, matched case-insensitively by upper-casing. The
        ''' entry is removed and re-added only while the new count is positive, then the total over
        ''' all items is summed. Advising BID_PRICE twice gives count 2, and the first call starts
        ''' the depth request. Two unsubscribes then leave 1, then drop the entry for a total of 0,
        ''' which stops the request. Calls after Dispose are ignored.
        ''' </summary>
        Public Sub Subscribe(ByVal psItem As String, ByVal piCount As Integer)
            If (mbIsDisposed = False) Then
                Dim sItem As String = UCase(psItem)

                SyncLock moSubscriptions.SyncRoot

                    Dim iExistingCount As Integer = 0

                    If moSubscriptions.Contains(sItem) Then
                        iExistingCount = moSubscriptions(sItem)
                        moSubscriptions.Remove(sItem)
                    End If

                    iExistingCount += piCount

                    If iExistingCount > 0 Then
                        moSubscriptions.Add(sItem, iExistingCount)
                    End If

                    Dim iTotalSubs As Integer = 0
                    For Each iSuffCount As Integer In moSubscriptions.Values
                        iTotalSubs += iSuffCount
                    Next


                    ' Total dropped to zero: miSubCount is cleared so the handlers stop
                    ' refreshing, and the market's depth request goes back to Buffer0 at Level1.
                    If iTotalSubs = 0 AndAlso miSubCount > 0 Then
                        miSubCount = iTotalSubs
                        Trace.WriteLine(String.Format("DDE::MarketWrapper::Subscribe [{0}] Unsubscribing", moMarket.MarketID), "T4Screen")
                        moMarket.DepthSubscribe(DepthBuffer.Buffer0, DepthLevels.Level1)
                    ElseIf iTotalSubs > 0 And miSubCount = 0 Then
                        miSubCount = iTotalSubs
                        Trace.WriteLine(String.Format("DDE::MarketWrapper::Subscribe [{0}] Subscribing", moMarket.MarketID), "T4Screen")
                        Init()
                        moMarket.DepthSubscribe(GlobalCore.Settings.ContractSettings.DDEDepthBuffer, DepthLevels.Level1)
                    End If

                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Called when the market asks what depth its consumers need. While DDE holds a
        ''' subscription, the requested buffer and levels are combined with DDEDepthBuffer and
        ''' Level1 through DepthSubscribeAtLeast, and the results are written back through the ByRef
        ''' parameters. With no subscription they are left untouched.
        ''' </summary>
        Private Sub moMarket_MarketCheckSubscription(ByVal poMarket As APIPlus.Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels) Handles moMarket.MarketCheckSubscription
            If (mbIsDisposed = False) Then
                If miSubCount > 0 Then
                    penDepthBuffer = poMarket.DepthSubscribeAtLeast(GlobalCore.Settings.ContractSettings.DDEDepthBuffer, penDepthBuffer)
                    penDepthLevels = poMarket.DepthSubscribeAtLeast(DepthLevels.Level1, penDepthLevels)
                End If
            End If
        End Sub

        ''' <summary>
        ''' RemoveMarketWrapper reads this and removes the wrapper only when it is zero.
        ''' </summary>
        Public ReadOnly Property SubscriptionCount() As Integer
            Get
                Return miSubCount
            End Get
        End Property

        ''' <summary>
        ''' After a depth update, refreshes the trade, best bid and offer, net change and date
        ''' items. It does so only while subscribed, and only when IsDepthBufferSet reports the
        ''' update's ChangeBuffer as covered by the DDEDepthBuffer setting. All changed, subscribed
        ''' items go out in one ItemChanged call, and nothing is raised when none changed.
        ''' </summary>
        Private Sub moMarket_MarketDepthUpdate(ByVal poMarket As APIPlus.Market, ByVal poDepth As APIPlus.MarketDepth) Handles moMarket.MarketDepthUpdate
            If (mbIsDisposed = False) Then
                If miSubCount > 0 Then
                    If poMarket.IsDepthBufferSet(GlobalCore.Settings.ContractSettings.DDEDepthBuffer, poDepth.ChangeBuffer) Then
                        Dim oChanges As New ArrayList

                        UpdateIfChanged("MODE", msMODE, oChanges)
                        UpdateIfChanged("TOTAL_TRADED_VOLUME", msTOTAL_TRADED_VOLUME, oChanges)

                        UpdateIfChanged("LAST_TRADE_PRICE", msLAST_TRADE_PRICE, oChanges)
                        UpdateIfChanged("LAST_TRADE_DECIMAL", msLAST_TRADE_DECIMAL, oChanges)
                        UpdateIfChanged("LAST_TRADE_REALDECIMAL", msLAST_TRADE_REALDECIMAL, oChanges)
                        UpdateIfChanged("LAST_TRADE_TICKS", msLAST_TRADE_TICKS, oChanges)

                        UpdateIfChanged("LAST_TRADE_CASH", msLAST_TRADE_CASH, oChanges)

                        UpdateIfChanged("LAST_TRADE_VOLUME", msLAST_TRADE_VOLUME, oChanges)

                        UpdateIfChanged("BID_PRICE", msBID_PRICE, oChanges)
                        UpdateIfChanged("BID_DECIMAL", msBID_DECIMAL, oChanges)
                        UpdateIfChanged("BID_REALDECIMAL", msBID_REALDECIMAL, oChanges)
                        UpdateIfChanged("BID_TICKS", msBID_TICKS, oChanges)

                        UpdateIfChanged("BID_CASH", msBID_CASH, oChanges)

                        UpdateIfChanged("BID_VOLUME", msBID_VOLUME, oChanges)

                        UpdateIfChanged("OFFER_PRICE", msOFFER_PRICE, oChanges)
                        UpdateIfChanged("OFFER_DECIMAL", msOFFER_DECIMAL, oChanges)
                        UpdateIfChanged("OFFER_REALDECIMAL", msOFFER_REALDECIMAL, oChanges)
                        UpdateIfChanged("OFFER_TICKS", msOFFER_TICKS, oChanges)

                        UpdateIfChanged("OFFER_CASH", msOFFER_CASH, oChanges)

                        UpdateIfChanged("OFFER_VOLUME", msOFFER_VOLUME, oChanges)

                        UpdateIfChanged("NET_CHANGE_PRICE", msNET_CHANGE_PRICE, oChanges)
                        UpdateIfChanged("NET_CHANGE_DECIMAL", msNET_CHANGE_DECIMAL, oChanges)
                        UpdateIfChanged("NET_CHANGE_REALDECIMAL", msNET_CHANGE_REALDECIMAL, oChanges)
                        UpdateIfChanged("NET_CHANGE_TICKS", msNET_CHANGE_TICKS, oChanges)

                        UpdateIfChanged("NET_CHANGE_PERCENT", msNET_CHANGE_PERCENT, oChanges)
                        UpdateIfChanged("NET_CHANGE_SESSION_PRICE", msSESSION_CHANGE_PRICE, oChanges)
                        UpdateIfChanged("NET_CHANGE_SESSION_DECIMAL", msSESSION_CHANGE_DECIMAL, oChanges)
                        UpdateIfChanged("NET_CHANGE_SESSION_REALDECIMAL", msSESSION_CHANGE_REALDECIMAL, oChanges)
                        UpdateIfChanged("NET_CHANGE_SESSION_PERCENT", msSESSION_CHANGE_PERCENT, oChanges)

                        'expiry dates might change
                        UpdateIfChanged("EXPIRY_DATE", msEXPIRY_DATE, oChanges)
                        UpdateIfChanged("LAST_TRADING_DATE", msLAST_TRADING_DATE, oChanges)

                        If oChanges.Count > 0 Then
                            RaiseEvent ItemChanged(Me, oChanges)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Market detail changes refresh description, price scaling, strike and dates. Expiry dates
        ''' are refreshed here and on depth updates, and the cache comparison stops the second pass
        ''' from reporting an unchanged value.
        ''' </summary>
        Private Sub moMarket_MarketDetails(ByVal poMarket As APIPlus.Market) Handles moMarket.MarketDetails
            If (mbIsDisposed = False) Then
                If miSubCount > 0 Then
                    Dim oChanges As New ArrayList

                    UpdateIfChanged("DESCRIPTION", msDESCRIPTION, oChanges)

                    UpdateIfChanged("NUMERATOR", msNUMERATOR, oChanges)
                    UpdateIfChanged("DENOMINATOR", msDENOMINATOR, oChanges)

                    UpdateIfChanged("STRIKE_PRICE", msSTRIKE_PRICE, oChanges)

                    'expiry dates might change
                    UpdateIfChanged("EXPIRY_DATE", msEXPIRY_DATE, oChanges)
                    UpdateIfChanged("LAST_TRADING_DATE", msLAST_TRADING_DATE, oChanges)

                    If oChanges.Count > 0 Then
                        RaiseEvent ItemChanged(Me, oChanges)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' High/low updates refresh the open, high and low items in all four of their text forms.
        ''' </summary>
        Private Sub moMarket_MarketHighLow(ByVal poMarket As APIPlus.Market, ByVal poHighLow As APIPlus.MarketHighLow) Handles moMarket.MarketHighLow
            If (mbIsDisposed = False) Then
                If miSubCount > 0 Then
                    Dim oChanges As New ArrayList

                    UpdateIfChanged("OPEN_TICKS", msOPEN_TICKS, oChanges)
                    UpdateIfChanged("OPEN_PRICE", msOPEN_PRICE, oChanges)
                    UpdateIfChanged("OPEN_DECIMAL", msOPEN_DECIMAL, oChanges)
                    UpdateIfChanged("OPEN_REALDECIMAL", msOPEN_REALDECIMAL, oChanges)

                    UpdateIfChanged("HIGH_TICKS", msHIGH_TICKS, oChanges)
                    UpdateIfChanged("HIGH_PRICE", msHIGH_PRICE, oChanges)
                    UpdateIfChanged("HIGH_DECIMAL", msHIGH_DECIMAL, oChanges)
                    UpdateIfChanged("HIGH_REALDECIMAL", msHIGH_REALDECIMAL, oChanges)

                    UpdateIfChanged("LOW_TICKS", msLOW_TICKS, oChanges)
                    UpdateIfChanged("LOW_PRICE", msLOW_PRICE, oChanges)
                    UpdateIfChanged("LOW_DECIMAL", msLOW_DECIMAL, oChanges)
                    UpdateIfChanged("LOW_REALDECIMAL", msLOW_REALDECIMAL, oChanges)

                    If oChanges.Count > 0 Then
                        RaiseEvent ItemChanged(Me, oChanges)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Settlement updates refresh settlement, held settlement, session settlement and open
        ''' interest, and net change as well, which depth updates also refresh.
        ''' </summary>
        Private Sub moMarket_MarketSettlement(ByVal poMarket As APIPlus.Market, ByVal poSettlement As APIPlus.MarketSettlement) Handles moMarket.MarketSettlement
            If (mbIsDisposed = False) Then
                If miSubCount > 0 Then
                    Dim oChanges As New ArrayList

                    UpdateIfChanged("SETTLEMENT_TICKS", msSETTLEMENT_TICKS, oChanges)
                    UpdateIfChanged("SETTLEMENT_PRICE", msSETTLEMENT_PRICE, oChanges)
                    UpdateIfChanged("SETTLEMENT_DECIMAL", msSETTLEMENT_DECIMAL, oChanges)
                    UpdateIfChanged("SETTLEMENT_REALDECIMAL", msSETTLEMENT_REALDECIMAL, oChanges)

                    UpdateIfChanged("HELDSETTLEMENT_PRICE", msHELDSETTLEMENT_PRICE, oChanges)
                    UpdateIfChanged("HELDSETTLEMENT_DECIMAL", msHELDSETTLEMENT_DECIMAL, oChanges)
                    UpdateIfChanged("HELDSETTLEMENT_REALDECIMAL", msHELDSETTLEMENT_REALDECIMAL, oChanges)

                    UpdateIfChanged("NET_CHANGE_PRICE", msNET_CHANGE_PRICE, oChanges)
                    UpdateIfChanged("NET_CHANGE_DECIMAL", msNET_CHANGE_DECIMAL, oChanges)
                    UpdateIfChanged("NET_CHANGE_REALDECIMAL", msNET_CHANGE_REALDECIMAL, oChanges)
                    UpdateIfChanged("NET_CHANGE_TICKS", msNET_CHANGE_TICKS, oChanges)

                    UpdateIfChanged("OPEN_INTEREST", msOPEN_INTEREST, oChanges)

                    UpdateIfChanged("SESSION_SETTLEMENT_PRICE", msSESSIONSETTLEMENT_PRICE, oChanges)
                    UpdateIfChanged("SESSION_SETTLEMENT_DECIMAL", msSESSIONSETTLEMENT_DECIMAL, oChanges)
                    UpdateIfChanged("SESSION_SETTLEMENT_REALDECIMAL", msSESSIONSETTLEMENT_REALDECIMAL, oChanges)

                    If oChanges.Count > 0 Then
                        RaiseEvent ItemChanged(Me, oChanges)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Recomputes one item and stores it in the cached field passed ByRef. The cache is updated
        ''' whenever the text differs, but the item is reported only if subscribed: BID_PRICE going
        ''' from "100" to "101" is listed only while BID_PRICE has a count. psItem must be
        ''' upper-case because subscriptions are keyed that way.
        ''' </summary>
        Private Sub UpdateIfChanged(ByVal psItem As String, ByRef psValue As String, ByVal poChanges As ArrayList)
            'New percent and decimal values.
            Dim sNewValue As String = GetNewData(psItem)

            If sNewValue <> psValue Then
                psValue = sNewValue

                If moSubscriptions.Contains(psItem) Then
                    poChanges.Add(psItem)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Computes the current text of one item from the market. Price items take several forms
        ''' from one value: _PRICE via Price.ToDisplay, _DECIMAL via ToString, _REALDECIMAL via
        ''' ToRealDecimal, _TICKS via ToTicks and _CASH via ToCash. Missing values, such as a
        ''' settlement not yet known, and unknown item names both yield empty text. Non-empty text
        ''' is then re-encoded according to the DDE text settings.
        ''' </summary>
        Private Function GetNewData(ByVal psItem As String) As String
            Dim sData As String = ""

            Select Case UCase(psItem)
                Case "DESCRIPTION"
                    sData = moMarket.Display.Description(True)

                Case "NUMERATOR"
                    sData = Price.MinPriceIncrementToNumerator(moMarket.MinPriceIncrement, moMarket.Decimals).ToString()
                Case "MINPRICEINCREMENT"
                    sData = moMarket.MinPriceIncrement.ToString()
                Case "DENOMINATOR"
                    sData = Price.DecimalsToDenominator(moMarket.Decimals).ToString()
                Case "DECIMALS"
                    sData = moMarket.Decimals.ToString()

                Case "SETTLEMENT_PRICE"
                    If moMarket.GetSettlement.DisplaySettlement.HasValue Then
                        sData = Price.ToDisplay(moMarket, moMarket.GetSettlement.DisplaySettlement)
                    End If
                Case "SETTLEMENT_DECIMAL"
                    If moMarket.GetSettlement.DisplaySettlement.HasValue Then
                        sData = moMarket.GetSettlement.DisplaySettlement.ToString()
                    End If
                Case "SETTLEMENT_REALDECIMAL"
                    If moMarket.GetSettlement.DisplaySettlement.HasValue Then
                        sData = moMarket.GetSettlement.DisplaySettlement.Value.ToRealDecimal(moMarket).ToString()
                    End If
                Case "SETTLEMENT_TICKS"
                    If moMarket.GetSettlement.DisplaySettlement.HasValue Then
                        sData = moMarket.GetSettlement.DisplaySettlement.Value.ToTicks(moMarket).ToString()
                    End If

                Case "HELDSETTLEMENT_PRICE"
                    If moMarket.GetSettlement.DisplayHeldSettlement.HasValue Then
                        sData = Price.ToDisplay(moMarket, moMarket.GetSettlement.DisplayHeldSettlement)
                    End If
                Case "HELDSETTLEMENT_DECIMAL"
                    If moMarket.GetSettlement.DisplayHeldSettlement.HasValue Then
                        sData = moMarket.GetSettlement.DisplayHeldSettlement.ToString()
                    End If
                Case "HELDSETTLEMENT_REALDECIMAL"
                    If moMarket.GetSettlement.DisplayHeldSettlement.HasValue Then
                        sData = moMarket.GetSettlement.DisplayHeldSettlement.Value.ToRealDecimal(moMarket).ToString()
                    End If

                Case "OPEN_PRICE"
                    If moMarket.GetHighLow.OpenPrice.HasValue Then
                        sData = Price.ToDisplay(moMarket, moMarket.GetHighLow.OpenPrice)
                    End If
                Case "OPEN_DECIMAL"
                    If moMarket.GetHighLow.OpenPrice.HasValue Then
                        sData = moMarket.GetHighLow.OpenPrice.ToString()
                    End If
                Case "OPEN_REALDECIMAL"
                    If moMarket.GetHighLow.OpenPrice.HasValue Then
                        sData = moMarket.GetHighLow.OpenPrice.Value.ToRealDecimal(moMarket).ToString()
                    End If
                Case "OPEN_TICKS"
                    If moMarket.GetHighLow.OpenPrice.HasValue Then
                        sData = moMarket.GetHighLow.OpenPrice.Value.ToTicks(moMarket).ToString()
                    End If

                Case "HIGH_PRICE"
                    If moMarket.GetHighLow.HighPrice.HasValue Then
                        sData = Price.ToDisplay(moMarket, moMarket.GetHighLow.HighPrice)
                    End If
                Case "HIGH_DECIMAL"
                    If moMarket.GetHighLow.HighPrice.HasValue Then
                        sData = moMarket.GetHighLow.HighPrice.ToString()
                    End If
                Case "HIGH_REALDECIMAL"
                    If moMarket.GetHighLow.HighPrice.HasValue Then
                        sData = moMarket.GetHighLow.HighPrice.Value.ToRealDecimal(moMarket).ToString()
                    End If
                Case "HIGH_TICKS"
                    If moMarket.GetHighLow.HighPrice.HasValue Then
                        sData = moMarket.GetHighLow.HighPrice.Value.ToTicks(moMarket).ToString()
                    End If

                Case "LOW_PRICE"
                    If moMarket.GetHighLow.LowPrice.HasValue Then
                        sData = Price.ToDisplay(moMarket, moMarket.GetHighLow.LowPrice)
                    End If
                Case "LOW_DECIMAL"
                    If moMarket.GetHighLow.LowPrice.HasValue Then
                        sData = moMarket.GetHighLow.LowPrice.ToString()
                    End If
                Case "LOW_REALDECIMAL"
                    If moMarket.GetHighLow.LowPrice.HasValue Then
                        sData = moMarket.GetHighLow.LowPrice.Value.ToRealDecimal(moMarket).ToString()
                    End If
                Case "LOW_TICKS"
                    If moMarket.GetHighLow.LowPrice.HasValue Then
                        sData = moMarket.GetHighLow.LowPrice.Value.ToTicks(moMarket).ToString()
                    End If


                Case "BID_PRICE"
                    ' The best bid and offer display strings come straight from the depth, without
                    ' the IsEmpty test the other bid and offer forms apply.
                    sData = moMarket.GetDepth.DisplayBestBidString
                Case "BID_DECIMAL"
                    If Not moMarket.GetDepth.DisplayBestBid.IsEmpty() Then sData = moMarket.GetDepth.DisplayBestBid.Price.ToString()
                Case "BID_REALDECIMAL"
                    If Not moMarket.GetDepth.DisplayBestBid.IsEmpty() Then sData = moMarket.GetDepth.DisplayBestBid.Price.Value.ToRealDecimal(moMarket).ToString()
                Case "BID_TICKS"
                    If Not moMarket.GetDepth.DisplayBestBid.IsEmpty() Then sData = moMarket.GetDepth.DisplayBestBid.Price.Value.ToTicks(moMarket).ToString()
                Case "BID_CASH"
                    If Not moMarket.GetDepth.DisplayBestBid.IsEmpty() Then sData = moMarket.GetDepth.DisplayBestBid.Price.Value.ToCash(moMarket).ToString()

                Case "OFFER_PRICE"
                    sData = moMarket.GetDepth.DisplayBestOfferString
                Case "OFFER_DECIMAL"
                    If Not moMarket.GetDepth.DisplayBestOffer.IsEmpty() Then sData = moMarket.GetDepth.DisplayBestOffer.Price.ToString()
                Case "OFFER_REALDECIMAL"
                    If Not moMarket.GetDepth.DisplayBestOffer.IsEmpty() Then sData = moMarket.GetDepth.DisplayBestOffer.Price.Value.ToRealDecimal(moMarket).ToString()
                Case "OFFER_TICKS"
                    If Not moMarket.GetDepth.DisplayBestOffer.IsEmpty() Then sData = moMarket.GetDepth.DisplayBestOffer.Price.Value.ToTicks(moMarket).ToString()
                Case "OFFER_CASH"
                    If Not moMarket.GetDepth.DisplayBestOffer.IsEmpty() Then sData = moMarket.GetDepth.DisplayBestOffer.Price.Value.ToCash(moMarket).ToString()

                Case "BID_VOLUME"
                    If Not moMarket.GetDepth.DisplayBestBid.IsEmpty() Then sData = moMarket.GetDepth.DisplayBestBid.Volume.ToString()
                Case "OFFER_VOLUME"
                    If Not moMarket.GetDepth.DisplayBestOffer.IsEmpty() Then sData = moMarket.GetDepth.DisplayBestOffer.Volume.ToString()


                Case "LAST_TRADE_PRICE"
                    If moMarket.GetTrade.DisplayLastTradePrice.HasValue Then sData = moMarket.GetTrade.DisplayLastTradePriceString
                Case "LAST_TRADE_DECIMAL"
                    If moMarket.GetTrade.DisplayLastTradePrice.HasValue Then sData = moMarket.GetTrade.DisplayLastTradePrice.ToString()
                Case "LAST_TRADE_REALDECIMAL"
                    If moMarket.GetTrade.DisplayLastTradePrice.HasValue Then sData = moMarket.GetTrade.DisplayLastTradePrice.Value.ToRealDecimal(moMarket).ToString()
                Case "LAST_TRADE_TICKS"
                    If moMarket.GetTrade.DisplayLastTradePrice.HasValue Then sData = moMarket.GetTrade.DisplayLastTradePrice.Value.ToTicks(moMarket).ToString()
                Case "LAST_TRADE_CASH"
                    If moMarket.GetTrade.DisplayLastTradePrice.HasValue Then sData = moMarket.GetTrade.DisplayLastTradePrice.Value.ToCash(moMarket).ToString()

                Case "TOTAL_TRADED_VOLUME"
                    sData = moMarket.GetTrade.TotalTradedVolume.ToString()

                Case "NET_CHANGE_PRICE"
                    If moMarket.GetTrade.NetChange.HasValue Then sData = Price.ToDisplay(moMarket, moMarket.GetTrade.NetChange)
                Case "NET_CHANGE_DECIMAL"
                    If moMarket.GetTrade.NetChange.HasValue Then sData = moMarket.GetTrade.NetChange.ToString()
                Case "NET_CHANGE_REALDECIMAL"
                    If moMarket.GetTrade.NetChange.HasValue Then sData = moMarket.GetTrade.NetChange.Value.ToRealDecimal(moMarket).ToString()
                Case "NET_CHANGE_TICKS"
                    If moMarket.GetTrade.NetChange.HasValue Then sData = moMarket.GetTrade.NetChange.Value.ToTicks(moMarket).ToString()

                Case "LAST_TRADE_VOLUME"
                    sData = moMarket.GetTrade.DisplayLastTradeVolume.ToString()

                Case "MODE"
                    sData = moMarket.GetDepth.Mode.ToString()

                Case "OPEN_INTEREST"
                    sData = moMarket.GetSettlement.OpenInterest.ToString()

                Case "STRIKE_PRICE"
                    ' The strike is formatted against the market returned by GetUnderlyingOrSelf.
                    If moMarket.StrikePrice.HasValue Then sData = Price.ToStrikeDisplay(moMarket.GetUnderlyingOrSelf, moMarket.StrikePrice)
                Case "NET_CHANGE_PERCENT"
                    sData = moMarket.GetTrade.NetChangePercent.ToString()
                Case "NET_CHANGE_SESSION_PRICE"
                    If moMarket.GetTrade.NetChangeSession.HasValue Then sData = Price.ToDisplay(moMarket, moMarket.GetTrade.NetChangeSession)
                Case "NET_CHANGE_SESSION_DECIMAL"
                    If moMarket.GetTrade.NetChangeSession.HasValue Then sData = moMarket.GetTrade.NetChangeSession.ToString()
                Case "NET_CHANGE_SESSION_REALDECIMAL"
                    If moMarket.GetTrade.NetChangeSession.HasValue Then sData = moMarket.GetTrade.NetChangeSession.Value.ToRealDecimal(moMarket).ToString()
                Case "NET_CHANGE_SESSION_PERCENT"
                    sData = moMarket.GetTrade.NetChangeSessionPercent.ToString()

                Case "SESSION_SETTLEMENT_PRICE"
                    If moMarket.GetSettlement().DisplaySessionSettlement.HasValue Then sData = Price.ToDisplay(moMarket, moMarket.GetSettlement.DisplaySessionSettlement)
                Case "SESSION_SETTLEMENT_DECIMAL"
                    If moMarket.GetSettlement().DisplaySessionSettlement.HasValue Then sData = moMarket.GetSettlement.DisplaySessionSettlement.ToString()
                Case "SESSION_SETTLEMENT_REALDECIMAL"
                    If moMarket.GetSettlement().DisplaySessionSettlement.HasValue Then sData = moMarket.GetSettlement.DisplaySessionSettlement.Value.ToRealDecimal(moMarket).ToString()

                Case "EXPIRY_DATE"
                    sData = moMarket.ExpiryDate.ToString()
                Case "LAST_TRADING_DATE"
                    ' Formatted as day, abbreviated month and four-digit year, whereas EXPIRY_DATE
                    ' uses the default ToString.
                    sData = moMarket.LastTradingDate.ToString("d MMM yyyy")
            End Select

            ' Empty results skip encoding, and GetData later substitutes the DDEReplaceEmptyString
            ' setting for them.
            If String.IsNullOrEmpty(sData) Then
                Return ""
            End If

            'respect TextEncoding or Replace Empty String settings
            If GlobalCore.Settings.DDESettings.DDETextEncoding = TextEncodingType.Unicode Then
                'the default is Unicode, say let's check the older open-office setting and convert
                If GlobalCore.Settings.DDESettings.DDEOpenOffice Then
                    sData = DALLEDEX.T4Screen2.DDE.UnicodeToAscii(sData)
                End If

            Else
                ' Outside the Unicode case only the ASCII and UTF32 settings apply a conversion;
                ' any other setting value passes the text through unchanged.
                Select Case GlobalCore.Settings.DDESettings.DDETextEncoding
                    Case TextEncodingType.ASCII
                        sData = DALLEDEX.T4Screen2.DDE.UnicodeToAscii(sData)
                    Case TextEncodingType.UTF32
                        sData = DALLEDEX.T4Screen2.DDE.UnicodeToUTF32(sData)
                End Select
            End If

            Return sData
        End Function

        ''' <summary>
        ''' Serves a DDE item from the cache, upper-casing the name first so link items such as
        ''' Bid_Price match. An unknown item, or a value that is empty or whitespace, is replaced by
        ''' the DDEReplaceEmptyString setting; if that is empty too, the server sends "#N/A".
        ''' </summary>
        Public Function GetData(ByVal psItem As String) As String
            Dim sData As String = ""

            Select Case UCase(psItem)
                Case "DESCRIPTION"
                    sData = msDESCRIPTION

                Case "NUMERATOR"
                    sData = msNUMERATOR
                Case "DENOMINATOR"
                    sData = msDENOMINATOR

                Case "SETTLEMENT_TICKS"
                    sData = msSETTLEMENT_TICKS
                Case "SETTLEMENT_PRICE"
                    sData = msSETTLEMENT_PRICE
                Case "SETTLEMENT_DECIMAL"
                    sData = msSETTLEMENT_DECIMAL
                Case "SETTLEMENT_REALDECIMAL"
                    sData = msSETTLEMENT_REALDECIMAL

                Case "HELDSETTLEMENT_PRICE"
                    sData = msHELDSETTLEMENT_PRICE
                Case "HELDSETTLEMENT_DECIMAL"
                    sData = msHELDSETTLEMENT_DECIMAL
                Case "HELDSETTLEMENT_REALDECIMAL"
                    sData = msHELDSETTLEMENT_REALDECIMAL

                Case "OPEN_TICKS"
                    sData = msOPEN_TICKS
                Case "OPEN_PRICE"
                    sData = msOPEN_PRICE
                Case "OPEN_DECIMAL"
                    sData = msOPEN_DECIMAL
                Case "OPEN_REALDECIMAL"
                    sData = msOPEN_REALDECIMAL

                Case "HIGH_TICKS"
                    sData = msHIGH_TICKS
                Case "HIGH_PRICE"
                    sData = msHIGH_PRICE
                Case "HIGH_DECIMAL"
                    sData = msHIGH_DECIMAL
                Case "HIGH_REALDECIMAL"
                    sData = msHIGH_REALDECIMAL

                Case "LOW_TICKS"
                    sData = msLOW_TICKS
                Case "LOW_PRICE"
                    sData = msLOW_PRICE
                Case "LOW_DECIMAL"
                    sData = msLOW_DECIMAL
                Case "LOW_REALDECIMAL"
                    sData = msLOW_REALDECIMAL

                Case "MODE"
                    sData = msMODE

                Case "TOTAL_TRADED_VOLUME"
                    sData = msTOTAL_TRADED_VOLUME

                Case "LAST_TRADE_VOLUME"
                    sData = msLAST_TRADE_VOLUME
                Case "LAST_TRADE_TICKS"
                    sData = msLAST_TRADE_TICKS
                Case "LAST_TRADE_PRICE"
                    sData = msLAST_TRADE_PRICE
                Case "LAST_TRADE_CASH"
                    sData = msLAST_TRADE_CASH
                Case "LAST_TRADE_DECIMAL"
                    sData = msLAST_TRADE_DECIMAL
                Case "LAST_TRADE_REALDECIMAL"
                    sData = msLAST_TRADE_REALDECIMAL

                Case "BID_VOLUME"
                    sData = msBID_VOLUME
                Case "BID_TICKS"
                    sData = msBID_TICKS
                Case "BID_PRICE"
                    sData = msBID_PRICE
                Case "BID_CASH"
                    sData = msBID_CASH
                Case "BID_DECIMAL"
                    sData = msBID_DECIMAL
                Case "BID_REALDECIMAL"
                    sData = msBID_REALDECIMAL

                Case "OFFER_VOLUME"
                    sData = msOFFER_VOLUME
                Case "OFFER_TICKS"
                    sData = msOFFER_TICKS
                Case "OFFER_PRICE"
                    sData = msOFFER_PRICE
                Case "OFFER_CASH"
                    sData = msOFFER_CASH
                Case "OFFER_DECIMAL"
                    sData = msOFFER_DECIMAL
                Case "OFFER_REALDECIMAL"
                    sData = msOFFER_REALDECIMAL

                Case "NET_CHANGE_TICKS"
                    sData = msNET_CHANGE_TICKS
                Case "NET_CHANGE_PRICE"
                    sData = msNET_CHANGE_PRICE
                Case "NET_CHANGE_DECIMAL"
                    sData = msNET_CHANGE_DECIMAL
                Case "NET_CHANGE_REALDECIMAL"
                    sData = msNET_CHANGE_REALDECIMAL

                Case "OPEN_INTEREST"
                    sData = msOPEN_INTEREST

                Case "STRIKE_PRICE"
                    sData = msSTRIKE_PRICE
                Case "NET_CHANGE_PERCENT"
                    sData = msNET_CHANGE_PERCENT
                Case "NET_CHANGE_SESSION_PRICE"
                    sData = msSESSION_CHANGE_PRICE
                Case "NET_CHANGE_SESSION_DECIMAL"
                    sData = msSESSION_CHANGE_DECIMAL
                Case "NET_CHANGE_SESSION_REALDECIMAL"
                    sData = msSESSION_CHANGE_REALDECIMAL
                Case "NET_CHANGE_SESSION_PERCENT"
                    sData = msSESSION_CHANGE_PERCENT

                Case "SESSION_SETTLEMENT_PRICE"
                    sData = msSESSIONSETTLEMENT_PRICE
                Case "SESSION_SETTLEMENT_DECIMAL"
                    sData = msSESSIONSETTLEMENT_DECIMAL
                Case "SESSION_SETTLEMENT_REALDECIMAL"
                    sData = msSESSIONSETTLEMENT_REALDECIMAL

                Case "EXPIRY_DATE"
                    sData = msEXPIRY_DATE
                Case "LAST_TRADING_DATE"
                    sData = msLAST_TRADING_DATE
            End Select

            If String.IsNullOrWhiteSpace(sData) Then
                sData = GlobalCore.Settings.DDESettings.DDEReplaceEmptyString
            End If

            Return sData
        End Function

        Public ReadOnly Property MarketID() As String
            Get
                If Not moMarket Is Nothing Then
                    Return moMarket.MarketID
                Else
                    Return ""
                End If
            End Get
        End Property

    End Class
#End Region

#Region " AccountWrapper Class Definition "
    ''' <summary>
    ''' Account counterpart of MarketWrapper: caches account items as text, refreshes them on
    ''' account events and reports changed, subscribed items through ItemChanged. Its handlers
    ''' refresh the cache on every account event whether or not anything is subscribed;
    ''' subscriptions only decide which changes are reported.
    ''' </summary>
    Private Class AccountWrapper
        Implements IDisposable

        Public Event ItemChanged(ByVal poWrapper As AccountWrapper, ByVal poItems As ArrayList)

        Private WithEvents moAccount As Account

        Private msDESCRIPTION As String

        Private msACCOUNT As String
        Private msFIRM As String

        Private msSTATUS As String

        Private msPL As String
        Private msUPL As String
        Private msRPL As String
        Private msOVERNIGHT_UPL As String

        Private msCASH As String
        Private msNET_EQUITY As String

        Private msMARGIN As String

        Private msBALANCE As String

        ''' <summary>
        ''' Running count per upper-cased item name; an item present here is reported when its value
        ''' changes.
        ''' </summary>
        Private moSubscriptions As New HashArrayList

        Public ReadOnly Topic As Topic

        Public Sub New(ByVal poAccount As Account, ByVal poTopic As Topic)
            moAccount = poAccount
            Topic = poTopic
        End Sub

        ''' <summary>
        ''' Clearing the WithEvents field detaches the account event handlers; nothing else is
        ''' released.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                moAccount = Nothing

            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Fills every cached item once; DDE.GetAccountWrapper calls it right after storing the
        ''' wrapper.
        ''' </summary>
        Public Sub Init()
            msDESCRIPTION = GetNewData("DESCRIPTION")

            msACCOUNT = GetNewData("ACCOUNT")
            msFIRM = GetNewData("FIRM")

            msSTATUS = GetNewData("STATUS")

            msPL = GetNewData("PL")
            msUPL = GetNewData("UPL")
            msRPL = GetNewData("RPL")
            msOVERNIGHT_UPL = GetNewData("OVERNIGHT_UPL")

            'presuming that these are bid based.
            msCASH = GetNewData("CASH")
            msNET_EQUITY = GetNewData("NET_EQUITY")

            msMARGIN = GetNewData("MARGIN")

            msBALANCE = GetNewData("BALANCE")
        End Sub

        ''' <summary>
        ''' Adds the signed count to the item's running total, dropping the entry unless the total
        ''' stays positive. A first unsubscribe for an item never advised therefore leaves no entry.
        ''' </summary>
        Public Sub Subscribe(ByVal psItem As String, ByVal piCount As Integer)
            Dim sItem As String = UCase(psItem)

            SyncLock moSubscriptions.SyncRoot
                Dim iExistingCount As Integer = 0

                If moSubscriptions.Contains(sItem) Then
                    iExistingCount = moSubscriptions(sItem)
                    moSubscriptions.Remove(sItem)
                End If

                iExistingCount += piCount

                If iExistingCount > 0 Then
                    moSubscriptions.Add(iExistingCount, sItem)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' When the account finishes loading, both refresh handlers run so every cached item is
        ''' current. Items refreshed by both, such as STATUS, CASH and BALANCE, are reported at most
        ''' once, because the second pass sees no change.
        ''' </summary>
        Private Sub moAccount_AccountComplete(ByVal poAccount As APIPlus.Account) Handles moAccount.AccountComplete
            moAccount_AccountDetails(poAccount)
            moAccount_AccountUpdate(poAccount, False)
        End Sub

        ''' <summary>
        ''' Refreshes the identity items plus status, balance and cash, and reports the changed,
        ''' subscribed ones in one event.
        ''' </summary>
        Private Sub moAccount_AccountDetails(ByVal poAccount As APIPlus.Account) Handles moAccount.AccountDetails
            Dim oChanges As New ArrayList

            UpdateIfChanged("DESCRIPTION", msDESCRIPTION, oChanges)

            UpdateIfChanged("ACCOUNT", msACCOUNT, oChanges)
            UpdateIfChanged("FIRM", msFIRM, oChanges)

            UpdateIfChanged("STATUS", msSTATUS, oChanges)

            UpdateIfChanged("BALANCE", msBALANCE, oChanges)

            UpdateIfChanged("CASH", msCASH, oChanges)

            If oChanges.Count > 0 Then
                RaiseEvent ItemChanged(Me, oChanges)
            End If
        End Sub

        ''' <summary>
        ''' Refreshes the status and money items on each account update; pbDueToPosition is not
        ''' consulted.
        ''' </summary>
        Private Sub moAccount_AccountUpdate(ByVal poAccount As APIPlus.Account, ByVal pbDueToPosition As Boolean) Handles moAccount.AccountUpdate
            Dim oChanges As New ArrayList

            UpdateIfChanged("STATUS", msSTATUS, oChanges)

            UpdateIfChanged("PL", msPL, oChanges)
            UpdateIfChanged("UPL", msUPL, oChanges)
            UpdateIfChanged("RPL", msRPL, oChanges)
            UpdateIfChanged("OVERNIGHT_UPL", msOVERNIGHT_UPL, oChanges)

            UpdateIfChanged("CASH", msCASH, oChanges)
            UpdateIfChanged("NET_EQUITY", msNET_EQUITY, oChanges)

            UpdateIfChanged("MARGIN", msMARGIN, oChanges)

            UpdateIfChanged("BALANCE", msBALANCE, oChanges)

            If oChanges.Count > 0 Then
                RaiseEvent ItemChanged(Me, oChanges)
            End If
        End Sub

        ''' <summary>
        ''' Same compare, store and report rule as the market wrapper: the cache is always updated,
        ''' and the item is reported only if subscribed.
        ''' </summary>
        Private Sub UpdateIfChanged(ByVal psItem As String, ByRef psValue As String, ByVal poChanges As ArrayList)
            'New percent and decimal values.
            Dim sNewValue As String = GetNewData(psItem)

            If sNewValue <> psValue Then
                psValue = sNewValue

                If moSubscriptions.Contains(psItem) Then
                    poChanges.Add(psItem)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reads each item from the account's Display object and applies the same text-encoding
        ''' rules as the market wrapper; an unknown item or empty value returns an empty string.
        ''' </summary>
        Private Function GetNewData(ByVal psItem As String) As String
            Dim sData As String = ""

            Select Case UCase(psItem)
                Case "DESCRIPTION"
                    sData = moAccount.Display.Name()

                Case "ACCOUNT"
                    sData = moAccount.Display.Number()
                Case "FIRM"
                    sData = moAccount.Display.Firm()

                Case "STATUS"
                    sData = moAccount.Display.Status()

                Case "PL"
                    sData = moAccount.Display.PL().ToString()
                Case "UPL"
                    sData = moAccount.Display.UPL().ToString()
                Case "RPL"
                    sData = moAccount.Display.RPL().ToString()
                Case "OVERNIGHT_UPL"
                    sData = moAccount.Display.OvernightUPL().ToString()

                Case "CASH"
                    sData = moAccount.Display.Cash().ToString()
                Case "NET_EQUITY"
                    sData = moAccount.Display.NetEquity().ToString()

                Case "MARGIN"
                    sData = moAccount.Display.Margin().ToString()

                Case "BALANCE"
                    sData = moAccount.Display.Balance().ToString()
            End Select

            If String.IsNullOrEmpty(sData) Then
                Return ""
            End If

            'respect TextEncoding or Replace Empty String settings
            If GlobalCore.Settings.DDESettings.DDETextEncoding = TextEncodingType.Unicode Then
                'the default is Unicode, say let's check the older open-office setting and convert
                If GlobalCore.Settings.DDESettings.DDEOpenOffice Then
                    sData = DALLEDEX.T4Screen2.DDE.UnicodeToAscii(sData)
                End If

            Else
                Select Case GlobalCore.Settings.DDESettings.DDETextEncoding
                    Case TextEncodingType.ASCII
                        sData = DALLEDEX.T4Screen2.DDE.UnicodeToAscii(sData)
                    Case TextEncodingType.UTF32
                        sData = DALLEDEX.T4Screen2.DDE.UnicodeToUTF32(sData)
                End Select
            End If

            Return sData
        End Function

        ''' <summary>
        ''' Returns the cached text for an upper-cased item name; unknown items return an empty
        ''' string, which the server sends as "#N/A".
        ''' </summary>
        Public Function GetData(ByVal psItem As String) As String
            Dim sData As String = ""

            Select Case UCase(psItem)
                Case "DESCRIPTION"
                    sData = msDESCRIPTION

                Case "ACCOUNT"
                    sData = msACCOUNT
                Case "FIRM"
                    sData = msFIRM

                Case "STATUS"
                    sData = msSTATUS

                Case "PL"
                    sData = msPL
                Case "UPL"
                    sData = msUPL
                Case "RPL"
                    sData = msRPL
                Case "OVERNIGHT_UPL"
                    sData = msOVERNIGHT_UPL

                Case "CASH"
                    sData = msCASH
                Case "NET_EQUITY"
                    sData = msNET_EQUITY

                Case "MARGIN"
                    sData = msMARGIN

                Case "BALANCE"
                    sData = msBALANCE
            End Select

            Return sData
        End Function

        ''' <summary>
        ''' Returns an empty string once Dispose has cleared the account.
        ''' </summary>
        Public ReadOnly Property AccountID() As String
            Get
                If Not moAccount Is Nothing Then
                    Return moAccount.AccountID
                Else
                    Return ""
                End If
            End Get
        End Property

    End Class
#End Region

#Region " PositionWrapper Class Definition "
    ''' <summary>
    ''' Position counterpart of the account wrapper, refreshed by position updates and by reloads of
    ''' the owning account. Items map to the position's Display values, with fill prices formatted
    ''' for the position's market.
    ''' </summary>
    Private Class PositionWrapper
        Implements IDisposable

        Public Event ItemChanged(ByVal poWrapper As PositionWrapper, ByVal poItems As ArrayList)

        Private WithEvents moPosition As Position
        Private WithEvents moAccount As Account

        Private msDESCRIPTION As String

        Private msNET As String

        Private msPL As String
        Private msUPL As String
        Private msRPL As String
        Private msOVERNIGHT_UPL As String

        Private msMARGIN As String

        Private msBUYS As String
        Private msSELLS As String
        Private msWORKING_BUYS As String
        Private msWORKING_SELLS As String

        Private msWORST As String
        Private msAVGLONGFILL As String
        Private msAVGSHORTFILL As String
        Private msAVGLONGFILLTICKS As String
        Private msAVGSHORTFILLTICKS As String
        Private msDAYAVGLONGFILL As String
        Private msDAYAVGSHORTFILL As String
        Private msDAYAVGLONGFILLTICKS As String
        Private msDAYAVGSHORTFILLTICKS As String

        Private moSubscriptions As New HashArrayList

        Public ReadOnly Topic As Topic

        Public Sub New(ByVal poPosition As Position, ByVal poAccount As Account, ByVal poTopic As Topic)
            moPosition = poPosition
            moAccount = poAccount 'need to hold onto this because otherwise moPosition will be Nothing after a refresh
            Topic = poTopic
        End Sub

        ''' <summary>
        ''' Clearing both WithEvents fields detaches the position and account handlers.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                moPosition = Nothing
                moAccount = Nothing

            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Fills every cached item once after creation; Subscribe does not call it again.
        ''' </summary>
        Public Sub Init()
            msDESCRIPTION = GetNewData("DESCRIPTION")

            msNET = GetNewData("NET")

            msPL = GetNewData("PL")
            msUPL = GetNewData("UPL")
            msRPL = GetNewData("RPL")
            msOVERNIGHT_UPL = GetNewData("OVERNIGHT_UPL")

            msMARGIN = GetNewData("MARGIN")

            msBUYS = GetNewData("BUYS")
            msSELLS = GetNewData("SELLS")
            msWORKING_BUYS = GetNewData("WORKING_BUYS")
            msWORKING_SELLS = GetNewData("WORKING_SELLS")

            msWORST = GetNewData("WORST")
            msAVGSHORTFILL = GetNewData("AVGSHORTFILL")
            msAVGLONGFILL = GetNewData("AVGLONGFILL")
            msAVGSHORTFILLTICKS = GetNewData("AVGSHORTFILLTICKS")
            msAVGLONGFILLTICKS = GetNewData("AVGLONGFILLTICKS")
            msDAYAVGSHORTFILL = GetNewData("DAYAVGSHORTFILL")
            msDAYAVGLONGFILL = GetNewData("DAYAVGLONGFILL")
            msDAYAVGSHORTFILLTICKS = GetNewData("DAYAVGSHORTFILLTICKS")
            msDAYAVGLONGFILLTICKS = GetNewData("DAYAVGLONGFILLTICKS")
        End Sub

        ''' <summary>
        ''' Same running count per upper-cased item as the account wrapper; only items with a
        ''' positive count are reported when they change.
        ''' </summary>
        Public Sub Subscribe(ByVal psItem As String, ByVal piCount As Integer)
            Dim sItem As String = UCase(psItem)

            SyncLock moSubscriptions.SyncRoot
                Dim iExistingCount As Integer = 0

                If moSubscriptions.Contains(sItem) Then
                    iExistingCount = moSubscriptions(sItem)
                    moSubscriptions.Remove(sItem)
                End If

                iExistingCount = iExistingCount + piCount

                If iExistingCount > 0 Then
                    moSubscriptions.Add(iExistingCount, sItem)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Recomputes every item from moPosition and reports the changed, subscribed ones in one
        ''' event. poPosition and pbUPLOnly are not read, so the account reload path can call it
        ''' with Nothing.
        ''' </summary>
        Private Sub moPosition_PositionUpdate(ByVal poPosition As Position, ByVal pbUPLOnly As Boolean) Handles moPosition.PositionUpdate
            Dim oChanges As New ArrayList

            UpdateIfChanged("DESCRIPTION", msDESCRIPTION, oChanges)

            UpdateIfChanged("NET", msNET, oChanges)

            UpdateIfChanged("PL", msPL, oChanges)
            UpdateIfChanged("UPL", msUPL, oChanges)
            UpdateIfChanged("RPL", msRPL, oChanges)
            UpdateIfChanged("OVERNIGHT_UPL", msOVERNIGHT_UPL, oChanges)

            UpdateIfChanged("MARGIN", msMARGIN, oChanges)

            UpdateIfChanged("BUYS", msBUYS, oChanges)
            UpdateIfChanged("SELLS", msSELLS, oChanges)

            UpdateIfChanged("WORKING_BUYS", msWORKING_BUYS, oChanges)
            UpdateIfChanged("WORKING_SELLS", msWORKING_SELLS, oChanges)

            UpdateIfChanged("WORST", msWORST, oChanges)
            UpdateIfChanged("AVGLONGFILL", msAVGLONGFILL, oChanges)
            UpdateIfChanged("AVGSHORTFILL", msAVGSHORTFILL, oChanges)
            UpdateIfChanged("AVGLONGFILLTICKS", msAVGLONGFILLTICKS, oChanges)
            UpdateIfChanged("AVGSHORTFILLTICKS", msAVGSHORTFILLTICKS, oChanges)
            UpdateIfChanged("DAYAVGLONGFILL", msDAYAVGLONGFILL, oChanges)
            UpdateIfChanged("DAYAVGSHORTFILL", msDAYAVGSHORTFILL, oChanges)
            UpdateIfChanged("DAYAVGLONGFILLTICKS", msDAYAVGLONGFILLTICKS, oChanges)
            UpdateIfChanged("DAYAVGSHORTFILLTICKS", msDAYAVGSHORTFILLTICKS, oChanges)

            If oChanges.Count > 0 Then
                RaiseEvent ItemChanged(Me, oChanges)
            End If
        End Sub

        ''' <summary>
        ''' Because the update handler reads only the stored moPosition, Nothing is passed for its
        ''' position argument.
        ''' </summary>
        Private Sub moAccount_AccountComplete(ByVal poAccount As APIPlus.Account) Handles moAccount.AccountComplete
            'cover the reload scenario

            moPosition_PositionUpdate(Nothing, False)
        End Sub

        Private Sub UpdateIfChanged(ByVal psItem As String, ByRef psValue As String, ByVal poChanges As ArrayList)
            'New percent and decimal values.
            Dim sNewValue As String = GetNewData(psItem)

            If sNewValue <> psValue Then
                psValue = sNewValue

                If moSubscriptions.Contains(psItem) Then
                    poChanges.Add(psItem)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Average-fill items are formatted with Price.ToDisplay against the position's market, and
        ''' the other items use ToString on the Display values. Empty results still pass through the
        ''' encoding step, and no replacement string is substituted for them.
        ''' </summary>
        Private Function GetNewData(ByVal psItem As String) As String
            Dim sData As String = ""

            'using a supplied set of field identifiers for this.
            Select Case UCase(psItem)
                Case "DESCRIPTION"
                    sData = moPosition.Display.Market()

                Case "NET"
                    sData = moPosition.Display.Net().ToString()
                Case "PL"
                    sData = moPosition.Display.PL().ToString()
                Case "UPL"
                    sData = moPosition.Display.UPL().ToString()
                Case "RPL"
                    sData = moPosition.Display.RPL().ToString()
                Case "OVERNIGHT_UPL"
                    sData = moPosition.Display.OvernightUPL().ToString()

                Case "MARGIN"
                    sData = moPosition.Display.Margin().ToString()

                Case "BUYS"
                    sData = moPosition.Display.Buys.ToString()
                Case "SELLS"
                    sData = moPosition.Display.Sells.ToString()
                Case "WORKING_BUYS"
                    sData = moPosition.Display.WorkingBuys.ToString()
                Case "WORKING_SELLS"
                    sData = moPosition.Display.WorkingSells.ToString()

                Case "WORST"
                    sData = moPosition.Display.Worst.ToString()
                Case "AVGLONGFILL"
                    sData = Price.ToDisplay(moPosition.Market, moPosition.Display.AllAverageLongPrice())
                Case "AVGSHORTFILL"
                    sData = Price.ToDisplay(moPosition.Market, moPosition.Display.AllAverageShortPrice())
                Case "AVGLONGFILLTICKS"
                    sData = Price.ToDisplay(moPosition.Market, moPosition.Display.AllAverageLongPrice())
                Case "AVGSHORTFILLTICKS"
                    sData = Price.ToDisplay(moPosition.Market, moPosition.Display.AllAverageShortPrice())
                Case "DAYAVGLONGFILL"
                    sData = Price.ToDisplay(moPosition.Market, moPosition.Display.DayAverageLongPrice())
                Case "DAYAVGSHORTFILL"
                    sData = Price.ToDisplay(moPosition.Market, moPosition.Display.DayAverageShortPrice())
                Case "DAYAVGLONGFILLTICKS"
                    sData = Price.ToDisplay(moPosition.Market, moPosition.Display.DayAverageLongPrice())
                Case "DAYAVGSHORTFILLTICKS"
                    sData = Price.ToDisplay(moPosition.Market, moPosition.Display.DayAverageShortPrice())
            End Select

            If String.IsNullOrEmpty(sData) Then
                sData = ""
            End If

            'respect TextEncoding or Replace Empty String settings
            If GlobalCore.Settings.DDESettings.DDETextEncoding = TextEncodingType.Unicode Then
                'the default is Unicode, say let's check the older open-office setting and convert
                If GlobalCore.Settings.DDESettings.DDEOpenOffice Then
                    sData = DALLEDEX.T4Screen2.DDE.UnicodeToAscii(sData)
                End If

            Else
                Select Case GlobalCore.Settings.DDESettings.DDETextEncoding
                    Case TextEncodingType.ASCII
                        sData = DALLEDEX.T4Screen2.DDE.UnicodeToAscii(sData)
                    Case TextEncodingType.UTF32
                        sData = DALLEDEX.T4Screen2.DDE.UnicodeToUTF32(sData)
                End Select
            End If

            Return sData
        End Function

        ''' <summary>
        ''' Serves a cached item by upper-cased name; an unknown item or empty value returns an
        ''' empty string, which the server sends as "#N/A".
        ''' </summary>
        Public Function GetData(ByVal psItem As String) As String
            Dim sData As String = ""

            'using a supplied set of field identifiers for this.
            Select Case UCase(psItem)
                Case "DESCRIPTION"
                    sData = msDESCRIPTION

                Case "NET"
                    sData = msNET

                Case "PL"
                    sData = msPL
                Case "UPL"
                    sData = msUPL
                Case "RPL"
                    sData = msRPL
                Case "OVERNIGHT_UPL"
                    sData = msOVERNIGHT_UPL

                Case "MARGIN"
                    sData = msMARGIN

                Case "BUYS"
                    sData = msBUYS
                Case "SELLS"
                    sData = msSELLS
                Case "WORKING_BUYS"
                    sData = msWORKING_BUYS
                Case "WORKING_SELLS"
                    sData = msWORKING_SELLS

                Case "WORST"
                    sData = msWORST

                Case "AVGLONGFILL"
                    sData = msAVGLONGFILL
                Case "AVGSHORTFILL"
                    sData = msAVGSHORTFILL
                Case "AVGLONGFILLTICKS"
                    sData = msAVGLONGFILLTICKS
                Case "AVGSHORTFILLTICKS"
                    sData = msAVGSHORTFILLTICKS

                Case "DAYAVGLONGFILL"
                    sData = msDAYAVGLONGFILL
                Case "DAYAVGSHORTFILL"
                    sData = msDAYAVGSHORTFILL
                Case "DAYAVGLONGFILLTICKS"
                    sData = msDAYAVGLONGFILLTICKS
                Case "DAYAVGSHORTFILLTICKS"
                    sData = msDAYAVGSHORTFILLTICKS
            End Select

            Return sData
        End Function

        ''' <summary>
        ''' Reads through moPosition, so it returns an empty string once Dispose has cleared the
        ''' position.
        ''' </summary>
        Public ReadOnly Property MarketID() As String
            Get
                If Not moPosition Is Nothing Then
                    Return moPosition.Market.MarketID
                Else
                    Return ""
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads through moPosition as well, returning an empty string after Dispose.
        ''' </summary>
        Public ReadOnly Property AccountID() As String
            Get
                If Not moPosition Is Nothing Then
                    Return moPosition.Account.AccountID
                Else
                    Return ""
                End If
            End Get
        End Property

    End Class
#End Region

End Class
