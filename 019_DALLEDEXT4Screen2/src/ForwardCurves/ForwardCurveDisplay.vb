' A user control that shows the forward curve of one contract as a grid, driven by
' ForwardCurveGridController, plus an outright price chart and a spread price chart, under a
' toolbar with an order-volume picker and a start-market tab picker. The full constructor wires
' the controller and both charts to the same contract, CurveLink and ContractSettings. After that,
' controller events rebuild the tabs and the title image, and a tab selection goes through
' RefreshDisplay to rebuild the grid and charts from that market's expiry. Left clicks on best
' bid/offer cells build and send limit orders. Context menus open related windows or create, edit
' and snapshot spreader strategies keyed "SM_" plus a market identifier. Theme and font changes
' arrive through OnCoreSettingsChanged, settings persist to XML through ISettings, and the public
' events let the hosting container handle settings, contract picking, closing and dragging.
Imports System.Windows.Forms
Imports System.Drawing
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Spreader
Imports DALLEDEX.T4Controls.Controls
Imports DALLEDEX.T4Controls.ForwardCurves
Imports DALLEDEX.T4Screen2.Settings
Imports DALLEDEX.T4Grid.Configuration

Namespace ForwardCurves
''' <summary>
''' Inherits ctlCoreBase so that core setting and account changes reach this control through the
''' overridden OnCoreSettingsChanged and OnCoreAccountChanged. Implements ISettings so the host can
''' save and restore it.
''' </summary>
Public Class ForwardCurveDisplay
    Inherits ctlCoreBase
    Implements APIPlus.ISettings
#Region " Member Variables "

    ''' <summary>
    ''' Passed to ConfigUtil whenever ContractSettings is saved or restored. Only the full
    ''' constructor sets it.
    ''' </summary>
    Private ReadOnly ConfigContext As ConfigContext
    ''' <summary>
    ''' Shared forward-curve link. Its Settings carry TableDisplay, ChartDisplay and DisplayTheme,
    ''' which RefreshDisplay and OnCoreSettingsChanged read. The same instance is handed to the grid
    ''' controller and both charts, so they all see one settings object.
    ''' </summary>
    Private moCurveLink As CurveLink

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Set only by the full constructor. OnCoreAccountChanged passes it back to the grid controller
    ''' to redisplay the contract for the new account.
    ''' </summary>
    Public ReadOnly Property Contract As Contract

    ''' <summary>
    ''' Per-contract settings object, shared by reference with the grid controller and both charts.
    ''' SaveSettings and LoadSettings serialize it.
    ''' </summary>
    Public ReadOnly Property ContractSettings As ForwardCurveContractSettings

#End Region

#Region " Controllers "

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive its MarketsLoaded and
    ''' MarketModeUpdated events.
    ''' </summary>
    Private WithEvents moGridController As ForwardCurveGridController

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Designer path: only builds the components and a settings object named "Empty". Contract,
    ''' ConfigContext, the curve link and the grid controller all stay Nothing here.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        _ContractSettings = New ForwardCurveContractSettings("Empty")
    End Sub

    ''' <summary>
    ''' Builds a display for one contract. The link and settings are assigned before the controller
    ''' and charts are created, because those take them as constructor or display arguments.
    ''' </summary>
    Public Sub New(ByVal poContract As Contract, ByVal poLink As CurveLink, ByVal poConfigContext As ConfigContext)
        MyBase.New()
        InitializeComponent()
        ' Layout stays suspended while many toolbar properties change, and is resumed without an
        ' immediate layout pass at the end.
        Me.SuspendLayout()

        Me.ConfigContext = poConfigContext
        _Contract = poContract
        ' The settings object is named after the contract's long description, the same text shown
        ' in the title label.
        _ContractSettings = New ForwardCurveContractSettings(poContract.Display.Description(True))

        ' The picker holds the order quantity that Grid_MouseUp converts with CInt, so the allowed
        ' range is 0 to 99999 lots.
        VolumeToolStripNumPicker.NumPicker.AutoSize = False
        VolumeToolStripNumPicker.NumPicker.TextAlign = HorizontalAlignment.Right
        VolumeToolStripNumPicker.NumPicker.Maximum = 99999
        VolumeToolStripNumPicker.NumPicker.Minimum = 0

        SettingToolStripButton.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Properties")
        SettingToolStripButton.AutoToolTip = True
        AddContractToolStripButton.AutoToolTip = False
        AddContractToolStripButton.ImageResource = PngResource._1203
        ' The strip disables per-item tooltips, which is why only the settings button's
        ' AutoToolTip is set and its text comes from the localized "Properties" resource.
        CurveToolStrip.Renderer = DALLEDEX.APIPlus.StandardRenderer.DefaultRenderer()
        CurveToolStrip.ShowItemToolTips = False
        SettingToolStripButton.ImageResource = PngResource._37
        ' A starting width only. UpdateToolSizes later replaces it with the strip's preferred
        ' width.
        CurveToolStrip.Width = 206
        ' Must be set before the controller is created and before OnCoreSettingsChanged runs,
        ' since both read moCurveLink.
        moCurveLink = poLink

        ContractTitleLabel.Text = poContract.Display.Description(True)

        ' The controller draws into CurveGrid and receives the same link and settings as the
        ' charts, so grid and charts stay consistent.
        moGridController = New ForwardCurveGridController(CurveGrid, moCurveLink, ContractSettings)
        ' The current account is passed as well. OnCoreAccountChanged repeats this call when the
        ' account changes.
        moGridController.DisplayContract(poContract, GlobalCore.Account)
        ' The outright chart plots outrights only. The spread chart plots spreads (calendar spreads
        ' come as CalendarSpread) and butterflies.
        OutrightsPriceChart.DisplayContract(poContract, New StrategyType() {StrategyType.Outright}, moCurveLink, ContractSettings)
        SpreadsPriceChart.DisplayContract(poContract, New StrategyType() {StrategyType.CalendarSpread, StrategyType.Spread, StrategyType.Butterflies}, moCurveLink, ContractSettings)

        ' Runs a full settings pass with every flag set to apply theme colours and fonts to the
        ' fresh controls. An exception is only traced, so the control is still constructed.
        Try
            OnCoreSettingsChanged(DefaultSettings.SettingType.All) 'For theming
        Catch ex As Exception
            Tracing.ErrorTrace("ForwardCurveDisplay.New(), Error: {0}", ex)
        End Try

        Me.ResumeLayout(False)

    End Sub

#End Region

#Region " Public Events "

    ''' <summary>
    ''' Carries a screen point just below the settings button so the host can place its settings
    ''' popup there.
    ''' </summary>
    Public Event DisplaySettings(ByVal poLocation As Point)
    Public Event DisplayContractPicker()
    ''' <summary>
    ''' Raised by the close button with this display, so the host decides how to remove it.
    ''' </summary>
    Public Event CloseCurve(poDisplay As ForwardCurveDisplay)
    ''' <summary>
    ''' Raised on mouse down on the title label with the cursor's screen position, letting the host
    ''' start moving this display.
    ''' </summary>
    Public Event BeginDragDisplay(poDisplay As ForwardCurveDisplay, poStartPoint As Point)

#End Region

#Region " Public Methods "
    ''' <summary>
    ''' Applies theme and font changes when the Display flag is present, then always refreshes the
    ''' grid and charts in Finally, even if a step fails part way.
    ''' </summary>
    Protected Overrides Sub OnCoreSettingsChanged(SettingType As DefaultSettings.SettingType)
        MyBase.OnCoreSettingsChanged(SettingType)

        ' A flag test: a value such as All, which includes the Display bit, passes. A value
        ' carrying only other bits skips the whole block.
        If (SettingType And DefaultSettings.SettingType.Display) = DefaultSettings.SettingType.Display Then
            Try
                ' Only when the stored theme differs from the active one are the link's settings
                ' switched and their defaults reset through a filter for that theme. Repeated
                ' calls under one theme leave user values alone.
                If moCurveLink.Settings.DisplayTheme <> Theme.Instance.Config.ThemeName Then
                    moCurveLink.Settings.DisplayTheme = Theme.Instance.Config.ThemeName
                    ConfigUtil.ResetConfigDefaults(moCurveLink.Settings, New DisplayThemeDefaultValueFilter(Theme.Instance.Config.ThemeName))
                End If

                CurveGrid.GridAppWorkspace = Theme.Instance.Styles.GridAppWorkspace.BackColor
                CurveGrid.BackColor = Theme.Instance.Styles.GridAppWorkspace.BackColor
                ' Grid font size comes from the shared grid display style, while the family stays
                ' the grid's current one.
                CurveGrid.Font = New System.Drawing.Font(CurveGrid.Font.FontFamily, CSng(SharedSettingsHost.Instance.DisplaySettings.Styles.GridDisplay.FontSize))

                ' The matrix is rebuilt before the tabs are refilled, because
                ' UpdateTabPickerMarkets reads the controller's outright markets.
                moGridController.RebuildMatrix()
                UpdateTabPickerMarkets()

                ' One tab-style font is shared by the title, the tab picker, the tool strip and
                ' the volume box, so UpdateToolSizes measures them all against the same height.
                Dim loFont = New Font(Me.Font.FontFamily, CSng(SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontSize), SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontStyle)
                ContractTitleLabel.Font = loFont
                StartMarketTabPicker.Font = loFont

                CurveToolStrip.Font = loFont
                VolumeToolStripNumPicker.NumPicker.Font = loFont
                ContractTitleLabel.Image = GetMarketModeImage(moGridController.TopMarketMode)

                CurveTableLayoutPanel.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor

                ' Sizing runs after the fonts are assigned because it measures text in those
                ' fonts.
                UpdateToolSizes()
            Catch ex As Exception
                Tracing.ErrorTrace("frmForwardCurves.OnCoreSettingsChanged(), Error: {0}", ex)
            Finally
                ' Runs after either success or a traced failure, so the visible controls repaint
                ' with whatever styles were applied.
                CurveGrid.Refresh()
                OutrightsPriceChart.Refresh()
                SpreadChartsPanel.Invalidate
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Derives one row height from the title font and applies it to every toolbar element. It then
    ''' shrinks or grows the strip to its preferred width, so hidden buttons free their space.
    ''' </summary>
    Private Sub UpdateToolSizes()
        Using g = Me.CreateGraphics
            ' Measures a fixed sample string in the title font. Only its height is used, and it
            ' sets the height of the strip, the title panel and every tool.
            Dim tabDropdownSize = ToolStripBetterDropDownButton.GetPreferedDropDownTabSize(g, ContractTitleLabel.Font, "SampleForHeight", False)
            ' Measures the picker's current text in its own font, and only the width is used, so
            ' the picker fits its selected label.
            Dim tabToolSize = ToolStripBetterDropDownButton.GetPreferedDropDownTabSize(g, StartMarketTabPicker.Font, StartMarketTabPicker.Text, False)

            CurveToolStrip.MinimumSize = New Size(100, tabDropdownSize.Height)
            CurveToolStrip.Height = tabDropdownSize.Height
            Me.TitleAndToolsPanel.Height = tabDropdownSize.Height

            SettingToolStripButton.Height = tabDropdownSize.Height
            AddContractToolStripButton.Height = tabDropdownSize.Height
            VolumeToolStripNumPicker.NumPicker.Height = tabDropdownSize.Height
            VolumeToolStripNumPicker.Height = tabDropdownSize.Height
            StartMarketTabPicker.Height = tabDropdownSize.Height
            StartMarketTabPicker.Width = tabToolSize.Width
            ' Right-aligns the picker 5 pixels left of the close button. For example, with the
            ' close button at X 300 and a picker width of 80, the picker moves to X 215 and keeps
            ' its Y.
            StartMarketTabPicker.Location = New Point(CloseCurveButton.Location.X - 5 - StartMarketTabPicker.Width, StartMarketTabPicker.Location.Y)
            CloseCurveButton.Height = tabDropdownSize.Height

            ' Preferred size is asked within a 2000 by 800 bound, which leaves room for every
            ' visible item, so invisible items drop out of the width.
            Dim liWidth = CurveToolStrip.GetPreferredSize(New Size(2000, 800)).Width
            CurveToolStrip.Width = liWidth
        End Using
    End Sub

    ''' <summary>
    ''' Redraws the grid for the new account using the contract stored at construction.
    ''' </summary>
    Protected Overrides Sub OnCoreAccountChanged()
        MyBase.OnCoreAccountChanged()
        moGridController.DisplayContract(Contract, GlobalCore.Account)
    End Sub

    ''' <summary>
    ''' Host hook that re-runs the full settings pass once the control is loaded.
    ''' </summary>
    Public Sub InitializeOnLoad()

        OnCoreSettingsChanged(DefaultSettings.SettingType.All)

    End Sub

    ''' <summary>
    ''' Refills the tabs before refreshing, so RefreshDisplay reads the selected expiry from the
    ''' updated tab list.
    ''' </summary>
    Public Sub UpdateDisplayOnConfigChange()
        UpdateTabPickerMarkets()
        RefreshDisplay()
    End Sub

    ''' <summary>
    ''' Writes ContractSettings through ConfigUtil with this control's ConfigContext. It also writes
    ''' the volume box text as the "LVol" attribute, the key LoadSettings reads.
    ''' </summary>
    Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
        ConfigUtil.SaveConfigSettings(ContractSettings, poNode, pblnMinimum, True, ConfigContext, True)

        ' Stored as the raw text of the box, so the value restored is exactly what was typed or
        ' picked.
        SaveAttribute(poNode, "LVol", VolumeToolStripNumPicker.NumPicker.Text)
    End Sub

    ''' <summary>
    ''' Restores ContractSettings from the node, then the volume, then rebuilds the grid and charts
    ''' so the restored settings take effect.
    ''' </summary>
    Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
        ConfigUtil.RestoreConfigSettings(ContractSettings, poNode, True, ConfigContext)

        ' When the node has no "LVol" attribute the volume becomes "0".
        VolumeToolStripNumPicker.NumPicker.Text = GetAttribute(poNode, "LVol", "0")

        RefreshDisplay()
    End Sub

    ''' <summary>
    ''' Hides or shows the settings and add-contract buttons together, then re-sizes so the strip
    ''' width follows the visible items.
    ''' </summary>
    Public Sub HidePropertiesButton()
        SettingToolStripButton.Visible = False
        AddContractToolStripButton.Visible = False
        UpdateToolSizes()
    End Sub
    Public Sub ShowPropertiesButton()
        SettingToolStripButton.Visible = True
        AddContractToolStripButton.Visible = True
        UpdateToolSizes()
    End Sub

#End Region

#Region " Private Methods "

#Region " Grid Parts "

    ''' <summary>
    ''' Each time the controller finishes loading markets, the start-market tabs and title image are
    ''' rebuilt from its outright list.
    ''' </summary>
    Private Sub moGridController_MarketsLoaded(sender As Object, e As System.EventArgs) Handles moGridController.MarketsLoaded

        UpdateTabPickerMarkets()

    End Sub

    Private Sub moGridController_MarketModeUpdated(sender As Object, e As ForwardCurveGridController.MarketModeUpdatedEventArgs) Handles moGridController.MarketModeUpdated

        ' Posted to the UI thread instead of setting the label inside the event handler (the first
        ' mode can come before this control has its window).
        GUIInvoke(Me, New MethodInvoker(Sub() Me.ContractTitleLabel.Image = GetMarketModeImage(e.Mode)), Nothing, False)

    End Sub

    ''' <summary>
    ''' Hit information captured on mouse down. Grid_MouseUp compares it with the mouse-up hit and
    ''' clears it in its Finally block.
    ''' </summary>
    Private moMouseDownHitInfo As T4Controls.SpreadMatrix.MatrixHitInfo = Nothing
    ''' <summary>
    ''' Only records where the press happened. Any order is decided on mouse up, so a drag between
    ''' cells sends nothing.
    ''' </summary>
    Private Sub Grid_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles CurveGrid.MouseDown

        moMouseDownHitInfo = moGridController.GetHitInfo(e.X, e.Y)

    End Sub
    ''' <summary>
    ''' Turns a left click on a best bid/offer price or volume cell into a day limit order for the
    ''' quantity in the volume box. The order goes through a confirmation or through the order
    ''' dialog, depending on the trade confirmation setting.
    ''' </summary>
    Private Sub Grid_MouseUp(sender As Object, e As MouseEventArgs) Handles CurveGrid.MouseUp

        Dim loHitInfo = moGridController.GetHitInfo(e.X, e.Y)
        Try
            If loHitInfo IsNot Nothing AndAlso e.Button = MouseButtons.Left Then
                ' The press and release must hit the same row and column, and both must carry a
                ' market.
                If loHitInfo.Market IsNot Nothing AndAlso moMouseDownHitInfo.Market IsNot Nothing AndAlso _
                        loHitInfo.Row = moMouseDownHitInfo.Row AndAlso loHitInfo.Column = moMouseDownHitInfo.Column Then

                    Dim loCellBounds As Rectangle = Rectangle.Empty
                    If Not loHitInfo.GridCellBounds.IsEmpty Then
                        ' Cell bounds are converted from grid to screen coordinates for the
                        ' confirmation placement. An empty cell rectangle stays Rectangle.Empty.
                        loCellBounds = New Rectangle(CurveGrid.PointToScreen(loHitInfo.GridCellBounds.Location), loHitInfo.GridCellBounds.Size)
                    End If

                    Dim loStatus As OrderSendResult = 0

                    Dim liSide As BuySell = BuySell.None
                    Dim lnPrice As Price? = Nothing
                    ' An order batch from the spread matrix source. Lines are added to it below,
                    ' and the Finally block inspects its Count.
                    Dim loOrder = GlobalCore.Host.AccountData.OrderSubmit _
                        (OrderSource.SpreadMatrix, OrderSourceMethod.None)
                    Dim loDepth As MarketDepth = loHitInfo.Market.GetDepth
                    Try
                        ' The side comes from what was hit (a price joins that side, a volume takes it), and the price from the best
                        ' bid or best offer including implied prices. Any other hit type leaves
                        ' the side at None, so no order line is added.
                        Select Case loHitInfo.HitType
                            Case T4Controls.SpreadMatrix.MatrixHitType.BestBidPrice
                                liSide = BuySell.Buy
                                lnPrice = loDepth.BestBidWithImplied.Price
                            Case T4Controls.SpreadMatrix.MatrixHitType.BestBidVolume
                                liSide = BuySell.Sell
                                lnPrice = loDepth.BestBidWithImplied.Price
                            Case T4Controls.SpreadMatrix.MatrixHitType.BestOfferPrice
                                liSide = BuySell.Sell
                                lnPrice = loDepth.BestOfferWithImplied.Price
                            Case T4Controls.SpreadMatrix.MatrixHitType.BestOfferVolume
                                liSide = BuySell.Buy
                                lnPrice = loDepth.BestOfferWithImplied.Price
                        End Select

                        ' When the chosen side has no best price, the market's own default
                        ' bid/offer price is used instead.
                        If lnPrice Is Nothing Then lnPrice = loHitInfo.Market.DefaultPriceWithBidOffer

                        ' The text is converted with CInt. For example, "5" in the box with a
                        ' BestOfferPrice hit adds a sell of 5 at the best offer including
                        ' implieds.
                        If liSide <> BuySell.None Then loOrder.Add(GlobalCore.Account, loHitInfo.Market, liSide, PriceType.Limit, TimeType.Day, CInt(VolumeToolStripNumPicker.NumPicker.Text), lnPrice, Nothing, OpenClose.None, "", Nothing, Nothing, GlobalCore.IsPrimaryUser, 0, "", 0)
                    Finally
                        ' Runs even if building the line threw. A batch with no lines, such as a
                        ' hit on a non-price cell, submits nothing.
                        If loOrder.Count > 0 Then
                            ' Only the two confirmation-order modes send through SubmitOrder with
                            ' the on-screen cell bounds and grid font. The last argument is True
                            ' for sells. Every other mode opens the new-order dialog instead.
                            If GlobalCore.Settings.OrderEntrySettings.TradeConfirmations = TradeConfirm.ConfirmationOrder OrElse GlobalCore.Settings.OrderEntrySettings.TradeConfirmations = TradeConfirm.ConfirmationOrder_AutoHide Then
                                loStatus = GlobalCore.SubmitOrder(Me.ParentForm, loOrder, Nothing, loCellBounds, False, 3, CurveGrid.Font, TradeConfirm.Default, liSide = BuySell.Sell)
                            Else
                                GlobalCore.NewOrderDialog(loOrder, False)
                            End If
                        End If

                    End Try
                End If
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("frmSpreadMatrix.MouseUp(), Error: {0}", ex)
        Finally
            ' Cleared in every case so that a later mouse up without a matching press in this grid
            ' is not paired with a stale hit.
            moMouseDownHitInfo = Nothing
        End Try
    End Sub

#End Region

#Region " Tabs "

    ''' <summary>
    ''' Picking a start market rebuilds the grid and both charts from that market's expiry.
    ''' </summary>
    Private Sub StartMarketTabPicker_SelectedItemChanged(ByVal sender As Object, ByVal e As IndexPicker(Of Market).SelectedItemChangedEventArgs) Handles StartMarketTabPicker.SelectedItemChanged
        RefreshDisplay()
    End Sub

#End Region

    ''' <summary>
    ''' The add button only raises DisplayContractPicker. The host supplies the picker.
    ''' </summary>
    Private Sub tsbNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AddContractToolStripButton.Click
        RaiseEvent DisplayContractPicker()
    End Sub

    Private Sub CloseCurveButton_Click(sender As Object, e As EventArgs) Handles CloseCurveButton.Click
        RaiseEvent CloseCurve(Me)
    End Sub

    Private Sub lblContract_MouseDown(sender As Object, e As MouseEventArgs) Handles ContractTitleLabel.MouseDown
        RaiseEvent BeginDragDisplay(Me, Cursor.Position)
    End Sub

    ''' <summary>
    ''' Keeps each tool the same height as the strip whenever the strip resizes. Each assignment
    ''' happens only when the heights differ.
    ''' </summary>
    Private Sub tsToolStrip_SizeChanged(sender As Object, e As EventArgs) Handles CurveToolStrip.SizeChanged
        Dim liHeight = CurveToolStrip.Height

        If SettingToolStripButton.Height <> liHeight Then
            SettingToolStripButton.Height = liHeight
        End If

        If AddContractToolStripButton.Height <> CurveToolStrip.Height Then
            AddContractToolStripButton.Height = liHeight
        End If

        If VolumeToolStripNumPicker.Height <> liHeight Then
            VolumeToolStripNumPicker.NumPicker.Height = liHeight
            VolumeToolStripNumPicker.Height = liHeight
        End If



    End Sub

#Region " Context Menu "

    ''' <summary>
    ''' Rebuilds the grid menu for the cell under the cursor. With no market there, only the
    ''' Properties item is added.
    ''' </summary>
    Private Sub GridContextMenuStrip_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles GridContextMenuStrip.Opening
        Dim loLocation = CurveGrid.PointToClient(Cursor.Position)
        Dim loMarket = moGridController.GetMarketAtPoint(loLocation.X, loLocation.Y)
        PrepareContextMenu(sender, loLocation, loMarket)
    End Sub

    ''' <summary>
    ''' Uses the outright chart's hit test at the cursor. If the chart reports no hit, the menu
    ''' items are left as they are.
    ''' </summary>
    Private Sub Chart1ContextMenuStrip_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Chart1ContextMenuStrip.Opening
        Dim loLocation As Point = OutrightsPriceChart.PointToClient(Cursor.Position)
        Dim loInfo As Chart.HitInfo = OutrightsPriceChart.GetHitInfo(loLocation)
        If loInfo IsNot Nothing Then
            PrepareContextMenu(sender, loLocation, loInfo.Market)
        End If
    End Sub

    Private Sub Chart2ContextMenuStrip_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Chart2ContextMenuStrip.Opening
        Dim loLocation As Point = SpreadsPriceChart.PointToClient(Cursor.Position)
        Dim loInfo As Chart.HitInfo = SpreadsPriceChart.GetHitInfo(loLocation)
        If loInfo IsNot Nothing Then
            PrepareContextMenu(sender, loLocation, loInfo.Market)
        End If
    End Sub

    ''' <summary>
    ''' Clears and refills the menu each time it opens. Market-specific items carry the market in
    ''' Tag, and the handlers read it back with TryCast. The Properties entry is always added last.
    ''' </summary>
    Private Sub PrepareContextMenu(poContextMenu As ContextMenuStrip, poLocation As Point, poMarket As Market)
        poContextMenu.Items.Clear()

        If poMarket IsNot Nothing Then
            ' Every market item stores the market in Tag, which is how the shared click handlers
            ' know which market was clicked.
            poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Trade Contract"), Nothing, AddressOf TradeContract_ToolStripItem_Click).Tag = poMarket

            Dim loChartItem = poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Chart"), Nothing, AddressOf Chart_ToolStripItem_Click)
            loChartItem.Tag = poMarket
            GlobalCore.SetupChartMenuitem(loChartItem)


            Dim loMarketProfileItem = poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Market Profile"), Nothing, AddressOf MarketProfile_ToolStripItem_Click)
            loMarketProfileItem.Tag = poMarket
            GlobalCore.SetupMarketProfileMenuitem(loMarketProfileItem, "Market Profile")

            poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Market History"), Nothing, AddressOf MarketHistory_ToolStripItem_Click).Tag = poMarket

            ' Strategy and option items are skipped for future options and for exchanges whose
            ' description contains the checked text.
            If poMarket.ContractType <> ContractType.FutureOption AndAlso poMarket.Exchange.Description.ToLower.IndexOf("eurex") = -1 Then
                ' Custom strategies are offered for spreads (calendar ones too), butterflies, cracks,
                ' crushes, and outright futures only (an outright comes with StrategyType None, as CurveLink reads it).
                If poMarket.StrategyType = StrategyType.CalendarSpread Or
                        poMarket.StrategyType = StrategyType.Spread Or
                        poMarket.StrategyType = StrategyType.Butterflies Or
                        poMarket.StrategyType = StrategyType.Crack Or
                        poMarket.StrategyType = StrategyType.Crush Or
                        ((poMarket.StrategyType = StrategyType.Outright Or poMarket.StrategyType = StrategyType.None) And poMarket.ContractType = ContractType.Future) Then

                    ' Full strategy users see a trade entry first. Quote-only users see a quotes
                    ' entry in its place. Both labels fall through to the contract-window branch
                    ' of CustomStrategies_ToolStripItem_Click.
                    If GlobalCore.Host.UserData.InRoleStrategy Then
                        poContextMenu.Items.Add("-")
                        poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Trade Custom Strategies Contract"), Nothing, AddressOf CustomStrategies_ToolStripItem_Click).Tag = poMarket
                        poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Chart Custom Strategies"), Nothing, AddressOf CustomStrategies_ToolStripItem_Click).Tag = poMarket
                        Dim loMarketProfileCSItem = poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Market Profile Custom Strategies"), Nothing, AddressOf CustomStrategies_ToolStripItem_Click)
                        loMarketProfileCSItem.Tag = poMarket
                        GlobalCore.SetupMarketProfileMenuitem(loMarketProfileCSItem, "Market Profile Custom Strategies")

                        poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Market History Custom Strategies"), Nothing, AddressOf CustomStrategies_ToolStripItem_Click).Tag = poMarket
                        poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Quote Snapshot Custom Strategies"), Nothing, AddressOf CustomStrategies_QuoteSnapshot_Click).Tag = poMarket
                        poContextMenu.Items.Add("-")
                        poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Add to Custom Strategies"), Nothing, AddressOf CustomStrategiesAddStrategy_ToolStripItem_Click).Tag = poMarket
                        poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Add/Edit in Custom Strategies"), Nothing, AddressOf CustomStrategiesAddEditStrategy_ToolStripItem_Click).Tag = poMarket
                    ElseIf GlobalCore.Host.UserData.InRoleStrategyQuotes Then
                        poContextMenu.Items.Add("-")
                        poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Quotes Custom Strategies"), Nothing, AddressOf CustomStrategies_ToolStripItem_Click).Tag = poMarket
                        poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Chart Custom Strategies"), Nothing, AddressOf CustomStrategies_ToolStripItem_Click).Tag = poMarket
                        Dim loMarketProfileCSItem = poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Market Profile Custom Strategies"), Nothing, AddressOf CustomStrategies_ToolStripItem_Click)
                        loMarketProfileCSItem.Tag = poMarket
                        GlobalCore.SetupMarketProfileMenuitem(loMarketProfileCSItem, "Market Profile Custom Strategies")

                        poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Market History Custom Strategies"), Nothing, AddressOf CustomStrategies_ToolStripItem_Click).Tag = poMarket
                        poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Quote Snapshot Custom Strategies"), Nothing, AddressOf CustomStrategies_QuoteSnapshot_Click).Tag = poMarket
                        poContextMenu.Items.Add("-")
                        poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Add to Custom Strategies"), Nothing, AddressOf CustomStrategiesAddStrategy_ToolStripItem_Click).Tag = poMarket
                        poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Add/Edit in Custom Strategies"), Nothing, AddressOf CustomStrategiesAddEditStrategy_ToolStripItem_Click).Tag = poMarket
                    End If
                End If

                ' Options and mini options get both a strategy board and an option board entry.
                ' Warrants get one entry labelled "Option Board" that opens the strategy board
                ' handler.
                Select Case poMarket.ContractType
                    Case ContractType.Option, ContractType.FutureOption, ContractType.MiniOption
                        Dim loSOBItem = poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Option Strategy Board"), Nothing, AddressOf OptionBoard_ToolStripItem_Click)
                        loSOBItem.Tag = poMarket
                        Dim loOBItem = poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Option Board"), Nothing, AddressOf AdvOptionBoard_ToolStripItem_Click)
                        loOBItem.Tag = poMarket
                    Case ContractType.Warrant
                        poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Option Board"), Nothing, AddressOf OptionBoard_ToolStripItem_Click).Tag = poMarket
                End Select

                poContextMenu.Items.Add("-")
            End If
        End If

        ' Reuses the settings button's click handler, so choosing it raises DisplaySettings just
        ' as the toolbar button does.
        Dim loItem = poContextMenu.Items.Add(ResourceManager.GetResourceString(Me.GetType, "Properties") & "...", Resources.GetImage(PngResource._37), AddressOf SettingToolStripButton_Click)

    End Sub

    ''' <summary>
    ''' Each menu handler follows one pattern: read the market from the sender's Tag, open the
    ''' matching window for its contract and market ID, and trace any exception instead of letting
    ''' it escape.
    ''' </summary>
    Private Sub TradeContract_ToolStripItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim loMenuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
            If loMenuItem IsNot Nothing Then
                Dim loMarket As Market = TryCast(loMenuItem.Tag, Market)
                If loMarket IsNot Nothing Then GlobalCore.NewContractWindow(Nothing, loMarket.Contract, loMarket.MarketID, "", Nothing, "")
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("ForwardCurveDisplay.TradeContract_ToolStripItem_Click(), Error: {0}", ex)
        End Try
    End Sub
    Private Sub Chart_ToolStripItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim loMenuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
            If loMenuItem IsNot Nothing Then
                Dim loMarket As Market = TryCast(loMenuItem.Tag, Market)
                If loMarket IsNot Nothing Then GlobalCore.NewChartWindow(Nothing, loMarket.Contract, loMarket.MarketID)
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("ForwardCurveDisplay.Chart_ToolStripItem_Click(), Error: {0}", ex)
        End Try
    End Sub

    Private Sub MarketProfile_ToolStripItem_Click(sender As Object, e As EventArgs)
        Try
            Dim loMenuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
            If loMenuItem IsNot Nothing Then
                Dim loMarket As Market = TryCast(loMenuItem.Tag, Market)
                If loMarket IsNot Nothing Then GlobalCore.NewMarketProfileWindow(Nothing, loMarket.Contract, loMarket.MarketID)
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("ForwardCurveDisplay.MarketProfile_ToolStripItem_Click(), Error: {0}", ex)
        End Try
    End Sub

    Private Sub MarketHistory_ToolStripItem_Click(sender As Object, e As EventArgs)
        Try
            Dim loMenuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
            If loMenuItem IsNot Nothing Then
                Dim loMarket As Market = TryCast(loMenuItem.Tag, Market)
                If loMarket IsNot Nothing Then GlobalCore.NewMarketHistoryWindow(Nothing, loMarket.Contract, loMarket.MarketID)
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("ForwardCurveDisplay.MarketHistory_ToolStripItem_Click(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a custom single-net spread definition under the given key. It returns a definition
    ''' with only the key when the market is Nothing.
    ''' </summary>
    Private Function CreateStrategy(poMarket As Market, psStrategyKey As String, psDescription As String) As T4Spreader.Defintion.SpreadDefinition
        Dim loSpread As New T4Spreader.Defintion.SpreadDefinition(psStrategyKey)

        If poMarket IsNot Nothing Then
            loSpread.Template = StrategyTemplate.Custom
            loSpread.Description = poMarket.Display.Description(True)
            loSpread.QuotationMethod = QuotationMethod.SingleNet

            ' An outright has no legs, so two legs on the same contract are made without a market
            ' ID: sell first, then buy, each at ratio 1, with market generation None.
            If poMarket.Legs.Count = 0 Then
                loSpread.MarketGeneration = MarketGeneration.None
                For liIndex = 0 To 1
                    Dim loDef = New T4Spreader.Defintion.SpreadLegDefinition(poMarket.Exchange.ExchangeID, poMarket.Contract.ContractID)
                    If liIndex = 0 Then
                        loDef.LegSide = BuySell.Sell
                    Else
                        loDef.LegSide = BuySell.Buy
                    End If
                    loDef.TradeRatio = 1
                    loDef.LegMultiplier = 1
                    loSpread.AddLeg(loDef)
                Next
            Else
                ' One leg per market leg. The sign of the leg volume picks the side, and its
                ' absolute value sets both ratio and multiplier. For example, volumes +1, -2, +1
                ' give buy 1, sell 2, buy 1.
                For liIndex = 0 To poMarket.Legs.Count - 1
                    Dim loLeg = poMarket.Legs(liIndex)
                    Dim loDef = New T4Spreader.Defintion.SpreadLegDefinition(poMarket.Exchange.ExchangeID, poMarket.Contract.ContractID, loLeg.Market.MarketID)
                    If loLeg.Volume < 0 Then
                        loDef.LegSide = BuySell.Sell
                    Else
                        loDef.LegSide = BuySell.Buy
                    End If
                    loDef.TradeRatio = Math.Abs(loLeg.Volume)
                    loDef.LegMultiplier = Math.Abs(loLeg.Volume)
                    loSpread.AddLeg(loDef)
                Next
            End If

            ' Overwrites the market description set above, so the caller's description is the one
            ' kept.
            loSpread.Description = psDescription
        End If

        Return loSpread
    End Function


    ''' <summary>
    ''' Opens a chart, profile, history or contract window for the market's spreader strategy. A
    ''' saved strategy under the key is used when present. Otherwise a temporary definition is
    ''' built, registered, used to open the window, then removed.
    ''' </summary>
    Private Sub CustomStrategies_ToolStripItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim loMenuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
            If loMenuItem IsNot Nothing Then
                Dim loMarket As Market = TryCast(loMenuItem.Tag, Market)
                If loMarket IsNot Nothing Then
                    Dim lsID As String = loMarket.MarketID
                    ' Markets without legs are keyed by exchange and contract IDs instead of
                    ' market ID. For example, exchange "X" and contract "Y" give the key "SM_X_Y".
                    If loMarket.Legs.Count = 0 Then lsID = loMarket.Exchange.ExchangeID & "_" & loMarket.Contract.ContractID
                    Dim lsKey As String = "SM_" & lsID
                    ' A saved strategy is looked up on the spreader exchange named by its
                    ' SpreadGroup. Nothing opens if that exchange or its contract is not found.
                    If T4Spreader.Spreader.ContainsStrategy(lsKey) Then
                        Dim loStrategy As T4Spreader.Defintion.SpreadDefinition = Spreader.GetStrategy(lsKey)
                        Dim loSpreadExchange = TryCast(GlobalCore.Host.MarketData.Exchanges(loStrategy.SpreadGroup), T4Spreader.API.SpreaderExchange)
                        If loSpreadExchange IsNot Nothing Then
                            Dim loSpreadContract As Contract = loSpreadExchange.GetSpreaderContract(loStrategy)
                            If loSpreadContract IsNot Nothing Then
                                ' The action is chosen by comparing the item's text with the same
                                ' localized strings PrepareContextMenu used, so the two places
                                ' must keep matching labels.
                                If loMenuItem.Text = ResourceManager.GetResourceString(Me.GetType, "Chart Custom Strategies") Then
                                    GlobalCore.NewChartWindow(Nothing, loSpreadContract, "")
                                ElseIf loMenuItem.Text = ResourceManager.GetResourceString(Me.GetType, "Market Profile Custom Strategies") Then
                                    GlobalCore.NewMarketProfileWindow(Nothing, loSpreadContract, loStrategy.SyntheticID)
                                ElseIf loMenuItem.Text = ResourceManager.GetResourceString(Me.GetType, "Market History Custom Strategies") Then
                                    GlobalCore.NewMarketHistoryWindow(Nothing, loSpreadContract, loStrategy.SyntheticID)
                                Else
                                    GlobalCore.NewContractWindow(Nothing, loSpreadContract, "", "", Nothing, "")
                                End If
                            End If
                        End If
                    Else
                        ' The temporary definition gets a "CustomStrategies_" description and is
                        ' registered with the spreader and its exchange only long enough to open
                        ' the window.
                        Dim loSpread As T4Spreader.Defintion.SpreadDefinition = CreateStrategy(loMarket, lsKey, "CustomStrategies_" & loMarket.MarketID)
                        Spreader.AddUpdateSpread(loSpread, False)

                        Dim loSpreadExchange = TryCast(GlobalCore.Host.MarketData.Exchanges(loSpread.SpreadGroup), T4Spreader.API.SpreaderExchange)
                        If loSpreadExchange IsNot Nothing Then
                            loSpreadExchange.AddUpdateSpreadContract(loSpread)
                            Dim loSpreadContract As Contract = loSpreadExchange.GetSpreaderContract(loSpread)
                            If loSpreadContract IsNot Nothing Then
                                If loMenuItem.Text = ResourceManager.GetResourceString(Me.GetType, "Chart Custom Strategies") Then
                                    GlobalCore.NewChartWindow(Nothing, loSpreadContract, "")
                                ElseIf loMenuItem.Text = ResourceManager.GetResourceString(Me.GetType, "Market Profile Custom Strategies") Then
                                    GlobalCore.NewMarketProfileWindow(Nothing, loSpreadContract, loSpread.SyntheticID)
                                ElseIf loMenuItem.Text = ResourceManager.GetResourceString(Me.GetType, "Market History Custom Strategies") Then
                                    GlobalCore.NewMarketHistoryWindow(Nothing, loSpreadContract, loSpread.SyntheticID)
                                Else
                                    GlobalCore.NewContractWindow(Nothing, loSpreadContract, "", "", Nothing, "")
                                End If
                                ' After the window is opened, the temporary contract and
                                ' definition are taken back out of the exchange and the spreader.
                                loSpreadExchange.RemoveSpreadContract(loSpread)
                                Spreader.DeleteSpread(loSpread, True)
                            End If
                        End If
                    End If

                End If
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("ForwardCurveDisplay.CustomTrategies_ToolStripItem_Click(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a quote snapshot popup for the market's spreader strategy. A saved strategy is
    ''' validated first. Otherwise a definition is built and registered for the snapshot.
    ''' </summary>
    Private Sub CustomStrategies_QuoteSnapshot_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim loMenuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
            If loMenuItem IsNot Nothing Then
                Dim loMarket As Market = TryCast(loMenuItem.Tag, Market)
                If loMarket IsNot Nothing Then
                    Dim lsID As String = loMarket.MarketID
                    If loMarket.Legs.Count = 0 Then lsID = loMarket.Exchange.ExchangeID & "_" & loMarket.Contract.ContractID
                    Dim lsKey As String = "SM_" & lsID
                    If T4Spreader.Spreader.ContainsStrategy(lsKey) Then
                        Dim loDefinition = T4Spreader.Spreader.GetStrategy(lsKey)

                        If loDefinition IsNot Nothing Then
                            Dim lsValidate = loDefinition.Validate
                            ' Validate returns Nothing for a valid definition. Any text is the
                            ' failure reason shown in the message below.
                            If lsValidate = Nothing Then
                                ' Snapshots are started for the definition. When a spreader market
                                ' comes back, its snapshot is collected and linked to that market
                                ' and definition.
                                Dim loSpreaderMarket As T4Spreader.API.SpreaderMarket = T4Spreader.Spreader.StartStrategySnapshots(loDefinition, 0)
                                If loSpreaderMarket IsNot Nothing Then
                                    Dim loSnapshot = Spreader.GetStrategySnapshots(loDefinition, Nothing)
                                    loSnapshot.SpreadMarket = loSpreaderMarket
                                    loSnapshot.SpreadDefinition = loDefinition
                                    ' The popup is shown only when the snapshot has at least one
                                    ' raw bid or offer.
                                    If loSnapshot IsNot Nothing AndAlso (loSnapshot.RawBids.Length > 0 OrElse loSnapshot.RawOffers.Length > 0) Then
                                        Dim loForm As New frmQuoteSnapshotPopup(loSnapshot)
                                        loForm.StartPosition = FormStartPosition.CenterParent
                                        loForm.Show(Me)
                                        ' The popup is shown modeless. After a 200 millisecond
                                        ' pause on this thread it refreshes once, and the snapshot
                                        ' stream is then ended.
                                        Threading.Thread.Sleep(200)
                                        loForm.RefreshSnapshot()
                                        Spreader.EndStrategySnapshots(loSpreaderMarket)
                                    End If
                                End If
                            Else
                                Dim lsMessage As String = "Strategy [" & loDefinition.Description & "]" & ControlChars.NewLine & ControlChars.NewLine & _
                                    "Validation Failed: " & lsValidate & ControlChars.NewLine & ControlChars.NewLine & _
                                    "To correct, click Edit to modify the strategy."
                                ' The message tells the user to use Edit, which maps to the
                                ' Add/Edit menu item.
                                Dialogs.ConfirmSmall(Me.FindForm, lsMessage, "Strategy Definition", False, True, True, False, -1)
                            End If
                        End If
                    Else
                        ' In this path the definition is registered without validation and stays
                        ' in the spreader after the popup.
                        Dim loSpread As T4Spreader.Defintion.SpreadDefinition = CreateStrategy(loMarket, lsKey, "CustomStrategies_" & loMarket.MarketID)
                        Spreader.AddUpdateSpread(loSpread, False)

                        Dim loSpreaderMarket As T4Spreader.API.SpreaderMarket = T4Spreader.Spreader.StartStrategySnapshots(loSpread, 0)
                        If loSpreaderMarket IsNot Nothing Then
                            Dim loSnapshot = Spreader.GetStrategySnapshots(loSpread, Nothing)
                            loSnapshot.SpreadMarket = loSpreaderMarket
                            loSnapshot.SpreadDefinition = loSpread
                            If loSnapshot IsNot Nothing AndAlso (loSnapshot.RawBids.Length > 0 OrElse loSnapshot.RawOffers.Length > 0) Then
                                Dim loForm As New frmQuoteSnapshotPopup(loSnapshot)
                                loForm.StartPosition = FormStartPosition.CenterParent
                                loForm.Show(Me)
                                Threading.Thread.Sleep(200)
                                loForm.RefreshSnapshot()
                                Spreader.EndStrategySnapshots(loSpreaderMarket)
                            End If
                        End If
                    End If

                End If
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("ForwardCurveDisplay.CustomTrategies_QuoteSnapshot_Click(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Saves a new custom strategy for the market under its "SM_" key and confirms the result to
    ''' the user. A key that already exists only shows a short tip and returns.
    ''' </summary>
    Private Sub CustomStrategiesAddStrategy_ToolStripItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            Dim loMenuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
            If loMenuItem IsNot Nothing Then
                Dim loMarket As Market = TryCast(loMenuItem.Tag, Market)
                If loMarket IsNot Nothing Then
                    Dim lsID As String = loMarket.MarketID
                    If loMarket.Legs.Count = 0 Then lsID = loMarket.Exchange.ExchangeID & "_" & loMarket.Contract.ContractID
                    Dim lsKey As String = "SM_" & lsID

                    ' The tip shows for 1000 milliseconds, and no definition is changed.
                    If T4Spreader.Spreader.ContainsStrategy(lsKey) Then Dialogs.Tip(Me.FindForm, "Already Added", 1000) : Return

                    Dim lsDescription As String = "CustomStrategyMatrix_" & lsID
                    ' Outright markets get " - None" appended, matching the market generation
                    ' CreateStrategy gives legless definitions.
                    If loMarket.Legs.Count = 0 Then lsDescription += " - " & T4Spreader.MarketGeneration.None.ToString()

                    Dim loSpread As T4Spreader.Defintion.SpreadDefinition = CreateStrategy(loMarket, lsKey, lsDescription)

                    ' Any definition with this key is deleted before the add, so the save starts
                    ' from the freshly built one.
                    Spreader.DeleteSpread(loSpread, True)
                    Dim lsError As String = Spreader.AddUpdateSpread(loSpread, True)
                    ' AddUpdateSpread returns Nothing on success. Any error text skips the trace
                    ' and the confirmation, so nothing is shown.
                    If lsError = Nothing Then
                        Dim loSpreaderExchange As T4Spreader.API.SpreaderExchange = TryCast(GlobalCore.Host.MarketData.Exchanges(loSpread.SpreadGroup), T4Spreader.API.SpreaderExchange)
                        Tracing.InfoTrace("Spreader.AddUpdateSpread(), Spread definition added/updated from Spread Matrix: Exchange: {0}, Strategy: {1}", loSpreaderExchange, loSpread)
                        Dim lsMethods As String = Nothing
                        If GlobalCore.Host.UserData.InRoleStrategy Then
                            lsMethods = "Open the Custom Strategies for Charting, Quoting, Trading or Editing the strategy."
                        ElseIf GlobalCore.Host.UserData.InRoleStrategyQuotes Then
                            lsMethods = "Open the Custom Strategies for Charting, Quoting, or Editing the strategy."
                        End If
                        Dim lsMessage As String = "Strategy: [" & loSpread.Description & "]" & ControlChars.NewLine & ControlChars.NewLine & _
                            "Strategy has been created and successfully added to the Custom Strategies." & _
                            ControlChars.NewLine & ControlChars.NewLine & lsMethods
                        Dialogs.ConfirmSmall(Me.FindForm, lsMessage, "", False, False, True, False, -1)
                    End If

                End If
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("ForwardCurveDisplay.CustomStrategiesAddStrategy_ToolStripItem_Click(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the spread definition editor modally for the market's strategy. If none exists yet, it
    ''' is created first.
    ''' </summary>
    Private Sub CustomStrategiesAddEditStrategy_ToolStripItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim loMenuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
            If loMenuItem IsNot Nothing Then
                Dim loMarket As Market = TryCast(loMenuItem.Tag, Market)
                If loMarket IsNot Nothing Then
                    Dim lsID As String = loMarket.MarketID
                    If loMarket.Legs.Count = 0 Then lsID = loMarket.Exchange.ExchangeID & "_" & loMarket.Contract.ContractID
                    Dim lsKey As String = "SM_" & lsID
                    If T4Spreader.Spreader.ContainsStrategy(lsKey) Then
                        Dim loDefinition As T4Spreader.Defintion.SpreadDefinition = T4Spreader.Spreader.GetStrategy(lsKey)
                        ' A strategy with working orders is not opened for editing. A confirmation
                        ' explains why instead.
                        If Spreader.SpreadHasWorkingOrders(loDefinition) Then
                            Dialogs.Confirm(Me.FindForm, "Strategy cannot be edited until all working orders for the strategy are finished.",
                                            String.Format("Strategy [{0}] Has Working Orders", loDefinition.Description),
                                            True, False, True, False, -1)
                        Else
                            Dim loSpreadForm As New frmSpreadDefinition2(loDefinition, False, False)
                            loSpreadForm.StartPosition = FormStartPosition.Manual
                            ' The editor opens at the location of the menu that owns the clicked
                            ' item.
                            loSpreadForm.Location = loMenuItem.Owner.Location
                            loSpreadForm.ShowDialog(Me)
                        End If
                    Else
                        ' The add handler shows its own confirmation. The definition is then
                        ' looked up again; one the spreader refused (an outright's legs have no
                        ' markets yet) opens as its template, whose legs are picked in the editor,
                        ' and its OK validates it.
                        CustomStrategiesAddStrategy_ToolStripItem_Click(sender, e)

                        Dim loDefinition As T4Spreader.Defintion.SpreadDefinition = T4Spreader.Spreader.GetStrategy(lsKey)
                        If loDefinition Is Nothing Then loDefinition = CreateStrategy(loMarket, lsKey, "CustomStrategyMatrix_" & lsID)
                        If loDefinition IsNot Nothing Then
                            Dim loSpreadForm As New frmSpreadDefinition2(loDefinition, False, False)
                            loSpreadForm.StartPosition = FormStartPosition.Manual
                            loSpreadForm.Location = loMenuItem.Owner.Location
                            loSpreadForm.ShowDialog(Me)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("ForwardCurveDisplay.CustomStrategiesAddEditStrategy_ToolStripItem_Click(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the option board for the contract only. The market ID is not passed.
    ''' </summary>
    Private Sub OptionBoard_ToolStripItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim loMenuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
            If loMenuItem IsNot Nothing Then
                Dim loMarket As Market = TryCast(loMenuItem.Tag, Market)
                If loMarket IsNot Nothing Then GlobalCore.NewOptionBoardWindow(Nothing, loMarket.Contract)
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("ForwardCurveDisplay.OptionBoard_ToolStripItem_Click(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the advanced option board for the market's contract, with the other arguments left
    ''' empty.
    ''' </summary>
    Private Sub AdvOptionBoard_ToolStripItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim loMenuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
            If loMenuItem IsNot Nothing Then
                Dim loMarket As Market = TryCast(loMenuItem.Tag, Market)
                If loMarket IsNot Nothing Then GlobalCore.NewAdvancedOptionBoardWindow(Nothing, loMarket.Contract, "", "")
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("ForwardCurveDisplay.AdvOptionBoard_ToolStripItem_Click(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reports the bottom-left corner of the settings button in screen coordinates, so the host can
    ''' open its panel just below it.
    ''' </summary>
    Private Sub SettingToolStripButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SettingToolStripButton.Click

        RaiseEvent DisplaySettings(Me.PointToScreen(New Point(SettingToolStripButton.Bounds.X, SettingToolStripButton.Bounds.Y + SettingToolStripButton.Bounds.Height)))

    End Sub

#End Region

#Region " Refreshes "

    ''' <summary>
    ''' Applies the link's display switches, then rebuilds the grid and both charts from the
    ''' selected start market's expiry.
    ''' </summary>
    Private Sub RefreshDisplay()
        Dim liExpiry As Integer = 0
        ' With no tab selected the expiry is 0.
        If StartMarketTabPicker.SelectedItem IsNot Nothing Then liExpiry = StartMarketTabPicker.SelectedItem.ExpiryDate

        ' TableDisplay 0 hides the grid, and any other value shows it.
        If moCurveLink.Settings.TableDisplay = 0 Then
            CurveGrid.Hide()
        Else
            CurveGrid.Show()
        End If

        ' Each chart panel shows only when its flag is set in ChartDisplay. A hidden panel's table
        ' row switches to AutoSize so it takes no space, and a shown one goes back to Percent. For
        ' example, with only CalendarSpreads set, row 2 collapses and row 3 keeps its share.
        If (moCurveLink.Settings.ChartDisplay And ForwardCurvesSettings.Display.Outrights) <> ForwardCurvesSettings.Display.Outrights Then
            OutrightChartsPanel.Hide()
            CurveTableLayoutPanel.RowStyles(2).SizeType = System.Windows.Forms.SizeType.AutoSize
        Else
            OutrightChartsPanel.Show()
            CurveTableLayoutPanel.RowStyles(2).SizeType = System.Windows.Forms.SizeType.Percent
        End If

        If (moCurveLink.Settings.ChartDisplay And ForwardCurvesSettings.Display.CalendarSpreads) <> ForwardCurvesSettings.Display.CalendarSpreads Then
            SpreadChartsPanel.Hide()
            CurveTableLayoutPanel.RowStyles(3).SizeType = System.Windows.Forms.SizeType.AutoSize
        Else
            SpreadChartsPanel.Show()
            CurveTableLayoutPanel.RowStyles(3).SizeType = System.Windows.Forms.SizeType.Percent
        End If

        ' The grid and both charts get the same expiry, so all three start from the same market.
        moGridController.RebuildMatrix(liExpiry)

        OutrightsPriceChart.UpdateChart(liExpiry)
        SpreadsPriceChart.UpdateChart(liExpiry)

    End Sub

    ''' <summary>
    ''' Rebuilds one tab per outright market from the controller, labelled with the market's short
    ''' description. It also resets the title image to the controller's top market mode.
    ''' </summary>
    Private Sub UpdateTabPickerMarkets()

        Dim loMarkets As List(Of Market) = moGridController.OutrightMarkets
        Dim loTabMarkets = New List(Of IndexPicker(Of Market).PickerItem)
        For Each loMarket In loMarkets
            Dim loTab As New IndexPicker(Of Market).PickerItem(loMarket.Display.ShortDescription(False), loMarket)
            loTabMarkets.Add(loTab)
        Next
        StartMarketTabPicker.SetItems(loTabMarkets)
        ContractTitleLabel.Image = GetMarketModeImage(moGridController.TopMarketMode)

    End Sub

#End Region

#End Region

End Class
End Namespace
