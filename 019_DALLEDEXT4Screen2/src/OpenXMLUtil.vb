' Exports a grid to a new .xlsx workbook through the Open XML SDK, and offers helpers that write
' and read single cells of such a worksheet. Each GridToExcel overload asks the user for a path
' and builds a workbook with one styles part and one worksheet. It appends column widths from
' GetColumns before SheetData, then hands the worksheet to controller objects that write a header
' row and each data row, passing a running row number through every call. GetColumnLetter and
' GetColumnIndex convert between column numbers and letters, and the insert and look-up helpers
' use them to address and order cells. Cell writers store text as an Integer, then a Double, and
' otherwise as text; readers return Nothing or False instead of creating missing rows or cells.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.StackedGrid

''' <summary>
''' Holds no state of its own; members work on their arguments and on the global report settings.
''' </summary>
Module OpenXMLUtil

#Region "Functions"

    ''' <summary>
    ''' Builds one Column element per visible grid column, numbered 1, 2, 3… in grid order, so
    ''' hidden grid columns leave no gap in the sheet. Width becomes (Width - 12) / 7 + 1 character
    ''' units with a floor of 5: a width of 75 gives 10, 40 gives exactly 5, and 20 would give about
    ''' 2.1, so it is raised to 5.
    ''' </summary>
    Friend Function GetColumns(poGrid As T4Grid.T4Grid) As Columns

        Dim loColumns As New Columns()

        Dim lnColCount As Integer = 1

        For Each poColumn In poGrid.Columns

            If (poColumn.Visible) Then

                Dim lnColWidth As Double = System.Math.Max(5, ((poColumn.Width - 12) / 7D) + 1)

                ' Min and Max are equal, so each element sets exactly one spreadsheet column;
                ' CustomWidth marks the width as explicitly set.
                loColumns.Append(New Column() With {.Min = lnColCount, .Max = lnColCount, .Width = CType(lnColWidth, DoubleValue), .CustomWidth = True})

                lnColCount = lnColCount + 1
            End If

        Next

        Return loColumns

    End Function

    ''' <summary>
    ''' Uses the same width rule as the T4Grid overload, but numbering runs across both column sets:
    ''' visible columns of set 0 take the first numbers and visible columns of set 1 follow. With 3
    ''' visible in set 0 and 2 in set 1, columns 1 to 3 and then 4 to 5 are written.
    ''' </summary>
    Friend Function GetColumns(poGrid As StackedPerfGrid) As Columns

        Dim loColumns As New Columns()

        Dim lnColCount As Integer = 1

        'Columns relate to the parent grid not the child grid

        For Each poColumn In poGrid.GetColumns(0)

            If (poColumn.Visible) Then

                Dim lnColWidth As Double = System.Math.Max(5, ((poColumn.Width - 12) / 7D) + 1)

                loColumns.Append(New Column() With {.Min = lnColCount, .Max = lnColCount, .Width = CType(lnColWidth, DoubleValue), .CustomWidth = True})

                lnColCount = lnColCount + 1

            End If

        Next

        ' lnColCount carries on from the first loop instead of restarting at 1, so the second
        ' set's columns follow the first set's without overlap.
        For Each poColumn In poGrid.GetColumns(1)

            If (poColumn.Visible) Then

                Dim lnColWidth As Double = System.Math.Max(5, ((poColumn.Width - 12) / 7D) + 1)

                loColumns.Append(New Column() With {.Min = lnColCount, .Max = lnColCount, .Width = CType(lnColWidth, DoubleValue), .CustomWidth = True})

                lnColCount = lnColCount + 1

            End If

        Next

        Return loColumns

    End Function

#End Region

#Region "Create and Populate Grid Exports"

    ''' <summary>
    ''' Exports a T4Grid to a file the user picks. Nothing happens, not even the cursor change,
    ''' unless the grid, the form and both titles are given. The order of steps matters: styles are
    ''' built first because the data controller takes the style controller, Columns is appended
    ''' before SheetData, and merges are added only after every row exists.
    ''' </summary>
    Public Sub GridToExcel(poGrid As T4Grid.T4Grid, poOwnerForm As Form, pstrFileTitle As String, pstrSheetTitle As String)

        Dim loCursor As Cursor = Nothing

        Try
            If (poGrid IsNot Nothing AndAlso poOwnerForm IsNot Nothing AndAlso Not String.IsNullOrEmpty(pstrFileTitle) AndAlso Not String.IsNullOrEmpty(pstrSheetTitle)) Then

                ' The cursor is captured only inside the guard, so Finally restores it only when
                ' this method changed it.
                loCursor = poOwnerForm.Cursor

                poOwnerForm.Cursor = Cursors.WaitCursor

                Dim loSaveFileDlg = New System.Windows.Forms.SaveFileDialog()
                loSaveFileDlg.Filter = "Microsoft Excel Files (*.xlxs)|*.xlsx"
                ' The suggested name is the file title followed by the day, short month name, year
                ' and a 24-hour time with no colons, which Windows file names cannot contain.
                loSaveFileDlg.FileName = String.Format("{0} {1:d MMM yyyy HHmmss}", pstrFileTitle, HighResolutionDateTime.Now)

                ' Cancelling the dialog writes no file and skips every later step; Finally still
                ' restores the cursor.
                If (loSaveFileDlg.ShowDialog(poOwnerForm) = Windows.Forms.DialogResult.OK) Then
                    If (loSaveFileDlg.FileName <> "") Then
                        ' Create a Document by supplying the filepath.
                        Using myDoc As SpreadsheetDocument = SpreadsheetDocument.Create(loSaveFileDlg.FileName, SpreadsheetDocumentType.Workbook)

                            ' The workbook part and its Workbook root must exist first, because
                            ' the styles and worksheet parts are added as its children.
                            Dim loWorkbookPart As WorkbookPart = myDoc.AddWorkbookPart()
                            loWorkbookPart.Workbook = New Workbook()

                            Dim lostylespart As WorkbookStylesPart = loWorkbookPart.AddNewPart(Of WorkbookStylesPart)
                            ' The style controller gets the grid and the ApplyStylesToExcelReports
                            ' setting. Its Stylesheet becomes the workbook's styles part, and the
                            ' same controller is passed on to GridDataController.
                            Dim stylevctrl As New StyleSheetController(poGrid, GlobalCore.Settings.ReportSettings.ApplyStylesToExcelReports)

                            lostylespart.Stylesheet = stylevctrl.Stylesheet

                            Dim loWorksheetPart As WorksheetPart = loWorkbookPart.AddNewPart(Of WorksheetPart)()
                            loWorksheetPart.Worksheet = New Worksheet()
                            ' The worksheet schema requires cols ahead of sheetData, so this
                            ' append must come before SheetData is added.
                            loWorksheetPart.Worksheet.Append(GetColumns(poGrid))

                            Dim loSheetData As SheetData = New SheetData()
                            loWorksheetPart.Worksheet.Append(loSheetData)

                            ' Both controllers are created only after SheetData is appended, so
                            ' the worksheet they receive already holds it; InsertCellInWorksheet,
                            ' for one, reaches SheetData through GetFirstChild and needs it
                            ' present.
                            Dim lomGroupVctrl As New GroupController(poGrid, loWorksheetPart.Worksheet)

                            Dim lomGridVctrl As New GridDataController(poGrid, loWorksheetPart.Worksheet, stylevctrl, GlobalCore.Settings.ReportSettings.ApplyStylesToExcelReports)

                            Dim loSheets As Sheets = loWorkbookPart.Workbook.AppendChild(Of Sheets)(New Sheets())
                            Dim loSheet As Sheet = New Sheet()
                            ' GetIdOfPart gives the relationship id that ties this sheet entry to
                            ' the worksheet part. SheetId 1 is the only sheet id this export uses.
                            loSheet.Id = loWorkbookPart.GetIdOfPart(loWorksheetPart)
                            loSheet.SheetId = 1
                            ' The title goes in unchanged, so it must already meet the
                            ' spreadsheet's sheet-name limits: at most 31 characters and none of :
                            ' \ / ? * [ ].
                            loSheet.Name = pstrSheetTitle

                            loSheets.Append(loSheet)

                            ' lnRow is a running row counter. Each Add call receives the current
                            ' value and returns the one the next call must use, so header, group
                            ' header and data rows follow one another without overlap.
                            Dim lnRow As Integer = 0

                            lnRow = lomGridVctrl.AddHeaderRow(lnRow)

                            ' Only visible rows are exported, and any group header rows for a row
                            ' are written before the row itself.
                            For Each loRow In poGrid.Rows.VisibleRows

                                lnRow = lomGroupVctrl.AddRowGroupHeaders(loRow, lnRow)

                                lnRow = lomGridVctrl.AddRow(loRow, lnRow)

                            Next

                            ' This runs once, after the loop, when every group header row has been
                            ' written.
                            lomGroupVctrl.AddRowGroupHeaderMerges()

                            ' save workbook
                            loWorkbookPart.Workbook.Save()
                            ' The package is disposed (written out) before Excel or Explorer
                            ' starts, so the file is whole and unlocked when it is opened.
                            myDoc.Dispose()

                            Try
                                If (GlobalCore.Settings.ReportSettings.AutoOpenExcelReport) Then
                                    ' The path is wrapped in quotes so that a path containing
                                    ' spaces arrives as a single argument. Otherwise Explorer.exe
                                    ' is given the folder that holds the file.
                                    Process.Start("Excel.exe", String.Concat("""", loSaveFileDlg.FileName, """"))
                                Else
                                    Process.Start("Explorer.exe", System.IO.Path.GetDirectoryName(loSaveFileDlg.FileName))
                                End If

                            Catch loException As Exception
                                ' A failed launch only goes to the trace: the saved file is kept
                                ' and the outer handler is not reached.
                                modTrace.TraceException(TraceLevel.Error, loException, "", "")
                            End Try

                        End Using 'doc
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any other failure, including one while the file is being written, is traced and not
            ' shown to the user.
            TraceException(TraceLevel.Error, ex, "", "")

        Finally
            If (loCursor IsNot Nothing) Then poOwnerForm.Cursor = loCursor
        End Try

    End Sub

    ''' <summary>
    ''' Exports a StackedPerfGrid with the same order of steps as the T4Grid overload, but with no
    ''' group headers or merges. Selected rows are exported, or every displayed row when none is
    ''' selected. Each unfiltered row is followed by its child rows when it is expanded.
    ''' </summary>
    Public Sub GridToExcel(poGrid As StackedPerfGrid, poOwnerForm As Form, pstrFileTitle As String, pstrSheetTitle As String)

        Dim loCursor As Cursor = Nothing

        Try

            If (poGrid IsNot Nothing AndAlso poOwnerForm IsNot Nothing AndAlso Not String.IsNullOrEmpty(pstrFileTitle) AndAlso Not String.IsNullOrEmpty(pstrSheetTitle)) Then

                loCursor = poOwnerForm.Cursor
                poOwnerForm.Cursor = Cursors.WaitCursor

                Dim loSaveFileDlg = New System.Windows.Forms.SaveFileDialog()
                loSaveFileDlg.Filter = "Microsoft Excel Files (*.xlxs)|*.xlsx"
                loSaveFileDlg.FileName = String.Format("{0} {1:d MMM yyyy HHmmss}", pstrFileTitle, HighResolutionDateTime.Now)

                If (loSaveFileDlg.ShowDialog(poOwnerForm) = Windows.Forms.DialogResult.OK) Then
                    If (loSaveFileDlg.FileName <> "") Then
                        ' Create a Document by supplying the filepath.
                        Using myDoc As SpreadsheetDocument = SpreadsheetDocument.Create(loSaveFileDlg.FileName, SpreadsheetDocumentType.Workbook)

                            Dim loWorkbookPart As WorkbookPart = myDoc.AddWorkbookPart()
                            loWorkbookPart.Workbook = New Workbook()

                            Dim lostylespart As WorkbookStylesPart = loWorkbookPart.AddNewPart(Of WorkbookStylesPart)
                            Dim stylevctrl As New StyleSheetController(poGrid, GlobalCore.Settings.ReportSettings.ApplyStylesToExcelReports)

                            lostylespart.Stylesheet = stylevctrl.Stylesheet

                            Dim loWorksheetPart As WorksheetPart = loWorkbookPart.AddNewPart(Of WorksheetPart)()
                            loWorksheetPart.Worksheet = New Worksheet()
                            loWorksheetPart.Worksheet.Append(GetColumns(poGrid))

                            Dim loSheetData As SheetData = New SheetData()
                            loWorksheetPart.Worksheet.Append(loSheetData)

                            Dim lomGridVctrl As New StackedGridDataController(poGrid, loWorksheetPart.Worksheet, stylevctrl)

                            Dim loSheets As Sheets = loWorkbookPart.Workbook.AppendChild(Of Sheets)(New Sheets())
                            Dim loSheet As Sheet = New Sheet()
                            loSheet.Id = loWorkbookPart.GetIdOfPart(loWorksheetPart)
                            loSheet.SheetId = 1
                            loSheet.Name = pstrSheetTitle

                            loSheets.Append(loSheet)

                            Dim lnRow As Integer = 0

                            lnRow = lomGridVctrl.AddHeaderRow(lnRow)

                            ' Selected rows take priority; an empty selection falls back to the
                            ' displayed rows, so the sheet is not left with only a header while
                            ' rows are shown.
                            Dim lcolRows As List(Of StackedGridViewRow) = poGrid.GetSelectedRows()

                            If (lcolRows.Count = 0) Then
                                lcolRows = poGrid.GetDisplayedRows()
                            End If

                            ' These counts of visible columns per set match the numbering
                            ' GetColumns used for the sheet's columns: set 0's columns come first,
                            ' then set 1's.
                            Dim lnLeftVisCols As Integer = 0
                            Dim lnRightVisCols As Integer = 0

                            For Each loColumn As StackedGridColumn In poGrid.GetColumns(0)
                                If (loColumn.Visible) Then
                                    lnLeftVisCols = lnLeftVisCols + 1
                                End If
                            Next

                            For Each loColumn As StackedGridColumn In poGrid.GetColumns(1)
                                If (loColumn.Visible) Then
                                    lnRightVisCols = lnRightVisCols + 1
                                End If
                            Next

                            If (Not lcolRows Is Nothing) Then
                                For Each loRow As StackedGridViewRow In lcolRows
                                    ' A filtered parent is skipped together with all its child
                                    ' rows; child rows themselves are not tested for filtering.
                                    If Not loRow.IsFiltered Then
                                        ' A parent row is written with level 0 and with 0 and the
                                        ' visible count of set 1 as its last two arguments. A
                                        ' child row gets level 1, the visible count of set 0, and
                                        ' 0. With 3 visible columns in set 0 and 4 in set 1,
                                        ' parents get (0, 4) and children get (3, 0).
                                        lnRow = lomGridVctrl.AddRow(loRow, 0, lnRow, 0, lnRightVisCols)
                                        ' Children of a collapsed row are left out.
                                        If (loRow.IsExpanded) Then
                                            For Each loChild In loRow.ChildRows
                                                lnRow = lomGridVctrl.AddRow(loChild, 1, lnRow, lnLeftVisCols, 0)
                                            Next
                                        End If
                                    End If
                                Next
                            End If

                            ' save workbook
                            loWorkbookPart.Workbook.Save()
                            myDoc.Dispose()

                            Try
                                If (GlobalCore.Settings.ReportSettings.AutoOpenExcelReport) Then
                                    Process.Start("Excel.exe", String.Concat("""", loSaveFileDlg.FileName, """"))
                                Else
                                    Process.Start("Explorer.exe", System.IO.Path.GetDirectoryName(loSaveFileDlg.FileName))
                                End If

                            Catch ex As Exception
                                TraceException(TraceLevel.Error, ex, "", "")
                            End Try

                        End Using 'doc
                    End If
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")

        Finally
            If (loCursor IsNot Nothing) Then poOwnerForm.Cursor = loCursor
        End Try

    End Sub

#End Region

#Region "Helper Functions"

    ''' <summary>
    ''' Keeps only the horizontal part of the alignment and centres it vertically: TopLeft and
    ''' BottomLeft give MiddleLeft, and BottomRight gives MiddleRight. Any value outside the six
    ''' listed, centred ones included, gives MiddleCenter.
    ''' </summary>
    Public Function GetSimpleColAlignment(col As T4Grid.GridColumn) As T4Grid.TextAlignment

        Select Case col.Style.TextAlignment
            Case TextAlignment.TopLeft, TextAlignment.MiddleLeft, TextAlignment.BottomLeft
                Return TextAlignment.MiddleLeft
            Case TextAlignment.TopRight, TextAlignment.MiddleRight, TextAlignment.BottomRight
                Return TextAlignment.MiddleRight
            Case Else
                Return TextAlignment.MiddleCenter
        End Select

    End Function

    ''' <summary>
    ''' Same mapping for stacked grid columns; change both overloads together.
    ''' </summary>
    Public Function GetSimpleColAlignment(col As T4Grid.StackedGrid.StackedGridColumn) As T4Grid.TextAlignment

        Select Case col.Style.TextAlignment
            Case TextAlignment.TopLeft, TextAlignment.MiddleLeft, TextAlignment.BottomLeft
                Return TextAlignment.MiddleLeft
            Case TextAlignment.TopRight, TextAlignment.MiddleRight, TextAlignment.BottomRight
                Return TextAlignment.MiddleRight
            Case Else
                Return TextAlignment.MiddleCenter
        End Select

    End Function

    ''' <summary>
    ''' Alpha comes first, which is the ARGB order that spreadsheet rgb colour attributes use.
    ''' </summary>
    Public Function GetColorHex(color As System.Drawing.Color) As String

        ' The hex string includes alpha and is zero-padded to 8 digits. For example, opaque red
        ' gives "FFFF0000" and transparent white "00FFFFFF".
        Dim lstrColor As String = color.ToArgb.ToString("X8")

        Return lstrColor

    End Function

    ''' <summary>
    ''' Turns a 1-based column number into letters in bijective base 26. Each step emits the letter
    ''' for (n - 1) Mod 26 and recurses on Int((n - 1) / 26). So 26 gives Z; 27 recurses on 1 and
    ''' gives AA; 28 gives AB. Zero or a negative number gives an empty string, which also ends the
    ''' recursion.
    ''' </summary>
    Public Function GetColumnLetter(colindex As Int32) As String

        If colindex < 1 Then Return ""
        Return GetColumnLetter(CInt(Int((colindex - 1) / 26))) + Chr(((colindex - 1) Mod 26) + 65)

    End Function

    ''' <summary>
    ''' Inverse of GetColumnLetter for uppercase letters. Each character, taken from the right, adds
    ''' Asc(c) - 64 to 26 times the value of the letters before it: A is 1, Z is 26, and AB is 1 *
    ''' 26 + 2 = 28. An empty name is 0, which ends the recursion. Only the letters A to Z give
    ''' column numbers.
    ''' </summary>
    Public Function GetColumnIndex(name As String) As Integer

        Dim colindex As Integer
        Dim c As String
        Dim n As String

        colindex = 1
        If name = "" Then
            colindex = 0
        Else
            'get right most character
            c = name(name.Length - 1)
            'remove right most character
            n = name.Substring(0, name.Length - 1)
            'recurse left through string and evaluate right most character
            colindex = GetColumnIndex(n) * 26 + Asc(c) - 65 + 1
        End If
        Return colindex

    End Function

#End Region

#Region "Cell"


    ''' <summary>
    ''' Returns a detached cell holding a value and type but no CellReference and belonging to no
    ''' row; InsertCellValueInWorksheet, by contrast, places the cell it fills.
    ''' </summary>
    Public Function CreateCellFromString(value As String) As Spreadsheet.Cell

        Dim lstrCurrencySymbol As String = System.Globalization.NumberFormatInfo.CurrentInfo.CurrencySymbol

        Dim lstrGroupSeparator As String = System.Globalization.NumberFormatInfo.CurrentInfo.CurrencyGroupSeparator

        Dim lstrValue As String = value

        ' The current culture's currency symbol and group separator are removed to read a number.
        ' For example, with "$" and ",", "$1,234" becomes the number 1234 and "1,234.50" becomes
        ' 1234.5. A value that is no number keeps them as text. The value must not be Nothing.
        lstrValue = lstrValue.Replace(lstrCurrencySymbol, "")

        lstrValue = lstrValue.Replace(lstrGroupSeparator, "")

        Dim lnIValue As Integer

        Dim lnDValue As Double

        Dim loValueType As CellValues = CellValues.String

        ' Integer is tried first. Values outside the Int32 range or with a fraction fall through
        ' to Double. Anything else stays a String cell. A number is read in the current culture,
        ' as the grid shows it, and written in the file's invariant form: "5250,5" shown with
        ' German settings is written 5250.5.
        If Integer.TryParse(lstrValue, lnIValue) Then

            lstrValue = lnIValue.ToString(System.Globalization.CultureInfo.InvariantCulture)

            loValueType = CellValues.Number

        ElseIf Double.TryParse(lstrValue, lnDValue) Then

            lstrValue = lnDValue.ToString(System.Globalization.CultureInfo.InvariantCulture)

            loValueType = CellValues.Number

        Else

            lstrValue = value

        End If

        Dim loCell As New Cell

        loCell.CellValue = New CellValue(lstrValue)

        ' A Number type makes the CellValue be read as a number; a String type keeps the original
        ' text, currency symbol included.
        loCell.DataType = New EnumValue(Of CellValues)(loValueType)

        Return loCell

    End Function

    ''' <summary>
    ''' Converts the column number to letters first; column 3 at row 7 looks up or creates C7.
    ''' </summary>
    Public Function InsertCellInWorksheet(rowIndex As Integer, colIndex As Integer, worksheetPart As WorksheetPart) As Cell

        Dim cellReference As String = GetColumnLetter(colIndex)

        Return InsertCellInWorksheet(rowIndex, cellReference, worksheetPart)

    End Function

    ''' <summary>
    ''' Finds or creates the cell at a column and row, and creates the row too when needed. An
    ''' existing cell is returned unchanged, so repeated calls for one position never add
    ''' duplicates. SheetData must already be in the worksheet, and a new cell carries only its
    ''' CellReference.
    ''' </summary>
    Public Function InsertCellInWorksheet(rowIndex As Integer, columnName As String, worksheetPart As WorksheetPart) As Cell

        ' If the worksheet does not contain a row with the specified row index, create it, otherwise try to find a cell with a matching reference within the row

        Dim loWorksheet As Worksheet = worksheetPart.Worksheet

        Dim loSheetData As SheetData = loWorksheet.GetFirstChild(Of SheetData)

        Dim lstrCellRef As String = columnName + rowIndex.ToString()

        Dim loRow As Row

        ' Rows are matched by their RowIndex value, not by their position in SheetData, so the
        ' rows present need not be contiguous.
        If (loSheetData.Elements(Of Row)().Where(Function(r) r.RowIndex.Value = rowIndex).Count() <> 0) Then

            loRow = loSheetData.Elements(Of Row)().Where(Function(r) r.RowIndex.Value = rowIndex).First()

        Else

            loRow = New Row() With {.RowIndex = CUInt(rowIndex)}

            ' A new row goes before the first row with a greater index, or at the end when there is
            ' none, so SheetData stays in ascending row order (as Excel needs) in whatever order
            ' rows are requested.
            loSheetData.InsertBefore(loRow, loSheetData.Elements(Of Row)().FirstOrDefault(Function(r) r.RowIndex.Value > rowIndex))

        End If

        If (loRow.Elements(Of Cell)().Where(Function(c) c.CellReference.Value = columnName + rowIndex.ToString()).Count() > 0) Then

            Return loRow.Elements(Of Cell)().Where(Function(c) c.CellReference.Value = lstrCellRef).First()

        Else

            ' Cells must be in sequential order according to CellReference. Determine where to insert the new cell.

            Dim refCell As Cell = Nothing

            For Each loCellItem In loRow.Elements(Of Cell)()

                ' GetColumnIndex gets whole references such as C5 here, not bare letters. Cells
                ' placed by this method all share this row's digits, so the results still rank the
                ' cells in column order, and the first cell ranking after the new one marks the
                ' insertion point.
                If (GetColumnIndex(loCellItem.CellReference.Value).CompareTo(GetColumnIndex(lstrCellRef)) > 0) Then

                    refCell = loCellItem

                    Exit For

                End If

            Next

            Dim newCell As New Cell

            newCell.CellReference = lstrCellRef

            ' When no cell ranks later, refCell stays Nothing and InsertBefore appends at the end
            ' of the row. With A5 and C5 present, B5 goes before C5 and D5 goes after it.
            loRow.InsertBefore(newCell, refCell)

            Return newCell

        End If

    End Function

    Public Function InsertCellValueInWorksheet(rowIndex As Integer, colIndex As Integer, worksheetPart As WorksheetPart, value As String) As Spreadsheet.Cell

        Dim cellReference As String = GetColumnLetter(colIndex)

        Return InsertCellValueInWorksheet(rowIndex, cellReference, worksheetPart, value)

    End Function

    ''' <summary>
    ''' Writes a value at a column and row, creating the row and cell when missing. Because
    ''' InsertCellInWorksheet reuses an existing cell, writing twice to B3 leaves one cell with the
    ''' second value and type.
    ''' </summary>
    Public Function InsertCellValueInWorksheet(rowIndex As Integer, columnName As String, worksheetPart As WorksheetPart, value As String) As Spreadsheet.Cell

        Dim lstrCurrencySymbol As String = System.Globalization.NumberFormatInfo.CurrentInfo.CurrencySymbol

        Dim lstrGroupSeparator As String = System.Globalization.NumberFormatInfo.CurrentInfo.CurrencyGroupSeparator

        Dim lstrValue As String = value

        ' Uses the same stripping, Integer-then-Double parsing and invariant number form as
        ' CreateCellFromString, and likewise keeps a value that is no number whole as text.
        lstrValue = lstrValue.Replace(lstrCurrencySymbol, "")

        lstrValue = lstrValue.Replace(lstrGroupSeparator, "")

        Dim lnIValue As Integer

        Dim lnDValue As Double

        Dim loValueType As CellValues = CellValues.String

        If Integer.TryParse(lstrValue, lnIValue) Then

            lstrValue = lnIValue.ToString(System.Globalization.CultureInfo.InvariantCulture)

            loValueType = CellValues.Number

        ElseIf Double.TryParse(lstrValue, lnDValue) Then

            lstrValue = lnDValue.ToString(System.Globalization.CultureInfo.InvariantCulture)

            loValueType = CellValues.Number

        Else

            lstrValue = value

        End If

        Dim loCell As Cell = InsertCellInWorksheet(rowIndex, columnName, worksheetPart)

        loCell.DataType = New EnumValue(Of CellValues)(loValueType)

        loCell.CellValue = New CellValue(lstrValue)

        Return loCell

    End Function

#End Region

#Region "Get Spreadsheet Cell"

    ''' <summary>
    ''' Look-up only: unlike InsertCellInWorksheet, a missing row or cell gives Nothing and the
    ''' sheet is not changed.
    ''' </summary>
    Public Function GetSpreadsheetCell(worksheetpart As WorksheetPart, rowIndex As Integer, colindex As Integer) As Cell

        Dim cellReference As String = GetColumnLetter(colindex)

        Return GetSpreadsheetCell(worksheetpart, rowIndex, cellReference)

    End Function

    Public Function GetSpreadsheetCell(worksheetpart As WorksheetPart, rowIndex As Integer, columnName As String) As Cell

        ' First, check that the specified row exists
        Dim lcolRows As IEnumerable(Of Row) = worksheetpart.Worksheet.GetFirstChild(Of SheetData)().Elements(Of Row)().Where(Function(r) r.RowIndex.Value = rowIndex)

        'If the specified row does not exist, then exit
        If (lcolRows.Count = 0) Then

            Return Nothing

        Else

            ' The reference is compared without regard to case, so asking for column ab at row 5
            ' finds a cell stored as AB5.
            Dim lcolCells As IEnumerable(Of Cell) = lcolRows.First.Elements(Of Cell)().Where(Function(c) String.Compare(c.CellReference.Value, columnName + CStr(rowIndex), True) = 0)

            If (lcolCells.Count = 0) Then

                Return Nothing

            Else

                Return lcolCells.First

            End If

        End If

    End Function

    ''' <summary>
    ''' The computed letters are written to the trace listeners before the look-up.
    ''' </summary>
    Public Function TryGetCellValue(worksheetpart As WorksheetPart, rowIndex As Integer, colIndex As Integer, ByRef value As String) As Boolean
        Dim columnName As String = GetColumnLetter(colIndex)
        Trace.WriteLine(columnName)
        Return TryGetCellValue(worksheetpart, rowIndex, columnName, value)
    End Function

    ''' <summary>
    ''' On success, value gets the cell's InnerText, which joins the text of all its child elements;
    ''' for cells built by this module, that is the CellValue text alone. A shared-string cell would
    ''' give its string-table index. A missing row or cell returns False and leaves value as the
    ''' caller passed it.
    ''' </summary>
    Public Function TryGetCellValue(worksheetpart As WorksheetPart, rowIndex As Integer, columnName As String, ByRef value As String) As Boolean

        Dim lbResult As Boolean

        Dim lbFound As Boolean = False

        Dim lstrResult As String = ""

        ' First, check that the specified row exists
        Dim lcolRows As IEnumerable(Of Row) = worksheetpart.Worksheet.GetFirstChild(Of SheetData)().Elements(Of Row)().Where(Function(r) r.RowIndex.Value.Equals(CUInt(rowIndex)))

        If (lcolRows.Count = 0) Then

            lbResult = False

        Else

            Dim lcolCells As IEnumerable(Of Cell) = lcolRows.First.Elements(Of Cell)().Where(Function(c) String.Compare(c.CellReference.Value, columnName + rowIndex.ToString(), True) = 0)

            If (lcolCells.Count = 0) Then
                lbResult = False
            Else

                Dim loCell As Cell = lcolCells.First

                If (loCell IsNot Nothing) Then
                    value = loCell.InnerText

                    lbResult = True

                Else

                End If

            End If

        End If

        Return lbResult

    End Function

    ''' <summary>
    ''' This succeeds only when the cell exists and its text parses as an Integer in the current
    ''' culture, so text such as 1.5 fails. A failed parse sets value to 0.
    ''' </summary>
    Public Function TryGetCellValue(worksheetpart As WorksheetPart, rowIndex As Integer, colIndex As Integer, ByRef value As Integer) As Boolean

        Dim lstrValue As String = ""

        Dim lbSuccess = TryGetCellValue(worksheetpart, rowIndex, colIndex, lstrValue)

        Return lbSuccess AndAlso Integer.TryParse(lstrValue, value)

    End Function

    ''' <summary>
    ''' The letters go to a number and back, so AB becomes 28 and then AB again, and they pass
    ''' through the trace line of the number overload.
    ''' </summary>
    Public Function TryGetCellValue(worksheetpart As WorksheetPart, rowIndex As Integer, colName As String, ByRef value As Integer) As Boolean

        Dim lstrValue As String = ""

        Dim lbSuccess = TryGetCellValue(worksheetpart, rowIndex, GetColumnIndex(colName), lstrValue)

        Return lbSuccess AndAlso Integer.TryParse(lstrValue, value)

    End Function

    ''' <summary>
    ''' The text is read with the current culture's decimal and group separators.
    ''' </summary>
    Public Function TryGetCellValue(worksheetpart As WorksheetPart, rowIndex As Integer, colIndex As Integer, ByRef value As Double) As Boolean

        Dim lstrValue As String = ""

        Dim lbSuccess = TryGetCellValue(worksheetpart, rowIndex, colIndex, lstrValue)

        Return lbSuccess AndAlso Double.TryParse(lstrValue, value)

    End Function

    Public Function TryGetCellValue(worksheetpart As WorksheetPart, rowIndex As Integer, colName As String, ByRef value As Double) As Boolean

        Dim lstrValue As String = ""

        Dim lbSuccess = TryGetCellValue(worksheetpart, rowIndex, GetColumnIndex(colName), lstrValue)

        Return lbSuccess AndAlso Double.TryParse(lstrValue, value)

    End Function

    ''' <summary>
    ''' Boolean.TryParse accepts only the words True or False, in any case and with surrounding
    ''' spaces, so a cell holding 1 or 0 returns False.
    ''' </summary>
    Public Function TryGetCellValue(worksheetpart As WorksheetPart, rowIndex As Integer, colIndex As Integer, ByRef value As Boolean) As Boolean

        Dim lstrValue As String = ""

        Dim lbSuccess = TryGetCellValue(worksheetpart, rowIndex, colIndex, lstrValue)

        Return lbSuccess AndAlso Boolean.TryParse(lstrValue, value)

    End Function

    Public Function TryGetCellValue(worksheetpart As WorksheetPart, rowIndex As Integer, colName As String, ByRef value As Boolean) As Boolean

        Dim lstrValue As String = ""

        Dim lbSuccess = TryGetCellValue(worksheetpart, rowIndex, GetColumnIndex(colName), lstrValue)

        Return lbSuccess AndAlso Boolean.TryParse(lstrValue, value)

    End Function

#End Region

End Module
