' Models one exchange contract as an abstract base. On first use it requests its own market lists
' and those of related contracts. It routes incoming contract-level trade, quote, snapshot and
' skew messages to the individual markets, then raises one event per batch. Market lists arrive
' through ProcessMarketDetailsMulti, which for options also loads stored model series and picks
' default analyzer and trade series. It then marks the list complete and only then sends quote or
' trade subscriptions asked for earlier. Series and per-contract user settings are written back
' through the host's market data after a three-second delay, or at once on Dispose, and active
' subscriptions are kept as flags so InitialiseConnectionData can send them again after a
' reconnect.
Imports System.Threading
Imports System.Drawing
Imports System.Xml
Imports DALLEDEX.Messages
Imports T4.Connection
Imports System.Collections.Concurrent
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports System.Text
Imports System.Security

''' <summary>
''' Both comparison interfaces share one ordering: exchange, then display description, then the
''' exchange\contract key. Dispose only forces the pending series and user-data saves; it does not
''' drop any quote, trade or skew subscription.
''' </summary>
Public MustInherit Class Contract
    Implements IDisposable
    Implements IComparable
    Implements IComparable(Of Contract)

    ''' <summary>
    ''' Raised once per processed quote message or per single-market quote change, carrying only the
    ''' markets whose quote actually changed.
    ''' </summary>
    Public Event ContractQuote(poContract As Contract, poData As ContractQuoteData)
    ''' <summary>
    ''' Handlers report by reference that the series is still referenced by setting inuse to True;
    ''' IsSeriesInUse starts the flag at False, so with no handlers attached every series is
    ''' reported as not in use.
    ''' </summary>
    Public Event ContractSeriesCheckInUse(contract As Contract, series As ModelSeriesBase, ByRef inuse As Boolean)
    Public Event ContractSeriesChanged(contract As Contract, e As ContractSeriesChangedEventArgs)
    Public Event ContractSeriesUpdate(contract As Contract, series As ModelSeriesBase)
    ''' <summary>
    ''' UnsubscribeSkew passes pbSubscribe in as False and keeps the skew feed only when a handler
    ''' sets it to True.
    ''' </summary>
    Public Event ContractSkewSubscriptionNeeded(poContract As Contract, ByRef pbSubscribe As Boolean)
    Public Event ContractSnapshot(poContract As Contract, poData As ContractSnapshotData)
    ''' <summary>
    ''' Unsubscribe passes both flags in as False; a handler sets pbQuotes or pbTrades to True to
    ''' keep that feed alive.
    ''' </summary>
    Public Event ContractSubscriptionNeeded(poContract As Contract, ByRef pbQuotes As Boolean, ByRef pbTrades As Boolean)
    ''' <summary>
    ''' Raised by UpdateTradeDate only after the new date has been stored, with the old and new
    ''' trade dates in the arguments.
    ''' </summary>
    Public Event ContractTradeDateChanged(contract As Contract, e As ContractTradeDateChangedEventArgs)
    Public Event ContractTrade(poContract As Contract, poData As ContractTradeData)
    Public Event ContractUpdate(poContract As Contract)
    Public Event ContractUserDataUpdate(contract As Contract)

    ''' <summary>
    ''' Optional shared hooks, one per type for all contracts, invoked after a series' or profile's
    ''' config has been loaded from XML and passed that object's InitXML; when left Nothing the load
    ''' simply skips the call.
    ''' </summary>
    Public Delegate Sub mfnAttachSeriesConfigEx(contract As Contract, attachtoseries As ModelSeriesBase, node As XmlNode)
    Public Delegate Sub mfnAttachProfileConfigEx(contract As Contract, attachtoprofile As VolatilityProfileBase, node As XmlNode)
    Public Shared Property AttachSeriesConfigEx As mfnAttachSeriesConfigEx
    Public Shared Property AttachProfileConfigEx As mfnAttachProfileConfigEx

#Region "Members"

    Private moHost As Host

    Private moExchange As Exchange
    Private menType As MarketType
    Private moDisplay As ContractDisplay
    Private moConfig As ContractConfig


    ''' <summary>
    ''' Full market list of the contract, created by Init and filled by ProcessMarketDetails and
    ''' ProcessMarketDetailsMulti; the Markets getter hands it out even while it is still
    ''' incomplete.
    ''' </summary>
    Private moMarkets As MarketList
    ''' <summary>
    ''' Expired outright markets, also created by Init, filled once ProcessMarketDetailsMulti is
    ''' called with pbExpired True or immediately with an empty result for non-futures.
    ''' </summary>
    Private moExpiredOutrightMarkets As MarketList

    ''' <summary>
    ''' Created lazily by OutrightMarkets on top of Markets; Nothing until first read.
    ''' </summary>
    Private moOutrightMarkets As MarketList

    Private moUnderlying As Contract = Nothing
    Private moUnderlyingOption As Contract = Nothing

    ''' <summary>
    ''' Set on the first read of Underlying and UnderlyingOption so the relation lookup runs only
    ''' once; a lookup that found nothing stays Nothing for the life of the object.
    ''' </summary>
    Private mbCheckedUnderlying As Boolean = False
    Private mbCheckedUnderlyingOption As Boolean = False

    ''' <summary>
    ''' Both stay at the DateTime default (zero ticks) until UpdateTradeDate runs for the first
    ''' time.
    ''' </summary>
    Private mdTradeDate As DateTime
    Private mdPriorTradeDate As DateTime
    ''' <summary>
    ''' Expiries of the contract; for options they are added from the market details before stored
    ''' series are loaded, and LoadSeries refuses to work while this list is empty.
    ''' </summary>
    Private moExpiries As ContractExpiryList

    ''' <summary>
    ''' Declared WithEvents so its SeriesUpdate event is forwarded as ContractSeriesUpdate by
    ''' moSeriesList_SeriesUpdate.
    ''' </summary>
    Private WithEvents moSeriesList As New ModelSeriesList(Me)
    Private moUserData As New ContractUserData
    ''' <summary>
    ''' Prior-trade-date copy of the user settings, filled by UpdateTradeDate on a date roll or by
    ''' LoadKeyValuesPriorTradeDate.
    ''' </summary>
    Private moUserDataPriorTradeDate As New ContractUserData
    ''' <summary>
    ''' Earliest time at which SaveUserDataChanges may write user data; Date.MaxValue means nothing
    ''' is pending. Each change pushes it three seconds ahead, so a burst of edits within that
    ''' window ends in a single save.
    ''' </summary>
    Private mdtUserDataSaveRequiredAsOfTime As Date = Date.MaxValue

    Private mstrContractKey As String

    ''' <summary>
    ''' Requested is set once a request has gone out and Complete once ProcessMarketDetailsMulti
    ''' delivers the list; InitialiseConnectionData asks again for any list that is requested but
    ''' not complete.
    ''' </summary>
    Private mblnMarketListComplete As Boolean = False
    Private mbMarketListRequested As Boolean = False

    Private mblnExpiredMarketListComplete As Boolean = False
    Private mbExpiredMarketListRequested As Boolean = False

    ''' <summary>
    ''' Color.Empty until a caller sets a highlight; the class itself never reads it.
    ''' </summary>
    Private moHighlightColor As System.Drawing.Color = Color.Empty

#End Region ' Members

#Region "Properties"

    Public ReadOnly Property Expiries() As ContractExpiryList
        Get
            Return moExpiries
        End Get
    End Property

    Public ReadOnly Property SeriesList() As ModelSeriesList
        Get
            Return moSeriesList
        End Get
    End Property

    Public ReadOnly Property Host() As Host
        Get
            Return moHost
        End Get
    End Property

    Public Property HighlightColor() As System.Drawing.Color
        Get
            Return moHighlightColor
        End Get
        Set(value As System.Drawing.Color)
            moHighlightColor = value
        End Set
    End Property

    Public ReadOnly Property Exchange() As Exchange
        Get
            Return moExchange
        End Get
    End Property


    Public ReadOnly Property MarketListComplete() As Boolean
        Get
            Return mblnMarketListComplete
        End Get
    End Property

    Public ReadOnly Property Type() As MarketType
        Get
            Return menType
        End Get
    End Property

    Public ReadOnly Property Display() As ContractDisplay
        Get
            Return moDisplay
        End Get
    End Property

    Public ReadOnly Property Config() As ContractConfig
        Get
            Return moConfig
        End Get
    End Property

    ''' <summary>
    ''' FlexOptions counts as an option here, but Underlying and UnderlyingOption resolve only
    ''' Options, FutureOptions and WeeklyOptions, so a flex option has neither.
    ''' </summary>
    Friend ReadOnly Property IsOption() As Boolean
        Get
            Select Case ContractType
                Case ContractType.Options, ContractType.FutureOptions, ContractType.WeeklyOptions,
                     ContractType.FlexOptions
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Public ReadOnly Property ContractKey() As String
        Get
            ' Built on first read and cached. For example, exchange EX and contract C1 give EX_C1,
            ' while UniqueKey gives EX\C1. It needs moExchange to be set, which the constructor
            ' does.
            If (String.IsNullOrWhiteSpace(mstrContractKey)) Then
                mstrContractKey = String.Format("{0}_{1}", moExchange.ExchangeID, ContractID)
            End If

            Return mstrContractKey
        End Get
    End Property

    Public ReadOnly Property ExchangeID() As String
        Get
            Return moExchange.ExchangeID
        End Get
    End Property

    ''' <summary>
    ''' Both codes fall back to ContractID; derived classes override them where the clearing or
    ''' floor code differs.
    ''' </summary>
    Public Overridable ReadOnly Property ClearingCode() As String
        Get
            Return ContractID
        End Get
    End Property


    Public Overridable ReadOnly Property FloorCode() As String
        Get
            Return ContractID
        End Get
    End Property

    Public ReadOnly Property UserData() As ContractUserData
        Get
            Return moUserData
        End Get
    End Property

    ''' <summary>
    ''' The first read fans out. It reads the Markets of the underlying, the underlying option, the
    ''' strike reference contract and every chart-data relation, so their lists are requested too.
    ''' Then it requests this contract's own list once. The result comes back at once and fills in
    ''' later, so callers must check completion, as SubscribeImp does with Markets.Complete.
    ''' </summary>
    Public ReadOnly Property Markets() As MarketList
        Get
            If Not mbMarketListRequested Then
                If Not Underlying Is Nothing Then
                    Tracing.InfoTrace("Contract::Markets [{0}\{1} {2}] Requesting underlying markets: {3}\{4} {5}", ExchangeID, ContractID, ContractType.ToString(), moUnderlying.ExchangeID, moUnderlying.ContractID, moUnderlying.ContractType.ToString())
                    ' The local value is thrown away; reading the property is what triggers the
                    ' request for the other contract's markets.
                    Dim loUnderlyingMarkets = Underlying.Markets
                End If

                If Not UnderlyingOption Is Nothing Then
                    Tracing.InfoTrace("Contract::Markets [{0}\{1} {2}] Requesting underlying option markets: {3}\{4} {5}", ExchangeID, ContractID, ContractType.ToString(), moUnderlyingOption.ExchangeID, moUnderlyingOption.ContractID, moUnderlyingOption.ContractType.ToString())
                    Dim loUnderlyingOptionMarkets = UnderlyingOption.Markets
                End If

                ' A blank reference exchange skips this step; a reference contract the host does
                ' not know is only logged.
                If Not String.IsNullOrWhiteSpace(Details.Strike.ReferenceExchangeID) Then
                    Dim loReferenceContract As Contract = Host.MarketData.GetContract(Details.Strike.ReferenceExchangeID, Details.Strike.ReferenceContractID)
                    If Not loReferenceContract Is Nothing Then
                        Tracing.InfoTrace("Contract::Markets [{0}\{1} {2}] Requesting reference markets: {3}\{4} {5}", ExchangeID, ContractID, ContractType.ToString(), loReferenceContract.ExchangeID, loReferenceContract.ContractID, loReferenceContract.ContractType.ToString())
                        Dim loReferenceMarkets = loReferenceContract.Markets
                    Else
                        Tracing.WarnTrace("Contract::Markets [{0}\{1} {2}] Reference contract not found: {3}\{4}", ExchangeID, ContractID, ContractType.ToString(), Details.Strike.ReferenceExchangeID, Details.Strike.ReferenceContractID)
                    End If
                End If

                For Each loRel As ContractRelation In Relations.GetChartDataRelations()
                    Tracing.InfoTrace("Contract::Markets [{0}\{1} {2}] Loading related markets: {3}\{4} {5}, Details: {6}, Priority: {7}, Dates: {8} - {9}", ExchangeID, ContractID, ContractType.ToString(), loRel.ExchangeID, loRel.ContractID, loRel.ContractType, loRel.Details, loRel.Priority, loRel.StartDate, loRel.EndDate)
                    Dim loContract As Contract = Host.MarketData.GetContract(loRel.ExchangeID, loRel.ContractID)
                    If Not loContract Is Nothing Then
                        Dim loMarkets As MarketList = loContract.Markets
                    Else
                        ' When the related contract is unknown to the host, a standalone
                        ' expired-style list for it is created and asked to load; the list is not
                        ' kept here.
                        Dim loList As New MarketList(Host, loRel.ExchangeID, loRel.ContractID, 0, ContractType.Undefined, StrategyType.NONE, True, Nothing)
                        loList.LoadMarkets(False)
                    End If
                Next

                ' The flag is set after the related contracts have been touched and right before
                ' the request. The derived RequestMarketList gets pbRetry False for this first
                ' attempt, and InitialiseConnectionData later passes True.
                mbMarketListRequested = True
                Tracing.InfoTrace("Contract::Markets [{0}\{1} {2}] Requesting...", ExchangeID, ContractID, ContractType.ToString())
                RequestMarketList(pbRetry:=False)
            End If

            Return moMarkets
        End Get
    End Property

#End Region ' Properties 


    Friend Overridable ReadOnly Property MsgContractDetails As DALLEDEX.Messages.MsgContractDetails2

    Public ReadOnly Property ExpiredOutrightMarkets() As MarketList
        Get
            ' Same fan-out over chart-data relations as Markets, then a single request for this
            ' contract's expired outrights; later reads just return the list.
            If Not mbExpiredMarketListRequested Then

                For Each loRel As ContractRelation In Relations.GetChartDataRelations()
                    Tracing.InfoTrace("Contract::ExpiredOutrightMarkets [{0}\{1} {2}] Loading related markets: {3}\{4} {5}, Details: {6}, Priority: {7}, Dates: {8} - {9}", ExchangeID, ContractID, ContractType.ToString(), loRel.ExchangeID, loRel.ContractID, loRel.ContractType, loRel.Details, loRel.Priority, loRel.StartDate, loRel.EndDate)
                    Dim loContract As Contract = Host.MarketData.GetContract(loRel.ExchangeID, loRel.ContractID)
                    If Not loContract Is Nothing Then
                        Dim loMarkets As MarketList = loContract.ExpiredOutrightMarkets
                    Else
                        Dim loList As New MarketList(Host, loRel.ExchangeID, loRel.ContractID, 0, ContractType.Undefined, StrategyType.NONE, True, Nothing)
                        loList.LoadMarkets(False)
                    End If
                Next

                mbExpiredMarketListRequested = True

                ' Only futures contracts send the expired request. Every other type gets an empty
                ' filter result and is marked complete at once, so it never counts as pending in
                ' InitialiseConnectionData.
                If (ContractType = ContractType.Futures) Then
                    Tracing.InfoTrace("Contract::ExpiredOutrightMarkets [{0}\{1} {2}] Requesting...", ExchangeID, ContractID, ContractType.ToString())
                    RequestExpiredOutrightMarketList(pbRetry:=False)
                Else
                    Tracing.InfoTrace("Contract::ExpiredOutrightMarkets [{0}\{1} {2}] Not supported", ExchangeID, ContractID, ContractType.ToString())
                    Call moExpiredOutrightMarkets.ProcessFilterResult(New List(Of Market))
                    mblnExpiredMarketListComplete = True
                End If
            End If

            Return moExpiredOutrightMarkets
        End Get
    End Property

    Public ReadOnly Property OutrightMarkets() As MarketList
        Get
            If moOutrightMarkets Is Nothing Then
                Tracing.InfoTrace("Contract::OutrightMarkets [{0}\{1} {2}]", ExchangeID, ContractID, ContractType.ToString())
                ' The outright list is built once with Markets as its last constructor argument,
                ' so the first read also starts the full market request.
                moOutrightMarkets = New MarketList(Host, ExchangeID, ContractID, 0, ContractType.Undefined, StrategyType.NONE, False, Markets)
            End If

            Return moOutrightMarkets
        End Get
    End Property

    Public ReadOnly Property Underlying As Contract
        Get
            ' The checked flag is set before any lookup. The relation search therefore runs once,
            ' and a nested read during the lookup returns the current Nothing instead of searching
            ' again.
            If Not mbCheckedUnderlying Then
                mbCheckedUnderlying = True

                Select Case ContractType
                    Case ContractType.Options, ContractType.FutureOptions, ContractType.WeeklyOptions
                        Dim loRelations As ContractRelationList = Relations
                        Dim loRel As ContractRelation = loRelations.GetUnderlyingFuture()
                        If Not loRel Is Nothing Then
                            Dim loContract As Contract = Host.MarketData.GetContract(loRel.ExchangeID, loRel.ContractID)
                            ' A relation that points back at this contract is logged as an error
                            ' and ignored, leaving Underlying as Nothing.
                            If Object.ReferenceEquals(loContract, Me) Then
                                Tracing.ErrorTrace("Contract::Underlying [{0}\{1} {2}] underlying contract is itself! Relation: {3}\{4} {5}, Details: {6}, Priority: {7}, Dates: {8} - {9}", ExchangeID, ContractID, ContractType.ToString(), loRel.ExchangeID, loRel.ContractID, loRel.ContractType, loRel.Details, loRel.Priority, loRel.StartDate, loRel.EndDate)
                            Else
                                moUnderlying = loContract
                                Tracing.InfoTrace("Contract::Underlying [{0}\{1} {2}] found underlying contract: {3}\{4} {5}, Details: {6}, Priority: {7}, Dates: {8} - {9}", ExchangeID, ContractID, ContractType.ToString(), loRel.ExchangeID, loRel.ContractID, loRel.ContractType, loRel.Details, loRel.Priority, loRel.StartDate, loRel.EndDate)
                            End If
                        Else
                            Tracing.InfoTrace("Contract::Underlying [{0}\{1} {2}] No relations.", ExchangeID, ContractID, ContractType.ToString())
                        End If
                End Select
            End If

            ' Stays Nothing for non-option types, when Relations has no underlying future, or when
            ' the host has no such contract.
            Return moUnderlying
        End Get
    End Property

    Public ReadOnly Property UnderlyingOption As Contract
        Get
            If (Not mbCheckedUnderlyingOption) Then
                mbCheckedUnderlyingOption = True

                Select Case ContractType
                    Case ContractType.Options, ContractType.FutureOptions, ContractType.WeeklyOptions
                        ' Asks Relations for the underlying option, passing whether
                        ' InternalDescription marks this as a weekly contract, so weekly and
                        ' standard options can resolve to different relations.
                        Dim loRel As ContractRelation = Relations.GetUnderlyingOption(MarketUtil.IsWeeklyContract(InternalDescription))
                        If Not loRel Is Nothing Then
                            Dim loContract As Contract = Host.MarketData.GetContract(loRel.ExchangeID, loRel.ContractID)
                            If Object.ReferenceEquals(loContract, Me) Then
                                Tracing.ErrorTrace("Contract::Underlying [{0}\{1} {2}] underlying contract is itself! Relation: {3}\{4} {5}, Details: {6}, Priority: {7}, Dates: {8} - {9}", ExchangeID, ContractID, ContractType.ToString(), loRel.ExchangeID, loRel.ContractID, loRel.ContractType, loRel.Details, loRel.Priority, loRel.StartDate, loRel.EndDate)
                            Else
                                moUnderlyingOption = loContract
                                Tracing.InfoTrace("Contract::Underlying [{0}\{1} {2}] found underlying contract: {3}\{4} {5}, Details: {6}, Priority: {7}, Dates: {8} - {9}", ExchangeID, ContractID, ContractType.ToString(), loRel.ExchangeID, loRel.ContractID, loRel.ContractType, loRel.Details, loRel.Priority, loRel.StartDate, loRel.EndDate)
                            End If
                        End If
                End Select
            End If

            Return moUnderlyingOption
        End Get
    End Property

    ''' <summary>
    ''' GetTradeDate holds the date stored by the last UpdateTradeDate and does not recompute it
    ''' from the clock.
    ''' </summary>
    Public Function GetTradeDate() As DateTime
        ' At the moment this just returns mdTradeDate.
        Return mdTradeDate
    End Function

    Public Function GetPriorTradeDate() As DateTime
        Return mdPriorTradeDate
    End Function


    ''' <summary>
    ''' TradeDateType.Current returns the current trade date; every other value returns the prior
    ''' trade date.
    ''' </summary>
    Public Function GetTradeDate(penTradeDate As TradeDateType) As DateTime

        If penTradeDate = TradeDateType.Current Then
            Return Me.GetTradeDate()
        Else
            Return GetPriorTradeDate()
        End If


    End Function


    ''' <summary>
    ''' Called with the remote clock. When TradeDate maps that time to a trade date other than the
    ''' stored one, it moves the dates forward, snapshots the current settings and series as
    ''' prior-day copies, and raises ContractTradeDateChanged. When the trade date is the same,
    ''' nothing happens.
    ''' </summary>
    Friend Sub UpdateTradeDate(pdRemoteTime As DateTime)
        Try
            Dim ldtradedate = TradeDate.GetTradeDate(pdRemoteTime)
            If ldtradedate <> mdTradeDate Then
                ' Usually the outgoing current date becomes the prior date. When current is not
                ' after prior, as on the first call where both are still zero ticks, the prior
                ' date is computed from the remote time instead.
                If mdTradeDate > mdPriorTradeDate Then
                    mdPriorTradeDate = mdTradeDate
                Else
                    mdPriorTradeDate = TradeDate.GetPriorTradeDate(pdRemoteTime)
                End If

                ' Skipped on the first call, while the current date is still zero ticks, so no
                ' empty day is rolled over. Otherwise the user data is copied into the prior-day
                ' object by saving it into a temporary XML element and restoring it from there.
                ' The prior-day object therefore gets the values rather than sharing the
                ' reference.
                If mdTradeDate.Ticks <> 0 AndAlso moHost.UserData.InRoleANTS1 Then
                    Dim loDoc As New XmlDocument
                    Dim loElem As XmlElement = loDoc.CreateElement("Temp")
                    ConfigUtil.SaveConfigSettings(moUserData, loElem, False, False, ConfigContext.Default, True)
                    ConfigUtil.RestoreConfigSettings(moUserDataPriorTradeDate, loElem, False, ConfigContext.Default)
                    ' Each series that can copy itself gets that copy as its previous-day series;
                    ' a series whose copy fails keeps its old previous-day series.
                    For Each loSeries As ModelSeriesBase In SeriesList
                        Dim loCopy As ModelSeriesBase = Nothing
                        If loSeries.TryCopySeries(loCopy) Then
                            loSeries.SetPreviousDaySeries(loCopy)
                        End If
                    Next
                    ' The analyzer selection in force before the roll becomes the prior-day
                    ' analyzer selection, which also raises a ContractSeriesChanged event for
                    ' AnalyzerNextDate.
                    If AnalyzerSeries IsNot Nothing Then
                        SetAnalyzerSeriesPreviousDay(AnalyzerSeries)
                    End If
                End If

                ' The old date is kept only so the event can report both values.
                Dim ldOldtradedate = mdTradeDate
                mdTradeDate = ldtradedate
                RaiseEvent ContractTradeDateChanged(Me, New ContractTradeDateChangedEventArgs(Me, ldOldtradedate, mdTradeDate))
            End If

        Catch ex As Exception
            ' Errors are logged and swallowed, so a failure part way through can leave the dates
            ' or the prior-day copies only partly updated.
            Trace.WriteLine(String.Format("Contract::UpdateTradeDate [{0}] Error: [{1}]: ", UniqueKey, ex.ToString()), "Error")
        End Try
    End Sub


    Public ReadOnly Property HasYield As Boolean
        Get
            ' A contract counts as yield-based only when its derived class reports a positive
            ' number of yield years; zero or negative means no yield.
            Return YieldYears > 0
        End Get
    End Property

    Public ReadOnly Property TradeFeed() As Boolean
        Get
            Return mbTradeFeed
        End Get
    End Property

    ''' <summary>
    ''' Exchange and contract joined by a backslash, for example EX\C1; GetUniqueKey builds the same
    ''' text from loose IDs, so the two can be compared.
    ''' </summary>
    Friend ReadOnly Property UniqueKey() As String
        Get
            Return String.Format("{0}\{1}", ExchangeID, ContractID)
        End Get
    End Property

    Friend Shared Function GetUniqueKey(psExchangeID As String, psContractID As String) As String
        Return String.Format("{0}\{1}", psExchangeID, psContractID)
    End Function

    ''' <summary>
    ''' The constructor does not build the market lists; those depend on ContractID and are created
    ''' by Init.
    ''' </summary>
    Protected Sub New(poHost As Host, poExchange As Exchange, penType As MarketType)
        moHost = poHost
        moExchange = poExchange
        menType = penType

        moExpiries = New ContractExpiryList(moHost, Me)
        moDisplay = New ContractDisplay(moHost, Me)
        moConfig = New ContractConfig

    End Sub

    ''' <summary>
    ''' Must run before Markets, ExpiredOutrightMarkets, ProcessMarketDetails or
    ''' ProcessMarketDetailsMulti touch the lists, since they use moMarkets and
    ''' moExpiredOutrightMarkets without a Nothing check; the constructor does not call it.
    ''' </summary>
    Protected Sub Init()
        moMarkets = New MarketList(Host, ExchangeID, ContractID, 0, ContractType.Undefined, StrategyType.None, False, Nothing)
        moExpiredOutrightMarkets = New MarketList(Host, ExchangeID, ContractID, 0, ContractType.Undefined, StrategyType.NONE, True, Nothing)
    End Sub

#Region "IDisposable Support"

    ''' <summary>
    ''' A new Guid per instance, exposed as text through SantityTestID, so two objects for the same
    ''' contract still show different values.
    ''' </summary>
    Private moSanityTest As Guid = Guid.NewGuid()

    Public ReadOnly Property SantityTestID() As String
        Get
            Return moSanityTest.ToString
        End Get
    End Property

    ''' <summary>
    ''' Forces both saves regardless of their due times; series are written before user data.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        SaveSeriesChanges(True)
        SaveUserDataChanges(True)
    End Sub

#End Region ' IDisposable Support 

#Region "Contract Update"

    Protected Sub RaiseUpdate()
        RaiseEvent ContractUpdate(Me)
    End Sub

#End Region ' Contract Update

#Region "Series"
    Public Sub RaiseSeriesUpdate(series As ModelSeriesBase)
        RaiseEvent ContractSeriesUpdate(Me, series)
    End Sub

    ''' <summary>
    ''' When ContractUserData.Update reports no change, nothing happens. Otherwise a user-data save
    ''' is scheduled three seconds ahead and listeners are notified.
    ''' </summary>
    Public Sub UpdateUserData(userdata As ContractUserData)
        If Not moUserData.Update(userdata) Then Return

        mdtUserDataSaveRequiredAsOfTime = HighResolutionDateTime.Now.Add(New TimeSpan(0, 0, 3))
        RaiseEvent ContractUserDataUpdate(Me)
    End Sub

    ''' <summary>
    ''' Raises ContractSeriesCheckInUse and returns whatever the handlers left in the flag;
    ''' exceptions thrown by handlers are logged.
    ''' </summary>
    Public Function IsSeriesInUse(series As ModelSeriesBase) As Boolean
        IsSeriesInUse = False

        Try
            Dim lblnInUse As Boolean = False
            RaiseEvent ContractSeriesCheckInUse(Me, series, lblnInUse)
            Return lblnInUse
        Catch ex As Exception
            Trace.WriteLine(String.Format("Contract::IsSeriesInUse [{0}] Error: [{1}]: ", UniqueKey, ex.ToString()), "Error")
            Return Nothing
        End Try


    End Function
#End Region ' Series

#Region "Chart Data"

    ''' <summary>
    ''' Each Begin method builds its request object, queues its ProcessRequest on a thread-pool
    ''' thread and returns the object at once. Work and any callback from it therefore run off the
    ''' caller's thread.
    ''' </summary>
    Public Overridable Function BeginRequestChartData(pdtStartDate As DateTime, pdtEndDate As DateTime, penDataType As ChartDataType, penRequestingApplication As ChartDataRequestApplication, poCallback As IChartDataRequest.ChartDataCompleteEventHandler) As IChartDataRequest
        Dim loRequest As New ChartDataBatchRequest(Me, penDataType, pdtStartDate, pdtEndDate, penRequestingApplication, poCallback)
        Threading.ThreadPool.QueueUserWorkItem(AddressOf loRequest.ProcessRequest)

        Return loRequest
    End Function

    ''' <summary>
    ''' Same as the date-range overload but also passes a start and end time, which the batch
    ''' request receives alongside the dates.
    ''' </summary>
    Public Overridable Function BeginRequestChartData(pdtStartDate As DateTime, pdtEndDate As DateTime, pdtStartTime As DateTime, pdtEndTime As DateTime, penDataType As ChartDataType, penRequestingApplication As ChartDataRequestApplication, poCallback As IChartDataRequest.ChartDataCompleteEventHandler) As IChartDataRequest
        Dim loRequest As New ChartDataBatchRequest(Me, penDataType, pdtStartDate, pdtEndDate, pdtStartTime, pdtEndTime, penRequestingApplication, poCallback)
        Threading.ThreadPool.QueueUserWorkItem(AddressOf loRequest.ProcessRequest)

        Return loRequest
    End Function

    Public Overridable Function BeginRequestActiveMarket(pdTradeDate As Date, poCallback As ActiveMarketRequest.ChartDataCompleteEventHandler) As ActiveMarketRequest
        Dim loRequest As New ActiveMarketRequest(Me, pdTradeDate, poCallback)
        Threading.ThreadPool.QueueUserWorkItem(AddressOf loRequest.ProcessRequest)

        Return loRequest
    End Function

    ''' <summary>
    ''' Same queued pattern as the other chart requests, for one trade date's consolidated data.
    ''' </summary>
    Public Overridable Function BeginRequestConsolidatedChartData(pdTradeDate As Date, penRequestingApplication As ChartDataRequestApplication, poCallback As IChartDataRequest.ChartDataCompleteEventHandler) As ConsolidatedChartDataRequest
        Dim loRequest As New ConsolidatedChartDataRequest(Me, pdTradeDate, penRequestingApplication, poCallback)
        Threading.ThreadPool.QueueUserWorkItem(AddressOf loRequest.ProcessRequest)

        Return loRequest
    End Function


    ''' <summary>
    ''' Same queued pattern, for one trade date's traded-volume data per market.
    ''' </summary>
    Public Overridable Function BeginRequestMarketTradeVolumeData(pdTradeDate As Date,
                                                                  poCallback As ChartDataMarketVolumeRequest.ChartDataCompleteEventHandler
                                                                  ) As ChartDataMarketVolumeRequest
        Dim loRequest As New ChartDataMarketVolumeRequest(Me, pdTradeDate, poCallback)
        Threading.ThreadPool.QueueUserWorkItem(AddressOf loRequest.ProcessRequest)

        Return loRequest
    End Function


#End Region ' Chart Data

#Region "Series/Profile Config Load"

    ''' <summary>
    ''' Applies one stored series message to this contract. It finds or creates the series, loads
    ''' its settings and profiles, links its parent, re-applies the analyzer and trade selections,
    ''' then raises one ContractSeriesUpdate. It returns the series, or Nothing when nothing
    ''' applied.
    ''' </summary>
    Protected Friend Function LoadSeries(seriesinfo As SeriesMessageInfo) As ModelSeriesBase
        Dim loSeries As ModelSeriesBase = Nothing
        Try
            ' Requires the InRoleANTS1 user check and at least one kind of settings in the
            ' message; otherwise the method does nothing and returns Nothing.
            If seriesinfo IsNot Nothing AndAlso moHost.UserData.InRoleANTS1 AndAlso (seriesinfo.HasSeriesSettings OrElse seriesinfo.HasProfileSettings) Then

                ' Messages for another contract are ignored, and nothing is loaded until Expiries
                ' has entries; ProcessMarketDetailsMulti fills Expiries for options before it
                ' calls this.
                If seriesinfo.ExchangeID = ExchangeID AndAlso seriesinfo.ContractID = ContractID AndAlso Expiries.Count() > 0 Then
                    ' A new manual series is created only when the message has series settings;
                    ' profile-only data for an unknown series leaves loSeries Nothing and is
                    ' dropped.
                    If Not SeriesList.TryGetSeries(seriesinfo.SeriesID, loSeries) AndAlso seriesinfo.HasSeriesSettings Then
                        loSeries = New ModelSeriesManual(Me, seriesinfo.Firm, seriesinfo.Storage)
                    End If

                    ' Applied only when the message is newer than the series' stored LastUpdate or
                    ' carries no timestamp (Date.MinValue); an older or equal timestamp is
                    ' ignored.
                    If loSeries IsNot Nothing AndAlso (seriesinfo.LastUpdate = Date.MinValue OrElse seriesinfo.LastUpdate > loSeries.Config.LastUpdate) Then

                        ' Update events are suppressed while settings are applied; Finally turns
                        ' them back on even after an error, and one ContractSeriesUpdate is raised
                        ' afterwards instead of one per change.
                        loSeries.SuppressUpdateEvent = True
                        Try
                            If seriesinfo.HasSeriesSettings Then
                                'load series settings here
                                loSeries.Config.LoadSettings(seriesinfo.SeriesSettings)
                                If AttachSeriesConfigEx IsNot Nothing Then
                                    AttachSeriesConfigEx.Invoke(Me, loSeries, loSeries.Config.InitXML)
                                End If
                            End If
                            If seriesinfo.HasProfileSettings Then

                                For Each loXmlNode As XmlNode In seriesinfo.ProfileSettings
                                    Dim loProfile As VolatilityProfileBase = Nothing
                                    Dim liExpiryDate As Integer = 0
                                    ' Each profile node is keyed by its integer ExpiryDate
                                    ' attribute, falling back to Expiry. A node with neither
                                    ' parseable is skipped, and a profile missing from the series
                                    ' is created from the node.
                                    If Integer.TryParse(XMLUtil.GetAttribute(loXmlNode, "ExpiryDate", ""), liExpiryDate) _
                     OrElse Integer.TryParse(XMLUtil.GetAttribute(loXmlNode, "Expiry", ""), liExpiryDate) Then

                                        'load profile settings here
                                        If Not loSeries.TryGetProfile(liExpiryDate, loProfile) Then
                                            loSeries.TryCreateProfile(loXmlNode, loProfile)
                                        End If

                                        If loProfile IsNot Nothing Then
                                            loProfile.Config.LoadSettings(loXmlNode)
                                            If AttachProfileConfigEx IsNot Nothing Then
                                                AttachProfileConfigEx.Invoke(Me, loProfile, loProfile.Config.InitXML)
                                            End If
                                            ' The volatility calculator is refreshed last, after
                                            ' both the config load and the optional hook, so it
                                            ' sees the final settings.
                                            loProfile.RefreshVolatilityCalculator()
                                        End If
                                    End If
                                Next

                            End If

                            ' The deleted state comes from the message; the series is then handed
                            ' to SeriesList, and parent linking and selection lookups below work
                            ' against that list.
                            loSeries.SetDeleted(seriesinfo.GetSeriesDeleted)
                            SeriesList.UpdateSeries(loSeries)

                            ' A series whose config names a linked parent is linked only when the
                            ' host knows the parent contract; otherwise it stays unlinked without
                            ' error.
                            If Not String.IsNullOrWhiteSpace(loSeries.Config.LinkedParentSeriesID) Then
                                Dim loParentContract As Contract = Host.MarketData.GetContract(loSeries.Config.LinkedParentExchangeID, loSeries.Config.LinkedParentContractID)
                                If Not loParentContract Is Nothing Then
                                    loSeries.LinkParent(loParentContract, loSeries.Config.LinkedParentSeriesID, True)
                                End If
                            End If

                            ' The selections are re-applied after every load because the series
                            ' named in user data may only now be in SeriesList. Events are
                            ' suppressed here, though SetAnalyzerSeries and SetTradeSeries still
                            ' schedule a user-data save.
                            Dim loAnalyzerSeries As ModelSeriesBase = Nothing
                            If SeriesList.TryGetSeries(moUserData.AnalyzerSeries, loAnalyzerSeries) Then
                                SetAnalyzerSeries(loAnalyzerSeries, suppressevents:=True)
                            End If
                            Dim loAnalyzerSeriesPreviousDay As ModelSeriesBase = Nothing
                            If SeriesList.TryGetSeries(moUserDataPriorTradeDate.AnalyzerSeries, loAnalyzerSeriesPreviousDay) Then
                                SetAnalyzerSeriesPreviousDay(loAnalyzerSeriesPreviousDay, suppressevents:=True)
                            End If

                            Dim loTradeSeries As ModelSeriesBase = Nothing
                            If SeriesList.TryGetSeries(moUserData.TradeSeries, loTradeSeries) Then
                                SetTradeSeries(loTradeSeries, suppressevents:=True)
                            End If

                        Finally
                            loSeries.SuppressUpdateEvent = False
                        End Try

                        RaiseEvent ContractSeriesUpdate(Me, loSeries)

                    End If
                End If
            End If

        Catch ex As Exception
            Trace.WriteLine(String.Format("Contract::LoadSeries [{0}] Error: [{1}]: ", seriesinfo.ToString(), ex.ToString()), "Error")
        End Try

        Return loSeries
    End Function

    ''' <summary>
    ''' Prior-day counterpart of LoadSeries. It applies the message to the previous-day series of
    ''' the matching current series, creating either one when missing. It does not touch SeriesList
    ''' or the selections, and a blank SeriesID is ignored.
    ''' </summary>
    Protected Friend Sub LoadSeriesPreviousTradeDay(seriesinfo As SeriesMessageInfo)

        Try
            If seriesinfo IsNot Nothing AndAlso moHost.UserData.InRoleANTS1 AndAlso (seriesinfo.HasSeriesSettings OrElse seriesinfo.HasProfileSettings) Then

                If seriesinfo.ExchangeID = ExchangeID AndAlso seriesinfo.ContractID = ContractID AndAlso Expiries.Count() > 0 Then
                    If Not String.IsNullOrWhiteSpace(seriesinfo.SeriesID) Then

                        Dim loSeries As ModelSeriesBase = Nothing
                        Dim loNextDay As ModelSeriesBase = Nothing
                        If Not SeriesList.TryGetSeries(seriesinfo.SeriesID, loSeries) AndAlso seriesinfo.HasSeriesSettings Then
                            loSeries = New ModelSeriesManual(Me, seriesinfo.Firm, seriesinfo.Storage)
                        End If

                        If loSeries IsNot Nothing Then
                            Dim llngissuffix As Boolean = False
                            ' When the series has no previous-day series yet, a new manual one is
                            ' built. It is attached only after its settings have loaded, and
                            ' llngissuffix records that case.
                            If Not loSeries.TryGetPreviousDay(loNextDay) Then
                                loNextDay = New ModelSeriesManual(Me, seriesinfo.Firm, seriesinfo.Storage)
                                llngissuffix = True
                            End If

                            ' The timestamp check compares against the previous-day series'
                            ' LastUpdate, not the current series'.
                            If seriesinfo.LastUpdate = Date.MinValue OrElse seriesinfo.LastUpdate > loNextDay.Config.LastUpdate Then

                                loNextDay.SuppressUpdateEvent = True
                                loSeries.SuppressUpdateEvent = True
                                Try
                                    If seriesinfo.HasSeriesSettings Then
                                        'load series settings here
                                        loNextDay.Config.LoadSettings(seriesinfo.SeriesSettings)
                                        If AttachSeriesConfigEx IsNot Nothing Then
                                            AttachSeriesConfigEx.Invoke(Me, loNextDay, loNextDay.Config.InitXML)
                                        End If
                                    End If
                                    If llngissuffix Then
                                        loSeries.SetPreviousDaySeries(loNextDay)
                                    End If
                                    If seriesinfo.HasProfileSettings Then

                                        For Each loXmlNode As XmlNode In seriesinfo.ProfileSettings
                                            Dim loProfile As VolatilityProfileBase = Nothing
                                            Dim liExpiryDate As Integer = 0
                                            If Integer.TryParse(XMLUtil.GetAttribute(loXmlNode, "ExpiryDate", ""), liExpiryDate) _
                             OrElse Integer.TryParse(XMLUtil.GetAttribute(loXmlNode, "Expiry", ""), liExpiryDate) Then

                                                'load profile settings here
                                                If Not loNextDay.TryGetProfile(liExpiryDate, loProfile) Then
                                                    loNextDay.TryCreateProfile(loXmlNode, loProfile)
                                                End If

                                                If loProfile IsNot Nothing Then
                                                    loProfile.Config.LoadSettings(loXmlNode)
                                                    If AttachProfileConfigEx IsNot Nothing Then
                                                        AttachProfileConfigEx.Invoke(Me, loProfile, loProfile.Config.InitXML)
                                                    End If
                                                    loProfile.RefreshVolatilityCalculator()
                                                End If
                                            End If
                                        Next

                                    End If

                                    ' Both series are held quiet during the load and released in
                                    ' Finally. The two update events then fire, prior-day series
                                    ' first.
                                    loNextDay.SetDeleted(seriesinfo.GetSeriesDeleted)

                                Finally
                                    loSeries.SuppressUpdateEvent = False
                                    loNextDay.SuppressUpdateEvent = False
                                End Try

                                RaiseEvent ContractSeriesUpdate(Me, loNextDay)
                                RaiseEvent ContractSeriesUpdate(Me, loSeries)
                            End If
                        End If

                    End If
                End If
            End If

        Catch ex As Exception
            Trace.WriteLine(String.Format("Contract::LoadSeriesPreviousTradeDay [{0}] Error: [{1}]: ", UniqueKey, ex.ToString()), "Error")
        End Try
    End Sub


    ''' <summary>
    ''' Runs only for plain Options contracts with the InRoleANTS1 user check. The manual series are
    ''' gathered first, and other series kinds are never saved here.
    ''' </summary>
    Protected Friend Sub SaveSeriesChanges(Optional ByVal forcesave As Boolean = False)

        Try
            If ContractType = ContractType.Options AndAlso moHost.UserData.InRoleANTS1 Then
                Dim ldtNow = HighResolutionDateTime.Now
                Dim lcolSeries As New List(Of ModelSeriesManual)
                For Each loSeries As ModelSeriesBase In SeriesList
                    Dim lSeries = TryCast(loSeries, ModelSeriesManual)
                    If lSeries IsNot Nothing Then lcolSeries.Add(lSeries)
                Next
                For Each loSeries As ModelSeriesManual In lcolSeries
                    ' Every manual series has LastUpdate stamped with the same now on every call,
                    ' whether or not anything from it is then saved.
                    loSeries.Config.LastUpdate = ldtNow
                    Dim loSaveData As New SortedList(Of Integer, MarketData.ExpiryData)

                    ' Series-level data is due when forced or once its SaveRequiredAsOfTime is not
                    ' later than now. It goes under key 0, and the save flag is cleared even when
                    ' no expiry data was found.
                    If (forcesave OrElse Not loSeries.SaveRequiredAsOfTime > ldtNow) Then
                        Dim loSeriesExpiryData As MarketData.ExpiryData = Nothing
                        If loSeries.TryGetExpiryData(0, loSeriesExpiryData) Then
                            loSaveData(0) = loSeriesExpiryData
                        End If
                        loSeries.ClearSaveRequired()
                    End If
                    ' Each due profile adds its data under its ExpiryDate key, so a series with
                    ' two due profiles plus due series data sends keys 0 and the two expiry dates
                    ' in sorted order.
                    For Each loProfile As VolatilityProfileBase In loSeries
                        If (forcesave OrElse Not loProfile.SaveRequiredAsOfTime > ldtNow) Then
                            Dim loProfileExpiryData As MarketData.ExpiryData = Nothing
                            If loSeries.TryGetExpiryData(loProfile.ExpiryDate, loProfileExpiryData) Then
                                loSaveData(loProfile.ExpiryDate) = loProfileExpiryData
                            End If
                            loProfile.ClearSaveRequired()
                        End If
                    Next
                    ' Firm storage is written only with the InRoleANTSEditor check and User
                    ' storage always. Other storage values are not written, though their save
                    ' flags have already been cleared above.
                    If loSaveData.Count > 0 Then
                        If loSeries.Storage = MarketDataStorageType.Firm Then
                            If moHost.UserData.InRoleANTSEditor Then
                                moHost.MarketData.SaveFirmContractData(loSeries.SeriesID, loSeries.Contract, loSaveData)
                            End If
                        ElseIf loSeries.Storage = MarketDataStorageType.User Then
                            moHost.MarketData.SaveUserContractData(loSeries.SeriesID, loSeries.Contract, loSaveData)
                        End If

                    End If
                Next
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("Contract::SaveSeriesChanges [{0}] Error: [{1}]: ", UniqueKey, ex.ToString()), "Error")
        End Try

    End Sub

    Private Function ToGuid(src As String) As Guid
        Dim stringbytes As Byte() = Encoding.UTF8.GetBytes(src)
        Dim hashedBytes As Byte() = (New System.Security.Cryptography.SHA1CryptoServiceProvider).ComputeHash(stringbytes)
        Array.Resize(hashedBytes, 16)
        Return New Guid(hashedBytes)
    End Function


    ''' <summary>
    ''' Writes the contract's user settings for options and futures contracts, with the InRoleANTS1
    ''' user check, once the scheduled save time has passed or when forced.
    ''' </summary>
    Protected Friend Sub SaveUserDataChanges(Optional ByVal forcesave As Boolean = False)

        Try
            If (ContractType = ContractType.Options OrElse ContractType = ContractType.Futures) AndAlso moHost.UserData.InRoleANTS1 Then
                Dim ldtNow = HighResolutionDateTime.Now

                ' Example: a change at t sets the due time to t+3s. A call at t+2s does nothing,
                ' while a call at t+4s saves and resets the due time to Date.MaxValue until the
                ' next change.
                If (forcesave OrElse Not mdtUserDataSaveRequiredAsOfTime > ldtNow) Then
                    mdtUserDataSaveRequiredAsOfTime = Date.MaxValue

                    Dim loGuid As Guid
                    ' A uniqueid that does not parse as a Guid is replaced with a new upper-case
                    ' Guid. The exchange and contract IDs are stamped onto the user data so the
                    ' stored record names its contract.
                    If Not Guid.TryParse(moUserData.uniqueid, loGuid) Then
                        moUserData.uniqueid = Guid.NewGuid.ToString.ToUpper
                    End If
                    moUserData.exchangeid = ExchangeID
                    moUserData.contractid = ContractID

                    Dim loDoc As New XmlDocument
                    Dim loRoot As XmlNode = loDoc.AppendChild(loDoc.CreateElement("UserData"))
                    Dim loNode As XmlNode = loRoot.AppendChild(loDoc.CreateElement("KeyValues"))
                    ' The node first receives the ConfigUtil serialization of the whole object.
                    ' loCol then adds attributes only for values that differ from the constants
                    ' checked below; for example, DeltaWeighting 1.0 and SlideIntervalType Tick
                    ' are left out.
                    ConfigUtil.SaveConfigSettings(moUserData, loNode, False, False, ConfigContext.Default, True)

                    Dim loCol As New KeyValues
                    With (moUserData)
                        If .AnalyzerSeries <> "" Then
                            loCol.AddOrUpdateValue("AnalyzerSeries", .AnalyzerSeries)
                        End If
                        If .ATMPriceMethod <> FuturesPriceCalculationType.MatrixCurveChange Then
                            loCol.AddOrUpdateValue("ATMPriceMethod", .ATMPriceMethod)
                        End If
                        If .DeltaWeighting <> 1.0 Then
                            loCol.AddOrUpdateValue("DeltaWeighting", .DeltaWeighting)
                        End If
                        If .PEShockImpactUnderlyingChangePercentage <> 0.1 Then
                            loCol.AddOrUpdateValue("PEShockImpactUnderlyingChangePercentage", .PEShockImpactUnderlyingChangePercentage)
                        End If
                        If Not .PEShockMatrixVolatilityIsPercentage Then
                            loCol.AddOrUpdateValue("PEShockMatrixVolatilityIsPercentage", .PEShockMatrixVolatilityIsPercentage)
                        End If
                        If .PEShockImpactVolatility <> 0.2 Then
                            loCol.AddOrUpdateValue("PEShockImpactVolatility", .PEShockImpactVolatility)
                        End If
                        If .PEShockMatrixVolatility <> 0.2 Then
                            loCol.AddOrUpdateValue("PEShockMatrixVolatility", .PEShockMatrixVolatility)
                        End If
                        If .SlideInterval <> 1 Then
                            loCol.AddOrUpdateValue("SlideInterval", .SlideInterval)
                        End If
                        If .SlideIntervalDollars <> 100.0 Then
                            loCol.AddOrUpdateValue("SlideIntervalDollars", .SlideIntervalDollars)
                        End If
                        If .SlideIntervalPercentage <> 0.005 Then
                            loCol.AddOrUpdateValue("SlideIntervalPercentage", .SlideIntervalPercentage)
                        End If
                        If .SlideIntervalType <> SlideIntervalType.Tick Then
                            loCol.AddOrUpdateValue("SlideIntervalType", .SlideIntervalType)
                        End If
                        If .TradeSeries <> "" Then
                            loCol.AddOrUpdateValue("TradeSeries", .TradeSeries)
                        End If
                        If .VegaWeighting <> 1.0 Then
                            loCol.AddOrUpdateValue("VegaWeighting", .VegaWeighting)
                        End If
                    End With

                    loCol.SaveSettings(loNode, False)

                    ' Nothing is sent when the node has no attributes. Otherwise the whole
                    ' UserData document is stored as one entry under key 0, filed by the user
                    ' data's uniqueid.
                    If loNode.Attributes.Count > 0 Then
                        Dim loList As New SortedList(Of Integer, MarketData.ExpiryData)
                        loList.Add(0, New MarketData.ExpiryData(0, loRoot.OuterXml, Deleted.NotDeleted))

                        moHost.MarketData.SaveUserContractData(moUserData.uniqueid, Me, loList)
                    End If
                End If
            End If

        Catch ex As Exception
            Trace.WriteLine(String.Format("Contract::SaveUserDataChanges [{0}] Error: [{1}]: ", UniqueKey, ex.ToString()), "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Replaces moUserData with a new object built from the message when the message is newer.
    ''' ConfigUtil restores the settings first, then any named key value present overrides its
    ''' field, and missing keys keep the restored value. Code holding the old UserData object keeps
    ''' the old values.
    ''' </summary>
    Protected Friend Sub LoadKeyValues(seriesinfo As SeriesMessageInfo)

        Try
            If moHost.UserData.InRoleANTS1 AndAlso seriesinfo.HasKeyValues Then

                ' An equal or older KeyValueUpdateTime leaves the current user data as it is.
                If moUserData Is Nothing OrElse seriesinfo.KeyValueUpdateTime > moUserData.UpdateTime Then
                    Dim loUserData As New ContractUserData(seriesinfo.KeyValueUpdateTime)
                    ConfigUtil.RestoreConfigSettings(loUserData, seriesinfo.KeyValueSettings, False, ConfigContext.Default)
                    Dim loKeyValues As New KeyValues
                    loKeyValues.LoadSettings(seriesinfo.KeyValueSettings)

                    With (loUserData)
                        Dim lstring As String = ""
                        Dim linteger As Integer = 0
                        Dim ldouble As Double = 0
                        Dim lboolean As Boolean = False
                        Dim lslideintervaltype As SlideIntervalType = 0
                        Dim lpricecalculationtype As FuturesPriceCalculationType = 0

                        If loKeyValues.TryGetValue("AnalyzerSeries", lstring) Then
                            .AnalyzerSeries = lstring
                        End If
                        If loKeyValues.TryGetValue("ATMPriceMethod", lpricecalculationtype) Then
                            .ATMPriceMethod = lpricecalculationtype
                        End If
                        If loKeyValues.TryGetValue("DeltaWeighting", ldouble) Then
                            .DeltaWeighting = ldouble
                        End If
                        If loKeyValues.TryGetValue("PEShockImpactUnderlyingChangePercentage", ldouble) Then
                            .PEShockImpactUnderlyingChangePercentage = ldouble
                        End If
                        If loKeyValues.TryGetValue("PEShockMatrixVolatilityIsPercentage", lboolean) Then
                            .PEShockMatrixVolatilityIsPercentage = lboolean
                        End If
                        If loKeyValues.TryGetValue("PEShockImpactVolatility", ldouble) Then
                            .PEShockImpactVolatility = ldouble
                        End If
                        If loKeyValues.TryGetValue("PEShockMatrixVolatility", ldouble) Then
                            .PEShockMatrixVolatility = ldouble
                        End If
                        If loKeyValues.TryGetValue("SlideInterval", linteger) Then
                            .SlideInterval = linteger
                        End If
                        If loKeyValues.TryGetValue("SlideIntervalDollars", ldouble) Then
                            .SlideIntervalDollars = ldouble
                        End If
                        If loKeyValues.TryGetValue("SlideIntervalPercentage", ldouble) Then
                            .SlideIntervalPercentage = ldouble
                        End If
                        If loKeyValues.TryGetValue("SlideIntervalType", lslideintervaltype) Then
                            .SlideIntervalType = lslideintervaltype
                        End If
                        If loKeyValues.TryGetValue("TradeSeries", lstring) Then
                            .TradeSeries = lstring
                        End If
                        If loKeyValues.TryGetValue("VegaWeighting", ldouble) Then
                            .VegaWeighting = ldouble
                        End If
                    End With

                    ' The message's SeriesID becomes the uniqueid, so SaveUserDataChanges later
                    ' writes under the same id instead of minting a new one.
                    loUserData.uniqueid = seriesinfo.SeriesID
                    moUserData = loUserData

                    Trace.WriteLine(String.Format("Contract::LoadKeyValues ContractID:[{3}] ExchangeID:[{4}] UpdateTime:[{0:yyyMMdd}] TradeSeries: [{1}] AnalyzerSeries: [{2}] ", loUserData.UpdateTime, loUserData.TradeSeries, loUserData.AnalyzerSeries, ContractID, ExchangeID), "T4APIPlus")
                End If
            End If

        Catch ex As Exception
            Trace.WriteLine(String.Format("Contract::LoadKeyValues [{0}] Error: [{1}]: ", UniqueKey, ex.ToString()), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Same loading rules as LoadKeyValues, but the result replaces moUserDataPriorTradeDate and
    ''' its timestamp check is against that object; no event is raised.
    ''' </summary>
    Protected Friend Sub LoadKeyValuesPriorTradeDate(seriesinfo As SeriesMessageInfo)

        Try
            If moHost.UserData.InRoleANTS1 AndAlso seriesinfo.HasKeyValues Then

                If moUserDataPriorTradeDate Is Nothing OrElse seriesinfo.KeyValueUpdateTime > moUserDataPriorTradeDate.UpdateTime Then
                    Dim loUserData As New ContractUserData(seriesinfo.KeyValueUpdateTime)
                    ConfigUtil.RestoreConfigSettings(loUserData, seriesinfo.KeyValueSettings, False, ConfigContext.Default)
                    Dim loKeyValues As New KeyValues
                    loKeyValues.LoadSettings(seriesinfo.KeyValueSettings)

                    With (loUserData)
                        Dim lstring As String = ""
                        Dim linteger As Integer = 0
                        Dim ldouble As Double = 0
                        Dim lboolean As Boolean = False
                        Dim lslideintervaltype As SlideIntervalType = 0
                        Dim lpricecalculationtype As FuturesPriceCalculationType = 0

                        If loKeyValues.TryGetValue("AnalyzerSeries", lstring) Then
                            .AnalyzerSeries = lstring
                        End If
                        If loKeyValues.TryGetValue("ATMPriceMethod", lpricecalculationtype) Then
                            .ATMPriceMethod = lpricecalculationtype
                        End If
                        If loKeyValues.TryGetValue("DeltaWeighting", ldouble) Then
                            .DeltaWeighting = ldouble
                        End If
                        If loKeyValues.TryGetValue("PEShockImpactUnderlyingChangePercentage", ldouble) Then
                            .PEShockImpactUnderlyingChangePercentage = ldouble
                        End If
                        If loKeyValues.TryGetValue("PEShockMatrixVolatilityIsPercentage", lboolean) Then
                            .PEShockMatrixVolatilityIsPercentage = lboolean
                        End If
                        If loKeyValues.TryGetValue("PEShockImpactVolatility", ldouble) Then
                            .PEShockImpactVolatility = ldouble
                        End If
                        If loKeyValues.TryGetValue("PEShockMatrixVolatility", ldouble) Then
                            .PEShockMatrixVolatility = ldouble
                        End If
                        If loKeyValues.TryGetValue("SlideInterval", linteger) Then
                            .SlideInterval = linteger
                        End If
                        If loKeyValues.TryGetValue("SlideIntervalDollars", ldouble) Then
                            .SlideIntervalDollars = ldouble
                        End If
                        If loKeyValues.TryGetValue("SlideIntervalPercentage", ldouble) Then
                            .SlideIntervalPercentage = ldouble
                        End If
                        If loKeyValues.TryGetValue("SlideIntervalType", lslideintervaltype) Then
                            .SlideIntervalType = lslideintervaltype
                        End If
                        If loKeyValues.TryGetValue("TradeSeries", lstring) Then
                            .TradeSeries = lstring
                        End If
                        If loKeyValues.TryGetValue("VegaWeighting", ldouble) Then
                            .VegaWeighting = ldouble
                        End If
                    End With

                    loUserData.uniqueid = seriesinfo.SeriesID
                    moUserDataPriorTradeDate = loUserData
                    Trace.WriteLine(String.Format("Contract::LoadKeyValuesPreviousTradeDay ContractID:[{3}] ExchangeID:[{4}] UpdateTime:[{0:yyyMMdd}] TradeSeries: [{1}] AnalyzerSeries: [{2}] ", loUserData.UpdateTime, loUserData.TradeSeries, loUserData.AnalyzerSeries, ContractID, ExchangeID), "T4APIPlus")

                End If
            End If

        Catch ex As Exception
            Trace.WriteLine(String.Format("Contract::LoadKeyValuesPreviousTradeDay [{0}] Error: [{1}]: ", UniqueKey, ex.ToString()), "Error")
        End Try
    End Sub


    Private Function TryMergeNodeAttributes(nodea As XmlNode, nodeb As XmlNode, ByRef results As XmlNode) As Boolean
        'This function recreates the nodes supplied but replacing the attributes found on node A with those from node B
        Dim lDocument As New XmlDocument
        TryMergeNodeAttributes = False
        Try
            If nodea IsNot Nothing AndAlso nodeb IsNot Nothing AndAlso nodea.Name.Equals(nodeb.Name) Then
                Dim ldic As New SortedDictionary(Of String, XmlAttribute)
                For Each att As XmlAttribute In nodeb
                    ldic(att.Name) = att
                Next
                For Each att As XmlAttribute In nodea
                    ldic(att.Name) = att
                Next
                Dim lnodenew As XmlNode = nodea.CloneNode(True)
                lnodenew.Attributes.RemoveAll()
                For Each att As XmlAttribute In ldic.Values
                    lnodenew.Attributes.Append(att.CloneNode(True))
                Next
                results = lnodenew
                TryMergeNodeAttributes = True
            End If

        Catch ex As Exception
            Trace.WriteLine(String.Format("Contract::MergeNodes [{0}] Error: [{1}]: ", UniqueKey, ex.ToString()), "Error")
        End Try
    End Function

    ''' <summary>
    ''' The same description text is the second sort key in CompareTo.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Display.Description(True)
    End Function

#End Region ' Series/Profile Config Load

#Region "ProcessMessage"

    ''' <summary>
    ''' Message types other than those listed are ignored.
    ''' </summary>
    Friend Sub Message(poMessage As Message)
        Select Case poMessage.MessageType
            Case MessageType.ContractSnapshotResponseD
                ProcessContractSnapshotResponse(poMessage)
            Case MessageType.ContractTradeD2
                ProcessContractTrade(poMessage)
            Case MessageType.ContractQuoteD
                ProcessContractQuote(poMessage)
            Case MessageType.ContractSkew
                ProcessContractSkew(poMessage)
            Case MessageType.ContractSkew2
                ProcessContractSkew2(poMessage)
        End Select
    End Sub

#End Region ' ProcessMessage

#Region "Market Details"

    ''' <summary>
    ''' One market's details: options contracts also add it to Expiries before it joins the full
    ''' list.
    ''' </summary>
    Friend Sub ProcessMarketDetails(poMarket As Market)
        If ContractType = ContractType.Options Then
            Expiries.Add(poMarket)
        End If

        moMarkets.Add(poMarket, True)
    End Sub


    ''' <summary>
    ''' Delivers a whole market list. With pbExpired it fills and completes the expired list.
    ''' Otherwise it completes the full list, loads stored series for options, and sends any
    ''' subscriptions that were waiting for the list.
    ''' </summary>
    Friend Sub ProcessMarketDetailsMulti(poCol As List(Of Market), pbExpired As Boolean)
        If pbExpired Then
            Call moExpiredOutrightMarkets.ProcessFilterResult(poCol)
            mblnExpiredMarketListComplete = True
        Else
            ' The requested flag is set here too, so a list that arrives without a request is not
            ' requested again by the Markets getter.
            mbMarketListRequested = True

            If ContractType = ContractType.Options Then
                ' Order matters: Expiries is filled first so the Expiries check in LoadSeries
                ' passes. The buffered series messages are then loaded and cleared from the host,
                ' followed by the prior-day ones.
                Expiries.AddRange(poCol)
                'latest series now will be in place
                Dim lcolseriesinfo As List(Of SeriesMessageInfo) = Nothing
                If moHost.MarketData.TryGetSeriesInfo(Me, lcolseriesinfo) Then
                    For Each loinfo As SeriesMessageInfo In lcolseriesinfo
                        LoadSeries(loinfo)
                    Next
                End If
                moHost.MarketData.ClearSeriesInfo(Me)
                If moHost.MarketData.TryGetSeriesPrevInfo(Me, lcolseriesinfo) Then
                    For Each loinfo As SeriesMessageInfo In lcolseriesinfo
                        LoadSeriesPreviousTradeDay(loinfo)
                    Next
                End If
                moHost.MarketData.ClearSeriesPrevInfo(Me)

                ' A blank or auto analyzer id selects AutoSeries directly, and the Analyzer change
                ' event is raised in every case, even when nothing changed. The prior-day analyzer
                ' changes, with its event, only in the blank-or-auto case, and an empty trade
                ' selection falls back to AutoSeries.
                Dim loOldSeries As ModelSeriesBase = AnalyzerSeries
                If moUserData.AnalyzerSeries = "" OrElse moUserData.AnalyzerSeries = AutoSeries.SeriesID Then
                    moAnalyzerSeries = AutoSeries
                End If
                RaiseEvent ContractSeriesChanged(Me, New ContractSeriesChangedEventArgs(Me, ProfileUseType.Analyzer, loOldSeries, AnalyzerSeries))
                If moUserDataPriorTradeDate.AnalyzerSeries = "" OrElse moUserDataPriorTradeDate.AnalyzerSeries = AutoSeries.SeriesID Then
                    loOldSeries = AnalyzerSeriesPriorTradeDate
                    moAnalyzerSeriesPriorTradeDate = AutoSeries
                    RaiseEvent ContractSeriesChanged(Me, New ContractSeriesChangedEventArgs(Me, ProfileUseType.AnalyzerNextDate, loOldSeries, AnalyzerSeriesPriorTradeDate))
                End If
                loOldSeries = TradeSeries
                If TradeSeries.IsEmpty Then
                    moTradeSeries = AutoSeries
                End If
                RaiseEvent ContractSeriesChanged(Me, New ContractSeriesChangedEventArgs(Me, ProfileUseType.Trade, loOldSeries, TradeSeries))

            End If

            ' The list is filled, then marked complete, then SubscribeImp runs. Subscriptions
            ' asked for earlier were held because Markets.Complete was false, and they are sent
            ' now.
            moMarkets.ProcessFilterResult(poCol)
            mblnMarketListComplete = True

            SubscribeImp()
        End If
    End Sub

#End Region ' Market Details

#Region "Subscriptions"

    ''' <summary>
    ''' Records which feeds are wanted; the flags stay set, so a call made before the market list is
    ''' complete is honoured when ProcessMarketDetailsMulti later calls SubscribeImp.
    ''' </summary>
    Public Sub Subscribe(pbQuotes As Boolean, pbTrades As Boolean)
        If pbTrades Then
            mbNeedTradeFeed = True
        End If

        If pbQuotes Then
            mbNeedQuoteFeed = True
        End If

        SubscribeImp()
    End Sub


    ''' <summary>
    ''' Does nothing until the market list is complete, then subscribes every wanted feed, even one
    ''' already subscribed. The quote sequence goes back to -1 so the first quote after subscribing
    ''' is not treated as a gap.
    ''' </summary>
    Private Sub SubscribeImp()
        If Markets.Complete Then
            If mbNeedTradeFeed Then
                mbTradeFeed = SubscribeTradeFeedImp(True)
            End If

            If mbNeedQuoteFeed Then
                miQuoteSequence = -1
                mbQuoteFeed = SubscribeQuoteFeedImp(True)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Asks listeners whether the feeds are still needed before dropping them. Each market is told
    ''' its quote feed was dropped so it can update its own state.
    ''' </summary>
    Public Sub Unsubscribe()
        If mbQuoteFeed OrElse mbTradeFeed Then
            Dim loNeedQuoteFeed As Boolean = False
            Dim loNeedTradeFeed As Boolean = False

            RaiseEvent ContractSubscriptionNeeded(Me, loNeedQuoteFeed, loNeedTradeFeed)

            If mbQuoteFeed AndAlso Not loNeedQuoteFeed Then
                SubscribeQuoteFeedImp(False)
                mbQuoteFeed = False

                For Each loMarket As Market In Markets
                    loMarket.QuoteFeedUnsubscribed()
                Next
            End If

            ' The trade feed is also kept while any market still holds its own trade subscription
            ' in moTradeFeedMarkets.
            If mbTradeFeed AndAlso Not loNeedTradeFeed AndAlso moTradeFeedMarkets.Count = 0 Then
                SubscribeTradeFeedImp(False)
                mbTradeFeed = False
            End If
        End If
    End Sub

#End Region ' Subscriptions

#Region "Snapshot"

    ''' <summary>
    ''' Snapshot requests waiting for a response, keyed by request ID; several IDs may point at the
    ''' same data object.
    ''' </summary>
    Private moPendingSnapshots As New ConcurrentDictionary(Of String, ContractSnapshotData)

    Protected Sub AddPendingSnapshot(ByVal psID As String, ByVal poData As ContractSnapshotData)
        moPendingSnapshots.TryAdd(psID, poData)
    End Sub

    ''' <summary>
    ''' Removes every key that maps to this data object. It loops over a ToArray copy so entries can
    ''' be removed during the loop.
    ''' </summary>
    Protected Sub RemovePendingSnapshots(ByVal poData As ContractSnapshotData)
        For Each loEntry In moPendingSnapshots.ToArray
            If loEntry.Value Is poData Then
                Dim loRemoved As ContractSnapshotData = Nothing
                moPendingSnapshots.TryRemove(loEntry.Key, loRemoved)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The base returns Nothing; derived classes that support snapshots override this and register
    ''' their request through AddPendingSnapshot.
    ''' </summary>
    Public Overridable Function RequestSnapshot() As ContractSnapshotData
        Return Nothing
    End Function

    ''' <summary>
    ''' A response with a request ID finds and removes its pending entry; one without an ID gets a
    ''' fresh data object for its expiry, strategy and include options. The quote snapshot is
    ''' applied to the markets in both cases, even when the ID matched no pending request.
    ''' </summary>
    Private Sub ProcessContractSnapshotResponse(poMessage As Message)
        Dim loMsg As MsgContractSnapshotResponseD = DirectCast(poMessage, MsgContractSnapshotResponseD)
        Dim loData As ContractSnapshotData = Nothing
        If Not String.IsNullOrWhiteSpace(loMsg.RequestID) Then
            If moPendingSnapshots.TryGetValue(loMsg.RequestID, loData) Then
                Dim loRemoved As ContractSnapshotData = Nothing
                moPendingSnapshots.TryRemove(loMsg.RequestID, loRemoved)
            End If
        Else
            loData = New ContractSnapshotData(Me, loMsg.ExpiryDate, loMsg.StrategyType, loMsg.Include)
        End If

        Me.ProcessQuoteSnapshot(loMsg)

        If loData IsNot Nothing Then
            loData.ProcessResponse(loMsg)

            ' Requested snapshots are published only once their data reports complete; unrequested
            ' ones are published for every response.
            If loData.Complete OrElse String.IsNullOrWhiteSpace(loMsg.RequestID) Then
                RaiseEvent ContractSnapshot(Me, loData)
            End If
        End If
    End Sub

#End Region ' Snapshot

#Region "Trade feed"

    Private mbNeedTradeFeed As Boolean = False
    Private mbTradeFeed As Boolean = False

    ''' <summary>
    ''' Markets with their own trade subscription, keyed by MarketID; TryAdd ignores a second
    ''' subscription for the same market.
    ''' </summary>
    Private moTradeFeedMarkets As New ConcurrentDictionary(Of String, Market)

    Friend Sub SubscribeTradeFeed(poMarket As Market)
        moTradeFeedMarkets.TryAdd(poMarket.MarketID, poMarket)

        Subscribe(False, True)
    End Sub

    Friend Sub UnsubscribeTradeFeed(poMarket As Market)
        Dim loRemoved As Market = Nothing
        moTradeFeedMarkets.TryRemove(poMarket.MarketID, loRemoved)

        Unsubscribe()
    End Sub

    ''' <summary>
    ''' The base body returns False, so without a derived override the feed flag is never set to
    ''' True.
    ''' </summary>
    Protected Overridable Function SubscribeTradeFeedImp(pbSubscribe As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' Applies each item of a trade message to its market. Trades are gathered into one
    ''' ContractTrade event, and settlement and high/low changes are raised once per market after
    ''' the whole message has been processed.
    ''' </summary>
    Private Sub ProcessContractTrade(poMessage As Message)
        Dim loMsg As MsgContractTradeD2 = DirectCast(poMessage, MsgContractTradeD2)
        Dim loData As New ContractTradeData(Me, loMsg)

        Dim loSettlements As New Dictionary(Of Market, Market)
        Dim loHighLows As New Dictionary(Of Market, Market)

        For Each loItem In loMsg.Items
            Dim loMarket As Market = Nothing
            If Not String.IsNullOrWhiteSpace(loItem.MarketID) Then
                loMarket = Markets(loItem.MarketID)
            End If

            Select Case loItem.Type
                Case MsgContractTradeD2.ItemType.Trade
                    Dim loTrade As MsgContractTradeD2.Trade = CType(loItem, MsgContractTradeD2.Trade)
                    If loMarket IsNot Nothing Then
                        ' When trade summaries are off and a trade carries more than one order
                        ' volume, it is split into one trade per order with a running total. For
                        ' example, total 100, last 6 and order volumes 2 and -4 give trades of 2
                        ' (total 96) and 4 (total 100).
                        If (Not Host.Settings.TradeSummary) AndAlso (loTrade.OrderVolumes IsNot Nothing) AndAlso (1 < loTrade.OrderVolumes.Length) Then
                            Dim lRunningTotalTradedVolume = (loTrade.TotalTradedVolume - loTrade.LastTradeVolume)
                            For Each lOrderVolume In loTrade.OrderVolumes
                                Dim lVolume = Math.Abs(lOrderVolume)
                                Dim lOrderTrade = New MsgContractTradeD2.Trade
                                lOrderTrade.AtBidOrOffer = loTrade.AtBidOrOffer
                                lOrderTrade.DueToSpread = loTrade.DueToSpread
                                lOrderTrade.LastTradePrice = loTrade.LastTradePrice
                                lOrderTrade.MarketID = loTrade.MarketID
                                lOrderTrade.Time = loTrade.Time
                                lOrderTrade.LastTradeVolume = lVolume
                                lRunningTotalTradedVolume += lOrderTrade.LastTradeVolume
                                lOrderTrade.TotalTradedVolume = lRunningTotalTradedVolume
                                lOrderTrade.TotalTradeCount = loTrade.TotalTradeCount
                                loData.Add(loMarket.ProcessContractTrade(lOrderTrade))
                            Next
                        Else
                            ' Items for markets that do not resolve from Markets are skipped for
                            ' trades, settlements and high/lows.
                            loData.Add(loMarket.ProcessContractTrade(loTrade))
                        End If

                    End If

                ' Several settlement items for one market in the same message collapse into one
                ' dictionary entry and so one settlement event.
                Case MsgContractTradeD2.ItemType.SettlementDetails, MsgContractTradeD2.ItemType.SettlementDetailsEDSP, MsgContractTradeD2.ItemType.SettlementDetailsEdspOverride, MsgContractTradeD2.ItemType.SettlementDetailsNonEdsp, MsgContractTradeD2.ItemType.SettlementDetailsNonEdspOverride
                    If loMarket IsNot Nothing Then
                        If loMarket.ProcessContractSettlement(loItem) Then
                            loSettlements(loMarket) = loMarket
                        End If
                    End If


                Case MsgContractTradeD2.ItemType.DailyHigh, MsgContractTradeD2.ItemType.Open, MsgContractTradeD2.ItemType.Reset
                    If loMarket IsNot Nothing Then
                        If loMarket.ProcessContractHighLow(loItem) Then
                            loHighLows(loMarket) = loMarket
                        End If
                    End If

                ' A mode item with a market ID goes to that market. One without an ID applies to
                ' every market whose expiry matches (0 matches any) and whose security group
                ' matches (blank matches any).
                Case MsgContractTradeD2.ItemType.Mode
                    Dim loMode As MsgContractTradeD2.ExpiryMode = DirectCast(loItem, MsgContractTradeD2.ExpiryMode)
                    If loMarket IsNot Nothing Then
                        loMarket.ProcessContractMode(loMode)
                    ElseIf String.IsNullOrWhiteSpace(loItem.MarketID) Then
                        ' Handle multileg:
                        For Each loCheck As Market In Markets
                            If (loMode.ExpiryDate = 0 OrElse loMode.ExpiryDate = loCheck.ExpiryDate) AndAlso _
                                (String.IsNullOrWhiteSpace(loMode.SecurityGroup) OrElse loMode.SecurityGroup = loCheck.SecurityGroup) Then
                                loCheck.ProcessContractMode(loMode)
                            End If
                        Next
                    End If
            End Select
        Next

        ' The trade event fires only when at least one trade was produced; settlement and high/low
        ' events follow it.
        If loData.Trades.Count > 0 Then
            RaiseEvent ContractTrade(Me, loData)
        End If

        If loSettlements.Count > 0 Then
            For Each loMarket As Market In loSettlements.Values
                loMarket.RaiseMarketSettlement(loMarket.GetSettlement)
            Next
        End If

        If loHighLows.Count > 0 Then
            For Each loMarket As Market In loHighLows.Values
                loMarket.RaiseMarketHighLow(loMarket.GetHighLow())
            Next
        End If
    End Sub

#End Region ' Trade feed

#Region "Quote Feed"


    Private mbNeedQuoteFeed As Boolean = False
    Private mbQuoteFeed As Boolean = False

    ''' <summary>
    ''' Last quote message sequence seen; -1 means none yet, so no gap can be detected.
    ''' </summary>
    Private miQuoteSequence As Integer = -1


    Public ReadOnly Property QuoteFeedSubscribed() As Boolean
        Get
            Return mbQuoteFeed
        End Get
    End Property

    Protected Overridable Function SubscribeQuoteFeedImp(pbSubscribe As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' Raised for a market's quote request regardless of whether the quote feed is subscribed.
    ''' </summary>
    Friend Sub ProcessMarketRFQ(poMarket As Market)
        Dim loData As New ContractQuoteData(Me, poMarket.GetDepth.Mode)
        loData.Add(poMarket)

        RaiseEvent ContractQuote(Me, loData)
    End Sub


    ''' <summary>
    ''' Applies a quote message to its markets and raises ContractQuote even when no market changed.
    ''' A broken sequence marks the data as a reset.
    ''' </summary>
    Private Sub ProcessContractQuote(poMessage As Message)
        Dim loMsg As MsgContractQuoteD = DirectCast(poMessage, MsgContractQuoteD)
        Dim lbReset As Boolean = False
        ' For example, after sequence 5, a message with sequence 7 sets the reset flag and 6 does
        ' not. A negative sequence on either side skips the check and is not stored.
        If miQuoteSequence >= 0 AndAlso loMsg.Sequence >= 0 Then
            If (miQuoteSequence + 1) <> loMsg.Sequence Then
                lbReset = True 'We missed an update and need to start processing quotes again
            End If
        End If
        If loMsg.Sequence >= 0 Then miQuoteSequence = loMsg.Sequence

        Dim loData As New ContractQuoteData(Me, loMsg, lbReset)

        ' A Close message with no quotes closes markets without per-market data. An empty quote
        ' stamped with the host's remote time is applied to markets in the message's group, or to
        ' all markets when the message has a blank ContractID.
        If loMsg.Mode = MarketMode.Close AndAlso loMsg.Quotes.Count = 0 Then
            Dim liq As New MsgContractQuoteD.Quote
            liq.Time = Host.RemoteTime()
            For Each loMark As Market In Markets
                If loMark.Group = loMsg.Group OrElse String.IsNullOrWhiteSpace(loMsg.ContractID) Then
                    If loMark.ProcessContractQuote(liq, loMsg.Mode) Then loData.Add(loMark)
                End If

            Next
        Else
            For Each loQuote As MsgContractQuoteD.Quote In loMsg.Quotes
                ' Quotes for markets not in the list are logged as warnings and skipped rather
                ' than failing the whole message.
                Dim loMarket As Market = Me.Markets.Item(loQuote.MarketID)
                If loMarket Is Nothing Then
                    Trace.WriteLine(String.Format("Contract::ProcessContractQuote Market [{0}] not found", loQuote.MarketID), "Warning")
                    Continue For
                End If

                If loMarket.ProcessContractQuote(loQuote) Then loData.Add(loMarket)
            Next
        End If

        RaiseEvent ContractQuote(Me, loData)
    End Sub

    ''' <summary>
    ''' Market-initiated quote changes are published only while the contract's quote feed is
    ''' subscribed.
    ''' </summary>
    Friend Sub ProcessContractQuote(poMarket As Market)
        If mbQuoteFeed Then
            Dim loData As New ContractQuoteData(Me, poMarket.GetDepth.Mode)
            loData.Add(poMarket)

            RaiseEvent ContractQuote(Me, loData)
        End If
    End Sub


    ''' <summary>
    ''' Each market in the snapshot updates its own quote state; unknown market IDs are logged and
    ''' skipped.
    ''' </summary>
    Private Sub ProcessQuoteSnapshot(poMessage As MsgContractSnapshotResponseD)
        For Each loMrktD2 In poMessage.Markets.Values
            Dim loMarket = Markets.Item(loMrktD2.MarketID)
            If loMarket Is Nothing Then
                Trace.WriteLine(String.Format("Contract::ProcessQuoteSnapshot Market [{0}] not found", loMrktD2.MarketID), "Warning")
                Continue For
            End If

            loMarket.ProcessQuoteSnapshot(poMessage, loMrktD2)
        Next
    End Sub

#End Region ' Quote Feed

#Region "Series"

    ''' <summary>
    ''' Shared placeholder created on first use; the analyzer, prior-day analyzer and trade
    ''' selections return it while they are unset.
    ''' </summary>
    Private moEmptySeries As ModelSeriesBase = Nothing

    Public ReadOnly Property EmptySeries() As ModelSeriesBase
        Get
            If moEmptySeries Is Nothing Then
                moEmptySeries = New ModelSeriesEmpty(Me)
            End If
            Return moEmptySeries
        End Get
    End Property

    Private moAnalyzerSeriesPriorTradeDate As ModelSeriesBase = Nothing

    Public ReadOnly Property AnalyzerSeriesPriorTradeDate() As ModelSeriesBase
        Get
            If moAnalyzerSeriesPriorTradeDate Is Nothing Then
                moAnalyzerSeriesPriorTradeDate = EmptySeries
            End If

            Return moAnalyzerSeriesPriorTradeDate
        End Get
    End Property

    Private moAnalyzerSeries As ModelSeriesBase = Nothing

    Public ReadOnly Property AnalyzerSeries() As ModelSeriesBase
        Get
            If moAnalyzerSeries Is Nothing Then
                moAnalyzerSeries = EmptySeries
            End If

            Return moAnalyzerSeries
        End Get
    End Property

    ''' <summary>
    ''' Resolves the given series by its SeriesID in SeriesList, so a copy with the same ID selects
    ''' the stored instance. It stores the result, records its ID in UserData and schedules a
    ''' user-data save three seconds ahead.
    ''' </summary>
    Public Sub SetAnalyzerSeries(series As ModelSeriesBase, Optional suppressevents As Boolean = False)
        'This function searches for a manual series as per the one supplied, giving preference to the one that has been
        'set first.

        Dim loNewAnalyzerSeries As ModelSeriesBase = Nothing
        Dim lOldAnalyzerSeries As ModelSeriesBase = AnalyzerSeries
        If series IsNot Nothing AndAlso Not series.IsAuto Then
            SeriesList.TryGetSeries(series.SeriesID, loNewAnalyzerSeries)
        End If
        ' Nothing, an auto series, an ID not in SeriesList, or a deleted series all fall back to
        ' AutoSeries. When series is Nothing the first test is already true, so Deleted is never
        ' read.
        If loNewAnalyzerSeries Is Nothing OrElse (Not series.Deleted.Equals(Deleted.NotDeleted)) Then
            loNewAnalyzerSeries = AutoSeries
        End If
        moAnalyzerSeries = loNewAnalyzerSeries
        Me.UserData.AnalyzerSeries = loNewAnalyzerSeries.SeriesID
        mdtUserDataSaveRequiredAsOfTime = HighResolutionDateTime.Now.Add(New TimeSpan(0, 0, 3))
        If Not suppressevents Then
            RaiseEvent ContractSeriesChanged(Me, New ContractSeriesChangedEventArgs(Me, ProfileUseType.Analyzer, lOldAnalyzerSeries, AnalyzerSeries))
        End If
    End Sub

    ''' <summary>
    ''' Resolves the series the same way as SetAnalyzerSeries, but for the prior-day selection. It
    ''' neither records the choice in user data nor schedules a save.
    ''' </summary>
    Public Sub SetAnalyzerSeriesPreviousDay(series As ModelSeriesBase, Optional suppressevents As Boolean = False)
        'This function searches for a manual series as per the one supplied, giving preference to the one that has been
        'set first.

        Dim loNewAnalyzerSeriesPreviousDay As ModelSeriesBase = Nothing
        Dim lOldAnalyzerSeries As ModelSeriesBase = AnalyzerSeriesPriorTradeDate
        If series IsNot Nothing AndAlso Not series.IsAuto Then
            SeriesList.TryGetSeries(series.SeriesID, loNewAnalyzerSeriesPreviousDay)
        End If
        If loNewAnalyzerSeriesPreviousDay Is Nothing OrElse (Not series.Deleted.Equals(Deleted.NotDeleted)) Then
            loNewAnalyzerSeriesPreviousDay = AutoSeries
        End If
        moAnalyzerSeriesPriorTradeDate = loNewAnalyzerSeriesPreviousDay
        If Not suppressevents Then
            RaiseEvent ContractSeriesChanged(Me, New ContractSeriesChangedEventArgs(Me, ProfileUseType.AnalyzerNextDate, lOldAnalyzerSeries, AnalyzerSeriesPriorTradeDate))
        End If
    End Sub

    Public Sub ClearAnalyzerSeries()
        SetAnalyzerSeries(Nothing)
    End Sub


    Private moAutoSeries As ModelSeriesBase = Nothing

    ''' <summary>
    ''' Built once together with its own previous-day auto series, so skew for the prior trade date
    ''' always has a target.
    ''' </summary>
    Public ReadOnly Property AutoSeries() As ModelSeriesBase
        Get
            If moAutoSeries Is Nothing Then
                moAutoSeries = New ModelSeriesAuto(Me)
                moAutoSeries.SetPreviousDaySeries(New ModelSeriesAuto(Me, True))

            End If
            Return moAutoSeries
        End Get
    End Property

    Private moTradeSeries As ModelSeriesBase = Nothing

    Public ReadOnly Property TradeSeries() As ModelSeriesBase
        Get
            If moTradeSeries Is Nothing Then
                moTradeSeries = EmptySeries
            End If

            Return moTradeSeries
        End Get
    End Property

    ''' <summary>
    ''' Same resolution and fallback rules as SetAnalyzerSeries, applied to the trade selection. The
    ''' chosen ID is stored in UserData.TradeSeries and a save is scheduled.
    ''' </summary>
    Public Sub SetTradeSeries(series As ModelSeriesBase, Optional suppressevents As Boolean = False)
        'This function searches for a manual series as per the one supplied, giving preference to the one that has been
        'set first.

        Dim loNewTradeSeries As ModelSeriesBase = Nothing
        Dim loOldTradeSeries As ModelSeriesBase = TradeSeries
        If series IsNot Nothing AndAlso Not series.IsAuto Then
            SeriesList.TryGetSeries(series.SeriesID, loNewTradeSeries)
        End If
        If loNewTradeSeries Is Nothing OrElse (Not series.Deleted.Equals(Deleted.NotDeleted)) Then
            loNewTradeSeries = AutoSeries
        End If
        moTradeSeries = loNewTradeSeries
        Me.UserData.TradeSeries = loNewTradeSeries.SeriesID
        mdtUserDataSaveRequiredAsOfTime = HighResolutionDateTime.Now.Add(New TimeSpan(0, 0, 3))
        If Not suppressevents Then
            RaiseEvent ContractSeriesChanged(Me, New ContractSeriesChangedEventArgs(Me, ProfileUseType.Trade, loOldTradeSeries, TradeSeries))
        End If
    End Sub

    Public Sub ClearTradeSeries()
        SetTradeSeries(Nothing)
    End Sub

    ''' <summary>
    ''' True when no series with this ID is in SeriesList, or when one is but it is a different
    ''' object. Passing the stored instance itself returns False, and Nothing returns False.
    ''' </summary>
    Public Function IsSeriesNewOrCopy(series As ModelSeriesBase) As Boolean
        Dim lblnResult As Boolean = False
        If series IsNot Nothing Then
            Dim loSeries As ModelSeriesBase = Nothing
            loSeries = SeriesList.Item(series.SeriesID)
            If loSeries Is Nothing OrElse Not Object.ReferenceEquals(loSeries, series) Then
                ' If this series isn't the same object instance as the one
                ' we already have with the same ID, then either we don't have it
                ' yet or they've done a copy operation. We treat them the same...
                '
                ' This is fundamentally for the Skew Grid. We are setting up all
                ' series in the grid ourselves. If we come across a series with the
                ' same ID but different object instance, then it's a copy operation
                ' and we want to subscribe to the valuation data before the profile
                ' select dialog appears.
                lblnResult = True
            End If
        End If
        Return lblnResult
    End Function

#End Region ' Series

#Region "Skew Subscription"

    Private mbSkewFeed As Boolean = False

    ''' <summary>
    ''' Only the first call sends the subscription and returns its result; later calls while the
    ''' feed is on return False without sending anything.
    ''' </summary>
    Public Function SubscribeSkew() As Boolean
        If Not mbSkewFeed Then
            mbSkewFeed = True
            SubscribeSkew = SubscribeSkewImp(True)
        End If

    End Function

    ''' <summary>
    ''' Drops the skew feed only when no listener sets the ByRef flag to keep it.
    ''' </summary>
    Public Sub UnsubscribeSkew()
        If mbSkewFeed Then
            Dim loNeedSkewFeed As Boolean = False

            RaiseEvent ContractSkewSubscriptionNeeded(Me, loNeedSkewFeed)

            If Not loNeedSkewFeed Then
                SubscribeSkewImp(False)
                mbSkewFeed = False
            End If
        End If
    End Sub

    Protected Overridable Function SubscribeSkewImp(pbSubscribe As Boolean) As Boolean
    End Function

    <Obsolete("When the server has no chance at running below version 4.7.72 then this method can be removed.", False)>
    Private Sub ProcessContractSkew(poMessage As Message)
        Dim loMsg As MsgContractSkew = DirectCast(poMessage, MsgContractSkew)
        If loMsg IsNot Nothing Then
            Dim loMsg2 As New MsgContractSkew2
            loMsg2.ExchangeID = loMsg.ExchangeID
            loMsg2.ContractID = loMsg.ContractID
            loMsg2.Delayed = loMsg.Delayed
            loMsg2.Mode = loMsg.Mode
            For Each loExpiry As MsgContractSkew.Expiry In loMsg.Expiries
                Dim loExpiry2 As New MsgContractSkew2.Expiry With {.ExpiryDate = loExpiry.ExpiryDate, .ExpiryType = loExpiry.ExpiryType, .TradeDate = loExpiry.TradeDate, .Time = loExpiry.Time, .TimeInYears = loExpiry.TimeInYears, .UnderlyingCash = loExpiry.UnderlyingCash}
                For Each loKnot As KeyValuePair(Of Double, Double?) In loExpiry.BaseKnots
                    If loKnot.Value.HasValue Then
                        loExpiry2.BaseKnots(loKnot.Key) = loKnot.Value
                    End If
                Next
                loMsg2.Expiries.Add(loExpiry2)
            Next
            ProcessContractSkew2(loMsg2)
        End If
    End Sub

    ''' <summary>
    ''' Expiries for the current trade date go to AutoSeries and prior-trade-date ones to its
    ''' previous-day auto series; other expiry types are ignored.
    ''' </summary>
    Private Sub ProcessContractSkew2(poMessage As Message)
        Dim loMsg As MsgContractSkew2 = DirectCast(poMessage, MsgContractSkew2)
        If loMsg IsNot Nothing Then
            For Each loExpiry As MsgContractSkew2.Expiry In loMsg.Expiries
                If loExpiry.ExpiryType = SkewExpiryType.CurrentTradeDate Then
                    AutoSeries.ProcessContractSkewExpiry(loExpiry)
                ElseIf loExpiry.ExpiryType = SkewExpiryType.PriorTradeDate Then
                    Dim loPreviousDay As ModelSeriesBase = Nothing
                    If AutoSeries.TryGetPreviousDay(loPreviousDay) Then
                        Dim loAutoPreviousDay As ModelSeriesAuto = TryCast(loPreviousDay, ModelSeriesAuto)
                        If loAutoPreviousDay IsNot Nothing Then
                            loAutoPreviousDay.ProcessContractSkewExpiry(loExpiry)
                        End If
                    End If
                End If
            Next
        End If

        ' After every skew message, a blank or auto analyzer selection is set to AutoSeries again.
        ' This raises ContractSeriesChanged and schedules a user-data save each time.
        If moUserData.AnalyzerSeries = "" OrElse moUserData.AnalyzerSeries = AutoSeries.SeriesID Then
            SetAnalyzerSeries(AutoSeries)
        End If
        If moUserDataPriorTradeDate.AnalyzerSeries = "" OrElse moUserDataPriorTradeDate.AnalyzerSeries = AutoSeries.SeriesID Then
            Dim loOldSeries As ModelSeriesBase = AnalyzerSeriesPriorTradeDate
            moAnalyzerSeriesPriorTradeDate = AutoSeries
            RaiseEvent ContractSeriesChanged(Me, New ContractSeriesChangedEventArgs(Me, ProfileUseType.AnalyzerNextDate, loOldSeries, AnalyzerSeriesPriorTradeDate))
        End If
    End Sub

#End Region ' Skew Subscription

#Region "Trading schedule"

    Private msLastTradingSchedule As String = ""
    Private moTradingSchedule As TradingSchedule = Nothing

    ''' <summary>
    ''' The schedule is parsed again only when the raw data string differs from the last one parsed;
    ''' unchanged data reuses the cached object.
    ''' </summary>
    Public ReadOnly Property TradingSchedule() As TradingSchedule
        Get
            Dim lsNewData As String = TradingScheduleData
            If lsNewData <> msLastTradingSchedule OrElse moTradingSchedule Is Nothing Then
                msLastTradingSchedule = lsNewData
                moTradingSchedule = New TradingSchedule(lsNewData)
            End If

            Return moTradingSchedule
        End Get
    End Property

#End Region ' Trading schedule


#Region "moSeriesList_SeriesUpdate"

    Private Sub moSeriesList_SeriesUpdate(contract As Contract, series As ModelSeriesBase) Handles moSeriesList.SeriesUpdate
        RaiseEvent ContractSeriesUpdate(contract, series)
    End Sub


#End Region

#Region "Re-initialisation"

    ''' <summary>
    ''' Called after a reconnect. It asks again, with pbRetry True, for market lists requested but
    ''' never completed, and re-sends each feed whose subscribed flag is still set. The flags
    ''' themselves are not changed.
    ''' </summary>
    Friend Overridable Sub InitialiseConnectionData()
        If mbMarketListRequested AndAlso Not mblnMarketListComplete Then
            RequestMarketList(pbRetry:=True)
        End If
        If mbExpiredMarketListRequested AndAlso Not mblnExpiredMarketListComplete Then
            RequestExpiredOutrightMarketList(pbRetry:=True)
        End If

        If mbTradeFeed Then
            SubscribeTradeFeedImp(True)
        End If

        If mbQuoteFeed Then
            SubscribeQuoteFeedImp(True)
        End If

        If mbSkewFeed Then
            SubscribeSkewImp(True)
        End If
    End Sub

    ''' <summary>
    ''' While the quote feed is subscribed, a fresh Close-mode message is pushed through the normal
    ''' quote path; there, a Close with no quotes and a blank ContractID closes every market.
    ''' </summary>
    Friend Sub DeInitialiseConnectionData()
        If mbQuoteFeed Then
            Dim loMsg As New MsgContractQuoteD
            loMsg.Mode = MarketMode.Close
            ProcessContractQuote(loMsg)
        End If
    End Sub

#End Region ' Re-initialisation

#Region "IComparable Support"
    ''' <summary>
    ''' A Nothing argument returns -1, so Nothing sorts after every contract. Otherwise contracts
    ''' order by exchange, then display description, and finally by UniqueKey, which is also used if
    ''' the earlier comparisons throw.
    ''' </summary>
    Public Function CompareTo(other As Contract) As Integer Implements System.IComparable(Of Contract).CompareTo
        If other Is Nothing Then
            Return -1
        ElseIf Object.ReferenceEquals(other, Me) Then
            Return 0
        End If

        Try
            Dim lExchangeCompare = Me.Exchange.CompareTo(other.Exchange)
            If lExchangeCompare <> 0 Then
                Return lExchangeCompare
            End If

            Dim lContractCompare = Me.Display.Description(True).CompareTo(other.Display.Description(True))
            If lContractCompare <> 0 Then
                Return lContractCompare
            End If

        Catch ex As Exception
            Trace.WriteLine(String.Format("Contract::CompareTo [{0}] Error comparing to contract: [{1}]: {2}", Me.UniqueKey, other.UniqueKey, ex.ToString()), "Error")
        End Try

        Return Me.UniqueKey.CompareTo(other.UniqueKey)
    End Function

    ''' <summary>
    ''' Any object that is not a Contract becomes Nothing here and so compares as -1.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
        Return Me.CompareTo(TryCast(obj, Contract))
    End Function

#End Region ' IComparable Support

#Region "Pricing"

    ''' <summary>
    ''' Derived classes supply identity, relations, trade-date rules, schedule data, the market-list
    ''' requests, and yield and margin figures. Markets, Underlying, UpdateTradeDate and
    ''' TradingSchedule all rely on these.
    ''' </summary>
    Public MustOverride ReadOnly Property ContractID() As String

    Public MustOverride ReadOnly Property ContractType() As ContractType
    Public MustOverride ReadOnly Property InternalDescription() As String

    Protected MustOverride Sub RequestMarketList(pbRetry As Boolean)
    Protected MustOverride Sub RequestExpiredOutrightMarketList(pbRetry As Boolean)

    Public MustOverride ReadOnly Property Enabled As Boolean
    Public MustOverride ReadOnly Property Relations() As ContractRelationList
    Public MustOverride ReadOnly Property TradeDate() As TradeDate
    Public MustOverride ReadOnly Property Currency() As String
    Public MustOverride Function GetCurrency() As Currency
    Public MustOverride ReadOnly Property Category() As CategoryType

    Public MustOverride ReadOnly Property YieldYears() As Integer
    Public MustOverride ReadOnly Property YieldParValue() As Double
    Public MustOverride ReadOnly Property YieldRate() As Double
    Public MustOverride ReadOnly Property YieldValueDenominator() As Integer
    Public MustOverride ReadOnly Property YieldRedemption() As Double
    Public MustOverride ReadOnly Property YieldPaymentsPerYear() As Double
    Public MustOverride ReadOnly Property YieldBasis() As Integer

    Public MustOverride ReadOnly Property Details As ContractDetails
    Protected MustOverride ReadOnly Property TradingScheduleData() As String

    Public MustOverride ReadOnly Property MarginMaintToInit As PercentOrNumber
    Public MustOverride ReadOnly Property MarginVolScan As PercentOrNumber
    Public MustOverride ReadOnly Property MarginSOM As PercentOrNumber
    Public MustOverride ReadOnly Property MarginInitialSpec As PercentOrNumber
    Public MustOverride ReadOnly Property MarginMaintenanceSpec As PercentOrNumber
    Public MustOverride ReadOnly Property MarginInitialHedge As PercentOrNumber
    Public MustOverride ReadOnly Property MarginMaintenanceHedge As PercentOrNumber
    Public MustOverride ReadOnly Property MarginMaintenanceToInitialPercentageHedge As Double?
    Public MustOverride ReadOnly Property MarginMaintenanceToInitialPercentageSpec As Double?
#End Region

End Class
