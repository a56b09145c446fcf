' Keeps the account board's settings, theme and formatting in step with the host. LoadSettings
' reads a saved XML node in a fixed order: theme, display config, the grid layout, view tab,
' favorites, firm, search, tools and case options. It then builds a fresh grid data adapter from
' the favorites, attaches it, restores row state and starts it. SaveSettings writes the same
' attributes back, mostly only when they differ from the defaults LoadSettings assumes. Core
' setting and theme changes feed into UpdatePriceFormat and a grid refresh, and the context-menu
' handlers act on the selected account and market.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.Settings
Imports DALLEDEX.T4Screen2.Settings
Imports DDE = NDde.Client
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.StackedGrid
Imports DALLEDEX.T4Grid.Configuration

Namespace AccountBoard
Partial Public Class AccountBoardGrid2
    Inherits ctlCoreBase
    Implements IConfigHost, ISettings

#Region "Context Menu"

    ''' <summary>
    ''' Resets the extremes of the selected account's position in the selected market, then redraws
    ''' only that position's row through the grid adapter.
    ''' </summary>
    Private Sub mnuPosResetExtremes_Click(sender As Object, e As EventArgs) Handles mnuPosResetExtremes.Click
        Try
            ' Both selections must be set; with either one missing the click does nothing.
            If moSelectedAccount IsNot Nothing AndAlso moSelectedMarket IsNot Nothing Then
                For Each loPosition As APIPlus.Position In moSelectedAccount.Positions
                    ' Matches on Is, so the position's Market must be the very same object as
                    ' moSelectedMarket, not merely an equal one.
                    If loPosition.Market Is moSelectedMarket Then
                        loPosition.ResetExtreams()
                        moGridAdapter.RefreshPosition(loPosition)
                        ' Stops at the first match, so at most one position per click is reset and
                        ' refreshed.
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any failure is traced and swallowed, so a bad click never escapes the menu handler.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Opens a contract window for the selected market's contract, market ID and the selected
    ''' account's ID; with either selection missing nothing opens.
    ''' </summary>
    Private Sub mnuContract_Click(sender As Object, e As EventArgs) Handles mnuPosContract.Click
        Try
            If moSelectedMarket IsNot Nothing AndAlso moSelectedAccount IsNot Nothing Then
                ' The first and fifth arguments are passed as Nothing and the last as an empty
                ' string.
                GlobalCore.NewContractWindow(Nothing, moSelectedMarket.Contract, moSelectedMarket.MarketID, moSelectedAccount.AccountID, Nothing, "")
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Expands every row group in the accounts grid.
    ''' </summary>
    Private Sub mnuExpandAll_Click(sender As Object, e As EventArgs) Handles mnuExpandAll.Click
        pgAccounts.ExpandAll()
    End Sub

    ''' <summary>
    ''' Collapses every row group in the accounts grid.
    ''' </summary>
    Private Sub mnuCollapseAll_Click(sender As Object, e As EventArgs) Handles mnuCollapseAll.Click
        pgAccounts.CollapseAll()
    End Sub

#End Region

#Region "Configuration"
    ''' <summary>
    ''' Restores the board from poNode. The order matters: the grid must load its layouts before the
    ''' selected layout name and its favorites column can be read, and the data adapter is created
    ''' only after the display formats are applied. Layout is suspended for the whole load, and the
    ''' adapter is initialized only after layout resumes.
    ''' </summary>
    Public Sub LoadSettings(Optional poNode As System.Xml.XmlNode = Nothing) Implements ISettings.LoadSettings
        SuspendLayout()

        ' Applies the current theme fonts and colors first, so the controls restored below already
        ' carry them.
        OnThemeChanged(Me, EventArgs.Empty)

        ' Fills moDisplayConfig from the node; its SharedLayout flag drives the view choice below
        ' and the AccountView save in SaveSettings.
        ConfigUtil.RestoreConfigSettings(moDisplayConfig, poNode, False, ConfigContext.Default)

        pgAccounts.SetLocalFontCompatabilityHelper(moDisplayConfig)

        ' Loads the grid's layouts; SelectedGridLayoutName and SelectedGridLayout below depend on
        ' this having run.
        pgAccounts.LoadSettings(poNode)

        Dim loViewType As Definitions.AccountViewType = Definitions.AccountViewType.Undefined
        ' The selected layout's name is parsed as an AccountViewType. A name that is not a member
        ' of the enum falls back to All.
        If [Enum].TryParse(pgAccounts.SelectedGridLayoutName, loViewType) = False Then
            loViewType = Definitions.AccountViewType.All
        Else
            ' A Shared layout with SharedLayout set takes its view from the AccountView attribute
            ' instead. The default is 1, cast to the enum, and that is the value SaveSettings
            ' writes as CInt(AccountView).
            If loViewType = Definitions.AccountViewType.Shared Then
                If moDisplayConfig.SharedLayout Then
                    loViewType = CInt(GetAttribute(poNode, "AccountView", 1))
                End If
            End If
        End If

        meAccountViewType = loViewType
        ' The tab is selected by the enum's name, and only when the tab control exists and has
        ' items.
        If ddTabs IsNot Nothing Then
            If ddTabs.Count <> 0 Then
                ddTabs.SelectItem(meAccountViewType.ToString, True)
            End If
        End If

        ' Favorites are stored as one comma-separated string. For example, "ACC1,,ACC2,ACC1" gives
        ' the set {ACC1, ACC2}: empty and blank parts are skipped, and the HashSet drops the
        ' repeat. Parts are not trimmed, so "ACC2 " would be kept with its space.
        Dim lsFavoriteAccounts = GetAttribute(poNode, "FavoriteAccounts", "")
        Dim loFavorites As New HashSet(Of String)
        For Each lsFavorite In Split(lsFavoriteAccounts, ",")
            If Not String.IsNullOrWhiteSpace(lsFavorite) Then
                loFavorites.Add(lsFavorite)
            End If
        Next

        ' The favorites column is looked up by name in band 0 of the selected layout. If the
        ' layout lacks it, the favorites filter and its checked state are left untouched.
        Dim loFavoritesColumn As StackedPerfGridColumn = pgAccounts.SelectedGridLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountFavorite.ToString)
        If loFavoritesColumn IsNot Nothing Then
            ' The filter follows the column's visibility, and the saved checked state is applied
            ' only while the column is shown, matching SaveSettings, which writes it only when
            ' tsbFavorites is visible and checked.
            UpdateFavoritesFilter(loFavoritesColumn.Visible)

            If loFavoritesColumn.Visible Then
                Dim lsChecked = GetAttribute(poNode, "FavoriteAccountsChecked", "")
                ' The comparison is an exact, case-sensitive match against Boolean.TrueString, so
                ' only that text checks the button. Any other value leaves it as it was.
                If lsChecked = Boolean.TrueString Then
                    tsbFavorites.Checked = True
                End If
            End If
        End If

        ' Firm is stored as "name,flag". For example, "F1,-1" sets mstrFirm to "F1" and converts
        ' "-1" to True, while "F1" alone leaves the flag False. Nothing is restored when there are
        ' no firms or the attribute is empty.
        Dim lsFirm As String = GetAttribute(poNode, "Firm", "")
        If ddcbFirms.Count > 0 AndAlso lsFirm <> "" Then
            Dim lsFirms() As String = Split(lsFirm, ",")
            mstrFirm = lsFirms(0)
            Dim lbChecked = False
            If lsFirms.Length = 2 Then
                ' The string-to-Boolean conversion accepts the numeric text that SaveSettings
                ' writes: True*1 gives -1 and False gives 0.
                lbChecked = lsFirms(1)
            End If
            ' Firms are looked up by name. If the saved firm no longer exists, mstrFirm is still
            ' set but no item is selected.
            Dim loSelect = ddcbFirms.Item(lsFirms(0))
            If loSelect IsNot Nothing Then
                loSelect.SelectItem(lbChecked)
            End If
        End If

        Dim lsSearchString As String = Trim(GetAttribute(poNode, "SS", ""))
        ' The text is assigned only when it differs, which avoids a needless text change when the
        ' saved and current search strings already match.
        If txtSearch.Text <> lsSearchString Then
            txtSearch.Text = lsSearchString
        End If

        Dim lsSearchChecked As String = Trim(GetAttribute(poNode, "SearchChecked", Boolean.FalseString))
        If lsSearchChecked.Equals(Boolean.TrueString) Then
            tsbSearch.Checked = True
        End If

        ' The tool is looked up by item name and defaults to "PDF". An unknown name also falls
        ' back to the "PDF" item, and if that too is missing the split button is left as it was.
        Dim lsTool As String = GetAttribute(poNode, "Tool", "PDF")
        Dim loTool As ToolStripBetterMenuItem = TryCast(tssbTools.DropDownItems(lsTool), ToolStripBetterMenuItem)
        If loTool Is Nothing Then
            loTool = TryCast(tssbTools.DropDownItems("PDF"), ToolStripBetterMenuItem)
        End If
        If loTool IsNot Nothing Then
            tssbTools.ImageResource = loTool.ImageResource
            ' The chosen item's Name goes into Tag, which SaveSettings reads back and writes only
            ' when it is not "PDF".
            tssbTools.Tag = loTool.Name
            tssbTools.ToolTipText = loTool.ToolTipText
            tssbTools.AutoToolTip = True
        End If

        ' As with the other flags, the box is checked only on an exact Boolean.TrueString match;
        ' otherwise it keeps its current state.
        Dim lsCase = GetAttribute(poNode, "AccountCaseSensative", Boolean.FalseString)
        If lsCase.Equals(Boolean.TrueString) Then
            bcbCase.Checked = True
        End If

        ' Forcing a Display change reformats the money columns of the newly loaded layout through
        ' UpdatePriceFormat and refreshes the grid.
        OnCoreSettingsChanged(T4Screen2.Settings.DefaultSettings.SettingType.Display)

        ' A new adapter replaces any earlier one on each load, seeded with the parsed favorites;
        ' SaveSettings later reads FavoriteAccounts from this instance.
        moGridAdapter = New AccountBoardGridDataAdapter(loFavorites)

        pgAccounts.SetDataAdapter(moGridAdapter)

        Dim lsState = GetAttribute(poNode, "RowState", "")
        ' Row state is applied after the adapter is attached, so the grid has a data source when
        ' the serialized state is restored.
        pgAccounts.SetRowStateSerialized(lsState)

        SetView()

        ' Passing False skips an immediate layout pass.
        ResumeLayout(False)

        ' The adapter starts only after layout resumes, once the grid, view and row state are all
        ' in place.
        moGridAdapter.Initialize()

    End Sub

    ''' <summary>
    ''' Writes the grid, display config and board attributes to poNode. Most attributes are written
    ''' only when they differ from the defaults LoadSettings assumes when they are absent, so an
    ''' unchanged board adds little to the node. pblnMinimum is not read here. A failure is traced,
    ''' and the attributes after the failing step are not written.
    ''' </summary>
    Public Sub SaveSettings(poNode As System.Xml.XmlNode, Optional pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
        Try
            pgAccounts.SaveSettings(poNode, False)

            ConfigUtil.SaveConfigSettings(moDisplayConfig, poNode, False, False, ConfigContext.Default, True)

            ' Firm is saved only when there is more than one firm, as "name,-1" when checked or
            ' "name,0" when not; LoadSettings splits this at the comma.
            If ddcbFirms.Count > 1 Then
                If ddcbFirms.DropDownItem IsNot Nothing Then
                    SaveAttribute(poNode, "Firm", ddcbFirms.DropDownItem.Name & "," & ddcbFirms.Checked * 1)
                End If
            End If

            ' The trimmed search text is saved only when the box is non-empty; LoadSettings trims
            ' on reading it back.
            If txtSearch.Text <> "" Then
                SaveAttribute(poNode, "SS", Trim(txtSearch.Text))
            End If

            ' Written only when checked, so a missing attribute means unchecked on load.
            If tsbSearch.Checked Then
                SaveAttribute(poNode, "SearchChecked", tsbSearch.Checked)
            End If

            ' "PDF" is the default LoadSettings uses, so it is never written.
            If tssbTools.Tag IsNot Nothing AndAlso CStr(tssbTools.Tag) <> "PDF" Then
                SaveAttribute(poNode, "Tool", CStr(tssbTools.Tag))
            End If

            'Save Favorites
            Dim lasFavoriteAccounts() As String = moGridAdapter.FavoriteAccounts.ToArray()
            Dim lsFavoriteAccounts As String = Join(lasFavoriteAccounts, ",")
            If Not String.IsNullOrWhiteSpace(lsFavoriteAccounts) Then
                SaveAttribute(poNode, "FavoriteAccounts", lsFavoriteAccounts)
            End If

            ' Checked favorites are kept only while the button is visible, which mirrors the
            ' column-visibility condition in LoadSettings.
            If tsbFavorites.Visible AndAlso tsbFavorites.Checked Then
                SaveAttribute(poNode, "FavoriteAccountsChecked", Boolean.TrueString)
            End If

            Dim strState As String = pgAccounts.GetRowStateSerialized()
            If Not String.IsNullOrWhiteSpace(strState) Then
                SaveAttribute(poNode, "RowState", strState)
            End If

            If bcbCase.Checked Then
                SaveAttribute(poNode, "AccountCaseSensative", Boolean.TrueString)
            End If

            ' The current view is kept as an integer only for shared layouts, where LoadSettings
            ' reads it back instead of using the layout name.
            If moDisplayConfig.SharedLayout Then
                SaveAttribute(poNode, "AccountView", CInt(AccountView))
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

#Region "Theme & Core Updates"

    ''' <summary>
    ''' Applies number formats to the money columns of the selected layout: account columns in band
    ''' 0 and position columns in band 1. Almost all of them use the shared PriceFormatString. Runs
    ''' from OnCoreSettingsChanged on Display changes.
    ''' </summary>
    Private Sub UpdatePriceFormat()
        Try
            ' This helper skips a Nothing column, so a column missing from the current layout is
            ' passed over instead of failing.
            Dim setFormat As Action(Of StackedPerfGridColumn, String) = Sub(poCol As StackedPerfGridColumn, psFormatString As String)
                                                                            If poCol IsNot Nothing Then
                                                                                poCol.FormatString = psFormatString
                                                                            End If
                                                                        End Sub

            Dim loLayout = pgAccounts.SelectedGridLayout
            ' Without a core or a selected layout nothing is changed.
            If GlobalCore IsNot Nothing AndAlso loLayout IsNot Nothing Then
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountDayPL2.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountCash.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountMargin.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountAutoLiqAlertingMargin.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountFeesAndCommissions.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountBalance.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountMinBalance.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountUPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountRPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountOvernightUPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountNetEquity.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountDayPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountNetDayPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountNetPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)

                ' The delta columns use a fixed two-decimal format instead of the price format.
                ' For example, 1234.5 shows as "1,234.50", 0 as "0.00" and -3 as "-3.00".
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountWorkingDelta.ToString), "{0:#,###,##0.00}")
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountFilledDelta.ToString), "{0:#,###,##0.00}")
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountDelta.ToString), "{0:#,###,##0.00}")

                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLCurDayHeldSettle.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLPrevDayHeldSettleSettle.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLTotalSettle.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)

                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLCurDayMidPrice.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLPrevDayMidPrice.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLTotalMidPrice.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)

                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountNetEquitySettle.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountNetEquityMidPoint.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)

                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLCurDayTheo.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLPrevDayTheo.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLTotalTheo.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountNetEquityTheo.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)

                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountPremium.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)

                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountImportedNetLiq.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountPrevImportedNetLiq.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)

                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountBalance.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountMargin.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountAvailableCash.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountRPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountUPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountOvernightUPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountPremium.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountFeesAndCommissions.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountNetEquity.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)

                ' Band 1 columns are looked up by position indexes, not account indexes.
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionUPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionRPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionMargin.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionAutoLiqAlertingMargin.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionFeesAndCommissions.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionOvernightUPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionDayPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionDayRPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionDayUPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionDayPL2.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)

                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLCurDayHeldSettle.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLPrevDayHeldSettleSettle.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLTotalSettle.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLCurDayMidPrice.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLPrevDayMidPrice.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLTotalMidPrice.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLCurDayTheo.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLPrevDayTheo.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLTotalTheo.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionMaxUPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionMinUPL.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionMaxUPLT.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionMinUPLT.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionMaxUPLS.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionMinUPLS.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
                setFormat(loLayout.GetColumn(1, AccountBoardGridDataAdapter.PositionDataIndex.PositionPremium.ToString), SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds the tab font from the tab display style and reapplies theme colors. Called from
    ''' LoadSettings and on theme changes; any failure is traced and swallowed.
    ''' </summary>
    Protected Overrides Sub OnThemeChanged(sender As Object, e As EventArgs)
        Try
            Dim loTab = SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay
            ' Only the size and style come from the theme; the family stays that of ddTabs.
            Dim loFont As New System.Drawing.Font(ddTabs.Font.FontFamily, loTab.FontSize, loTab.FontStyle)

            ' One font instance is shared by the tab bar, search panel, firm label and firm
            ' dropdown, so they always match.
            ddTabs.Font = loFont

            pnlSearch.Font = loFont

            bldlFirm.Font = loFont

            ddcbFirms.Font = loFont

            ThemeController.ApplyThemeToTip(ttTips)

            ' The search box takes the editor style's colors, not the tab style's.
            txtSearch.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
            txtSearch.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' Reacts to core setting changes given as flags. A Display bit reformats prices, and Display,
    ''' Global or Account_Global each ask for a refresh. For example, Display Or Global reformats
    ''' once and refreshes once.
    ''' </summary>
    Protected Overrides Sub OnCoreSettingsChanged(SettingType As T4Screen2.Settings.DefaultSettings.SettingType)
        Dim lblnRefresh As Boolean = False
        ' Each test needs every bit of that flag to be present in SettingType.
        If (SettingType And T4Screen2.Settings.DefaultSettings.SettingType.Display) = T4Screen2.Settings.DefaultSettings.SettingType.Display Then
            UpdatePriceFormat()
            lblnRefresh = True
        End If

        If (SettingType And T4Screen2.Settings.DefaultSettings.SettingType.Global) = T4Screen2.Settings.DefaultSettings.SettingType.Global Then
            lblnRefresh = True
        End If

        If (SettingType And T4Screen2.Settings.DefaultSettings.SettingType.Account_Global) = T4Screen2.Settings.DefaultSettings.SettingType.Account_Global Then
            lblnRefresh = True
        End If

        ' DDE/RTD tools are reinitialized only when every bit of All is set, not for
        ' single-category changes.
        If (SettingType And T4Screen2.Settings.DefaultSettings.SettingType.All) = T4Screen2.Settings.DefaultSettings.SettingType.All Then
            InitDDERTDTools()
        End If

        ' The grid is refreshed at most once per call, however many categories matched.
        If lblnRefresh Then
            pgAccounts.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Any change to core accounts just repaints the grid; the adapter and layout stay as they are.
    ''' </summary>
    Protected Overrides Sub OnCoreAccountChanged()
        pgAccounts.Refresh()
    End Sub

    '************************************************************************
    'Config Code
    '************************************************************************

    Protected Function GetConfigurables() As System.Collections.Generic.IEnumerable(Of Configuration.IConfigurable)
        ' moDisplayConfig is the only configurable this board exposes.
        Return {moDisplayConfig}
    End Function

    Protected Function GetExConfig() As System.Collections.Generic.IEnumerable(Of Configuration.ConfigParameter)
        ' Extra configuration comes from the accounts grid's columns.
        Return GetColumnExConfig(pgAccounts)
    End Function

#End Region

End Class



End Namespace
