' Handles clicks on the analyzer's report grid, exclusions grid and toolbar, and holds the helpers
' those handlers rely on for toolbar visibility, tooltips, captions and printing. A left click on
' a "Delta" row resolves the row's exchange, contract and market, falling back to the underlying
' fields for options. Unless the analyzer is view-only, it then either submits a limit hedge order
' at the top of book or opens a contract window with the hedge quantity. Slide and shift buttons
' change moConfig and rerun the report, and GetDescription builds the text used by PrintAnalyzer.
' Most handlers catch every exception and send it to the trace log.
Imports System.Drawing.Printing
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.Print
Imports DALLEDEX.T4Grid.Util

Namespace Portfolio
Partial Public Class frmOptionsAnalyzer
    Inherits frmCore
    Implements IConfigHost, IConfigurable

#Region " Event Procedures "
    ''' <summary>
    ''' Stores the hit into the shared moHitInfo field and then branches on the clicked row. A
    ''' "Delta" row, with an account available from the account combo, leads to the hedge or
    ''' contract-window path. Otherwise, a row carrying an AccountID switches the selected account.
    ''' </summary>
    Private Sub grdReport_MouseUpClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grdReport.MouseUp
        Try
            ' moHitInfo is also written by the exclusions grid on MouseDown, so it always reflects
            ' the latest hit test on either grid.
            moHitInfo = Me.grdReport.ComputeHitInfo(e.Location)
            If moHitInfo IsNot Nothing Then
                Dim lsRowName As String = ""
                Dim lsAcct As String = ""
                Dim loAcct As Account = Nothing

                ' AndAlso short-circuits the checks. If RowName is missing, is not exactly "Delta"
                ' (case-sensitive Equals), or no account can be obtained, control falls through to
                ' the AccountID test instead.
                If (moAnalysis.TryGetHitTestValues(Of String)(moHitInfo.Row, moHitInfo.Column, "RowName", lsRowName) AndAlso lsRowName.Equals("Delta") AndAlso Me.moAccountComboController.TryGetAccount(loAcct)) Then
                    Dim lsEx As String = ""
                    Dim lsCon As String = ""
                    Dim lsMon As String = ""
                    Dim loEx As Exchange = Nothing
                    Dim loCt As Contract = Nothing
                    Dim loMk As Market = Nothing
                    'get the market at the row, we need to this for market details
                    moAnalysis.TryGetHitTestValues(moHitInfo.Row, moHitInfo.Column, "ExchangeID_ContractWindow", lsEx)
                    moAnalysis.TryGetHitTestValues(moHitInfo.Row, moHitInfo.Column, "ContractID_ContractWindow", lsCon)
                    moAnalysis.TryGetHitTestValues(moHitInfo.Row, moHitInfo.Column, "MarketID_ContractWindow", lsMon)

                    GetMarketDetails(lsEx, lsCon, lsMon, loEx, loCt, loMk)

                    ' The underlying fields are tried only when both exchange and contract came
                    ' back Nothing; if just one of them resolved, no retry happens.
                    If loEx Is Nothing AndAlso loCt Is Nothing Then
                        'still nothing, then we might have an option

                        moAnalysis.TryGetHitTestValues(moHitInfo.Row, moHitInfo.Column, "UndExchangeID_ContractWindow", lsEx)
                        moAnalysis.TryGetHitTestValues(moHitInfo.Row, moHitInfo.Column, "UndContractID_ContractWindow", lsCon)
                        moAnalysis.TryGetHitTestValues(moHitInfo.Row, moHitInfo.Column, "UndMarketID_ContractWindow", lsMon)
                        Dim liExpiry As Integer = 0

                        ' liExpiry stays 0 if the row has no UndExpiry value, and it is used only
                        ' in the GetMarket fallback below.
                        moAnalysis.TryGetHitTestValues(moHitInfo.Row, moHitInfo.Column, "UndExpiry", liExpiry)

                        GetMarketDetails(lsEx, lsCon, lsMon, loEx, loCt, loMk)
                        ' Exchange and contract resolved but no market did, so the market is
                        ' looked up by expiry across all call/put types.
                        If loEx IsNot Nothing AndAlso loCt IsNot Nothing AndAlso loMk Is Nothing Then
                            'if we have exchange and contract info, then we might be able to get the next expiries contract
                            'for this future spread try to get the appropriate market
                            loMk = Reports.ReportBase.GetMarket(loEx.ExchangeID, loCt.ContractID, liExpiry, OptionsMath.CallPutType.All, "")
                        End If
                    End If

                    'decided to not do anything clicky when view only
                    Dim lbAnaViewOnly As Boolean = Settings.SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.ViewOnlyAnalyzer
                    ' ViewOnlyAnalyzer is read on every click, so a change to that setting applies
                    ' from the next click. Nothing at all happens without a resolved exchange.
                    If (Not loEx Is Nothing AndAlso Not lbAnaViewOnly) Then
                        ' Only a left-button click outside a group header acts; right clicks and
                        ' header clicks do nothing further.
                        If (Not moHitInfo Is Nothing AndAlso Not moHitInfo.InGroupHeader AndAlso e.Button = MouseButtons.Left) Then
                            Dim liHedgeQuantity As Integer = 0
                            Dim liHedgeQtyAbs As Integer = 0

                            ' The sign of the hedge quantity picks the side and its absolute value
                            ' is the order size. For example, -5 buys 5 and +3 sells 3.
                            liHedgeQuantity = GetHedgeQuantityFromHitInfo(moHitInfo)
                            liHedgeQtyAbs = Math.Abs(liHedgeQuantity)

                            ' The price-prompt order path needs a market with depth and the
                            ' PricePrompt entry method; in any other case a contract window is
                            ' opened instead. A hedge quantity of 0 matches neither branch below,
                            ' so no order is submitted on that path.
                            If (Not loMk Is Nothing AndAlso Not loMk.GetDepth Is Nothing AndAlso Settings.SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.EntryMethodAnalyzerContractMonth = Options.GlobalConfig.OptionsClickTradingConfig.EntryMethodsCWPP.PricePrompt) Then
                                Dim loSelectionRect = Rectangle.Empty
                                Dim lbIsBid = False
                                Dim loBuySell As BuySell = Nothing
                                Dim loPrice? As Price = Nothing
                                Dim lbSelectBestBidOffer As Boolean = False
                                Dim liPricePromptLevels As Integer = Settings.SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.PricePromptLevelsFutures
                                ' The submit object is tagged with the analyzer as its order
                                ' source, and the side, price and quantity are added to it below.
                                Dim loOrderSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.OptsAnalyzer)
                                ' The cell rectangle is in grid coordinates and is converted to
                                ' screen coordinates for SubmitOrder. If it is empty,
                                ' loSelectionRect stays Rectangle.Empty.
                                Dim loCellRect As Rectangle = Me.grdReport.GetCellRect(moHitInfo.Row, moHitInfo.Column)

                                If (Not loCellRect.IsEmpty) Then
                                    loSelectionRect = New Rectangle(Me.grdReport.PointToScreen(loCellRect.Location), loCellRect.Size)
                                End If
                                ' A negative hedge quantity buys at the displayed best offer, with
                                ' best-bid/offer selection off.
                                If liHedgeQuantity < 0 Then
                                    'buy flow to hedge
                                    loBuySell = BuySell.Buy
                                    loPrice = loMk.GetDepth.DisplayBestOffer.Price
                                    lbSelectBestBidOffer = False
                                    loOrderSubmit.Add(loAcct, loMk, loBuySell, PriceType.Limit, TimeType.Normal, liHedgeQtyAbs, loPrice, , , , , , GlobalCore.IsPrimaryUser)

                                    ' Confirmation starts as Immediate and changes only when the
                                    ' global setting is ConfirmPanelOnly, so every other setting
                                    ' results in Immediate here.
                                    Dim loTradeConfirmations As TradeConfirm = TradeConfirm.Immediate
                                    If GlobalCore.Settings.OrderEntrySettings.TradeConfirmations = TradeConfirm.ConfirmPanelOnly Then
                                        'if Global config is set to Confirm Panel only - then we use it
                                        loTradeConfirmations = TradeConfirm.ConfirmPanelOnly
                                    End If
                                    ' The price prompt shows the number of levels from the futures
                                    ' setting and uses the account label's font.
                                    GlobalCore.SubmitOrder(Me, loOrderSubmit, Nothing, loSelectionRect, False, liPricePromptLevels, lblAccount.Font, loTradeConfirmations, lbSelectBestBidOffer)
                                ElseIf liHedgeQuantity > 0 Then
                                    'sell flow to hedge
                                    loBuySell = BuySell.Sell
                                    ' A positive hedge quantity sells at the displayed best bid,
                                    ' and lbSelectBestBidOffer is True on this side only.
                                    loPrice = loMk.GetDepth.DisplayBestBid.Price
                                    lbSelectBestBidOffer = True
                                    'getting up the final details for submt
                                    loOrderSubmit.Add(loAcct, loMk, loBuySell, PriceType.Limit, TimeType.Normal, liHedgeQtyAbs, loPrice, , , , , , GlobalCore.IsPrimaryUser)

                                    ' The confirmation choice is made the same way as on the buy
                                    ' side.
                                    Dim loTradeConfirmations As TradeConfirm = TradeConfirm.Immediate
                                    If GlobalCore.Settings.OrderEntrySettings.TradeConfirmations = TradeConfirm.ConfirmPanelOnly Then
                                        'if Global config is set to Confirm Panel only - then we use it
                                        loTradeConfirmations = TradeConfirm.ConfirmPanelOnly
                                    End If
                                    GlobalCore.SubmitOrder(Me, loOrderSubmit, Nothing, loSelectionRect, False, liPricePromptLevels, lblAccount.Font, loTradeConfirmations, lbSelectBestBidOffer)
                                End If
                            ElseIf (Not loMk Is Nothing) Then

                                ' A market is known but the price-prompt path does not apply, so
                                ' the contract window opens on that market with the absolute hedge
                                ' quantity, which can be 0.
                                GlobalCore.NewContractWindow(Nothing, loMk.Contract, loMk.MarketID, loAcct.AccountID, liHedgeQtyAbs, "")
                            ElseIf (Not loCt Is Nothing AndAlso loMk Is Nothing) Then
                                'means no market was found just open contract window, newContractWindow will just use contract and first market
                                GlobalCore.NewContractWindow(Nothing, loCt, "", loAcct.AccountID, liHedgeQtyAbs, "")
                            End If
                        End If
                    End If

                ElseIf moAnalysis.TryGetHitTestValues(Of String)(moHitInfo.Row, moHitInfo.Column, "AccountID", lsAcct) Then
                    ' Clicking a row that carries an AccountID switches the analysis account in
                    ' the account combo.
                    moAccountComboController.SelectAccount(lsAcct)
                End If
            End If
        Catch ex As Exception
            ' Errors are logged and the click is otherwise ignored, so a failed lookup or submit
            ' leaves the form open.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try


    End Sub
    ''' <summary>
    ''' Only records the hit on the exclusions grid; no action is taken on this grid's clicks.
    ''' </summary>
    Private Sub grdExclusions_MouseDownClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grdExclusions.MouseDown
        Try
            moHitInfo = Me.grdExclusions.ComputeHitInfo(e.Location)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub


    Private Sub grdExclusions_RowCountChanged(ByVal sender As System.Object, ByVal e As DALLEDEX.T4Grid.RowCountChangedEventArgs) Handles grdExclusions.RowCountChanged
        Try
            ' The lower split panel holding the exclusions is hidden while the grid shows no rows
            ' and reappears as soon as any row is displayed.
            splSplit.Panel2Collapsed = (e.DisplayRows = 0)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub


    Private Sub grdExclusions_CustomDrawColumnHeaderCell(ByVal sender As Object, ByVal e As DALLEDEX.T4Grid.CustomDrawHeaderCellEventArgs) Handles grdExclusions.CustomDrawColumnHeaderCell
        Try
            ' Exclusion column headers are drawn red with black text on every draw, so the two
            ' grids are easy to tell apart.
            e.Style.BackColor = Color.Red
            e.Style.ForeColor = Color.Black
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Opens the general properties editor with this form as its only config host, placed as a
    ''' popup next to the button.
    ''' </summary>
    Private Sub btnProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnProperties.Click
        Try
            ' Configuration 
            Dim loForm As New DALLEDEX.T4Screen2.Properties.frmGeneralProperties(New IConfigHost() {Me})
            ' No need to expand groups. 
            loForm.grdConfigEditor.GridControl.GroupCollapseMode = GroupCollapseMode.None
            ' The button bounds are relative to the tsTools strip, so they are converted through
            ' tsTools to get the screen rectangle used to place the popup.
            Dim loRectangle As New Rectangle(tsTools.PointToScreen(btnProperties.Bounds.Location), btnProperties.Size)

            PopupHelper.ShowPopup(Me, loForm, APIPlus.Util.GetPopupDesktopLocation(loRectangle, loForm))
        Catch ex As Exception
            ' This handler logs through Tracing.ErrorTrace instead of TraceException.
            Tracing.ErrorTrace("frmOptionAnalyzer.btnProperities_Click(), Error: {0}", ex)
        End Try
    End Sub


    Private Sub btnCollapse_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnCollapse.MouseUp
        Try
            ' Acts only on the report grid; the exclusions grid is left as it is.
            grdReport.CollapseAllGroups()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub btnExpand_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnExpand.MouseUp
        Try
            grdReport.ExpandAllGroups()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub btnSlideUnitsIncrease_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnSlideUnitsIncrease.MouseUp
        Try
            ' Each click changes SlideUnits by exactly one and reruns the report straight away; no
            ' bound is applied in this handler.
            moConfig.SlideUnits += 1
            RunReport()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub btnSlideUnitsDecrease_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnSlideUnitsDecrease.MouseUp
        Try
            ' Mirrors the increase button and also reruns the report on every click.
            moConfig.SlideUnits -= 1
            RunReport()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


    Private Sub btnCenterAnalyzer_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnCenterAnalyzer.MouseUp
        ' There is no Try block here because SetCenterAnalyzer catches and logs its own errors.
        SetCenterAnalyzer()
    End Sub
    Private Sub btnShiftHigher_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnShiftHigher.MouseUp
        Try
            ' SlideShift moves one step per click and returns to 0 through SetCenterAnalyzer. For
            ' example, two Higher clicks give 2, and Center resets it to 0.
            moConfig.SlideShift += 1
            RunReport()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub btnShiftLower_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnShiftLower.MouseUp
        Try
            moConfig.SlideShift -= 1
            RunReport()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
    Private Sub btnExpandAllToolstrips_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnExpandAllToolstrips.MouseUp
        ' Toggles the stored flag first, so SetExpandControlsOnToolStrip syncs the button's
        ' checked state and the optional items to the new value.
        moConfig.ApplyExpandedToolbar = Not moConfig.ApplyExpandedToolbar
        SetExpandControlsOnToolStrip()
    End Sub


#End Region
#Region " Support Procedures "
    ''' <summary>
    ''' Expand and collapse are always shown or hidden together.
    ''' </summary>
    Private Sub HideCollapseExpandButtons(Hide As Boolean)
        Try
            btnExpand.Visible = Not Hide
            btnCollapse.Visible = Not Hide
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' The five slide and shift controls are shown or hidden together.
    ''' </summary>
    Private Sub HideControls(hide As Boolean)
        Try
            btnShiftLower.Visible = Not hide
            btnCenterAnalyzer.Visible = Not hide
            btnShiftHigher.Visible = Not hide
            btnSlideUnitsIncrease.Visible = Not hide
            btnSlideUnitsDecrease.Visible = Not hide

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The messages strip is opened (AutoSize on) exactly when at least one label that
    ''' UpdateVisibiltyForWarnings makes visible would be shown. That covers a non-Undefined mode, a
    ''' step interval other than UnderlyingBucket, non-current inventory outside Settlement,
    ''' account-specific what-if, weighting, or disabled live updates. When none of these hold, it
    ''' stays at zero height.
    ''' </summary>
    Private Sub UpdateVisibilityforToolstrip()
        ' The strip is collapsed on every call, so once every condition returns to its default the
        ' strip hides again.
        tsMessages.AutoSize = False
        tsMessages.Height = 0

        If Not (moConfig.AnalyzerMode = Config.AnalyzerFormConfig.AnalyzerModeType.Undefined AndAlso
           moConfig.StepIntervalOverrideType = Config.AnalyzerFormConfig.StepIntervalOverrideModeType.UnderlyingBucket AndAlso
           (moConfig.TradeDataType = Config.AnalyzerFormConfig.TypeOfTradeData.CurrentTradeDate OrElse Me.moConfig.AnalyzerMode = Config.AnalyzerFormConfig.AnalyzerModeType.Settlement) AndAlso
           (Me.moConfig.ApplyWhatIf = False OrElse moAnalysis.CurrentReport.AccountSpecific = False) AndAlso Me.moConfig.ApplyWeight = False) OrElse moConfig.DisableLiveMarketUpdates Then
            tsMessages.AutoSize = True
        End If

    End Sub
    Private Sub UpdateVisibiltyForWarnings()

        ' Each label flags one setting that differs from its default, using the same conditions as
        ' UpdateVisibilityforToolstrip.
        lblWarningAnalyzerMode.Visible = (Not moConfig.AnalyzerMode = Config.AnalyzerFormConfig.AnalyzerModeType.Undefined)
        lblWarningStepIntervalMode.Visible = (Not moConfig.StepIntervalOverrideType = Config.AnalyzerFormConfig.StepIntervalOverrideModeType.UnderlyingBucket)
        ' Settlement mode suppresses the inventory warning, matching GetDescription, which keeps
        ' the previous-inventory wording in that mode.
        lblWarningInventoryType.Visible = (Not moConfig.TradeDataType = Config.AnalyzerFormConfig.TypeOfTradeData.CurrentTradeDate AndAlso Not moConfig.AnalyzerMode = Config.AnalyzerFormConfig.AnalyzerModeType.Settlement)
        ' What-if is flagged only when the current report is account specific, so what-if on a
        ' report that is not account specific shows no label.
        lblWarningWhatIf.Visible = (Me.moConfig.ApplyWhatIf AndAlso moAnalysis.CurrentReport.AccountSpecific)
        lblWarningWeighted.Visible = Me.moConfig.ApplyWeight
        lblWarningDisableLive.Visible = Me.moConfig.DisableLiveMarketUpdates

    End Sub
    ''' <summary>
    ''' The order matters: the shift is cleared and the report rerun before CenteringRequired is
    ''' set, so that RunReport call still sees the flag's earlier value.
    ''' </summary>
    Private Sub SetCenterAnalyzer()
        Try
            moConfig.SlideShift = 0
            RunReport()
            moConfig.CenteringRequired = True
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
    Private Sub SetExpandControlsOnToolStrip()
        Try
            ' Checked is written only when it differs from the config value.
            If moConfig.ApplyExpandedToolbar <> btnExpandAllToolstrips.Checked Then
                btnExpandAllToolstrips.Checked = moConfig.ApplyExpandedToolbar
            End If
            ' The print, new-window and views items appear only while the expanded toolbar is on.
            tssbPrint.Visible = moConfig.ApplyExpandedToolbar
            wsbNew.Visible = moConfig.ApplyExpandedToolbar
            ddbViews.Visible = moConfig.ApplyExpandedToolbar
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub
    ''' <summary>
    ''' The ShowTooltips global setting turns the tooltip component and each item's AutoToolTip on
    ''' or off. Tooltip texts are looked up in ResourceManager with the English text as the key.
    ''' </summary>
    Private Sub SetToolTips()
        Try
            ttTips.Active = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            ' Item tooltips are turned off for the whole view and messages strips.
            tsViewTools.ShowItemToolTips = False
            tsMessages.ShowItemToolTips = False
            btnProperties.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            ddbViews.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            tssbPrint.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            lblAccount.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            btnExpand.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            btnCollapse.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            btnShiftLower.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            btnCenterAnalyzer.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            btnShiftHigher.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            btnSlideUnitsIncrease.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            btnSlideUnitsDecrease.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            wsbNew.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips

            btnProperties.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Properities and settings.")
            btnExpandAllToolstrips.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Expand and collapse the toolstrips.")
            wsbNew.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Create new windows.")
            tssbPrint.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Print.")
            lblAccount.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Account used for analysis.")
            btnExpand.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Expand all groups.")
            btnCollapse.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Collpase all groups.")
            btnShiftLower.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Lower steps.")
            btnCenterAnalyzer.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Center on current futures applied.")
            btnShiftHigher.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Higher steps.")
            btnSlideUnitsIncrease.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Add steps.")
            btnSlideUnitsDecrease.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Remove steps.")
            ' Set after its text, so this button shows no automatic tooltip.
            btnExpandAllToolstrips.AutoToolTip = False

            ' Runs last, and it ends by setting ddbViews.AutoToolTip to True whatever ShowTooltips
            ' holds.
            SetToolTipsForTSViews()

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub


    ''' <summary>
    ''' Rebuilds the views drop-down tooltip from the current view name. For a view called Spreads
    ''' and untranslated resources, it produces " ' Spreads ' view: press to change view".
    ''' </summary>
    Public Sub SetToolTipsForTSViews()
        Try
            tsViewTools.ShowItemToolTips = False
            ' AutoToolTip is off while the text is replaced and turned back on afterwards.
            ddbViews.AutoToolTip = False
            Dim lsViewName = moViewConfig.ViewName
            Dim lsView = ResourceManager.GetResourceString(Me.GetType, "view")
            Dim lsToolTip = ResourceManager.GetResourceString(Me.GetType, "press to change view")
            Dim lsFullToolTip = String.Format(" ' {0} ' {1}: {2}", lsViewName, lsView, lsToolTip)
            ddbViews.ToolTipText = lsFullToolTip
            ddbViews.AutoToolTip = True
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds either a short window caption (ForCaption) or a long header listing inventory, mode,
    ''' weighting and what-if settings. Every colon is replaced by a space before returning, and an
    ''' exception gives back whatever text had been built (empty unless it fails after the replace).
    ''' </summary>
    Private Function GetDescription(ForCaption As Boolean, ShowTimeDate As Boolean) As String
        Dim lsReturn As String = ""

        Try
            Dim loDdTab As DropDownItem = ddTabs.DropDownItem
            ' The tab part is the text of the checked tab item.
            Dim lsTab As String = loDdTab.TextChecked
            Dim lsAcct As String = ""
            Dim loAcct As Account = Nothing

            ' An account number appears only when the current report is account specific and the
            ' combo supplies an account; otherwise the account part is left out of both formats.
            If moAnalysis.CurrentReport.AccountSpecific Then
                If moAccountComboController IsNot Nothing AndAlso moAccountComboController.TryGetAccount(loAcct) Then
                    lsAcct = loAcct.AccountNumber
                End If
            End If

            Dim lsDt As String = ""
            If ShowTimeDate Then lsDt = String.Format("{0:yyymmd HHmmss}", HighResolutionDateTime.Now)

            ' The what-if prefix carries a trailing space, and each adjustment below starts with
            ' its own leading space.
            Dim lsWhatIf As String = String.Format("{0} ", ResourceManager.GetResourceString(Me.GetType, "What If:"))
            Dim lsVol As String = String.Empty
            Dim lsDte As String = String.Empty
            Dim lsSif As String = String.Empty
            Dim lsMinDte As String = String.Empty
            Dim lsNone As String = String.Empty

            'Portfolio Analysis
            Dim lsTitle = ResourceManager.GetResourceString(Me.GetType, "WELVANIX T4 Options Pro")
            Dim lsGroup = ResourceManager.GetResourceString(Me.GetType, "Group")
            Dim lsAnalysis = ResourceManager.GetResourceString(Me.GetType, "Portfolio Analysis")
            Dim lsAnalysisMode = ResourceManager.GetResourceString(Me.GetType, "Mode")


            Dim lsWeight = ResourceManager.GetResourceString(Me.GetType, "Weightings Applied")
            Dim lbWeightApplied = Me.moConfig.ApplyWeight
            Dim lbWhatIfApplied = Me.moConfig.ApplyWhatIf
            ' Any mode other than Undefined counts as settlement here, including PrelimSettlement.
            Dim lbIsSettlement = Me.moConfig.AnalyzerMode <> Config.AnalyzerFormConfig.AnalyzerModeType.Undefined

            ' The inventory text defaults to Previous Inventory. It becomes Current or All only
            ' outside Settlement mode and only for those two trade data types.
            Dim lsInventory As String = ResourceManager.GetResourceString(Me.GetType, "Previous Inventory")
            Dim lsModeType As String = Nothing

            If Not moConfig.AnalyzerMode = Config.AnalyzerFormConfig.AnalyzerModeType.Settlement Then
                Select Case Me.moConfig.TradeDataType
                    Case Config.AnalyzerFormConfig.TypeOfTradeData.CurrentTradeDate
                        lsInventory = ResourceManager.GetResourceString(Me.GetType, "Current Inventory")
                    Case Config.AnalyzerFormConfig.TypeOfTradeData.Undefined
                        lsInventory = ResourceManager.GetResourceString(Me.GetType, "All Inventory")
                End Select
            End If

            Select Case moConfig.AnalyzerMode
                Case Config.AnalyzerFormConfig.AnalyzerModeType.Settlement
                    lsModeType = ResourceManager.GetResourceString(Me.GetType, "Settlement Mode")
                Case Config.AnalyzerFormConfig.AnalyzerModeType.PrelimSettlement
                    lsModeType = ResourceManager.GetResourceString(Me.GetType, "Prelim Settlement Mode")
            End Select

            If ForCaption Then
                Dim lsView = moViewConfig.ViewName
                ' Long view names are cut so the caption stays short. A 20-character name becomes
                ' its first 12 characters plus "...", while names of 13 to 15 characters are kept
                ' whole.
                If lsView.Length > 15 Then
                    lsView = lsView.Substring(0, 12) & "..."
                End If
                If Not String.IsNullOrWhiteSpace(lsAcct) Then

                    lsReturn = String.Format("{0} - {1} - {2}  [ {3} ]", lsView, lsTab, lsAnalysis, lsAcct)
                Else
                    lsReturn = String.Format("{0} - {1} - {2}", lsView, lsTab, lsAnalysis)
                End If
            Else
                Dim loTitleList As New List(Of String)

                'build list of additions to the caption/description
                If Not String.IsNullOrWhiteSpace(lsAcct) Then
                    loTitleList.Add(String.Format("{0} - {1} for {2}'s {3} [ {4} ]", lsTitle, lsAnalysis, lsAcct, lsTab, lsInventory))
                Else
                    loTitleList.Add(String.Format("{0} - {1} {2} [ {3} ]", lsTitle, lsAnalysis, lsTab, lsInventory))
                End If

                If lbIsSettlement Then
                    loTitleList.Add(String.Format("{0}", lsModeType))
                End If

                If lbWeightApplied Then
                    loTitleList.Add(String.Format("{0}", lsWeight))
                End If
                If lbWhatIfApplied Then
                    ' With no adjustments (volatility, DTE and min DTE all 0 and SIF 1), the
                    ' what-if part reads "None".
                    If moConfig.WhatIfVolatility = 0 AndAlso moConfig.WhatIfDTE = 0 AndAlso moConfig.WhatIfMinDTEToAnalyze = 0 AndAlso moConfig.WhatIfSlideIncrementFactor = 1 Then
                        lsNone = String.Format("{0} ", ResourceManager.GetResourceString(Me.GetType, "None"))
                    Else
                        If Not moConfig.WhatIfVolatility = 0 Then
                            Dim lsLabel = ""

                            ' The percent sign goes on the label, so 5 as a percentage gives " Vol
                            ' Adj%=5". After colons are replaced, the entry reads "What If   Vol
                            ' Adj%=5".
                            If moConfig.WhatIfVolatilityIsPercentage Then
                                lsLabel = String.Format("{0}%", ResourceManager.GetResourceString(Me.GetType, "Vol Adj"))
                            Else
                                lsLabel = String.Format("{0}", ResourceManager.GetResourceString(Me.GetType, "Vol Adj"))
                            End If
                            Dim lsValue = moConfig.WhatIfVolatility.ToString
                            lsVol = String.Format(" {0}={1}", lsLabel, lsValue)
                        End If
                        If Not moConfig.WhatIfDTE = 0 Then
                            Dim lsLabel = ResourceManager.GetResourceString(Me.GetType, "DTE Adj")
                            Dim lsValue = moConfig.WhatIfDTE.ToString
                            lsDte = String.Format(" {0}={1}", lsLabel, lsValue)
                        End If
                        If Not moConfig.WhatIfMinDTEToAnalyze = 0 Then
                            Dim lsLabel = ResourceManager.GetResourceString(Me.GetType, "Min DTE")
                            Dim lsValue = moConfig.WhatIfMinDTEToAnalyze.ToString
                            lsMinDte = String.Format(" {0}={1}", lsLabel, lsValue)
                        End If
                        If Not moConfig.WhatIfSlideIncrementFactor = 1 Then
                            Dim lsLabel = ResourceManager.GetResourceString(Me.GetType, "SIF")
                            Dim lsValue = moConfig.WhatIfSlideIncrementFactor.ToString
                            lsSif = String.Format(" {0}={1}", lsLabel, lsValue)
                        End If
                    End If

                    loTitleList.Add(String.Format("{0}{1}{2}{3}{4}{5}", lsWhatIf, lsVol, lsDte, lsMinDte, lsSif, lsNone))
                End If
                ' This branch always adds the title entry first, so the list is never empty here
                ' and the parts are joined with " - ".
                If loTitleList.Count > 0 Then
                    lsReturn = String.Join(" - ", loTitleList)
                    If ShowTimeDate Then
                        ' The timestamp follows a closing bracket, and any colons in its text are
                        ' also turned into spaces below.
                        lsReturn = String.Format("{0} ] {1}", lsReturn, HighResolutionDateTime.Now)
                    Else
                        lsReturn = String.Format("{0}", lsReturn)
                    End If
                End If
            End If
            ' Applied to both formats, so account numbers, view names or resource texts containing
            ' colons change as well.
            lsReturn = lsReturn.Replace(":", " ")
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return lsReturn
    End Function

    Private Sub ddTabs_CheckedChanged(ByVal sender As System.Object, ByVal poDropDownItem As DropDownItem) Handles ddTabs.CheckedChanged
        ' Changing the checked tab reruns the report for the newly chosen tab.
        RunReport()
    End Sub

    ''' <summary>
    ''' Prints the report grid with all rows expanded, no extra styling and fitted to page width.
    ''' The header is the long description with a timestamp.
    ''' </summary>
    Private Sub PrintAnalyzer()
        Try
            Const llPrintOptions As PrintDocRows = PrintDocRows.Expanded
            Const llStyleOptions As PrintDocStyles = PrintDocStyles.None
            Const llFittingOptions As PrintDocFitting = PrintDocFitting.FitToWidth
            Dim lsDescription As String = GetDescription(False, True)
            Dim loPrintDoc As PrintDocument
            loPrintDoc = grdReport.GetPrintDocument(llPrintOptions, llStyleOptions, llFittingOptions, lsDescription)

            ' The built document is handed to the shared print routine with this form as its
            ' owner.
            modGlobal.PrintDocument(loPrintDoc, Me)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub
#End Region

End Class

End Namespace
