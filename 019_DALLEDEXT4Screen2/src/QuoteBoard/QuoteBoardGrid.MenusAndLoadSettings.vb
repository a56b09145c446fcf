' Handles the quote board's context menu, its toolbar buttons and the restoring of saved state
' from XML. When the context menu opens, it removes the related-contract items added last time,
' hit-tests the cursor, and then shows or enables items for either a market row or a group header.
' The related-contract items it adds route their clicks to mnuRelation_Click, which opens a window
' chosen by contract type and global options. The New button passes the visible markets through a
' multi-market picker, removes rows that are no longer chosen and loads the new ones into the
' current tab. LoadSettings restores the config objects and the grid and chart settings, then
' rebuilds the tabs, group definitions, sorts and markets from child nodes, and finally re-applies
' theme and core settings.
Imports System.Xml
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Chart
Imports DALLEDEX.T4Screen2.Settings
Imports DALLEDEX.MiniMarket

Namespace QuoteBoard
    Partial Public Class QuoteBoardGrid
        Inherits ctlCoreBase
        Implements IConfigHost, APIPlus.ISettings

#Region " Controls Events -------------------- "

        ''' <summary>
        ''' Rebuilds the menu on every opening. Items after mnuRelatedSeparator are the
        ''' related-contract entries added on the previous opening, so they are discarded before the
        ''' menu is filled for the row under the cursor. Any exception is traced and swallowed, so
        ''' the menu still opens in whatever state it reached.
        ''' </summary>
        Private Sub mnuContext_Opening(ByVal sender As Object, ByVal e As EventArgs) Handles mnuContext.Opening
            Try
                Dim lbAdd As Boolean = False
                Dim loAddlMenu As New List(Of ToolStripItem)
                ' Items are gathered first and removed in a second loop, because removing from
                ' mnuContext.Items while enumerating it would break the enumeration. lbAdd turns
                ' on at the separator itself, so the separator is kept and only the items after it
                ' are gathered.
                For Each loAddlItem As ToolStripItem In mnuContext.Items
                    If lbAdd Then
                        loAddlMenu.Add(loAddlItem)
                    End If
                    If loAddlItem Is mnuRelatedSeparator Then
                        lbAdd = True
                    End If
                Next
                For Each loAddlItem As ToolStripItem In loAddlMenu
                    ' The handler is detached before Dispose so this control keeps no references
                    ' to the discarded items.
                    RemoveHandler loAddlItem.Click, AddressOf mnuRelation_Click
                    mnuContext.Items.Remove(loAddlItem)
                    loAddlItem.Dispose()
                Next

                ' Uses the current cursor position converted to grid coordinates, because the
                ' Opening event carries no location. If no row is under the cursor, none of the
                ' visibility rules below run and the menu keeps its earlier item states.
                Dim loHitInfo As HitInfo = pgMarkets.ComputeHitInfo(pgMarkets.PointToClient(Cursor.Position))
                If loHitInfo IsNot Nothing AndAlso loHitInfo.Row IsNot Nothing Then
                    If Not loHitInfo.InGroupHeader Then
                        ' Context menu off an active market (if any)
                        For Each loControl As ToolStripItem In mnuContext.Items
                            loControl.Visible = True
                            Dim loMenu As ToolStripMenuItem = TryCast(loControl, ToolStripMenuItem)
                            If loMenu IsNot Nothing Then
                                If loMenu.HasDropDownItems Then
                                    For Each loDropDownItem As ToolStripItem In loMenu.DropDownItems
                                        loDropDownItem.Visible = True
                                    Next
                                End If
                            End If
                        Next
                        mnuRenameGroup.Visible = False

                        ' The market row object is read from index 2 of the grid row. When it is
                        ' Nothing, the market-specific setup below is skipped and the generic
                        ' items stay visible.
                        Dim loGridRow As MarketGridRow = loHitInfo.Row(2)
                        If loGridRow IsNot Nothing Then
                            mnuRemove.Visible = True
                            mnuTradeMarket.Visible = True

                            ' Stays hidden unless at least one current related contract is
                            ' appended further down.
                            mnuRelatedSeparator.Visible = False
                            GlobalCore.SetupChartMenuitem(mnuChart)

                            GlobalCore.SetupMarketProfileMenuitem(mnuMarketProfile, "Market Profile")
                            Dim llSendToSolver As Boolean = GlobalCore.SetupSendToSolverMenuitem(mnuSendToSolver, loGridRow.Market)
                            Dim llRFQ As Boolean = GlobalCore.SetupRFQMenuitem(mnuRFQ, loGridRow.Market)
                            ' The options separator appears only if the solver or RFQ setup
                            ' reported its item as available.
                            mnuOptionsSeparator.Visible = llSendToSolver OrElse llRFQ

                            If loGridRow.Market IsNot Nothing Then
                                If loGridRow.Market.ContractType = ContractType.SPREAD Then
                                    mnuSpreadMatrix.Visible = True
                                    GlobalCore.SetupSpreadMatrixMenuitem(mnuSpreadMatrix)
                                Else
                                    mnuSpreadMatrix.Visible = False
                                End If

                                ' The option board, position actions and related contracts are set
                                ' up only when the row has a Position. Otherwise those items keep
                                ' the visibility given by the show-all loop above.
                                If loGridRow.Position IsNot Nothing Then
                                    Select Case loGridRow.Market.ContractType
                                        ' An option's market is a call or a put.
                                        Case ContractType.FUTURE, ContractType.OPTION, ContractType.Call, ContractType.Put, ContractType.STRATEGY
                                            ' For these types mnuOptionBoard2 gets its localized
                                            ' text and is enabled, but its visibility is left as
                                            ' set earlier. SYNTHETIC hides it, and other types
                                            ' hide both items.
                                            mnuOptionBoard.Visible = True
                                            mnuOptionBoard2.Text = ResourceManager.GetResourceString(Me.GetType(), "Option Board")
                                            mnuOptionBoard2.Enabled = True


                                        Case ContractType.SYNTHETIC
                                            mnuOptionBoard.Visible = True
                                            mnuOptionBoard2.Visible = False

                                        Case Else
                                            mnuOptionBoard.Visible = False
                                            mnuOptionBoard2.Visible = False
                                    End Select


                                    ' Each position action follows the same pattern: a setting can
                                    ' hide it entirely, and otherwise it is shown and enabled only
                                    ' when there is something to act on. Pull needs a working
                                    ' order on either side, so WorkingBuys 0 and WorkingSells 2
                                    ' enables it. Flatten and Reverse need a nonzero Net, so a
                                    ' flat position shows them disabled.
                                    If GlobalCore.Settings.QuoteBoardSettings.HidePullMenu Then
                                        mnuPullOrders.Visible = False
                                    Else
                                        mnuPullOrders.Visible = True
                                        If loGridRow.Position.WorkingBuys > 0 OrElse loGridRow.Position.WorkingSells > 0 Then
                                            mnuPullOrders.Enabled = True
                                        Else
                                            mnuPullOrders.Enabled = False
                                        End If
                                    End If
                                    If GlobalCore.Settings.QuoteBoardSettings.HideFlattenMenu Then
                                        mnuFlatten.Visible = False
                                    Else
                                        mnuFlatten.Visible = True
                                        If loGridRow.Position IsNot Nothing AndAlso loGridRow.Position.Net <> 0 Then
                                            mnuFlatten.Enabled = True
                                        Else
                                            mnuFlatten.Enabled = False
                                        End If
                                    End If
                                    If GlobalCore.Settings.QuoteBoardSettings.HideReverseMenu Then
                                        mnuReversePosition.Visible = False
                                    Else
                                        mnuReversePosition.Visible = True
                                        If loGridRow.Position IsNot Nothing AndAlso loGridRow.Position.Net <> 0 Then
                                            mnuReversePosition.Enabled = True
                                        Else
                                            mnuReversePosition.Enabled = False
                                        End If
                                    End If
                                    ' The separator is hidden only when all three position items
                                    ' are hidden.
                                    mnuPositionSeperator.Visible = (mnuPullOrders.Visible OrElse mnuFlatten.Visible OrElse mnuReversePosition.Visible)

                                    ' A relation is offered only while the remote host time lies
                                    ' strictly between its start and end dates. Each match whose
                                    ' contract the market data can resolve becomes an item
                                    ' appended after mnuRelatedSeparator, which is where the
                                    ' removal loop at the top looks on the next opening. The
                                    ' contract is kept in the Tag for mnuRelation_Click.
                                    For Each loRel As ContractRelation In loGridRow.Market.Contract.Relations
                                        If loRel.StartDate < GlobalCore.Host.RemoteTime() _
                                        AndAlso loRel.EndDate > GlobalCore.Host.RemoteTime() Then


                                            Dim loContract As Contract = GlobalCore.Host.MarketData.GetContract(loRel.ExchangeID, loRel.ContractID)

                                            If loContract IsNot Nothing Then
                                                Dim loAddMenuItem As New ToolStripMenuItem
                                                loAddMenuItem.Tag = loContract
                                                ' The label is the contract description, a space,
                                                ' and the contract type's enum name.
                                                loAddMenuItem.Text = loContract.Display.Description(True) & " " & loContract.ContractType.ToString()
                                                loAddMenuItem.Visible = True
                                                AddHandler loAddMenuItem.Click, AddressOf mnuRelation_Click
                                                mnuContext.Items.Add(loAddMenuItem)
                                                mnuRelatedSeparator.Visible = True
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        mnuMarketHistory.Visible = True


                        ' Add and its separator appear only for continuation rows, meaning rows
                        ' whose continuation type is anything other than Undefined.
                        mnuAdd.Visible = loGridRow.ContinuationProperties.ContinuationType <> ContinuationType.Undefined
                        mnuAddRemoveSeparator.Visible = loGridRow.ContinuationProperties.ContinuationType <> ContinuationType.Undefined

                        ' determine the visiblity of Copy DDE/RTD menu option and ClearDDERTDSeparator

                        If (Not GlobalCore.Settings.RTDSettings.EnableRTDServer AndAlso (DDE.IsMarketFieldSupported(moMouseCol.Name) OrElse DDE.IsPositionFieldSupported(moMouseCol.Name))) _
                            OrElse GlobalCore.Settings.RTDSettings.EnableRTDServer AndAlso (RTD.IsMarketFieldSupported(moMouseCol.Name) OrElse RTD.IsPositionFieldSupported(moMouseCol.Name)) Then
                            ' The copy-link item depends on which server is enabled. With RTD off,
                            ' the column under the mouse must be a DDE-supported market or
                            ' position field; with RTD on, it must be an RTD-supported one. The
                            ' market-depth link is made visible only in the RTD case.
                            mnuCopyDDERTDLink.Visible = True
                            ' we have to add a new item as we can add one full MD link 

                            If GlobalCore.Settings.RTDSettings.EnableRTDServer Then
                                mnuCopyMarketDepthRTDLink.Visible = True
                            End If
                            mnuDDERTDSeperator.Visible = True
                        Else
                            mnuCopyDDERTDLink.Visible = False
                            mnuDDERTDSeperator.Visible = False
                            mnuCopyMarketDepthRTDLink.Visible = False
                        End If

                        ' Remove Groups is offered only when the grid is currently grouped by at
                        ' least one column.
                        If Me.pgMarkets.GroupedColumns().Length = 0 Then
                            mnuRemoveGroups.Visible = False
                        Else
                            mnuRemoveGroups.Visible = True
                        End If

                        ' The row goes into the Tag so the group-this-row action knows which row
                        ' the menu was opened on.
                        mnuGroupThisRow.Tag = loGridRow
                    Else
                        'submenu for the group
                        For Each loControl As ToolStripItem In mnuContext.Items
                            ' On a group header every item is hidden and only the group actions
                            ' are shown again. The header row's value at index 42 is handed to the
                            ' rename item through its Tag.
                            loControl.Visible = False
                        Next
                        mnuRemoveGroups.Visible = True
                        mnuRenameGroup.Visible = True
                        mnuCreateGroup.Visible = True
                        mnuGroupThisRow.Visible = False
                        mnuRenameGroup.Tag = loHitInfo.Row(42)
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine("QuoteBoardGrid::mnuContext_Popup Error: " & ex.ToString(), "Error")
            End Try

        End Sub

        ''' <summary>
        ''' Opens a window for the related contract stored in the clicked item's Tag. It needs the
        ''' remembered mouse row and column and the row's market, whose expiry date is passed along
        ''' in some cases. For options, strategies and futures, the global OpenRelatedWindow setting
        ''' picks one of three paths: an option sheet, loaded asynchronously through
        ''' ContractMarketsLoader into ReceivedContractMarkets and only for users in either of the
        ''' two roles; an advanced option board; or a contract window. Synthetics open an option
        ''' board and every other type opens a plain contract window.
        ''' </summary>
        Private Sub mnuRelation_Click(ByVal sender As Object, ByVal e As System.EventArgs)
            Try
                If Me.moMouseRow IsNot Nothing AndAlso Me.moMouseCol IsNot Nothing Then
                    Dim row As MarketGridRow = CType(moMouseRow(2), MarketGridRow)
                    If row IsNot Nothing AndAlso row.Market IsNot Nothing Then
                        Dim loConrtact As APIPlus.Contract = CType(CType(sender, ToolStripMenuItem).Tag, APIPlus.Contract)
                        Select Case loConrtact.ContractType
                            Case ContractType.OPTION, ContractType.STRATEGY, ContractType.FUTURE
                                If Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.OpenRelatedWindow = DALLEDEX.T4Screen2.Options.GlobalConfig.OptionsGlobalSettings.OpenRelatedWindowType.OptionSheet _
                                AndAlso (GlobalCore.Host.UserData.InRoleANTS1 OrElse GlobalCore.Host.UserData.InRoleANTSAuto1) Then
                                    Dim loLoader As New APIPlus.ContractMarketsLoader(loConrtact, AddressOf ReceivedContractMarkets)
                                    loLoader.Load()
                                ElseIf Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.OpenRelatedWindow = DALLEDEX.T4Screen2.Options.GlobalConfig.OptionsGlobalSettings.OpenRelatedWindowType.OptionBoard Then
                                    GlobalCore.NewAdvancedOptionBoardWindow(Nothing, loConrtact, String.Empty, row.Market.ExpiryDate.ToString())
                                Else
                                    GlobalCore.NewContractWindow(Nothing, loConrtact, String.Empty, String.Empty, Nothing, row.Market.ExpiryDate.ToString())
                                End If
                            Case ContractType.SYNTHETIC
                                GlobalCore.NewOptionBoardWindow(Nothing, loConrtact)
                            Case Else
                                GlobalCore.NewContractWindow(Nothing, loConrtact, String.Empty, String.Empty, Nothing, String.Empty)
                        End Select
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Clicking the header panel selects the default row.
        ''' </summary>
        Private Sub pnlHeader_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlHeader.MouseDown
            SelectDefaultRow()
        End Sub

        ''' <summary>
        ''' Passes the markets of the visible rows to a multi-select picker, with the selected row's
        ''' market as the default, and then reconciles the grid against the returned list. If the
        ''' picker returns the same list instance, nothing changes. Errors are traced and swallowed.
        ''' </summary>
        Private Sub tsbNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbNew.Click
            Try
                Dim loDefault As APIPlus.Market = Nothing
                Dim loMarkets As New List(Of APIPlus.Market)
                Dim loRow As MarketGridRow

                ' Get the list of existing markets 
                For Each loGridRow As DALLEDEX.T4Grid.GridRow In Me.pgMarkets.Rows.VisibleRows
                    loRow = loGridRow(2)
                    If loRow IsNot Nothing AndAlso loRow.Market IsNot Nothing Then
                        loMarkets.Add(loRow.Market)
                        If loGridRow.IsSelected Then
                            loDefault = loRow.Market
                        End If
                    End If
                Next

                Dim loNewList As List(Of APIPlus.Market) = GlobalCore.Host.MarketData.MarketPickerMulti(ResourceManager.GetResourceString(Me.GetType(), "Select Quoteboard Markets"), ResourceManager.GetResourceString(Me.GetType(), "Select the markets to display", ResourceStringFormatType.NONE), loMarkets, loDefault, Nothing)
                If loNewList IsNot loMarkets Then
                    ' First remove any markets that are not on the new list

                    If loNewList.Count > 0 Then
                        ' Walks the visible rows in order with one cursor into the new list. A row
                        ' is kept only if its market ID matches the market at the cursor, which
                        ' then advances; any other row is removed. For example, rows A, B, C
                        ' against a new list A, C: A matches and the cursor moves to C, B differs
                        ' and is removed, and C matches.
                        Dim liIndex As Integer = 0
                        Dim loNewMarket As APIPlus.Market = loNewList(liIndex)
                        For Each loGridRow As DALLEDEX.T4Grid.GridRow In Me.pgMarkets.Rows.VisibleRows
                            loRow = loGridRow(2)
                            ' Once the cursor has passed the end of the new list, every remaining
                            ' row is removed.
                            If liIndex > loNewList.Count - 1 OrElse loRow.MarketID <> loNewMarket.MarketID Then
                                RemoveMarketGridRow(loRow)
                                pgMarkets.RemoveRow(loGridRow, False)
                            Else
                                liIndex += 1
                                If liIndex <= loNewList.Count - 1 Then
                                    loNewMarket = loNewList(liIndex)
                                End If
                            End If
                        Next
                    End If

                    ReindexRows(True)

                    ' make sure the default sort is index, just incase the user toggled it
                    Dim loColumn As PerfGridColumn
                    If pgMarkets.SelectedGridLayout IsNot Nothing Then
                        loColumn = pgMarkets.SelectedGridLayout.Columns("Index")
                        loColumn.SortDirection = T4Grid.SortDirection.Asc
                    End If

                    ' New markets get consecutive values starting at the count of visible rows
                    ' left after removal, so with three rows kept, two new markets get 3 and 4.
                    ' This value fills the argument slot that LoadSettings fills with
                    ' miAsyncLoadCount, and Integer.MaxValue fills the group-index slot.
                    Dim liGroupIndex As Integer = pgMarkets.Rows.VisibleRows.Count
                    For liItem As Integer = 0 To loNewList.Count - 1
                        Dim loMarket As APIPlus.Market = loNewList(liItem)
                        ' A market counts as new when it was not among the markets collected
                        ' before the picker opened. It is loaded only when a current tab exists,
                        ' and the counter advances only in that case.
                        If Not loMarkets.Contains(loMarket) Then
                            'new item 
                            Dim loCurrentTab As ToolStripBetterButton = GetCurrentTab()
                            If loCurrentTab IsNot Nothing Then
                                LoadMarket(loMarket.Contract.ExchangeID, loMarket.Contract.ContractID, loMarket.MarketID, loMarket.Display.ShortDescription(False), "", Integer.MaxValue, liGroupIndex, 0, loCurrentTab.Name, Nothing)
                                liGroupIndex += 1
                            End If
                        End If
                    Next
                End If

            Catch ex As Exception
                Trace.WriteLine("QuoteBoardGrid::bbNew_Click Error: " & ex.ToString(), "Error")
            End Try
        End Sub

        ''' <summary>
        ''' Opens the properties dialog as a popup anchored to the toolbar button. When the
        ''' comparison chart button is visible, the chart's config host is passed to the dialog as
        ''' well. Group collapsing is turned off in the dialog's editor grid.
        ''' </summary>
        Private Sub tsbProperties_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tsbProperties.Click
            Dim loConfigDialog As T4Screen2.Properties.frmGeneralProperties
            If tsbComparisonChart.Visible Then
                loConfigDialog = New T4Screen2.Properties.frmGeneralProperties(Me, QuoteBoardChart1.ConfigHost)
            Else
                loConfigDialog = New T4Screen2.Properties.frmGeneralProperties(Me)
            End If
            loConfigDialog.grdConfigEditor.GridControl.GroupCollapseMode = GroupCollapseMode.None

            ' The button's bounds are converted to screen coordinates so GetPopupDesktopLocation
            ' can place the popup relative to the button.
            Dim r As Rectangle = New Rectangle(tsTools.PointToScreen(tsbProperties.Bounds.Location), tsbProperties.Size)
            DALLEDEX.T4Grid.Util.PopupHelper.ShowPopup(ParentForm, loConfigDialog, APIPlus.Util.GetPopupDesktopLocation(r, loConfigDialog))
        End Sub

        Private Sub tsbComparisonChart_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbComparisonChart.CheckedChanged
            ToggleComparisonChart(tsbComparisonChart.Checked)
        End Sub

#End Region

#Region " Load / Save -------------------- "

        ''' <summary>
        ''' Restores the board from a saved node. The display config is restored before the font
        ''' helper and the grid use it, and SetView runs after all config objects are restored but
        ''' before tabs and markets are rebuilt. With no node, tab rebuilding is skipped and a
        ''' single default tab is created. Errors are traced and swallowed, so a failure partway
        ''' leaves the earlier steps applied.
        ''' </summary>
        Public Overloads Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
            Try

                ConfigUtil.RestoreConfigSettings(moDisplayConfig, poNode, False, ConfigContext.Default)
                pgMarkets.SetLocalFontCompatabilityHelper(Me.moDisplayConfig)
                pgMarkets.LoadSettings(poNode)
                QuoteBoardChart1.LoadSettings(poNode)
                ' Chart height falls back to DefaultChartHeight. The CCVis attribute string is
                ' converted implicitly to the button's Boolean Checked state.
                Me.miChartHeight = GetAttribute(poNode, "CCh", DefaultChartHeight.ToString())
                Me.tsbComparisonChart.Checked = GetAttribute(poNode, "CCVis", CStr(False))
                Me.tscbLock.Checked = CBool(GetAttribute(poNode, "Locked", CStr(False)))

                ' The saved tool name is looked up among the split button's dropdown items. If no
                ' item matches, the button falls back to Print with the default icon and a
                ' localized tooltip.
                Dim lsTool As String = GetAttribute(poNode, "Tool", "Print")
                Dim loTool = TryCast(tssbTools.DropDownItems(lsTool), ToolStripBetterMenuItem)
                If loTool IsNot Nothing Then
                    tssbTools.ImageResource = loTool.ImageResource
                    tssbTools.Tag = loTool.Name
                    tssbTools.ToolTipText = loTool.ToolTipText
                    tssbTools.AutoToolTip = True
                Else
                    tssbTools.ImageResource = PngResource.T4Icon
                    tssbTools.Tag = "Print"
                    tssbTools.AutoToolTip = True
                    tssbTools.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Print")
                End If
                tsmfMarketFilter.LoadSettings(poNode)
                ConfigUtil.RestoreConfigSettings(moKeyboardTicketConfig, poNode, False, ConfigContext.Default)

                ConfigUtil.RestoreConfigSettings(moQuoteboardConfig, poNode, False, ConfigContext.Default)
                ConfigUtil.RestoreConfigSettings(moWindowInfoShareConfig, poNode, False, ConfigContext.Default)

                SetView()

                ' Records whether any saved tab was marked Selected, so that a fallback selection
                ' is made only when none was.
                Dim lbInitialSelectFound As Boolean = False
                If poNode IsNot Nothing Then
                    ' Each Tab node becomes a tab whose Tag holds a TabState built from its
                    ' Groups/Group and Columns/Sort children, followed by its Market children.
                    Dim lcTabs As XmlNodeList = poNode.SelectNodes("Tab")
                    If lcTabs.Count > 0 Then
                        For Each loTabNode As XmlNode In lcTabs
                            Dim lsName As String = GetAttribute(loTabNode, "Name", "")
                            Dim lsID As String = GetAttribute(loTabNode, "ID", "")
                            Dim loTabState As New TabState
                            loTabState.IsGrouped = False
                            loTabState.GroupDefintions = New Dictionary(Of Integer, RowGroup)()
                            loTabState.IsGrouped = CBool(GetAttribute(loTabNode, "Grouped", "False"))

                            For Each loGroupNode As Xml.XmlElement In loTabNode.SelectNodes("Groups/Group")
                                ' Group definitions are keyed by index, so a repeated index
                                ' overwrites the earlier entry. The color is parsed as a signed
                                ' ARGB integer, and a missing or unparseable value leaves
                                ' Color.Empty.
                                Dim liIndex As Integer = CInt(GetAttribute(loGroupNode, "index", "0"))
                                Dim lsLabel As String = GetAttribute(loGroupNode, "label", "")
                                Dim loColor As Color = Color.Empty
                                Dim llColor As Integer = -1
                                If Integer.TryParse(GetAttribute(loGroupNode, "color", ""), llColor) Then
                                    loColor = Color.FromArgb(llColor)
                                End If
                                Dim llCollapsed As Boolean = CBool(GetAttribute(loGroupNode, "collapsed", "False"))

                                loTabState.GroupDefintions(liIndex) = New RowGroup With {
                                    .Name = lsLabel,
                                    .Color = loColor,
                                    .Collapsed = llCollapsed
                                }
                            Next

                            For Each loSortNode As Xml.XmlElement In loTabNode.SelectNodes("Columns/Sort")
                                Dim lsColumnName As String = GetAttribute(loSortNode, "colname", "")
                                ' A sort entry is kept only if it has a column name and a
                                ' direction other than None, which is also the default when dir is
                                ' absent.
                                Dim lsDir As T4Grid.SortDirection = CType([Enum].Parse(GetType(T4Grid.SortDirection), GetAttribute(loSortNode, "dir", T4Grid.SortDirection.None.ToString())), T4Grid.SortDirection)
                                If (Not String.IsNullOrEmpty(lsColumnName) AndAlso lsDir <> T4Grid.SortDirection.None) Then
                                    loTabState.ColumSorts.Add(New ColumnSort With {
                                        .ColumnName = lsColumnName,
                                        .SortDirection = lsDir
                                    })
                                End If
                            Next
                            ' The tab is created with its saved ID, and the same ID is passed to
                            ' each LoadMarket call below so the markets land in this tab.
                            Dim loNewTab As ToolStripBetterButton = CreateTab(lsID, lsName, False)
                            loNewTab.Tag = loTabState

                            Dim lbSelected As Boolean = CBool(GetAttribute(loTabNode, "Selected", "False"))
                            If lbSelected Then
                                loNewTab.Checked = True
                                lbInitialSelectFound = True
                            End If

                            Dim lcMarkets As XmlNodeList = loTabNode.SelectNodes("Market")
                            For Each loNode As XmlNode In lcMarkets
                                ' Each market is loaded with the running miAsyncLoadCount, which
                                ' increases by one per Market node across all tabs.
                                Dim liGroupIndex As Integer = CInt(GetAttribute(loNode, "GroupIndex", "0"))
                                Dim lsExchangeID As String = GetAttribute(loNode, "ExchangeID", "")
                                Dim lsContractID As String = GetAttribute(loNode, "ContractID", "")
                                Dim liVol As Integer = CInt(GetAttribute(loNode, "Vol", "0"))

                                Dim loContinuationNode As XmlNode = loNode.SelectSingleNode("Continuation")
                                Dim loContinuationProperites As New ContinuationQuoteboardProperties
                                If loContinuationNode IsNot Nothing Then
                                    ConfigUtil.RestoreConfigSettings(loContinuationProperites, loContinuationNode, False, ConfigContext.Default)
                                End If
                                ' If a Continuation child restores a defined continuation type,
                                ' the continuation overload is used. Otherwise a specific market
                                ' is restored by its ID.
                                If loContinuationProperites.ContinuationType = T4Chart.ContinuationType.Undefined Then
                                    Dim lsMarketID As String = GetAttribute(loNode, "MarketID", "")
                                    Dim lsMktDetail As String = GetAttribute(loNode, "MktDetail", "")
                                    Dim lsMktDescr As String = GetAttribute(loNode, "MktDescr", "")
                                    Dim lsAltRestore As String = GetAttribute(loNode, "AltRestore", "")
                                    ' An OPTION AltRestore is split on commas: the second part is
                                    ' parsed as the contract type, which stays OPTION if parsing
                                    ' fails, and the third part is the expiry. The filter passed
                                    ' to LoadMarket accepts only markets matching both, so a
                                    ' second part of Put matches only put markets with that
                                    ' expiry.
                                    If lsAltRestore.StartsWith("OPTION") Then
                                        Dim loConrtactType As ContractType = ContractType.OPTION
                                        Dim lasOptionItems As String() = lsAltRestore.Split(","c)

                                        [Enum].TryParse(Of ContractType)(lasOptionItems(1), loConrtactType)
                                        Dim lsExpiry As String = lasOptionItems(2)

                                        LoadMarket(lsExchangeID, lsContractID, lsMarketID, lsMktDescr, lsMktDetail, liGroupIndex, miAsyncLoadCount, liVol, lsID,
                                                    Function(loMarket As APIPlus.Market) As Boolean
                                                        Return loMarket.ContractType = loConrtactType AndAlso loMarket.ExpiryDate = lsExpiry
                                                    End Function)
                                    ElseIf lsAltRestore.StartsWith("SPREAD") Then
                                        ' SPREAD and all other values load the same way, with no
                                        ' filter.
                                        LoadMarket(lsExchangeID, lsContractID, lsMarketID, lsMktDescr, lsMktDetail, liGroupIndex, miAsyncLoadCount, liVol, lsID, Nothing)
                                    Else
                                        LoadMarket(lsExchangeID, lsContractID, lsMarketID, lsMktDescr, lsMktDetail, liGroupIndex, miAsyncLoadCount, liVol, lsID, Nothing)
                                    End If

                                Else
                                    LoadMarket(lsExchangeID, lsContractID, loContinuationProperites, liGroupIndex, miAsyncLoadCount, liVol, lsID)
                                End If
                                miAsyncLoadCount += 1
                            Next
                        Next
                    End If
                End If
                'add a default tab if necessary
                If tsTabs.Items.Count < 2 Then
                    ' A tab with a new GUID is created when the tab strip has fewer than two
                    ' items.
                    CreateTab(Guid.NewGuid().ToString(), GetNextTabName(), False)
                End If
                If Not lbInitialSelectFound Then
                    ' Without a saved Selected tab, the strip's first item is cast to
                    ' ToolStripBetterButton and checked.
                    CType(tsTabs.Items(0), ToolStripBetterButton).Checked = True
                End If
                ' When the grid is grouped, pending changes are committed so that Groups is
                ' populated. Each group's collapsed state is then restored from
                ' moGroupDefinitions, keyed by the value at index 42 of its group row. Groups
                ' without a definition keep their current state.
                If Me.pgMarkets.GroupedColumns().Length > 0 Then
                    Me.pgMarkets.CommitChanges()
                    For Each loGroup As DALLEDEX.T4Grid.Group In Me.pgMarkets.Groups
                        Dim loRowGroup As RowGroup = Nothing
                        If moGroupDefinitions.TryGetValue(DirectCast(loGroup.GroupRow(42), Integer), loRowGroup) Then
                            loGroup.GroupState = CType(IIf(loRowGroup.Collapsed, GroupState.Collapsed, GroupState.Expanded), GroupState)
                        End If
                    Next
                End If

                ' Theme and core settings are applied last so they act on the restored layout and
                ' rows.
                OnThemeChanged(Me, EventArgs.Empty)
                OnCoreSettingsChanged(DefaultSettings.SettingType.All)

            Catch ex As Exception
                Trace.WriteLine("QuoteBoardGrid::LoadSettings Error: " & ex.ToString(), "Error")
            End Try
        End Sub

#End Region

    End Class


End Namespace
