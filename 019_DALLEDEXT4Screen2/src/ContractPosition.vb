#Region " Imports "

Imports T4.Api
Imports T4.T4Screen.Enuns
Imports DALLEDEX.T4Screen2.Settings.DefaultSettings

#End Region

Public Class ContractPosition
  Implements IDisposable

#Region " Events "

  Public Event Loaded()
  Public Event MarketAdded(ByVal poMarket As APIPlus.Market)
  Public Event MarketChanged(ByVal poCenterPrice As Price?)
  Public Event AccountChanged()
  Public Event TimeIntervalChanged()

#Region " Market Subscriptions "

  Public Event MarketDepthUpdate(ByVal poDepth As APIPlus.MarketDepth)
  Public Event MarketByOrderUpdate(ByVal poMarketByOrder As APIPlus.MarketByOrder)
  Public Event MarketDepthTrade(ByVal poTrade As APIPlus.MarketTrade)
  Public Event MarketDetails()
  Public Event MarketHighLow(ByVal poHighLow As APIPlus.MarketHighLow)
  Public Event MarketPriceLimits(ByVal poPriceLimits As APIPlus.MarketPriceLimits)
  Public Event MarketSettlement(ByVal poSettlement As APIPlus.MarketSettlement)

#End Region
#Region " Account Position Subscriptions "

  Public Event TimeActUpdate(ByVal poTimeActUpdates As APIPlus.PositionTimeActOrders.TimeActUpdates)
  Public Event TimeActRefresh()
  Public Event WorkingUpdate(ByVal poTicks As APIPlus.PositionWorkingOrders.PriceUpdates)
  Public Event WorkingRefresh()

#End Region
#Region " Position Subscriptions "

  Public Event OrderAdded(ByVal poOrders As APIPlus.OrderList.UpdateList)
  Public Event OrderFill(ByVal poOrder As APIPlus.Order, ByVal poTrade As APIPlus.Trade)
  Public Event OrderFillLeg(ByVal poOrder As APIPlus.Order, ByVal poTradeLeg As APIPlus.TradeLeg)
  Public Event OrderRemoved(ByVal poOrders As APIPlus.OrderList.UpdateList)
  Public Event OrderUpdate(ByVal sender As System.Object, ByVal e As DALLEDEX.APIPlus.OrderUpdateEventArgs)
  Public Event PositionComplete()
  Public Event PositionUpdate(ByVal pbUPLOnly As Boolean)

#End Region
#Region " Options Math Subscriptions "

  Public Event StrategyItemCalculationUpdate()

#End Region

#End Region

  Private WithEvents moContract As APIPlus.Contract
  Private WithEvents moMarkets As APIPlus.MarketList

  Private WithEvents moMarket As APIPlus.Market
  Private WithEvents moUnderlyingMarket As APIPlus.Market '< Used in Futures Option trading

  Private moAccount As APIPlus.Account
  Private mbUsingLocalAccount As Boolean
  Private WithEvents moPosition As APIPlus.Position
  Private WithEvents moWorkingOrders As APIPlus.PositionWorkingOrders
  Private WithEvents moTimeActOrders As APIPlus.PositionTimeActOrders
  Private moTradeHistory As APIPlus.MarketTradeHistory
  Private moTradeVolume As APIPlus.MarketTradeVolume
  Private moTimeInterval As TimeSpan

  'used to store what market name is attempted to subscribe
  Private msAttemptMarketID As String
  Private msAttemptMarketDetail As String
  Private msAttemptExpiryMonth As String
  'used to store the attempted Depth Buffer and Levels to subscribe
  Private menDepthLevels As DepthLevels = DepthLevels.None
  Private menDepthBufferOverride As DepthBuffer = DepthBuffer.None
  Private mbSubscribeMBO As Boolean = False
  'Determines if we need to get first market when markets first complete
  Private mblnGetFirst As Boolean

  'Hold exchange and contract ids for later use
  Private msExchangeID As String
  Private msContractID As String


  Private WithEvents moStrategyItem As OptionStrategies.StrategyItem = Nothing
  ''' <summary>
  ''' One timer is kept for the lifetime of this object and passed to each strategy item. It is only
  ''' disposed in Dispose.
  ''' </summary>
  Private moCalculationTimer As OptionSheet.CalculationTimer = New OptionSheet.CalculationTimer(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.StrategyCalculationTimer)


  Public ReadOnly Property Contract() As APIPlus.Contract
    Get
      Return moContract
    End Get
  End Property
  Public ReadOnly Property Markets() As APIPlus.MarketList
    Get
      Return moMarkets
    End Get
  End Property
  Public ReadOnly Property Market() As APIPlus.Market
    Get
      Return moMarket
    End Get
  End Property
  Public ReadOnly Property Account() As APIPlus.Account
    Get
      Return moAccount
    End Get
  End Property
  Public ReadOnly Property Position() As APIPlus.Position
    Get
      Return GetPosition()
    End Get
  End Property
  Public ReadOnly Property WorkingOrders() As APIPlus.PositionWorkingOrders
    Get
      Return moWorkingOrders
    End Get
  End Property
  Public ReadOnly Property TimeActOrders() As APIPlus.PositionTimeActOrders
    Get
      Return moTimeActOrders
    End Get
  End Property

  Public ReadOnly Property TimeInterval() As TimeSpan
    Get
      Return moTimeInterval
    End Get
  End Property

  Public ReadOnly Property TradeHistory() As APIPlus.MarketTradeHistory
    Get
      Return moTradeHistory
    End Get
  End Property
  Public ReadOnly Property TradeVolume() As APIPlus.MarketTradeVolume
    Get
      Return moTradeVolume
    End Get
  End Property

  Public ReadOnly Property ExchangeID() As String
    Get
      ' Before the contract is loaded, the IDs given to Init are returned instead.
      If moContract Is Nothing = False Then
        Return moContract.ExchangeID
      Else
        Return msExchangeID
      End If
    End Get
  End Property
  Public ReadOnly Property ContractID() As String
    Get
      If moContract Is Nothing = False Then
        Return moContract.ContractID
      Else
        Return msContractID
      End If
    End Get
  End Property
  Public ReadOnly Property MarketID() As String
    Get
      If moMarket Is Nothing = False Then
        Return moMarket.MarketID
      Else
        Return ""
      End If
    End Get
  End Property
  Public ReadOnly Property MarketDetail() As String
    Get
      If moMarket Is Nothing = False Then
        Return moMarket.Details
      Else
        Return ""
      End If
    End Get
  End Property

  ''' <summary>
  ''' IsReady means the market list has loaded. Complete means a market and an account are both set.
  ''' </summary>
  Public ReadOnly Property IsReady() As Boolean
    Get
      Return moContract IsNot Nothing AndAlso moMarkets IsNot Nothing AndAlso moMarkets.Complete
    End Get
  End Property

  Public ReadOnly Property Complete() As Boolean
    Get
      Return moMarket IsNot Nothing AndAlso moAccount IsNot Nothing
    End Get
  End Property

  Public ReadOnly Property UsingLocalAccount() As Boolean
    Get
      Return mbUsingLocalAccount
    End Get
  End Property

  Friend ReadOnly Property StrategyItem() As OptionStrategies.StrategyItem
    Get
      Return moStrategyItem
    End Get
  End Property


#Region " Initialization "

  Public Sub New()
    If GlobalCore IsNot Nothing Then
      'Need to handle the account changed event so that we can assign the new account when needed
      AddHandler GlobalCore.AccountChanged, AddressOf Core_AccountChanged

      'Need to handle the settings changed event so that we can update the depth subscription when needed
      AddHandler GlobalCore.Settings.SettingsChanged, AddressOf Settings_SettingsChanged
    End If
  End Sub

  ''' <summary>
  ''' Handlers are removed first so no global account or settings events reach a half-disposed
  ''' object. Cleanup runs only when GlobalCore exists, and errors are traced rather than thrown.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Try
      If GlobalCore IsNot Nothing Then
        'Need to remove the handler
        RemoveHandler GlobalCore.AccountChanged, AddressOf Core_AccountChanged

        'Need to remove the handler
        RemoveHandler GlobalCore.Settings.SettingsChanged, AddressOf Settings_SettingsChanged

        'Need to remove depth buffer and levels
        Dim loMarket As APIPlus.Market = moMarket
        ' moMarket is cleared before releasing depth on the old market so that our WithEvents
        ' handlers are already detached and cannot re-request depth during the unsubscribe.
        moMarket = Nothing
        If loMarket Is Nothing = False Then
          'Need to dispose of these raw market items
          moTradeVolume.Dispose()
          moTradeHistory.Dispose()

          loMarket.DepthSubscribe(0, 1)
          If mbSubscribeMBO Then
            loMarket.DepthSubscribeMBO(False)
          End If
        End If

        'Need to release the option underlying market subscription
        If moUnderlyingMarket IsNot Nothing Then
          Dim loUnderlying As APIPlus.Market = moUnderlyingMarket
          moUnderlyingMarket = Nothing
          loUnderlying.DepthSubscribe(0, 1)
        End If

        'Need to dispose of the Strategy Item
        If moStrategyItem IsNot Nothing Then moStrategyItem.Dispose()
        moCalculationTimer.Dispose()

        moMarkets = Nothing
        moPosition = Nothing
        moWorkingOrders = Nothing
        If moTimeActOrders IsNot Nothing Then moTimeActOrders.Dispose()
        moTimeActOrders = Nothing
        moTradeHistory = Nothing
        moTradeVolume = Nothing
        moStrategyItem = Nothing
      End If
    Catch loEx As Exception
      modTrace.TraceException(TraceLevel.Error, loEx, "", "")
    End Try
  End Sub

  Public Sub Init(ByVal poContract As APIPlus.Contract, ByVal psMarketID As String, Optional ByVal pblnGetFirst As Boolean = True)
    mbUsingLocalAccount = False
    'If this is going to be a local account from settings then we would have
    '  set a value into the account ID during load, we need to now set
    '  that account into place of moAccount with an init.
    moAccount = GlobalCore.Account
    msAttemptMarketID = psMarketID
    moContract = poContract

    'Need to get the option underlying snapshot for fast start
    If moContract.ContractType = ContractType.Option AndAlso moContract.Underlying Is Nothing = False AndAlso _
        (GlobalCore.Host.UserData.InRoleANTSAuto1 OrElse GlobalCore.Host.UserData.InRoleANTS1) Then
      If moContract.Underlying Is Nothing = False Then
        moContract.Underlying.RequestSnapshot()
      End If
    End If

    mblnGetFirst = pblnGetFirst

    'Now point to the markets list
    moMarkets = moContract.Markets

    ' When the list is already complete, selection runs now instead of waiting for the
    ' MarketListComplete event.
    If moMarkets.Complete Then
      'Market is already ready for this contract
      moMarkets_MarketListComplete(moMarkets)
    End If
  End Sub

  Public Sub Init(ByVal psExchangeID As String, ByVal psContractID As String, ByVal psMarketID As String, ByVal psMarketDetail As String, Optional ByVal psAccountID As String = "", Optional ByVal pblnGetFirst As Boolean = True, Optional ByVal psExpiryMonth As String = "")
    'Store the exchange & contract ID for later
    msExchangeID = psExchangeID
    msContractID = psContractID

    If String.IsNullOrEmpty(psAccountID) = False Then
      moAccount = GlobalCore.Host.AccountData.Accounts(psAccountID)
    End If
    mblnGetFirst = pblnGetFirst

    ' An account found from psAccountID makes this a local account, which ignores global account
    ' changes. An unknown ID falls back to the global account. An account already held from an
    ' earlier call also counts as local.
    If moAccount Is Nothing Then
      mbUsingLocalAccount = False
      'If this is going to be a local account from settings then we would have
      '  set a value into the account ID during load, we need to now set
      '  that account into place of moAccount with an init.
      moAccount = GlobalCore.Account
    Else
      mbUsingLocalAccount = True
    End If

    msAttemptMarketID = psMarketID
    msAttemptMarketDetail = psMarketDetail
    msAttemptExpiryMonth = psExpiryMonth
    moContract = GlobalCore.Host.MarketData.GetContract(msExchangeID, msContractID)
    If moContract Is Nothing = False Then
      'Need to get the option underlying snapshot for fast start
      If moContract.ContractType = ContractType.Option AndAlso moContract.Underlying Is Nothing = False AndAlso _
          (GlobalCore.Host.UserData.InRoleANTSAuto1 OrElse GlobalCore.Host.UserData.InRoleANTS1) Then
        If moContract.Underlying Is Nothing = False Then
          moContract.Underlying.RequestSnapshot()
        End If
      End If

      'Now point to the markets list
      moMarkets = moContract.Markets

      If moMarkets.Complete Then
        'Market is already ready for this contract
        moMarkets_MarketListComplete(moMarkets)
      End If
    Else
      'Indicate the contract was not loaded
      RaiseEvent Loaded()
    End If
  End Sub

  ''' <summary>
  ''' This only resubscribes when the global MBO setting no longer matches the last request, and it
  ''' reuses the stored levels and buffer override.
  ''' </summary>
  Public Sub UpdateSubscription()
    If mbSubscribeMBO <> GlobalCore.Settings.GlobalSettings.UseMarketByOrder Then
      DepthSubscribe(menDepthLevels, menDepthBufferOverride, GlobalCore.Settings.GlobalSettings.UseMarketByOrder)
    End If
  End Sub
  ''' <summary>
  ''' Levels and buffer are stored even when no market is set yet, so SetMarket applies them later.
  ''' A non-zero buffer override wins over the contract setting. Zero levels means no depth request.
  ''' </summary>
  Public Sub DepthSubscribe(ByVal penDepthLevels As DepthLevels, Optional ByVal penDepthBuffer As DepthBuffer = 0, Optional ByVal pbMBO As Boolean = False)
    menDepthLevels = penDepthLevels
    menDepthBufferOverride = penDepthBuffer

    If moMarket Is Nothing = False AndAlso menDepthLevels <> DepthLevels.None Then
      Dim lnDepthBuffer As DepthBuffer = GlobalCore.Settings.ContractSettings.DepthBuffer
      'Check if we have an override supplied (we do in RElated Markets with Tom Spreads)
      If menDepthBufferOverride <> DepthBuffer.None Then lnDepthBuffer = menDepthBufferOverride

      moMarket.DepthSubscribe(lnDepthBuffer, menDepthLevels)
    End If

    ' The MBO call is made only when the requested state differs from the current one.
    ' mbSubscribeMBO is updated even when the role check fails, so it tracks the request rather
    ' than the live subscription.
    If GlobalCore.Host.UserData.InRoleMBO AndAlso menDepthLevels <> DepthLevels.None AndAlso moMarket IsNot Nothing AndAlso pbMBO <> mbSubscribeMBO Then
      moMarket.DepthSubscribeMBO(pbMBO)
    End If

    mbSubscribeMBO = pbMBO
  End Sub

  Private Function GetPosition() As APIPlus.Position
    If moAccount Is Nothing = False AndAlso moMarket Is Nothing = False Then
      Return moAccount.Positions(moMarket)
    Else
      Return Nothing
    End If
  End Function
  Private Function GetWorkingOrders() As APIPlus.PositionWorkingOrders
    If moPosition Is Nothing = False Then
      Return moPosition.WorkingOrders()
    Else
      Return Nothing
    End If
  End Function
  ''' <summary>
  ''' Any existing time-act object is always disposed, even when no new one can be built. A zero
  ''' interval or a missing position leaves time-act tracking off until SetTimeInterval is given a
  ''' non-zero span.
  ''' </summary>
  Private Function GetTimeActOrders() As APIPlus.PositionTimeActOrders
    If moTimeActOrders Is Nothing = False Then
      moTimeActOrders.Dispose()
      moTimeActOrders = Nothing
    End If

    If moPosition Is Nothing = False AndAlso moTimeInterval.Ticks <> 0 Then
      Return moPosition.TimeActOrders(moTimeInterval)
    Else
      Return Nothing
    End If
  End Function

  Public Sub SetMarket(ByVal poMarket As APIPlus.Market, Optional ByVal poCenterPrice As Price? = Nothing)
    'Indicates if we have updated the market
    Dim lbUpdated As Boolean
    GlobalCore.Host.EnterReadLock("ContractPosition::SetMarket", -1)
    Try
      'Check if we have actually updated the market
      If moMarket Is poMarket = False Then
        lbUpdated = True

        'Need to clean up previous market if we had one
        If moMarket IsNot Nothing Then
          'Need to dispose of these raw market items
          moTradeVolume.Dispose()
          moTradeHistory.Dispose()

          Dim loMarket As APIPlus.Market = moMarket
          ' moMarket is cleared before the old market is unsubscribed. Because it is declared
          ' WithEvents, this detaches our handlers first, so moMarket_MarketCheckSubscription
          ' cannot push the old market's depth back up to this screen's levels during the release.
          moMarket = Nothing
          loMarket.DepthSubscribe(0, 1)
          If mbSubscribeMBO Then
            loMarket.DepthSubscribeMBO(False)
          End If
        End If

        'Release the previous option underlying market subscription
        If moUnderlyingMarket IsNot Nothing Then
          Dim loUnderlying As APIPlus.Market = moUnderlyingMarket
          moUnderlyingMarket = Nothing
          loUnderlying.DepthSubscribe(0, 1)
        End If

        'Tear down the strategy item
        If moStrategyItem IsNot Nothing Then
          ' The shared calculation timer is stopped before the item is disposed.
          ' CreateStrategyItem starts it again for the next market.
          moCalculationTimer.Stop()
          moStrategyItem.Dispose()
          moStrategyItem = Nothing
        End If

        'Now point to the market 
        moMarket = poMarket

        'If this is a future option then we need to subscribe to the underlying market for TOB
        If moMarket IsNot Nothing AndAlso moMarket.Underlying Is Nothing = False AndAlso _
            (moMarket.ContractType = ContractType.BlockFutureOption OrElse moMarket.ContractType = ContractType.FutureOption) AndAlso _
            (GlobalCore.Host.UserData.InRoleANTSAuto1 OrElse GlobalCore.Host.UserData.InRoleANTS1) Then
          'Store the option underlying market so that we can dispose of it later
          moUnderlyingMarket = moMarket.Underlying

          ' The underlying market of a future option gets a single-level top-of-book subscription
          ' so its price is available to options pricing.
          moUnderlyingMarket.DepthSubscribe(DepthBuffer.OneLevelTOB, DepthLevels.Level1)
        End If

        If poMarket Is Nothing = False Then
          'If we have an account then obtain the references here
          moPosition = GetPosition()
          moWorkingOrders = GetWorkingOrders()
          moTimeActOrders = GetTimeActOrders()

          'Need to create the objects for the new market which handle the raw market item cleanup
          moTradeHistory = poMarket.CreateTradeHistory()
          moTradeVolume = poMarket.CreateTradeVolume()

          'Subscribe to the default buffer and custom levels view
          If menDepthLevels <> DepthLevels.None Then
            Dim lnDepthBuffer As DepthBuffer = GlobalCore.Settings.ContractSettings.DepthBuffer
            'Check if we have an override supplied (we do in RElated Markets with Tom Spreads)
            If menDepthBufferOverride <> DepthBuffer.None Then lnDepthBuffer = menDepthBufferOverride

            moMarket.DepthSubscribe(lnDepthBuffer, menDepthLevels)
            ' MBO is only turned on again here if an earlier DepthSubscribe asked for it and the
            ' global setting is still on.
            If GlobalCore.Host.UserData.InRoleMBO AndAlso GlobalCore.Settings.GlobalSettings.UseMarketByOrder AndAlso menDepthLevels <> DepthLevels.None AndAlso mbSubscribeMBO Then
              moMarket.DepthSubscribeMBO(True)
            End If
          End If

          'Need to create the strategy item if possible
          CreateStrategyItem()
        Else
          ' With no market, all per-market references are cleared so Position, WorkingOrders and
          ' TimeActOrders return Nothing.
          moPosition = Nothing
          moWorkingOrders = Nothing
          If moTimeActOrders IsNot Nothing Then moTimeActOrders.Dispose()
          moTimeActOrders = Nothing
          moTradeHistory = Nothing
          moTradeVolume = Nothing

          moStrategyItem = Nothing
        End If
      End If

    Finally
      ' The lock is released before MarketChanged is raised, so handlers never run inside it.
      ' Setting the market to Nothing never raises the event, because Complete needs both a market
      ' and an account.
      GlobalCore.Host.ExitLock("ContractPosition::SetMarket")
      'Only of the market is set for this object do we want to indicate that
      '  it is changed. (we are between market queries)
      If lbUpdated AndAlso Complete Then
        RaiseEvent MarketChanged(poCenterPrice)
      End If
    End Try
  End Sub
  ''' <summary>
  ''' Passing Nothing switches back to following the global account.
  ''' </summary>
  Public Sub SetAccount(ByVal poAccount As APIPlus.Account)
    If poAccount Is Nothing = False Then
      mbUsingLocalAccount = True
      UpdateAccount(poAccount)
    Else
      mbUsingLocalAccount = False
      UpdateAccount(GlobalCore.Account)
    End If
  End Sub
  Private Sub UpdateAccount(ByVal poAccount As APIPlus.Account)
    Dim lbNotify As Boolean = False
    GlobalCore.Host.EnterReadLock("ContractPosition::UpdateAccount", -1)
    Try
      ' Reassigning the same account does nothing. AccountChanged is raised only when a market is
      ' also set, and only after the lock is released.
      If moAccount Is poAccount = False Then
        moAccount = poAccount

        moPosition = GetPosition()
        moWorkingOrders = GetWorkingOrders()
        moTimeActOrders = GetTimeActOrders()

        If Complete Then
          lbNotify = True
        End If
      End If

    Finally
      GlobalCore.Host.ExitLock("ContractPosition::UpdateAccount")
      If lbNotify Then
        RaiseEvent AccountChanged()
      End If
    End Try
  End Sub

  Public Sub SetTimeInterval(ByVal poTimeInterval As TimeSpan)
    Dim lbNotify As Boolean = False
    GlobalCore.Host.EnterReadLock("ContractPosition::SetTimeInterval", -1)
    Try
      ' An unchanged interval raises nothing. A change always rebuilds the time-act orders and
      ' notifies, even when no position exists.
      If moTimeInterval.CompareTo(poTimeInterval) <> 0 Then
        moTimeInterval = poTimeInterval
        moTimeActOrders = GetTimeActOrders()

        lbNotify = True
      End If

    Finally
      GlobalCore.Host.ExitLock("ContractPosition::SetTimeInterval")
      If lbNotify Then
        RaiseEvent TimeIntervalChanged()
      End If
    End Try
  End Sub

#End Region


  ''' <summary>
  ''' Market selection runs in order: by details (trying the ID first, then scanning every market),
  ''' then by ID alone, then by expiry month, then the first plain market when mblnGetFirst is set.
  ''' Loaded is raised even when nothing matched and the market ends up as Nothing.
  ''' </summary>
  Private Sub moMarkets_MarketListComplete(ByVal poMarketList As APIPlus.MarketList) Handles moMarkets.MarketListComplete
    InfoTrace("ContractPosition.moMarkets_MarketListComplete(), {0}", poMarketList)

    'Set the market for the position object based on the attempt ID
    Dim loMarket As APIPlus.Market = Nothing
    If msAttemptMarketDetail <> "" Then
      If msAttemptMarketID <> "" Then
        'Get the market
        loMarket = moMarkets(msAttemptMarketID)
      End If
      ' A market found by ID whose details differ is discarded, so details take priority over the
      ' ID.
      If loMarket Is Nothing OrElse loMarket.Details <> msAttemptMarketDetail Then
        loMarket = Nothing
        For Each loMkt As APIPlus.Market In moMarkets
          If loMkt.Details = msAttemptMarketDetail Then
            loMarket = loMkt
            If goSwitchTrace.TraceInfo Then
              Trace.WriteLine(String.Format("ContractPosition::moMarkets_MarketListComplete [{0}], [{1}], [{2}], [{3}]: Using market based off details: [{4}, {5}].", moContract.ExchangeID, moContract.ContractID, msAttemptMarketID, msAttemptMarketDetail, loMarket.MarketID, loMarket.Display.Description(True)), "T4Screen")
            End If
            Exit For
          End If
        Next
      End If
    End If

    'If we cant find the matching market by details then lets see if we can recover by ID
    If loMarket Is Nothing AndAlso msAttemptMarketID <> "" Then
      loMarket = moMarkets(msAttemptMarketID)
    End If

    Dim lnAttemptExpiryMonth As Integer = 0
    ' An empty or non-numeric expiry month skips this step. Otherwise the first non-strategy
    ' market in Sorted order whose ExpiryDate is at least the requested value is taken.
    If loMarket Is Nothing AndAlso Integer.TryParse(msAttemptExpiryMonth, lnAttemptExpiryMonth) = True Then
      'We have an expiry month request, attempt to find a good match
      For Each loMkt As APIPlus.Market In moMarkets.Sorted
        If loMkt.StrategyType = StrategyType.None Then
          If loMkt.ExpiryDate >= lnAttemptExpiryMonth Then
            'Suitable month found
            loMarket = loMkt
            Exit For
          End If
        End If
      Next
    End If

    'If nothing was found then grab the first non-butterfly market
    If loMarket Is Nothing AndAlso mblnGetFirst Then
      loMarket = moMarkets.GetFirstMarket(StrategyType.None, True)
    End If

    'Update the market, if nothing is found then it sets the market to Nothing
    SetMarket(loMarket)

    RaiseEvent Loaded()
  End Sub
  Private Sub moMarkets_NewMarketDetails(ByVal poMarket As APIPlus.Market) Handles moMarkets.NewMarketDetails
    RaiseEvent MarketAdded(poMarket)
  End Sub

  ''' <summary>
  ''' The incoming buffer and levels are ByRef. This screen's needs are passed through
  ''' DepthSubscribeAtLeast together with the incoming values. With no levels set, the values are
  ''' left untouched.
  ''' </summary>
  Private Sub moMarket_MarketCheckSubscription(ByVal poMarket As APIPlus.Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels) Handles moMarket.MarketCheckSubscription
    Dim lnDepthBuffer As DepthBuffer = GlobalCore.Settings.ContractSettings.DepthBuffer
    'Check if we have an override supplied (we do in RElated Markets with Tom Spreads)
    If menDepthBufferOverride <> DepthBuffer.None Then lnDepthBuffer = menDepthBufferOverride

    If menDepthLevels <> DepthLevels.None Then
      penDepthBuffer = moMarket.DepthSubscribeAtLeast(lnDepthBuffer, penDepthBuffer)
      penDepthLevels = moMarket.DepthSubscribeAtLeast(menDepthLevels, penDepthLevels)
    End If
  End Sub
  ''' <summary>
  ''' MBO is only requested while the user has the MBO role and depth levels are set.
  ''' </summary>
  Private Sub moMarket_MarketCheckSubscriptionMBO(ByVal poMarket As APIPlus.Market, ByRef poArgs As APIPlus.MarketCheckSubscriptionMBOEventArgs) Handles moMarket.MarketCheckSubscriptionMBO
    If GlobalCore.Host.UserData.InRoleMBO AndAlso menDepthLevels <> DepthLevels.None Then
      poArgs.SubscribeMBO(mbSubscribeMBO)
    End If
  End Sub

  Private Sub moUnderlyingMarket_MarketCheckSubscription(ByVal poMarket As APIPlus.Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels) Handles moUnderlyingMarket.MarketCheckSubscription
    'Make sure that we have the underlying Futures Market subscription
    If (GlobalCore.Host.UserData.InRoleANTSAuto1 OrElse GlobalCore.Host.UserData.InRoleANTS1) AndAlso moMarket Is Nothing = False Then
      penDepthBuffer = moMarket.DepthSubscribeAtLeast(DepthBuffer.OneLevelTOB, penDepthBuffer)
      penDepthLevels = moMarket.DepthSubscribeAtLeast(DepthLevels.Level1, penDepthLevels)
    End If
  End Sub
  Private Sub moMarket_MarketDepthUpdate(ByVal poMarket As APIPlus.Market, ByVal poDepth As APIPlus.MarketDepth) Handles moMarket.MarketDepthUpdate
    RaiseEvent MarketDepthUpdate(poDepth)
  End Sub
  Private Sub moMarket_MarketByOrderUpdate(ByVal poMarket As APIPlus.Market, ByVal poMarketByOrder As APIPlus.MarketByOrder) Handles moMarket.MarketByOrderUpdate
    RaiseEvent MarketByOrderUpdate(poMarketByOrder)
  End Sub
  Private Sub moMarket_MarketDepthTrade(ByVal poMarket As APIPlus.Market, ByVal poTrade As APIPlus.MarketTrade) Handles moMarket.MarketDepthTrade
    RaiseEvent MarketDepthTrade(poTrade)
  End Sub
  Private Sub moMarket_MarketDetails(ByVal poMarket As APIPlus.Market) Handles moMarket.MarketDetails
    RaiseEvent MarketDetails()
  End Sub
  Private Sub moMarket_MarketHighLow(ByVal poMarket As APIPlus.Market, ByVal poHighLow As APIPlus.MarketHighLow) Handles moMarket.MarketHighLow
    RaiseEvent MarketHighLow(poHighLow)
  End Sub
  Private Sub moMarket_MarketPriceLimits(ByVal poMarket As APIPlus.Market, ByVal poPriceLimits As APIPlus.MarketPriceLimits) Handles moMarket.MarketPriceLimits
    RaiseEvent MarketPriceLimits(poPriceLimits)
  End Sub
  Private Sub moMarket_MarketSettlement(ByVal poMarket As APIPlus.Market, ByVal poSettlement As APIPlus.MarketSettlement) Handles moMarket.MarketSettlement
    RaiseEvent MarketSettlement(poSettlement)
  End Sub

  ''' <summary>
  ''' Global account changes are ignored while closing. A Nothing global account is also ignored, so
  ''' the position is not cleared. Local accounts are never replaced here.
  ''' </summary>
  Private Sub Core_AccountChanged()
    'Check if we are closing
    If GlobalCore.IsClosing Then Return

    'see if we need to update our position to a changed account from T4RT
    If mbUsingLocalAccount = False AndAlso GlobalCore.Account Is Nothing = False Then
      UpdateAccount(GlobalCore.Account)
    End If
  End Sub
  Private Sub Settings_SettingsChanged(ByVal SettingType As Settings.DefaultSettings.SettingType)
    Try
      'Check if our market is ready
      If moMarket Is Nothing = False Then
        'Check if we have set this to use particular depth levels
        If menDepthLevels <> DepthLevels.None Then
          'Check if the depth buffer changed for the contract settings
          If moMarket.DepthBuffer <> GlobalCore.Settings.ContractSettings.DepthBuffer Then

            Dim lnDepthBuffer As DepthBuffer = GlobalCore.Settings.ContractSettings.DepthBuffer
            'Check if we have an override supplied (we do in RElated Markets with Tom Spreads)
            If menDepthBufferOverride <> DepthBuffer.None Then lnDepthBuffer = menDepthBufferOverride

            'Need to update the subscription since it changed
            moMarket.DepthSubscribe(lnDepthBuffer, menDepthLevels)
          End If
        End If
      End If
    Catch ex As Exception
      modTrace.TraceException(TraceLevel.Error, ex, "", "")
    End Try
  End Sub


  Private Sub moPosition_OrderAdded(ByVal poPosition As APIPlus.Position, ByVal poOrders As APIPlus.OrderList.UpdateList) Handles moPosition.OrderAdded
    RaiseEvent OrderAdded(poOrders)
  End Sub
  Private Sub moPosition_OrderFill(ByVal poPosition As APIPlus.Position, ByVal poOrder As APIPlus.Order, ByVal poTrade As APIPlus.Trade) Handles moPosition.OrderFill
    RaiseEvent OrderFill(poOrder, poTrade)
  End Sub
  Private Sub moPosition_OrderFillLeg(ByVal poPosition As APIPlus.Position, ByVal poOrder As APIPlus.Order, ByVal poTradeLeg As APIPlus.TradeLeg) Handles moPosition.OrderFillLeg
    RaiseEvent OrderFillLeg(poOrder, poTradeLeg)
  End Sub
  Private Sub moPosition_OrderRemoved(ByVal poPosition As APIPlus.Position, ByVal poOrders As APIPlus.OrderList.UpdateList) Handles moPosition.OrderRemoved
    RaiseEvent OrderRemoved(poOrders)
  End Sub
  Private Sub moPosition_OrderUpdate(ByVal sender As Object, ByVal e As DALLEDEX.APIPlus.OrderUpdateEventArgs) Handles moPosition.OrderUpdate
    ' Re-raised with this object as sender rather than the position.
    RaiseEvent OrderUpdate(Me, e)
  End Sub
  Private Sub moPosition_PositionComplete(ByVal poPosition As APIPlus.Position) Handles moPosition.PositionComplete
    RaiseEvent PositionComplete()
  End Sub
  Private Sub moPosition_PositionUpdate(ByVal poPosition As APIPlus.Position, ByVal pbUPLOnly As Boolean) Handles moPosition.PositionUpdate
    RaiseEvent PositionUpdate(pbUPLOnly)
  End Sub
  Private Sub moTimeActOrders_TimeActUpdate(ByVal poTimeActUpdates As APIPlus.PositionTimeActOrders.TimeActUpdates) Handles moTimeActOrders.TimeActUpdate
    RaiseEvent TimeActUpdate(poTimeActUpdates)
  End Sub
  Private Sub moTimeActOrders_TimeActRefresh() Handles moTimeActOrders.TimeActRefresh
    RaiseEvent TimeActRefresh()
  End Sub
  Private Sub moWorkingOrders_WorkingUpdate(ByVal poTicks As APIPlus.PositionWorkingOrders.PriceUpdates) Handles moWorkingOrders.WorkingUpdate
    RaiseEvent WorkingUpdate(poTicks)
  End Sub
  Private Sub moWorkingOrders_WorkingRefresh() Handles moWorkingOrders.WorkingRefresh
    RaiseEvent WorkingRefresh()
  End Sub

  ''' <summary>
  ''' A strategy item is only built for markets modelled as American future options and for
  ''' permitted users. FromMarket may return Nothing. Errors are traced so SetMarket still
  ''' completes.
  ''' </summary>
  Private Sub CreateStrategyItem()
    Try
      If OptionsMath.Util.Modeling.GetFutureOption(moMarket.ContractType) = OptionsMath.FutureOptionType.American Then
        'This is a future option, need to check if the user can view strategy elements
        If GlobalCore.Host.UserData.InRoleANTS1 OrElse moContract.Host.UserData.InRoleANTSAuto2 Then
          moStrategyItem = OptionStrategies.StrategyItem.FromMarket(moMarket)
          If moStrategyItem IsNot Nothing Then
            'Start the calculation timer
            moCalculationTimer.Start()

            'Initialize the strategy item
            moStrategyItem.Init(moCalculationTimer, False)
          End If
        End If
      End If
    Catch ex As Exception
      modTrace.TraceException(TraceLevel.Error, ex, "", "")
    End Try
  End Sub

  Private Sub StrategyItem_CalculationUpdate() Handles moStrategyItem.CalculationUpdate
    Try
      ' Calculation updates are only forwarded while a strategy item is held.
      If moStrategyItem IsNot Nothing Then
        RaiseEvent StrategyItemCalculationUpdate()
      End If
    Catch ex As Exception
      modTrace.TraceException(TraceLevel.Error, ex, "", "")
    End Try
  End Sub


End Class
