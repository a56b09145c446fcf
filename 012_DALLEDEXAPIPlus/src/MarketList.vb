' Holds a set of markets keyed by market ID. It works either as a master list fed by market detail
' messages, or as a filtered list defined by exchange, contract, expiry, contract type, strategy
' type and whether expired markets are included. A filtered list is filled in one of two ways:
' LoadMarkets sends a filter request through the host and ProcessFilterResult takes the reply, or
' matching markets are copied from a source list when it completes and its new markets are then
' followed. Every added market has its events wired to this list's own events, so one subscription
' here covers all members. A sorted view is rebuilt lazily after changes, and the rebuild also
' records the first and second active expiry months.
Imports System.Collections.ObjectModel
Imports System.Xml.Serialization

Public Class MarketList
  Implements IEnumerable(Of Market)

  Private moHost As Host
  ''' <summary>
  ''' The single store read by Item, Contains, Count and enumeration, and the set the sorted view is
  ''' rebuilt from.
  ''' </summary>
  Private moHash As New Dictionary(Of String, Market)
  ''' <summary>
  ''' Cached sorted copy. Add and Remove set mbResortNeeded and Sort clears it, so the copy is
  ''' rebuilt only when it is read after a change.
  ''' </summary>
  Private moSortedMarketList As List(Of Market) = Nothing
  Private mbResortNeeded As Boolean = True
  ''' <summary>
  ''' Key and value are both the group name, so each group appears once however many markets share
  ''' it.
  ''' </summary>
  Private moGroups As New Dictionary(Of String, String)
  ''' <summary>
  ''' Distinct strategy types of added markets, kept in order of first appearance.
  ''' </summary>
  Private moStrategyTypes As New List(Of StrategyType)

  ''' <summary>
  ''' Set once a filter result or source completion has been processed. While it is set, LoadMarkets
  ''' sends nothing.
  ''' </summary>
  Private mbComplete As Boolean
  ''' <summary>
  ''' A master list never sends filter requests from LoadMarkets.
  ''' </summary>
  Private mbMaster As Boolean
  ''' <summary>
  ''' Maps a market ident to its Market. ProcessIdent fills it so that Message can route messages
  ''' that carry an ident but no market ID.
  ''' </summary>
  Private moMarketIdents As New Hashtable

  Public ReadOnly FilterID As String
  Public ReadOnly ExchangeID As String
  Public ReadOnly ContractID As String
  Public ReadOnly ExpiryDate As Integer
  Public ReadOnly ContractType As DALLEDEX.ContractType
  Public ReadOnly StrategyType As DALLEDEX.StrategyType
  Public ReadOnly ExpiredMarkets As Boolean

  ''' <summary>
  ''' True while a filter request is outstanding. It stops LoadMarkets from sending a duplicate
  ''' unless the call is a retry.
  ''' </summary>
  Private mbPending As Boolean
  ''' <summary>
  ''' WithEvents lets the Handles clauses in the Source MarketList region follow this list's events.
  ''' </summary>
  Private WithEvents moSourceList As MarketList
  ''' <summary>
  ''' Expiries of the first and second distinct active months. Sort sets them; they stay Nothing
  ''' until Sort runs or when no market qualifies.
  ''' </summary>
  Private miFirstMonth As Integer?
  Private miSecondMonth As Integer?

  Public Event MarketListComplete(poMarketList As MarketList)
  Public Event MarketDetails(poMarket As Market)
  Public Event NewMarketDetails(poMarket As Market)
  Public Event MarketDepthUpdate(poMarket As Market, poDepth As MarketDepth)
  Public Event MarketDepthTrade(poMarket As Market, poTrade As MarketTrade)
  ''' <summary>
  ''' The ByRef arguments let a handler change the depth buffer and levels, and
  ''' MarketCheckSubscriptionHandler carries those changes back to the raising market.
  ''' </summary>
  Public Event MarketCheckSubscription(poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)
  Public Event MarketUserStaticPriceChange(poMarket As Market)

  Public ReadOnly Property Host As Host
    Get
      Return moHost
    End Get
  End Property

  Public ReadOnly Property Complete As Boolean
    Get
      Return mbComplete
    End Get
  End Property

  Friend ReadOnly Property ExchangeGroups As ICollection(Of String)
    Get
      Return moGroups.Values
    End Get
  End Property

  Public ReadOnly Property MarketIdents As Hashtable
    Get
      Return moMarketIdents
    End Get
  End Property

  ''' <summary>
  ''' Leaves every filter field unset; a list built this way is filled through ProcessDetails rather
  ''' than through filter requests.
  ''' </summary>
  Friend Sub New(poHost As Host, pbMaster As Boolean)
    moHost = poHost
    mbMaster = pbMaster
  End Sub

  Friend Sub New(poHost As Host,
                 psExchangeID As String, psContractID As String, piExpiryDate As Integer, penContractType As ContractType, penStrategyType As StrategyType, pbExpiredMarkets As Boolean,
                 Optional poSourceList As MarketList = Nothing)

    moHost = poHost
    mbMaster = False

    ' Gives each filtered list its own upper-case GUID, which LoadMarkets sends as the request's
    ' FilterID.
    FilterID = UCase(System.Guid.NewGuid.ToString)
    ExchangeID = psExchangeID
    ContractID = psContractID
    ExpiryDate = piExpiryDate
    contractType = penContractType
    strategyType = penStrategyType
    ExpiredMarkets = pbExpiredMarkets

    ' If the source is already complete, its markets are copied at once through the same handler
    ' used for its completion event. Otherwise the source's pending flag is copied, so LoadMarkets
    ' will not send a second request while the source's request is outstanding.
    If poSourceList IsNot Nothing Then
      moSourceList = poSourceList
      If moSourceList.Complete Then
        moSourceList_MarketListComplete(moSourceList)
      Else
        mbPending = moSourceList.mbPending
      End If
    End If

  End Sub

  ''' <summary>
  ''' Returns without sending on a master list or a complete one. A pending request blocks a resend
  ''' unless pbRetry is set. mbPending takes whatever SendMessage returns, so a False return lets
  ''' the next call send again without the retry flag.
  ''' </summary>
  Friend Sub LoadMarkets(pbRetry As Boolean)
    If Not mbMaster AndAlso Not mbComplete Then
      If Not mbPending OrElse pbRetry Then
        mbComplete = False

        Dim loReq As New DALLEDEX.Messages.MsgMarketFilterRequest
        loReq.FilterID = Me.FilterID
        loReq.ExchangeID = Me.ExchangeID
        loReq.ContractID = Me.ContractID
        loReq.ExpiryDate = Me.ExpiryDate
        loReq.ContractType = Me.ContractType
        loReq.StrategyType = Me.StrategyType
        loReq.IncludeExpired = Me.ExpiredMarkets

        Dim lsFilter As String = "T4APIPlus"
        ' Retries are traced under the warning category so they stand apart from first attempts.
        If pbRetry Then lsFilter = "Warning"
        Trace.WriteLine(String.Format("MarketList::LoadMarkets Retry: {0}, Msg: {1}", pbRetry, loReq.ToXML), lsFilter)

        mbPending = Host.SendMessage(loReq, False)
      End If
    End If
  End Sub

  ''' <summary>
  ''' A market whose ID is already present is ignored, so its handlers are never attached twice.
  ''' Errors are traced and swallowed, so a failure partway through can leave the market stored
  ''' without all of its handlers or its strategy type.
  ''' </summary>
  Friend Sub Add(poMarket As Market, pbRaiseDetailsEvent As Boolean)
    If Not moHash.ContainsKey(poMarket.MarketID) Then
      mbResortNeeded = True
      Try
        moHash(poMarket.MarketID) = poMarket
        ' The group is recorded only when the market delists after the host's remote time and the
        ' group is not blank.
        If poMarket.DelistDate > Host.RemoteTime AndAlso String.IsNullOrWhiteSpace(poMarket.Group) = False Then moGroups(poMarket.Group) = poMarket.Group

        AddHandler poMarket.MarketDetails, AddressOf MarketDetailsHandler
        AddHandler poMarket.MarketDepthUpdate, AddressOf MarketDepthUpdateHandler
        AddHandler poMarket.MarketDepthTrade, AddressOf MarketDepthTradeHandler
        AddHandler poMarket.MarketCheckSubscription, AddressOf MarketCheckSubscriptionHandler
        AddHandler poMarket.MarketUserStaticPriceChange, AddressOf MarketUserStaticPriceChangeHandler
        If pbRaiseDetailsEvent Then
          ' Lists built on this one listen for NewMarketDetails, so passing True pushes the new
          ' market on to them.
          RaiseEvent NewMarketDetails(poMarket)
        End If

        If moStrategyTypes.Contains(poMarket.StrategyType) = False Then moStrategyTypes.Add(poMarket.StrategyType)
      Catch ex As Exception
        Trace.WriteLine("MarketList::Add Error: " & ex.ToString, "Error")
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Detaches exactly the handlers Add attached; a market not in the list is ignored. Groups and
  ''' strategy types already recorded are kept.
  ''' </summary>
  Friend Sub Remove(poMarket As Market)
    If moHash.ContainsKey(poMarket.MarketID) Then
      mbResortNeeded = True
      Me.moHash.Remove(poMarket.MarketID)
      RemoveHandler poMarket.MarketDetails, AddressOf MarketDetailsHandler
      RemoveHandler poMarket.MarketDepthUpdate, AddressOf MarketDepthUpdateHandler
      RemoveHandler poMarket.MarketDepthTrade, AddressOf MarketDepthTradeHandler
      RemoveHandler poMarket.MarketCheckSubscription, AddressOf MarketCheckSubscriptionHandler
      RemoveHandler poMarket.MarketUserStaticPriceChange, AddressOf MarketUserStaticPriceChangeHandler
    End If

  End Sub

  Friend Sub AddIfInFilter(poMarket As Market, pbRaiseDetailsEvent As Boolean)

    Dim lbInFilter As Boolean

    ' Exchange and contract must match exactly. An ExpiryDate of 0 and the Any types act as
    ' wildcards.
    If Me.ExchangeID = poMarket.Exchange.ExchangeID AndAlso
       Me.ContractID = poMarket.Contract.ContractID AndAlso
       (Me.ExpiryDate = 0 OrElse Me.ExpiryDate = poMarket.ExpiryDate) AndAlso
       (Me.ContractType = DALLEDEX.ContractType.Any OrElse Me.ContractType = poMarket.ContractType) AndAlso
       (Me.StrategyType = DALLEDEX.StrategyType.Any OrElse Me.StrategyType = poMarket.StrategyType) Then

      ' When ExpiredMarkets is set, every matching market is accepted. Otherwise a market delisted
      ' before today's remote date is rejected. Example: ExpiredMarkets False and delist date
      ' yesterday gives True here and lbInFilter False; a delist date of tomorrow reaches the Else
      ' branch and is accepted.
      If Me.ExpiredMarkets OrElse poMarket.DelistDate < Me.moHost.RemoteTime.Date Then
        lbInFilter = Me.ExpiredMarkets
      Else
        lbInFilter = True
      End If

    Else
      lbInFilter = False
    End If

    If lbInFilter Then
      Add(poMarket, pbRaiseDetailsEvent)
    End If

  End Sub

  ''' <summary>
  ''' Returns Nothing for an unknown ID rather than throwing.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal MarketID As String) As Market
    Get
      Dim loMarket As Market = Nothing
      moHash.TryGetValue(MarketID, loMarket)
      Return loMarket
    End Get
  End Property

  Public Function Contains(ByVal MarketID As String) As Boolean
    Return moHash.ContainsKey(MarketID)
  End Function

  Public ReadOnly Property Count() As Integer
    Get
      Return moHash.Count
    End Get
  End Property

  ''' <summary>
  ''' Returns the cached list itself, rebuilt first if it is stale.
  ''' </summary>
  Public ReadOnly Property Sorted As IEnumerable(Of Market)
    Get
      If moSortedMarketList Is Nothing OrElse mbResortNeeded Then
        Sort()
      End If
      Return moSortedMarketList
    End Get
  End Property

  ''' <summary>
  ''' Copies the stored markets and orders them with MarketComparer. It then scans for enabled
  ''' markets delisted less than a day before remote time. The first one's expiry becomes
  ''' FirstMonth. SecondMonth is the first later expiry that differs from it, taken from the market
  ''' itself or, when its own expiry equals FirstMonth, from its first or else second leg. Example:
  ''' expiries 5, 5, 7 give FirstMonth 5 and SecondMonth 7.
  ''' </summary>
  Private Sub Sort()
    moSortedMarketList = New List(Of Market)(moHash.Values)
    moSortedMarketList.Sort(New MarketComparer)

    mbResortNeeded = False
    'We want to exclude any markets delisted yesterday or before, this gives us 24 hours on the UK machines without us having to worry about timezones
    Dim ldDelistLimit As Date = Host.RemoteTime.AddDays(-1)
    ' Reset before the scan so that months from an earlier sort do not survive when no market
    ' qualifies now.
    miFirstMonth = Nothing
    miSecondMonth = Nothing

    For Each loMarket As Market In moSortedMarketList
      If loMarket IsNot Nothing AndAlso loMarket.Enabled AndAlso loMarket.DelistDate > ldDelistLimit Then
        Try
          If miFirstMonth Is Nothing Then
            miFirstMonth = loMarket.ExpiryDate
          ElseIf miSecondMonth Is Nothing AndAlso loMarket.ExpiryDate <> miFirstMonth.Value Then
            miSecondMonth = loMarket.ExpiryDate
          ElseIf miSecondMonth Is Nothing AndAlso loMarket.Legs.Count > 0 AndAlso loMarket.Legs(0).Market.ExpiryDate <> miFirstMonth.Value Then
            miSecondMonth = loMarket.Legs(0).Market.ExpiryDate
          ElseIf miSecondMonth Is Nothing AndAlso loMarket.Legs.Count > 1 AndAlso loMarket.Legs(1).Market.ExpiryDate <> miFirstMonth.Value Then
            miSecondMonth = loMarket.Legs(1).Market.ExpiryDate
          End If
        Catch ex As Exception
          Trace.WriteLine(String.Format("MarketList::Sort Error:  Bad market definition? {0}", loMarket.MarketID))
          TraceException(TraceLevel.Error, ex, "", "")
        End Try
      End If
    Next

  End Sub

  ''' <summary>
  ''' Does not sort; it reflects the last Sort. Read Sorted or call IsMarketFirstOrSecond first to
  ''' get current values.
  ''' </summary>
  Public ReadOnly Property FirstMonth() As Integer?
    Get
      Return miFirstMonth
    End Get
  End Property

  Public ReadOnly Property SecondMonth() As Integer?
    Get
      Return miSecondMonth
    End Get
  End Property

  ''' <summary>
  ''' Sorts if stale, then returns True when expiry equals either month. Returns False while neither
  ''' month is set.
  ''' </summary>
  Public Function IsMarketFirstOrSecond(ByVal expiry As Integer) As Boolean
    Dim isFirstOrSecond As Boolean = False
    If (moSortedMarketList Is Nothing OrElse mbResortNeeded) Then
      Sort()
    End If
    If (miFirstMonth IsNot Nothing AndAlso expiry = miFirstMonth.Value) Then
      isFirstOrSecond = True
    ElseIf (miSecondMonth IsNot Nothing AndAlso expiry = miSecondMonth.Value) Then
      isFirstOrSecond = True
    End If
    Return isFirstOrSecond
  End Function

  Public ReadOnly Property StrategyTypes As ReadOnlyCollection(Of StrategyType)
    Get
      ' A read-only wrapper over the live list, so later additions show through it.
      Return moStrategyTypes.AsReadOnly
    End Get
  End Property

#Region "Accessor Helpers"

  ''' <summary>
  ''' Looks up the exchange and then the contract by this list's IDs. Returns Nothing when the
  ''' exchange is missing or when an exception occurs, which is traced.
  ''' </summary>
  Public Function GetContract() As Contract
    Dim loContract As Contract = Nothing
    Try
      Dim loEx As Exchange = moHost.MarketData.Exchanges(ExchangeID)
      If loEx IsNot Nothing Then
        loContract = loEx.Contracts(ContractID)
      End If
    Catch ex As Exception
      Trace.WriteLine(String.Format("MarketList::GetContract Error: {0}", ex.ToString), "Error")
    End Try

    Return loContract
  End Function

  ''' <summary>
  ''' Returns the first sorted active market (enabled, delisted less than a day ago) whose strategy
  ''' type and Details text both match. If none matches and pbReturnSomething is set, it returns the
  ''' first sorted market regardless of those tests; otherwise it returns Nothing.
  ''' </summary>
  Public Function GetFirstMarket(penStrategyType As StrategyType, pbReturnSomething As Boolean, psMarketDetails As String) As Market
    Dim loList As IEnumerable(Of Market) = Sorted
    'We want to exclude any markets delisted yesterday or before, this gives us 24 hours on the UK machines without us having to worry about timezones
    Dim ldDelistLimit As Date = Host.RemoteTime.AddDays(-1)

    For Each loMarket As Market In loList
      If loMarket.Enabled AndAlso loMarket.DelistDate > ldDelistLimit Then
        If loMarket.StrategyType = penStrategyType AndAlso loMarket.Details = psMarketDetails Then
          Return loMarket
        End If
      End If
    Next

    If loList.Count > 0 AndAlso pbReturnSomething Then
      Return loList.First
    End If

    Return Nothing

  End Function

  Public Function GetFirstMarket() As Market
    ' Uses strategy type 0 with the fallback on, so any non-empty list yields a market.
    Return GetFirstMarket(0, True)
  End Function

  ''' <summary>
  ''' Works like the Details overload, but the second test requires an exchange delist date at or
  ''' after the current remote time instead of a Details match.
  ''' </summary>
  Public Function GetFirstMarket(penStrategyType As StrategyType, pbReturnSomething As Boolean) As Market
    Dim loList As IEnumerable(Of Market) = Sorted
    'We want to exclude any markets delisted yesterday or before, this gives us 24 hours on the UK machines without us having to worry about timezones
    Dim ldDelistLimit As Date = Host.RemoteTime.AddDays(-1)

    For Each loMarket As Market In loList
      If loMarket.Enabled AndAlso loMarket.DelistDate > ldDelistLimit Then
        If loMarket.StrategyType = penStrategyType AndAlso loMarket.ExchangeDelistDate >= Host.RemoteTime Then
          Return loMarket
        End If
      End If
    Next

    If loList.Count > 0 AndAlso pbReturnSomething Then
      Return loList.First
    End If

    Return Nothing

  End Function

  'called with no parameters returns first (then) valid Month for first (then) Call and Put that exists in the Market List
  'if Option 1 is autospreaded all the calls and puts will be rolled into the one market
  Public Function GetFirstOptionMarkets(Optional penStrategyType As StrategyType = 0, Optional piExpiry As Integer = 0) As ArrayList

    ' Collects calls and puts of the given strategy type for a single expiry. That expiry is
    ' piExpiry when it is non-zero, or else the expiry of the first qualifying call or put in
    ' sorted order. If an exception occurs, whatever was gathered up to that point is returned.
    Dim loExpMarkets As New ArrayList
    Dim liActiveExpiry As Integer
    Dim ldDelistLimit As Date
    Try
      'ensure one loops ordered by expiry
      liActiveExpiry = piExpiry
      'We want to exclude any markets delisted yesterday or before, this gives us 24 hours on the UK machines without us having to worry about timezones
      ldDelistLimit = Me.moHost.RemoteTime.AddDays(-1)

      For Each loMarket As Market In Sorted
        If loMarket.Enabled AndAlso loMarket.DelistDate > ldDelistLimit Then
          'strategytype.normal filters for normals
          If loMarket.StrategyType = penStrategyType Then
            If loMarket.ContractType = DALLEDEX.ContractType.Call OrElse loMarket.ContractType = DALLEDEX.ContractType.Put Then
              ' Locks onto the first qualifying expiry; later markets with other expiries are
              ' skipped even when they sort between matching ones.
              If liActiveExpiry = 0 Then liActiveExpiry = loMarket.ExpiryDate
              If loMarket.ExpiryDate = liActiveExpiry Then loExpMarkets.Add(loMarket)
            End If
          End If
        End If
      Next
    Catch ex As Exception
      Trace.WriteLine(String.Format("MarketList::GetFirstOptionMarkets Error: {0}", ex.ToString), "Error")
    End Try

    Return loExpMarkets

  End Function

#End Region

  ''' <summary>
  ''' Applies the same group rule as Add, so a group that only arrives in later details is still
  ''' recorded before the event is re-raised.
  ''' </summary>
  Private Sub MarketDetailsHandler(poMarket As Market)
    If poMarket.DelistDate > Host.RemoteTime AndAlso String.IsNullOrWhiteSpace(poMarket.Group) = False Then moGroups(poMarket.Group) = poMarket.Group
    RaiseEvent MarketDetails(poMarket)
  End Sub

  Private Sub MarketDepthUpdateHandler(poMarket As Market, poDepth As MarketDepth)
    RaiseEvent MarketDepthUpdate(poMarket, poDepth)
  End Sub

  Private Sub MarketDepthTradeHandler(poMarket As Market, poTrade As MarketTrade)
    RaiseEvent MarketDepthTrade(poMarket, poTrade)
  End Sub

  Private Sub MarketCheckSubscriptionHandler(poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)
    ' Passing the ByRef arguments on lets this list's subscribers set the buffer and levels the
    ' raising market sees.
    RaiseEvent MarketCheckSubscription(poMarket, penDepthBuffer, penDepthLevels)
  End Sub

  Private Sub MarketUserStaticPriceChangeHandler(poMarket As Market)
    RaiseEvent MarketUserStaticPriceChange(poMarket)
  End Sub

  ''' <summary>
  ''' Routes by market ID when one is present, and otherwise through the ident map. Messages for
  ''' markets not found are dropped. poMessage is expected to be a MsgMarketBase.
  ''' </summary>
  Friend Sub Message(poMessage As DALLEDEX.Messages.Message)
    Dim loMsg As DALLEDEX.Messages.MsgMarketBase = poMessage
    Dim loMarket As Market = Nothing
    If loMsg.MarketID <> "" Then
      loMarket = Me.Item(loMsg.MarketID)
    Else
      ' The Hashtable indexer gives Nothing for an unmapped ident, which the check below treats as
      ' not found.
      loMarket = moMarketIdents(loMsg.MarketIdent)
    End If
    If loMarket IsNot Nothing Then
      loMarket.Message(loMsg)
    End If
  End Sub

  ''' <summary>
  ''' An existing market is counted in performance stats and updated in place. An unknown market is
  ''' created as a real market when neither contract nor message is synthetic, or by the synthetic
  ''' contract when both are. It is then added with NewMarketDetails raised. A type mismatch, a
  ''' missing exchange or a missing contract is traced and returns Nothing.
  ''' </summary>
  Friend Function ProcessDetails(poMessage As DALLEDEX.Messages.Message) As Market
    Dim loMsg As DALLEDEX.Messages.MsgMarketDetails = poMessage
    Dim loMarket As Market = Me.Item(loMsg.MarketID)
    If loMarket Is Nothing Then
      Dim loEx As Exchange = moHost.MarketData.Exchanges(loMsg.ExchangeID)
      If loEx IsNot Nothing Then
        Dim loCon As Contract = loEx.Contracts(loMsg.ContractID)
        If loCon IsNot Nothing Then
          If loMsg.ContractType <> DALLEDEX.ContractType.Synthetic AndAlso loCon.ContractType <> DALLEDEX.ContractType.Synthetic Then
            loMarket = New MarketReal(moHost, loCon, loMsg)
            Add(loMarket, True)
          ElseIf loMsg.ContractType = DALLEDEX.ContractType.Synthetic AndAlso loCon.ContractType = DALLEDEX.ContractType.Synthetic Then
            Dim loSynCon As ContractSynthetic = TryCast(loCon, ContractSynthetic)
            If loSynCon IsNot Nothing Then
              loMarket = loSynCon.CreateMarket(loMsg)
              If loMarket IsNot Nothing Then
                Add(loMarket, True)
              End If
            End If
          Else
            Trace.WriteLine(String.Format("MarketList::ProcessDetails [{0}] ContractType differs between the contract ({1}) and market details ({2}). Unable to create the market.", loMsg.MarketID, loCon.ContractType, loMsg.ContractType), "Error")
          End If
        Else
          Trace.WriteLine(String.Format("MarketList::ProcessDetails [{0}] Contract [{1}\{2}] not found", loMsg.MarketID, loMsg.ExchangeID, loMsg.ContractID), "Error")
        End If
      Else
        Trace.WriteLine(String.Format("MarketList::ProcessDetails [{0}] Exchange [{1}] not found", loMsg.MarketID, loMsg.ExchangeID), "Error")
      End If
    Else
      moHost.Performance.IncrementMarketDetails()
      loMarket.ProcessDetails(loMsg)
    End If
    Return loMarket
  End Function

  ''' <summary>
  ''' Any old mapping for the ident is removed first so that Hashtable.Add does not throw when an
  ''' ident is re-sent. If the market ID is unknown, the ident is left unmapped.
  ''' </summary>
  Friend Sub ProcessIdent(poMessage As DALLEDEX.Messages.Message)
    Dim loMsg As DALLEDEX.Messages.MsgMarketIdent = poMessage
    moMarketIdents.Remove(loMsg.MarketIdent)
    Dim loMarket As Market = Me.Item(loMsg.MarketID)
    If loMarket IsNot Nothing Then
      moMarketIdents.Add(loMsg.MarketIdent, loMarket)
    Else
      Trace.WriteLine(String.Format("MarketList::ProcessIdent MarketID [{0}] not found for MarketIdent [{1}]", loMsg.MarketID, loMsg.MarketIdent), "Error")
    End If
  End Sub

  ''' <summary>
  ''' The returned list holds both updated and newly created markets; details that produced no
  ''' market are left out.
  ''' </summary>
  Friend Function ProcessDetailsMulti(poMessage As DALLEDEX.Messages.Message) As List(Of Market)

    Dim loMultiMessage As DALLEDEX.Messages.MsgMarketDetailsMulti = poMessage

    Dim loNewMarkets As New List(Of Market)

    For Each loMessage As DALLEDEX.Messages.Message In loMultiMessage
      Dim loMarket As Market = ProcessDetails(loMessage)
      If loMarket IsNot Nothing Then
        loNewMarkets.Add(loMarket)
      End If
    Next

    Return loNewMarkets

  End Function

  ''' <summary>
  ''' Adds active markets without raising NewMarketDetails and removes inactive ones. Stored markets
  ''' absent from poCol are kept. Only after the whole batch does it mark the list complete, clear
  ''' pending and raise MarketListComplete.
  ''' </summary>
  Friend Sub ProcessFilterResult(poCol As List(Of Market))
    Tracing.InfoTrace("MarketList.ProcessFilterResult(), Processing {0} markets. {1}", poCol.Count, Me)

    'We want to exclude any markets delisted yesterday or before, this gives us 24 hours on the UK machines without us having to worry about timezones
    Dim ldDelistLimit As Date = Host.RemoteTime.AddDays(-1)

    For Each loMarket As Market In poCol
      If loMarket.Enabled AndAlso loMarket.DelistDate > ldDelistLimit Then
        Add(loMarket, False)
      Else
        ' Are we supposed to remove the market (do we have any disabled markets)
        ' A delisted market will still be present on the next filter result (this will happen after a disconnection, just before a new listing day)
        ' If the result is coming from a source list then remove it anyway, as it isn't needed
        Remove(loMarket)
      End If
    Next

    mbComplete = True
    mbPending = False
    RaiseEvent MarketListComplete(Me)
  End Sub

#Region "Source MarketList"

  ''' <summary>
  ''' Follows the source's new markets, applying this list's filter and raising NewMarketDetails in
  ''' turn for lists built on this one.
  ''' </summary>
  Private Sub moSourceList_NewMarketDetails(poMarket As Market) Handles moSourceList.NewMarketDetails
    AddIfInFilter(poMarket, True)
  End Sub

  ''' <summary>
  ''' Also called directly by the constructor when the source is already complete. Markets are
  ''' judged by AddIfInFilter's rules rather than by the one-day delist limit in
  ''' ProcessFilterResult.
  ''' </summary>
  Private Sub moSourceList_MarketListComplete(poMarketList As MarketList) Handles moSourceList.MarketListComplete
    For Each loMarket As Market In moSourceList
      AddIfInFilter(loMarket, False)
    Next
    mbPending = False
    mbComplete = True
    RaiseEvent MarketListComplete(Me)
  End Sub

#End Region

  ''' <summary>
  ''' One-line summary of the filter and state, used in trace output such as ProcessFilterResult.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return String.Format("Filter: {0}, Master: {1}, Count: {2}, E: {3}: C: {4}, Expiry: {5}, CType: {6}, StType: {7}, Exp: {8}, Complete: {9}, SrcList: {10}", FilterID, mbMaster, Count, ExchangeID, ContractID, ExpiryDate, contractType, strategyType, ExpiredMarkets, Complete, moSourceList IsNot Nothing)
  End Function

  ''' <summary>
  ''' Enumerates in dictionary order, not sorted order; use Sorted when order matters.
  ''' </summary>
  Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Market) Implements System.Collections.Generic.IEnumerable(Of Market).GetEnumerator
    Return moHash.Values.GetEnumerator
  End Function

  Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return moHash.Values.GetEnumerator
  End Function

End Class
