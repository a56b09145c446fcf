' Acts as the market-data hub for a Host: it owns the exchange list, market list and chart
' manager, routes incoming server messages to them by message type, and raises events for chart
' replies, RFQs, subscription counts and firm snapshots. Series data for contracts arrives in firm
' and user contract-data messages and is either loaded straight into a Contract or parked in two
' per-contract caches that callers read and empty through the TryGet and Clear methods. Chart
' requests go out through the chart manager tagged with a fresh GUID, and its replies come back
' through one handler that either raises an event or wakes ValidateChartDataCache. A background
' thread started in the constructor and stopped in Dispose updates contract trade dates each
' minute and, when the user is in the ANTS1 role, saves series and user-data changes every few
' seconds.
Option Explicit On
Option Infer On

Imports System.Collections.Concurrent
Imports System.Threading
Imports DALLEDEX.Messages
Public Class MarketData
    Implements IDisposable

    ''' <summary>
    ''' One expiry's worth of series data as the caller holds it; SaveFirmContractData and
    ''' SaveUserContractData copy ExpiryDate, Data and Deleted field by field into the outgoing
    ''' message's expiry items.
    ''' </summary>
    Public Class ExpiryData
        Public ExpiryDate As Integer
        Public Data As String
        Public Deleted As Deleted
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Fills all three fields at once; the parameterless constructor leaves them at their
        ''' defaults for the caller to set.
        ''' </summary>
        Public Sub New(piExpiryDate As Integer, psData As String, penDeleted As Deleted)
            ExpiryDate = piExpiryDate
            Data = psData
            Deleted = penDeleted
        End Sub
    End Class

#Region "Events"
    ''' <summary>
    ''' The three Friend chart events are raised only from moChartManager_ProcessChartData, one per
    ''' reply message type, after the reply's RequestID and Status have been traced.
    ''' </summary>
    Friend Event ChartDataBatchResponse(poMsg As MsgChartDataBatch)
    Friend Event ContractDataResponse(poMsg As MsgChartContractData)
    Friend Event ConsolidatedChartDataResponse(poMsg As MsgChartConsolidatedData)
    Public Event ChartDataResponseLegacy(poData As MarketChartData)
    Public Event MarketRFQ(poMarket As Market, penBuySell As BuySell, piVolume As Integer, psID As String, pdTime As Date)
    Public Event SubscriptionCountChange()
    Public Event FirmSnapshotChange()
#End Region

#Region "Private Member Variables"
    Private moHost As Host
    Private WithEvents moChartManager As ChartManager
    Private WithEvents moMarkets As MarketList
    Private moExchanges As ExchangeList
    ''' <summary>
    ''' Replaced wholesale by each SubscriptionCount message, so the four count properties always
    ''' read the latest server figures; until the first such message they read a freshly constructed
    ''' MsgSubscriptionCount.
    ''' </summary>
    Private moSubscriptionCount As New MsgSubscriptionCount
    ''' <summary>
    ''' Set when a RejectedMarkets message arrives and cleared by ProcessSubscriptionCount once it
    ''' has started resubscribing rejected markets, so one rejection triggers at most one
    ''' resubscribe pass.
    ''' </summary>
    Private mbRejectedMarkets As Boolean = False
    Private moContractUpdateThread As Thread
    ''' <summary>
    ''' The only stop signal for OnContractUpdateThread, which checks it once per loop, so the
    ''' thread can take up to about a second to notice it.
    ''' </summary>
    Private mbQuitting As Boolean = False
    ''' <summary>
    ''' Stays Nothing until the first FirmSnapshot message; TryGetContract and
    ''' TryGetClearingExchange return False until then.
    ''' </summary>
    Private moFirmSnapshot As MsgFirmSnapshot = Nothing

    ''' <summary>
    ''' Outstanding CreateUDS requests keyed by RequestID, added by SendUDS and removed when the
    ''' matching response is processed.
    ''' </summary>
    Private moCreateUDS As New ConcurrentDictionary(Of String, CreateUDS)
    ''' <summary>
    ''' Serialises ValidateChartDataCache so only one caller runs the check and later callers see
    ''' mbCacheValidated already set.
    ''' </summary>
    Private ReadOnly moCacheSync As New Object
    ''' <summary>
    ''' Wait/Pulse monitor shared by ValidateChartDataCache, which waits on it, and the chart
    ''' handler, which stores moCacheGeneration and pulses it.
    ''' </summary>
    Private ReadOnly moCacheWaitSync As New Object
    Private mbCacheValidated As Boolean = False
    Private moCacheGeneration As MsgChartCacheGeneration = Nothing
    ''' <summary>
    ''' Current-trade-date series waiting to be loaded, keyed first by Contract.UniqueKey and then
    ''' by SeriesID; a later series with the same SeriesID overwrites the earlier one.
    ''' </summary>
    Private moSeriesLoadCache As New ConcurrentDictionary(Of String, ConcurrentDictionary(Of String, SeriesMessageInfo))
    ''' <summary>
    ''' Same layout as moSeriesLoadCache but filled only from the two history messages, for
    ''' prior-trade-date series.
    ''' </summary>
    Private moSeriesPrevLoadCache As New ConcurrentDictionary(Of String, ConcurrentDictionary(Of String, SeriesMessageInfo))
#End Region

#Region "Properties"
    Public ReadOnly Property Host As Host
        Get
            Return moHost
        End Get
    End Property

    Friend ReadOnly Property ChartManager As ChartManager
        Get
            Return moChartManager
        End Get
    End Property

    Public ReadOnly Property Markets As MarketList
        Get
            Return moMarkets
        End Get
    End Property

    Public ReadOnly Property Exchanges As ExchangeList
        Get
            Return moExchanges
        End Get
    End Property

    Public ReadOnly Property MarketDepthSubscriptionCount As Integer
        Get
            Return moSubscriptionCount.Depth
        End Get
    End Property

    Public ReadOnly Property MarketMaxDepthSubscriptionCount As Integer
        Get
            Return moSubscriptionCount.MaxDepth
        End Get
    End Property

    Public ReadOnly Property MarketTradeSubscriptionCount As Integer
        Get
            Return moSubscriptionCount.Trade
        End Get
    End Property

    Public ReadOnly Property MarketMaxTradeSubscriptionCount As Integer
        Get
            Return moSubscriptionCount.MaxTrade
        End Get
    End Property
#End Region

#Region "Constructor / Destructor"
    ''' <summary>
    ''' The collections and chart manager are built before the thread starts because
    ''' OnContractUpdateThread begins walking moExchanges straight away.
    ''' </summary>
    Friend Sub New(poHost As Host)
        moHost = poHost
        moMarkets = New MarketList(moHost, True)
        moExchanges = New ExchangeList(moHost)

        moChartManager = New ChartManager(moHost)

        moContractUpdateThread = ThreadUtil.CreateThread(AddressOf OnContractUpdateThread, "MarketData::TradeDate", True)
        moContractUpdateThread.Start()
    End Sub

    ''' <summary>
    ''' The quit flag is set before the thread is stopped so its loop ends on its own at the next
    ''' check; the chart manager is disconnected and dropped only if it still exists, which makes a
    ''' second Dispose skip that step.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        mbQuitting = True
        ThreadUtil.StopThread(moContractUpdateThread)

        If moChartManager IsNot Nothing Then
            moChartManager.Disconnect()
            moChartManager = Nothing
        End If
    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Looks the contract up through its exchange and returns Nothing when either the exchange or
    ''' the contract is unknown.
    ''' </summary>
    Public Function GetContract(psExchangeID As String, psContractID As String) As Contract
        Dim oContract As Contract = Nothing

        ' In the simulator, an exchange whose MarketDataType is None yields no contract, which
        ' then lets the "DL" fallback below take over.
        If moHost.Settings.ServerType = APIServerType.APISimulator Then ' if we're in sim then 
            Dim oEx As Exchange = moExchanges.Item(psExchangeID)
            If oEx IsNot Nothing AndAlso oEx.MarketDataType <> ExchangeMarketDataType.None Then
                oContract = oEx.Contracts.Item(psContractID)
            End If
            ' The fallback retries once with "DL" put in front of the exchange ID, e.g. "CME"
            ' becomes "DLCME"; the StartsWith("DL") test stops an already prefixed ID from being
            ' prefixed again. It runs only when IsSimOver2Weeks holds.
            If oContract Is Nothing AndAlso moHost.UserData.IsSimOver2Weeks AndAlso (Not psExchangeID.StartsWith("DL")) Then
                oContract = moHost.MarketData.GetContract("DL" & psExchangeID, psContractID)
                If oContract IsNot Nothing Then
                    Trace.WriteLine(String.Format("MarketData::GetContract Returning delayed [{0}\{1}] instead of unavailable [{2}\{3}]", oContract.ExchangeID, oContract.ContractID, psExchangeID, psContractID), "T4APIPlus")
                End If
            End If
        Else
            ' Outside the simulator the exchange's MarketDataType is not checked and there is no
            ' fallback.
            Dim oExchange As Exchange = moExchanges.Item(psExchangeID)
            If oExchange IsNot Nothing Then
                oContract = oExchange.Contracts.Item(psContractID)
            End If
        End If

        Return oContract
    End Function

    ''' <summary>
    ''' All three overloads only build a MarketLoader; this one passes an empty market-details
    ''' string, and the loader itself does the lookup.
    ''' </summary>
    Public Function GetMarket(psExchangeID As String, psContractID As String, psMarketID As String, pbAllowAlternate As Boolean, Optional poTag As Object = Nothing) As MarketLoader
        Return New MarketLoader(moHost, psExchangeID, psContractID, psMarketID, "", pbAllowAlternate, poTag)
    End Function
    Public Function GetMarket(psExchangeID As String, psContractID As String, psMarketID As String, psMarketDetails As String, pbAllowAlternate As Boolean, Optional poTag As Object = Nothing) As MarketLoader
        Return New MarketLoader(moHost, psExchangeID, psContractID, psMarketID, psMarketDetails, pbAllowAlternate, poTag)
    End Function
    Public Function GetMarket(psExchangeID As String, psContractID As String, psMarketID As String, psMarketDetails As String, pfAlternateComparer As Predicate(Of Market), Optional poTag As Object = Nothing) As MarketLoader
        Return New MarketLoader(moHost, psExchangeID, psContractID, psMarketID, psMarketDetails, pfAlternateComparer, poTag)
    End Function

    ''' <summary>
    ''' Matches on the part of the prefix before the first underscore plus "_", e.g. "CME_X" and
    ''' "CME" both become "CME_", so any exchange whose ID starts with that text qualifies. The
    ''' first market in list order whose MarketRef is equal wins; Nothing is returned when none
    ''' match or when an error is logged.
    ''' </summary>
    Public Function GetMarketByRef(psExchangePrefix As String, psMarketRef As String) As Market
        Try
            Dim aSplit() As String = psExchangePrefix.Split("_"c)
            Dim sCheck As String = aSplit(0) & "_"

            For Each oMarket As Market In Markets
                If oMarket.Exchange.ExchangeID.StartsWith(sCheck) AndAlso oMarket.MarketRef = psMarketRef Then
                    Return oMarket
                End If
            Next
        Catch ex As Exception
            Trace.WriteLine(String.Format("MarketData::GetMarketByRef [{0}, {1}] Error: {2}", psExchangePrefix, psMarketRef, ex.ToString), "Error")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Needs any one of the Charting, ANTS1 or ANTSAuto2 roles, otherwise it logs and returns
    ''' Nothing. It only builds the request object; sending goes through SendUDS.
    ''' </summary>
    Public Function CreateUDS(penStrategyType As StrategyType, poAccount As Account) As CreateUDS
        If (Not moHost.UserData.InRoleCharting) AndAlso (Not Host.UserData.InRoleANTS1) AndAlso (Not Host.UserData.InRoleANTSAuto2) Then
            Trace.WriteLine("MarketData::CreateUDS User does not have Advanced Data or Options Pro permission", "T4APIPlus")
            Return Nothing
        End If
        Dim oStrategy As New CreateUDS(Me, penStrategyType, poAccount)

        Return oStrategy
    End Function
    ''' <summary>
    ''' Registers the strategy by RequestID before sending so the response can find it. If that
    ''' RequestID is already pending, TryAdd fails and the method returns False without sending
    ''' anything.
    ''' </summary>
    Friend Function SendUDS(poStrategy As CreateUDS) As Boolean
        Dim bResult As Boolean = False

        If moCreateUDS.TryAdd(poStrategy.RequestID, poStrategy) Then
            Trace.WriteLine($"MarketData::SendUDS: {XMLUtil.FormatXML(poStrategy.Details.ToXML)}", "T4APIPlus")
            bResult = Host.SendMessage(poStrategy.Details, False)
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Removes the pending request whatever the outcome, so each RequestID is answered at most
    ''' once; a response whose RequestID is not pending is only logged as a warning.
    ''' </summary>
    Private Sub ProcessCreateUDSResponse(poMessage As Message)
        Dim oResponse As MsgCreateUDSResponse = poMessage
        Dim oStrat As CreateUDS = Nothing

        moCreateUDS.TryRemove(oResponse.RequestID, oStrat)
        If oStrat IsNot Nothing Then
            Trace.WriteLine($"MarketData::ProcessCreateUDSResponse: {XMLUtil.FormatXML(oResponse.ToXML)}", "T4APIPlus")
            oStrat.ProcessCreateUDSResponse(oResponse)
        Else
            Trace.WriteLine($"MarketData::ProcessCreateUDSResponse Request not found: {XMLUtil.FormatXML(oResponse.ToXML)}", "Warning")
        End If
    End Sub

    ''' <summary>
    ''' Exchanges are initialised before markets; an exception from any one stops the rest and is
    ''' only logged.
    ''' </summary>
    Friend Sub InitialiseConnectionData()
        Try
            moExchanges.InitialiseConnectionData()

            For Each oMarket As Market In moMarkets
                oMarket.InitialiseConnectionData()
            Next
        Catch ex As Exception
            Trace.WriteLine(String.Format("MarketData::InitialiseConnectionData Error: {0}", ex.ToString), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors InitialiseConnectionData in the same order, and an exception likewise stops the
    ''' remaining markets.
    ''' </summary>
    Friend Sub DeInitialiseConnectionData()
        Try
            moExchanges.DeInitialiseConnectionData()

            For Each oMarket As Market In moMarkets
                oMarket.DeInitialiseConnectionData()
            Next
        Catch ex As Exception
            Trace.WriteLine(String.Format("MarketData::DeInitialiseConnectionData Error: {0}", ex.ToString), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches each server message by type; an exception from any handler is caught and logged
    ''' so one bad message cannot end the caller's receive path.
    ''' </summary>
    Friend Sub Message(poMessage As Message)
        Try
            Select Case poMessage.MessageType
                Case MessageType.RejectedMarkets
                    ' The flag is raised before the list handles the rejection so that the next
                    ' SubscriptionCount message tries to resubscribe.
                    mbRejectedMarkets = True
                    moMarkets.Message(poMessage)

                Case MessageType.OrderBookImplied,
                    MessageType.Heartbeat,
                    MessageType.OrderBook,
                    MessageType.Trade,
                    MessageType.PriceLevelRepair,
                    MessageType.BOChange,
                    MessageType.HistoricData,
                    MessageType.ImpliedRelated,
                    MessageType.ImpliedRemove,
                    MessageType.MarketDepth, MessageType.MarketDepthTrade, MessageType.MarketSettlement, MessageType.MarketHighLow,
                    MessageType.MarketPriceLimits, MessageType.MarketTradeVolume, MessageType.MarketTradeHistory, MessageType.MarketSnapshot,
                    MessageType.MarketByOrderSnapshot, MessageType.MarketByOrderUpdate, MessageType.MarketByOrderReject,
                    MessageType.MarketDepthSubscribeReject, MessageType.MarketDetailsReport
                    moMarkets.Message(poMessage)

                Case MessageType.MarketAdd,
                    MessageType.MarketModify,
                    MessageType.MarketDelete
                    moMarkets.Message(poMessage)

                Case MessageType.MarketIdent
                    moMarkets.ProcessIdent(poMessage)

                Case MessageType.MarketDetails
                    ProcessDetails(poMessage)

                Case MessageType.MarketDetailsMulti
                    ProcessDetailsMulti(poMessage)

                Case MessageType.MarketRFQ
                    ProcessRFQ(poMessage)

                Case MessageType.ExchangeDetails
                    moExchanges.ProcessExchangeDetails(poMessage)

                Case MessageType.ExchangeAdd,
                    MessageType.ExchangeModify,
                    MessageType.ExchangeDelete,
                    MessageType.ExchangeBlackList
                    moExchanges.Message(poMessage)

                Case MessageType.FirmContractData
                    ProcessFirmContractData(poMessage)

                Case MessageType.FirmContractDataHistory
                    ProcessFirmContractDataHistory(poMessage)

                Case MessageType.UserContractData
                    ProcessUserContractData(poMessage)

                Case MessageType.UserContractDataHistory
                    ProcessUserContractDataHistory(poMessage)

                Case MessageType.ContractLockAdd,
                MessageType.ContractLockModify,
                MessageType.ContractLockDelete,
                MessageType.ContractPointModify,
                MessageType.ContractPointDelete
                    moExchanges.Message(poMessage)

                Case MessageType.CreateUDSResponse
                    ProcessCreateUDSResponse(poMessage)

                Case MessageType.SubscriptionCount
                    ProcessSubscriptionCount(poMessage)

                ' Chart data requests are not acted on here; their XML is traced only while a
                ' debugger is attached.
                Case MessageType.ChartDataRequest
                    If Debugger.IsAttached Then
                        WarnTrace(poMessage.ToXML)
                    End If
                Case MessageType.FirmSnapshot
                    ProcessFirmSnapshot(poMessage)
                ' Types with no branch above are logged as errors and otherwise ignored.
                Case Else
                    Trace.WriteLine("MarketData::Message Unexpected MessageType: " & poMessage.MessageType.ToString, "Error")
            End Select
        Catch ex As Exception
            Trace.WriteLine(String.Format("MarketData::Message Error: {0}", ex.ToString), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' The market list applies the details first; the owning contract is told only when a market
    ''' comes back.
    ''' </summary>
    Private Sub ProcessDetails(poMessage As Message)
        Dim oMarket As Market = moMarkets.ProcessDetails(poMessage)
        If oMarket IsNot Nothing Then
            oMarket.Contract.ProcessMarketDetails(oMarket)
        End If
    End Sub

    ''' <summary>
    ''' The market list processes every market in the message even when the contract cannot be
    ''' resolved; in that case the contract step is skipped. The lookup goes through GetContract, so
    ''' the simulator's "DL" fallback applies.
    ''' </summary>
    Private Sub ProcessDetailsMulti(poMessage As Message)
        Dim oMessage As MsgMarketDetailsMulti = poMessage
        Dim oMarkets As List(Of Market) = moMarkets.ProcessDetailsMulti(poMessage)

        Dim oContract As Contract = GetContract(oMessage.ExchangeID, oMessage.ContractID)
        If oContract IsNot Nothing Then
            oContract.ProcessMarketDetailsMulti(oMarkets, oMessage.Expired)
        End If
    End Sub

    ''' <summary>
    ''' The market handles the RFQ before the public MarketRFQ event is raised; an RFQ for an
    ''' unknown MarketID raises no event.
    ''' </summary>
    Private Sub ProcessRFQ(poMessage As Message)
        Dim oMsg As MsgMarketRFQ = poMessage
        Dim oMarket As Market = moMarkets.Item(oMsg.MarketID)

        If oMarket IsNot Nothing Then
            oMarket.ProcessRFQ(oMsg)
            RaiseEvent MarketRFQ(oMarket, oMsg.BuySell, oMsg.Volume, oMsg.RFQID, oMsg.Time)
        Else
            Trace.WriteLine("MarketData::ProcessRFQ Market not found: [" & oMsg.MarketID & "]", "Error")
        End If
    End Sub

    ''' <summary>
    ''' Each exchange in the login response goes through the same ProcessExchangeDetails used for
    ''' ExchangeDetails messages; an exception stops the remaining exchanges.
    ''' </summary>
    Friend Sub ProcessLoginResponse(poMsg As MsgLoginResponse2)
        Try
            For Each oExchange As MsgLoginResponse2.Exchange In poMsg.Exchanges
                moExchanges.ProcessExchangeDetails(oExchange)
            Next
        Catch ex As Exception
            Trace.WriteLine(String.Format("MarketData::ProcessLoginResponse Error : {0}", ex.ToString), "Error")
        End Try
    End Sub

    Friend Sub IncrementMarketCount()
        moHost.Performance.IncrementMarketCount()
    End Sub

    ''' <summary>
    ''' Any exception from the performance counter is swallowed, unlike IncrementMarketCount, which
    ''' lets it reach the caller.
    ''' </summary>
    Friend Sub DecrementMarketCount()
        Try
            moHost.Performance.DecrementMarketCount()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' All the picker methods below open a modal form and hand back its result; if the form throws,
    ''' the caller's default is returned, or assigned to the output and False returned.
    ''' </summary>
    Public Function ContractPicker(Optional ByRef psTitle As String = "", Optional ByRef psPrompt As String = "", Optional ByRef poDefault As Contract = Nothing, Optional poContractTypes As List(Of ContractType) = Nothing, Optional poExcludeClearingExchanges As List(Of String) = Nothing) As Contract
        Try
            Dim frmContractPicker2 As New frmContractPicker2

            Return frmContractPicker2.DisplayContract(moHost, psTitle, psPrompt, poDefault, poContractTypes, poExcludeClearingExchanges)
        Catch ex As Exception
        End Try
        Return poDefault
    End Function
    Public Function ContractExpiryPicker(ByRef poOutput As List(Of ContractExpiry), Optional ByRef psTitle As String = "", Optional ByRef psPrompt As String = "", Optional ByRef poDefault As List(Of ContractExpiry) = Nothing, Optional poExcludeClearingExchanges As List(Of String) = Nothing) As Boolean
        Try
            Dim frmContractExpiryPicker2 As New frmContractExpiryPicker2

            Return frmContractExpiryPicker2.DisplayContractExpiry(moHost, psTitle, psPrompt, poDefault, poOutput)
        Catch ex As Exception
            poOutput = poDefault
            Return False
        End Try
    End Function
    Public Function ContractMultiPicker(ByRef poOutput As List(Of Contract), Optional ByRef psTitle As String = "", Optional ByRef psPrompt As String = "", Optional ByRef poDefault As List(Of Contract) = Nothing, Optional poContractTypes As List(Of ContractType) = Nothing, Optional poExcludeClearingExchanges As List(Of String) = Nothing) As Boolean
        Try
            Dim frmContractMultiPicker2 As New frmContractMultiPicker2

            Return frmContractMultiPicker2.DisplayContractMulti(moHost, psTitle, psPrompt, poDefault, poContractTypes, poExcludeClearingExchanges, poOutput)
        Catch ex As Exception
            poOutput = poDefault
            Return False
        End Try
    End Function

    Public Function MarketPickerMulti(Optional ByRef psTitle As String = "", Optional ByRef psPrompt As String = "", Optional ByRef poDefault As List(Of Market) = Nothing, Optional ByRef poFindMarket As Market = Nothing, Optional piMaxMarkets As Integer? = Nothing) As List(Of Market)
        Try
            Dim frmContractPicker2 As New frmContractPicker2

            Return frmContractPicker2.DisplayMarketMulti(moHost, psTitle, psPrompt, poDefault, poFindMarket, piMaxMarkets)
        Catch ex As Exception
        End Try
        Return poDefault
    End Function

    ''' <summary>
    ''' poDefault is not given to the form; it is returned only when showing the form throws.
    ''' </summary>
    Public Function MarketPickerChart(Optional ByRef psTitle As String = "", Optional ByRef psPrompt As String = "", Optional ByRef poDefault As Market = Nothing) As Object
        Dim oResult As Object = Nothing
        Try
            Dim frmContractPicker2 As New frmContractPicker2

            oResult = frmContractPicker2.DisplayMarketChart(moHost, psTitle, psPrompt)
            Return oResult
        Catch ex As Exception
            oResult = poDefault
        End Try

        Return oResult
    End Function

    Public Function ExchangePicker(Optional ByRef psTitle As String = "", Optional ByRef psPrompt As String = "", Optional ByRef poDefault As List(Of Exchange) = Nothing, Optional ByRef poFindExchange As Exchange = Nothing) As List(Of Exchange)
        Try
            Dim frmExcangePicker As New frmExcangePicker

            Return frmExcangePicker.DisplayExchangeMulti(moHost, psTitle, psPrompt, poDefault, poFindExchange)
        Catch ex As Exception
        End Try
        Return poDefault
    End Function

    ''' <summary>
    ''' Each of the three request methods stamps a fresh GUID as RequestID and returns it so the
    ''' caller can match it against the RequestID of the later response event. An empty string means
    ''' the chart manager refused the request.
    ''' </summary>
    Public Function RequestConsolidatedChartData(psExchangeID As String, psContractID As String, pdtTradeDate As Date, penRequestingApplication As ChartDataRequestApplication) As String

        Dim oRequest As New MsgChartConsolidatedDataRequest

        oRequest.RequestID = Guid.NewGuid.ToString()
        oRequest.ExchangeID = psExchangeID
        oRequest.ContractID = psContractID
        oRequest.TradeDate = pdtTradeDate
        oRequest.RequestingApplication = penRequestingApplication

        Tracing.InfoTrace("MarketData.RequestConsolidatedChartData(), ExchangeID: {0}, ContractID: {1}, TradeDate: {2:MM/dd/yyyy}, RequestID: {3}",
                          psExchangeID, psContractID, pdtTradeDate, oRequest.RequestID)

        If ChartManager.RequestChartData(oRequest) Then
            Return oRequest.RequestID
        End If

        Return String.Empty

    End Function

    Public Function RequestMarketTradeVolumeData(psExchangeID As String, psContractID As String, pdtTradeDate As Date) As String

        Dim oRequest As New MsgChartContractDataRequest

        oRequest.RequestID = Guid.NewGuid.ToString
        oRequest.ExchangeID = psExchangeID
        oRequest.ContractID = psContractID
        oRequest.TradeDate = pdtTradeDate

        Tracing.InfoTrace("MarketData.RequestMarketTradeVolumeData(), ExchangeID: {0}, ContractID: {1}, TradeDate: {2:MM/dd/yyyy}, RequestID: {3}",
                          psExchangeID, psContractID, pdtTradeDate, oRequest.RequestID)

        If ChartManager.RequestChartData(oRequest) Then
            Return oRequest.RequestID
        End If

        Return String.Empty

    End Function

    ''' <summary>
    ''' The date range and session times are copied as given; the trace prints only the date parts
    ''' of the range and the hour and minute of the session times.
    ''' </summary>
    Public Function RequestChartDataBatch(psExchangeID As String, psContractID As String, psMarketID As String,
                                          penDataType As ChartDataType, pdtStartDate As Date, pdtEndDate As Date,
                                          pdtSessStartTime As Date, pdtSessEndTime As Date, penRequestingApplication As ChartDataRequestApplication) As String

        Dim oRequest As New MsgChartDataBatchRequest

        oRequest.RequestID = Guid.NewGuid().ToString()
        oRequest.ExchangeID = psExchangeID
        oRequest.ContractID = psContractID
        oRequest.MarketID = psMarketID
        oRequest.DataType = penDataType
        oRequest.TradeDateStart = pdtStartDate
        oRequest.TradeDateEnd = pdtEndDate
        oRequest.SessionStartTime = pdtSessStartTime
        oRequest.SessionEndTime = pdtSessEndTime
        oRequest.RequestingApplication = penRequestingApplication

        Tracing.InfoTrace("MarketData.RequestChartDataBatch(), RequestID: {0}, ExchangeID: {1}, ContractID: {2}, MarketID: [{3}], DataType: {4}, StartDate: {5:MM/dd/yyyy}, EndDate: {6:MM/dd/yyyy}, Session: {7:HH:mm} to {8:HH:mm}, For: {9}",
                          oRequest.RequestID, psExchangeID, psContractID, psMarketID, penDataType, pdtStartDate, pdtEndDate, pdtSessStartTime, pdtSessEndTime, penRequestingApplication)

        If ChartManager.RequestChartData(oRequest) Then
            Return oRequest.RequestID
        End If

        Return String.Empty

    End Function


    ''' <summary>
    ''' Runs once per instance: Finally sets mbCacheValidated even on the early returns and on
    ''' errors, so a disabled, empty or unanswered cache is not checked again.
    ''' </summary>
    Public Sub ValidateChartDataCache()

        SyncLock moCacheSync
            If Not mbCacheValidated Then
                Try
                    If Not ChartDataCacheManager.GetConfiguredDiskCacheEnabled() Then
                        Tracing.InfoTrace("MarketData.ValidateChartDataCache(), Cache not enabled.")
                        Return
                    End If
                    ' A Date.MinValue maximum generation is treated as an empty cache, and nothing
                    ' is asked of the server.
                    Dim oCacheManager As New ChartDataCacheManager(ChartDataCacheManager.GetConfiguredDiskCache(), ChartDataCacheManager.CacheMode.Enabled)

                    Dim dtMaxGeneration As Date = oCacheManager.RetrieveMaxCacheGeneration()

                    If dtMaxGeneration = Date.MinValue Then
                        Tracing.InfoTrace("MarketData.ValidateChartDataCache(), Cache empty.")
                        Return
                    End If

                    Tracing.InfoTrace("MarketData.ValidateChartDataCache(), Requesting expired generation list from server. Max generation: {0:MM/dd/yyyy HH:mm:ss}",
                                      dtMaxGeneration)

                    ' The request is sent while this lock is held, so the reply handler cannot
                    ' take the lock and pulse until Wait releases it; this keeps a fast reply from
                    ' being missed.
                    SyncLock moCacheWaitSync

                        Dim oRequest As New MsgChartCacheGenerationRequest
                        oRequest.CurrentGeneration = dtMaxGeneration

                        If Not ChartManager.RequestChartData(oRequest) Then
                            Return
                        End If

                        '' Wait 30 seconds for the response.
                        Threading.Monitor.Wait(moCacheWaitSync, 30000)

                    End SyncLock

                    ' With a reply, expired generations are purged only if it lists at least one
                    ' exchange; an empty list does nothing and is not logged. No reply within the
                    ' 30 seconds leaves moCacheGeneration Nothing and logs an error.
                    If moCacheGeneration IsNot Nothing AndAlso moCacheGeneration.ExchangeGenerations.Count > 0 Then
                        '' Remove expired generations.
                        oCacheManager.PurgeExpiredCacheGenerations(moCacheGeneration)
                    ElseIf moCacheGeneration Is Nothing Then
                        Tracing.ErrorTrace("MarketData.ValidateChartDataCache(), No response from server.")
                    End If
                Catch ex As Exception
                    Tracing.ErrorTrace("MarketData.ValidateChartDataCache(), Error: {0}", ex)
                Finally
                    '' Set this to true regardless.
                    mbCacheValidated = True
                    Tracing.InfoTrace("MarketData.ValidateChartDataCache(), Cache validated.")
                End Try
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sorts chart-manager replies by concrete type: three types become Friend events and the
    ''' cache-generation reply wakes ValidateChartDataCache; any other type is ignored.
    ''' </summary>
    Private Sub moChartManager_ProcessChartData(poMessage As Message) Handles moChartManager.ProcessChartData
        If TypeOf poMessage Is MsgChartContractData Then
            Dim oMessage As MsgChartContractData = CType(poMessage, MsgChartContractData)
            Tracing.InfoTrace("MarketData.moChartManager_ProcessChartData(), RequestID: {0}, Status: {1}",
                              oMessage.RequestID, oMessage.Status)
            RaiseEvent ContractDataResponse(oMessage)
        ElseIf TypeOf poMessage Is MsgChartDataBatch Then
            Dim oMessage As MsgChartDataBatch = CType(poMessage, MsgChartDataBatch)
            Tracing.InfoTrace("MarketData.moChartManager_ProcessChartData(), RequestID: {0}, Status: {1}",
                              oMessage.RequestID, oMessage.Status)
            RaiseEvent ChartDataBatchResponse(oMessage)
        ElseIf TypeOf poMessage Is MsgChartConsolidatedData Then
            Dim oMessage As MsgChartConsolidatedData = CType(poMessage, MsgChartConsolidatedData)
            Tracing.InfoTrace("MarketData.moChartManager_ProcessChartData(), RequestID: {0}, Status: {1}",
                              oMessage.RequestID, oMessage.Status)
            RaiseEvent ConsolidatedChartDataResponse(oMessage)

        ElseIf TypeOf poMessage Is MsgChartCacheGeneration Then

            ' Taking the same lock that ValidateChartDataCache waits on stores the reply before
            ' the waiter wakes, so it sees the new moCacheGeneration.
            SyncLock moCacheWaitSync
                moCacheGeneration = CType(poMessage, MsgChartCacheGeneration)
                Tracing.InfoTrace("MarketData.moChartManager_ProcessChartData(), Recieved chart cache generation data.")
                Threading.Monitor.Pulse(moCacheWaitSync)
            End SyncLock

        End If
    End Sub

#End Region
#Region "Firm Snapshot"
    ''' <summary>
    ''' Reads from the latest firm snapshot by contract ID; oContract is left unchanged when there
    ''' is no snapshot yet.
    ''' </summary>
    Public Function TryGetContract(psContractID As String, ByRef oContract As MsgFirmSnapshot.Contract) As Boolean
        Dim bRet As Boolean = False
        If moFirmSnapshot IsNot Nothing Then
            bRet = moFirmSnapshot.Contracts.TryGetValue(psContractID, oContract)
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Same as TryGetContract, keyed by exchange ID in the snapshot's clearing exchanges.
    ''' </summary>
    Public Function TryGetClearingExchange(psExchangeID As String, ByRef oClearingExchange As MsgFirmSnapshot.ClearingExchange) As Boolean
        Dim bRet As Boolean = False
        If moFirmSnapshot IsNot Nothing Then
            bRet = moFirmSnapshot.ClearingExchanges.TryGetValue(psExchangeID, oClearingExchange)
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' A later snapshot replaces the earlier one whole, and FirmSnapshotChange is raised only when
    ''' the message really is a MsgFirmSnapshot.
    ''' </summary>
    Private Sub ProcessFirmSnapshot(poMessage As Message)
        Try
            Dim oMsg As MsgFirmSnapshot = TryCast(poMessage, MsgFirmSnapshot)
            If oMsg IsNot Nothing Then
                moFirmSnapshot = oMsg
                RaiseEvent FirmSnapshotChange()
            End If

        Catch ex As Exception
            Trace.WriteLine(String.Format("Contract::ProcessFirmSnapshot Error: {0}", ex.ToString), "Error")
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' The firm name stored with each series is the parent firm when the message's FirmID equals
    ''' the master user's ParentFirmID, and the user's own firm otherwise.
    ''' </summary>
    Private Sub ProcessFirmContractData(poMessage As Message)
        Try
            Dim oData As MsgFirmContractData = poMessage
            Dim sFirmID As String = moHost.UserData.MasterUser.Firm
            If oData.FirmID = moHost.UserData.MasterUser.ParentFirmID Then sFirmID = moHost.UserData.MasterUser.ParentFirm

            For Each oSeriesData As MsgFirmContractData.SeriesItem In oData.Series
                Dim oContract As Contract = GetContract(oSeriesData.ExchangeID, oSeriesData.ContractID)
                If oContract IsNot Nothing Then
                    ' During master-login processing, a series with series settings is cached
                    ' while the contract's market list is still incomplete and loaded straight
                    ' away once it is complete; a series without series settings is dropped.
                    ' Outside login processing every series is loaded directly.
                    If moHost.ProcessingMasterLoginSuccess = True Then
                        Dim oSeries As New SeriesMessageInfo(oSeriesData.UniqueID, sFirmID, MarketDataStorageType.Firm, oSeriesData.ExchangeID, oSeriesData.ContractID, oSeriesData.Expiries)
                        If oSeries.HasSeriesSettings Then
                            If Not oContract.MarketListComplete Then
                                Dim moseries As ConcurrentDictionary(Of String, SeriesMessageInfo) = Nothing
                                If Not moSeriesLoadCache.TryGetValue(oContract.UniqueKey, moseries) Then
                                    moseries = New ConcurrentDictionary(Of String, SeriesMessageInfo)
                                    moSeriesLoadCache(oContract.UniqueKey) = moseries
                                End If
                                moseries(oSeries.SeriesID) = oSeries
                            Else
                                oContract.LoadSeries(oSeries)
                            End If
                        End If
                    Else
                        Dim oSeries As New SeriesMessageInfo(oSeriesData.UniqueID, sFirmID, MarketDataStorageType.Firm, oSeriesData.ExchangeID, oSeriesData.ContractID, oSeriesData.Expiries)
                        oContract.LoadSeries(oSeries)
                    End If
                End If
            Next
        Catch ex As Exception
            Trace.WriteLine(String.Format("Contract::ProcessFirmContractData Error: {0}", ex.ToString), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Runs in two passes: series carrying key values are loaded into their contracts at once, and
    ''' the rest are kept back for the second pass.
    ''' </summary>
    Private Sub ProcessUserContractData(poMessage As Message)
        Try
            Dim oData As MsgUserContractData = poMessage
            Dim oDeferedSeries As New List(Of SeriesMessageInfo)

            For Each oSeriesData As MsgUserContractData.SeriesItem In oData.Series
                Dim oSeries As New SeriesMessageInfo(oSeriesData.UniqueID, moHost.UserData.MasterUser.Firm, MarketDataStorageType.User, oSeriesData.ExchangeID, oSeriesData.ContractID, oSeriesData.Expiries)

                If oSeries.HasKeyValues Then
                    Dim oContract As Contract = GetContract(oSeries.ExchangeID, oSeries.ContractID)
                    If oContract IsNot Nothing Then oContract.LoadKeyValues(oSeries)
                Else
                    oDeferedSeries.Add(oSeries)
                End If
            Next

            ' A held-back series is cached for its contract only if it has series or profile
            ' settings; series with neither, or for an unknown contract, are dropped.
            For Each oSeries As SeriesMessageInfo In oDeferedSeries
                If oSeries.HasSeriesSettings OrElse oSeries.HasProfileSettings Then
                    Dim oContract As Contract = GetContract(oSeries.ExchangeID, oSeries.ContractID)
                    If oContract IsNot Nothing Then
                        Dim moseries As ConcurrentDictionary(Of String, SeriesMessageInfo) = Nothing
                        If Not moSeriesLoadCache.TryGetValue(oContract.UniqueKey, moseries) Then
                            moseries = New ConcurrentDictionary(Of String, SeriesMessageInfo)
                            moSeriesLoadCache(oContract.UniqueKey) = moseries
                        End If
                        moseries(oSeries.SeriesID) = oSeries
                    End If
                End If
            Next
        Catch ex As Exception
            Trace.WriteLine(String.Format("MarketData::ProcessUserContractData Error: {0}", ex.ToString), "Error")
        End Try
    End Sub


    ''' <summary>
    ''' Unlike ProcessFirmContractData, nothing is loaded directly: every series with series or
    ''' profile settings is cached in moSeriesPrevLoadCache, whatever the login state.
    ''' </summary>
    Private Sub ProcessFirmContractDataHistory(poMessage As Message)
        Try
            Dim oData As MsgFirmContractDataHistory = poMessage
            Dim sFirmID As String = moHost.UserData.MasterUser.Firm
            If oData.FirmID = moHost.UserData.MasterUser.ParentFirmID Then sFirmID = moHost.UserData.MasterUser.ParentFirm

            For Each oSeriesData As MsgFirmContractDataHistory.SeriesItem In oData.Series
                Dim oSeries As New SeriesMessageInfo(oSeriesData.UniqueID, sFirmID, MarketDataStorageType.Firm, oSeriesData.ExchangeID, oSeriesData.ContractID, oSeriesData.Expiries)
                If oSeries.HasSeriesSettings OrElse oSeries.HasProfileSettings Then
                    Dim oContract As Contract = GetContract(oSeries.ExchangeID, oSeries.ContractID)
                    If oContract IsNot Nothing Then
                        Dim moseries As ConcurrentDictionary(Of String, SeriesMessageInfo) = Nothing
                        If Not moSeriesPrevLoadCache.TryGetValue(oContract.UniqueKey, moseries) Then
                            moseries = New ConcurrentDictionary(Of String, SeriesMessageInfo)
                            moSeriesPrevLoadCache(oContract.UniqueKey) = moseries
                        End If
                        moseries(oSeries.SeriesID) = oSeries
                    End If
                End If

            Next

        Catch ex As Exception
            Trace.WriteLine(String.Format("Contract::ProcessFirmContractDataHistory Error: {0}", ex.ToString), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Follows ProcessUserContractData, except that key values go to LoadKeyValuesPriorTradeDate
    ''' and held-back series go to moSeriesPrevLoadCache.
    ''' </summary>
    Private Sub ProcessUserContractDataHistory(poMessage As Message)
        Try
            Dim oData As MsgUserContractDataHistory = poMessage
            Dim oDeferedSeries As New List(Of SeriesMessageInfo)

            Dim oSeriesData As MsgUserContractDataHistory.SeriesItem = Nothing
            For Each oSeriesData In oData.Series
                Dim oSeries As New SeriesMessageInfo(oSeriesData.UniqueID, moHost.UserData.MasterUser.Firm, MarketDataStorageType.User, oSeriesData.ExchangeID, oSeriesData.ContractID, oSeriesData.Expiries)

                If oSeries.HasKeyValues Then
                    Dim oContract As Contract = GetContract(oSeriesData.ExchangeID, oSeriesData.ContractID)
                    If oContract IsNot Nothing Then oContract.LoadKeyValuesPriorTradeDate(oSeries)
                Else
                    oDeferedSeries.Add(oSeries)
                End If
            Next

            For Each oSeries As SeriesMessageInfo In oDeferedSeries
                If oSeries.HasSeriesSettings OrElse oSeries.HasProfileSettings Then
                    Dim oContract As Contract = GetContract(oSeries.ExchangeID, oSeries.ContractID)
                    If oContract IsNot Nothing Then
                        Dim moseries As ConcurrentDictionary(Of String, SeriesMessageInfo) = Nothing
                        If Not moSeriesPrevLoadCache.TryGetValue(oContract.UniqueKey, moseries) Then
                            moseries = New ConcurrentDictionary(Of String, SeriesMessageInfo)
                            moSeriesPrevLoadCache(oContract.UniqueKey) = moseries
                        End If
                        moseries(oSeries.SeriesID) = oSeries
                    End If
                End If
            Next
        Catch ex As Exception
            Trace.WriteLine(String.Format("Contract::ProcessUserContractDataHistory Error: {0}", ex.ToString), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Needs the ANTSEditor role and throws otherwise. Sends one series whose expiries come out in
    ''' the SortedList's ascending key order, each stamped with the master user's name.
    ''' </summary>
    Public Sub SaveFirmContractData(psUniqueID As String, poContract As Contract, poExpiries As SortedList(Of Integer, ExpiryData))
        If moHost.UserData.InRoleANTSEditor = False Then Throw New Exception("User does not have ANTSEditor permission")
        Dim oMessage As New MsgFirmContractData
        Dim oSeries As New MsgFirmContractData.SeriesItem
        oMessage.Series.Add(oSeries)
        oSeries.UniqueID = psUniqueID
        oSeries.ExchangeID = poContract.ExchangeID
        oSeries.ContractID = poContract.ContractID
        For Each oEx As ExpiryData In poExpiries.Values
            Dim oM As MsgFirmContractData.ExpiryItem = New MsgFirmContractData.ExpiryItem
            oM.ExpiryDate = oEx.ExpiryDate
            oM.Data = oEx.Data
            oM.Deleted = oEx.Deleted
            oM.UserName = moHost.UserData.MasterUser.Username
            oSeries.Expiries.Add(oM)
        Next
        moHost.SendMessage(oMessage, False)
    End Sub

    ''' <summary>
    ''' Needs the ANTS1 role and throws otherwise; builds the same single-series message as
    ''' SaveFirmContractData but without a user name on the expiries.
    ''' </summary>
    Public Sub SaveUserContractData(psUniqueID As String, poContract As Contract, poExpiries As SortedList(Of Integer, ExpiryData))
        If moHost.UserData.InRoleANTS1 = False Then Throw New Exception("User does not have ANTS permission")
        Dim oMessage As New MsgUserContractData
        Dim oSeries As New MsgUserContractData.SeriesItem
        oMessage.Series.Add(oSeries)
        oSeries.UniqueID = psUniqueID
        oSeries.ExchangeID = poContract.ExchangeID
        oSeries.ContractID = poContract.ContractID
        For Each oEx As ExpiryData In poExpiries.Values
            Dim oM As MsgUserContractData.ExpiryItem = New MsgUserContractData.ExpiryItem
            oM.ExpiryDate = oEx.ExpiryDate
            oM.Data = oEx.Data
            oM.Deleted = oEx.Deleted
            oSeries.Expiries.Add(oM)
        Next
        moHost.SendMessage(oMessage, False)
    End Sub

    ''' <summary>
    ''' Returns a new list holding a snapshot of the contract's cached series and leaves the cache
    ''' itself unchanged; seriesinfolist is left alone when nothing is cached. A Nothing contract is
    ''' caught and logged, giving False.
    ''' </summary>
    Public Function TryGetSeriesInfo(contract As Contract, ByRef seriesinfolist As List(Of SeriesMessageInfo)) As Boolean
        Dim Result As Boolean = False
        Try
            Dim oseriesList As New List(Of SeriesMessageInfo)
            Dim moseries As ConcurrentDictionary(Of String, SeriesMessageInfo) = Nothing
            If moSeriesLoadCache.TryGetValue(contract.UniqueKey, moseries) Then
                oseriesList.AddRange(moseries.Values)
                seriesinfolist = oseriesList
                Result = True
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("MarketData::TryGetSeriesInfo Error: {0}", ex.ToString), "Error")
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Drops every cached series for the contract at once; a Nothing contract is ignored.
    ''' </summary>
    Public Sub ClearSeriesInfo(Contract As Contract)
        If Contract IsNot Nothing Then
            Dim moseries As ConcurrentDictionary(Of String, SeriesMessageInfo) = Nothing
            moSeriesLoadCache.TryRemove(Contract.UniqueKey, moseries)
        End If
    End Sub

    ''' <summary>
    ''' The prior-trade-date counterpart of TryGetSeriesInfo, reading moSeriesPrevLoadCache.
    ''' </summary>
    Public Function TryGetSeriesPrevInfo(contract As Contract, ByRef seriesinfolist As List(Of SeriesMessageInfo)) As Boolean
        Dim Result As Boolean = False
        Try
            Dim oseriesList As New List(Of SeriesMessageInfo)
            Dim moseries As ConcurrentDictionary(Of String, SeriesMessageInfo) = Nothing
            If moSeriesPrevLoadCache.TryGetValue(contract.UniqueKey, moseries) Then
                oseriesList.AddRange(moseries.Values)
                seriesinfolist = oseriesList
                Result = True
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("MarketData::TryGetSeriesPrevInfo Error: {0}", ex.ToString), "Error")
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' The prior-trade-date counterpart of ClearSeriesInfo.
    ''' </summary>
    Public Sub ClearSeriesPrevInfo(Contract As Contract)
        If Contract IsNot Nothing Then
            Dim moseries As ConcurrentDictionary(Of String, SeriesMessageInfo) = Nothing
            moSeriesPrevLoadCache.TryRemove(Contract.UniqueKey, moseries)
        End If
    End Sub

    ''' <summary>
    ''' Subscribers are told of the new counts before any resubscribing begins, and the resubscribe
    ''' pass runs only if a rejection was seen and depth is still below its maximum.
    ''' </summary>
    Private Sub ProcessSubscriptionCount(poMessage As Message)
        moSubscriptionCount = poMessage
        RaiseEvent SubscriptionCountChange()

        If mbRejectedMarkets AndAlso moSubscriptionCount.Depth < moSubscriptionCount.MaxDepth Then
            Dim iReloadedCount As Integer
            ' Cleared before the loop, so markets still rejected after the loop stopped wait for
            ' the next RejectedMarkets message.
            mbRejectedMarkets = False
            iReloadedCount = 0

            For Each oMarket As Market In moMarkets
                iReloadedCount += oMarket.ResubscribeIfRejected()

                ' This is checked after each market has resubscribed. Example: Depth 8,
                ' MaxDepth 10. The loop continues while the reloaded total is 1 or less and
                ' stops once it reaches 2.
                If iReloadedCount + moSubscriptionCount.Depth >= moSubscriptionCount.MaxDepth Then Exit For
            Next
        End If
    End Sub

    'this thread updates the contract trade dates and saves changes to the defined series and user data
    Private Sub OnContractUpdateThread()
        ' Runs until Dispose sets mbQuitting, waking about once a second; an exception in one pass
        ' is logged and the next pass carries on.
        Trace.WriteLine("MarketData::OnContractUpdateThread Starting")

        Dim sLast As String = ""
        Dim sCheck As String
        Dim dtKeyValueRefresh As Date = DateTime.MinValue 'we will limit the refresh of key values to every 3 seconds or so
        Dim dtNow As Date

        While mbQuitting = False
            Try
                dtNow = moHost.RemoteTime
                ' The day and hour:minute text changes once a minute, e.g. 14:05:59 and 14:06:00
                ' give different strings, so trade dates are updated on the first pass of each new
                ' minute, including the first pass after start.
                sCheck = String.Format("{0:dd HH:mm}", dtNow)

                If sCheck <> sLast Then
                    ' Update contract dates every minute
                    sLast = sCheck
                    For Each oExchange As Exchange In moExchanges
                        For Each oContract As Contract In oExchange.Contracts
                            oContract.UpdateTradeDate(dtNow)
                        Next
                    Next
                End If

                ' Because the test is strictly later than now plus three seconds and the loop
                ' sleeps a second, saves come roughly every three to four seconds.
                If moHost.UserData.InRoleANTS1 AndAlso dtNow > dtKeyValueRefresh Then
                    dtKeyValueRefresh = dtNow.AddSeconds(3) 'add 3 seconds
                    ' Contracts are gathered into their own list first, so the save calls run over
                    ' that list and not over the exchange collections.
                    Dim moContracts As New List(Of Contract)
                    For Each oExchange As Exchange In moExchanges
                        For Each oContract As Contract In oExchange.Contracts
                            moContracts.Add(oContract)
                        Next
                    Next

                    For Each oc As Contract In moContracts
                        oc.SaveSeriesChanges(False) 'save any changes to the defined series
                        oc.SaveUserDataChanges(False)
                    Next
                End If

            Catch ex As Exception
                Trace.WriteLine("MarketData::OnContractUpdateThread Error: " & ex.ToString, "Error")
            End Try

            Thread.Sleep(1000)
        End While

        Trace.WriteLine("MarketData::OnContractUpdateThread Finished")
    End Sub

    ''' <summary>
    ''' Picks a relation set: an OOF contract uses its own options relations; any other contract
    ''' uses its underlying's options relations when one of its relations is OOF with priority 5,
    ''' giving none if it has no underlying, and its own otherwise. The contract itself is then
    ''' skipped and the rest are resolved through GetContract, so unknown ones are left out.
    ''' </summary>
    Public Function GetRelatedContracts(contract As Contract) As List(Of Contract)
        Dim CLst As New List(Of Contract)
        Try
            If (contract IsNot Nothing) Then
                Dim rels As New List(Of ContractRelation)
                If contract.ContractType = ContractType.OOF Then
                    rels = contract.Relations.GetOptionsRelations
                Else
                    Dim fndpriority5 As Boolean = False
                    For Each cr As ContractRelation In contract.Relations
                        If cr.ContractType = ContractType.OOF AndAlso cr.Priority = 5 Then
                            fndpriority5 = True
                            Exit For
                        End If
                    Next
                    If fndpriority5 Then
                        Dim Underlying As Contract = contract.Underlying
                        If Underlying IsNot Nothing Then
                            rels = Underlying.Relations.GetOptionsRelations
                        End If
                    Else
                        rels = contract.Relations.GetOptionsRelations
                    End If
                End If
                For Each crel As ContractRelation In rels
                    ' A relation counts as the contract itself only when both the exchange ID and
                    ' the contract ID are equal.
                    If (crel.ExchangeID <> contract.ExchangeID OrElse crel.ContractID <> contract.ContractID) Then
                        Dim rcontract As Contract = Me.GetContract(crel.ExchangeID, crel.ContractID)
                        If (rcontract IsNot Nothing) Then
                            CLst.Add(rcontract)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            Trace.WriteLine("MarketData::GetContractAndRelated Error: " & ex.ToString, "Error")
        End Try
        Return CLst
    End Function

End Class
