' Modal dialog that lets the user build a list of exchanges by moving them from a grid of
' available exchanges into a grid of chosen ones. DisplayExchangeMulti drives it: it stores the
' host, fills the left grid from the host's market data, seeds the right grid with the caller's
' defaults, shows the form modally, and then reads the right grid back only if OK ended the
' dialog. While the dialog is open, double-clicks and the Add and Remove buttons move rows between
' the grids, and a polling search timer refreshes the left grid. Both grids find rows by data
' index 0. A single running sort index, shared by both grids, orders items by when they were
' created.
Imports T4.Message
Imports DALLEDEX.T4Grid
Imports System.Runtime.InteropServices

Friend Class frmExcangePicker
    Inherits DALLEDEX.APIPlus.frmTheme

    Public Delegate Sub MarketListCompleteDelegate(ByVal poMarketList As MarketList)
    Public Delegate Sub SelectedMarketListCompleteDelegate(ByVal poMarketList As MarketList, ByVal blnClose As Boolean)

#Region " Member Variables "

    ''' <summary>
    ''' Group row and level last noted in the exchange grid; a mouse-down outside a group header
    ''' resets them to Nothing and -1, with -1 meaning no group.
    ''' </summary>
    Private moLastGroupRow As T4Grid.GridRow = Nothing
    Private miLastGroupLevel As Integer = -1

    ''' <summary>
    ''' Rank of each strategy type by name: None is fixed at 0 and the others follow from 1 in
    ''' alphabetical order of their names; filled once in the constructor.
    ''' </summary>
    Private moSortedStrategyIndexes As New Dictionary(Of StrategyType, Integer)
    ''' <summary>
    ''' Set by the OK and Cancel handlers and read after ShowDialog returns, to decide whether the
    ''' selection or the default is returned.
    ''' </summary>
    Private mbOK As Boolean
    ''' <summary>
    ''' Host whose market data supplies the exchanges; set by DisplayExchangeMulti before
    ''' InitExchanges reads it.
    ''' </summary>
    Private moHost As Host
    ''' <summary>
    ''' Clearing exchanges whose exchanges are left out of the available grid; emptied at the start
    ''' of each DisplayExchangeMulti call.
    ''' </summary>
    Private moExcludeClearingExchanges As New List(Of String)
    Private msLastSearch As String = "" 'To reset after changing the tab in FindAll mode

#End Region

#Region " Internal Definitions "

    Public Delegate Function AddNodeDelegate(ByVal poNode As System.Windows.Forms.TreeNode) As Integer

    ''' <summary>
    ''' Overlays one 32-bit integer with two 16-bit halves so a message parameter can be built from
    ''' a low and a high word. On little-endian Windows LoWord is the low 16 bits; for example
    ''' HiWord = 120 and LoWord = 0 give LongValue = 120 × 65536 = 7864320, and a negative HiWord
    ''' makes LongValue negative.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)> _
    Private Structure DWord
        <FieldOffset(0)> Public LongValue As Integer       ' 4 bytes
        <FieldOffset(0)> Public LoWord As Short        ' 2 bytes
        <FieldOffset(2)> Public HiWord As Short        ' 2 bytes       
    End Structure

    ''' <summary>
    ''' Win32 call used by the search box's wheel handler to pass a message straight to the exchange
    ''' grid's window.
    ''' </summary>
    Private Declare Ansi Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Long

#End Region

#Region " Constructors "
    ''' <summary>
    ''' Ranks the strategy types, then configures both grids and creates their columns;
    ''' CreateColumns runs after InitGrid, so the columns join grids whose find index and styles are
    ''' already set.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        InitializeComponent()
        initializeScreenText()

        ' Sorting by the enum names gives alphabetical order: the name that sorts first gets index
        ' 1, the next 2, and so on, while None is kept out here and pinned to 0 below.
        Dim oSortedStrategyNames As New SortedList(Of String, StrategyType)

        Dim oEnumerator As System.Collections.IEnumerator = System.Enum.GetValues(GetType(StrategyType)).GetEnumerator
        Do While oEnumerator.MoveNext
            Dim oStrategyType As StrategyType = CType(oEnumerator.Current, StrategyType)
            If Not (oStrategyType.Equals(StrategyType.None)) Then
                oSortedStrategyNames.Add(oStrategyType.ToString(), oStrategyType)
            End If
        Loop

        moSortedStrategyIndexes.Add(StrategyType.None, 0)
        Dim iIndex As Integer = 1
        For Each oStrategy As StrategyType In oSortedStrategyNames.Values
            moSortedStrategyIndexes.Add(oStrategy, iIndex)
            iIndex += 1
        Next oStrategy
        InitGrid()
        CreateColumns()

    End Sub

#End Region

    ''' <summary>
    ''' Reapplies the theme colors on every layout pass so the search box, the four buttons and the
    ''' selected frame follow the current theme; FlatStyle is set to Flat because the FlatAppearance
    ''' colors only take effect in that style.
    ''' </summary>
    Protected Overrides Sub OnLayout(ByVal levent As System.Windows.Forms.LayoutEventArgs)
        MyBase.OnLayout(levent)

        txtSearch.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
        txtSearch.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor

        cmdAdd.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
        cmdAdd.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
        cmdAdd.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
        cmdAdd.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
        cmdAdd.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
        cmdAdd.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
        cmdAdd.FlatStyle = FlatStyle.Flat

        cmdRemove.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
        cmdRemove.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
        cmdRemove.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
        cmdRemove.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
        cmdRemove.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
        cmdRemove.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
        cmdRemove.FlatStyle = FlatStyle.Flat

        cmdOK.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
        cmdOK.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
        cmdOK.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
        cmdOK.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
        cmdOK.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
        cmdOK.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
        cmdOK.FlatStyle = FlatStyle.Flat

        cmdCancel.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
        cmdCancel.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
        cmdCancel.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
        cmdCancel.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
        cmdCancel.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
        cmdCancel.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
        cmdCancel.FlatStyle = FlatStyle.Flat

        fraSelected.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
        fraSelected.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
    End Sub

    ''' <summary>
    ''' Applies one cursor to the form and both grids together, so the cursor looks the same over
    ''' the whole dialog.
    ''' </summary>
    Private Sub SetCursor(ByVal cursor As System.Windows.Forms.Cursor)
        Me.Cursor = cursor
        gExchanges.Cursor = cursor
        gSelected.Cursor = cursor
    End Sub

#Region " Public functions"


    ''' <summary>
    ''' Displays the multiselect exchange picker form
    ''' </summary>
    ''' <param name="psTitle">Optional form title</param>
    ''' <param name="psPrompt">Optional form prompt</param>
    ''' <param name="poDefault">Optional default list of exchanges to be selected when the window opens</param>
    ''' <returns>Returns a list of exchanges containing the user selection, or the default if the user pressed Cancel</returns>
    ''' <remarks></remarks>
    Friend Function DisplayExchangeMulti(ByRef poHost As Host, ByRef psTitle As String, ByRef psPrompt As String, ByRef poDefault As List(Of Exchange), Optional ByRef poFindExchange As Exchange = Nothing) As List(Of Exchange)

        ' IIf evaluates both branches, so the resource lookup runs even when a title is given; an
        ' empty title falls back to the localized default.
        Me.Text = IIf(psTitle <> "", psTitle, ResourceManager.GetResourceString(Me.GetType, "Exchange Picker"))

        Me.lblPrompt.Text = IIf(psPrompt <> "", _
                                 psPrompt, _
                                 ResourceManager.GetResourceString(Me.GetType, "Please select a list of exchanges", ResourceStringFormatType.LowercaseFirstLetter))

        pnlSelected.Visible = True

        moHost = poHost

        ' Exclusions are emptied here, right before InitExchanges reads them, so no clearing
        ' exchange is filtered out for this call.
        moExcludeClearingExchanges.Clear()

        ' Resorts the available grid by name and resets its row filter before any rows are loaded.
        SetupToolbar()

        InitExchanges(poDefault)

        SelectDefaultExchanges(poDefault)

        mbOK = False 'We will change this to TRUE if the user selects the OK button below

        Me.TopMost = True

        ' Blocks until OK or Cancel sets DialogResult, or the form is otherwise closed, which
        ' hides the form and returns here.
        Me.ShowDialog()

        ' On Cancel the caller's own default list object is returned as is, not a new list.
        Dim roSelected As List(Of Exchange) = poDefault

        If mbOK Then

            Dim oMarkets As List(Of Exchange) = New List(Of Exchange)()
            ' Only visible rows are read back, in the order VisibleRows yields them, and rows
            ' whose data holds no exchange are skipped.
            For Each oRow As GridRow In gSelected.Rows.VisibleRows
                Dim oRowData As ExchangeRowData = CType(oRow.RowData, ExchangeRowData)
                If Not (oRowData.Exchange Is Nothing) Then
                    oMarkets.Add(oRowData.Exchange)
                End If
            Next

            roSelected = oMarkets

        End If

        Me.Close()

        Return roSelected


    End Function

    ''' <summary>
    ''' Wraps both grids in BeginUpdate/EndUpdate so the resort and the filter reset repaint once.
    ''' </summary>
    Private Sub SetupToolbar()
        gExchanges.BeginUpdate()
        gSelected.BeginUpdate()

        UpdateColumns()
        ApplySearch()

        gExchanges.EndUpdate()
        gSelected.EndUpdate()

    End Sub

    ''' <summary>
    ''' Adds one row per enabled exchange that has market data to the available grid, skipping
    ''' exchanges of excluded clearing exchanges. Each exchange's sort item is cached in moExchanges
    ''' by exchange ID and reused if the same ID comes again, and TryAddUpdateRow updates an
    ''' existing row instead of adding a second. The first row whose exchange is in the default list
    ''' is scrolled into view once loading ends.
    ''' </summary>
    Private Sub InitExchanges(ByVal poDefault As List(Of Exchange))

        gExchanges.BeginUpdate()

        Dim oDefaultRow As T4Grid.GridRow = Nothing

        For Each oExchange As Exchange In moHost.MarketData.Exchanges()
            If Not moExcludeClearingExchanges.Contains(oExchange.ClearingExchange) Then
                If oExchange.Enabled AndAlso oExchange.MarketDataType <> MarketDataType.None Then

                    Dim oItem As ExchangeSortItem = Nothing
                    If Not moExchanges.TryGetValue(oExchange.ExchangeID, oItem) Then
                        oItem = New ExchangeSortItem(oExchange, miExchangeSortIndex)
                        moExchangeList.Add(oItem)
                        moExchanges.Add(oItem.ExchangeID, oItem)
                    End If

                    Dim oRow As T4Grid.GridRow = Nothing

                    If TryAddUpdateRow(gExchanges, New ExchangeRowData(oItem), oRow) Then
                        If poDefault IsNot Nothing AndAlso poDefault.Count > 0 Then

                                If Not oRow Is Nothing AndAlso Not oRow.RowData Is Nothing Then
                                    If poDefault.Contains(oExchange) Then
                                        If oDefaultRow Is Nothing Then
                                            oDefaultRow = oRow
                                        End If
                                    End If
                                End If

                        End If
                    End If
                    ' The index rises for every qualifying exchange, cached or new, so items
                    ' created later always get a larger index; with five qualifying exchanges it
                    ' ends at 5 and the first default then gets 5.
                    miExchangeSortIndex += 1
                End If
            End If
        Next oExchange

        gExchanges.EndUpdate()

        ' Scrolling happens after EndUpdate, once all rows are in place.
        If Not oDefaultRow Is Nothing Then

            gExchanges.ScrollToRow(oDefaultRow)

        End If

    End Sub

    ''' <summary>
    ''' Adds each default exchange to the selected grid with the next sort index, and enables OK
    ''' only when at least one was added. AddRow is called without a FindRow check, so an exchange
    ''' listed twice in the defaults gives two rows.
    ''' </summary>
    Private Sub SelectDefaultExchanges(ByRef poDefault As List(Of Exchange))

        Dim mbEnableOK As Boolean = False
        If Not poDefault Is Nothing AndAlso poDefault.Count > 0 Then

            For Each Exchange As Exchange In poDefault
                Dim oItem As New ExchangeSortItem(Exchange, miExchangeSortIndex)
                Dim oRowData As New ExchangeRowData(oItem)
                gSelected.AddRow(oRowData)
                miExchangeSortIndex += 1
                mbEnableOK = True
            Next

        End If

        cmdOK.Enabled = mbEnableOK

    End Sub

    ''' <summary>
    ''' Setting DialogResult on the modal form hides it and returns control to the ShowDialog call
    ''' in DisplayExchangeMulti, which then reads mbOK.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        ' Set the flag to indicate the ABORT button was pressed.
        mbOK = False
        ' Hide the window.
        DialogResult = DialogResult.Cancel

    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        ' Set the flag to indicate the OK button was pressed.
        mbOK = True
        ' Hide the window.
        DialogResult = DialogResult.OK

    End Sub

    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click
        AddSelectedItem()
    End Sub

    Private Sub cmdRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemove.Click
        RemoveSelectedItems()

    End Sub

    ''' <summary>
    ''' DoubleClick carries no mouse position, so the current screen cursor position is converted to
    ''' grid coordinates and hit-tested; only a double-click on a data row, not on a column, group
    ''' or row header, moves that exchange to the selected grid.
    ''' </summary>
    Private Sub gExchanges_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles gExchanges.DoubleClick
        Dim oLoc As System.Drawing.Point = System.Windows.Forms.Cursor.Position
        Dim oGridLoc As System.Drawing.Point = gExchanges.PointToClient(oLoc)
        Dim oHit As T4Grid.HitInfo = gExchanges.ComputeHitInfo(oGridLoc)
        Dim oRow As GridRow = oHit.Row
        If Not oRow Is Nothing Then
            If Not oHit.InColumnHeader AndAlso Not oHit.InGroupHeader AndAlso Not oHit.InRowHeader Then
                Dim oRowData As ExchangeRowData = CType(oRow.RowData, ExchangeRowData)
                If (Not oRowData.Exchange Is Nothing) Then
                    SelectItem(oRowData.Exchange)
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Double-clicking the selected grid removes every selected row there, not only the clicked
    ''' one.
    ''' </summary>
    Private Sub gSelected_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles gSelected.DoubleClick
        RemoveSelectedItems()

    End Sub

    ''' <summary>
    ''' Adds the data as a new row, or updates the row already holding the same key, found through
    ''' the grid's find data index (0, set in InitGrid). Returns True with that row in row on
    ''' success. Returns False and leaves row as passed when the grid or data is Nothing, or when
    ''' the grid throws, in which case the exception is traced.
    ''' </summary>
    Private Function TryAddUpdateRow(ByVal grid As DALLEDEX.T4Grid.T4Grid, ByVal data As IGridDataObject, ByRef row As T4Grid.GridRow) As Boolean
        Dim bOK As Boolean = False
        Try
            If Not grid Is Nothing AndAlso Not data Is Nothing Then
                Dim oNewRow As T4Grid.GridRow = grid.FindRow(data(0))
                If oNewRow Is Nothing Then
                    oNewRow = grid.AddRow(data)
                Else
                    grid.UpdateRow(oNewRow, data)
                End If
                row = oNewRow
                bOK = True
            End If
        Catch e As Exception
            modTrace.TraceException(TraceLevel.Error, e, "", "")
        End Try
        Return bOK
    End Function

    Private Sub RemoveSelectedItems()
        ' The selected rows are copied to a list first so removal does not change the collection
        ' being enumerated.
        Dim oRowList As New List(Of GridRow)

        For Each oRow As GridRow In gSelected.SelectedRows()
            oRowList.Add(oRow)
        Next

        For Each oRow As GridRow In oRowList
            gSelected.RemoveRow(oRow)
        Next

        ' OK stays enabled only while at least one exchange remains selected.
        cmdOK.Enabled = gSelected.RowCount > 0

    End Sub

    ''' <summary>
    ''' Looks the exchange up by ID in the selected grid so the same exchange is not added twice; a
    ''' new one gets the next sort index and so sorts after earlier picks. Either way OK is enabled,
    ''' since the selected grid then holds the exchange.
    ''' </summary>
    Private Sub SelectItem(ByVal poExchange As Exchange)
        'Check if already exists
        Dim mbEnableOK As Boolean = False
        Dim oRow As GridRow = gSelected.FindRow(poExchange.ExchangeID)
        If oRow Is Nothing Then

            'Adding item
            Dim oItem As New ExchangeSortItem(poExchange, miExchangeSortIndex)
            ' Passing Nothing for the ByRef row discards the row TryAddUpdateRow hands back.
            TryAddUpdateRow(gSelected, New ExchangeRowData(oItem), Nothing)
            mbEnableOK = True

            miExchangeSortIndex += 1
        Else
            mbEnableOK = True
        End If

        cmdOK.Enabled = mbEnableOK

    End Sub

    ''' <summary>
    ''' Moves every exchange selected in the available grid to the selected grid with one SelectItem
    ''' call each, so exchanges already chosen are skipped just as on double-click.
    ''' </summary>
    Private Sub AddSelectedItem()

        Dim oRows As GridRow() = gExchanges.SelectedRows()
        For Each oRow As GridRow In oRows
            Dim oRowData As ExchangeRowData = CType(oRow.RowData, ExchangeRowData)
            If Not oRowData.Exchange Is Nothing Then
                SelectItem(oRowData.Exchange)
            End If
        Next

    End Sub
#End Region

#Region " Screen resource translation classes "
    ''' <summary>
    ''' Replaces designer texts with localized strings from the resource manager; the constructor
    ''' calls it after InitializeComponent, so these texts take precedence.
    ''' </summary>
    Protected Sub initializeScreenText()

        Me.Icon = Resources.GetIcon(100)

        Me.cmdCancel.Text = ResourceManager.GetResourceString(Me.GetType, "Cancel")
        Me.cmdOK.Text = ResourceManager.GetResourceString(Me.GetType, "OK")

        Me.lblSearch.Text = ResourceManager.GetResourceString(Me.GetType, "Search")
        Me.lblLoading.Text = ResourceManager.GetResourceString(Me.GetType, "Loading Markets...")

    End Sub
#End Region

    ''' <summary>
    ''' Forwards wheel turns over the search box to the exchange grid so the list scrolls while
    ''' focus stays in the search box. The wheel delta goes in the high word and a button flag in
    ''' the low word of the first parameter; the second parameter packs the cursor's screen
    ''' position, X low and Y high.
    ''' </summary>
    Private Sub txtSearch_MouseWheel(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtSearch.MouseWheel
        Dim param1 As DWord
        param1.HiWord = e.Delta

        'The button flag values are a guess; the Windows API constants could not be confirmed.
        Select Case e.Button
            Case MouseButtons.Left
                param1.LoWord = 1
            Case MouseButtons.Middle
                param1.LoWord = 16
            Case MouseButtons.Right
                param1.LoWord = 2
            Case MouseButtons.XButton1
                param1.LoWord = 32
            Case MouseButtons.XButton2
                param1.LoWord = 64
        End Select

        Dim param2 As DWord
        ' e.Location is relative to the search box, so it is converted to screen coordinates
        ' before being packed.
        Dim oScreenLoc As System.Drawing.Point = txtSearch.PointToScreen(e.Location)
        param2.HiWord = oScreenLoc.Y
        param2.LoWord = oScreenLoc.X

        SendMessage(gExchanges.Handle, &H20A, param1.LongValue, param2.LongValue)

    End Sub

    ''' <summary>
    ''' Sort items for the available exchanges in creation order, with moExchanges indexing the same
    ''' items by exchange ID.
    ''' </summary>
    Private moExchangeList As New List(Of ExchangeSortItem)
    Private moExchanges As New Dictionary(Of String, ExchangeSortItem)
    ''' <summary>
    ''' Running sort index shared by both grids; it only ever increases, so it records the order in
    ''' which items were created.
    ''' </summary>
    Private miExchangeSortIndex As Integer = 0

    ''' <summary>
    ''' Set the initial grid properties and theme
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitGrid()

        Try

            ' Both grids get the same setup: asynchronous, multi-simple selection, rows found by
            ' data index 0, read-only with row focus, and no headers or grid lines.
            With gExchanges
                .AsyncMode = AsyncMode.Asynchronous
                .SelectionMode = T4Grid.SelectionMode.MultiSimple
                ' Data index 0 is the key that FindRow uses in TryAddUpdateRow and SelectItem.
                .SetFindDataIndex(0)
                .AutoSizeOnFontChange = BestFitType.RowHeader
                .DefaultGridStyles.Grid.AllMargins = 2


                .RowHeaderVisisble = False
                .ColumnHeaderVisisble = False

                .WrapRowFocus = True

                .EditMode = T4Grid.EditMode.[ReadOnly]
                .FocusMode = T4Grid.FocusMode.RowFocus
                .GridLines = T4Grid.GridLines.None
                .Refresh()
            End With

            With gSelected
                .AsyncMode = AsyncMode.Asynchronous
                .SelectionMode = T4Grid.SelectionMode.MultiSimple
                .SetFindDataIndex(0)
                .AutoSizeOnFontChange = BestFitType.RowHeader
                .DefaultGridStyles.Grid.AllMargins = 2


                .RowHeaderVisisble = False
                .ColumnHeaderVisisble = False

                .WrapRowFocus = True

                .EditMode = T4Grid.EditMode.[ReadOnly]
                .FocusMode = T4Grid.FocusMode.RowFocus
                .GridLines = T4Grid.GridLines.None
                .Refresh()
            End With

            ThemeController.ApplyThemeToPickerGrid(gExchanges, 8)
            ThemeController.ApplyThemeToPickerGrid(gSelected, 8)

            pnlContracts.BackColor = Theme.Instance.Styles.GridDisplay.BorderColor
            pnlSelected.BackColor = Theme.Instance.Styles.GridDisplay.BorderColor

        Catch ex As Exception
            Trace.WriteLine("frmContractPicker2::InitGrid Error: " & ex.ToString, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Adds a visible name column (data index 2), sorted ascending, and a hidden column for data
    ''' index 1 to the available grid. It adds a hidden sort-index column (data index 3) and a
    ''' visible name column to the selected grid. Sorting the selected grid ascending by sort index
    ''' keeps picks in the order they were added, and each name column stretches to fill the width.
    ''' </summary>
    Private Sub CreateColumns()

        Try
            gExchanges.BeginUpdate()
            gSelected.BeginUpdate()


            ' Create a column for the exchange
            Dim oSymbolCol As New GridColumn(gExchanges, "Exchange")
            oSymbolCol.DataIndex = 2
            oSymbolCol.Visible = True
            oSymbolCol.SortDirection = SortDirection.Ascending
            gExchanges.AddColumn(oSymbolCol)
            oSymbolCol.Stretch = 1

            'Create a column for the exchange object
            Dim oMsecCol As New GridColumn(gExchanges, "ExchangeObj")
            oMsecCol.DataIndex = 1
            oMsecCol.Visible = False
            oMsecCol.SortDirection = SortDirection.Ascending
            gExchanges.AddColumn(oMsecCol)

            'Create a column for the sort index
            Dim oSortCol As New GridColumn(gExchanges, "ExchangeSort")
            oSortCol.DataIndex = 3
            oSortCol.Visible = False
            gSelected.AddColumn(oSortCol)

            Dim oSelectedName As New GridColumn(gExchanges, "Exchange")
            oSelectedName.DataIndex = 2
            oSelectedName.Visible = True
            gSelected.AddColumn(oSelectedName)

            ' Sort direction and stretch are set after these columns are added to the selected
            ' grid.
            oSortCol.SortDirection = SortDirection.Ascending
            oSelectedName.Stretch = 1

            UpdateColumns()

            gExchanges.EndUpdate()
            gSelected.EndUpdate()

            ' Best-fit runs after EndUpdate, so it measures the finished columns.
            gExchanges.BestFitAllColumns()
            gSelected.BestFitAllColumns()

        Catch ex As Exception
            Trace.WriteLine("frmContractPicker2::CreateColumns Error: " & ex.ToString, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Clears any grouping on the available grid and sorts it ascending by exchange name; it does
    ''' nothing if the name column has not been created yet.
    ''' </summary>
    Private Sub UpdateColumns()
        Dim oSymbolCol As GridColumn = gExchanges.Columns("Exchange")
        Dim oObjCol As GridColumn = gExchanges.Columns("ExchangeObj")

        'Reapply grouping
        If Not oSymbolCol Is Nothing Then
            gExchanges.BeginUpdate()

            gExchanges.ClearGrouping()
            gExchanges.SortColumn(oSymbolCol, T4Grid.SortDirection.Ascending, False)

            gExchanges.EndUpdate()
        End If
    End Sub


    ''' <summary>
    ''' Any press inside the client area, except on a group header, clears the selection and forgets
    ''' the last group, so each such click starts a fresh selection.
    ''' </summary>
    Private Sub gExchanges_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles gExchanges.MouseDown
        Dim oPoint As New System.Drawing.Point(e.X, e.Y)

        'Deselect all rows

        If gExchanges.InClientArea(oPoint) Then
            Dim oHit As HitInfo = gExchanges.ComputeHitInfo(oPoint)

            If Not oHit.InGroupHeader Then
                gExchanges.ClearSelection()
                moLastGroupRow = Nothing
                miLastGroupLevel = -1
            End If

        End If
    End Sub

    ''' <summary>
    ''' Polls the search box; ApplySearch runs only when the text differs from the last text seen,
    ''' so an unchanged box does no work on a tick.
    ''' </summary>
    Private Sub tmrSearch_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrSearch.Tick
        If msLastSearch <> txtSearch.Text Then
            msLastSearch = txtSearch.Text
            msLastSearch = txtSearch.Text
            ApplySearch()
        End If
    End Sub

    ''' <summary>
    ''' Removes any row filter from the available grid so all its rows show; errors are traced, and
    ''' EndUpdate runs in Finally.
    ''' </summary>
    Private Sub ApplySearch()

        Try
            gExchanges.SetRowFilter(Nothing)
            gExchanges.BeginUpdate()
        Catch e As Exception
            modTrace.TraceException(TraceLevel.Error, e, "", "")
        Finally
            gExchanges.EndUpdate()
        End Try


    End Sub

    ''' <summary>
    ''' The search timer starts only once the form loads, and the search box gets focus so typing
    ''' goes there first.
    ''' </summary>
    Private Sub frmExchangePicker_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        tmrSearch.Enabled = True
        txtSearch.Focus()
    End Sub

End Class 'frmExcangePicker
