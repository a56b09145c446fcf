' Loads a trace log into a grid and lets the user filter it, search it, read the details of
' selected rows, translate FIX traffic and step to neighbouring files in the same folder.
' frmMain_Load reads the command line and calls LoadFile, which replaces moLog, rebuilds the
' columns for that log's type and starts the load. The Log raises OnLogItem for each item, which
' appends a row array ordered by GridCols, and then OnLogComplete, which hands the category list
' to the form's thread through BeginInvoke to fill the type drop-down and size the columns. Filter
' controls go through UpdateFilter, which copies their state into the shared filter fields that
' T4Grid1_CustomFilterRow then reads for every row.
Imports T4.LoggerAPI
Imports System.ComponentModel
Imports T4.MarketDef
Imports T4.Markets.CategoryDef
Imports T4.Utility
Imports System.IO
Imports DALLEDEX.T4Grid

Public Class frmMain
#Region "Private Members"
    Private Const CELL_PAD AS Integer = 20 ' Standard width padding (for time, sequence)
    Private Const CELL_PAD_ALT AS Integer = 5
    Private Const CELL_PADV AS Integer = 3  ' Vertical padding is slightly thinner than horisontal, also before scale makes the difference smaller.
    ''' <summary>
    ''' Holds the file path, the optional search text and the optional sequence to select. It is
    ''' read again after loading completes.
    ''' </summary>
    Dim moCommandLineArgs As CommandLineArgs
    ''' <summary>
    ''' Ensures that only the first completed load runs Find First and selects the command-line
    ''' sequence. OnLogCompleteImp clears it, so files opened with Prev or Next skip both.
    ''' </summary>
    Dim mbInitialLoad As Boolean = True
    ''' <summary>
    ''' WithEvents makes the Handles clauses follow whatever Log is assigned here, so the new Log
    ''' created in LoadFile gets the same handlers.
    ''' </summary>
    Dim WithEvents moLog As Log
    Private Delegate Sub UpdateStatusDelegate(plBytesRead As Long, piItems As Integer)
    ''' <summary>
    ''' Starts at tick 0, so the 100 ms test in moLog_OnLogItem passes for the first item and the
    ''' status shows at once.
    ''' </summary>
    Private mdLastUpdate As New DateTime(0)
    ''' <summary>
    ''' Keys are the texts of the checked type items. When it is empty, no row is hidden by
    ''' category.
    ''' </summary>
    Private moCategoryFilter As New Dictionary(Of String, String)
    Private moFIXTranslator As FixTranslator
    ''' <summary>
    ''' Holds the pieces of txtSearch2 split on '*', which T4Grid1_CustomFilterRow matches in order.
    ''' </summary>
    Private moSearchFilter As New List(Of String)
    ''' <summary>
    ''' Compared for exact equality with the Dir/Thread cell. An empty value turns this filter off.
    ''' </summary>
    Private msDirThreadFilter As String = ""
#End Region

#Region "Form"

    Public Sub New()
        InitializeComponent() 'This call is required by the Windows Form Designer.
        ' Mono sizes a tool strip text box to its text, so an empty one would get no width: the
        ' widths the designer gives them are kept as their minimum.
        txtThread.TextBox.MinimumSize = New Size(70, 0)
        txtSearch2.TextBox.MinimumSize = New Size(420, 0)
        SearchTextBox.TextBox.MinimumSize = New Size(280, 0)
    End Sub

    ''' <summary>
    ''' Column indices into each row's data array, not display order. They must match the order of
    ''' the array built in moLog_OnLogItem, because the row filter, the row style and the find
    ''' buttons read rows by them.
    ''' </summary>
    Private Class GridCols
        Public Const Time As Integer = 0
        Public Const DirThread As Integer = 1
        Public Const Category As Integer = 2
        Public Const Message As Integer = 3
        Public Const Sequence As Integer = 4
        ''' <summary>
        ''' No column is added for this index. The LogItem stored here is reached only by indexing
        ''' the row.
        ''' </summary>
        Public Const UserData As Integer = 5
        Public Const Length As Integer = 6
        Public Const SocketConnect As Integer = 7
        Public Const Duration As Integer = 8
        Public Const SyncController As Integer = 9
        Public Const TimeDiff As Integer = 10
        Public Const Compressed As Integer = 11
    End Class


    ''' <summary>
    ''' Rebuilds the rows and columns for the current moLog, so moLog must already be assigned. The
    ''' Dir/Thread and Type/Category headers, the Category width and the visibility of Comp. depend
    ''' on moLog.Type. Columns are added in display order, which differs from the GridCols data
    ''' order.
    ''' </summary>
    Private Sub InitializeGrid()

        T4Grid1.BestFitMaxRows = 250
        DALLEDEX.T4Grid.Scroll.ThemeScrollControl.DefaultScrollbarStyle.ActiveWidth = 18
        DALLEDEX.T4Grid.Scroll.ThemeScrollControl.DefaultScrollbarStyle.GhostWidth = 15
        DALLEDEX.T4Grid.Scroll.ThemeScrollControl.DefaultScrollbarStyle.ThumbGhostAlpha = 220

        ' Set up the grid columns
        T4Grid1.DefaultRowHeight = T4Grid1.Font.Height + 6
        T4Grid1.DefaultGridStyles.Row.BackColor = Color.White
        T4Grid1.Rows.Clear()
        ' A file opened with Prev or Next builds the columns again.
        T4Grid1.ClearColumns()
        T4Grid1.SelectionMode = SelectionMode.SingleRow
        T4Grid1.FocusMode = FocusMode.Row
        T4Grid1.AllowUserSorting = False
        T4Grid1.AsyncMode = AsyncMode.None

        With T4Grid1.AddColumn("Time", "Time")
            .DataIndex = GridCols.Time
            .Width = 165
            .FormatType = FormatType.DateTime
            ' Seven fractional digits show the full tick resolution of a DateTime.
            .FormatString = "{0:dd MMM yyyy HH:mm:ss.fffffff}"
            ' Each column sets AllMargins to CELL_PADV first and then its right and left margins,
            ' giving CELL_PAD (20) on the right and 5 on the left.
            .Style.AllMargins = CELL_PADV
            .Style.MarginRight = CELL_PAD
            .Style.MarginLeft = 5
        End With
        With T4Grid1.AddColumn("Sequence", "Seq")
            .DataIndex = GridCols.Sequence
            .FormatType = FormatType.Float
            .Width = 34
            .Visible = True
            .Style.AllMargins = CELL_PADV
            .Style.MarginRight = CELL_PAD
            .Style.MarginLeft = 5
        End With
        ' Connection logs label the DirThread data "Dir" and all other types label it "Thread".
        ' Both read the same data index.
        If moLog.Type = Log.FileType.Connection Then
            With T4Grid1.AddColumn("DirThread", "Dir")
                .DataIndex = GridCols.DirThread
                .Width = 44
                .Style.AllMargins = CELL_PADV
                .Style.MarginRight = CELL_PAD
                .Style.MarginLeft = 5
            End With
        Else
            With T4Grid1.AddColumn("DirThread", "Thread")
                .DataIndex = GridCols.DirThread
                .Width = 44
                .Style.AllMargins = CELL_PADV
                .Style.MarginRight = CELL_PAD
                .Style.MarginLeft = 5
            End With
        End If
        If moLog.Type = Log.FileType.Connection Then
            With T4Grid1.AddColumn("Category", "Type")
                .DataIndex = GridCols.Category
                .Width = 154
                .Style.AllMargins = CELL_PADV
                .Style.MarginRight = CELL_PAD
                .Style.MarginLeft = 5
            End With
        Else
            With T4Grid1.AddColumn("Category", "Category")
                .DataIndex = GridCols.Category
                .Width = 100
                .Style.AllMargins = CELL_PADV
                .Style.MarginRight = CELL_PAD
                .Style.MarginLeft = 5
            End With
        End If
        With T4Grid1.AddColumn("Message", "Message")
            .DataIndex = GridCols.Message
            .Width = 400
            ' With no width cap and a Stretch of 1, Message is the column that takes up the spare
            ' width.
            .MaxWidth = Integer.MaxValue
            .Style.WordWrap = False
            .Style.TextAlignment = TextAlignment.MiddleLeft
            .Stretch = 1
            .Style.AllMargins = CELL_PADV
            .Style.MarginRight = CELL_PAD
            .Style.MarginLeft = 5
        End With
        With T4Grid1.AddColumn("Length", "Len.")
            .DataIndex = GridCols.Length
            .FormatType = FormatType.Float
            .Width = 68
            ' Shows group separators with no decimals: 1234567 shows as 1,234,567 and 0 shows as
            ' 0.
            .FormatString = "{0:#,###,##0}"
            .Style.AllMargins = CELL_PADV
            .Style.MarginRight = CELL_PAD
            .Style.MarginLeft = 5
        End With
        With T4Grid1.AddColumn("Compressed", "Comp.")
            .DataIndex = GridCols.Compressed
            .FormatType = FormatType.Float
            .FormatString = "{0:#,###,##0}"
            .Width = 68
            ' The compressed length is shown only for connection logs.
            .Visible = moLog.Type = Log.FileType.Connection
            .Style.AllMargins = CELL_PADV
            .Style.MarginRight = CELL_PAD
            .Style.MarginLeft = 5
        End With
        ' This column and the three that follow are hidden, but their values are still read by
        ' T4Grid1_CustomFilterRow.
        With T4Grid1.AddColumn("SocketConnect", "SocketConnect")
            .DataIndex = GridCols.SocketConnect
            .Width = 68
            .Visible = False
            .Style.AllMargins = CELL_PADV
            .Style.MarginRight = CELL_PAD
            .Style.MarginLeft = 5
        End With
        With T4Grid1.AddColumn("Duration", "Duration")
            .DataIndex = GridCols.Duration
            .Width = 68
            .Visible = False
            .Style.AllMargins = CELL_PADV
            .Style.MarginRight = CELL_PAD
            .Style.MarginLeft = 5
        End With
        With T4Grid1.AddColumn("SyncController", "SyncController")
            .DataIndex = GridCols.SyncController
            .Width = 68
            .Visible = False
            .Style.AllMargins = CELL_PADV
            .Style.MarginRight = CELL_PAD
            .Style.MarginLeft = 5
        End With
        With T4Grid1.AddColumn("TimeDiff", "TimeDiff")
            .DataIndex = GridCols.TimeDiff
            .Width = 68
            .FormatType = FormatType.Float
            ' TimeDiff holds the milliseconds since the previous row, shown to one decimal place.
            .FormatString = "{0:#,###,##0.0}"
            .Visible = False
            .Style.AllMargins = CELL_PADV
            .Style.MarginRight = CELL_PAD
            .Style.MarginLeft = 5
        End With

        ' User sorting is off, so these two calls set the row order for every load.
        T4Grid1.SortColumn(T4Grid1.Columns("Sequence"), SortDirection.Ascending, False)
        T4Grid1.SortColumn(T4Grid1.Columns("Time"), SortDirection.Ascending, True)

    End Sub

    ''' <summary>
    ''' Parses the command line first. A failure there ends the application before any later step
    ''' can read the arguments. Later errors are shown in a message box.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load


        Try
            ' Read in any arguments passed to the application
            moCommandLineArgs = New CommandLineArgs(Environment.GetCommandLineArgs)
        Catch ex As Exception
            MsgBox("Program started with invalid arguments.", MsgBoxStyle.Exclamation)
            ' Exit Sub is required because moCommandLineArgs is Nothing here, and the code below
            ' reads it.
            Application.Exit()
            Exit Sub
        End Try

        Try

            ' OnLogCompleteImp resets this cursor.
            Cursor = Cursors.AppStarting

            'Create an empty menu item so the items show up when the drop down is first shown.
            cboType.DropDownItems.Add("")
            cboType.Text = ""
            Try
                ' The translator is given the form and the grid. If its schema fails to load, the
                ' Finally block still opens the log without it.
                moFIXTranslator = New FixTranslator(Me, T4Grid1)
            Catch ex As Exception
                If moFIXTranslator IsNot Nothing Then moFIXTranslator.Clear()
                MsgBox(String.Format("Error loading T4 FIX API message Schema: {0}", ex.ToString), MsgBoxStyle.Exclamation)
            Finally

                ' Look for the filename
                If File.Exists(moCommandLineArgs.FilePath) Then
                    LoadFile(moCommandLineArgs.FilePath)
                Else
                    MsgBox("File Not Found: [" & moCommandLineArgs.FilePath & "]", MsgBoxStyle.Exclamation)
                    ' After Exit is called, the rest of this block still runs.
                    Application.Exit()
                End If
                T4Grid1.Focus()

                ' Setting the text raises TextChanged; the rows come in later, so the first
                ' load's completion runs Find First again.
                If Not String.IsNullOrEmpty(moCommandLineArgs.SearchText) Then
                    SearchTextBox.Text = moCommandLineArgs.SearchText
                    ToolStrip2.Visible = True
                End If


            End Try
        Catch ex As Exception
            MsgBox(String.Format("Error loading file: [{0}], {1}", moCommandLineArgs.FilePath, ex), MsgBoxStyle.Exclamation)
        End Try


    End Sub


    ''' <summary>
    ''' Time of the last row added, used for the TimeDiff column. LoadFile resets it to tick 0, so
    ''' the first row of each file gets a difference of 0.
    ''' </summary>
    Private mdLastLogItemTime As DateTime
    ''' <summary>
    ''' Can run off the form's thread, so both pieces of work are posted with BeginInvoke in this
    ''' order. The categories are copied into a new list first, so the posted work reads a list that
    ''' is not shared with the Log.
    ''' </summary>
    Private Sub moLog_OnLogComplete(plBytesRead As Long, piItems As Integer) Handles moLog.OnLogComplete
        BeginInvoke(New UpdateStatusDelegate(AddressOf UpdateStatus), plBytesRead, piItems)

        Dim oTypeCategories As New List(Of String)
        For Each oCat As String In moLog.TypeCategorys
            oTypeCategories.Add(oCat)
        Next
        BeginInvoke(Sub() OnLogCompleteImp(oTypeCategories))

    End Sub


    ''' <summary>
    ''' Runs on the form's thread. It re-enables the Prev and Next buttons that LoadFile disabled
    ''' and commits the rows before fitting the column widths, so the widths are measured from the
    ''' loaded data.
    ''' </summary>
    Private Sub OnLogCompleteImp(poTypeCategories As List(Of String))
        cmdPrevFile.Enabled = True
        cmdNextFile.Enabled = True
        Cursor = Cursors.Default

        ' Load the categories (this way is the easiest way to dynamically set the width as well)
        Me.PopulateCombo(cboType, poTypeCategories)
        Cursor = Cursors.Default

        T4Grid1.CommitChanges()

        T4Grid1.BestFitAllColumns()

        If mbInitialLoad Then
            mbInitialLoad = False
            ' Rows exist by now, so the search text set in frmMain_Load can find a match.
            FindFirstButton_Click(FindFirstButton, EventArgs.Empty)
            If moCommandLineArgs.SelectItemSequence.HasValue Then
                For Each oRow As GridRow In T4Grid1.Rows
                    ' Equals on the boxed cell compares the type as well as the value, so the
                    ' argument must have the same numeric type as LogItem.Sequence to match.
                    If oRow(GridCols.Sequence).Equals(moCommandLineArgs.SelectItemSequence.Value) Then
                        T4Grid1.SelectRows(New GridRow() {oRow})
                        T4Grid1.ScrollToRow(oRow, ScrollToRowMethod.AllwaysAtTop)
                        ' The details pane is filled directly from the new selection.
                        rtfDetails.Text = GetSelectedItems()
                        Exit For
                    End If
                Next
            End If
        End If


    End Sub


    ''' <summary>
    ''' Only items with non-blank XML become rows. Skipped items do not move mdLastLogItemTime, so
    ''' TimeDiff is measured from the last row that was shown.
    ''' </summary>
    Private Sub moLog_OnLogItem(poLogItem As LogItem, plBytesRead As Long, piItems As Integer) Handles moLog.OnLogItem


        If Not String.IsNullOrWhiteSpace(poLogItem.XML) Then


            Dim llTimeDiff As Double = 0
            ' Example: a previous row at 10:00:00.000 and this item at 10:00:00.250 give 250.0.
            ' The first item of a file has no earlier time and keeps 0.
            If mdLastLogItemTime.Ticks > 0 Then llTimeDiff = poLogItem.Time.Subtract(mdLastLogItemTime).TotalMilliseconds

            ' Element order must follow GridCols. UserData carries the LogItem itself, so export,
            ' copy and find can get back to the full item.
            Dim ao As Object() = New Object() {poLogItem.Time, poLogItem.DirThread, poLogItem.TypeCategory,
                                                poLogItem.XML, poLogItem.Sequence, poLogItem, poLogItem.Length, poLogItem.SocketConnect, poLogItem.Duration, poLogItem.SyncController, llTimeDiff, poLogItem.CompressedLength}
            mdLastLogItemTime = poLogItem.Time

            T4Grid1.AddRow(ao)

            ' Add the row
            If plBytesRead >= 0 Then

                ' Execute UI update
                ' Prior go 5.1.0 we would update every 100 items during intital file load, 
                ' but now the InvokeBlocked is taking a long time to execute and should be scanned and async processeed.
                If piItems Mod 1000 = 0 OrElse mdLastUpdate.AddMilliseconds(100) < DALLEDEX.TraceListener.HighResolutionDateTime.Now Then
                    BeginInvoke(New UpdateStatusDelegate(AddressOf UpdateStatus), plBytesRead, piItems)
                    mdLastUpdate = DALLEDEX.TraceListener.HighResolutionDateTime.Now
                End If

            End If

        End If


    End Sub

    ''' <summary>
    ''' Example: 12345 items and 2,048,000 bytes show as "12,345 Lines, 2,000kb". The moLog check
    ''' skips updates that arrive after the form has closed and set moLog to Nothing.
    ''' </summary>
    Private Sub UpdateStatus(plBytesRead As Long, piItems As Integer)
        Try
            If moLog IsNot Nothing Then
                lblStatus.Text = String.Format("{0:#,###,##0} Lines, {1:#,###,##0}kb", piItems, plBytesRead / 1024)
            End If
        Catch ex As Exception
            Trace.WriteLine("UpdateStatus Error: " & ex.ToString, "Error")
        End Try
    End Sub


    ''' <remarks>For all treatment on combos, the drop down menu is used instaed of the more windows7 control a la Excel.
    ''' This was easier to code but didn't look as professional. I will try to improve it with the Excel way later.</remarks>
    Private Sub PopulateCombo(poCombo As ToolStripDropDownButton, poCol As ICollection)

        Try
            If Not moLog.Failed Then
                ' Add the items
                Dim oItems As New List(Of ToolStripMenuItem)
                For Each oItem As String In poCol
                    If oItem <> "Performance" Then
                        If Not poCombo.DropDownItems.ContainsKey(oItem) Then
                            Dim oTSMI As New ToolStripMenuItem(oItem)
                            oTSMI.Name = oItem
                            oItems.Add(oTSMI)
                        Else
                            oItems.Add(DirectCast(poCombo.DropDownItems(oItem), ToolStripMenuItem))
                        End If
                    End If
                Next

                ' The list is built first and swapped in afterwards, so the kept items keep their
                ' checks.
                poCombo.DropDownItems.Clear()
                poCombo.DropDownItems.AddRange(oItems.ToArray)
            End If
        Catch ex As Exception
            ' dummy
        End Try
    End Sub


#End Region

#Region "Filter Logic"


    ''' <summary>
    ''' Copies the state of the controls into the filter fields, then asks the grid to filter again.
    ''' The fields must be set before SetRowFilter, because the row filter handler reads them.
    ''' </summary>
    Private Sub UpdateFilter()
        moCategoryFilter.Clear()
        For Each oItem As ToolStripMenuItem In cboType.DropDown.Items
            If oItem.Checked Then
                moCategoryFilter.Add(oItem.Text, oItem.Text)
            End If
        Next
        msDirThreadFilter = txtThread.Text
        moSearchFilter.Clear()
        If Not String.IsNullOrWhiteSpace(txtSearch2.Text) Then
            ' Example: "new*fill" becomes the terms "new" and "fill", which the row filter looks
            ' for in that order.
            moSearchFilter.AddRange(txtSearch2.Text.Split("*"c))
        End If

        T4Grid1.SetRowFilter(Nothing)

    End Sub

    Private Sub txtThread_KeyDown(sender As Object, e As KeyEventArgs) Handles txtThread.KeyDown
        If e.KeyCode = Keys.Enter Then
            UpdateFilter()
        End If
    End Sub

    ''' <summary>
    ''' The blank item unchecks every type, and that empties the category filter. Any other item
    ''' toggles its own check. The button text shows the last item clicked.
    ''' </summary>
    Private Sub cboType_DropDownItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles cboType.DropDownItemClicked
        ' DropDownItemClicked is raised automatically when you make
        ' a selection from the DropDown. You can put your processing
        ' for the selection here.
        cboType.Text = e.ClickedItem.Text
        Dim oItem As ToolStripMenuItem = CType(e.ClickedItem, ToolStripMenuItem)
        If oItem.Text = "" Then
            For Each oSubItem As ToolStripMenuItem In cboType.DropDownItems
                oSubItem.Checked = False
            Next
        Else
            oItem.Checked = Not oItem.Checked
        End If
        Me.UpdateFilter()
    End Sub

    ''' <summary>
    ''' When the button is checked, its label reads "Exclude" and the row filter hides rows that
    ''' contain a term. When it is unchecked, the label reads "Include" and only rows that hold
    ''' every term in order stay.
    ''' </summary>
    Private Sub cmdSearch2_Click(sender As Object, e As EventArgs) Handles cmdSearch2.Click
        If cmdSearch2.Checked Then
            cmdSearch2.Text = "Exclude"
        Else
            cmdSearch2.Text = "Include"
        End If
        UpdateFilter()
    End Sub

    Private Sub frmMain_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown

        ' Implement ctrl-F
        If e.Control AndAlso e.KeyCode = Keys.F Then
            ' Toggles the find bar and focuses its text box when the bar is shown.
            ToolStrip2.Visible = Not ToolStrip2.Visible
            ' Mono does not lay the container out again when its bottom panel grows or shrinks.
            ToolStripContainer1.PerformLayout()
            If ToolStrip2.Visible Then SearchTextBox.Focus()
        End If

    End Sub

    ''' <summary>
    ''' Moves one row per wheel event whatever the size of Delta. A Delta of zero counts as
    ''' scrolling down.
    ''' </summary>
    Private Sub MouseWheelHandler(sender As Object, e As MouseEventArgs)
        If e.Delta > 0 Then
            T4Grid1.ScrollUpRow()
        Else
            T4Grid1.ScrollDownRow()
        End If
    End Sub


    Private Sub ToolStrip1_MouseWheel(sender As Object, e As MouseEventArgs) Handles ToolStrip1.MouseWheel
        MouseWheelHandler(sender, e)
    End Sub

    Private Sub rtfDetails_MouseWheel(sender As Object, e As MouseEventArgs) Handles rtfDetails.MouseWheel
        MouseWheelHandler(sender, e)
    End Sub


    Private Sub frmMain_MouseWheel(sender As Object, e As MouseEventArgs) Handles Me.MouseWheel
        MouseWheelHandler(sender, e)
    End Sub

    Private Sub cmdCopy2_Click(sender As Object, e As EventArgs) Handles cmdCopy2.Click
        Try
            ' Passing True keeps the text on the clipboard after the application exits.
            Clipboard.SetDataObject(GetSelectedItems, True)
        Catch ex As Exception
            Trace.WriteLine("cmdCopy_Click Error: " & ex.ToString, "Error")
        End Try
    End Sub

    Private Sub cmdExport_Click(sender As Object, e As EventArgs) Handles cmdExport.Click
        Try
            Dim aoGridRows() As GridRow = T4Grid1.SelectedRows
            ' Each row's UserData cell holds its LogItem, so the export works on the full items
            ' and not on the displayed text.
            Dim aoLogItems As List(Of LogItem) = (From oRow As GridRow In aoGridRows Select DirectCast(oRow(GridCols.UserData), LogItem)).ToList
            moLog.ExportLogItems(aoLogItems)
        Catch ex As Exception
            MsgBox(String.Format("Error exporting log items: {0}", ex.Message), MsgBoxStyle.Exclamation)
        End Try
    End Sub
    Private Function GetSelectedItems() As String
        Dim bld As String = ""

        For Each oRow As GridRow In T4Grid1.SelectedRows
            Dim oLogItem As LogItem = DirectCast(oRow(GridCols.UserData), LogItem)

            If oLogItem.XML.StartsWith("/*") Then
                bld &= oLogItem.XML & vbNewLine
            ElseIf oLogItem.XML.StartsWith("<") Then
                bld &= String.Format("{0:dd MMM yyyy HH:mm:ss.fffffff} - {1} - {2}:{4}{3}{4}", oLogItem.Time, oLogItem.DirThread, oLogItem.TypeCategory, DALLEDEX.XMLUtil.FormatXML(oLogItem.XML), vbNewLine)
            Else
                bld &= String.Format("{0:dd MMM yyyy HH:mm:ss.fffffff} - {1} - {2}:{4}{3}{4}", oLogItem.Time, oLogItem.DirThread, oLogItem.TypeCategory, oLogItem.XML, vbNewLine)
            End If

            If Not String.IsNullOrWhiteSpace(oLogItem.FIX) Then bld &= oLogItem.FIX & vbNewLine

        Next
        Return bld
    End Function
#End Region

    Private Sub frmMain_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If moLog IsNot Nothing Then
            ' Setting moLog to Nothing makes any status update still queued do nothing.
            moLog.Dispose()
            moLog = Nothing
        End If
    End Sub

#Region "Grid stuff"

    Private Sub T4Grid1_CustomFormatCellDisplayText(sender As Object, e As CustomFormatTextEventArgs) Handles T4Grid1.CustomFormatCellDisplayText
        ' Only the displayed text is capped at 10000 characters. A 25000-character message shows
        ' its first 10000, while the details pane and copy still use the full LogItem.
        e.FormattedValue = e.FormattedValue.Substring(0, Math.Min(10000, e.FormattedValue.Length))
    End Sub
    Private Sub T4Grid1_CustomRowStyle(sender As Object, e As CustomRowStyleEventArgs) Handles T4Grid1.CustomRowStyle
        ' warning and higher colouring
        Select Case e.Row(GridCols.Category).ToString.ToUpper
            Case "ERROR", "SQLERROR"
                e.Style.BackColor = Color.DarkSalmon
            Case "WARNING", "SQLWARNING"
                e.Style.BackColor = Color.Khaki
            Case "EMAIL", "SUPPORT", "TXTMSG"
                e.Style.BackColor = Color.Orange
            Case "<LOG ERROR>"
                e.Style.BackColor = Color.DarkRed
                e.Style.ForeColor = Color.White
        End Select
    End Sub
    ''' <summary>
    ''' Sets Filtered to True to hide a row, and the first test that hides it returns. The
    ''' socket-connect, duration and sync-controller rows hold a value of 0 or more in their column
    ''' and stay hidden until their checkbox is checked. Rows with negative values there pass.
    ''' </summary>
    Private Sub T4Grid1_CustomFilterRow(sender As Object, e As CustomFilterEventArgs) Handles T4Grid1.CustomFilterRow
        If Not chkSocketConnect.Checked AndAlso Convert.ToInt32(e.Row(GridCols.SocketConnect)) >= 0 Then
            e.Filtered = True
            Return
        End If
        If Not chkDuration.Checked AndAlso Convert.ToInt32(e.Row(GridCols.Duration)) >= 0 Then
            e.Filtered = True
            Return
        End If
        If Not chkSyncController.Checked AndAlso Convert.ToInt32(e.Row(GridCols.SyncController)) >= 0 Then
            e.Filtered = True
            Return
        End If
        If Not chkPerformance.Checked AndAlso Convert.ToString(e.Row(GridCols.Category)) = "Performance" Then
            e.Filtered = True
            Return
        End If
        ' Case-sensitive exact match on the Dir/Thread text.
        If Not msDirThreadFilter = "" AndAlso Not e.Row(GridCols.DirThread).ToString() = msDirThreadFilter Then
            e.Filtered = True
            Return
        End If

        If moCategoryFilter.Count > 0 AndAlso Not moCategoryFilter.ContainsKey(e.Row(GridCols.Category).ToString) Then
            e.Filtered = True
            Return
        End If

        ' Text search filter
        If moSearchFilter.Count > 0 Then
            Dim liPosition As Integer = -1
            For Each lsText As String In moSearchFilter
                liPosition = e.Row(GridCols.Message).ToString.IndexOf(lsText, liPosition + 1, StringComparison.InvariantCultureIgnoreCase)

                If Me.cmdSearch2.Checked Then
                    ' Include
                    If liPosition >= 0 Then
                        e.Filtered = True
                        Return
                    End If
                Else
                    ' Exclude
                    If liPosition < 0 Then
                        e.Filtered = True
                        Return
                    End If
                End If

            Next
        End If
        e.Filtered = False

    End Sub

    Private Sub T4Grid1_SelectionChanged(sender As Object, e As EventArgs) Handles T4Grid1.SelectionChanged
        ' Details follow the selection, so every Find button calls this method directly after it
        ' selects rows.
        rtfDetails.Text = GetSelectedItems()
    End Sub

    Private Sub txtSearch2_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSearch2.KeyDown
        If e.KeyCode = Keys.Enter Then
            UpdateFilter()
        End If
    End Sub

    Private Sub SearchTextBox_TextChanged(sender As Object, e As EventArgs) Handles SearchTextBox.TextChanged
        Try
            ' Each keystroke searches again from the top of the visible rows.
            FindFirstButton_Click(FindFirstButton, EventArgs.Empty)
        Catch ex As ArgumentException
            ' Incomplete pattern while typing; wait for more text.
        End Try
    End Sub

    Private Sub chkDuration_Click(sender As Object, e As EventArgs) Handles chkDuration.Click
        UpdateFilter()
    End Sub

    Private Sub chkSyncController_Click(sender As Object, e As EventArgs) Handles chkSyncController.Click
        UpdateFilter()
    End Sub

    Private Sub chkPerformance_Click(sender As Object, e As EventArgs) Handles chkPerformance.Click
        UpdateFilter()
    End Sub

    Private Sub chkSocketConnect_Click(sender As Object, e As EventArgs) Handles chkSocketConnect.Click
        UpdateFilter()
    End Sub


    Private Sub ClearButton_Click(sender As Object, e As EventArgs) Handles ClearButton.Click
        SearchTextBox.Text = String.Empty
    End Sub

    ''' <summary>
    ''' The text is wrapped in '*' so that Like matches it anywhere in the message. Characters such
    ''' as ?, # and [ keep their Like meaning. Only visible rows are searched, so filtered rows are
    ''' never found.
    ''' </summary>
    Private Sub FindFirstButton_Click(sender As Object, e As EventArgs) Handles FindFirstButton.Click
        If Not String.IsNullOrEmpty(SearchTextBox.Text) Then
            Dim lsSearchText = String.Format("*{0}*", SearchTextBox.Text)
            For Each oRow As GridRow In T4Grid1.Rows.VisibleRows
                If oRow(GridCols.Message).ToString Like lsSearchText Then
                    T4Grid1.SelectRows(New GridRow() {oRow})
                    T4Grid1.ScrollToRow(oRow, ScrollToRowMethod.AllwaysAtTop)
                    Exit For
                End If
            Next
            Me.T4Grid1_SelectionChanged(T4Grid1, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Starts after the last selected row, located by comparing LogItems with CompareTo. With no
    ''' selection, it behaves as Find First. If the start row is filtered out or no later row
    ''' matches, the selection stays as it is.
    ''' </summary>
    Private Sub FindNextButton_Click(sender As Object, e As EventArgs) Handles FindNextButton.Click
        If Not String.IsNullOrEmpty(SearchTextBox.Text) Then
            Dim lsSearchText = String.Format("*{0}*", SearchTextBox.Text)
            Dim StartRow As GridRow = Nothing
            For Each oRow As GridRow In T4Grid1.SelectedRows
                StartRow = oRow
            Next
            If StartRow Is Nothing Then
                FindFirstButton_Click(FindFirstButton, EventArgs.Empty)
                Exit Sub
            End If
            Dim lbFound As Boolean = False
            For Each oRow As GridRow In T4Grid1.Rows.VisibleRows
                If lbFound AndAlso oRow(GridCols.Message).ToString Like lsSearchText Then
                    T4Grid1.SelectRows(New GridRow() {oRow})
                    T4Grid1.ScrollToRow(oRow, ScrollToRowMethod.AllwaysAtTop)
                    Exit For
                End If
                If DirectCast(oRow(GridCols.UserData), LogItem).CompareTo(DirectCast(StartRow(GridCols.UserData), LogItem)) = 0 Then
                    lbFound = True
                End If
            Next
            Me.T4Grid1_SelectionChanged(T4Grid1, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' The same as Find Next, but walking the visible rows from the end, so the match returned is
    ''' the nearest one above the start row.
    ''' </summary>
    Private Sub FindPrevButton_Click(sender As Object, e As EventArgs) Handles FindPrevButton.Click
        If Not String.IsNullOrEmpty(SearchTextBox.Text) Then
            Dim lsSearchText = String.Format("*{0}*", SearchTextBox.Text)
            Dim StartRow As GridRow = Nothing
            For Each oRow As GridRow In T4Grid1.SelectedRows
                StartRow = oRow
            Next
            If StartRow Is Nothing Then
                FindFirstButton_Click(FindFirstButton, EventArgs.Empty)
                Exit Sub
            End If
            Dim lbFound As Boolean = False
            Dim oRows As VisibleRowCollection = T4Grid1.Rows.VisibleRows
            For i As Integer = oRows.Count - 1 To 0 Step -1
                Dim oRow As GridRow = oRows(i)
                If lbFound AndAlso oRow(GridCols.Message).ToString Like lsSearchText Then
                    T4Grid1.SelectRows(New GridRow() {oRow})
                    T4Grid1.ScrollToRow(oRow, ScrollToRowMethod.AllwaysAtTop)
                    Exit For
                End If
                If DirectCast(oRow(GridCols.UserData), LogItem).CompareTo(DirectCast(StartRow(GridCols.UserData), LogItem)) = 0 Then
                    lbFound = True
                End If
            Next
            Me.T4Grid1_SelectionChanged(T4Grid1, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Walks the visible rows backwards and selects the first match it meets, which is the last
    ''' match in the grid.
    ''' </summary>
    Private Sub FindLastButton_Click(sender As Object, e As EventArgs) Handles FindLastButton.Click
        If Not String.IsNullOrEmpty(SearchTextBox.Text) Then
            Dim lsSearchText = String.Format("*{0}*", SearchTextBox.Text)
            Dim oRows As VisibleRowCollection = T4Grid1.Rows.VisibleRows
            For i As Integer = oRows.Count - 1 To 0 Step -1
                Dim oRow As GridRow = oRows(i)
                If oRow(GridCols.Message).ToString Like lsSearchText Then
                    T4Grid1.SelectRows(New GridRow() {oRow})
                    T4Grid1.ScrollToRow(oRow, ScrollToRowMethod.AllwaysAtTop)
                    Exit For
                End If
            Next
            Me.T4Grid1_SelectionChanged(T4Grid1, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Selects every visible match and scrolls to the first one. With no match, the selection is
    ''' left unchanged.
    ''' </summary>
    Private Sub HighlightAllButton_Click(sender As Object, e As EventArgs) Handles HighlightAllButton.Click
        If Not String.IsNullOrEmpty(SearchTextBox.Text) Then
            Dim lsSearchText = String.Format("*{0}*", SearchTextBox.Text)
            Dim aoSearchRows As New List(Of GridRow)
            For Each oRow As GridRow In T4Grid1.Rows.VisibleRows
                If oRow(GridCols.Message).ToString Like lsSearchText Then
                    aoSearchRows.Add(oRow)
                End If

            Next
            If aoSearchRows.Count > 0 Then
                T4Grid1.SelectRows(aoSearchRows.ToArray)
                T4Grid1.ScrollToRow(aoSearchRows(0), ScrollToRowMethod.TopOrBottom)
            End If
            Me.T4Grid1_SelectionChanged(T4Grid1, EventArgs.Empty)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Brings the first selected row back into view after the filter or sort changes.
    ''' </summary>
    Private Sub T4Grid1_FilterSortChanged(sender As Object, e As EventArgs) Handles T4Grid1.FilterSortChanged
        Dim aoRow() As GridRow = T4Grid1.SelectedRows
        If aoRow.Length > 0 Then
            T4Grid1.ScrollToRow(aoRow(0), ScrollToRowMethod.[Default])
        End If
    End Sub

#Region "FIX"


    Private Sub T4Grid1_KeyDown(sender As Object, e As KeyEventArgs) Handles T4Grid1.KeyDown
        ' copy translated fix message to clipboard allowing for paste into the jira, email, chat and sticky notes.
        If e.Modifiers = Keys.Control AndAlso moLog.Type = Log.FileType.Connection Then
            Try
                Select Case e.KeyCode
                    Case Keys.D, Keys.X
                        moFIXTranslator.ClearDialogs()
                    Case Keys.C ' Translate
                        moFIXTranslator.TranslateFIXMessages(False, lblStatus.Text)
                    Case Keys.Q ' cQopy to Clipboard
                        moFIXTranslator.ClipboardCopyAllActiveDialogs()
                    Case Keys.T
                        moFIXTranslator.TranslateFIXMessages(True, lblStatus.Text)
                        moFIXTranslator.RelocateTranslatedDialogs(False, False)
                    Case Keys.A ' select All rows
                        moFIXTranslator.SelectAllRows()
                    Case Keys.W ' tile Windows all
                        moFIXTranslator.RelocateTranslatedDialogs(False, True)
                    Case Keys.J ' tile window(s) Just selected
                        moFIXTranslator.RelocateTranslatedDialogs(True, True)
                    Case Keys.Z ' Zero the dialogs or offset to mouse position.
                        moFIXTranslator.RelocateTranslatedDialogs(False, False)
                    Case Keys.I
                        moFIXTranslator.BuildMarketDataBooks(True, Nothing)
                        moFIXTranslator.RelocateTranslatedDialogs(False, False)
                    Case Else
                End Select
            Catch ex As Exception
                'dummy
            End Try
        End If
    End Sub
    Private Sub T4Grid1_MouseUp(sender As Object, e As MouseEventArgs) Handles T4Grid1.MouseUp
        ' copy translated fix message to clipboard allowing for paste into the jira, email, chat and sticky notes.
        ' open in window or tab replaced by ctrl-t or T
        If T4Grid1.InClientArea(e.Location) AndAlso e.Button = MouseButtons.Right Then

            If moLog.Type = Log.FileType.Connection Then
                Try

                    ' Shift builds market data books. Otherwise the messages are translated, and
                    ' Ctrl stacks the dialogs while no modifier relocates them.
                    If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                        moFIXTranslator.BuildMarketDataBooks(True, Nothing)
                        moFIXTranslator.RelocateTranslatedDialogs(False, False)
                    Else
                        moFIXTranslator.TranslateFIXMessages(True, lblStatus.Text)
                        If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
                            moFIXTranslator.StackTranslatedDialogs()
                        Else
                            moFIXTranslator.RelocateTranslatedDialogs(False, False)
                        End If
                    End If

                Catch ex As Exception
                    'dummy
                End Try
            ElseIf moLog.Type = Log.FileType.XMLTrace Then
                Dim oSelected As GridRow = T4Grid1.FocusedRow
                If oSelected IsNot Nothing AndAlso Convert.ToString(oSelected(GridCols.Category)).IndexOf("TradeSniper") <> -1 Then
                    DisplayStrategyImportSchema(oSelected(GridCols.Message).ToString)
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Saves the XML that starts at the "&lt;xml&gt;&lt;SpreadGroup" marker and runs to the end of
    ''' the message as a file in the local application data folder, then opens it with the shell. If
    ''' the marker is missing, nothing happens.
    ''' </summary>
    Private Sub DisplayStrategyImportSchema(psMessage As String)
        If Not String.IsNullOrWhiteSpace(psMessage) Then
            Dim liImportPos As Integer = psMessage.IndexOf("<xml><SpreadGroup")
            If liImportPos <> -1 Then

                ' Get the file
                Dim lsXML As String = psMessage.Substring(liImportPos).Trim

                Dim lsTempPath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\TraceVendor\TradeSniper"
                Try
                    Dim oRawXML As New Xml.XmlDocument
                    ' The XML is parsed before anything is written, so invalid XML shows an error
                    ' and no file is created.
                    oRawXML.LoadXml(lsXML)
                    Dim oDI As New DirectoryInfo(lsTempPath)
                    If oDI Is Nothing Or Not oDI.Exists Then
                        oDI.Create()
                    End If
                    Dim lsFilename As String = "StrategiesImportSchema"
                    ' Text before the import, less the character just ahead of it. With the marker
                    ' at position 0, the header is empty.
                    Dim lsHeader As String = psMessage.Substring(0, Math.Max(0, liImportPos - 1))
                    If Not String.IsNullOrWhiteSpace(lsHeader) Then
                        ' The header is split on '-' and its first five pieces are joined without
                        ' a separator. A header of exactly "aaaaaaaa-bbbb-cccc-dddd-eeeeeeeeeeee"
                        ' becomes a 32-digit GUID, while trailing text after the last group makes
                        ' TryParse fail and drops the GUID from the name.
                        Dim laHeader() As String = lsHeader.Split("-")
                        If laHeader.Length > 4 Then
                            Dim loGuid As Guid
                            If Guid.TryParse(String.Join(Nothing, laHeader, 0, 5).Trim, loGuid) Then
                                lsFilename &= "." & loGuid.ToString.ToUpper
                            End If
                        End If
                    End If

                    Dim lsFullFileName As String = lsTempPath & "\TraceViewer." & lsFilename & ".xml"


                    ' A file with the same name is overwritten, so repeated exports of one
                    ' strategy reuse a single file.
                    oRawXML.Save(lsFullFileName)

                    ' Open in an app
                    Dim oProcess As New Process
                    oProcess.StartInfo.FileName = lsFullFileName
                    ' Shell execution opens the .xml file with whatever application the system
                    ' associates with it.
                    oProcess.StartInfo.UseShellExecute = True
                    oProcess.Start()

                Catch ex As Exception
                    MsgBox(String.Format("Error exporting strategy import schema: {0}", ex.Message), MsgBoxStyle.Exclamation)
                End Try


            End If
        End If

    End Sub

    Private Sub T4Grid1_DragEnter(sender As Object, e As DragEventArgs) Handles T4Grid1.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' Accepts only file drops. The dropped paths are passed to the FIX translator as an
            ' alternate dictionary and are not opened as logs.
            e.Effect = DragDropEffects.All
        End If
    End Sub

    Private Sub T4Grid1_DragDrop(sender As Object, e As DragEventArgs) Handles T4Grid1.DragDrop
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Cursor = Cursors.WaitCursor
            Try
                Dim files() As String = DirectCast(e.Data.GetData(DataFormats.FileDrop), String())
                moFIXTranslator.LoadAlternateExternalDictionary(files, lblStatus.Text)
            Catch
                'dummy
            End Try
            Cursor = Cursors.Default
        End If
    End Sub

#End Region

#Region "Next and Prev File button"
    Private Sub cmdPrevFile_Click(sender As Object, e As EventArgs) Handles cmdPrevFile.Click
        ' Steps to the next older file. An empty result means there is no neighbour.
        Dim lsNextFile As String = GetNextFile(-1)
        If Not String.IsNullOrEmpty(lsNextFile) Then
            LoadFile(lsNextFile)
        Else
            MsgBox("No more files to load.", MsgBoxStyle.Exclamation, "No File")
        End If
    End Sub

    Private Sub cmdNextFile_Click(sender As Object, e As EventArgs) Handles cmdNextFile.Click
        Dim lsNextFile As String = GetNextFile(1)
        If Not String.IsNullOrEmpty(lsNextFile) Then
            LoadFile(lsNextFile)
        Else
            MsgBox("No more files to load.", MsgBoxStyle.Exclamation, "No File")
        End If
    End Sub

    ''' <summary>
    ''' Returns the file with the same extension that sits piIndex places away from the current one,
    ''' ordered by last write time, or "" when there is none. Example: files written at times t1, t2
    ''' and t3 with the current one at t2 give t3 for +1 and t1 for -1. At t3, +1 gives "".
    ''' </summary>
    Private Function GetNextFile(piIndex As Integer) As String
        ' Splitting on both the backslash and the platform separator finds the file name on either
        ' kind of path.
        Dim lasFilenameParts() As String = moLog.PathFile.Split("\"c, IO.Path.DirectorySeparatorChar)
        Dim lsFilename As String = lasFilenameParts(lasFilenameParts.GetUpperBound(0))
        Dim lsFilePath As String = moLog.PathFile.Replace(lsFilename, "")

        Dim lasExtension() As String = lsFilename.Split(CChar("."))
        Dim lsExtension As String = lasExtension(lasExtension.GetUpperBound(0))

        Dim laFiles() As String = Directory.GetFiles(lsFilePath, "*." & lsExtension)
        ' write to a sorted list based on time
        Dim loFIles As New SortedList
        For Each lsFile As String In laFiles
            Dim loFI As New FileInfo(lsFile)
            Dim loTime As DateTime = loFI.LastWriteTime
            ' Files with the same write time are moved forward one tick each, so every key is
            ' unique and no file is lost.
            While loFIles.ContainsKey(loTime)
                loTime = loTime.AddTicks(1)
            End While
            loFIles.Add(loTime, lsFile)
        Next

        For liCount As Integer = 0 To loFIles.Count - 1
            ' The path from GetFiles must equal PathFile exactly, including case and separators.
            ' If it does not, no neighbour is found.
            If CStr(loFIles.GetByIndex(liCount)) = moLog.PathFile Then
                If liCount + piIndex >= 0 AndAlso liCount + piIndex < loFIles.Count Then
                    Return CStr(loFIles.GetByIndex(liCount + piIndex))
                Else
                    Exit For
                End If
            End If
        Next

        Return ""

    End Function

#End Region

    ''' <summary>
    ''' The order matters. The new Log must be assigned before InitializeGrid, which reads its type,
    ''' and Load comes last because it starts raising item events. Prev and Next stay disabled until
    ''' OnLogCompleteImp re-enables them.
    ''' </summary>
    Private Sub LoadFile(psFile As String)

        Cursor = Cursors.WaitCursor
        Text = psFile & " - T4 Trace Viewer"
        lblStatus.Text = "Loading..."

        ' Disable file buttons
        cmdPrevFile.Enabled = False
        cmdNextFile.Enabled = False

        If moLog IsNot Nothing Then moLog.Dispose()
        moLog = New Log(psFile)
        mdLastLogItemTime = New DateTime(0)
        InitializeGrid()

        Select Case moLog.Type
            Case Log.FileType.IncomingOrders, Log.FileType.OutgoingOrders, Log.FileType.AccountStatistics
                ' InputBox returns an empty string for both a blank entry and Cancel, and the
                ' prompt treats that as all markets.
                moLog.SetMarketIDFilter(InputBox("Please enter a comma delimited list of MarketID's to filter on, or blank for all:", "Filter Markets", ""))
            Case Else

        End Select
        moLog.Load()

    End Sub

    ''' <summary>
    ''' The clipboard and drag-and-drop used by this form require a single-threaded apartment.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New frmMain())
    End Sub
End Class
