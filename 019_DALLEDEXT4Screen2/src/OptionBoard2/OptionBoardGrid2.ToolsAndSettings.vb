' Sets up the option board's grid and its tool drop-down, runs context-menu actions on the market
' under the mouse, keeps the order ticket's call/put choice in step with the selected row, and
' saves and restores the board's state in an XML node. LoadSettings looks up the contract from the
' saved exchange and contract IDs and passes it to Init. When the contract's market list
' completes, OnMarketListComplete moves to the GUI thread. OnMarketListCompleteImp then builds the
' expiry tabs, picks the underlying futures market, subscribes and raises Loaded(True).
' mnuContext.Tag carries the market for the menu handlers, and tssbTools.Tag carries the current
' tool name between CreateToolList, LoadSettings and SaveSettings. miRestoreExpiry holds a saved
' expiry from LoadSettings until UpdateTapPicker uses it.
#Region "Option Strict On"
Option Strict On
#End Region

#Region "Imports statements"

Imports System.ComponentModel
Imports System.Data.Common
Imports System.Threading

Imports DALLEDEX.APIPlus
Imports T4.Common
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Controls
Imports DALLEDEX.T4Controls.Controls
Imports DALLEDEX.T4Grid
Imports Trace = System.Diagnostics.Trace
Imports System.Xml


Imports DALLEDEX.Plugin
Imports DALLEDEX.T4Screen2.Settings
Imports T4.Gui

#End Region

Namespace OptionBoard2

    Partial Public Class OptionBoardGrid2
        Inherits ctlCoreBase
        Implements ISettings

#Region "Code to replace form functionality. It suggests the control should be a user control"

#Region "Constants"

#End Region

#Region "Enums"

#End Region

#Region "InitGrid, InitTools"

        ''' <summary>
        ''' Configures pgMarkets for asynchronous updates, single-cell selection and focus, no
        ''' editing and user sorting. Any exception is only traced, so a failure part-way leaves the
        ''' grid partly configured.
        ''' </summary>
        Private Sub InitGrid()
            Try
                With pgMarkets
                    'Basic
                    .AsyncMode = T4Grid.AsyncMode.Asynchronous
                    .SelectionMode = T4Grid.SelectionMode.SelectSingleCell
                    .SetFindDataIndex(2)
                    .AutoSizeOnFontChange = BestFitType.All
                    .DefaultGridStyles.Grid.AllMargins = 2
                    .BestFitMaxRows = 10
                    .GroupMode = T4Grid.GroupMode.None
                    .WrapRowFocus = True
                    ' Styles are applied inside the With block, before UpdateStyle and Refresh
                    ' below, so the first paint already uses them.
                    SetGridStyles()
                    'Editing
                    .EditMode = T4Grid.EditMode.NoEdit
                    .FocusMode = T4Grid.FocusMode.Cell
                    .AllowUserSorting = True
                    'Column headers
                    .ColumnHeaderHeight = 50
                    ' UpdateStyle and Refresh come after every property assignment so the header
                    ' height and styles set above take effect together.
                    .UpdateStyle()
                    .Refresh()
                End With

                ' Links best-fit column sizing on pgMarkets to the same context menu the market
                ' handlers below use.
                moBestFitController = New MenuControllerBestFitColumns(pgMarkets, mnuContext)

            Catch ex As Exception
                Trace.WriteLine("OptionBoardGrid2::InitGrid Error: " & ex.ToString, "Error")
            End Try
        End Sub

        ''' <summary>
        ''' The renderer is set on both the split button strip and its drop-down so the two draw
        ''' alike; CreateToolList then fills the drop-down.
        ''' </summary>
        Public Sub InitTools()
            Try
                tsTools.Renderer = StandardRenderer.DefaultRenderer()
                tssbTools.DropDown.Renderer = StandardRenderer.DefaultRenderer()
                CreateToolList()
            Catch ex As Exception
                Trace.WriteLine("OptionBoardGrid2::InitTools Error: " & ex.ToString, "Error")
            End Try
        End Sub

        ''' <summary>
        ''' Builds the Print, Copy and Excel entries, all routed to ToolClick. Each item's Name is
        ''' the key that LoadSettings uses to look the item up again and that tssbTools.Tag stores.
        ''' The drop-down is cleared first, so calling this again does not duplicate the entries.
        ''' </summary>
        Private Sub CreateToolList()
            Try
                tssbTools.DropDownItems.Clear()
                ' One size-10 font in the control's own family is shared by all three drop-down
                ' items.
                Dim moFontDropDownItem As New Font(Me.Font.FontFamily, 10)
                Dim mnu As ToolStripBetterMenuItem = Nothing
                mnu = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType, "Print"), PngResource.IMG_PRINT, AddressOf ToolClick)
                mnu.Name = "Print"
                mnu.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Print")
                mnu.AutoToolTip = True
                mnu.ImageScaling = ToolStripItemImageScaling.None
                mnu.Height = 20
                mnu.Font = moFontDropDownItem

                mnu = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType, "Copy to clipboard"), PngResource.IMG_COPY, AddressOf ToolClick)
                mnu.Name = "Copy"
                mnu.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Copy to the clipboard")
                mnu.AutoToolTip = True
                mnu.ImageScaling = ToolStripItemImageScaling.None
                mnu.Height = 20
                mnu.Font = moFontDropDownItem

                mnu = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType, "Save to Excel"), PngResource.IMG_EXCEL, AddressOf ToolClick)
                mnu.Name = "Excel"
                mnu.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Save an Excel spreadsheet file")
                mnu.AutoToolTip = True
                mnu.ImageScaling = ToolStripItemImageScaling.None
                mnu.Height = 20
                mnu.Font = moFontDropDownItem

                ' The split button starts out as Print; its Tag holds the tool name that
                ' SaveSettings writes only when it differs from Print.
                tssbTools.ImageResource = PngResource.IMG_PRINT
                tssbTools.Tag = "Print"
                tssbTools.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Print")
                mnu.AutoToolTip = True
                ' Removing before adding keeps exactly one ToolClick subscription on ButtonClick,
                ' however often this method runs.
                RemoveHandler tssbTools.ButtonClick, AddressOf ToolClick
                AddHandler tssbTools.ButtonClick, AddressOf ToolClick
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

#Region "Context menu"

        ''' <summary>
        ''' mnuContext.Tag holds the market the menu was opened over. When it is a Market with a
        ''' contract, a trade window opens for that contract and market ID. SelectDefaultRow runs in
        ''' every case that does not throw, so the grid selection returns to its default row after
        ''' the menu closes.
        ''' </summary>
        Private Sub mnuTradeMarket_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTradeMarket.Click
            Try
                Dim oCell As DALLEDEX.APIPlus.Market = Nothing
                If mnuContext.Tag IsNot Nothing AndAlso mnuContext.Tag IsNot Nothing AndAlso TypeOf mnuContext.Tag Is DALLEDEX.APIPlus.Market Then
                    oCell = CType(mnuContext.Tag, DALLEDEX.APIPlus.Market)
                End If

                If Not oCell Is Nothing AndAlso Not oCell.Contract Is Nothing Then
                    GlobalCore.NewContractWindow(Nothing, oCell.Contract, oCell.MarketID, "", Nothing, "")
                End If

                ' Runs even when no market was found, so the selection is reset either way.
                SelectDefaultRow()
            Catch ex As Exception
                Trace.WriteLine("OptionBoardGrid2::mnuTradeMarket_Click Error: " & ex.ToString, "Error")
            End Try
        End Sub

        ''' <summary>
        ''' Same pattern as the trade handler, but opens a chart window for the tagged market's
        ''' contract and market ID.
        ''' </summary>
        Private Sub mnuChart_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuChart.Click
            Try
                Dim oCell As DALLEDEX.APIPlus.Market = Nothing
                If mnuContext.Tag IsNot Nothing AndAlso mnuContext.Tag IsNot Nothing AndAlso TypeOf mnuContext.Tag Is DALLEDEX.APIPlus.Market Then
                    oCell = CType(mnuContext.Tag, DALLEDEX.APIPlus.Market)
                End If

                If Not oCell Is Nothing AndAlso Not oCell.Contract Is Nothing Then
                    GlobalCore.NewChartWindow(Nothing, oCell.Contract, oCell.MarketID)
                End If

                SelectDefaultRow()
            Catch ex As Exception
                Trace.WriteLine("OptionBoardGrid2::mnuChart_Click Error: " & ex.ToString, "Error")
            End Try
        End Sub

        ''' <summary>
        ''' Same pattern, opening a market profile window for the tagged market.
        ''' </summary>
        Private Sub mnuMarketProfile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuMarketProfile.Click
            Try
                Dim oCell As DALLEDEX.APIPlus.Market = Nothing
                If mnuContext.Tag IsNot Nothing AndAlso mnuContext.Tag IsNot Nothing AndAlso TypeOf mnuContext.Tag Is DALLEDEX.APIPlus.Market Then
                    oCell = CType(mnuContext.Tag, DALLEDEX.APIPlus.Market)
                End If

                If Not oCell Is Nothing AndAlso Not oCell.Contract Is Nothing Then
                    GlobalCore.NewMarketProfileWindow(Nothing, oCell.Contract, oCell.MarketID)
                End If
                SelectDefaultRow()
            Catch ex As Exception
                Trace.WriteLine("OptionBoardGrid2::mnuMarketProfile_Click Error: " & ex.ToString, "Error")
            End Try
        End Sub

        ''' <summary>
        ''' Same pattern, opening a market history window for the tagged market.
        ''' </summary>
        Private Sub mnuMarketHistory_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuMarketHistory.Click
            Try
                Dim oCell As DALLEDEX.APIPlus.Market = Nothing
                If mnuContext.Tag IsNot Nothing AndAlso mnuContext.Tag IsNot Nothing AndAlso TypeOf mnuContext.Tag Is DALLEDEX.APIPlus.Market Then
                    oCell = CType(mnuContext.Tag, DALLEDEX.APIPlus.Market)
                End If

                If Not oCell Is Nothing AndAlso Not oCell.Contract Is Nothing Then
                    GlobalCore.NewMarketHistoryWindow(Nothing, oCell.Contract, oCell.MarketID)
                End If
                SelectDefaultRow()
            Catch ex As Exception
                Trace.WriteLine("OptionBoardGrid2::mnuMarketHistory_Click Error: " & ex.ToString, "Error")
            End Try
        End Sub

        ''' <summary>
        ''' Cancelling when the Tag is not a Market keeps the menu from opening anywhere except over
        ''' a market. The chart and profile items are configured through GlobalCore rather than
        ''' simply shown.
        ''' </summary>
        Private Sub mnuContext_Opening(ByVal sender As Object, ByVal e As CancelEventArgs) Handles mnuContext.Opening
            Try
                If mnuContext.Tag IsNot Nothing AndAlso mnuContext.Tag IsNot Nothing AndAlso TypeOf mnuContext.Tag Is DALLEDEX.APIPlus.Market Then
                    'Set menu items
                    mnuTradeMarket.Visible = True
                    GlobalCore.SetupChartMenuitem(mnuChart)
                    GlobalCore.SetupMarketProfileMenuitem(mnuMarketProfile, "Market Profile")
                    mnuMarketHistory.Visible = True

                    ' The DDE link items appear only while the grid is visible and the column
                    ' under the mouse maps to a market field that DDE supports.
                    If (pgMarkets.Visible = True) AndAlso (DDE.IsMarketFieldSupported(GetDDEName(moMouseCol.Name))) Then
                        mnuCopyDDELink.Visible = True
                        mnuDDESeperator.Visible = True
                    Else
                        mnuCopyDDELink.Visible = False
                        mnuDDESeperator.Visible = False
                    End If
                Else
                    e.Cancel = True
                End If
            Catch ex As Exception
                Trace.WriteLine("OptionBoardGrid2::mnuContext_Popup Error: " & ex.ToString, "Error")
            End Try
        End Sub

#End Region

#Region "pnlHeader_MouseDown"

        ''' <summary>
        ''' A click on the header panel returns the grid selection to its default row.
        ''' </summary>
        Private Sub pnlHeader_MouseDown(sender As Object, e As MouseEventArgs) Handles pnlHeader.MouseDown
            SelectDefaultRow()
        End Sub

#End Region

#Region "cboCallPut_TextChanged"

        ''' <summary>
        ''' Acts only when a ticket is pending (moOrderTicketSubmit has at least one action) and a
        ''' grid row is selected. Any text other than "CALL", compared case-insensitively, counts as
        ''' a put. If the first action's market is of the other type, the ticket is rebuilt on the
        ''' selected row's matching market with the same side. For example, with a buy ticket on the
        ''' row's call, choosing "Put" calls SetupTicket(lRow.PutMarket, Buy, False).
        ''' </summary>
        Private Sub cboCallPut_TextChanged(sender As Object, e As EventArgs) Handles cboCallPut.TextChanged
            Try
                Dim lRow As OptionGridRow2 = Nothing
                If (Not moOrderTicketSubmit Is Nothing) AndAlso (moOrderTicketSubmit.Count > 0) AndAlso (Me.TryGetSelectedRow(lRow)) Then
                    Dim lCallPut As ContractType = 0
                    If cboCallPut.Text.ToUpper = "CALL" Then
                        lCallPut = ContractType.CallOption
                    Else
                        lCallPut = ContractType.PutOption
                    End If
                    Dim loOrderAction As OrderAction = moOrderTicketSubmit(0)
                    ' If the ticket already has the chosen type, nothing is rebuilt, so retyping
                    ' the same value keeps the current ticket.
                    If loOrderAction.Market.ContractType <> lCallPut Then
                        Dim loOrderSubmit As OrderSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.T4Screen, OrderSourceMethod.RightClick)
                        Dim loMarket As Market = Nothing
                        Select Case lCallPut
                            Case ContractType.CallOption
                                loMarket = lRow.CallMarket
                            Case ContractType.PutOption
                                loMarket = lRow.PutMarket
                        End Select
                        SetupTicket(loMarket, loOrderAction.BuySell, False)
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

#Region "LoadSettings, SaveSettings"

        ''' <summary>
        ''' Each attribute falls back to a default when absent. A non-numeric Expiry makes TryParse
        ''' leave miRestoreExpiry at 0, which UpdateTapPicker treats as nothing to restore.
        ''' </summary>
        Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements ISettings.LoadSettings
            Try
                msExchangeID = GetAttribute(poNode, "ExchangeID", "")
                msContractID = GetAttribute(poNode, "ContractID", "")
                Dim lsExpiry As String = GetAttribute(poNode, "Expiry", "0")
                Integer.TryParse(lsExpiry, miRestoreExpiry)
                msTopStrike = GetAttribute(poNode, "TopStrike", "")
                ' The contract is looked up only when both IDs are non-empty. If it is not found,
                ' Loaded(False) is raised and the remaining display settings are still restored.
                If (msExchangeID <> vbNullString) AndAlso (msContractID <> vbNullString) Then
                    moContract = GlobalCore.Host.MarketData.GetContract(msExchangeID, msContractID)
                    If Not moContract Is Nothing Then
                        Init(moContract)

                    Else
                        RaiseEvent Loaded(False)
                    End If

                End If

                ' CInt throws on a non-numeric LVol value; the outer Catch then traces it and
                ' skips every restore step below.
                LeftVolume = CInt(GetAttribute(poNode, "LVol", "0"))
                ConfigUtil.RestoreConfigSettings(moDisplayConfig, poNode, False, ConfigContext.Default)
                ' The grid's local-font flag is copied into the display config before the
                ' compatibility helper reads it.
                If pgMarkets.IsLocalFont Then moDisplayConfig.LocalFont = True
                pgMarkets.SetLocalFontCompatabilityHelper(moDisplayConfig)
                pgMarkets.LoadSettings(poNode)
                SetView()
                SelectDefaultRow()

                'Load menu
                Dim lMode As String = GetAttribute(poNode, "Tool", "Print")
                ' The saved Tool name, defaulting to Print, is looked up among the drop-down items
                ' by their Name. An unknown name gives Nothing, so the Else branch restores the
                ' Print defaults that CreateToolList set.
                Dim mnu As ToolStripBetterMenuItem = TryCast(tssbTools.DropDownItems.Item(lMode), ToolStripBetterMenuItem)
                If Not mnu Is Nothing Then
                    tssbTools.ImageResource = mnu.ImageResource
                    tssbTools.Tag = mnu.Name
                    tssbTools.ToolTipText = mnu.ToolTipText
                    tssbTools.AutoToolTip = True
                Else
                    tssbTools.ImageResource = PngResource.IMG_PRINT
                    tssbTools.Tag = "Print"
                    tssbTools.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Print")
                    tssbTools.AutoToolTip = True
                End If

                ' Theme and all core settings are reapplied last so fonts, colours and ticket
                ' visibility match the restored state.
                OnThemeChanged(Me, EventArgs.Empty)
                OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.All)
            Catch ex As Exception
                Trace.WriteLine("OptionBoardGrid2::LoadSettings Error: " & ex.ToString, "Error")
            End Try
        End Sub

        ''' <summary>
        ''' The grid layout, display config and LVol are always written. Contract identity, expiry,
        ''' top strike and tool are written only when pblnMinimum is False.
        ''' </summary>
        Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
            Try
                pgMarkets.SaveSettings(poNode, False)
                ConfigUtil.SaveConfigSettings(moDisplayConfig, poNode, False, False, ConfigContext.Default, True)

                SaveAttribute(poNode, "LVol", CStr(LeftVolume))
                If Not pblnMinimum Then
                    SaveAttribute(poNode, "ExchangeID", ExchangeID)
                    SaveAttribute(poNode, "ContractID", ContractID)
                    ' Expiry is written only when a tab other than the first is selected. For
                    ' example, with three expiry tabs and the second selected, its Tag is saved.
                    ' With the first selected, nothing is saved, LoadSettings reads the default
                    ' "0", and UpdateTapPicker falls back to the first tab anyway.
                    If (Not TabPicker1.SelectedTab Is Nothing) AndAlso ((TabPicker1.SelectedTab IsNot TabPicker1.Tabs.First()) AndAlso (Not TabPicker1.SelectedTab.Tag Is Nothing)) Then
                        SaveAttribute(poNode, "Expiry", TabPicker1.SelectedTab.Tag.ToString)
                    End If
                    ' Column 1 of the topmost visible row holds its OptionGridRow2. That row's
                    ' trimmed strike text is saved so the scroll position can be identified by
                    ' strike.
                    Dim lRow As GridRow = pgMarkets.GetTopViewportRow()
                    If Not lRow Is Nothing Then
                        Dim lBOG As OptionGridRow2 = CType(lRow(1), OptionGridRow2)
                        If Not lBOG Is Nothing Then
                            Dim lTopStrike As String = Trim(lBOG.StrikeDisplay)
                            SaveAttribute(poNode, "TopStrike", lTopStrike)
                        End If
                    End If
                    If Not tssbTools.Tag Is Nothing Then
                        ' Print is the load default, so only other tool names need to be written.
                        If CStr(tssbTools.Tag) <> "Print" Then
                            SaveAttribute(poNode, "Tool", CStr(tssbTools.Tag))
                        End If
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine("OptionBoardGrid2::SaveSettings Error: " & ex.ToString, "Error")
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Has two modes. When a side is known and the theme says tickets use bid/offer colours,
        ''' the panel takes the bid colour for Buy or the offer colour for Sell, text goes black,
        ''' editors use system window colours, and each control overrides the global flat style.
        ''' Otherwise the controls go back to the global flat style with the flat panel colour, and
        ''' only the market label is coloured by side. With BuySell.Undefined the Else branch runs,
        ''' and because Undefined is not Buy, the label takes the sell order colour.
        ''' </summary>
        Private Sub SetTicketColor(pBuySell As BuySell)
            If pBuySell <> BuySell.Undefined AndAlso Theme.Instance.Styles.TicketsUseBidOffer Then
                lblMarket.ForeColor = Color.Black
                cbkGTC.ForeColor = Color.Black
                lblTktLimitPrice.ForeColor = Color.Black
                lblMarket.ForeColor = Color.Black
                lblTktVolume.ForeColor = Color.Black
                lblTktAccount.ForeColor = Color.Black
                bbCancel.ForeColor = Color.Black
                bbSubmit.ForeColor = Color.Black
                bbTicket.ForeColor = Color.Black
                bbCancel.OverrideGlobalFlatStyle = True
                bbSubmit.OverrideGlobalFlatStyle = True
                bbTicket.OverrideGlobalFlatStyle = True
                numPrice.OverrideGlobalFlatStyle = True
                numVol.OverrideGlobalFlatStyle = True
                cboCallPut.OverrideGlobalFlatStyle = True
                If pBuySell = BuySell.Buy Then
                    pnlTicket.BackColor = Theme.Instance.Styles.BidDisplay.BackColor
                Else
                    pnlTicket.BackColor = Theme.Instance.Styles.OfferDisplay.BackColor
                End If
                numPrice.EditorBackColor = SystemColors.Window
                numPrice.EditorForeColor = SystemColors.WindowText
                numPrice.DropDownForeColor = SystemColors.WindowText
                ' The drop-down backgrounds copy pnlTicket.BackColor, so the panel colour must be
                ' set above before these lines run.
                numPrice.DropDownBackColor = pnlTicket.BackColor
                numVol.EditorBackColor = SystemColors.Window
                numVol.EditorForeColor = SystemColors.WindowText
                numVol.DropDownForeColor = SystemColors.WindowText
                numVol.DropDownBackColor = pnlTicket.BackColor
                lblTktCallPut.OverrideGlobalFlatStyle = True
                lblTktAccount.OverrideGlobalFlatStyle = True
                lblTktLimitPrice.OverrideGlobalFlatStyle = True
                lblTktVolume.OverrideGlobalFlatStyle = True
                cboAccount.OverrideGlobalFlatStyle = True
                cboAccount.BackColor = SystemColors.Window
                cboAccount.ForeColor = SystemColors.WindowText
                cboAccount.BorderColor = Color.Black
                cboAccount.OverrideGlobalFlatStyle = True
                cboAccount.DropDownBackColor = pnlTicket.BackColor
                cboAccount.DropDownOverBackColor = Color.FromArgb(182, 189, 210)
                cboAccount.DropDownDownBackColor = Color.FromArgb(133, 146, 181)
                cboAccount.BackColor = SystemColors.Window
                cboAccount.DropDownDisabledForeColor = Theme.Instance.Styles.FlatStyleDisabledDisplay.FontColor
                cboCallPut.OverrideGlobalFlatStyle = True
                cboCallPut.BackColor = SystemColors.Window
                cboCallPut.ForeColor = SystemColors.WindowText
                cboCallPut.BorderColor = Color.Black
                cboCallPut.OverrideGlobalFlatStyle = True
                cboCallPut.DropDownBackColor = pnlTicket.BackColor
                cboCallPut.DropDownOverBackColor = Color.FromArgb(182, 189, 210)
                cboCallPut.DropDownDownBackColor = Color.FromArgb(133, 146, 181)
                cboCallPut.BackColor = SystemColors.Window
                cboCallPut.DropDownDisabledForeColor = Theme.Instance.Styles.FlatStyleDisabledDisplay.FontColor
                acctSearch.OverrideGlobalFlatStyle = True
                acctSearch.BorderColor = bbSubmit.BorderColor
                acctSearch.DynamicImageMode = DynamicImageMode.TintImage
                acctSearch.ForeColor = Color.Black
            Else
                lblTktLimitPrice.OverrideGlobalFlatStyle = False
                lblMarket.OverrideGlobalFlatStyle = True
                lblTktVolume.OverrideGlobalFlatStyle = False
                lblTktAccount.OverrideGlobalFlatStyle = False
                numPrice.OverrideGlobalFlatStyle = False
                numVol.OverrideGlobalFlatStyle = False
                cboCallPut.OverrideGlobalFlatStyle = False
                cboAccount.OverrideGlobalFlatStyle = False
                If pBuySell = BuySell.Buy Then
                    lblMarket.ForeColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
                Else
                    lblMarket.ForeColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
                End If
                cbkGTC.ForeColor = Me.ForeColor
                bbCancel.OverrideGlobalFlatStyle = False
                bbSubmit.OverrideGlobalFlatStyle = False
                bbTicket.OverrideGlobalFlatStyle = False
                pnlTicket.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
                lblTktCallPut.OverrideGlobalFlatStyle = False
                lblTktAccount.OverrideGlobalFlatStyle = False
                lblTktLimitPrice.OverrideGlobalFlatStyle = False
                lblTktVolume.OverrideGlobalFlatStyle = False
                acctSearch.OverrideGlobalFlatStyle = False
            End If
        End Sub

#Region "RefreshGrid"

        ''' <summary>
        ''' Wraps Refresh in a parameterless method so it can be passed as a MethodInvoker to
        ''' GUIInvoke.
        ''' </summary>
        Private Sub RefreshGrid()
            pgMarkets.Refresh()
        End Sub

#End Region

#Region "OnCoreSettingsChanged"

        ''' <summary>
        ''' SettingType is a flag set tested with And, so a single call can apply both the Display
        ''' and the Global parts.
        ''' </summary>
        Protected Overrides Sub OnCoreSettingsChanged(SettingType As Settings.DefaultSettings.SettingType)
            Dim blnLoadRows As Boolean

            If (SettingType And Settings.DefaultSettings.SettingType.Display) = Settings.DefaultSettings.SettingType.Display Then
                ' One font is built from the tab display settings and shared by the tab picker,
                ' the tools button, the left volume box and the summary.
                Dim newFont As New Font(TabPicker1.Font.FontFamily, SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontSize, SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontStyle)

                TabPicker1.Font = newFont
                tssbTools.Font = newFont
                numLeftVolume.Font = newFont
                mobSummary.Font = newFont

                Me.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                Me.BackColor = Theme.Instance.Styles.FormDisplay.BackColor
                ' The ticket colour follows the side of the first pending order action; with no
                ' pending ticket it is Undefined, which selects the flat-style mode of
                ' SetTicketColor.
                Dim lBuySell As BuySell = BuySell.Undefined
                If (Not moOrderTicketSubmit Is Nothing) AndAlso (moOrderTicketSubmit.Count > 0) Then
                    Dim loAction As OrderSubmitAction = moOrderTicketSubmit(0)
                    lBuySell = loAction.BuySell
                End If
                moCallsBackground = System.Drawing.Color.Red
                SetTicketColor(lBuySell)
                SetGridStyles()
                ThemeController.ApplyThemeToTip(ttTips)
                ' The grid refresh goes through GUIInvoke so it runs on the GUI thread.
                GUIInvoke(Me, New MethodInvoker(AddressOf RefreshGrid), Nothing, True)
            End If

            If (SettingType And Settings.DefaultSettings.SettingType.Global) = Settings.DefaultSettings.SettingType.Global Then
                ' The keyboard ticket setting decides whether the ticket panel is shown, and the
                ' account combo is synchronised to the global account.
                pnlTicket.Visible = GlobalCore.Settings.OrderTicketSettings.KeyboardTicket
                moAccountComboController.SelectAccount(GlobalCore.Account)
                blnLoadRows = True
            End If
            ' After a Global change, each existing row's OptionGridRow2 in column 1 is passed back
            ' to AddRow as its array form.
            If blnLoadRows Then
                For Each oRow As GridRow In pgMarkets.Rows
                    Dim oGridRow As OptionGridRow2 = CType(oRow(1), OptionGridRow2)
                    pgMarkets.AddRow(oGridRow.ToArray)
                Next
            End If
        End Sub

#End Region

        ''' <summary>
        ''' The handler detaches itself first, so one completion is handled once per subscription.
        ''' It does nothing while disposing. Off the GUI thread it queues the work with BeginInvoke
        ''' and returns without waiting.
        ''' </summary>
        Private Sub OnMarketListComplete(ByVal poMarketList As MarketList)
            RemoveHandler moContract.Markets.MarketListComplete, AddressOf OnMarketListComplete
            If mbIsDisposing Then Return
            ' V-- get to the GUI thread if necessary
            If pgMarkets.InvokeRequired Then
                BeginInvoke(New MethodInvoker(AddressOf OnMarketListCompleteImp))
            Else
                OnMarketListCompleteImp()
            End If

        End Sub

        ''' <summary>
        ''' Removing the subscription handler before adding it again keeps a single
        ''' OnContractSubscriptionNeeded attachment if this runs more than once. The order is: build
        ''' the tabs, pick the underlying market for the selected expiry, subscribe, then signal
        ''' Loaded(True).
        ''' </summary>
        Private Sub OnMarketListCompleteImp()
            Tracing.InfoTrace("OptionBoardGrid2::OnMarketListComplete, Markets are loaded.")
            Try
                RemoveHandler moContract.ContractSubscriptionNeeded, AddressOf OnContractSubscriptionNeeded

                UpdateTapPicker()

                If TabPicker1.SelectedTab IsNot Nothing Then
                    ' DirectCast requires the tab's Tag to be a boxed Integer; a Tag of another
                    ' type throws and is caught below, skipping the subscription and Loaded(True).
                    Dim lExpiry As Integer = DirectCast(TabPicker1.SelectedTab.Tag, Integer)
                    SelectUnderlyingFuturesMarket(lExpiry)
                End If

                AddHandler moContract.ContractSubscriptionNeeded, AddressOf OnContractSubscriptionNeeded
                moContract.Subscribe(True, True)

                RaiseEvent Loaded(True)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Asks for both quotes and trades on the contract's subscription. While disposing, the
        ''' ByRef flags are left as the caller passed them.
        ''' </summary>
        Private Sub OnContractSubscriptionNeeded(ByVal poContract As DALLEDEX.APIPlus.Contract, ByRef pbQuotes As Boolean, ByRef pbTrades As Boolean)
            If mbIsDisposing Then Return
            pbQuotes = True
            pbTrades = True
        End Sub

        ''' <summary>
        ''' Adds one tab per contract expiry, keyed by the expiry date as text, showing the display
        ''' date and tagged with the date itself. A saved expiry is selected once and then cleared
        ''' to 0, so later rebuilds do not override the user's choice. For example, a restored value
        ''' N selects the tab keyed N.ToString(). If nothing is selected afterwards, the first tab
        ''' is used.
        ''' </summary>
        Private Sub UpdateTapPicker()
            Dim loSList As SortedList = New SortedList()

            Try
                TabPicker1.BeginUpdate()

                For Each oExpiry As ContractExpiry In moContract.Expiries
                    Dim date1 As Integer = oExpiry.ExpiryDate
                    Dim tab1 As New TabItem(date1.ToString(), oExpiry.ExpiryDateDisplay, Nothing, 50, New OptionBoardTabComparer())
                    tab1.Tag = oExpiry.ExpiryDate
                    TabPicker1.AddTab(tab1)
                Next

                ' restore previous selection situation
                If miRestoreExpiry > 0 Then
                    TabPicker1.SelectTab(miRestoreExpiry.ToString(), True)
                    miRestoreExpiry = 0
                End If
                If TabPicker1.SelectedTab Is Nothing AndAlso TabPicker1.Tabs.Count > 0 Then
                    TabPicker1.SelectTab(TabPicker1.Tabs.First(), True)
                End If

                ' The markets for the chosen expiry are shown, and wsbNew is enabled once there is
                ' an expiry to work with.
                If TabPicker1.SelectedTab IsNot Nothing Then
                    DisplayMarkets(CInt(TabPicker1.SelectedTab.Tag))
                    If Not wsbNew.Enabled Then
                        wsbNew.Enabled = True
                    End If
                End If
                ' Tab sizes are fitted to their text before EndUpdate, so the picker repaints once
                ' with final widths.
                TabPicker1.AutoSizeAllTabs()
                TabPicker1.EndUpdate()

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

    End Class

End Namespace
