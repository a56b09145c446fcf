' Runs a picker dialog that lists items in a grid, lets the user narrow them by text, an ends-with
' option and a favorites-only view, and returns the chosen item through SelectedItem. Items marked
' recent are listed twice: once in a "Recent" group and again in the main group named by
' ItemGroupDescription. The caller sets SelectedItem and ItemGroupDescription, then calls
' SetItems, which configures the grid, builds columns and rows, applies the filter and restores
' the selection. Each option change rebuilds the rows with DisplayGrid and then reapplies
' UpdateRowFilter. Accepting marks the item recent and passes the whole list to
' ListSearch.UpdateRecents; cancelling clears the selection.
Imports DALLEDEX.T4Grid


Public Class frmListSearch
    Inherits frmTheme

    ''' <summary>
    ''' Positions in each row's data array. Every row built in DisplayGrid follows this layout, and
    ''' the columns and ListItemFilter read cells by these indexes.
    ''' </summary>
    Private Const ITEMDATAINDEX As Integer = 0
    Private Const GROUPDATAINDEX As Integer = 1
    Private Const DISPLAYDATAINDEX As Integer = 2
    Private Const FAVORITEDATAINDEX As Integer = 3
    Private Const UNIQUEIDDATAINDEX As Integer = 4

    ''' <summary>
    ''' Group label for the duplicate rows of recent items. It is also the key prefix that
    ''' SelectItem and txtSearch_TextChanged use to tell those rows apart.
    ''' </summary>
    Private Const RECENTGROUPDISPLAY As String = "Recent"


    Private moItems As New List(Of ListItem)

    ''' <summary>
    ''' With the default 8, grouping turns on at 9 or more items, and recents are excluded for 0 to
    ''' 8 items.
    ''' </summary>
    Private miHideRecentThreshold As Integer = 8
    ''' <summary>
    ''' Upper limit on favorites, checked in grdAccounts_EditValueCommitted when the user ticks a
    ''' box.
    ''' </summary>
    Private miFavoriteThreshold As Integer = 25


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' ResizeRedraw and double buffering repaint the themed form on resize without flicker.
        ' KeyPreview lets frmListSearch_KeyDown see arrow keys while the search box has focus.
        Me.SetStyle(ControlStyles.ResizeRedraw, True)
        Me.DoubleBuffered = True
        Me.KeyPreview = True
        Me.bbOk.Text = ResourceManager.GetResourceString(Me.GetType, "Ok")
        Me.bbCancel.Text = ResourceManager.GetResourceString(Me.GetType, "Cancel")
        Me.bcbFavorites.Text = ResourceManager.GetResourceString(Me.GetType, "All Accounts")
        Me.bcbFavorites.TextChecked = ResourceManager.GetResourceString(Me.GetType, "Favorite Accounts")
        Me.lblFilter.Text = ResourceManager.GetResourceString(Me.GetType, "Filter", ResourceStringFormatType.ColonAfterToken)
        Me.lblSearch.Text = ResourceManager.GetResourceString(Me.GetType, "Search", ResourceStringFormatType.ColonAfterToken)

        ' Add any initialization after the InitializeComponent() call.
        If Not Me.DesignMode Then
            ' The borderless renderer is applied only at run time, so the designer uses the
            ' default menu look.
            Me.cmsSearch.Renderer = StandardRenderer.DefaultBorderlessDropDownRenderer
        End If
    End Sub

    Private Sub bbOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbOk.Click
        If grdAccounts.SelectedRows.Length > 0 Then
            Dim lrow As T4Grid.GridRow = grdAccounts.SelectedRows(0)
            ' The row's item cell holds the ListItem itself, so the grid row maps straight back to
            ' the caller's object.
            moSelectedItem = TryCast(lrow.RowData(ITEMDATAINDEX), ListItem)
            ' The flag is set before UpdateRecents so the list passed on already includes this
            ' choice.
            moSelectedItem.IsRecent = True
            ListSearch.UpdateRecents(moItems)
        End If
        ' The form closes even when no row is selected. In that case SelectedItem keeps whatever
        ' value it had before.
        Me.Close()
    End Sub


    Private Sub bbCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbCancel.Click
        moSelectedItem = Nothing
        Me.Close()
    End Sub

    Private moSelectedItem As ListItem

    ''' <summary>
    ''' Set this before SetItems to choose the row that is selected on opening.
    ''' </summary>
    Public Property SelectedItem() As ListItem
        Get
            Return moSelectedItem
        End Get
        Set(ByVal value As ListItem)
            moSelectedItem = value
        End Set
    End Property

    Public Property FavoritesChecked() As Boolean
        Get
            Return Me.bcbFavorites.Checked
        End Get
        Set(ByVal value As Boolean)
            Me.bcbFavorites.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Group label and key prefix for the main copy of every item. It must be set before SetItems,
    ''' because rows and keys are built from it there.
    ''' </summary>
    Private mstrItemGroupDescription As String = "All"
    Public Property ItemGroupDescription() As String
        Get
            Return mstrItemGroupDescription
        End Get
        Set(ByVal value As String)
            mstrItemGroupDescription = value
        End Set
    End Property

    Private moConfig As DALLEDEX.APIPlus.ListSearchConfig
    Public Property Config() As DALLEDEX.APIPlus.ListSearchConfig
        Get
            Return moConfig
        End Get
        Set(ByVal value As DALLEDEX.APIPlus.ListSearchConfig)
            moConfig = value
        End Set
    End Property

    ''' <summary>
    ''' The order of steps matters. Items are copied first because InitGrid reads their count to
    ''' choose the group mode. Columns must exist before DisplayGrid sorts on "Account". SelectItem
    ''' runs after UpdateRowFilter because it checks whether the recent row is still visible. A null
    ''' list simply gives an empty grid.
    ''' </summary>
    Public Sub SetItems(ByVal items As List(Of ListItem))
        Try
            moItems.Clear()
            If items IsNot Nothing Then
                moItems.AddRange(items)
            End If

            InitGrid()
            CreateColumns()
            grdAccounts.ClearRows()

            DisplayGrid()
            UpdateRowFilter()
            SelectItem()

            ' Counts visible rows up to and including the selected one. If the selection is the
            ' seventh visible row, i is 7 and the grid scrolls to it; within the first five rows
            ' it is already in view. With no selection, the SelectedRows check skips the scroll.
            Dim i As Integer = 0
            For Each row As GridRow In grdAccounts.Rows.VisibleRows
                i += 1
                If row.IsSelected Then
                    Exit For
                End If
            Next
            If i > 5 AndAlso grdAccounts.SelectedRows.Length > 0 Then
                grdAccounts.ScrollToRow(grdAccounts.SelectedRows(0))
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub DisplayGrid()
        Try
            grdAccounts.BeginUpdate()
            ' Rows are rebuilt from scratch, so the favorite cell always mirrors each item's
            ' current IsFavorite flag. For that reason every handler that changes a flag calls
            ' this method again.
            grdAccounts.ClearRows()

            Dim mItemData() As Object = Nothing
            Dim gr As GridRow = Nothing
            For Each li As ListItem In moItems
                If li.IsRecent Then
                    ' Unique key is group plus "_" plus the item text. A recent item "X" therefore
                    ' gets the key "Recent_X" here, and under the default group description
                    ' "All_X" below, so its two rows stay distinct.
                    mItemData = New Object() {li, RECENTGROUPDISPLAY, li.ToString, li.IsFavorite, String.Format("{0}_{1}", RECENTGROUPDISPLAY, li.ToString)}
                    gr = grdAccounts.AddRow(mItemData)
                End If
            Next


            ' Every item, recent or not, gets a row in the main group. The recent rows above are
            ' extra copies.
            For Each li As ListItem In moItems
                mItemData = New Object() {li, mstrItemGroupDescription, li.ToString, li.IsFavorite, String.Format("{0}_{1}", mstrItemGroupDescription, li.ToString)}
                gr = grdAccounts.AddRow(mItemData)
            Next

            grdAccounts.CommitChanges()
            grdAccounts.EndUpdate()

            If grdAccounts.Columns.Count > 0 Then
                Dim gc As T4Grid.GridColumn = grdAccounts.Columns("Account")
                If gc IsNot Nothing Then
                    grdAccounts.SortColumn(gc, T4Grid.SortDirection.Ascending, False)
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Prefers the copy in the Recent group, but only if the filter left it visible. Otherwise it
    ''' falls back to the row in the main group. If neither key is found, nothing is selected.
    ''' </summary>
    Private Sub SelectItem()
        If moSelectedItem IsNot Nothing Then
            Dim groupKey As String = String.Format("{0}_{1}", RECENTGROUPDISPLAY, moSelectedItem.ToString)
            Dim grw As T4Grid.GridRow = grdAccounts.FindRow(groupKey)
            If grw IsNot Nothing AndAlso grdAccounts.Rows.VisibleRows.Contains(grw) Then
                grdAccounts.SelectRows(New T4Grid.GridRow() {grw})
            Else
                groupKey = String.Format("{0}_{1}", mstrItemGroupDescription, moSelectedItem.ToString)
                grw = grdAccounts.FindRow(groupKey)
                If grw IsNot Nothing Then
                    grdAccounts.SelectRows(New T4Grid.GridRow() {grw})
                End If
            End If
        End If
    End Sub

    Private Sub InitGrid()
        Try
            'Define our default colors in case the theme information is messed up
            Dim foreColor As System.Drawing.Color = System.Drawing.SystemColors.WindowText
            ' System colours and the form font are the fallback. Theme values replace them only
            ' when a theme instance exists.
            Dim backColor As System.Drawing.Color = System.Drawing.SystemColors.Window
            Dim hdrForeColor As System.Drawing.Color = Me.grdAccounts.DefaultGridStyles.ColumnHeader.ForeColor
            Dim hdrBackColor As System.Drawing.Color = Me.grdAccounts.DefaultGridStyles.ColumnHeader.BackColor
            Dim defaultFont As System.Drawing.Font = Me.Font

            If Theme.HasInstance Then
                backColor = Theme.Instance.Styles.EditorDisplay.BackColor
                foreColor = Theme.Instance.Styles.EditorDisplay.FontColor
                hdrForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor
                hdrBackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor
                defaultFont = New System.Drawing.Font(Me.Font.FontFamily, CType(Theme.Instance.Styles.GridDisplay.FontSize, Single))
            End If


            With Me.grdAccounts
                .AsyncMode = T4Grid.AsyncMode.Queue
                .BestFitMaxRows = 0
                .ColumnDragEnabled = False
                .SelectionMode = T4Grid.SelectionMode.SingleRow

                .SetFindDataIndex(ITEMDATAINDEX)
                .GridLines = T4Grid.GridLines.None
                .AutoSizeOnFontChange = T4Grid.BestFitType.SameCellsAllRows

                .DefaultGridStyles.Grid.AllMargins = 2

                ' This matches ExcludeRecentsGroup: with the default threshold of 8, a list of 8
                ' items has no grouping and no Recent rows shown, while 9 items turn on
                ' single-level grouping.
                If moItems.Count > miHideRecentThreshold Then
                    .GroupMode = T4Grid.GroupMode.SingleLevel
                Else
                    .GroupMode = T4Grid.GroupMode.None
                End If
                .IndentGroups = False


                .EditMode = T4Grid.EditMode.SingleLeftClick
                .FocusMode = T4Grid.FocusMode.SelectAndFocusRow
                .SetFindDataIndex(UNIQUEIDDATAINDEX)
                .WrapRowFocus = True
                .ScrollBehavior = T4Grid.ScrollBehavior.Smooth
                .DefaultGridStyles.ColumnHeader.BackColor = hdrBackColor
                .DefaultGridStyles.ColumnHeader.ForeColor = hdrForeColor
                .DefaultGridStyles.Row.BackColor = backColor
                .DefaultGridStyles.Row.ForeColor = foreColor
                .GridAppWorkspace = backColor
                .Font = defaultFont
                ' Row and header margins come from the theme, just like the colours above.
                .DefaultGridStyles.Row.MarginLeft = Theme.Instance.Styles.GridDisplay.MarginLeft
                .DefaultGridStyles.Row.MarginRight = Theme.Instance.Styles.GridDisplay.MarginRight
                .DefaultGridStyles.Row.MarginTop = Theme.Instance.Styles.GridDisplay.MarginTop
                .DefaultGridStyles.Row.MarginBottom = Theme.Instance.Styles.GridDisplay.MarginBottom

                .DefaultGridStyles.ColumnHeader.MarginLeft = Theme.Instance.Styles.GridHeaderDisplay.MarginLeft
                .DefaultGridStyles.ColumnHeader.MarginRight = Theme.Instance.Styles.GridHeaderDisplay.MarginRight
                .DefaultGridStyles.ColumnHeader.MarginTop = Theme.Instance.Styles.GridHeaderDisplay.MarginTop
                .DefaultGridStyles.ColumnHeader.MarginBottom = Theme.Instance.Styles.GridHeaderDisplay.MarginBottom
                .Refresh()
            End With
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Item, Group and UniqueID are hidden columns that carry data for lookup, grouping and
    ''' filtering. Only Account and Favorite are shown, sharing width in a 3:1 stretch ratio.
    ''' </summary>
    Private Sub CreateColumns()
        Try
            Me.grdAccounts.ClearColumns()
            Dim checkBoxEditor As New T4Grid.UserEdit.Editors.CheckBoxEditor

            Dim gc As T4Grid.GridColumn = Me.grdAccounts.AddColumn("Item", "Item")
            gc.DataIndex = ITEMDATAINDEX
            gc.Visible = False
            gc.Stretch = 0

            Dim gcGroup As T4Grid.GridColumn = Me.grdAccounts.AddColumn("Group", "Group")
            gcGroup.DataIndex = GROUPDATAINDEX
            gcGroup.IsGrouped = True
            gcGroup.Visible = False
            gcGroup.Stretch = 0

            Dim gcUniqueID As T4Grid.GridColumn = Me.grdAccounts.AddColumn("UniqueID", "UniqueID")
            gcUniqueID.DataIndex = UNIQUEIDDATAINDEX
            gcUniqueID.Visible = False
            gcUniqueID.Stretch = 0

            Dim gcAccount As T4Grid.GridColumn = Me.grdAccounts.AddColumn("Account", "Account")
            gcAccount.DataIndex = DISPLAYDATAINDEX
            gcAccount.Style.TextAlignment = T4Grid.TextAlignment.AllMiddleLeft
            gcAccount.Stretch = 3

            Dim gcFavorite As T4Grid.GridColumn = Me.grdAccounts.AddColumn("Favorite", "Favorite")
            gcFavorite.DataIndex = FAVORITEDATAINDEX
            gcFavorite.Editable = True
            gcFavorite.ColumnEditor = New T4Grid.UserEdit.Editors.CheckBoxEditor
            gcFavorite.Stretch = 1

            ' Group is sorted descending, then Account ascending. With the default "All" label,
            ' "Recent" sorts ahead of "All" in descending order, so recents appear on top.
            Me.grdAccounts.SortColumn(gcGroup, T4Grid.SortDirection.Descending, False)
            Me.grdAccounts.SortColumn(gcAccount, T4Grid.SortDirection.Ascending, True)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' Setting this changes the text box, which raises TextChanged and so refilters the grid.
    ''' </summary>
    Public Property Search() As String
        Get
            Return txtSearch.Text
        End Get
        Set(ByVal value As String)
            txtSearch.Text = value
        End Set
    End Property

    Private Sub txtSearch_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearch.TextChanged

        Dim grw As T4Grid.GridRow = Nothing
        ' The same filter is built in UpdateRowFilter. Here it is committed at once so the visible
        ' rows can be inspected right after.
        grdAccounts.SetRowFilter(New ListItemFilter(GROUPDATAINDEX, RECENTGROUPDISPLAY, ITEMDATAINDEX, txtSearch.Text, ExcludeRecentsGroup, Me.bcbFavorites.Checked, Me.bcbEndsWith.Checked))
        grdAccounts.CommitChanges()
        ' Recent rows are skipped. The selection stays on a still-visible selected row from the
        ' main group; otherwise it moves to the first visible main-group row. A selected Recent
        ' row is therefore replaced by the first main-group row.
        For Each gr As T4Grid.GridRow In grdAccounts.Rows.VisibleRows
            Dim sGroup As String = gr.RowData(GROUPDATAINDEX).ToString

            If Not sGroup.Equals(RECENTGROUPDISPLAY) Then
                Dim li As ListItem = TryCast(gr.RowData(ITEMDATAINDEX), ListItem)

                If grw Is Nothing Then
                    grw = gr
                End If
                If gr.IsSelected Then
                    grw = gr
                    Exit For
                End If
            End If

        Next

        If grw IsNot Nothing Then
            grdAccounts.SelectRows(New T4Grid.GridRow() {grw})
        End If


    End Sub

    ''' <summary>
    ''' Escape and Enter with no modifier keys are sent to the Cancel and OK handlers. Returning
    ''' True stops the key here, so the search box never receives it.
    ''' </summary>
    Protected Overloads Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If System.Windows.Forms.Control.ModifierKeys = 0 AndAlso keyData = System.Windows.Forms.Keys.Escape Then
            bbCancel_Click(bbCancel, System.EventArgs.Empty)
            Return True
        ElseIf System.Windows.Forms.Control.ModifierKeys = 0 AndAlso keyData = System.Windows.Forms.Keys.Enter Then
            bbOk_Click(bbOk, System.EventArgs.Empty)
            Return True
        Else
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
    End Function


    Private Sub grdAccounts_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdAccounts.GotFocus
        ' Focus is sent back to the search box so typed characters always go to the filter. Arrow
        ' keys are still handled by frmListSearch_KeyDown through KeyPreview.
        txtSearch.Focus()
    End Sub

    Private Sub grdAccounts_CustomFormatGroupRowText(ByVal sender As Object, ByVal e As T4Grid.CustomFormatGroupRowTextEventArgs) Handles grdAccounts.CustomFormatGroupRowText
        ' Index 1 is the group cell, so the group header shows the raw group label ("Recent" or
        ' the main description).
        Dim groupText As String = e.GroupRow.RowData(1).ToString
        e.FormattedValue = groupText
    End Sub

    Private Sub grdAccounts_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grdAccounts.MouseUp
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            Dim hit As T4Grid.HitInfo = grdAccounts.ComputeHitInfo(e.Location)
            If hit IsNot Nothing Then
                If hit.Row IsNot Nothing AndAlso hit.Column IsNot Nothing Then
                    ' Accepts the item, just as OK does, only when the row under the pointer is
                    ' selected at mouse-up and the click landed on the Account cell.
                    If hit.Row.IsSelected AndAlso hit.Column.Name = "Account" Then
                        moSelectedItem = TryCast(hit.Row.RowData(ITEMDATAINDEX), ListItem)
                        moSelectedItem.IsRecent = True
                        ListSearch.UpdateRecents(moItems)
                        Me.Close()
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub grdAccounts_EditValueCommitted(ByVal sender As Object, ByVal e As T4Grid.GridEditorEventArgs) Handles grdAccounts.EditValueCommitted
        If e.Column.Name = "Favorite" Then
            Dim li As ListItem = TryCast(e.Row.RowData(ITEMDATAINDEX), ListItem)
            ' favoriteCount starts at 1 to count the box being ticked now. With the limit of 25,
            ' 24 existing favorites give 25 and the tick is accepted, while 25 existing give 26
            ' and the item stays unfavorited.
            Dim selected As Boolean = DirectCast(e.NewValue, Boolean)
            If selected Then
                Dim favoriteCount As Integer = 1
                For Each li2 As ListItem In moItems
                    If li2.IsFavorite Then
                        favoriteCount += 1
                    End If
                Next

                If favoriteCount > miFavoriteThreshold Then
                    li.IsFavorite = False
                Else
                    li.IsFavorite = True
                End If

            Else
                li.IsFavorite = False
            End If
            ' Rebuilding the rows resets the check box to the item's real flag, which undoes a
            ' tick that went over the limit.
            DisplayGrid()
            UpdateRowFilter()
        End If

    End Sub

    Private Sub bcbFavorites_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles bcbFavorites.CheckedChanged
        DisplayGrid()
        UpdateRowFilter()
    End Sub

    Private Sub bcbEndsWith_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles bcbEndsWith.CheckedChanged
        DisplayGrid()
        UpdateRowFilter()
    End Sub

    ''' <summary>
    ''' BeginUpdate is always matched by EndUpdate in the Finally block, even when an error is
    ''' traced.
    ''' </summary>
    Private Sub UpdateRowFilter()
        Try
            Me.grdAccounts.BeginUpdate()
            Dim acctColumn As T4Grid.GridColumn = grdAccounts.Columns("Account")
            Dim favColumn As T4Grid.GridColumn = grdAccounts.Columns("Favorite")
            If favColumn IsNot Nothing AndAlso acctColumn IsNot Nothing Then
                ' In the favorites-only view the Favorite column is hidden and its share of width
                ' goes to Account (4 instead of 3 + 1).
                If Me.bcbFavorites.Checked Then
                    favColumn.Visible = False
                    favColumn.Stretch = 0
                    acctColumn.Stretch = 4
                Else
                    favColumn.Visible = True
                    favColumn.Stretch = 1
                    acctColumn.Stretch = 3
                End If
            End If
            grdAccounts.SetRowFilter(New ListItemFilter(GROUPDATAINDEX, RECENTGROUPDISPLAY, ITEMDATAINDEX, txtSearch.Text, ExcludeRecentsGroup, Me.bcbFavorites.Checked, Me.bcbEndsWith.Checked))
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            Me.grdAccounts.EndUpdate()
        End Try

    End Sub

    ''' <summary>
    ''' In the favorites-only view, recents are always excluded. Otherwise they are excluded when
    ''' the list holds no more items than miHideRecentThreshold, which is the same point at which
    ''' InitGrid turns grouping off.
    ''' </summary>
    Private Function ExcludeRecentsGroup() As Boolean
        Dim bExclude As Boolean = False
        Dim recentCount As Integer = 0
        If Not Me.bcbFavorites.Checked Then
            If miHideRecentThreshold >= moItems.Count Then
                bExclude = True
            End If
        Else
            bExclude = True ' If viewing only favorites, then exclude recent group, because we do not want a separator row displayed
        End If

        Return bExclude
    End Function

    Private Sub ClearFavoritesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearFavoritesToolStripMenuItem.Click
        ' Flags are changed on the caller's ListItem objects, so the changes are visible outside
        ' the dialog.
        For Each item As ListItem In moItems
            item.IsFavorite = False
        Next
        DisplayGrid()
        UpdateRowFilter()
    End Sub

    Private Sub ClearRecentsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearRecentsToolStripMenuItem.Click
        For Each item As ListItem In moItems
            item.IsRecent = False
        Next
        DisplayGrid()
        UpdateRowFilter()
    End Sub

    ''' <summary>
    ''' Each "clear" menu entry is enabled only if at least one item has that flag. The scan stops
    ''' early once both flags have been found.
    ''' </summary>
    Private Sub cmsSearch_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles cmsSearch.Opening
        Dim hasRecent As Boolean = False
        Dim hasFavorite As Boolean = False
        For Each item As ListItem In moItems
            If item.IsRecent Then
                hasRecent = True
            End If
            If item.IsFavorite Then
                hasFavorite = True
            End If
            If hasRecent AndAlso hasFavorite Then
                Exit For
            End If
        Next

        Me.ClearRecentsToolStripMenuItem.Enabled = hasRecent
        Me.ClearFavoritesToolStripMenuItem.Enabled = hasFavorite
    End Sub

    Private Sub txtSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearch.Click
        Me.txtSearch.SelectAll()
    End Sub

    Private Sub frmListSearch_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
    End Sub

    ''' <summary>
    ''' A single pass over the visible rows finds the selected row and its neighbours. With rows A,
    ''' B, C and B selected, prevRow is A and nextRow is C. The loop stops once nextRow is found.
    ''' </summary>
    Private Sub frmListSearch_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim selectedRow As T4Grid.GridRow = Nothing
        Dim prevRow As T4Grid.GridRow = Nothing
        Dim nextRow As T4Grid.GridRow = Nothing
        Dim lastRow As T4Grid.GridRow = Nothing

        For Each gr As T4Grid.GridRow In grdAccounts.Rows.VisibleRows
            If selectedRow Is Nothing Then
                If gr.IsSelected Then
                    selectedRow = gr
                    prevRow = lastRow
                End If
            ElseIf nextRow Is Nothing Then
                nextRow = gr
                Exit For
            End If
            lastRow = gr
        Next

        ' Navigation does not wrap. Up on the first row or Down on the last does nothing, and with
        ' no selection neither key moves anything.
        If e.KeyCode = System.Windows.Forms.Keys.Down Then
            If nextRow IsNot Nothing Then
                grdAccounts.SelectRows(New T4Grid.GridRow() {nextRow})
                grdAccounts.ScrollToRow(nextRow)
            End If
        ElseIf e.KeyCode = System.Windows.Forms.Keys.Up Then
            If prevRow IsNot Nothing Then
                grdAccounts.SelectRows(New T4Grid.GridRow() {prevRow})
                grdAccounts.ScrollToRow(prevRow)
            End If

        End If
    End Sub
End Class
