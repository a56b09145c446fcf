' Hosts a grid control built on T4Grid that keeps a list of named column layouts and follows the
' global display theme, with an optional font size of its own. AddColumn and AddLayout fill the
' layout list, SetGridLayout loads one layout's columns, sorting and grouping into the grid, and
' UpdateSelectedLayout copies the live grid back into the selected layout before it is saved,
' switched or looked up. Font size and layouts are read from and written to XML nodes through
' LoadSettings and SaveSettings. Display setting changes from GlobalCore, and every font size
' change, end in UpdateStyle. Mouse down and up are paired into MouseAction events.
Imports System.Diagnostics.Debug
Imports System.ComponentModel
Imports DALLEDEX.Core

Public Class PerfGrid
    Inherits T4Grid.T4Grid
    Implements APIPlus.ISettings


    ''' <summary>
    ''' Raised with pblnMouseUp False when a button goes down over a cell, and with True when it
    ''' comes back up over that same cell.
    ''' </summary>
    Public Event MouseAction(ByVal poRow As T4Grid.GridRow, ByVal poCol As T4Grid.GridColumn, ByVal pblnMouseUp As Boolean, ByVal pMouseButton As System.Windows.Forms.MouseButtons, ByVal poHitInfo As T4Grid.HitInfo)

    Public Delegate Sub LayoutChangedEventHandler()
    Public Event LayoutChanged As LayoutChangedEventHandler
    Public Delegate Sub ChangeNameEventHandler(ByRef pstrName As String)
    Public Event ChangeName As ChangeNameEventHandler
    Public Delegate Sub ResetNameEventHandler(ByRef pstrName As String)
    Public Event ResetName As ResetNameEventHandler


    'ControlBase
    Private components As System.ComponentModel.IContainer
    <DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.Name = "ctlCoreBase"
    End Sub

    ''' <summary>
    ''' Removes the handler the constructor added, so the settings object holds no reference to a
    ''' disposed grid and no longer calls into it.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If GlobalCore IsNot Nothing Then
                RemoveHandler GlobalCore.Settings.SettingsChanged, AddressOf Settings_SettingsChanged
            End If
            Try
                ' A failure while disposing components is traced, and MyBase.Dispose still runs
                ' after it.
                If Not (components Is Nothing) Then components.Dispose()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End If
        MyBase.Dispose(disposing)
    End Sub


    ''' <summary>
    ''' The store of named layouts. SetGridLayout reads from it and UpdateSelectedLayout writes the
    ''' grid's current state back into its selected entry.
    ''' </summary>
    Private moPerfGridLayoutList As New PerfGridLayoutList
    ''' <summary>
    ''' The cell captured on mouse down. OnMouseUp2 compares it with the release cell and then
    ''' clears it.
    ''' </summary>
    Private moMouseDownCol As T4Grid.GridColumn
    Private moMouseDownRow As T4Grid.GridRow

    ''' <summary>
    ''' Copies the layout named synctolayout onto the layout named layout. It does nothing if either
    ''' name is not in the list.
    ''' </summary>
    Public Sub SyncLayout(ByVal synctolayout As String, ByVal layout As String)
        Try
            Dim lprcGridLayoutSyncTo As PerfGridLayout = moPerfGridLayoutList.Item(synctolayout)
            Dim lprcGridLayout As PerfGridLayout = moPerfGridLayoutList.Item(layout)
            If lprcGridLayoutSyncTo IsNot Nothing AndAlso lprcGridLayout IsNot Nothing Then
                lprcGridLayout.SyncTo(lprcGridLayoutSyncTo)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Nothing means the grid has no font size of its own. A value is set by LoadSettings (clamped
    ''' to 6–20) or by SetFontSize (clamped to 2–20).
    ''' </summary>
    Private msngLocalFontSize As Single? = Nothing
    Public Sub New()


        MyBase.New()

        InitializeComponent()

        ' Layout is suspended while the base styling is set, and ResumeLayout(False) ends this
        ' without forcing an immediate layout pass.
        Me.SuspendLayout()

        MyBase.ColumnHeaderBorderColor = Color.DarkGray
        MyBase.FocusMode = T4Grid.FocusMode.FocusCurrentRow

        ' The subscription is paired with the RemoveHandler in Dispose. Without GlobalCore the
        ' grid never follows theme changes.
        If GlobalCore IsNot Nothing Then
            AddHandler GlobalCore.Settings.SettingsChanged, AddressOf Settings_SettingsChanged
        End If

        Me.ResumeLayout(False)
    End Sub

    Private Sub Settings_SettingsChanged(SettingType As Settings.DefaultSettings.SettingType)
        ' Changes that arrive while the application is closing are dropped. Otherwise the setting
        ' type is handed through GUIInvoke to OnCoreSettingsChanged.
        If GlobalCore.IsClosing Then Exit Sub
        GUIInvoke(Me, New Settings.Settings.SettingsChangedEventHandler(AddressOf OnCoreSettingsChanged), New Object() {SettingType}, False)
    End Sub

    Private mblnOverrideGlobalFlatStyle As Boolean = False
    <DefaultValue(False)>
    Public Property OverrideGlobalFlatStyle() As Boolean
        Get
            Return mblnOverrideGlobalFlatStyle
        End Get
        Set(value As Boolean)
            mblnOverrideGlobalFlatStyle = value
            UpdateStyle()
        End Set
    End Property

    ''' <summary>
    ''' When OverrideGlobalFlatStyle is set, the theme is not applied, but the gridline colour is
    ''' still taken from the theme. Invalidate runs even without GlobalCore so the grid always
    ''' repaints.
    ''' </summary>
    Public Sub UpdateStyle()
        Try
            If GlobalCore IsNot Nothing Then
                If Not OverrideGlobalFlatStyle Then
                    APIPlus.ThemeController.ApplyThemeToGrid(Me, msngLocalFontSize)
                End If
                MyBase.GridlineColor = APIPlus.Theme.Instance.Styles.GridDisplay.BorderColor
            End If
            MyBase.Invalidate()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    Protected Overridable Sub OnCoreSettingsChanged(SettingType As Settings.DefaultSettings.SettingType)
        ' SettingType is a flag value, and the And keeps only the Display bit. A change that
        ' combines Display with other flags still triggers UpdateStyle.
        If (SettingType And Settings.DefaultSettings.SettingType.Display) = Settings.DefaultSettings.SettingType.Display Then UpdateStyle()
    End Sub

    Public Overridable Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
        Try
            If poNode IsNot Nothing Then
                ' A missing or blank GridFontSize attribute leaves msngLocalFontSize as it was.
                Dim lstrFontSize As String = GetAttribute(poNode, "GridFontSize", "")
                If Trim(lstrFontSize) <> "" AndAlso IsNumeric(lstrFontSize) Then
                    ' Parsing uses the invariant culture so that "12.5" written by SaveSettings
                    ' reads back the same on any locale. The value is then clamped, so "25"
                    ' becomes 20 and "4" becomes 6.
                    Dim lsngFontSize As Single = Single.Parse(lstrFontSize, Globalization.CultureInfo.InvariantCulture)
                    lsngFontSize = Math.Min(lsngFontSize, 20.0F)
                    lsngFontSize = Math.Max(lsngFontSize, 6.0F)
                    msngLocalFontSize = lsngFontSize
                End If
                If moPerfGridLayoutList IsNot Nothing Then moPerfGridLayoutList.LoadSettings(poNode)
            End If
            ' Runs even when poNode is Nothing, so the theme and any font size are always
            ' reapplied after a load.
            OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.Display)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    Public Overridable Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
        Try
            ' The selected layout is refreshed from the live grid first, so column order, sorting
            ' and grouping changed by the user are saved.
            UpdateSelectedLayout()
            If moPerfGridLayoutList IsNot Nothing Then moPerfGridLayoutList.SaveSettings(poNode, False)
            ' The "R" round-trip format keeps the exact single value for LoadSettings. Nothing is
            ' written when the grid has no font size of its own.
            If msngLocalFontSize.HasValue Then SaveAttribute(poNode, "GridFontSize", msngLocalFontSize.Value.ToString("R", Globalization.CultureInfo.InvariantCulture))
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub


    'Performance Grid Property
    Public ReadOnly Property TotalVisibleColumnWidth() As Integer
        Get
            Try
                ' Sums into the property's implicit return variable, which starts at 0 on each
                ' read. For example, visible widths of 80 and 120 plus a hidden 50 give 200.
                For Each lrcCol In Columns
                    If lrcCol.Visible Then
                        TotalVisibleColumnWidth += lrcCol.Width
                    End If
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Get
    End Property
    Private mblnGroupedColumnAutoHide As Boolean = False

    Public ReadOnly Property IsLocalFont() As Boolean
        Get
            Return msngLocalFontSize.HasValue
        End Get
    End Property

    Public ReadOnly Property SelectedGridLayout As PerfGridLayout
        Get
            If moPerfGridLayoutList IsNot Nothing Then
                Return moPerfGridLayoutList.SelectedPerfGridLayout
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property SelectedGridLayoutName As String
        Get
            If SelectedGridLayout IsNot Nothing Then
                Return SelectedGridLayout.LayoutName
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Refreshes the selected layout from the grid before the lookup, so the layout returned
    ''' matches what is on screen. Returns Nothing when the list is empty.
    ''' </summary>
    Default Public ReadOnly Property Item(pstrLayoutName As String) As PerfGridLayout
        Get
            UpdateSelectedLayout()
            If moPerfGridLayoutList IsNot Nothing AndAlso moPerfGridLayoutList.Count > 0 Then
                Return moPerfGridLayoutList.Item(pstrLayoutName)
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Copies source onto every other layout in the list. Source is skipped by reference
    ''' comparison, so it is never synced to itself.
    ''' </summary>
    Public Sub SyncLayouts(source As PerfGridLayout)
        Try
            If source IsNot Nothing Then
                For Each layout As PerfGridLayout In moPerfGridLayoutList
                    If layout IsNot source Then
                        layout.SyncTo(source)
                    End If
                Next
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' BeginUpdate and BeginSort are matched by EndSort and EndUpdate in the Finally block, so the
    ''' grid leaves update mode even when an exception occurs.
    ''' </summary>
    Public Sub SetGridLayout(Optional ByVal pstrLayoutName As String = "")
        BeginUpdate()
        BeginSort()
        Dim lstrLayoutName As String
        Dim prcGridLayout As PerfGridLayout
        Dim prcCol As T4Grid.GridColumn
        Dim lblnFirstSort As Boolean
        Try
            lstrLayoutName = pstrLayoutName

            ' With no name given, the current selection is reused. The grid is first copied back
            ' into that layout, so the user's changes survive the reload.
            If moPerfGridLayoutList.SelectedPerfGridLayout IsNot Nothing Then
                If lstrLayoutName = "" Then
                    lstrLayoutName = moPerfGridLayoutList.SelectedPerfGridLayout.LayoutName
                End If
                UpdateSelectedLayout()
            Else
                Dim t4layout As PerfGridLayout = Nothing
                ' Without a selected layout, an empty name falls back to the first layout in the
                ' list, if there is one.
                If lstrLayoutName = "" AndAlso moPerfGridLayoutList.TryGetFirstLayout(t4layout) Then
                    lstrLayoutName = t4layout.LayoutName
                End If
            End If

            ' If no name can be resolved, the grid is left untouched, but LayoutChanged is still
            ' raised.
            If lstrLayoutName <> "" Then
                prcGridLayout = moPerfGridLayoutList.SelectPerfGridLayout(lstrLayoutName)

                ' Existing columns and grouping are cleared and committed before the layout's
                ' columns are added in the layout's own order.
                ClearColumns()
                ClearGrouping()
                CommitChanges()

                If prcGridLayout IsNot Nothing Then
                    If prcGridLayout.Columns.Count > 0 Then
                        Dim cols(prcGridLayout.Columns.Count - 1) As T4Grid.GridColumn
                        prcGridLayout.Columns.CopyTo(cols, 0)
                        AddColumns(cols)
                        If moPerfGridLayoutList.SelectedPerfGridLayout IsNot Nothing Then
                            Dim perfcolslist As New ArrayList()
                            ' The sort order is copied into new columns that hold only name,
                            ' caption and direction. This copy is taken before the grouping loop
                            ' below runs, and the sort loop works from it rather than from the
                            ' layout's live list.
                            For Each prgcCol As PerfGridColumn In moPerfGridLayoutList.SelectedPerfGridLayout.SortedColumns
                                Dim pCol As New PerfGridColumn(prgcCol.Name, prgcCol.Caption)
                                pCol.SortDirection = prgcCol.SortDirection
                                perfcolslist.Add(pCol)
                            Next
                            'set grouping cols
                            For i = 0 To moPerfGridLayoutList.SelectedPerfGridLayout.GroupedColumns.Count - 1
                                prcCol = moPerfGridLayoutList.SelectedPerfGridLayout.GroupedColumns.Item(i)
                                ' The grouped columns are the same objects that were copied into
                                ' cols and added to the grid, so setting IsGrouped here acts on
                                ' the grid's columns.
                                prcCol.IsGrouped = True
                            Next
                            'set sorting cols
                            For Each pcol As PerfGridColumn In perfcolslist
                                Dim col As T4Grid.GridColumn = MyBase.Columns.Item(pcol.Name)
                                If col IsNot Nothing Then
                                    ' The first call passes False, so it replaces any existing
                                    ' sort, and later calls pass True to add to it. For example, a
                                    ' saved order of A descending, B ascending becomes
                                    ' SortColumn(A, desc, False) then SortColumn(B, asc, True).
                                    MyBase.SortColumn(col, pcol.SortDirection, lblnFirstSort)
                                End If
                                ' The flag is set even when a saved column is not in the grid.
                                ' After the first entry, every later sort is therefore added
                                ' rather than replacing.
                                If Not lblnFirstSort Then lblnFirstSort = True
                            Next
                        End If
                    End If
                End If
            End If
            RaiseEvent LayoutChanged()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        Finally
            EndSort()

            EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Builds a column and adds it to the named layout, creating the layout on first use. Returns
    ''' Nothing when either name is blank after trimming, or when an error is traced.
    ''' </summary>
    Public Function AddColumn(ByVal layoutname As String,
                              ByVal colname As String,
                              ByVal dataindex As Integer,
                              Optional ByVal caption As String = "",
                              Optional ByVal visible As Boolean = True,
                              Optional ByVal textalign As T4Grid.TextAlignment = T4Grid.TextAlignment.MiddleRight,
                              Optional ByVal formattype As T4Grid.FormatType = T4Grid.FormatType.None,
                              Optional ByVal formatstring As String = "",
                              Optional ByVal width As Integer = 80,
                              Optional ByVal hidden As Boolean = False,
                              Optional ByVal grouphassummary As Boolean = False,
                              Optional ByVal tip As String = "",
                              Optional ByVal editor As T4Grid.UserEdit.IGridEditor = Nothing,
                              Optional ByVal captionprefix As String = ""
                              ) As PerfGridColumn
        Try
            layoutname = Trim(layoutname)
            colname = Trim(colname)
            If layoutname <> "" AndAlso
               colname <> "" Then
                Dim lprcPerfGridColumn As New PerfGridColumn(colname, caption, captionprefix)
                With lprcPerfGridColumn
                    .Visible = visible
                    .Hidden = hidden
                    .Style.TextAlignment = textalign
                    .FormatType = formattype
                    .FormatString = formatstring
                    .Width = width
                    .DataIndex = dataindex
                    .GroupHasSummary = grouphassummary
                    .Tip = tip
                End With
                If editor IsNot Nothing Then
                    ' The editor is registered with the base grid for this column object before
                    ' the column is placed in any layout.
                    MyBase.AddEditor(lprcPerfGridColumn, editor)
                End If
                Dim lprcPerfGridLayout As PerfGridLayout = moPerfGridLayoutList(layoutname)
                If lprcPerfGridLayout Is Nothing Then
                    lprcPerfGridLayout = New PerfGridLayout(layoutname)
                    If lprcPerfGridLayout IsNot Nothing Then
                        moPerfGridLayoutList.Add(lprcPerfGridLayout)
                    End If
                End If
                If lprcPerfGridLayout IsNot Nothing Then lprcPerfGridLayout.Add(lprcPerfGridColumn)
                Return lprcPerfGridColumn
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Layouts with no columns are ignored. A layout with the same name replaces the existing one
    ''' instead of adding a duplicate.
    ''' </summary>
    Public Sub AddLayout(ByVal poGridLayout As PerfGridLayout)
        If poGridLayout IsNot Nothing Then
            If poGridLayout.Columns.Count = 0 Then Exit Sub
            If moPerfGridLayoutList.Exists(poGridLayout.LayoutName) Then
                moPerfGridLayoutList.Remove(poGridLayout.LayoutName)
            End If
            moPerfGridLayoutList.Add(poGridLayout)
        End If
    End Sub

    ''' <summary>
    ''' Clamps to 2–20, so 1 becomes 2 and 30 becomes 20, then restyles the grid at once.
    ''' </summary>
    Public Sub SetFontSize(value As Integer)
        value = Math.Min(20, Math.Max(2, value))
        msngLocalFontSize = value
        UpdateStyle()
    End Sub

    Public Function GetFontSize() As Integer
        If msngLocalFontSize.HasValue Then
            ' Int truncates, so a stored 12.7 is returned as 12. When no local size is set, 10 is
            ' returned.
            Return Int(msngLocalFontSize)
        Else
            Return 10
        End If
    End Function

    ''' <summary>
    ''' Drops the grid's own size, so UpdateStyle passes Nothing to the theme.
    ''' </summary>
    Public Sub ClearFontSize()
        msngLocalFontSize = Nothing
        UpdateStyle()
    End Sub


    Public Sub RemoveRow(key As Object)
        ' A key that matches no row is ignored.
        Dim row As T4Grid.GridRow = MyBase.FindRow(key)
        If row IsNot Nothing Then MyBase.RemoveRow(row)
    End Sub

    Public Sub RemoveRow(ByVal poRow As T4Grid.GridRow, Optional pblnAutoFocus As Boolean = False)
        If pblnAutoFocus Then
            ' Focus moves on before the row is removed, so the focused row is not the one being
            ' deleted.
            If poRow.IsFocused Then
                MyBase.FocusNextRow()
            End If
        End If
        MyBase.RemoveRow(poRow)
    End Sub

    Public Sub RemoveRows(ByVal poRows() As T4Grid.GridRow, Optional pblnAutoFocus As Boolean = False)
        If poRows IsNot Nothing AndAlso poRows.Length > 0 Then
            Dim lrcCandidateRow As T4Grid.GridRow = Nothing
            ' Picks which row gets focus after removal, based on IsSelected rather than on the
            ' contents of poRows. If the last visible row is selected, the nearest unselected row
            ' above the selected tail is chosen; with rows 0–4 and 3 and 4 selected, row 2 is
            ' picked.
            If pblnAutoFocus AndAlso MyBase.Rows.VisibleRows.Count > 0 Then
                If MyBase.Rows.VisibleRows(MyBase.Rows.VisibleRows.Count - 1).IsSelected Then
                    For i = MyBase.Rows.VisibleRows.Count - 1 To 0 Step -1
                        If MyBase.Rows.VisibleRows(i).IsSelected = False Then
                            lrcCandidateRow = MyBase.Rows.VisibleRows(i)
                            Exit For
                        End If
                    Next
                Else
                    ' The last row is unselected, so the candidate follows the walk upward until a
                    ' selected row stops it. With rows 1 and 2 selected of 0–4, the walk sets 4,
                    ' then 3, stops at 2, and picks row 3, just below the lowest selected row.
                    For i = MyBase.Rows.VisibleRows.Count - 1 To 0 Step -1
                        If MyBase.Rows.VisibleRows(i).IsSelected Then
                            Exit For
                        Else
                            lrcCandidateRow = MyBase.Rows.VisibleRows(i)
                        End If
                    Next
                End If
            End If

            For Each lrcRow As T4Grid.GridRow In poRows
                MyBase.RemoveRow(lrcRow)
            Next

            ' Focus is only set if rows remain and a candidate was found.
            If pblnAutoFocus AndAlso MyBase.Rows.VisibleRows.Count > 0 Then
                If lrcCandidateRow IsNot Nothing Then
                    MyBase.FocusRow(lrcCandidateRow)
                End If
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseUp2(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp2(e)

        Try
            Dim hitinfo As T4Grid.HitInfo = MyBase.ComputeHitInfo(e.X, e.Y)
            ' The release counts only on the same cell as the press. The row is compared with
            ' Equals and the column by reference. The stored cell is cleared afterwards either
            ' way.
            If hitinfo.Row IsNot Nothing AndAlso
                hitinfo.Column IsNot Nothing AndAlso
                hitinfo.Row.Equals(moMouseDownRow) AndAlso
                hitinfo.Column Is moMouseDownCol Then
                RaiseEvent MouseAction(moMouseDownRow, moMouseDownCol, True, e.Button, hitinfo)
            End If
            moMouseDownRow = Nothing
            moMouseDownCol = Nothing
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    Protected Overrides Sub OnMouseDown2(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown2(e)

        Try
            Dim hitinfo As T4Grid.HitInfo = MyBase.ComputeHitInfo(e.X, e.Y)
            ' Clicks outside a cell, such as on headers or empty space, leave the stored cell
            ' unchanged and raise nothing.
            If hitinfo.Row IsNot Nothing AndAlso hitinfo.Column IsNot Nothing Then
                moMouseDownCol = hitinfo.Column
                moMouseDownRow = hitinfo.Row
                RaiseEvent MouseAction(moMouseDownRow, moMouseDownCol, False, e.Button, hitinfo)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    Public Sub UpdateSelectedLayout()
        Dim prcPerfGridLayout As PerfGridLayout = moPerfGridLayoutList.SelectedPerfGridLayout
        ' The copy-back happens only when the layout and the grid have the same column count.
        ' Otherwise the layout is left unchanged.
        If prcPerfGridLayout Is Nothing OrElse prcPerfGridLayout.Columns.Count <> MyBase.Columns.Count Then Exit Sub
        prcPerfGridLayout.Clear()
        For i = 0 To MyBase.Columns.Count - 1
            ' Columns are re-added in the grid's current order, followed by its sorted and grouped
            ' columns, so user reordering and sorting are captured.
            prcPerfGridLayout.Add(MyBase.Columns.Item(i))
        Next
        For i = 0 To MyBase.SortedGridColumns.Length - 1
            prcPerfGridLayout.SortedColumns.Add(MyBase.SortedGridColumns(i))
        Next
        For i = 0 To MyBase.GroupedColumns.Length - 1
            prcPerfGridLayout.GroupedColumns.Add(MyBase.GroupedColumns(i))
        Next
    End Sub

    Public Sub SortColumn(ByVal poPerfCol As PerfGridColumn,
                          Optional ByVal poDirection As T4Grid.SortDirection = T4Grid.SortDirection.Forward,
                          Optional ByVal pblnPreserveSort As Boolean = False)
        ' Columns not in the grid by name are ignored.
        If poPerfCol Is Nothing OrElse Not MyBase.Columns.Contains(poPerfCol.Name) Then Exit Sub
        MyBase.SortColumn(poPerfCol, poDirection, pblnPreserveSort)

        If SelectedGridLayout IsNot Nothing Then
            SelectedGridLayout.SortedColumns.Clear()
            Dim lprcPerfGridCol As PerfGridColumn
            ' After the base sort, the layout's sort list is rebuilt from the grid's sort order.
            ' Each entry is mapped by name to the layout's own column object, and names the layout
            ' lacks are skipped.
            For Each lrcGridCol As T4Grid.GridColumn In MyBase.SortedGridColumns
                lprcPerfGridCol = SelectedGridLayout.Columns.Item(lrcGridCol.Name)
                If lprcPerfGridCol IsNot Nothing Then
                    SelectedGridLayout.SortedColumns.Add(lprcPerfGridCol)
                End If
            Next
        End If
    End Sub

    Public Sub GroupColumn(ByVal poPerfCol As PerfGridColumn)
        If poPerfCol Is Nothing OrElse Not MyBase.Columns.Contains(poPerfCol.Name) Then Exit Sub
        ' Grouping is applied through the column's IsGrouped flag. The layout's grouped list is
        ' then rebuilt from the grid the same way SortColumn rebuilds its sort list.
        poPerfCol.IsGrouped = True
        If SelectedGridLayout IsNot Nothing Then
            SelectedGridLayout.GroupedColumns.Clear()
            Dim lprcPerfGridCol As PerfGridColumn
            For Each lrcGridCol As T4Grid.GridColumn In MyBase.GroupedColumns
                lprcPerfGridCol = SelectedGridLayout.Columns.Item(lrcGridCol.Name)
                If lprcPerfGridCol IsNot Nothing Then
                    SelectedGridLayout.GroupedColumns.Add(lprcPerfGridCol)
                End If
            Next

        End If
    End Sub

    Public Sub PrintDialog(ByVal owner As Form, location As Point)
        Try
            Print()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    Private Sub Print()
        Dim lprcCursor As System.Windows.Forms.Cursor = Nothing
        Dim owner As Form = MyBase.FindForm()
        Try
            ' Prints every row with full appearance, with column widths fitted to the page.
            Using printdoc As Printing.PrintDocument = MyBase.GetPrintDocument(T4Grid.PrintDocRows.AllRows,
                                                T4Grid.PrintDocStyles.FullAppearance,
                                                T4Grid.PrintDocFitting.FitColumnWidths,
                                                    "")
            With printdoc.DefaultPageSettings
                .Landscape = True
                ' PageSettings margins are in hundredths of an inch, so 50 is half an inch on each
                ' side.
                .Margins.Top = 50
                .Margins.Bottom = 50
                .Margins.Left = 50
                .Margins.Right = 50
            End With
            ' A form is needed to own the dialog. A grid that is not on a form shows nothing.
            If printdoc IsNot Nothing AndAlso owner IsNot Nothing Then
                Using dlgPrint As New System.Windows.Forms.PrintDialog()
                lprcCursor = owner.Cursor
                ' The wait cursor is shown while the dialog is open. The cursor saved before it is
                ' put back in Finally, but only if it was captured.
                owner.Cursor = Cursors.WaitCursor
                dlgPrint.Document = printdoc
                If dlgPrint.ShowDialog(owner) = DialogResult.OK Then
                    printdoc.Print()
                End If
                End Using
            End If
            End Using
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        Finally
            If lprcCursor IsNot Nothing Then
                owner.Cursor = lprcCursor
            End If
        End Try
    End Sub

    Private mstrHeaderTip As String
    Private mstrColHeaderTip As String = ""
    Private mblnShowColumnHeaderTips As Boolean = False
    Public Property ShowColumnHeaderTips() As Boolean
        Get
            Return mblnShowColumnHeaderTips
        End Get
        Set(value As Boolean)
            mblnShowColumnHeaderTips = value
        End Set
    End Property

    Private Sub PerfGrid_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        Try
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The three Trace methods write column names, with direction or visibility, between start and
    ''' end markers to the trace listeners.
    ''' </summary>
    Public Sub TraceGroupedColumns()
        Trace.WriteLine("Grouped Columns Start:")
        For Each col In GroupedColumns()
            Trace.WriteLine(col.Name & " " & col.SortDirection.ToString)
        Next
        Trace.WriteLine("Grouped Columns End")
    End Sub

    Public Sub TraceColumns()
        Trace.WriteLine("All Columns Start:")
        For Each col In MyBase.Columns
            Trace.WriteLine(col.Name & " Visible " & col.Visible.ToString)
        Next
        Trace.WriteLine("All Columns End")
    End Sub

    Public Sub TraceSortedColumns()
        Trace.WriteLine("Sorted Columns Start:")
        For Each col In SortedGridColumns()
            Trace.WriteLine(col.Name & " " & col.SortDirection.ToString)
        Next
        Trace.WriteLine("Sorted Columns End")
    End Sub

    ''' <summary>
    ''' Syncs font size in both directions. A config that asks for a local font pushes its size into
    ''' the grid through SetFontSize's 2–20 clamp. Otherwise a local grid size is copied into the
    ''' config, truncated, so 12.7 is stored as 12.
    ''' </summary>
    Public Sub SetLocalFontCompatabilityHelper(config As Properties.Config.DisplayConfig)
        If config Is Nothing Then Exit Sub
        If config.LocalFont Then
            SetFontSize(config.FontSize)
        Else
            If IsLocalFont Then
                config.LocalFont = True
                config.FontSize = Int(GetFontSize)
            End If
        End If
    End Sub

End Class
