' Represents a real-market contract whose properties read through to the most recent server
' details message. The constructor and ProcessContractDetails both deserialize that message's JSON
' into ContractDetails and feed its relations into a ContractRelationList. Derived values, the
' trade date and the two margin ratios, are cached lazily and cleared whenever a new details
' message arrives, so the next read rebuilds them. RequestSnapshot sends one snapshot request per
' exchange group, or a single ungrouped request, and registers each request as pending under one
' shared ContractSnapshotData. The Subscribe*Imp overrides each send a single subscribe or
' unsubscribe message and report whether sending succeeded.
Imports T4.Connection
Imports T4.Exceptions
Imports T4.Definitions
Imports T4.Collatedlist
Imports T4.CollatedOrderedList
Imports T4.Historic
Imports DALLEDEX.Messages
Imports System
Imports System.ComponentModel
Imports T4.Extensions
Imports T4.Utilities

Public Class ContractReal
    Inherits Contract

#Region "Consts"
#End Region ' Consts

#Region "Members"

    ''' <summary>
    ''' Current details message. Almost every overridden property dereferences it, and
    ''' ProcessContractDetails replaces it wholesale.
    ''' </summary>
    Private moDetails As MsgContractDetails2
    ''' <summary>
    ''' Never Nothing after construction or an update, because a Nothing deserialization result
    ''' falls back to an empty ContractDetails.
    ''' </summary>
    Private moContractDetails As ContractDetails
    Private moRelations As ContractRelationList
    ''' <summary>
    ''' Lazily built by the TradeDate getter from the day-change fields of moDetails. It is reset to
    ''' Nothing on each details update.
    ''' </summary>
    Private moTradeDate As TradeDate

    ''' <summary>
    ''' Cached initial-to-maintenance ratios. Nothing means either not yet computed or not
    ''' computable from the current margins. Both are reset by ProcessContractDetails.
    ''' </summary>
    Private mdblMarginMaintenanceToInitialPercentageHedge As Double?
    Private mdblMarginMaintenanceToInitialPercentageSpec As Double?

#End Region ' Members

#Region "Constructor"

    Friend Sub New(ByVal poHost As Host,
                 ByVal poExchange As Exchange,
                 ByVal poDetails As MsgContractDetails2)
        ' Tells the base class that this contract is a real market, not a synthetic one.
        MyBase.New(poHost, poExchange, MarketType.Real)

        ' Assigned first, because the overridden properties dereference moDetails and the calls
        ' below run after it is set.
        moDetails = poDetails

        UpdateTradeDate(Host.RemoteTime)

        ' Newtonsoft returns Nothing for JSON that deserializes to null, so the fallback below
        ' keeps Details non-null.
        moContractDetails = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ContractDetails)(moDetails.DetailsJSON)
        If moContractDetails Is Nothing Then
            moContractDetails = New ContractDetails
        End If

        ' The relation list's constructor immediately loads the relations in this message, keyed
        ' by each relation's Priority.
        moRelations = New ContractRelationList(Host, Me, poDetails)
        ' Runs only after details, parsed details and relations are all in place.
        Init()
    End Sub ' New

#End Region 'Constructor

#Region "Friend Properties"

    Friend Overrides ReadOnly Property MsgContractDetails As MsgContractDetails2
        Get
            Return moDetails
        End Get
    End Property ' MsgContractDetails

#End Region ' Friend Properties

#Region "Public Properties"

    Public Overrides ReadOnly Property ContractID As String
        Get
            Return moDetails.ContractID
        End Get
    End Property ' ContractID

    Public Overrides ReadOnly Property ContractType As ContractType
        Get
            Return moDetails.ContractType
        End Get
    End Property ' ContractType

    Public Overrides ReadOnly Property InternalDescription As String
        Get
            Return moDetails.Description
        End Get
    End Property ' InternalDescription

    ''' <summary>
    ''' A blank or whitespace-only clearing code falls back to ContractID. For example, "  " yields
    ''' the contract ID.
    ''' </summary>
    Public Overrides ReadOnly Property ClearingCode As String
        Get
            If Not String.IsNullOrWhiteSpace(moDetails.ClearingCode) Then
                Return moDetails.ClearingCode
            Else
                Return ContractID
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same fallback as ClearingCode: a blank floor code returns ContractID.
    ''' </summary>
    Public Overrides ReadOnly Property FloorCode As String
        Get
            If Not String.IsNullOrWhiteSpace(moDetails.FloorCode) Then
                Return moDetails.FloorCode
            Else
                Return ContractID
            End If
        End Get
    End Property

    ''' <summary>
    ''' Inverts the message's Disabled flag, so a contract is enabled unless the server marks it
    ''' disabled.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled As Boolean
        Get
            Return Not moDetails.Disabled

        End Get
    End Property ' Enabled


    ''' <summary>
    ''' Delegates loading to the contract's market list and passes the retry flag through unchanged.
    ''' </summary>
    Protected Overrides Sub RequestMarketList(pbRetry As Boolean)
        Markets.LoadMarkets(pbRetry)


    End Sub

    ''' <summary>
    ''' Loads expired outright markets through their own list, passing the retry flag through
    ''' unchanged.
    ''' </summary>
    Protected Overrides Sub RequestExpiredOutrightMarketList(ByVal pbRetry As Boolean)
        ExpiredOutrightMarkets.LoadMarkets(pbRetry)

    End Sub

    Public Overrides ReadOnly Property Relations As ContractRelationList
        Get
            Return moRelations
        End Get
    End Property

    ''' <summary>
    ''' Built on first read from the day-change time, its exceptions and the alternate time. The
    ''' result is reused until ProcessContractDetails clears it.
    ''' </summary>
    Public Overrides ReadOnly Property TradeDate As TradeDate

        Get
            If moTradeDate Is Nothing Then
                moTradeDate = New TradeDate(moDetails.DayChangeTime,
                                           moDetails.DayChangeTimeExceptions,
                                           moDetails.DayChangeTimeAlt)
            End If
            Return moTradeDate
        End Get
    End Property ' TradeDate

    Public Overrides ReadOnly Property Currency As String
        Get
            Return moDetails.Currency
        End Get
    End Property ' Currency

    ''' <summary>
    ''' Looks up the currency object by the code held in the Currency property.
    ''' </summary>
    Public Overrides Function GetCurrency() As Currency
        Return Host.CurrencyData.GetCurrency(Currency)
    End Function 'GetCurrency

    Public Overrides ReadOnly Property Category As CategoryType
        Get
            Return moDetails.Category
        End Get
    End Property

#Region "Public Yield Properties"

    Public Overrides ReadOnly Property YieldYears As Integer
        Get
            Return moDetails.YieldYears
        End Get
    End Property ' YieldYears

    Public Overrides ReadOnly Property YieldParValue As Double
        Get
            Return moDetails.YieldParValue
        End Get
    End Property ' YieldParValue

    Public Overrides ReadOnly Property YieldRate As Double
        Get
            Return moDetails.YieldRate
        End Get
    End Property ' YieldRate

    Public Overrides ReadOnly Property YieldValueDenominator As Integer
        Get
            Return moDetails.YieldValueDenominator
        End Get
    End Property ' YieldValueDenominator

    Public Overrides ReadOnly Property YieldRedemption As Double
        Get
            Return moDetails.YieldRedemption
        End Get
    End Property ' YieldRedemption

    Public Overrides ReadOnly Property YieldPaymentsPerYear As Double
        Get
            Return moDetails.YieldPaymentsPerYear
        End Get
    End Property ' YieldPaymentsPerYear

    Public Overrides ReadOnly Property YieldBasis As Integer
        Get
            Return moDetails.YieldBasis
        End Get
    End Property ' YieldBasis

#End Region ' Public Yield Properties

    Public Overrides ReadOnly Property Details As ContractDetails
        Get
            Return moContractDetails
        End Get
    End Property

    Protected Overrides ReadOnly Property TradingScheduleData As String
        Get
            Return moDetails.TradingSchedule
        End Get
    End Property

    ''' <summary>
    ''' The margin properties return the message's values as they are. Whether each is a percentage
    ''' or an absolute number is carried by PercentOrNumber.IsPercentage.
    ''' </summary>
    Public Overrides ReadOnly Property MarginMaintToInit As PercentOrNumber
        Get

            Return moDetails.MarginMaintToInit

        End Get
    End Property ' MarginMaintToInit

    Public Overrides ReadOnly Property MarginVolScan As PercentOrNumber
        Get
            Return moDetails.MarginVolScan
        End Get
    End Property ' MarginVolScan

    Public Overrides ReadOnly Property MarginSOM As PercentOrNumber
        Get
            Return moDetails.MarginSOM
        End Get
    End Property ' MarginSOM

    Public Overrides ReadOnly Property MarginInitialSpec As PercentOrNumber
        Get
            Return moDetails.MarginInitialSpec
        End Get
    End Property ' SpecInitialMargin

    Public Overrides ReadOnly Property MarginMaintenanceSpec As PercentOrNumber
        Get
            Return moDetails.MarginMaintenanceSpec
        End Get
    End Property ' SpecMaintenanceMargin


    Public Overrides ReadOnly Property MarginInitialHedge As PercentOrNumber
        Get
            Return moDetails.MarginInitialHedge
        End Get
    End Property ' HedgeInitialMargin


    Public Overrides ReadOnly Property MarginMaintenanceHedge As PercentOrNumber
        Get
            Return moDetails.MarginMaintenanceHedge
        End Get
    End Property ' HedgeMaintenanceMargin

    ''' <summary>
    ''' Computed at most once per details message, as initial divided by maintenance hedge margin.
    ''' For example, 1100 / 1000 gives 1.1, not 110. It stays Nothing, and is retried on every read,
    ''' unless both margins have values, neither is a percentage and maintenance is above zero. The
    ''' zero check keeps the division defined.
    ''' </summary>
    Public Overrides ReadOnly Property MarginMaintenanceToInitialPercentageHedge As Double?
        Get
            If Not mdblMarginMaintenanceToInitialPercentageHedge.HasValue AndAlso
               MarginInitialHedge.HasValue AndAlso
               MarginMaintenanceHedge.HasValue AndAlso
               MarginMaintenanceHedge.Value > 0 AndAlso
               Not MarginInitialHedge.IsPercentage AndAlso
               Not MarginMaintenanceHedge.IsPercentage Then
                mdblMarginMaintenanceToInitialPercentageHedge = CDbl(MarginInitialHedge.Value / MarginMaintenanceHedge.Value)
            End If
            Return mdblMarginMaintenanceToInitialPercentageHedge
        End Get
    End Property ' MarginMaintenanceToInitialPercentageHedge

    ''' <summary>
    ''' Same rule as the hedge ratio, applied to the speculative margins. For example, initial 2200
    ''' and maintenance 2000 give 1.1.
    ''' </summary>
    Public Overrides ReadOnly Property MarginMaintenanceToInitialPercentageSpec As Double?
        Get
            If Not mdblMarginMaintenanceToInitialPercentageSpec.HasValue AndAlso
               MarginInitialSpec.HasValue AndAlso
               MarginMaintenanceSpec.HasValue AndAlso
               MarginMaintenanceSpec.Value > 0 AndAlso
               Not MarginInitialSpec.IsPercentage AndAlso
               Not MarginMaintenanceSpec.IsPercentage Then
                mdblMarginMaintenanceToInitialPercentageSpec = CDbl(MarginInitialSpec.Value / MarginMaintenanceSpec.Value)
            End If
            Return mdblMarginMaintenanceToInitialPercentageSpec
        End Get
    End Property ' MarginMaintenanceToInitialPercentageSpec

#End Region ' Public Properties

#Region "Public Methods"
    ''' <summary>
    ''' Returns Nothing when the market list is incomplete or any request fails to send. Otherwise
    ''' it returns immediately with data that fills in as responses arrive.
    ''' </summary>
    Public Overrides Function RequestSnapshot() As ContractSnapshotData
        ' MarketList might not be complete
        ' Can't accurately create a snapshot
        If Not Markets.Complete Then
            Trace.WriteLine($"ContractReal::RequestSnapshot [{ExchangeID}\{ContractID}] Market list is not complete", "Warning")
            Return Nothing
        Else

            ' Expiry 0, strategy type -1 and the include flags match the values placed on every
            ' request below.
            Dim loSnapshotData As New ContractSnapshotData(Me,
                                                           0,
                                                           -1,
                                                           SnapshotInclude.Bids Or
                                                           SnapshotInclude.Asks Or
                                                           SnapshotInclude.Implieds Or
                                                           SnapshotInclude.Trades)

            ' With no exchange groups, one request with an empty Group covers the whole contract.
            If Markets.ExchangeGroups.Count = 0 Then
                Dim loRequest As New MsgContractSnapshotRequest
                ' An upper-cased GUID becomes the request ID. The same ID keys the pending
                ' snapshot, so the response can be routed back to loSnapshotData.
                loRequest.RequestID = UCase(Guid.NewGuid.ToString)
                loRequest.ExchangeID = ExchangeID
                loRequest.ContractID = ContractID

                loRequest.Group = ""
                loRequest.ExpiryDate = 0
                loRequest.StrategyType = -1
                loRequest.Include = SnapshotInclude.Bids Or
                                    SnapshotInclude.Asks Or
                                    SnapshotInclude.Implieds Or
                                    SnapshotInclude.Trades

                ' The ID is recorded on the snapshot and registered as pending before sending, so
                ' the entry already exists when the response is processed. Complete stays False
                ' until that ID is answered.
                loSnapshotData.AddRequest(loRequest)
                AddPendingSnapshot(loRequest.RequestID, loSnapshotData)

                ' if message failed, send failed
                ' need to clean up pending snapshot and request
                If Not Host.SendMessage(loRequest, False) Then
                    Trace.WriteLine($"ContractReal::RequestSnapshot [{ExchangeID}\{ContractID}] Failed to send request", "Warning")
                    RemovePendingSnapshots(loSnapshotData)
                    Return Nothing
                End If
            Else
                ' One request per group, all sharing loSnapshotData. For example, three groups
                ' produce three pending IDs, and Complete becomes True only after all three
                ' responses.
                For Each lsGroup As String In Markets.ExchangeGroups
                    Dim loRequest As New MsgContractSnapshotRequest
                    loRequest.RequestID = UCase(Guid.NewGuid.ToString)
                    loRequest.ExchangeID = ExchangeID
                    loRequest.ContractID = ContractID

                    loRequest.Group = lsGroup
                    loRequest.ExpiryDate = 0
                    loRequest.StrategyType = -1
                    loRequest.Include = SnapshotInclude.Bids Or
                                        SnapshotInclude.Asks Or
                                        SnapshotInclude.Implieds Or
                                        SnapshotInclude.Trades

                    loSnapshotData.AddRequest(loRequest)
                    AddPendingSnapshot(loRequest.RequestID, loSnapshotData)

                    ' if message failed, send failed
                    ' need to clean up pending snapshot and request
                    If Not Host.SendMessage(loRequest, False) Then
                        Trace.WriteLine($"ContractReal::RequestSnapshot [{ExchangeID}\{ContractID}] Failed to send request for group: [{lsGroup}]", "Warning")
                        ' A send failure for any group abandons the whole snapshot, including
                        ' requests already sent for earlier groups.
                        RemovePendingSnapshots(loSnapshotData)
                        Return Nothing
                    End If
                Next
            End If

            ' Returned before responses arrive. Callers should check Complete before relying on
            ' Count or Result.
            Return loSnapshotData
        End If
    End Function ' RequestSnapshot

#End Region ' Public Methods

#Region "Protected Methods"

    ''' <summary>
    ''' Builds a trade-feed subscribe or unsubscribe message for this exchange and contract. It
    ''' returns only whether Host accepted the message for sending, not a server reply.
    ''' </summary>
    Protected Overrides Function SubscribeTradeFeedImp(ByVal pbSubscribe As Boolean) As Boolean
        Dim loMessage As New MsgContractTradeSubscribe

        loMessage.ExchangeID = ExchangeID
        loMessage.ContractID = ContractID
        loMessage.Subscribe = pbSubscribe

        Return Host.SendMessage(loMessage, False)
    End Function ' SubscribeTradeFeedImp

    ''' <summary>
    ''' Same pattern as the trade feed, using the quote subscribe message.
    ''' </summary>
    Protected Overrides Function SubscribeQuoteFeedImp(ByVal pbSubscribe As Boolean) As Boolean
        Dim loMessage As New MsgContractQuoteSubscribe

        loMessage.ExchangeID = ExchangeID
        loMessage.ContractID = ContractID
        loMessage.Subscribe = pbSubscribe

        Return Host.SendMessage(loMessage, False)
    End Function ' SubscribeQuoteFeedImp

    ''' <summary>
    ''' Same pattern, using the skew subscribe message.
    ''' </summary>
    Protected Overrides Function SubscribeSkewImp(ByVal pbSubscribe As Boolean) As Boolean

        Dim loMessage As New MsgContractSkewSubscribe

        loMessage.ExchangeID = ExchangeID
        loMessage.ContractID = ContractID
        loMessage.Subscribe = pbSubscribe

        Return Host.SendMessage(loMessage, False)

    End Function


#End Region ' Protected Methods

#Region "Private Methods"

    ''' <summary>
    ''' Applies an updated details message. The new message and its parsed JSON replace the old
    ''' ones, caches are cleared, relations are merged and listeners are notified.
    ''' </summary>
    Friend Sub ProcessContractDetails(ByVal poMessage As MsgContractDetails2)
        moDetails = poMessage
        ' Cleared so the next TradeDate read rebuilds it from the new day-change fields.
        moTradeDate = Nothing


        ' Both ratios are cleared so they are recomputed from the new margin values on their next
        ' read.
        mdblMarginMaintenanceToInitialPercentageSpec = Nothing
        mdblMarginMaintenanceToInitialPercentageHedge = Nothing

        ' Re-parsed with the same Nothing fallback as the constructor, so Details never becomes
        ' Nothing.
        moContractDetails = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ContractDetails)(moDetails.DetailsJSON)
        If moContractDetails Is Nothing Then
            moContractDetails = New ContractDetails
        End If

        ' Relations are assigned into the existing list by Priority without clearing it. An
        ' existing relation whose priority is absent from the new message stays in the list.
        moRelations.ProcessContractRelationDetails(poMessage)

        ' Raised last, so listeners only observe the fully replaced state.
        RaiseUpdate()

    End Sub ' ProcessContractDetails

#End Region ' Private Methods

End Class ' ContractReal
