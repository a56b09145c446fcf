' A modal Windows Forms picker that lets the caller choose one contract, one market or contract,
' or a list of markets from the host's market data. Each of the three Display functions sets a
' display mode, fills the left grid gContracts with permissioned contract rows through
' InitExchangesAndContracts, calls ShowDialog, and then reads mbOK together with the selected
' rows. Market rows are loaded lazily: expanding a contract group, double-clicking, or pressing
' Add starts a ContractMarketsLoader, whose callback is marshalled back to the UI thread. The
' callback either merges market rows into gContracts or moves markets into the gSelected grid. The
' radio buttons switch grouping and filtering, and a polling timer reapplies the search text,
' which CustomFilterRow checks against each row.
Imports System.Runtime.InteropServices
Imports DALLEDEX
Imports DALLEDEX.T4Grid

Friend Class frmContractPicker2
	Inherits frmTheme

#Region "External prototypes "
	''' <summary>
	''' Used only by txtSearch_MouseWheel to forward a wheel message to gContracts. The window
	''' handle is passed as IntPtr, and both message parameters are passed as packed 32-bit values
	''' built with DWord.
	''' </summary>
	Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Long
#End Region

    ''' <summary>
    ''' The group header the user last clicked and its group level, where -1 means none.
    ''' GroupHeaderRowClick sets them and a MouseDown outside any group header clears them.
    ''' AddSelectedItem uses them to add a whole group, and CustomDrawGroupRow uses them to
    ''' highlight that header.
    ''' </summary>
    Private moLastGroupRow As GridRow = Nothing
    Private miLastGroupLevel As Integer = -1
    ''' <summary>
    ''' Maps each StrategyType to its position in name order, with Unknown fixed at 0. Market rows
    ''' carry this index so strategy groups sort by name. For example, if the other names sort as A
    ''' then B, they get 1 and 2.
    ''' </summary>
    Private moSortedStrategyIndexes As New Dictionary(Of StrategyType, Integer)
	''' <summary>
	''' Records whether the dialog ended through an OK path. The OK button sets it, and so do the
	''' auto-accept paths after a market list loads or a contract is double-clicked. Each Display
	''' function resets it before ShowDialog and reads it afterwards.
	''' </summary>
	Private mbOK As Boolean
    ''' <summary>
    ''' Chooses the radio-button layout in SetupToolbar and is set by each Display function before
    ''' the grids are filled.
    ''' </summary>
    Private meDisplayMode As DisplayModeType = DisplayModeType.Contract
	Private moHost As Host
    ''' <summary>
    ''' Allowed contract types, where ContractType.All lets every exchange through. DisplayContract
    ''' may replace this with the caller's own list object rather than a copy.
    ''' </summary>
    Private moContractTypes As New List(Of ContractType)
    ''' <summary>
    ''' ClearingExchange values whose exchanges are skipped entirely when contract rows are built.
    ''' </summary>
    Private moExcludeClearingExchanges As New List(Of String)
	''' <summary>
	''' Fore colour for contract rows and for level-1 (contract) group headers.
	''' </summary>
	Private moContractColor As Color = Color.FromArgb(102, 111, 215)
	''' <summary>
	''' Fore colour for market rows.
	''' </summary>
	Private moMarketColor As Color = Color.Green
	''' <summary>
	''' Fore colour for level-2 (strategy) group headers.
	''' </summary>
	Private moStrategyColor As Color = Color.FromArgb(186, 43, 27)
	''' <summary>
	''' Set True only by DisplayMarketChart. It lets a contract row whose market list is complete be
	''' returned as the result itself, and it keeps such contract rows visible in the Markets view.
	''' </summary>
	Private mbAddActiveMarket As Boolean = False
	''' <summary>
	''' The search text the timer last acted on, so ApplySearch runs only when the text changes.
	''' </summary>
	Private msLastSearch As String = ""
    ''' <summary>
    ''' Optional cap on how many markets gSelected may hold. Nothing means no cap. It is checked
    ''' against the visible selected rows.
    ''' </summary>
    Private miMaxMarkets As Integer? = Nothing
    ''' <summary>
    ''' One ContractSortItem per contract UniqueKey, created once and reused on later fills so the
    ''' item and its sort index stay stable. MarketListCompleteInt and the collapse handler index
    ''' moContracts directly, so a contract must already have an entry there.
    ''' </summary>
    Private moContractList As New List(Of ContractSortItem)
    Private moContracts As New Dictionary(Of String, ContractSortItem)
    ''' <summary>
    ''' UniqueKeys of contracts whose market lists have been merged into gContracts. This stops
    ''' repeated loads on expand and drives the view rules in CustomFilterRow.
    ''' </summary>
    Private moMarketListProcessed As New HashSet(Of String)
    ''' <summary>
    ''' Running counters handed to new sort items. The market counter gives selected markets their
    ''' insertion order in gSelected.
    ''' </summary>
    Private miContractSortIndex As Integer = 0
    Private miMarketSortIndex As Integer = 0

	Public Delegate Function AddNodeDelegate(ByVal poNode As TreeNode) As Integer

	''' <summary>
	''' Overlays one 32-bit Integer with its two 16-bit halves so two shorts can be packed into a
	''' single SendMessage parameter. LoWord sits at offset 0, which is the low half on the
	''' little-endian layout Windows uses.
	''' </summary>
	<StructLayout(LayoutKind.Explicit)> Private Structure DWord
		<FieldOffset(0)> Public LongValue As Integer
		<FieldOffset(0)> Public LoWord As Short
		<FieldOffset(2)> Public HiWord As Short
	End Structure

	''' <summary>
	''' DisplayContract uses Contract, DisplayMarketMulti uses MarketList and DisplayMarketChart
	''' uses ContractMarket. SetupToolbar maps each mode to the visible view buttons.
	''' </summary>
	Private Enum DisplayModeType
		Contract = 0
		MarketList = 1
		Market = 2
		ContractMarket = 3
	End Enum

	Public Sub New()
	
		' This call is required by the Windows Form Designer.
		InitializeComponent()
		
		' Add any initialization after the InitializeComponent() call.
		initializeScreenText()

        ' Initialize sorted strategy indexes
        Dim oSortedStrategies As New SortedList(Of String, StrategyType)
        ' Duplicate names are skipped because SortedList.Add throws on a repeated key. Unknown is
        ' left out here and given 0 separately.
        For Each eStrategy As StrategyType In [Enum].GetValues(GetType(StrategyType))
            If Not eStrategy.Equals(StrategyType.Unknown) AndAlso Not oSortedStrategies.ContainsKey(eStrategy.ToString) Then
                oSortedStrategies.Add(eStrategy.ToString, eStrategy)
            End If
        Next

        ' Contract (Root) Contract Strategy Index: 0
        moSortedStrategyIndexes.Add(StrategyType.Unknown, 0)
        Dim iSortIndex As Integer = 1
        ' SortedList values enumerate in key order, so indexes 1, 2, 3 and so on follow the sorted
        ' strategy names.
        For Each eStrategy As StrategyType In oSortedStrategies.Values
            moSortedStrategyIndexes.Add(eStrategy, iSortIndex)
            iSortIndex += 1
        Next

        ' The grid settings are applied before columns are added. CreateColumns then calls
        ' UpdateColumns, which reads the radio buttons to set the initial grouping.
        InitGrid()
        CreateColumns()

	End Sub
    Protected Overrides Sub OnLayout(ByVal levent As System.Windows.Forms.LayoutEventArgs)
		' Runs on every layout pass, so theme colours are reapplied whenever the form lays out.
		' Each radio button's fore colour depends on whether it is currently checked.
		MyBase.OnLayout(levent)
		txtSearch.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
		txtSearch.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
		rbContracts.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
		rbContracts.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
		rbContracts.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
		rbContracts.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
		rbContracts.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
		If rbContracts.Checked Then
			rbContracts.ForeColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.FontColor
		Else
			rbContracts.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
		End If
		rbMarkets.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
		rbMarkets.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
		rbMarkets.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
		rbMarkets.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
		rbMarkets.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
		If rbMarkets.Checked Then
			rbMarkets.ForeColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.FontColor
		Else
			rbMarkets.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
		End If
		rbSynthetics.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
		rbSynthetics.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
		rbSynthetics.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
		rbSynthetics.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
		rbSynthetics.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
		If rbSynthetics.Checked Then
			rbSynthetics.ForeColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.FontColor
		Else
			rbSynthetics.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
		End If
		cmdAdd.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
		cmdAdd.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
		cmdAdd.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
		cmdAdd.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
		cmdAdd.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
		cmdAdd.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
		cmdAdd.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		cmdRemove.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
		cmdRemove.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
		cmdRemove.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
		cmdRemove.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
		cmdRemove.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
		cmdRemove.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
		cmdRemove.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		cmdOK.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
		cmdOK.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
		cmdOK.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
		cmdOK.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
		cmdOK.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
		cmdOK.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
		cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		cmdCancel.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
		cmdCancel.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
		cmdCancel.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
		cmdCancel.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
		cmdCancel.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
		cmdCancel.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
		cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		fraSelected.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
		fraSelected.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
    End Sub

    Private Sub SetCursor(ByVal cursor As Cursor)
        ' The grids get the cursor too, because the form's cursor is not shown while the pointer
        ' is over a child control that has its own.
        Me.Cursor = cursor
        gContracts.Cursor = cursor
        gSelected.Cursor = cursor
    End Sub
    ''' <summary>
    ''' Returns the distinct contracts of the given markets in first-seen order, or an empty list
    ''' when markets is Nothing. For example, markets A1, A2 and B1, where A1 and A2 share contract
    ''' A, give the list A, B.
    ''' </summary>
    Private Function GetDefaultContracts(ByVal markets As List(Of Market)) As List(Of Contract)
        Dim oContracts As New List(Of Contract)

        If Not markets Is Nothing Then
            For Each oMarket As Market In markets
                If Not oContracts.Contains(oMarket.Contract) Then
                    oContracts.Add(oMarket.Contract)
                End If
            Next
        End If

        Return oContracts
    End Function
    ''' <summary>
    ''' Shows the dialog with the selected-markets panel and returns the markets in gSelected in
    ''' their grid order. If the dialog is cancelled, the poDefault list object itself is returned
    ''' unchanged, which is Nothing when no default was given. piMaxMarkets limits both the
    ''' preloaded defaults and later additions.
    ''' </summary>
    Friend Function DisplayMarketMulti(ByRef poHost As Host, ByRef psTitle As String, ByRef psPrompt As String,
                                       ByRef poDefault As List(Of Market),
                                       Optional ByRef poFindMarket As Market = Nothing,
                                       Optional ByVal piMaxMarkets As Integer? = Nothing) As List(Of Market)
        ' Set before SelectDefaultMarkets so the preloaded defaults already respect the cap.
        miMaxMarkets = piMaxMarkets
        Text = IIf(psTitle <> "", psTitle, _
                   ResourceManager.GetResourceString(Me.GetType, "Contract Picker"))
        lblPrompt.Text = IIf(psPrompt <> "", psPrompt, ResourceManager.GetResourceString(Me.GetType, "Please select a list of markets", ResourceStringFormatType.SENTENCE))
        meDisplayMode = DisplayModeType.MarketList
        pnlSelected.Visible = True

        moHost = poHost
        moContractTypes.Clear()
        moContractTypes.Add(ContractType.All)
        moExcludeClearingExchanges.Clear()
        ' False starts the MarketList mode on the Contracts view.
        SetupToolbar(False)
        ' Passing the defaults' contracts expands their groups and scrolls to the first one found.
        InitExchangesAndContracts(GetDefaultContracts(poDefault))
        SelectDefaultMarkets(poDefault)

        mbOK = False
        TopMost = True
        ShowDialog()

        Dim oMarkets As List(Of Market) = poDefault
        If mbOK Then
            oMarkets = New List(Of Market)
            ' Only rows carrying a Market are returned. Their order follows the ascending
            ' MarketSort column, which is the order they were added in.
            For Each oRow As GridRow In gSelected.Rows.VisibleRows
                Dim oSelectedRowData As SelectedRowData = oRow.RowData
                If oSelectedRowData.Market IsNot Nothing Then
                    oMarkets.Add(oSelectedRowData.Market)
                End If
            Next
        End If
        ' Close is called only after the result has been read from the grids.
        Close()

        Return oMarkets
    End Function

	''' <summary>
	''' Returns a Contract, a Market, or Nothing. A Contract is returned only when a contract row is
	''' chosen and its market list is already complete. SetupToolbar(True) opens on the Markets
	''' view, and no defaults are preselected.
	''' </summary>
	Public Function DisplayMarketChart(ByRef poHost As Host, ByRef psTitle As String, ByRef psPrompt As String) As Object
        Text = IIf(psTitle <> "", psTitle, ResourceManager.GetResourceString(Me.GetType, "Market Picker"))
        lblPrompt.Text = IIf(psPrompt <> "", psPrompt, ResourceManager.GetResourceString(Me.GetType, "Please select a market", ResourceStringFormatType.SENTENCE))
        meDisplayMode = DisplayModeType.ContractMarket
        pnlSelected.Visible = False

        moHost = poHost
        mbAddActiveMarket = True
        ' The selected panel is hidden in this mode, so the contract grid takes the full tab
        ' width.
        pnlContracts.Width = pnlTabs.Width
        moContractTypes.Clear()
        moContractTypes.Add(ContractType.All)
        moExcludeClearingExchanges.Clear()
        SetupToolbar(True)
        InitExchangesAndContracts(New List(Of Contract))

        mbOK = False
        TopMost = True
        ShowDialog()

		Dim oObject As Object = Nothing
		If mbOK Then
			' Only the first selected row counts, even when several are selected.
			If gContracts.SelectedRows().Count > 0 Then
				Dim oRow As ContractRowData = gContracts.SelectedRows()(0).RowData
				' For a contract row whose market list is not complete, the Market branch below
				' runs and yields Nothing.
				If mbAddActiveMarket AndAlso oRow.Market Is Nothing AndAlso oRow.Contract.MarketListComplete Then
					oObject = oRow.Contract
				Else
					oObject = oRow.Market
				End If
			End If
        End If
        Close()

		Return oObject
    End Function

    ''' <summary>
    ''' Returns the Contract of the first selected row in gContracts, whether that row is a contract
    ''' row or a market row. On cancel, or when no row is selected, it returns poDefault. Non-null
    ''' type and exclusion lists are held directly, not copied.
    ''' </summary>
    Friend Function DisplayContract(ByRef poHost As Host,
                                    ByRef psTitle As String,
                                    ByRef psPrompt As String,
                                    ByRef poDefault As Contract,
                                    ByVal poContractTypes As List(Of ContractType),
                                    ByVal poExcludeClearingExchanges As List(Of String)) As Contract
        Text = IIf(psTitle <> "", psTitle, ResourceManager.GetResourceString(Me.GetType, "Contract Picker"))
        lblPrompt.Text = IIf(psPrompt <> "", psPrompt, ResourceManager.GetResourceString(Me.GetType, "Please select a contract", ResourceStringFormatType.SENTENCE))
        meDisplayMode = DisplayModeType.Contract
        pnlSelected.Visible = False

        moHost = poHost
        pnlContracts.Width = pnlTabs.Width
        ' A Nothing type list means every contract type is allowed.
        If Not poContractTypes Is Nothing Then
            moContractTypes = poContractTypes
        Else
            moContractTypes.Clear()
            moContractTypes.Add(ContractType.All)
        End If
        If Not poExcludeClearingExchanges Is Nothing Then
            moExcludeClearingExchanges = poExcludeClearingExchanges
        Else
            moExcludeClearingExchanges.Clear()
        End If
        SetupToolbar(False)

		Dim oContract As Contract
        Dim oTmp As New List(Of Contract)
		' The single default is wrapped in a list so InitExchangesAndContracts can expand its
		' groups and scroll to it.
		If Not poDefault Is Nothing Then oTmp.Add(poDefault)
		InitExchangesAndContracts(oTmp)

        mbOK = False
        TopMost = True
        ShowDialog()

        oContract = poDefault
		If mbOK AndAlso gContracts.SelectedRows().Count > 0 Then
			Dim oRow As ContractRowData = gContracts.SelectedRows()(0).RowData
			oContract = oRow.Contract
		End If
        Close()

        Return oContract
    End Function
	
	''' <summary>
	''' Shows or hides the view buttons and checks one of them according to meDisplayMode, then
	''' rebuilds the grouping and search. Setting Checked here raises the CheckedChanged handlers,
	''' but those return early while the form is hidden. That is why the column and search refresh
	''' is called explicitly at the end.
	''' </summary>
	Private Sub SetupToolbar(ByVal pblnMarketsAsDefault As Boolean)
	
        Select Case meDisplayMode
            Case DisplayModeType.Market
                rbContracts.Visible = False
                rbContracts.Checked = False
                rbMarkets.Visible = True
                rbMarkets.Checked = True
                rbSynthetics.Visible = True

            Case DisplayModeType.ContractMarket, DisplayModeType.MarketList
                rbContracts.Visible = True
                rbMarkets.Visible = True
                rbSynthetics.Visible = True
                pnlMarkets.Visible = True
                ' The argument only matters in these two modes: True opens on Markets, False opens
                ' on Contracts.
                rbContracts.Checked = Not pblnMarketsAsDefault
                rbMarkets.Checked = pblnMarketsAsDefault

            Case Else
                rbContracts.Visible = True
                rbContracts.Checked = True
                rbMarkets.Visible = False
                rbSynthetics.Visible = False
                pnlMarkets.Visible = False
        End Select

        ' These Begin/End pairs wrap the nested pairs inside UpdateColumns and ApplySearch, so the
        ' grids repaint once.
        gContracts.BeginUpdate()
        gSelected.BeginUpdate()
        UpdateColumns()
        ApplySearch()
        gContracts.EndUpdate()
        gSelected.EndUpdate()
    End Sub
    ''' <summary>
    ''' Walks every exchange in the host's market data and keeps those that pass the type filter,
    ''' the clearing exclusion, the enabled check, the market-data check, and the Real or Synthetic
    ''' type check. For each enabled permissioned contract it adds or updates one contract row. Rows
    ''' for default contracts get their group levels 0 and 1 expanded, and the grid scrolls to the
    ''' first such row.
    ''' </summary>
    Private Sub InitExchangesAndContracts(ByVal poDefault As List(Of Contract))
        gContracts.BeginUpdate()
        Dim oDefaultRow As GridRow = Nothing
        For Each oExchange As Exchange In moHost.MarketData.Exchanges
            ' ContractType.All in the list means every contract type is allowed.
            If moContractTypes.Contains(ContractType.All) OrElse moContractTypes.Contains(oExchange.ContractType) Then
                If Not moExcludeClearingExchanges.Contains(oExchange.ClearingExchange) Then
                    If oExchange.Enabled AndAlso oExchange.MarketDataType <> MarketDataType.None Then
                        ' SetupToolbar always checks one view button before this is called from
                        ' the Display functions.
                        If rbContracts.Checked OrElse rbMarkets.Checked OrElse rbSynthetics.Checked Then
                           If oExchange.Type = MarketType.Real OrElse oExchange.Type = MarketType.Synthetic Then
                                Dim alContracts As ArrayList = oExchange.Contracts.GetPermissionedList()
                                If alContracts.Count > 0 Then
                                    For Each oContract As Contract In alContracts
                                        If oContract.Enabled Then
                                            Dim oContractSortItem As ContractSortItem = Nothing
                                            ' A cached sort item is reused so its original sort
                                            ' index is kept. The counter still advances for every
                                            ' enabled contract, so later fills leave gaps in the
                                            ' numbering.
                                            If Not moContracts.TryGetValue(oContract.UniqueKey, oContractSortItem) Then
                                                oContractSortItem = New ContractSortItem(oContract, miContractSortIndex)
                                                moContractList.Add(oContractSortItem)
                                                moContracts.Add(oContractSortItem.UniqueKey, oContractSortItem)
                                            End If

                                            Dim oRow As GridRow = Nothing
                                            ' The row is matched on data index 0, so calling this
                                            ' again updates the existing row instead of adding a
                                            ' duplicate.
                                            If TryAddUpdateRow(gContracts, New ContractRowData(oContractSortItem), oRow) Then
                                                If (Not poDefault Is Nothing) AndAlso (poDefault.Count > 0) Then
                                                    If gContracts.GroupedColumns.Count > 0 Then
                                                        If Not oRow Is Nothing Then
                                                            If Not oRow.RowData Is Nothing Then
                                                                If poDefault.Contains(oContract) Then
                                                                    ' Expand all group rows down to default
                                                                    If gContracts.GroupedColumns.Count > 0 Then
                                                                        ' Level 0 is the exchange group and level 1 is the
                                                                        ' contract group. In the Contracts view only the
                                                                        ' exchange column is grouped, so the level-1 expand
                                                                        ' is skipped.
                                                                        gContracts.ExpandGroup(oRow, 0)
                                                                    End If
                                                                    If gContracts.GroupedColumns.Count > 1 Then
                                                                        gContracts.ExpandGroup(oRow, 1)
                                                                    End If
                                                                    ' Only the first default row found is remembered for
                                                                    ' scrolling.
                                                                    If oDefaultRow Is Nothing Then oDefaultRow = oRow
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            miContractSortIndex += 1
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        gContracts.EndUpdate()
        ' The scroll happens after EndUpdate so it uses the final row layout.
        If Not (oDefaultRow Is Nothing) Then
            gContracts.ScrollToRow(oDefaultRow)
        End If
    End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		' Setting DialogResult ends ShowDialog. mbOK is the flag the Display functions actually
		' read.
		mbOK = False
		DialogResult = DialogResult.Cancel
	End Sub
	
	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
		mbOK = True
		DialogResult = DialogResult.OK
	End Sub
	
	Public Delegate Sub MarketListCompleteDelegate(ByVal poMarketList As MarketList)
    ''' <summary>
    ''' Loader callback for merging a contract's markets into gContracts. Off the UI thread it posts
    ''' itself back with BeginInvoke and returns at once. On the UI thread, a non-empty list is
    ''' merged and an empty list resets the row filter. The wait cursor and loading label are
    ''' cleared in both cases.
    ''' </summary>
    Private Sub MarketListComplete(ByVal poMarketList As MarketList)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MarketListCompleteDelegate(AddressOf MarketListComplete), New Object() {poMarketList})
        Else
            If poMarketList.Count > 0 Then
                gContracts.BeginUpdate()
                MarketListCompleteInt(poMarketList)
                gContracts.EndUpdate()
            Else
                gContracts.SetRowFilter(Nothing)
            End If

            SetCursor(Cursors.Default)
            lblLoading.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Copies the markets under the host read lock, so the slower grid updates run after the lock
    ''' is released. It then adds a row for each enabled market that is not yet delisted, and
    ''' finally refreshes the contract row. Any exception is traced and the grid update is still
    ''' closed.
    ''' </summary>
    Private Sub MarketListCompleteInt(ByVal poMarketList As MarketList)
        Dim oMarkets As New List(Of Market)
        Try
            moHost.EnterReadLock("frmContractPicker2::MarketListCompleteInt", -1)
            oMarkets.AddRange(poMarketList)
        Catch e As Exception
            TraceException(TraceLevel.Error, e, "", "")
        Finally
            ' The lock is released in Finally even if the copy throws. The label must match the
            ' one used on entry.
            moHost.ExitLock("frmContractPicker2::MarketListCompleteInt")
        End Try

        Try
            gContracts.BeginUpdate()

            ' Update list of processed contracts
            moMarketListProcessed.Add(poMarketList.GetContract.UniqueKey)

            If oMarkets.Count > 0 Then
                ' Indexed directly, so the list's contract must already have a sort item from
                ' InitExchangesAndContracts. A missing key throws and is traced by the Catch
                ' below.
                Dim oLastContractSortItem As ContractSortItem = moContracts(poMarketList.GetContract.UniqueKey)
                Dim oContractSortItem As ContractSortItem = Nothing
                ' The delisting cut-off is one day before the host's remote time. For example, at
                ' 10:00 on day D, a market delisting at 11:00 on D-1 is still shown, but one
                ' delisting at 09:00 on D-1 is not.
                Dim oUndFixed As DateTime = moHost.RemoteTime.AddDays(-1.0)
                For Each oMarket As Market In oMarkets
                    ' Need to add market
                    If (oContractSortItem Is Nothing) Then
                        oContractSortItem = moContracts(oMarket.Contract.UniqueKey)
                    End If

                    If (oMarket.Enabled AndAlso oMarket.DelistDate > oUndFixed) Then
                        ' Every StrategyType value was given an index in the constructor, so this
                        ' lookup covers every defined strategy.
                        TryAddUpdateRow(gContracts, New ContractRowData(oLastContractSortItem, oMarket, moSortedStrategyIndexes(oMarket.StrategyType)), Nothing)
                    End If
                Next

                If Not oContractSortItem Is Nothing Then
                    ' Create entry for underlying
                    TryAddUpdateRow(gContracts, New ContractRowData(oContractSortItem), Nothing)
                End If
            End If
        Catch e As Exception
            TraceException(TraceLevel.Error, e, "", "")
        Finally
            gContracts.EndUpdate()
        End Try
    End Sub
	
	''' <summary>
	''' Adds the data as a new row, or updates the row whose key matches data(0). Both grids find
	''' rows by data index 0 through SetFindDataIndex(0). Returns True and sets row only when the
	''' grid and data are non-null and no exception occurs. Otherwise row is left as it was passed
	''' in.
	''' </summary>
	Private Function TryAddUpdateRow(ByVal grid As T4Grid.T4Grid, ByVal data As DALLEDEX.T4Grid.IGridDataObject, ByRef row As GridRow) As Boolean
		Dim bOK As Boolean = False

		Try
			If Not grid Is Nothing AndAlso Not data Is Nothing Then
				Dim oRow As GridRow = grid.FindRow(data(0))
				If oRow Is Nothing Then
					oRow = grid.AddRow(data)
				Else
					grid.UpdateRow(oRow, data)
				End If
				row = oRow
				bOK = True
			End If
		Catch e As Exception
			TraceException(TraceLevel.Error, e, "", "")
		End Try

		Return bOK
	End Function
    ''' <summary>
    ''' Preloads the default markets into gSelected and stops once the cap is reached. For example,
    ''' with a cap of 2 and three defaults, only the first two are added. OK is enabled only if at
    ''' least one default was processed.
    ''' </summary>
    Private Sub SelectDefaultMarkets(ByRef poDefault As List(Of Market))
        Dim bOK As Boolean = False
        If Not poDefault Is Nothing Then
            For Each oMarket As Market In poDefault
                If Me.miMaxMarkets.HasValue AndAlso gSelected.Rows.VisibleRows.Count >= Me.miMaxMarkets.Value Then
                    Exit For
                End If
                Dim oMarketSortItem As New MarketSortItem(oMarket, miMarketSortIndex)
                Dim oSelectedRowData As New SelectedRowData(oMarketSortItem)
                TryAddUpdateRow(gSelected, New SelectedRowData(oMarketSortItem), Nothing)
                bOK = True
                miMarketSortIndex += 1
            Next
        End If
        cmdOK.Enabled = bOK
    End Sub
    Public Delegate Sub SelectedMarketListCompleteDelegate(ByVal poMarketList As MarketList, ByVal blnClose As Boolean)
    ''' <summary>
    ''' Loader callback used when markets should be selected rather than merged. For an option
    ''' contract it selects the markets from GetFirstOptionMarkets(StrategyType.Unknown, 0); for any
    ''' other contract it selects just the first market. When gSelected is hidden (the single-pick
    ''' modes), a selection also ends the dialog with OK.
    ''' </summary>
    Private Sub SelectContractMarketListComplete(ByVal poMarketList As MarketList)
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MarketListCompleteDelegate(AddressOf SelectContractMarketListComplete), New Object() {poMarketList})
        Else
            If Not poMarketList Is Nothing AndAlso poMarketList.Count > 0 Then
                Dim oContract As Contract = poMarketList.GetContract
                If oContract.ContractType = ContractType.Option Then
                    For Each oMarket As Market In poMarketList.GetFirstOptionMarkets(StrategyType.Unknown, 0)
                        SelectItem(oMarket)
                        If Not gSelected.Visible Then
                            mbOK = True
                            DialogResult = DialogResult.OK
                        End If
                    Next
                Else
                    Dim oMarket As Market = poMarketList.GetFirstMarket
                    SelectItem(oMarket)
                    If Not gSelected.Visible Then
                        mbOK = True
                        DialogResult = DialogResult.OK
                    End If
                End If
            End If

            SetCursor(Cursors.Default)
            lblLoading.Visible = False
        End If
    End Sub
	''' <summary>
	''' Starts one market load for each enabled contract of an exchange. On eSignal exchanges, only
	''' contracts that MarketUtil.IsEMiniContract accepts are loaded. Each load completes on its own
	''' through SelectContractMarketListComplete.
	''' </summary>
	Private Sub SelectExchangeContractList(ByVal poContractList As ArrayList)
		Dim sSearch As String = txtSearch.Text.Trim.ToUpper
		
		If Not poContractList Is Nothing Then
			For Each oContract As Contract In poContractList
				Dim bOK As Boolean = oContract.Enabled
				If oContract.Exchange.MarketDataType = MarketDataType.eSignal AndAlso Not MarketUtil.IsEMiniContract(oContract.InternalDescription) Then bOK = False
				If bOK Then
					Dim oLoader As New ContractMarketsLoader(oContract, Sub() SelectContractMarketListComplete(oContract.Markets))
					SetCursor(Cursors.WaitCursor)
					lblLoading.Visible = True
					oLoader.Load()
				End If
			Next
		End If
	End Sub
	
	Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click
		AddSelectedItem()
	End Sub
	
	Private Sub cmdRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemove.Click
		RemoveSelectedItems()
	End Sub
	
	Private Sub gContracts_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles gContracts.DoubleClick
		' DoubleClick carries no coordinates, so the current cursor position is converted to grid
		' coordinates and hit-tested.
		Dim oPointScreen As Point = Cursor.Position
		Dim oPointGrid As Point = gContracts.PointToClient(oPointScreen)
		Dim oInfo As HitInfo = gContracts.ComputeHitInfo(oPointGrid)
		Dim oRow As GridRow = oInfo.Row
		If Not oRow Is Nothing Then
			If Not oInfo.InColumnHeader AndAlso Not oInfo.InGroupHeader AndAlso Not oInfo.InRowHeader Then
				Dim oData As ContractRowData = oRow.RowData
				' A market row is added to the selection directly. A contract row either ends the
				' dialog at once, in chart mode when its markets are complete, or loads its
				' markets and selects the first one.
				If Not oData.Market Is Nothing Then
					SelectItem(oData.Market)
				Else
					If mbAddActiveMarket AndAlso oData.Market Is Nothing AndAlso oData.Contract.MarketListComplete Then
						mbOK = True
						DialogResult = DialogResult.OK
					Else
						Dim oLoader As New ContractMarketsLoader(oData.Contract, Sub() SelectContractMarketListComplete(oData.Contract.Markets))
						SetCursor(Cursors.WaitCursor)
						lblLoading.Visible = True
						oLoader.Load()
					End If
				End If
			End If
		End If
	End Sub
	
	Private Sub gSelected_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles gSelected.DoubleClick
		RemoveSelectedItems()
	End Sub
	
	Private Sub RemoveSelectedItems()
		' The selected rows are copied first so the removal loop does not enumerate the collection
		' it is changing.
		Dim oRows As New List(Of GridRow)
		For Each oRow As GridRow In gSelected.SelectedRows
			oRows.Add(oRow)
		Next
		For Each oRow As GridRow In oRows
			gSelected.RemoveRow(oRow)
		Next

		' OK stays enabled only while at least one market is still selected.
		cmdOK.Enabled = gSelected.RowCount > 0
	End Sub
	
    ''' <summary>
    ''' Adds a market to gSelected unless it is already there or the cap is reached. For example,
    ''' with a cap of 3 and three rows selected, a new market is not added, but OK remains enabled
    ''' because rows exist.
    ''' </summary>
    Private Sub SelectItem(ByVal poMarket As Market)
        Dim bOK As Boolean = False
        ' Selected rows are keyed by MarketID, so the same market is never added twice.
        Dim oSelectedRow As GridRow = gSelected.FindRow(poMarket.MarketID)
        If oSelectedRow Is Nothing Then
            ' When the cap is reached, the market is not added and bOK stays False. OK then stays
            ' enabled only if markets are already selected.
            If Not miMaxMarkets.HasValue OrElse gSelected.Rows.VisibleRows.Count < miMaxMarkets.Value Then
                Dim oMarketSortItem As New MarketSortItem(poMarket, miMarketSortIndex)
                TryAddUpdateRow(gSelected, New SelectedRowData(oMarketSortItem), Nothing)
                bOK = True
                miMarketSortIndex += 1
            End If
        Else
            bOK = True
        End If
        cmdOK.Enabled = bOK OrElse gSelected.RowCount > 0
    End Sub
	''' <summary>
	''' When a group header was the last thing clicked, its whole group is added according to its
	''' level. The levels follow the Markets-view grouping of Exchange, Contract and StrategyGroup.
	''' Otherwise each selected row in gContracts is added, and contract rows first load their
	''' markets.
	''' </summary>
	Private Sub AddSelectedItem()
		If Not moLastGroupRow Is Nothing AndAlso Not moLastGroupRow.RowData Is Nothing Then
			Dim oRowData As ContractRowData = moLastGroupRow.RowData
			Select Case miLastGroupLevel
				Case 0
					' Last group was exchange. Add all contracts in last group
					Dim alContracts As ArrayList = oRowData.Contract.Exchange.Contracts.GetPermissionedList()
					SelectExchangeContractList(alContracts)
				Case 1
					' Last group was root contract. Add all markets in last group
					Dim oLoader As New ContractMarketsLoader(oRowData.Contract, Sub() SelectContractMarketListComplete(oRowData.Contract.Markets))
					SetCursor(Cursors.WaitCursor)
					lblLoading.Visible = True
					oLoader.Load()
				Case 2
					' Last group was strategy group. Add all markets in group
					Dim oMarkets As MarketList = oRowData.Contract.Markets
					Dim oStrategy As StrategyType = oRowData.Market.StrategyType
                    ' Options take the first option markets for the group's strategy. Other
                    ' contracts take every market whose strategy and contract type match the group
                    ' row's contract.
                    If oRowData.Contract.ContractType = ContractType.Option Then
                        Dim alMarkets As ArrayList = oMarkets.GetFirstOptionMarkets(oStrategy, 0)
                        For Each oMarket As Market In alMarkets
                            SelectItem(oMarket)
                        Next
                    Else
                        If Not oMarkets Is Nothing Then
                            For Each oMarket As Market In oMarkets
                                If oMarket.StrategyType.Equals(oStrategy) AndAlso oMarket.ContractType.Equals(oRowData.Contract.ContractType) Then
                                    SelectItem(oMarket)
                                End If
                            Next
                        End If
                    End If

            End Select
        Else
            For Each oRow As GridRow In gContracts.SelectedRows
                Dim oRowData As ContractRowData = oRow.RowData
                If Not oRowData.Market Is Nothing Then
                    SelectItem(oRowData.Market)
                ElseIf Not oRowData.Contract Is Nothing Then
                    ' Load contract
                    Dim oLoader As New ContractMarketsLoader(oRowData.Contract, Sub() SelectContractMarketListComplete(oRowData.Contract.Markets))
                    SetCursor(Cursors.WaitCursor)
                    lblLoading.Visible = True
                    oLoader.Load()
                End If
            Next
        End If
    End Sub

    Private Sub rbContracts_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbContracts.CheckedChanged
        ' Returns early while the form is hidden, so setup code can set Checked freely. It also
        ' returns for the button that just became unchecked, because switching views raises this
        ' event on both buttons.
        If Not Me.Visible OrElse Not rbContracts.Checked Then Exit Sub
        SetCursor(Cursors.WaitCursor)
        lblLoading.Visible = True
        If rbContracts.Checked Then
            rbContracts.ForeColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.FontColor
        Else
            rbContracts.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
        End If
        gContracts.BeginUpdate()
        gSelected.BeginUpdate()
        UpdateColumns()
        ApplySearch()
        gContracts.EndUpdate()
        gSelected.EndUpdate()
        SetCursor(Cursors.Default)
        lblLoading.Visible = False
    End Sub
	
	Private Sub rbMarkets_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbMarkets.CheckedChanged
		' Same guard and refresh as the Contracts handler, run for the button that became checked.
		If Me.Visible AndAlso rbMarkets.Checked Then
			SetCursor(Cursors.WaitCursor)
			lblLoading.Visible = True
			If rbMarkets.Checked Then
				rbMarkets.ForeColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.FontColor
			Else
				rbMarkets.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
			End If
			gContracts.BeginUpdate()
			gSelected.BeginUpdate()
			UpdateColumns()
			ApplySearch()
			gContracts.EndUpdate()
			gSelected.EndUpdate()
			SetCursor(Cursors.Default)
			lblLoading.Visible = False
		End If
	End Sub

	Private Sub rbSynthetics_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbSynthetics.CheckedChanged
		If Me.Visible AndAlso rbSynthetics.Checked Then
			SetCursor(Cursors.WaitCursor)
			lblLoading.Visible = True
			If rbSynthetics.Checked Then
				rbSynthetics.ForeColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.FontColor
			Else
				rbSynthetics.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
			End If
			gContracts.BeginUpdate()
			gSelected.BeginUpdate()
			UpdateColumns()
			ApplySearch()
			gContracts.EndUpdate()
			gSelected.EndUpdate()
			SetCursor(Cursors.Default)
			lblLoading.Visible = False
		End If
	End Sub

    Protected Sub initializeScreenText()
        ' Button and label captions are looked up as resource strings keyed by this form's type.
        cmdCancel.Text = ResourceManager.GetResourceString(Me.GetType, "Cancel")
        cmdOK.Text = ResourceManager.GetResourceString(Me.GetType, "OK")
        rbContracts.Text = ResourceManager.GetResourceString(Me.GetType, "Contracts")
        rbMarkets.Text = ResourceManager.GetResourceString(Me.GetType, "Markets")
		lblSearch.Text = ResourceManager.GetResourceString(Me.GetType, "Search")
		lblLoading.Text = ResourceManager.GetResourceString(Me.GetType, "Loading Markets...")
    End Sub


	Private Sub txtSearch_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtSearch.MouseWheel
		' One DWord is built per message parameter: wParam carries the wheel delta and button
		' flags, and lParam carries the screen point.
		Dim tmpLoWord As DWord
		Dim tmpHiWord As DWord
		
		' The delta is stored as a signed 16-bit value, for example 120 for one notch away from
		' the user.
		tmpLoWord.HiWord = e.Delta
		' These values are the Win32 MK_ button flags. Only a single pressed button matches a
		' case, and with no button pressed the low word stays 0.
		Select Case e.Button
			Case Windows.Forms.MouseButtons.Left
				tmpLoWord.LoWord = &H1S
			Case Windows.Forms.MouseButtons.Middle
				tmpLoWord.LoWord = &H10S
			Case Windows.Forms.MouseButtons.Right
				tmpLoWord.LoWord = &H2S
			Case Windows.Forms.MouseButtons.XButton1
				tmpLoWord.LoWord = &H20S
			Case Windows.Forms.MouseButtons.XButton2
				tmpLoWord.LoWord = &H40S
		End Select

		Dim oScreenPoint As Point = txtSearch.PointToScreen(e.Location)
		tmpHiWord.HiWord = oScreenPoint.Y
		tmpHiWord.LoWord = oScreenPoint.X
		
		' This sends the mouse wheel message to the contracts grid, so wheeling over the search
		' box scrolls the list. wParam carries the wheel delta in the high word and the button
		' flags in the low word. lParam carries Y in the high word and X in the low word, which
		' are screen coordinates.
		SendMessage(gContracts.Handle, &H20AS, tmpLoWord.LongValue, tmpHiWord.LongValue)
	End Sub

	''' <summary>
	''' Configures both grids the same way, except that only gContracts indents its groups.
	''' SetFindDataIndex(0) makes FindRow match on data index 0, which TryAddUpdateRow and
	''' SelectItem rely on. An exception is only traced, so a grid may be left partly configured.
	''' </summary>
	Private Sub InitGrid()
		Try
			With gContracts
				.AsyncMode = AsyncMode.ProcessSingleRow
				.SelectionMode = SelectionMode.MultiSelectExtended
				.SetFindDataIndex(0)

				.AutoSizeOnFontChange = BestFitType.AllCells
				.DefaultGridStyles.Grid.AllMargins = 2

				.GroupMode = GroupMode.SingleGroup
				.GroupSelectionMode = GroupSelectionMode.GroupSelection
				.IndentGroups = True
				.GroupCollapseMode = GroupCollapseMode.MultipleGroups
				.RowHeaderVisisble = False
                .ColumnHeaderVisisble = False

				.WrapRowFocus = True
				.EditMode = EditMode.NoEdit
				.FocusMode = FocusMode.ColumnAndRowFocus
				.GridLines = GridLines.None
				.Refresh()
			End With
			With gSelected
				.AsyncMode = AsyncMode.ProcessSingleRow
				.SelectionMode = SelectionMode.MultiSelectExtended
				.SetFindDataIndex(0)

				.AutoSizeOnFontChange = BestFitType.AllCells
				.DefaultGridStyles.Grid.AllMargins = 2

				.GroupMode = GroupMode.SingleGroup
				.GroupSelectionMode = GroupSelectionMode.GroupSelection
				.IndentGroups = False
				.GroupCollapseMode = GroupCollapseMode.MultipleGroups
				.RowHeaderVisisble = False
                .ColumnHeaderVisisble = False

				.WrapRowFocus = True
				.EditMode = EditMode.NoEdit
				.FocusMode = FocusMode.ColumnAndRowFocus
				.GridLines = GridLines.None
				.Refresh()
			End With

            ThemeController.ApplyThemeToPickerGrid(gContracts, 8.0F)
            ThemeController.ApplyThemeToPickerGrid(gSelected, 8.0F)
            pnlContracts.BackColor = Theme.Instance.Styles.GridDisplay.BorderColor
            pnlSelected.BackColor = Theme.Instance.Styles.GridDisplay.BorderColor
		Catch e As Exception
			Trace.WriteLine("frmContractPicker2::InitGrid Error: " & e.ToString, "Error")
		End Try
	End Sub
	''' <summary>
	''' Adds the gContracts columns: hidden Exchange, MarketObj, StrategyType, StrategyGroup and
	''' ExpiryDate columns used for grouping and sorting, plus the visible Contract and Market
	''' columns. gSelected gets a hidden MarketSort column sorted ascending and a stretched Market
	''' column. UpdateColumns and the group-text handler look columns up by these names, so renaming
	''' one silently disables that logic.
	''' </summary>
	Private Sub CreateColumns()
		Try
			gContracts.BeginUpdate()
            gSelected.BeginUpdate()

            Dim oExchangeColumn As New GridColumn(gContracts, "Exchange")
            oExchangeColumn.DataIndex = ContractRowData.DataIndex.Exchange
            oExchangeColumn.Visible = False
            oExchangeColumn.SortDirection = SortDirection.Ascending
            gContracts.AddColumn(oExchangeColumn)

            Dim oContractColumn As New GridColumn(gContracts, "Contract")
            oContractColumn.DataIndex = ContractRowData.DataIndex.ContractName
            oContractColumn.Visible = True
            oContractColumn.SortDirection = SortDirection.Ascending
            gContracts.AddColumn(oContractColumn)

            Dim oMarketObjColumn As New GridColumn(gContracts, "MarketObj")
            oMarketObjColumn.DataIndex = ContractRowData.DataIndex.Market
            oMarketObjColumn.Visible = False
            oMarketObjColumn.SortDirection = SortDirection.Ascending
            gContracts.AddColumn(oMarketObjColumn)

            Dim oStrategyColumn As New GridColumn(gContracts, "StrategyType")
            oStrategyColumn.DataIndex = ContractRowData.DataIndex.StrategyType
            oStrategyColumn.Visible = False
            oStrategyColumn.FormatType = FormatType.Default
            oStrategyColumn.SortDirection = SortDirection.Ascending
            gContracts.AddColumn(oStrategyColumn)

            Dim oStrategyGroupColumn As New GridColumn(gContracts, "StrategyGroup")
            oStrategyGroupColumn.DataIndex = ContractRowData.DataIndex.StrategyGroup
            oStrategyGroupColumn.Visible = False
            oStrategyColumn.FormatType = FormatType.Default
            gContracts.AddColumn(oStrategyGroupColumn)

            Dim oExpiryColumn As New GridColumn(gContracts, "ExpiryDate")
            oExpiryColumn.DataIndex = ContractRowData.DataIndex.ExpiryDate
            oExpiryColumn.Visible = False
            gContracts.AddColumn(oExpiryColumn)

            Dim oMarketColumn As New GridColumn(gContracts, "Market")
            oMarketColumn.DataIndex = ContractRowData.DataIndex.MarketKey
            gContracts.AddColumn(oMarketColumn)

            Dim oMarketSortColumn As New GridColumn(gContracts, "MarketSort")
            oMarketSortColumn.DataIndex = SelectedRowData.DataIndex.SortKey
            oMarketSortColumn.Visible = False
            gSelected.AddColumn(oMarketSortColumn)

            Dim oSelectedColumn As New GridColumn(gContracts, "Market")
            oSelectedColumn.DataIndex = SelectedRowData.DataIndex.Market
            gSelected.AddColumn(oSelectedColumn)

            ' Ascending order on the sort key keeps selected markets in the order they were added.
            oMarketSortColumn.SortDirection = SortDirection.Ascending
            oSelectedColumn.Stretch = 1

            UpdateColumns()

			gContracts.EndUpdate()
            gSelected.EndUpdate()

			gContracts.BestFitAllColumns()
            gSelected.BestFitAllColumns()
		Catch e As Exception
			Trace.WriteLine("frmContractPicker2::CreateColumns Error: " & e.ToString, "Error")
		End Try
	End Sub
    ''' <summary>
    ''' Rebuilds the grouping for the current view. The Contracts view groups by Exchange only and
    ''' shows the Contract column. The Markets and Synthetics views group by Exchange, Contract and
    ''' StrategyGroup, show the Market column, and also sort by MarketObj. It does nothing until
    ''' CreateColumns has added the Exchange column.
    ''' </summary>
    Private Sub UpdateColumns()
        Dim oExchangeColumn As GridColumn = gContracts.Columns("Exchange")
        Dim oContractColumn As GridColumn = gContracts.Columns("Contract")
        Dim oMarketColumn As GridColumn = gContracts.Columns("Market")
        Dim oStrategyGroupColumn As GridColumn = gContracts.Columns("StrategyGroup")
        Dim oMarketObjColumn As GridColumn = gContracts.Columns("MarketObj")
        If Not oExchangeColumn Is Nothing Then
            gContracts.BeginUpdate()
            If rbContracts.Checked Then
                ' Grouping is cleared first so the grouped columns and their levels match only
                ' this view.
                gContracts.ClearGrouping()
                oExchangeColumn.IsGrouped = True
                oMarketColumn.Visible = False
                oMarketColumn.Stretch = 0

                oContractColumn.Stretch = 1
                oContractColumn.Visible = True
                gContracts.SortColumn(oExchangeColumn, SortDirection.Ascending, False)
                gContracts.SortColumn(oContractColumn, SortDirection.Ascending, True)
            ElseIf rbMarkets.Checked OrElse rbSynthetics.Checked Then
                gContracts.ClearGrouping()
                oExchangeColumn.IsGrouped = True
                oContractColumn.IsGrouped = True
                oStrategyGroupColumn.IsGrouped = True
                oContractColumn.Visible = False
                oContractColumn.Stretch = 0

                oMarketColumn.Stretch = 1
                oMarketColumn.Visible = True
                gContracts.SortColumn(oExchangeColumn, SortDirection.Ascending, False)
                gContracts.SortColumn(oContractColumn, SortDirection.Ascending, True)
                gContracts.SortColumn(oMarketObjColumn, SortDirection.Ascending, True)
            End If
            gContracts.EndUpdate()
        End If
    End Sub

	Private Sub gContracts_CustomFormatGroupRowText(ByVal sender As Object, ByVal e As CustomFormatGroupRowTextEventArgs) Handles gContracts.CustomFormatGroupRowText
		' GroupedColumns is indexed by the group level, so each level maps to one grouped column
		' in the order UpdateColumns set them.
		Dim oGroupCols() As GridColumn = gContracts.GroupedColumns
		If oGroupCols.Length > 0 Then
			Dim oData As ContractRowData = e.GroupRow.RowData
			Dim oCol As GridColumn = oGroupCols(e.GroupLevel)
			Select Case oCol.Name
				Case "Exchange", "Contract"
					e.FormattedValue = oData(oCol.DataIndex).ToString
				Case "StrategyGroup"
					' Strategy group headers take their text from data index 13 of the row rather
					' than from the column's own data index.
					e.FormattedValue = oData(13).ToString
			End Select
		End If
	End Sub
	
	Private Sub gContracts_GroupHeaderRowClick(ByVal sender As Object, ByVal e As GroupHeaderRowClickEventArgs) Handles gContracts.GroupHeaderRowClick
		' Remembered for AddSelectedItem and for the highlight drawn in CustomDrawGroupRow.
		moLastGroupRow = e.GroupRow
		miLastGroupLevel = e.GroupLevel
	End Sub
	
	Private Sub gContracts_CustomDrawGroupRow(ByVal sender As Object, ByVal e As CustomDrawGroupRowEventArgs) Handles gContracts.CustomDrawGroupRow
        ' The level is compared as well as the row data, because the same row data can head groups
        ' at several levels.
        Dim bIsFocusedRow As Boolean = (Not moLastGroupRow Is Nothing) AndAlso (Not moLastGroupRow.RowData Is Nothing) AndAlso (Not e.GroupRow.RowData Is Nothing) AndAlso (e.GroupRow.RowData Is moLastGroupRow.RowData) AndAlso (e.GroupLevel = miLastGroupLevel)
        Dim oForeColor As Color = e.Style.ForeColor
        Dim oBackColor As Color = e.Style.BackColor
        If bIsFocusedRow Then
            oForeColor = Theme.Instance.Styles.GridRowSelectedDisplay.FontColor
            oBackColor = Theme.Instance.Styles.GridRowSelectedDisplay.BackColor
        End If

        ' Level-1 and level-2 header text keeps its fixed colour even when the header is
        ' highlighted. Level 0 uses the style colour or the selected colour.
        Select Case e.GroupLevel
            Case 1
                oForeColor = moContractColor
            Case 2
                oForeColor = moStrategyColor
        End Select

        Using oBrush As New SolidBrush(oBackColor)
			e.Graphics.FillRectangle(oBrush, e.BoundingRect)
		End Using
		e.Style.ForeColor = oForeColor
		e.DrawGroupRowText()
		e.DrawExpandCollapseGlyph()
		' Marking the event handled stops the grid from drawing its default header over this one.
		e.Handled = True
	End Sub
	
	Private Sub gContracts_CustomRowStyle(ByVal sender As Object, ByVal e As CustomRowStyleEventArgs) Handles gContracts.CustomRowStyle
		Dim oRowData As ContractRowData = e.Row.RowData
		If Not oRowData.Market Is Nothing Then
			e.Style.ForeColor = moMarketColor
		Else
			e.Style.ForeColor = moContractColor
		End If
	End Sub
	
	''' <summary>
	''' Fills a group with market rows the first time it is expanded. For a contract group, a
	''' complete list is merged at once and an incomplete one is loaded asynchronously. For an
	''' exchange group, only contracts whose lists are already complete are merged. The processed
	''' check uses the key of the contract in the group row's own data.
	''' </summary>
	Private Sub gContracts_GroupRowCollapseToggle(ByVal sender As Object, ByVal e As GroupRowCollapseToggledEventArgs) Handles gContracts.GroupRowCollapseToggle
		If Not e.GroupCollapsed Then
			Dim aoCols() As GridColumn = gContracts.GroupedColumns
			Dim oCol As GridColumn = aoCols(e.GroupLevel)
			If Not oCol Is Nothing Then
				Dim oRowData As ContractRowData = e.GroupRow.RowData
				If moMarketListProcessed.Contains(oRowData.Contract.UniqueKey) = False Then
					' Expanding a group whose market list has not been processed yet
					Dim oContractSortItem As ContractSortItem = moContracts(oRowData.Contract.UniqueKey)
					If oCol.DataIndex = ContractRowData.DataIndex.ContractName Then
						' Contract group - make API call for market list
						If oRowData.Contract.MarketListComplete Then
							MarketListCompleteInt(oRowData.Contract.Markets)
						Else
							Dim oMarketList As MarketList = oRowData.Contract.Markets
							If Not oContractSortItem Is Nothing Then
								Dim oLoader As New ContractMarketsLoader(oRowData.Contract, Sub() MarketListComplete(oRowData.Contract.Markets))
								SetCursor(Cursors.WaitCursor)
								lblLoading.Visible = True
								oLoader.Load()
							End If
						End If
					ElseIf oCol.DataIndex = ContractRowData.DataIndex.Exchange Then
						If Not oRowData.Contract Is Nothing Then
							For Each oContract As Contract In oRowData.Contract.Exchange.Contracts
								If oContract.MarketListComplete Then
									MarketListCompleteInt(oContract.Markets)
								End If
							Next
						End If
					End If
				End If
			End If
		End If
	End Sub
	
	''' <summary>
	''' Setting Filtered to True hides the row. The first block applies the view rules. Rows still
	''' shown are then tested against the search text, and only if they have an enabled contract.
	''' Rows without an enabled contract keep the view decision. An exception is traced and leaves
	''' bOK as computed so far.
	''' </summary>
	Private Sub gContracts_CustomFilterRow(ByVal sender As Object, ByVal e As DALLEDEX.T4Grid.CustomFilterEventArgs) Handles gContracts.CustomFilterRow
		Dim bOK As Boolean = False
		Try
			Dim oData As ContractRowData = e.Row.RowData
			If rbContracts.Checked Then
				' The Contracts view hides every synthetic row and every market row, leaving only
				' contract rows.
				If oData.Contract.Exchange.Type = MarketType.Synthetic Then
					' Don't include synthetics in contracts view
					bOK = True
				Else
					If Not oData.Market Is Nothing Then
						bOK = True
					Else
						bOK = False
					End If
				End If
			ElseIf rbMarkets.Checked Then
				' The Markets view hides synthetics. It also hides contract rows whose markets are
				' processed, except in chart mode, where those rows stay visible so the contract
				' can be picked. This relies on data index 0 of a contract row matching the
				' contract's UniqueKey text.
				If oData.Contract.Exchange.Type = MarketType.Synthetic Then
					' Don't include synthetics in markets view
					bOK = True
				ElseIf mbAddActiveMarket AndAlso oData.Market Is Nothing AndAlso moMarketListProcessed.Contains(oData(0).ToString) Then
					bOK = False
				ElseIf oData.Market Is Nothing AndAlso moMarketListProcessed.Contains(oData(0).ToString) Then
					bOK = True
				Else
					bOK = False
				End If
			ElseIf (rbSynthetics.Checked) Then
				' The Synthetics view hides non-synthetic rows and processed contract rows.
				bOK = False
				If oData.Contract.Exchange.Type <> MarketType.Synthetic Then
					' Don't include non-synthetics
					bOK = True
				ElseIf oData.Market Is Nothing AndAlso moMarketListProcessed.Contains(oData(0).ToString) Then
					bOK = True
				Else
					bOK = False
				End If
			End If

			If Not bOK Then
				Dim sSearch As String = txtSearch.Text.Trim.ToUpper
				If Not oData.Contract Is Nothing AndAlso oData.Contract.Enabled Then
					Dim bChecked As Boolean = False
					' Search is case-insensitive because both sides are upper-cased. Like treats
					' *, ?, # and [ in the typed text as patterns.
					If String.IsNullOrEmpty(sSearch) Then
						bChecked = True
						bOK = False
					ElseIf oData.Contract.ContractID.ToUpper Like sSearch & "*" Then
						' First check and match against contract code then secondly clearing code
						bChecked = True
						bOK = False
					ElseIf oData.Contract.ClearingCode.ToUpper Like sSearch & "*" Then
						' First check and match against contract code then secondly clearing code
						bChecked = True
						bOK = False
					ElseIf sSearch.Length > 2 AndAlso (oData.Contract.Display.FullDescription(True).ToUpper Like "*" & sSearch & "*" OrElse oData.Contract.InternalDescription.ToUpper Like "*" & sSearch & "*") Then
						' Otherwise check against contract description
						bChecked = True
						bOK = False
					Else
						bOK = True
					End If
				End If
			End If
		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
		e.Filtered = False
		e.Filtered = bOK
	End Sub
	Private Sub gContracts_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles gContracts.MouseDown
		' Any click that is not on a group header clears the grid selection and forgets the
		' remembered group, so Add falls back to the selected rows.
		Dim oPoint As New Point(e.X, e.Y)
		If gContracts.InClientArea(oPoint) Then
			Dim oHitInfo As HitInfo = gContracts.ComputeHitInfo(oPoint)
			If Not oHitInfo.InGroupHeader Then
				gContracts.ClearSelection()
				moLastGroupRow = Nothing
				miLastGroupLevel = -1
			End If
		End If
	End Sub
	
	''' <summary>
	''' The timer polls the text box, so the search is reapplied at most once per tick and only when
	''' the text has changed. This batches rapid typing.
	''' </summary>
	Private Sub tmrSearch_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrSearch.Tick
		If msLastSearch <> txtSearch.Text Then
			msLastSearch = txtSearch.Text
            msLastSearch = txtSearch.Text
			ApplySearch()
		End If
	End Sub
	
	''' <summary>
	''' Resets the row filter, then collapses every group for an empty search, or expands each
	''' visible row whose StartsGroup is 0 at level 0. EndUpdate sits in Finally so the BeginUpdate
	''' is always balanced, even after a traced exception.
	''' </summary>
	Private Sub ApplySearch()
		Try
			gContracts.SetRowFilter(Nothing)
			gContracts.BeginUpdate()
			If txtSearch.Text = "" Then
				gContracts.CollapseAllGroups()
			Else
				' Need to expand all rows for collapse functionality to work.
				For Each oGroupRow As GridRow In gContracts.Rows.VisibleRows
					If oGroupRow.StartsGroup = 0 Then
						gContracts.ExpandGroup(oGroupRow, 0)
					End If
				Next
			End If
		Catch e As Exception
			TraceException(TraceLevel.Error, e, "", "")
		Finally
			gContracts.EndUpdate()
		End Try
	End Sub
	
	Private Sub frmContractPicker_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' The search timer starts only once the form loads, and focus goes to the search box so
		' typing filters the list immediately.
		tmrSearch.Enabled = True
		txtSearch.Focus()
	End Sub
End Class
