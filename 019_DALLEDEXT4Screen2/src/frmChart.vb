' Hosts a chart and its toolbar (CT) for one contract position, and turns chart clicks and drags
' into orders, revisions, pulls and alerts. OnLoad first calls LoadSettings, which reads the saved
' contract and secondary-market IDs into the msLoaded_ fields. It then builds the ContractPosition
' from the startup contract or from those IDs. When the position raises Loaded,
' ContractPositionLoaded sets up the toolbar and calls LoadChart. LoadChart loads the contract or
' market and restores any saved secondary market. One WindowInfoShareConfig instance is shared by
' the toolbar, the chart's config builder and the saved XML, and it gates both broadcasting and
' receiving market changes between windows.
Imports System.Drawing.Printing

Imports DALLEDEX.APIPlus
Imports DALLEDEX.APIPlus.WindowInfoShare
Imports DALLEDEX.T4Chart
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.Util

Friend Class frmChart

  ''' <summary>
  ''' Created in OnLoad and re-initialised by OnWindowInfoChanged; most handlers below read it
  ''' directly, so they depend on OnLoad having run first.
  ''' </summary>
  Private WithEvents moContractPosition As ContractPosition
  Private mstrGUID As String
  Private mblnFirstSettingsChange As Boolean = True


  ' Settings...
  Private msLoaded_MarketID As String
  ''' <summary>
  ''' Raw attribute values from LoadSettings, empty when absent. OnLoad uses the primary IDs only
  ''' when no startup contract is supplied.
  ''' </summary>
  Private msLoaded_MarketDetail As String
  Private msLoaded_ExchangeID As String
  Private msLoaded_ContractID As String
  ''' <summary>
  ''' Secondary-market IDs, read by every LoadChart call. A secondary is restored only when both
  ''' ExchangeID2 and ContractID2 are non-empty; an empty MarketID2 means the whole contract.
  ''' </summary>
  Private msLoaded_MarketID2 As String
  Private msLoaded_ExchangeID2 As String
  Private msLoaded_ContractID2 As String

  Private moGetAdditionalConfigParameters As Action(Of ConfigBuilder)

  ''' <summary>
  ''' A single instance per window that is handed to the toolbar and the chart config builder,
  ''' persisted with the window XML, and checked before sending or accepting market info.
  ''' </summary>
  Private moWindowInfoShareConfig As New WindowInfoShareConfig

  ''' <summary>
  ''' A shared constructor runs once per type, so this handler is attached once however many chart
  ''' windows are opened; any shared chart-settings change saves the Scripts user settings.
  ''' </summary>
  Shared Sub New()
    AddHandler ChartSettings.SharedSettingsChanged, AddressOf ChartSettings_Changed
  End Sub

  Public Shared Sub ChartSettings_Changed()
    GlobalCore.SaveUserSettings(SharedUserSettingsType.Scripts, True)
  End Sub

  ''' <summary>
  ''' Calls only InitializeComponent, so the window type, icon and toolbar menu setup done by the
  ''' other constructor are skipped.
  ''' </summary>
  Public Sub New()
    InitializeComponent()
  End Sub

  ''' <summary>
  ''' Registers the form as a Chart client window and shows tools plus the listed window menus
  ''' before any contract is known; ContractPositionLoaded later narrows the menus by contract type.
  ''' </summary>
  Public Sub New(ByVal poParams As WindowStartupParams)
    MyBase.New(poParams, T4ClientWindow.Chart, IcoResource.Chart)
    InitializeComponent()

    Me.CombineText = True

    'we're sharing a preference for Minichart & Chart menus
    'Chart had the full set, but MiniChart had different clrPref
    CT.ShowWindowMenus((T4ClientWindow.Chart Or T4ClientWindow.keyiTrade Or T4ClientWindow.Minichart Or T4ClientWindow.keyCompCar Or T4ClientWindow.keyNews), T4ClientWindow.Contract)
    CT.ShowTools = True

    ' The toolbar receives the same config object, so share options changed there are what
    ' SaveSettings writes and what the send and receive checks read.
    CT.SetWindowInfoShareConfig(moWindowInfoShareConfig)

    ' The chart calls this back when it builds its configuration; the callback applies the
    ' contract's title bar style and adds the share config as a component of the builder.
    Me.Chart.GetAdditionalConfigurationParameters(Sub(b)


          ' Contract.Config is read only once the position reports ready; a Nothing builder just
          ' skips adding the share config.
          If Me.moContractPosition.IsReady Then
            Me.Chart.ChartControl.TitlebarStyle = New T4Controls.Chart.TitlebarStyle(moContractPosition.Contract.Config.TitlebarStyle)
          End If

          If b IsNot Nothing Then
            b.AddComponent(moWindowInfoShareConfig)
          End If


        End Sub)

  End Sub

  Public Sub GetAdditionalConfigurationParameters(ByVal getparams As Action(Of ConfigBuilder))
    moGetAdditionalConfigParameters = getparams
  End Sub


  ''' <summary>
  ''' The base settings are saved first. Contract identity is written only when pblnMinimum is
  ''' False, while the chart, toolbar and share config are written for any non-null node.
  ''' </summary>
  Public Overrides Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False)
    Call MyBase.SaveSettings(poNode, pblnMinimum)

    If Not poNode Is Nothing Then
      If Not pblnMinimum Then
        Call SaveAttribute(poNode, "ExchangeID", moContractPosition.ExchangeID)
        Call SaveAttribute(poNode, "ContractID", moContractPosition.ContractID)
        If moContractPosition.MarketID <> "" Then
          Call SaveAttribute(poNode, "Market", moContractPosition.MarketID)
        End If

        ' Non-spread contracts, or a position without a market, write an empty MktDetail, so a
        ' later load never picks up a detail left from an earlier spread.
        If moContractPosition.Market IsNot Nothing AndAlso moContractPosition.Market.ContractType = ContractType.Spread Then
          Call SaveAttribute(poNode, "MktDetail", moContractPosition.MarketDetail)

        Else
          Call SaveAttribute(poNode, "MktDetail", "")

        End If

        ' The secondary host can be a Contract or a Market. Only the Market case writes Market2,
        ' which LoadChart uses to choose between a single market and the whole contract; other
        ' host types write nothing.
        If Chart.SecondaryMarket IsNot Nothing Then
          If TypeOf Chart.SecondaryMarket.HostObject Is Contract Then
            Dim loContract As Contract = CType(Chart.SecondaryMarket.HostObject, Contract)

            Call SaveAttribute(poNode, "ExchangeID2", loContract.ExchangeID)
            Call SaveAttribute(poNode, "ContractID2", loContract.ContractID)

          ElseIf TypeOf Chart.SecondaryMarket.HostObject Is Market Then
            Dim loMarket As Market = CType(Chart.SecondaryMarket.HostObject, Market)

            Call SaveAttribute(poNode, "ExchangeID2", loMarket.Contract.ExchangeID)
            Call SaveAttribute(poNode, "ContractID2", loMarket.Contract.ContractID)
            Call SaveAttribute(poNode, "Market2", loMarket.MarketID)

          End If
        End If
      End If

      ' These calls sit outside the pblnMinimum check, so chart layout, toolbar state and share
      ' options are saved in both modes.
      Call Chart.SaveSettings(poNode, pblnMinimum)
      Call CT.SaveSettings(poNode, pblnMinimum)

      ConfigUtil.SaveConfigSettings(moWindowInfoShareConfig, poNode, False, False, ConfigContext.Default, True)
    End If
  End Sub

  ''' <summary>
  ''' Only reads attributes into fields; the contract position itself is built later in OnLoad from
  ''' these values. Any exception is traced and swallowed, so fields read before the failure keep
  ''' their values.
  ''' </summary>
  Public Overrides Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing)
    Call MyBase.LoadSettings(poNode)

    Try
      Call Chart.LoadSettings(poNode)

      Call CT.LoadSettings(poNode)

      Call ConfigUtil.RestoreConfigSettings(moWindowInfoShareConfig, poNode, False, ConfigContext.Default)

      msLoaded_MarketID = GetAttribute(poNode, "Market", "")
      msLoaded_MarketDetail = GetAttribute(poNode, "MktDetail", "")
      msLoaded_ExchangeID = GetAttribute(poNode, "ExchangeID", "")
      msLoaded_ContractID = GetAttribute(poNode, "ContractID", "")


      msLoaded_MarketID2 = GetAttribute(poNode, "Market2", "")
      msLoaded_ExchangeID2 = GetAttribute(poNode, "ExchangeID2", "")
      msLoaded_ContractID2 = GetAttribute(poNode, "ContractID2", "")


    Catch ex As Exception
      Trace.WriteLine(String.Format("frmChart::LoadSettings Error: {0}", ex.ToString), "Error")

    End Try

    ' Runs even when reading failed, so the tab font and tooltip theme are applied on every load.
    OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.All)

  End Sub

  Private Sub CT_CopyToClipboard() Handles CT.CopyToClipboard
    Chart.ChartControl.CopyImageToClipboard()

  End Sub

  ''' <summary>
  ''' Prints the chart's own print document in landscape with 50 on every margin (PageSettings
  ''' margins are in hundredths of an inch, so half an inch). Nothing is shown if the control
  ''' returns no document.
  ''' </summary>
  Private Sub CT_Print() Handles CT.Print
    Dim loDoc As PrintDocument
    Dim loPS As PageSettings
    Dim loMP As Cursor = Nothing

    Try
      'gets the settings from the control, including the prefered printer
      'setting
      loDoc = New PrintDocument
      loDoc = Chart.ChartControl.GetPrintDocument
      If loDoc IsNot Nothing Then
        loPS = loDoc.DefaultPageSettings
        loPS.Landscape = True
        loPS.Margins.Top = 50
        loPS.Margins.Bottom = 50
        loPS.Margins.Left = 50
        loPS.Margins.Right = 50
        loPS = Nothing

        Using loPD As New PrintDialog
          ' The old cursor is captured just before the wait cursor is set. If an exception occurs
          ' earlier, loMP stays Nothing and the Finally block leaves the cursor alone.
          loMP = Me.Cursor
          Me.Cursor = Cursors.WaitCursor
          loPD.Document = loDoc


          If loPD.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            loDoc.Print()
          End If
        End Using
      End If

    Catch ex As Exception
      Call TraceException(TraceLevel.Error, ex, "", "")
    Finally
      If loMP IsNot Nothing Then Me.Cursor = loMP

    End Try
  End Sub

  ''' <summary>
  ''' Opens the chart properties popup positioned relative to the toolbar; failures to show it are
  ''' only traced.
  ''' </summary>
  Private Sub CT_Properties() Handles CT.Properties
    Dim loPP As frmChartProperties
    Dim loCoord As Point

    loPP = New frmChartProperties(Me.Chart.ChartControl)
    Try
      loCoord = Util.GetPopupDesktopLocation2(CT, loPP)
      PopupHelper.ShowPopup(Me, loPP, loCoord)
    Catch ex As Exception
      Trace.WriteLine("frmChart::CT_Properties(), PopHelper exception opening popup: " & ex.ToString, "Error")
    End Try
  End Sub

  ''' <summary>
  ''' Keeps the header panel the same height as the toolbar whenever the toolbar resizes.
  ''' </summary>
  Private Sub CT_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CT.SizeChanged
    If pnlHeader.Height <> CT.Height Then
      pnlHeader.Height = CT.Height
    End If
  End Sub

  Private Sub moContractPosition_Loaded() Handles moContractPosition.Loaded
    ' Routes the work through GUIInvoke with the form, since ContractPositionLoaded changes
    ' controls and the caption.
    GUIInvoke(Me, New MethodInvoker(AddressOf ContractPositionLoaded), Nothing, True)
  End Sub
  ''' <summary>
  ''' If the contract resolved, the toolbar is initialised with the position and with a function
  ''' that returns the chart's current API market, or Nothing when the active chart market is not an
  ''' IAPIMarket. The chart is then loaded. Otherwise the toolbar is disabled and the caption marks
  ''' the chart as unavailable.
  ''' </summary>
  Private Sub ContractPositionLoaded()
    If moContractPosition IsNot Nothing Then
      If moContractPosition.Contract IsNot Nothing Then
        CT.Init(moContractPosition, Function()
                                      Dim loMarket As Market = Nothing
                                      If TypeOf Chart.ActiveMarket Is T4Controls.Chart.Markets.IAPIMarket Then
                                        loMarket = CType(Chart.ActiveMarket, T4Controls.Chart.Markets.IAPIMarket).ActiveMarket
                                      End If
                                      Return loMarket
                                    End Function)

        ' Spread contracts show the contract selector and additionally offer the Chart and
        ' keyiTrade menu entries; all other types hide the selector and drop those two entries.
        Select Case moContractPosition.Contract.ContractType
          Case ContractType.Spread
            CT.ShowContract = True
            CT.ShowWindowMenus(T4ClientWindow.Chart Or T4ClientWindow.Minichart Or T4ClientWindow.keyCompCar Or T4ClientWindow.keyiTrade Or T4ClientWindow.keyNews, T4ClientWindow.Contract)
          Case Else
            CT.ShowContract = False
            CT.ShowWindowMenus(T4ClientWindow.Minichart Or T4ClientWindow.keyCompCar Or T4ClientWindow.keyNews, T4ClientWindow.Contract)
        End Select

        Call LoadChart()

      Else
        CT.Enabled = False
        If moContractPosition.Contract IsNot Nothing Then
          Me.Text = moContractPosition.Contract.Display.Description(True) & " - " & ResourceManager.GetResourceString(Me.GetType(), "Chart")
        Else
          ' The caption reads "<ContractID> - <Chart> - <Is Unavailable>", with the last two parts
          ' taken from localised resources.
          Me.Text = moContractPosition.ContractID & " - " & ResourceManager.GetResourceString(Me.GetType(), "Chart")
        End If
        Me.Text = Me.Text & " - " & ResourceManager.GetResourceString(Me.GetType(), "Is Unavailable")

      End If
    End If
  End Sub

  ''' <summary>
  ''' A market picked on the toolbar recaptions and reloads the chart. When sending is allowed, the
  ''' new market is then broadcast; OnWindowInfoChanged in the receiving windows ignores the sender
  ''' itself.
  ''' </summary>
  Private Sub CT_MarketChanged(ByVal poContractPosition As ContractPosition) Handles CT.MarketChanged
    UpdateWindowCaption()
    LoadChart()

    If moWindowInfoShareConfig.AllowsSendMarketInfo Then
      Dim loShare As DALLEDEX.APIPlus.WindowInfoShare.WindowInfoShare = New DALLEDEX.APIPlus.WindowInfoShare.WindowInfoShare

      loShare.Market = poContractPosition.Market

      GlobalCore.RaiseWindowInfoChanged(Me, moWindowInfoShareConfig, loShare)
    End If
  End Sub

  ''' <summary>
  ''' Broadcasts only when sending is allowed and the toolbar is in active-market mode, and only if
  ''' the chart's active market resolves to an API Market.
  ''' </summary>
  Private Sub Chart_ActiveMarketChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Chart.ActiveMarketChanged
    If moWindowInfoShareConfig.AllowsSendMarketInfo AndAlso CT.IsActiveMarketChecked Then
      Dim loMarket As Market = Nothing

      If TypeOf Chart.ActiveMarket Is T4Controls.Chart.Markets.IAPIMarket Then
        loMarket = CType(Chart.ActiveMarket, T4Controls.Chart.Markets.IAPIMarket).ActiveMarket
      End If

      If loMarket IsNot Nothing Then
        Dim loShare As DALLEDEX.APIPlus.WindowInfoShare.WindowInfoShare = New DALLEDEX.APIPlus.WindowInfoShare.WindowInfoShare

        loShare.Market = loMarket

        GlobalCore.RaiseWindowInfoChanged(Me, moWindowInfoShareConfig, loShare)
      End If
    End If
  End Sub

  ''' <summary>
  ''' CustomText always follows the chart's window name, but Text is rebuilt only once the position
  ''' is ready. With an interval of "5 Min" the caption becomes "&lt;contract&gt; (5 Min) -
  ''' &lt;market&gt; - Chart"; in active-market mode the market part is left out. Any failure is
  ''' traced and the old text is kept.
  ''' </summary>
  Private Sub UpdateWindowCaption()
    CustomText = Chart.ChartControl.WindowName
    If moContractPosition IsNot Nothing AndAlso moContractPosition.IsReady Then
      Try
        Dim lsInterval As String = Chart.ChartIntervalDescription
        If Not String.IsNullOrEmpty(lsInterval) Then
          lsInterval = $" ({lsInterval})"
        End If

        If CT.IsActiveMarketChecked = False Then
          Me.Text = moContractPosition.Contract.Display.Description(True) & lsInterval & " - " & moContractPosition.Market.Display.ShortDescription(False) & " - " & ResourceManager.GetResourceString(Me.GetType(), "Chart")
        Else
          Me.Text = moContractPosition.Contract.Display.Description(True) & lsInterval & " - " & ResourceManager.GetResourceString(Me.GetType(), "Chart")
        End If
      Catch ex As Exception
        Call TraceException(TraceLevel.Error, ex, "", "")
      End Try
    End If
  End Sub

  Private Sub OnHostLoginSuccess()
    ' Reloads the chart on the form after every successful host login; OnLoad attaches this
    ' handler and OnClosed removes it.
    GUIInvoke(Me, New MethodInvoker(AddressOf LoadChart), Nothing, False)
  End Sub

  Private Sub Chart_ChartConfigChanged() Handles Chart.ChartConfigChanged
    ' Chart configuration edits can change the interval or window name, and both feed the caption.
    UpdateWindowCaption()

  End Sub

  Private Sub Chart_ConfigurationRequest(e As ConfigurationRequestEventArgs) Handles Chart.ConfigurationRequest

    ' Opens the properties popup already focused on the requested object and category.
    Dim loPP As New frmChartProperties(Me.Chart.ChartControl, e.ObjectID, e.Category)

    Try
      Dim loCoord = Util.GetPopupDesktopLocation2(CT, loPP)
      PopupHelper.ShowPopup(Me, loPP, loCoord)
    Catch ex As Exception
      Trace.WriteLine("frmChart::Chart_ConfigurationRequest(), PopHelper exception opening popup: " & ex.ToString, "Error")
    End Try

  End Sub

  Private Sub Chart_ReloadRequest() Handles Chart.ReloadRequest
    Call LoadChart()

  End Sub

  Private Sub Chart_SetDefaultWindow() Handles Chart.SetDefaultWindow
    ' Registers this window as the quick default window with an empty name.
    GlobalCore.Settings.SavedWindows.AddQuick(Me, "")

  End Sub

  Private Sub Chart_SaveCopy() Handles Chart.SaveCopy
    ' Saves a named copy of this window using the current caption as its name.
    GlobalCore.Settings.SavedWindows.AddSaved(Me, Me.Text, Me)


  End Sub


  ''' <summary>
  ''' Does nothing until the primary contract is resolved. The picker may return a Market or a
  ''' Contract; any other result, including Nothing, leaves the secondary unchanged.
  ''' </summary>
  Private Sub Chart_SecondaryMarketRequest() Handles Chart.SecondaryMarketRequest
    Dim lsTitle As String
    Dim loMarketData As MarketData
    Dim loRet As Object

    If moContractPosition.Contract Is Nothing Then Exit Sub

    lsTitle = ResourceManager.GetResourceString(Me.GetType(), "Choose a Secondary Chart Market")

    loMarketData = GlobalCore.Host.MarketData

    loRet = loMarketData.MarketPickerChart(lsTitle, "", Nothing)
    If TypeOf loRet Is Market Then
      Me.Chart.LoadSecondary(CType(loRet, Market))

    ElseIf TypeOf loRet Is Contract Then
      Me.Chart.LoadSecondary(CType(loRet, Contract))

    End If

  End Sub

  ''' <summary>
  ''' The event's market must resolve to an API Market, otherwise the click is traced and dropped.
  ''' In alert mode an alert form opens instead of an order. Otherwise one limit order for the
  ''' chart's order volume is built and sent for confirmation through GlobalCore.SubmitOrder, with
  ''' e.PriceRect passed for the confirmation's placement.
  ''' </summary>
  Private Sub ChartControl_OrderSubmit(sender As Object, e As OrderSubmitEventArgs) Handles Chart.OrderSubmit
    Dim heTradeConfirm As TradeConfirm = TradeConfirm.Everybody

    Dim resultOrderSend As OrderSendResult
    Dim loMarket As Market = Nothing

    If TypeOf e.Market Is T4Controls.Chart.Markets.IAPIMarket Then
      loMarket = CType(e.Market, T4Controls.Chart.Markets.IAPIMarket).ActiveMarket
    End If

    If loMarket Is Nothing Then
      Tracing.ErrorTrace("frmChart.ChartControl_OrderSubmit(), Unable to determine active API market for order submission. e.Market: {0}", e.Market)
      Return
    End If

    If Me.Chart.AlertSubmit Then
      ' Alert mode (T): the click sets a market alert on the last trade at the price (its form) instead of an order.
      If e.LimitPrice Is Nothing Then Return
      ' A click without LimitPrice has already returned, so the alert form always opens modeless
      ' with the market, the price and the Last column preset.
      Dim loAlertForm As New Automation.frmMarketAlert(New Automation.SubmitMarketAlertEventArgs(loMarket, e.LimitPrice.Value, T4Controls.MarketLadder.ColumnType.Last, MouseButtons.Left))
      loAlertForm.Show()
      Return
    End If

    ' The submit object is created before the checks below. If the side is Unknown or there is no
    ' limit price it stays empty, and the Count test stops anything being sent.
    Dim loSubmit As OrderSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.Chart, OrderSourceMethod.Unknown)

    If e.Side <> BuySell.Unknown _
    AndAlso e.LimitPrice IsNot Nothing Then

      loSubmit.Add(GlobalCore.Account, _
                  loMarket, _
                  e.Side, _
                  PriceType.Limit, _
                  TimeType.Normal, _
                  Me.Chart.OrderVolume, _
                  e.LimitPrice, _
                  Nothing, _
                  OpenClose.Unknown, "", _
                  Nothing, Nothing, _
                  GlobalCore.IsPrimaryUser, 0, "", 0)
    End If

    If loSubmit.Count > 0 Then

      If heTradeConfirm = TradeConfirm.Multi _
      OrElse heTradeConfirm = TradeConfirm.Everybody Then
        'double check
        resultOrderSend = GlobalCore.SubmitOrder(Me, _
                                    loSubmit, _
                                    Nothing, _
                                    e.PriceRect, _
                                    False, _
                                    T4CustomToolTip.MarketToolTipsViewType.Chart, _
                                    Me.Chart.ChartControl.Font, _
                                    heTradeConfirm, e.Side = BuySell.Sell)

      Else
        GlobalCore.NewOrderDialog(loSubmit, False)

      End If

    End If

  End Sub

  ''' <summary>
  ''' Collects the working orders at the dragged-from price on the dragged side and moves them to
  ''' e.NewPrice, adjusting each by price type. e.PostRevise is invoked directly when nothing
  ''' qualifies, and by the revise events otherwise; it is not invoked if an exception is caught.
  ''' </summary>
  Private Sub ChartControl_OrderRevise(sender As Object, e As OrderReviseEventArgs) Handles Chart.OrderRevise

    Dim loPriceOrders As PriceOrders = Nothing
    Dim loMarket As Market = Nothing

    If TypeOf e.Market Is T4Controls.Chart.Markets.IAPIMarket Then
      loMarket = CType(e.Market, T4Controls.Chart.Markets.IAPIMarket).ActiveMarket
    End If

    If loMarket Is Nothing Then
      Tracing.ErrorTrace("frmChart.ChartControl_OrderRevise(), Unable to determine active API market for order revision. e.Market: {0}", e.Market)
      Return
    End If


    ' The position's own working orders are preferred. If it has none, the account's position for
    ' the resolved market is used, and a missing position leaves loPriceOrders as Nothing.
    If moContractPosition.WorkingOrders IsNot Nothing Then
      loPriceOrders = moContractPosition.WorkingOrders.GetPriceOrders(e.RevisePrice)

    Else
      Dim loPositions = moContractPosition.Account.Positions
      Dim loPosition = loPositions(loMarket)
      If loPosition IsNot Nothing Then
        loPriceOrders = loPosition.WorkingOrders.GetPriceOrders(e.RevisePrice)

      End If
    End If

    Try
      If loPriceOrders IsNot Nothing Then
        Dim lrListOrders As List(Of PriceOrder) = Nothing

        ' Only orders on the dragged side are revised; a side with no orders at that price leaves
        ' the list Nothing.
        If e.Side = BuySell.Buy And loPriceOrders.Buys.Count > 0 Then
          lrListOrders = New List(Of PriceOrder)(loPriceOrders.Buys)

        ElseIf e.Side = BuySell.Sell And loPriceOrders.Sells.Count > 0 Then
          lrListOrders = New List(Of PriceOrder)(loPriceOrders.Sells)
        End If

        If lrListOrders IsNot Nothing Then

          Dim loRevise As OrderRevise = GlobalCore.Host.AccountData.OrderRevise()

          Dim liIndex As Integer = 0
          ' With three buys at the price, the DragRevise.Last setting and a non-paper account,
          ' liIndex is 2, so only the last listed order moves. A paper account or any other
          ' setting gives liIndex 0, and all three move.
          If GlobalCore.Settings.ContractSettings.DragReviseLastOrder = Settings.DefaultSettings.DragRevise.Last AndAlso moContractPosition.Account.Type <> Account.AccountType.Paper Then
            liIndex = lrListOrders.Count - 1

          End If
          For liLoop As Integer = liIndex To lrListOrders.Count - 1
            Dim loPriceOrder As PriceOrder = lrListOrders(liLoop)

            Dim loAction As OrderReviseAction = loRevise.Add(loPriceOrder.Order)
            ' Trailing orders get a recomputed trail price based on the new price and the order's
            ' side and type.
            If loAction.Order.TrailPrice IsNot Nothing Then
              loAction.TrailPrice = GetTrailingPrice(moContractPosition.Market, loAction.Order.BuySell, loAction.Order.PriceType, e.NewPrice)
            End If

            Select Case loPriceOrder.Order.PriceType
              Case PriceType.StopLimit
                'y + (x - y)
                'x - y
                Dim lePriceDifference As Price? = e.NewPrice - loAction.StopPrice
                loAction.StopPrice = e.NewPrice
                loAction.LimitPrice = loAction.LimitPrice + lePriceDifference

              Case PriceType.Stop, PriceType.MarketIfTouched
                ' Stop and market-if-touched orders move only their trigger price, and the limit
                ' is cleared.
                loAction.StopPrice = e.NewPrice
                loAction.LimitPrice = Nothing

              Case PriceType.Market, PriceType.MarketOnClose, PriceType.MarketOnOpen
                ' Market-type orders carry no prices, so both are cleared.
                loAction.StopPrice = Nothing
                loAction.LimitPrice = Nothing

              Case Else
                ' Limit and any remaining types move only their limit price.
                loAction.LimitPrice = e.NewPrice
            End Select

          Next

          ' Both outcomes call e.PostRevise, so the chart's callback fires whether the
          ' confirmation is sent or cancelled.
          AddHandler loRevise.OrderReviseSent, Sub(poRevise) e.PostRevise.Invoke()
          AddHandler loRevise.OrderReviseCancelled, Sub(poRevise) e.PostRevise.Invoke()

          Dim result As OrderSendResult = GlobalCore.ReviseOrder(Me, loRevise, e.PriceRect, T4CustomToolTip.MarketToolTipsViewType.Chart, Me.Chart.ChartControl.Font, e.Side = BuySell.Sell, True, TradeConfirm.Everybody)

        Else
          e.PostRevise.Invoke()
        End If
      Else
        e.PostRevise.Invoke()
      End If

    Catch ex As Exception
      Tracing.ErrorTrace("Chart.ChartControl_OrderRevise(), Error: {0}", ex)

    End Try
  End Sub

  ''' <summary>
  ''' Pulls every working order at the clicked price for the position in the resolved market;
  ''' BuySell.Unknown covers both sides. Nothing happens without a price or a position.
  ''' </summary>
  Private Sub Chart_OrderPull(sender As Object, e As OrderPullEventArgs) Handles Chart.OrderPull
    Try
      Dim loMarket As Market = Nothing

      If TypeOf e.Market Is T4Controls.Chart.Markets.IAPIMarket Then
        loMarket = CType(e.Market, T4Controls.Chart.Markets.IAPIMarket).ActiveMarket
      End If

      If loMarket Is Nothing Then
        Tracing.ErrorTrace("frmChart.Chart_OrderPull(), Unable to determine active API market for order pull. e.Market: {0}", e.Market)
        Return
      End If


      Dim loPositions = moContractPosition.Account.Positions
      Dim loPosition = loPositions(loMarket)
      If loPosition IsNot Nothing Then

        If e.PricePrice IsNot Nothing Then
          'ok, go via the PullAll for a price route
          Call GlobalCore.PullOrders(Me, loPosition, e.PricePrice.Value, BuySell.Unknown, "")

        End If
      End If

    Catch ex As Exception
      Tracing.ErrorTrace("Chart.ChartControl_OrderRevise(), Error: {0}", ex)


    End Try


  End Sub

  ''' <summary>
  ''' Passing no price pulls all working orders of the position in the chart's active API market, at
  ''' any price and on either side.
  ''' </summary>
  Private Sub Chart_PullAll(sender As Object) Handles Chart.PullAll
    Try
      Dim loMarket As Market = Nothing

      If TypeOf Chart.ActiveMarket Is T4Controls.Chart.Markets.IAPIMarket Then
        loMarket = CType(Chart.ActiveMarket, T4Controls.Chart.Markets.IAPIMarket).ActiveMarket
      End If

      If loMarket IsNot Nothing Then
        Dim loPositions = moContractPosition.Account.Positions
        Dim loPosition = loPositions(loMarket)
        If loPosition IsNot Nothing Then
          Call GlobalCore.PullOrders(Me, loPosition, Nothing, BuySell.Unknown, "")

        End If
      End If

    Catch ex As Exception
      Tracing.ErrorTrace("Chart.ChartControl_OrderRevise(), Error: {0}", ex)


    End Try

  End Sub

  ''' <summary>
  ''' In active-market mode the whole contract is loaded; otherwise the specific market is loaded.
  ''' Every call also tries to restore the saved secondary market. If the saved exchange or contract
  ''' no longer exists nothing is loaded, and a missing Market2 does not fall back to the contract.
  ''' </summary>
  Private Sub LoadChart()
    If moContractPosition.Contract Is Nothing Then Exit Sub

    If CT.IsActiveMarketChecked Then
      Chart.LoadChart(moContractPosition.Contract)

    Else
      Chart.LoadChart(moContractPosition.Market)

    End If

    If msLoaded_ExchangeID2 <> "" AndAlso msLoaded_ContractID2 <> "" Then
      If GlobalCore.Host.MarketData.Exchanges.Contains(msLoaded_ExchangeID2) Then
        Dim loExch As Exchange = GlobalCore.Host.MarketData.Exchanges(msLoaded_ExchangeID2)
        If loExch.Contracts.Contains(msLoaded_ContractID2) Then
          Dim loCtrt As Contract = loExch.Contracts(msLoaded_ContractID2)

          If msLoaded_MarketID2 <> "" Then
            If loCtrt.Markets.Contains(msLoaded_MarketID2) Then
              Dim loMarket As Market = loCtrt.Markets(msLoaded_MarketID2)

              Chart.LoadSecondary(loMarket)
            End If

          Else
            Chart.LoadSecondary(loCtrt)
          End If
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' The chart and header stay hidden, with layout suspended, while settings load and the position
  ''' is created; they are made visible again even if setup throws.
  ''' </summary>
  Protected Overrides Sub OnLoad(ByVal e As EventArgs)
    MyBase.OnLoad(e)
    Me.SuspendLayout()

    Chart.Visible = False

    pnlHeader.Visible = False

    Try

      Me.KeyPreview = True

      Me.Text = ResourceManager.GetResourceString(Me.GetType(), "Loading", ResourceStringFormatType.Ellipsis)

      Call LoadSettings(Me.StartupParams.Settings)

      moContractPosition = New ContractPosition
      If Me.StartupParams.Contract IsNot Nothing Then
        ' A startup contract takes priority over saved IDs. The third argument is False for spread
        ' contracts and True for the rest, the same rule OnWindowInfoChanged applies.
        moContractPosition.Init(Me.StartupParams.Contract, Me.StartupParams.MarketID, Not (StartupParams.Contract.ContractType = ContractType.Spread))

      Else
        moContractPosition.Init(msLoaded_ExchangeID, msLoaded_ContractID, msLoaded_MarketID, msLoaded_MarketDetail, "", False, "")

      End If


      If GlobalCore IsNot Nothing Then
        ' The host event holds a reference to this form through the handler until OnClosed removes
        ' it, so the two calls must stay paired.
        AddHandler GlobalCore.Host.LoginSuccess, AddressOf OnHostLoginSuccess
      End If

    Catch ex As Exception
      Trace.WriteLine("frmChart::Display Error: " & ex.ToString, "Error")

    End Try


    Chart.Visible = True
    pnlHeader.Visible = True

    Me.ResumeLayout(False)

    If GlobalCore IsNot Nothing Then
      ' The form is reported as loaded only after layout has resumed and the controls are visible.
      GlobalCore.Forms.FormLoaded(Me)
    End If

  End Sub

  Protected Overrides Sub OnClosed(ByVal e As EventArgs)

    MyBase.OnClosed(e)

    If GlobalCore IsNot Nothing Then
      RemoveHandler GlobalCore.Host.LoginSuccess, AddressOf OnHostLoginSuccess
    End If

  End Sub

  ''' <summary>
  ''' The Display flag is tested as a bit within SettingType. A new tab font keeps the toolbar's
  ''' font family but takes its size and style from the shared tab display style.
  ''' </summary>
  Protected Overrides Sub OnCoreSettingsChanged(SettingType As Settings.DefaultSettings.SettingType)
    MyBase.OnCoreSettingsChanged(SettingType)

    If (SettingType And Settings.DefaultSettings.SettingType.Display) = Settings.DefaultSettings.SettingType.Display Then

      CT.TabFont = New Font(CT.Font.FontFamily, CSng(Settings.SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontSize), Settings.SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontStyle)
      ThemeController.ApplyThemeToTip(ttTips)

    End If
  End Sub

  ''' <summary>
  ''' Accepts a market only when sharing is enabled, the sender is another window, the groups match
  ''' through EqualsAndNotEmpty, receiving is allowed, and the info actually carries a market. The
  ''' position is then re-initialised with that market's contract and ID.
  ''' </summary>
  Protected Overrides Sub OnWindowInfoChanged(sender As Object, e As WindowInfoShareEventArgs)
    Call MyBase.OnWindowInfoChanged(sender, e)

    If moWindowInfoShareConfig.Enabled Then
      'ok, so we'll get as much as we can, dependent on the Screen Type
      If sender IsNot Me Then
        If moWindowInfoShareConfig.Group.EqualsAndNotEmpty(e.Config.Group) Then
          If moWindowInfoShareConfig.AllowsRecieveMarketInfo Then
            If e.Info IsNot Nothing AndAlso e.Info.Market IsNot Nothing Then
              moContractPosition.Init(e.Info.Market.Contract, e.Info.Market.MarketID, Not (e.Info.Market.Contract.ContractType = ContractType.Spread))

            End If
          End If
        End If
      End If
    End If
  End Sub


  ''' <summary>
  ''' Returns the contract's title bar style only when it sets at least one of the back, font or
  ''' border colours. Otherwise it returns False and the default title bar is kept.
  ''' </summary>
  Public Overrides Function CustomTitleBarStyle(ByRef style As StyleTitlebar) As Boolean

    If moContractPosition.IsReady Then
      Dim loTitleBar As StyleTitlebar = moContractPosition.Contract.Config.TitlebarStyle
      If Not loTitleBar.BackColor.IsEmpty OrElse Not loTitleBar.FontColor.IsEmpty OrElse Not loTitleBar.BorderColor.IsEmpty Then
        style = moContractPosition.Contract.Config.TitlebarStyle
        Return True
      End If
    End If

    Return False

  End Function

  ''' <summary>
  ''' Returns Nothing until OnLoad has created the position; the same holds for GetAccount below.
  ''' </summary>
  Protected Overrides Function GetContract() As Contract
    If moContractPosition IsNot Nothing Then
      Return moContractPosition.Contract
    Else
      Return Nothing
    End If
  End Function
  Protected Overrides Function GetAccount() As Account
    If moContractPosition IsNot Nothing Then
      Return moContractPosition.Account
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Hot-key orders use the chart's trading-enabled flag and order volume. No config is returned
  ''' while the position has no Position.
  ''' </summary>
  Protected Overrides Function GetOrderSubmitConfig() As HotKeyController.OrderSubmitConfig
    If moContractPosition IsNot Nothing AndAlso moContractPosition.Position IsNot Nothing Then
      Return New HotKeyController.OrderSubmitConfig(Me.Chart.ChartControl.TradingEnabled, moContractPosition.Position, Me.Chart.OrderVolume, PriceType.Unknown, OrderLink.None, False, False, False)

    Else
      Return Nothing

    End If

  End Function

  ''' <summary>
  ''' Ctrl+X toggles crosshairs across charts, Ctrl+D clears drawing tools and Ctrl+S clears
  ''' studies.
  ''' </summary>
  Protected Overrides Function OnControlAndKey(peKeys As Keys) As Boolean
    Select Case peKeys
      Case Keys.X
        Me.Chart.ToggleGlobalCrosshairs()

      Case Keys.D
        Me.Chart.ClearDrawingTools()

      Case Keys.S
        Me.Chart.ClearStudies()

    End Select
  End Function

  ''' <summary>
  ''' Space reloads the chart, and R toggles trading. T flips the alert mode that
  ''' ChartControl_OrderSubmit checks before sending orders.
  ''' </summary>
  Protected Overrides Function OnKey(peKeys As Keys) As Boolean
    Select Case peKeys
      Case Keys.Space
        Me.Chart.ReloadChart()

      Case Keys.X
        Me.Chart.ToggleCrosshairs()

      Case Keys.R
        Me.Chart.ToggleTrading()

      Case Keys.T
        Me.Chart.ToggleAlertSubmit()

      Case Keys.O
        Me.Chart.ToggleOrderDisplay()

      Case Keys.I
        Me.Chart.ToggleSummaries()

      Case Keys.K
        Me.Chart.ToggleAllScales()
      Case Keys.P
        Me.Chart.TogglePriceValueScales()
      Case Keys.L
        Me.Chart.ToggleTimeScale()

      Case Keys.J

      Case Keys.M

      Case Keys.N

      Case Keys.Q

      Case Keys.S

    End Select
  End Function


End Class
