' Saves the quote board's layout to XML, restyles the control when core settings change, follows
' markets and accounts broadcast by other windows in the same share group, and copies RTD or DDE
' links to the clipboard. SaveSettings writes the grid, chart, filter and config objects first,
' then, unless a minimal save is asked for, one Tab element per tab button holding its groups,
' sorts and markets. OnCoreSettingsChanged tests flag bits and calls SetTicketColor to colour the
' keyboard order ticket. Every grid row carries its MarketGridRow in cell index 2, which each
' method here reads. The copy-link handlers act on the row and column held in moMouseRow and
' moMouseCol.
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.APIPlus
Imports DALLEDEX.APIPlus.WindowInfoShare
Imports DALLEDEX.T4Screen2.Settings
Imports DALLEDEX.T4Screen2.QuoteBoard.Config
Imports DALLEDEX.T4Chart
Imports DALLEDEX.T4Screen2.Properties.Config
Imports System.Text
Imports DALLEDEX.T4Screen2.Settings.DefaultSettings

Namespace QuoteBoard
Partial Public Class QuoteBoardGrid
    Inherits ctlCoreBase
    Implements IConfigHost
    Implements ISettings

    ''' <summary>
    ''' Shadows hides any same-named members of ctlCoreBase, so code in this class reads these
    ''' fields; both must be non-Nothing before either copy-link handler does anything.
    ''' </summary>
    Private Shadows moMouseRow As GridRow
    Private Shadows moMouseCol As GridColumn

#Region " Overridables "
#Region " Settings "

    ''' <summary>
    ''' When pblnMinimum is True, only control-level settings are written and the per-tab Tab and
    ''' Market elements are skipped. Errors are traced rather than thrown, so a failure part-way
    ''' leaves poNode holding whatever was appended before it.
    ''' </summary>
    Public Overloads Sub SaveSettings(ByVal poNode As Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
        Try
            ReindexRows()
            pgMarkets.SaveSettings(poNode)

            ConfigUtil.SaveConfigSettings(moDisplayConfig, poNode)
            QuoteBoardChart1.SaveSettings(poNode, pblnMinimum)

            ' Comparison chart visibility and height are stored as the attributes CCVis and CCh.
            SaveAttribute(poNode, "CCVis", tsbComparisonChart.Checked)
            SaveAttribute(poNode, "CCh", miChartHeight)

            ' The lock state is saved here; tscbLockSort_CheckedChanged applies it to the grid's
            ' sorting, sizing and dragging.
            SaveAttribute(poNode, "Locked", tscbLock.Checked)

            ' A "Print" tool is not persisted, and a Nothing tag writes no Tool attribute at all.
            If tssbTools.Tag IsNot Nothing AndAlso CType(tssbTools.Tag, String) <> "Print" Then
                SaveAttribute(poNode, "Tool", CType(tssbTools.Tag, String))
            End If

            tsmfMarketFilter.SaveSettings(poNode)

            ConfigUtil.SaveConfigSettings(moKeyboardTicketConfig, poNode)
            ConfigUtil.SaveConfigSettings(moQuoteboardConfig, poNode)
            ConfigUtil.SaveConfigSettings(moWindowInfoShareConfig, poNode)
            If Not pblnMinimum Then
                Dim soID As String = ""

                For Each moItem As ToolStripItem In tsTabs.Items
                    ' Only ToolStripBetterButton items are tabs; tsbAddTab is excluded even though
                    ' it has the same type.
                    If TypeOf moItem Is ToolStripBetterButton AndAlso moItem IsNot tsbAddTab Then
                        Dim moTabItem As ToolStripBetterButton = moItem
                        ' The checked tab is the one on screen, so its TabState is refreshed
                        ' through UpdateTabState before its Tag is read; other tabs keep whatever
                        ' state their Tag already holds.
                        If moTabItem.Checked Then
                            UpdateTabState(moTabItem)
                        End If

                        ' TryCast yields Nothing when the Tag is not a TabState; such a tab is
                        ' saved with Grouped="False" and no Groups or Columns children.
                        Dim moTabState As TabState = TryCast(moTabItem.Tag, TabState)

                        Dim moTabNode As Xml.XmlNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Tab", "")

                        Dim moNameAttrib As Xml.XmlAttribute = poNode.OwnerDocument.CreateAttribute("Name")
                        Dim moIDAttrib As Xml.XmlAttribute = poNode.OwnerDocument.CreateAttribute("ID")
                        Dim moGroupedAttrib As Xml.XmlAttribute = poNode.OwnerDocument.CreateAttribute("Grouped")
                        moNameAttrib.Value = moTabItem.Text
                        ' The ID is the button's Name, the same value market rows carry in TabID
                        ' and that the row scan below matches on.
                        moIDAttrib.Value = moTabItem.Name

                        If moTabState IsNot Nothing AndAlso moTabState.IsGrouped Then
                            moGroupedAttrib.Value = Boolean.TrueString
                        Else
                            moGroupedAttrib.Value = Boolean.FalseString
                        End If

                        moTabNode.Attributes.Append(moNameAttrib)
                        moTabNode.Attributes.Append(moIDAttrib)
                        moTabNode.Attributes.Append(moGroupedAttrib)

                        ' A Groups element is written only for a grouped tab that has at least one
                        ' group definition.
                        If moTabState IsNot Nothing AndAlso moTabState.IsGrouped AndAlso moTabState.GroupDefintions IsNot Nothing AndAlso moTabState.GroupDefintions.Count > 0 Then
                            Dim moGroupsNode As Xml.XmlNode = poNode.OwnerDocument.CreateElement("Groups")
                            moTabNode.AppendChild(moGroupsNode)

                            For Each lnGroup As Integer In moTabState.GroupDefintions.Keys
                                Dim goElm As Xml.XmlElement = poNode.OwnerDocument.CreateElement("Group")
                                goElm.SetAttribute("index", lnGroup.ToString)
                                goElm.SetAttribute("label", moTabState.GroupDefintions(lnGroup).Name)

                                ' An empty colour is omitted; otherwise it is stored as a signed
                                ' ARGB integer, for example opaque red becomes -65536.
                                If Not moTabState.GroupDefintions(lnGroup).Color.IsEmpty Then
                                    goElm.SetAttribute("color", moTabState.GroupDefintions(lnGroup).Color.ToArgb.ToString)
                                End If

                                ' Collapsed is written only when True, so a missing attribute
                                ' means the group is expanded.
                                If moTabState.GroupDefintions(lnGroup).Collapsed Then
                                    goElm.SetAttribute("collapsed", moTabState.GroupDefintions(lnGroup).Collapsed.ToString)
                                End If

                                moGroupsNode.AppendChild(goElm)
                            Next
                        End If

                        ' Sorts are written in list order as Sort elements, with the direction
                        ' stored as the enum's name.
                        If moTabState IsNot Nothing AndAlso moTabState.ColumSorts IsNot Nothing AndAlso moTabState.ColumSorts.Count > 0 Then
                            Dim moColumnSortNode As Xml.XmlElement = poNode.OwnerDocument.CreateElement("Columns")
                            moTabNode.AppendChild(CType(moColumnSortNode, Xml.XmlNode))

                            For Each loItem As ColumnSort In moTabState.ColumSorts
                                Dim moSortNode As Xml.XmlElement = poNode.OwnerDocument.CreateElement("Sort")
                                moSortNode.SetAttribute("colname", loItem.ColumnName)
                                moSortNode.SetAttribute("dir", loItem.SortDirection.ToString)
                                moColumnSortNode.AppendChild(moSortNode)
                            Next
                        End If

                        ' Only the checked tab gets a Selected="True" attribute; unchecked tabs
                        ' have no Selected attribute.
                        If moTabItem.Checked Then
                            Dim moSelNode As Xml.XmlNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Attribute, "Selected", "")
                            moSelNode.Value = "True"
                            moTabNode.Attributes.Append(moSelNode)
                        End If

                        ' The Tab node is attached before its markets are added; later AppendChild
                        ' calls still reach it because it is the same node object.
                        poNode.AppendChild(moTabNode)

                        Dim moMarketRows As New ArrayList

                        ' Every grid row is scanned for every tab, keeping only rows whose TabID
                        ' equals this tab's Name.
                        For Each lnRow As GridRow In pgMarkets.Rows
                            Dim loRow As MarketGridRow = lnRow.Item(2)
                            If loRow.TabID = moTabItem.Name Then
                                moMarketRows.Add(loRow)
                            End If
                        Next

                        If moMarketRows.Count > 0 Then
                            ' Matching rows are put in MarketGridRowComparer order before writing,
                            ' so the saved market order follows that comparer.
                            moMarketRows.Sort(New MarketGridRowComparer)
                            For Each loRow As MarketGridRow In moMarketRows
                                ' Rows without a Market are skipped and leave no Market element.
                                If loRow.Market IsNot Nothing Then
                                    Dim moMarketNode As Xml.XmlElement = poNode.OwnerDocument.CreateElement("Market")

                                    moMarketNode.SetAttribute("GroupIndex", loRow.GroupIndex.ToString)
                                    moMarketNode.SetAttribute("ExchangeID", loRow.Market.Display.ExchangeID)
                                    moMarketNode.SetAttribute("ContractID", loRow.Market.Display.ContractID)
                                    moMarketNode.SetAttribute("Vol", loRow.Volume.ToString)

                                    ' A row with an Undefined continuation type is saved as a
                                    ' fixed market: MarketID, detail, description and, for
                                    ' strategies, an AltRestore value; MktDetail is always present
                                    ' and is an empty string when there is no detail.
                                    If loRow.ContinuationProperties.ContinuationType = ContinuationType.Undefined Then
                                        'old style
                                        moMarketNode.SetAttribute("MarketID", loRow.Market.Display.MarketID)
                                        If Not String.IsNullOrEmpty(loRow.Market.Details) Then
                                            moMarketNode.SetAttribute("MktDetail", loRow.Market.Details)
                                        Else
                                            moMarketNode.SetAttribute("MktDetail", "")
                                        End If
                                        moMarketNode.SetAttribute("MktDescr", loRow.Market.Display.ShortDescription)

                                        If loRow.Market.StrategyType <> StrategyType.None Then
                                            ' String.Format renders the strategy type by its enum
                                            ' name after the SPREAD, prefix.
                                            moMarketNode.SetAttribute("AltRestore", String.Format("SPREAD,{0}", loRow.Market.StrategyType))
                                        End If

                                    Else
                                        ' Continuation rows keep no MarketID; their continuation
                                        ' properties go into a child Continuation element instead.
                                        Dim moContinuationNode As Xml.XmlNode = moMarketNode.OwnerDocument.CreateElement("Continuation")
                                        moMarketNode.AppendChild(moContinuationNode)
                                        ConfigUtil.SaveConfigSettings(loRow.ContinuationProperties, moContinuationNode)
                                    End If

                                    moTabNode.AppendChild(moMarketNode)
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' Exceptions are only traced, so callers cannot tell a partial save from a complete
            ' one.
            Trace.WriteLine("QuoteBoardGrid::SaveSettings Error: " & ex.ToString, "Error")
        End Try

    End Sub

#End Region

#Region " Themes "
    ''' <summary>
    ''' With a buy or sell side set and the theme's TicketsUseBidOffer enabled, the ticket panel
    ''' takes the bid or offer background and its controls switch to black text with
    ''' OverrideGlobalFlatStyle set so these colours are kept; otherwise the controls return to the
    ''' global flat style.
    ''' </summary>
    Private Sub SetTicketColor(ByVal poBuySell As BuySell)
        If poBuySell <> BuySell.None AndAlso Theme.Instance.Styles.TicketsUseBidOffer Then
            lblAccount.ForeColor = Color.Black
            lblLimit.ForeColor = Color.Black
            lblMarket.ForeColor = Color.Black
            lblVol.ForeColor = Color.Black

            bbCancel.ForeColor = Color.Black
            bbSubmit.ForeColor = Color.Black
            bbTicket.ForeColor = Color.Black

            bbCancel.OverrideGlobalFlatStyle = True
            bbSubmit.OverrideGlobalFlatStyle = True
            bbTicket.OverrideGlobalFlatStyle = True

            numPrice.OverrideGlobalFlatStyle = True
            numVol.OverrideGlobalFlatStyle = True
            ' Buy takes the bid display colour; any other non-None side takes the offer colour.
            If poBuySell = BuySell.Buy Then
                pnlTicket.BackColor = Theme.Instance.Styles.BidDisplay.BackColor
            Else
                pnlTicket.BackColor = Theme.Instance.Styles.OfferDisplay.BackColor
            End If

            ' The editable parts keep system window colours for readability, while their
            ' drop-downs match the coloured panel.
            numPrice.EditorBackColor = SystemColors.Window
            numPrice.EditorForeColor = SystemColors.WindowText
            numPrice.DropDownForeColor = SystemColors.WindowText
            numPrice.DropDownBackColor = pnlTicket.BackColor

            numVol.EditorBackColor = SystemColors.Window
            numVol.EditorForeColor = SystemColors.WindowText
            numVol.DropDownForeColor = SystemColors.WindowText
            numVol.DropDownBackColor = pnlTicket.BackColor

            lblLimit.OverrideGlobalFlatStyle = True
            lblMarket.OverrideGlobalFlatStyle = True
            lblVol.OverrideGlobalFlatStyle = True
            lblAccount.OverrideGlobalFlatStyle = True

            bcbGTC.OverrideGlobalFlatStyle = True
            bcbGTC.DynamicImageMode = DynamicImageMode.ArrowSign Or DynamicImageMode.Colour
            bcbGTC.ForeColor = Color.Black
            bcbQueued.OverrideGlobalFlatStyle = True
            bcbQueued.DynamicImageMode = DynamicImageMode.ArrowSign Or DynamicImageMode.Colour
            bcbQueued.ForeColor = Color.Black

            cboAccount.BackColor = SystemColors.Window
            cboAccount.ForeColor = SystemColors.WindowText
            cboAccount.BorderColor = Color.Black
            cboAccount.OverrideGlobalFlatStyle = True

            cboAccount.DropDownBackColor = pnlTicket.BackColor
            ' Hover and pressed drop-down colours are fixed values rather than theme colours.
            cboAccount.DropDownOverBackColor = Color.FromArgb(182, 189, 210)
            cboAccount.DropDownDownBackColor = Color.FromArgb(133, 146, 181)
            cboAccount.BackColor = SystemColors.Window
            cboAccount.DropDownDisabledForeColor = Theme.Instance.Styles.FlatStyleDisabledDisplay.FontColor

            acctSearch.OverrideGlobalFlatStyle = True
            acctSearch.BorderColor = bbSubmit.BorderColor
            acctSearch.DynamicImageMode = DynamicImageMode.Search Or DynamicImageMode.Style
            acctSearch.ForeColor = Color.Black
        Else
            ' In this branch lblMarket alone keeps its override and is coloured by the order side;
            ' because only Buy is tested, None also gets the sell order font colour.
            lblLimit.OverrideGlobalFlatStyle = False
            lblMarket.OverrideGlobalFlatStyle = True
            lblVol.OverrideGlobalFlatStyle = False
            lblAccount.OverrideGlobalFlatStyle = False

            If poBuySell = BuySell.Buy Then
                lblMarket.ForeColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
            Else
                lblMarket.ForeColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
            End If

            lblAccount.ForeColor = Me.ForeColor
            lblLimit.ForeColor = Me.ForeColor

            cboAccount.OverrideGlobalFlatStyle = False

            bbCancel.OverrideGlobalFlatStyle = False
            bbSubmit.OverrideGlobalFlatStyle = False
            bbTicket.OverrideGlobalFlatStyle = False
            numPrice.OverrideGlobalFlatStyle = False
            numVol.OverrideGlobalFlatStyle = False
            pnlTicket.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor

            bcbGTC.OverrideGlobalFlatStyle = False
            bcbGTC.ForeColor = Me.ForeColor
            bcbQueued.OverrideGlobalFlatStyle = False
            bcbQueued.ForeColor = Me.ForeColor

            acctSearch.OverrideGlobalFlatStyle = False
        End If
    End Sub

    ''' <summary>
    ''' SettingType is a flag set and each block tests its own bit, so one call can run several
    ''' blocks; for example Display Or Global restyles the control and then shows the ticket and
    ''' reloads rows.
    ''' </summary>
    Protected Overrides Sub OnCoreSettingsChanged(ByVal SettingType As DALLEDEX.T4Screen2.Settings.DefaultSettings.SettingType)
        Try
            Dim blnReloadData As Boolean

            If (SettingType And SettingType.Display) = SettingType.Display Then
                Me.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                Me.BackColor = Theme.Instance.Styles.FormDisplay.BackColor

                Splitter1.BackColor = Theme.Instance.Styles.SplitterDisplay.BackColor

                ' The ticket colour follows the side of the first pending order submit action, or
                ' None when there is none.
                Dim loBuySell As BuySell = BuySell.None
                If moOrderTicketSubmit IsNot Nothing AndAlso moOrderTicketSubmit.Count > 0 Then
                    Dim loOrderTicket As APIPlus.OrderSubmitAction = moOrderTicketSubmit(0)
                    loBuySell = loOrderTicket.BuySell
                End If

                SetTicketColor(loBuySell)

                ' The font keeps the tab strip's family but takes size and style from the shared
                ' tab display settings; the same Font object goes to the tabs, the alternate
                ' account picker, the tools button and the market filter.
                Dim loFont As New Font(tsTabs.Font.FontFamily, SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontSize, SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontStyle)
                tsTabs.Font = loFont
                aaAltAccountPicker.Font = loFont

                ' tsTabs must hold at least one item here; otherwise the exception is traced and
                ' the rest of the update is skipped. Height is the first item's preferred height
                ' with a floor of 20, and width is the strip's preferred width under a large
                ' constraint.
                Dim iStdTabHeight As Integer = Math.Max(tsTabs.Items(0).GetPreferredSize(New Size(100, 100)).Height, 20)
                Dim iTabColWidth = tsTabs.GetPreferredSize(New Size(2000, 800)).Width

                tsTabs.MinimumSize = New Size(iTabColWidth, iStdTabHeight)

                tssbTools.Font = loFont

                moVolEditor.Font = pgMarkets.Font

                tsmfMarketFilter.Font = loFont
                Using loGraphics As Graphics = Me.CreateGraphics()
                    Dim loSize As SizeF = loGraphics.MeasureString(tsmfMarketFilter.Text, loFont)
                    ' Width is the measured text plus 13 pixels, truncated, with a floor of 32:
                    ' text measuring 50.4 gives 63, text measuring 10 gives 32.
                    tsmfMarketFilter.Width = Math.Max(32, CInt(Int(loSize.Width + 13)))
                End Using

                ThemeController.ApplyThemeToTip(ttTips)
                SetGridStyles()
                pgMarkets.Refresh()

                ' The comparison chart's properties are reset to the defaults that match the
                ' current theme name.
                ConfigUtil.ResetConfigDefaults(QuoteBoardChart1.ComparativeChart1.ChartProperties, New DisplayThemeDefaultValueFilter(Theme.Instance.Config.ThemeName))
            End If

            ' Global changes show or hide the keyboard ticket, repopulate its accounts and flag
            ' the rows for reload.
            If (SettingType And SettingType.Global) = SettingType.Global Then
                pnlTicket.Visible = GlobalCore.Settings.OrderTicketSettings.KeyboardTicket
                PopulateTicketAccounts()
                blnReloadData = True
            End If

            ' Any row whose depth buffer is set and differs from the contract-wide QBDepthBuffer
            ' clears the grid's row filter; the reload flag is set as soon as there is at least
            ' one row.
            If (SettingType And SettingType.Contract_Global) = SettingType.Contract_Global OrElse (SettingType And SettingType.Global) = SettingType.Global Then
                For Each loRow As GridRow In pgMarkets.Rows
                    Dim loMarketRow As MarketGridRow = loRow(2)
                    If loMarketRow.DepthBuffer <> DepthBuffer.None AndAlso loMarketRow.DepthBuffer <> GlobalCore.Settings.ContractSettings.QBDepthBuffer Then
                        pgMarkets.SetRowFilter(Nothing)
                    End If
                    blnReloadData = True
                Next
            End If

            ' Each row's current values are passed back to the grid through AddRow with the
            ' MarketGridRow's ToArray output.
            If blnReloadData Then
                For Each loRow As GridRow In pgMarkets.Rows
                    Dim loReload As MarketGridRow = loRow(2)
                    pgMarkets.AddRow(loReload.ToArray())
                Next
            End If

            ' Menu and button captions follow the RTD server setting; the market-depth menu
            ' caption is set only in RTD mode.
            If GlobalCore.Settings.RTDSettings.EnableRTDServer Then
                mnuCopyDDERTDLink.Text = ResourceManager.GetResourceString(Me.GetType, "Copy RTD Link")
                mnuCopyMarketDepthRTDLink.Text = ResourceManager.GetResourceString(Me.GetType, "Copy Market Depth RTD Link")
                tsbDDERTD.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Copy RTD links for this quoteboard")
                tsbDDERTD.Text = ResourceManager.GetResourceString(Me.GetType, "RTD")
            Else
                mnuCopyDDERTDLink.Text = ResourceManager.GetResourceString(Me.GetType, "Copy DDE Link")
                tsbDDERTD.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Copy DDE links for this quoteboard")
                tsbDDERTD.Text = ResourceManager.GetResourceString(Me.GetType, "DDE")
            End If
            ' Invalidate(True) repaints child controls as well as this control.
            Me.Invalidate(True)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

#End Region

#Region " Window Info "


    ''' <summary>
    ''' Action needs sharing enabled, an event from another window, equal and non-empty share
    ''' groups, and a focused row; the base handler always runs first.
    ''' </summary>
    Protected Overrides Sub OnWindowInfoChanged(ByVal sender As Object, ByVal e As APIPlus.WindowInfoShare.WindowInfoShareEventArgs)
        MyBase.OnWindowInfoChanged(sender, e)
        Try
            If moWindowInfoShareConfig.Enabled AndAlso sender IsNot Me AndAlso moWindowInfoShareConfig.Group.EqualsAndNotEmpty(e.Config.Group) AndAlso pgMarkets.FocusedRow IsNot Nothing Then
                If moWindowInfoShareConfig.AllowsRecieveMarketInfo Then
                    Dim loRow As MarketGridRow = pgMarkets.FocusedRow(2)
                    ' A different incoming Market object replaces the focused row's market: the
                    ' row's index is captured after ReindexRows(True), the old row is removed, and
                    ' the new market is loaded into the current tab at that index and group, then
                    ' focused.
                    If e.Info.Market IsNot Nothing AndAlso loRow.Market IsNot Nothing AndAlso loRow.Market IsNot e.Info.Market Then
                        ReindexRows(True)
                        Dim liIndex = loRow.Index
                        RemoveMarketGridRow(loRow)
                        pgMarkets.RemoveRow(loRow.UniqueID)
                        Dim loTab As ToolStripBetterButton = GetCurrentTab()
                        ' Without a current tab the old row is still removed and nothing replaces
                        ' it.
                        If loTab IsNot Nothing Then
                            Dim loNewRow = LoadMarket(e.Info.Market.Display.ExchangeID, e.Info.Market.Display.ContractID, e.Info.Market.MarketID, e.Info.Market.Display.ShortDescription, "", loRow.GroupIndex, liIndex, 0, loTab.Name, Nothing)
                            pgMarkets.FocusRow(loNewRow)
                        End If
                    End If
                End If

                If moWindowInfoShareConfig.AllowsRecieveAccountInfo Then


                    ' An incoming account is applied only when this control has an alternate
                    ' account picker.
                    If e.Info.Account IsNot Nothing AndAlso mblnHasAlternateAccount Then
                        If mblnHasAlternateAccount Then
                            aaAltAccountPicker.SelectAccount(e.Info.Account)
                        End If
                    End If

                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

#End Region

#End Region

    ''' <summary>
    ''' The link is built for the column under the mouse; a market-field link is tried first and a
    ''' position link second. If neither succeeds the clipboard receives whatever lsRTD still holds,
    ''' an empty string at the start.
    ''' </summary>
    Private Sub mnuCopyDDELink_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCopyDDERTDLink.Click
        Try
            If moMouseRow IsNot Nothing AndAlso moMouseCol IsNot Nothing Then
                Dim loRow As MarketGridRow = moMouseRow(2)
                Dim lsRTD As String = ""
                If loRow IsNot Nothing Then

                    If GlobalCore.Settings.RTDSettings.EnableRTDServer Then
                        If Not RTD.TryGetMarketLink(loRow.Market, moMouseCol.Name, GlobalCore.Settings.RTDSettings.PriceDisplay, lsRTD) Then
                            RTD.TryGetPositionLink(loRow.Position, moMouseCol.Name, GlobalCore.Settings.RTDSettings.PriceDisplay, lsRTD)
                        End If
                    Else
                        If Not DDE.TryGetMarketLink(loRow.Market, moMouseCol.Name, lsRTD) Then
                            DDE.TryGetPositionLink(loRow.Position, moMouseCol.Name, lsRTD)
                        End If
                    End If

                    ' Passing True to SetDataObject keeps the text on the clipboard after the
                    ' application exits.
                    Clipboard.SetDataObject(lsRTD, True)
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Always builds RTD links, whatever the RTD server setting. Output is tab-separated: an
    ''' optional description line, column headings, offers, last trade, then bids.
    ''' </summary>
    Private Sub mnuCopyMarketDepthRTDLink_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCopyMarketDepthRTDLink.Click
        Try
            If moMouseRow IsNot Nothing AndAlso moMouseCol IsNot Nothing Then
                Dim loRow As MarketGridRow = moMouseRow(2)

                Dim sb As New System.Text.StringBuilder
                Dim sContractDescription As String = ""
                Dim sShortDescription As String = ""
                Dim sMarketMode As String = ""

                If RTD.TryGetMarketLink(loRow.Market, "ContractDescription", sContractDescription) AndAlso
                   RTD.TryGetMarketLink(loRow.Market, "ShortDescription", sShortDescription) AndAlso
                   RTD.TryGetMarketLink(loRow.Market, "MarketMode", sMarketMode) Then

                    sb.AppendLine(sContractDescription + vbTab + sShortDescription + vbTab + sMarketMode)

                End If

                sb.AppendLine(ResourceManager.GetResourceString(Me.GetType, "Bid") + vbTab + ResourceManager.GetResourceString(Me.GetType, "Price") + vbTab + ResourceManager.GetResourceString(Me.GetType, "Offer"))

                ' Offers run from level 4 down to 0 so the deepest offer prints first and the best
                ' offer sits next to the last trade line; a level is written only when both its
                ' price and volume links are found.
                For lnRowIndex As Integer = 4 To 0 Step -1
                    Dim sOfferPrice As String = ""
                    Dim sOfferVolume As String = ""

                    ' Prices use the configured price display while volumes always use Raw.
                    If RTD.TryGetMarketLink(loRow.Market, "OfferPrice", GlobalCore.Settings.RTDSettings.PriceDisplay, lnRowIndex, sOfferPrice) AndAlso
                       RTD.TryGetMarketLink(loRow.Market, "OfferVolume", PriceDisplayMode.Raw, lnRowIndex, sOfferVolume) Then
                        sb.AppendLine(vbTab + sOfferPrice + vbTab + sOfferVolume)
                    End If
                Next

                Dim lsLastTradePrice As String = ""
                Dim lsLastTradeVolume As String = ""

                If RTD.TryGetMarketLink(loRow.Market, "LastTradePrice", GlobalCore.Settings.RTDSettings.PriceDisplay, lsLastTradePrice) AndAlso
                   RTD.TryGetMarketLink(loRow.Market, "LastTradeVolume", PriceDisplayMode.Raw, lsLastTradeVolume) Then
                    ' Every = is removed from the volume link, which is then joined after the
                    ' price link with a & "/" & fragment, so both land in the middle column of one
                    ' line.
                    sb.AppendLine(vbTab + lsLastTradePrice + "& ""/"" &" + Replace(lsLastTradeVolume, "=", "") + vbTab)
                End If

                ' Bids run from level 0 to 4, best first, with volume in the left column and price
                ' in the middle.
                For lnRowIndex As Integer = 0 To 4
                    Dim sBidPrice As String = ""
                    Dim sBidVolume As String = ""

                    If RTD.TryGetMarketLink(loRow.Market, "BidPrice", GlobalCore.Settings.RTDSettings.PriceDisplay, lnRowIndex, sBidPrice) AndAlso
                       RTD.TryGetMarketLink(loRow.Market, "BidVolume", PriceDisplayMode.Raw, lnRowIndex, sBidVolume) Then
                        sb.AppendLine(sBidVolume + vbTab + sBidPrice + vbTab)
                    End If
                Next

                Clipboard.SetDataObject(sb.ToString(), True)

            End If
        Catch ex As Exception
            Trace.WriteLine("QuoteBoardGrid::mnuCopyMarketDepthRTDLink Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Locking disables user sorting, column resizing and column dragging together; unlocking
    ''' restores all three.
    ''' </summary>
    Private Sub tscbLockSort_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tscbLock.CheckedChanged
        pgMarkets.AllowUserSorting = Not tscbLock.Checked
        pgMarkets.ColumnSizingEnabled = Not tscbLock.Checked
        pgMarkets.ColumnDragEnabled = Not tscbLock.Checked
    End Sub

End Class
End Namespace
