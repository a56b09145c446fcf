Imports DALLEDEX.T4Controls.MarketLadder

Namespace ContractWindow
    ''' <summary>
    ''' The contract (trading) window: the account position on top, the price ladder (T4Controls) in the
    ''' middle and the volume pad with its order types and bars at the bottom. A click on a bid or
    ''' offer cell sends a limit order at that price (a stop or stop-limit when the pad's order type
    ''' says so; a leg of the pad's OCO batch while its OCO link is on) for the pad's left (left
    ''' button) or right (right button) volume through APIPlus's OrderSubmit; the pad's Pull, Flatten
    ''' and Reverse act on the window's position. With its Trading settings' "Trading Enabled" and
    ''' "Contract Ticket" on, the contract ticket stands beside the ladder and its buttons and working
    ''' grids send, revise and pull the window's orders; its Properties (a right click on the position
    ''' panel) show the Trading and Ticket settings, kept with the window.
    ''' </summary>
    Public Class frmContract

        Private WithEvents moPosition As ContractPosition
        Private WithEvents ctTicket As ContractTicket
        Private ReadOnly moTradingConfig As New Config.TradingConfig
        Private ReadOnly moTicketConfig As New Config.TicketConfig

        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub

        Public Sub New(ByVal poParams As WindowStartupParams)
            Me.New(poParams, T4ClientWindow.Contract)
        End Sub

        Protected Sub New(ByVal poParams As WindowStartupParams, ByVal peWindow As T4ClientWindow)
            MyBase.New(poParams, peWindow, IcoResource.AddContract)
            InitializeComponent()
            Me.Text = ResourceManager.GetResourceString(Me.GetType(), "Contract")
            CombineText = True
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
            MyBase.OnLoad(e)
            SuspendLayout()
            Try
                LoadSettings(StartupParams.Settings)
                If StartupParams.VolumeOverride.HasValue Then vbPad.LeftVolume = StartupParams.VolumeOverride.Value

                moPosition = New ContractPosition()
                vbPad.Init(moPosition)
                apPosition.Init(moPosition)
                ApplyTradingConfig(False)
                moPosition.DepthSubscribe(DepthLevels.All)
                If StartupParams.Contract IsNot Nothing Then
                    moPosition.Init(StartupParams.Contract.ExchangeID, StartupParams.Contract.ContractID, StartupParams.MarketID, "",
                                    StartupParams.AccountID, True, StartupParams.ExpiryMonth)
                ElseIf GetAttribute(StartupParams.Settings, "ContractID") <> "" Then
                    ' A window the workspace brings back: the market SaveSettings kept.
                    moPosition.Init(GetAttribute(StartupParams.Settings, "ExchangeID"), GetAttribute(StartupParams.Settings, "ContractID"),
                                    GetAttribute(StartupParams.Settings, "MarketID"), "", StartupParams.AccountID, True, "")
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            ResumeLayout(False)

            If GlobalCore IsNot Nothing Then GlobalCore.Forms.FormLoaded(Me)
        End Sub

        Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
            ladMarket.SetMarket(Nothing)
            If ctTicket IsNot Nothing Then ctTicket.Init(Nothing)
            If moPosition IsNot Nothing Then moPosition.Dispose()
            moPosition = Nothing
            MyBase.OnFormClosed(e)
        End Sub

        ''' <summary>
        ''' The window is never narrower than the volume pad's minimum width: the pad sizes itself up
        ''' to it, and a docked pad narrower than that would keep resizing against the window. A width
        ''' the X server gives past MinimumSize (no window manager holds a drag to it) is taken back.
        ''' </summary>
        Protected Overrides Sub OnLayout(ByVal levent As LayoutEventArgs)
            If vbPad IsNot Nothing AndAlso Not IsDisposed Then
                Dim liMinWidth As Integer = vbPad.MinWidth() + (Width - ClientSize.Width)
                If MinimumSize.Width <> liMinWidth AndAlso liMinWidth > 0 Then MinimumSize = New Size(liMinWidth, MinimumSize.Height)
                If ClientSize.Width < vbPad.MinWidth() AndAlso WindowState <> FormWindowState.Minimized Then ClientSize = New Size(vbPad.MinWidth(), ClientSize.Height)
            End If
            MyBase.OnLayout(levent)
        End Sub

        ''' <summary>The market the window trades (Nothing until the contract's markets are loaded).</summary>
        Public ReadOnly Property Market As APIPlus.Market
            Get
                If moPosition Is Nothing Then Return Nothing
                Return moPosition.Market
            End Get
        End Property

        Protected Overrides Function GetContract() As APIPlus.Contract
            If moPosition Is Nothing Then Return Nothing
            Return moPosition.Contract
        End Function

        Protected Overrides Function GetAccount() As APIPlus.Account
            If moPosition Is Nothing Then Return Nothing
            Return moPosition.Account
        End Function

        ''' <summary>
        ''' A DDE command for a market: the window trading that market takes it and comes to the
        ''' front; other windows leave it.
        ''' </summary>
        Public Function DDECommandForMarket(ByVal poMarket As APIPlus.Market, ByVal psItem As String) As Boolean
            If poMarket Is Nothing OrElse Market Is Nothing OrElse Market.MarketID <> poMarket.MarketID Then Return False
            ActivateWindow(True)
            Return True
        End Function

#Region " Position "

        Private Sub moPosition_MarketChanged(ByVal poCenterPrice As Price?) Handles moPosition.MarketChanged
            GUIInvoke(Me, New MethodInvoker(AddressOf ShowMarket), Nothing, False)
        End Sub

        Private Sub moPosition_Loaded() Handles moPosition.Loaded, moPosition.AccountChanged, moPosition.WorkingRefresh, moPosition.WorkingUpdate
            moPosition_MarketChanged(Nothing)
        End Sub

        Private Sub ShowMarket()
            If moPosition Is Nothing Then Return
            ladMarket.SetMarket(moPosition.Market)
            ladMarket.SetWorkingOrders(moPosition.WorkingOrders)
            If moPosition.Market IsNot Nothing Then Me.CustomText = moPosition.Market.Display.Description(True)
        End Sub

#End Region

#Region " Click trading "

        Private Sub ladMarket_OrderRequest(ByVal sender As Object, ByVal e As LadderOrderRequestEventArgs) Handles ladMarket.OrderRequest
            Try
                If moPosition Is Nothing OrElse moPosition.Account Is Nothing OrElse e.Market Is Nothing Then Return
                If vbPad.bcbAlert.Checked Then
                    ' With the pad's Alert on, the click sets a market alert at the price (its form) instead of an order.
                    Dim loAlertForm As New Automation.frmMarketAlert(New Automation.SubmitMarketAlertEventArgs(e.Market, e.Price, e.ColumnType, e.Button))
                    loAlertForm.Show()
                    Return
                End If
                Dim liVolume As Integer = If(e.Button = MouseButtons.Right, vbPad.RightVolume, vbPad.LeftVolume)
                If liVolume <= 0 Then Return

                Dim leTime As TimeType = If(vbPad.IsGTC, TimeType.GoodTillCancel, TimeType.Day)
                ' The pad's Market is plain click trading (no order type picked): a limit at the clicked price.
                Dim lePriceType As PriceType = PriceType.Limit
                Dim loLimit As Price? = e.Price
                Dim loStop As Price? = Nothing
                Select Case vbPad.PriceType
                    Case PriceType.StopMarket
                        lePriceType = PriceType.StopMarket
                        loLimit = Nothing
                        loStop = e.Price
                    Case PriceType.StopLimit
                        ' The stop at the clicked price, the limit the pad's distance beyond it.
                        lePriceType = PriceType.StopLimit
                        loStop = e.Price
                        Dim loDistance As Price? = vbPad.StopLimitDistance
                        If loDistance.HasValue Then
                            loLimit = New Price(If(e.BuySell = BuySell.Buy, e.Price.Value + loDistance.Value.Value, e.Price.Value - loDistance.Value.Value))
                        End If
                End Select

                If vbPad.Orderlink = OrderLink.OrderCancelsOrder Then
                    ' With the OCO link on, the click adds a leg to the pad's OCO batch (sent from its bar).
                    vbPad.OCOBar.AddOrder(e.BuySell, lePriceType, leTime, loLimit, loStop)
                    Return
                End If

                Dim loSubmit As APIPlus.OrderSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.Screen, OrderSourceMethod.MouseClick)
                loSubmit.Add(moPosition.Account, e.Market, e.BuySell, lePriceType, leTime, liVolume, loLimit, loStop,
                             OpenClose.IsNotApplicable, "", Nothing, vbPad.Activation, GlobalCore.IsPrimaryUser,
                             If(vbPad.IsMaxShow, vbPad.MaxShow, 0))
                If vbPad.Orderlink = OrderLink.AutoOCO Then AddAutoOCOExits(loSubmit, e, leTime)
                GlobalCore.SubmitOrder(Me, loSubmit)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' The pad's Auto OCO: the clicked order is the trigger, and a held limit (profit) and a held
        ''' stop (loss) of the other side follow its fill. As APIPlus carries them (OrderLink.AutoOCO, the
        ''' held orders of zero volume), their prices are the pad's distances from the fill price:
        ''' above it for the limit after a buy, below it for the stop.
        ''' </summary>
        Private Sub AddAutoOCOExits(ByVal poSubmit As APIPlus.OrderSubmit, ByVal e As LadderOrderRequestEventArgs, ByVal peTime As TimeType)
            Dim liSide As Integer = If(e.BuySell = BuySell.Buy, 1, -1)
            Dim leExit As BuySell = If(e.BuySell = BuySell.Buy, BuySell.Sell, BuySell.Buy)
            poSubmit.OrderLink = OrderLink.AutoOCO
            poSubmit.Add(moPosition.Account, e.Market, leExit, PriceType.Limit, peTime, 0, liSide * vbPad.AOCOLimitDistance.GetValueOrDefault(),
                         poActivation:=New Activation(e.Market, ActivationType.Hold))
            poSubmit.Add(moPosition.Account, e.Market, leExit, PriceType.StopMarket, peTime, 0, poStopPrice:=-liSide * vbPad.AOCOStopDistance.GetValueOrDefault(),
                         poTrailPrice:=vbPad.AOCOTrailDistance, poActivation:=New Activation(e.Market, ActivationType.Hold))
        End Sub

        Private Sub vbPad_PullOrders() Handles vbPad.PullOrders
            If moPosition Is Nothing OrElse moPosition.Position Is Nothing Then Return
            GlobalCore.PullOrders(Me, moPosition.Position, Nothing, BuySell.Undefined, "")
        End Sub

        Private Sub vbPad_FlattenPosition() Handles vbPad.FlattenPosition
            SubmitNetMarketOrder(1)
        End Sub

        Private Sub vbPad_ReversePosition() Handles vbPad.ReversePosition
            SubmitNetMarketOrder(2)
        End Sub

        ''' <summary>A market order against the net position, piTimes its size (1 flattens, 2 reverses).</summary>
        Private Sub SubmitNetMarketOrder(ByVal piTimes As Integer)
            Try
                If moPosition Is Nothing OrElse moPosition.Position Is Nothing OrElse moPosition.Market Is Nothing Then Return
                Dim liNet As Integer = moPosition.Position.Net
                If liNet = 0 Then Return
                Dim loSubmit As APIPlus.OrderSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.Screen, OrderSourceMethod.MouseClick)
                loSubmit.Add(moPosition.Account, moPosition.Market, If(liNet > 0, BuySell.Sell, BuySell.Buy), PriceType.Market, TimeType.Day,
                             Math.Abs(liNet) * piTimes, Nothing, Nothing, OpenClose.IsNotApplicable, "", Nothing, Nothing, GlobalCore.IsPrimaryUser)
                GlobalCore.SubmitOrder(Me, loSubmit, Nothing, True)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

#Region " Contract ticket "

        ''' <summary>
        ''' Shows the ticket, bound to the window's position, while trading and the ticket are on
        ''' (docked beside the ladder, between the position panel and the pad), and removes it
        ''' otherwise; the ticket takes the Ticket settings. pbResize: the window widens or narrows
        ''' by the ticket (a switch in the Properties; a restored window has its width already).
        ''' </summary>
        Private Sub ApplyTradingConfig(ByVal pbResize As Boolean)
            If moTradingConfig.TradingEnabled AndAlso moTradingConfig.ContractTicketEnabled Then
                If ctTicket Is Nothing Then
                    ctTicket = New ContractTicket With {.Name = "ctTicket", .Dock = DockStyle.Right}
                    Controls.Add(ctTicket)
                    Controls.SetChildIndex(ctTicket, Controls.GetChildIndex(ladMarket) + 1)
                    If pbResize Then
                        ' Wider by the ticket, and tall enough for its sell and buy halves (docked top and bottom) to meet.
                        ClientSize = New Size(ClientSize.Width + ctTicket.Width, ClientSize.Height)
                        PerformLayout()
                        Height += Math.Max(0, ctTicket.pnlSell.Height + ctTicket.pnlBuy.Height - ctTicket.Height)
                    End If
                    ctTicket.Init(moPosition)
                End If
                ctTicket.ApplyConfig(moTicketConfig)
            ElseIf ctTicket IsNot Nothing Then
                ' The ticket disposes the position it holds: it lets the window's go first. The window
                ' narrows by its client width (its border can measure otherwise after a resize under Mono).
                ctTicket.Init(Nothing)
                Dim liWidth As Integer = ctTicket.Width
                ctTicket.Dispose()
                ctTicket = Nothing
                If pbResize Then ClientSize = New Size(ClientSize.Width - liWidth, ClientSize.Height)
            End If
        End Sub

        Private Sub mnuProperties_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuProperties.Click
            DisplayProperties(Sub(a) ApplyTradingConfig(True), Cursor.Position, CType(Nothing, PerfGrid), moTradingConfig, moTicketConfig)
        End Sub

        ''' <summary>
        ''' A ticket button: a limit at its price for its volume, or for the pad's volume of the mouse
        ''' button where the ticket gives none (Buy / Sell, Hit / Join); no volume, no order.
        ''' </summary>
        Private Sub ctTicket_SubmitOrder(ByVal penBuySell As BuySell, ByVal poPrice As Price?, ByVal penButton As MouseButtons, ByVal piVolume As Integer) Handles ctTicket.SubmitOrder
            Try
                If piVolume = 0 Then piVolume = If(penButton = MouseButtons.Right, vbPad.RightVolume, vbPad.LeftVolume)
                If moPosition Is Nothing OrElse moPosition.Account Is Nothing OrElse moPosition.Market Is Nothing OrElse Not poPrice.HasValue OrElse piVolume <= 0 Then Return
                Dim loSubmit As APIPlus.OrderSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.Screen, OrderSourceMethod.MouseClick)
                loSubmit.Add(moPosition.Account, moPosition.Market, penBuySell, PriceType.Limit, If(vbPad.IsGTC, TimeType.GoodTillCancel, TimeType.Day), piVolume, poPrice, Nothing,
                             OpenClose.IsNotApplicable, "", Nothing, vbPad.Activation, GlobalCore.IsPrimaryUser, If(vbPad.IsMaxShow, vbPad.MaxShow, 0))
                GlobalCore.SubmitOrder(Me, loSubmit)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub ctTicket_PullAllOrders(ByVal penBuySell As BuySell, ByVal penButton As MouseButtons) Handles ctTicket.PullAllOrders
            If moPosition Is Nothing OrElse moPosition.Position Is Nothing Then Return
            GlobalCore.PullOrders(Me, moPosition.Position, Nothing, penBuySell, "")
        End Sub

        ''' <summary>
        ''' An order clicked in the ticket's working grid: the left button revises it at the side's
        ''' picker (the ticket's Revise), the right button pulls it.
        ''' </summary>
        Private Sub ctTicket_WorkingOrder(ByVal psUniqueID As String, ByVal penButton As MouseButtons, ByVal poPriceScrRect As Rectangle) Handles ctTicket.WorkingOrder
            If moPosition Is Nothing OrElse moPosition.Position Is Nothing Then Return
            Dim loOrder As APIPlus.Order = moPosition.Position.Orders(psUniqueID)
            If loOrder Is Nothing OrElse Not loOrder.IsWorking Then Return
            If penButton = MouseButtons.Right Then
                Dim loRevise As APIPlus.OrderRevise = GlobalCore.Host.AccountData.OrderRevise()
                loRevise.Add(loOrder)
                GlobalCore.PullOrders(Me, loRevise, "")
            Else
                ctTicket.BeginRevise(loOrder)
            End If
        End Sub

        ''' <summary>
        ''' A click in the working grid below its orders: the left button opens the side's working
        ''' orders in the revise ticket, the right button pulls them.
        ''' </summary>
        Private Sub ctTicket_WorkingOrders(ByVal penBuySell As BuySell, ByVal poPrice As Price?, ByVal penButton As MouseButtons) Handles ctTicket.WorkingOrders
            If penButton = MouseButtons.Right Then
                ctTicket_PullAllOrders(penBuySell, penButton)
            ElseIf moPosition IsNot Nothing AndAlso moPosition.Position IsNot Nothing Then
                Dim loRevise As APIPlus.OrderRevise = GlobalCore.WorkingOrders(moPosition.Position, Nothing, penBuySell)
                If loRevise.Count > 0 Then GlobalCore.ReviseOrderDialog(loRevise)
            End If
        End Sub

#End Region

#Region " Settings "

        Public Overrides Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False)
            MyBase.SaveSettings(poNode, pblnMinimum)
            If poNode Is Nothing Then Return
            If moPosition IsNot Nothing AndAlso moPosition.Market IsNot Nothing Then
                SaveAttribute(poNode, "ExchangeID", moPosition.ExchangeID)
                SaveAttribute(poNode, "ContractID", moPosition.ContractID)
                SaveAttribute(poNode, "MarketID", moPosition.MarketID)
            End If
            vbPad.SaveSettings(poNode, pblnMinimum)
            apPosition.SaveSettings(poNode, pblnMinimum)
            SaveConfigSettings(moTradingConfig, poNode)
            SaveConfigSettings(moTicketConfig, poNode)
        End Sub

        Public Overrides Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing)
            MyBase.LoadSettings(poNode)
            Try
                vbPad.LoadSettings(poNode)
                apPosition.LoadSettings(poNode)
                RestoreConfigSettings(moTradingConfig, poNode)
                RestoreConfigSettings(moTicketConfig, poNode)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

    End Class
End Namespace
