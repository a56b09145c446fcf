' Emits group header rows before a data row whenever a grouped column's value differs from the
' previous row's, and collects a merge range for each header so it spans the visible columns.
' Grouped columns are walked in column order, each matched by position to an entry in
' listLastGroupValues. Once one level changes, every deeper grouped level also gets a header row
' for that data row. AddRowGroupHeaderMerges must run after the last AddRowGroupHeaders call,
' because only then are all collected ranges written to the worksheet.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DALLEDEX.T4Grid


Public Class GroupController
    Private moGrid As T4Grid.T4Grid
    ''' <summary>
    ''' Last seen value per grouping level, indexed by the order of grouped columns, kept across
    ''' calls.
    ''' </summary>
    Private listLastGroupValues As New List(Of Object)
    ''' <summary>
    ''' Merge references built up across all calls and written once by AddRowGroupHeaderMerges.
    ''' </summary>
    Private moMergeCells As New List(Of String)
    Private moWorkSheet As Worksheet
    Private moSheetData As SheetData

    Public Sub New(ByVal poGrid As DALLEDEX.T4Grid.T4Grid, ByVal poWorksheet As Worksheet)

        moGrid = poGrid
        moWorkSheet = poWorksheet
        moSheetData = moWorkSheet.Elements(Of SheetData)().First
    End Sub

    Public Function AddRowGroupHeaders(ByVal poGridRow As DALLEDEX.T4Grid.GridRow, ByVal r As Integer) As Integer
        Dim rowNo As Integer = r
        Dim listLastGroupValuesIndex As Integer = 0
        ' Not reset per column, so a change at an outer level forces headers for all inner levels
        ' too.
        Dim blnHasChangedGroupValue As Boolean = False
        Dim TotalGroupLevels As Integer = 0
        For Each oCol As T4Grid.GridColumn In moGrid.Columns
            If oCol.IsGrouped Then
                Dim newGroupValue = poGridRow.RowData(oCol.DataIndex)
                Dim LastRowGroupValue As Object = Nothing
                ' A missing entry for this level, as on the first data row, counts as a change and
                ' stores the value.
                If listLastGroupValues.Count > 0 AndAlso listLastGroupValuesIndex <= listLastGroupValues.Count - 1 Then
                    LastRowGroupValue = listLastGroupValues(listLastGroupValuesIndex)
                    If newGroupValue.Equals(LastRowGroupValue) Then
                        'Keine neue Gruppe nichts tun
                    Else
                        listLastGroupValues(listLastGroupValuesIndex) = newGroupValue
                        blnHasChangedGroupValue = True
                    End If
                Else
                    listLastGroupValues.Add(newGroupValue)
                    blnHasChangedGroupValue = True
                End If

                If blnHasChangedGroupValue Then

                    Dim headerRow As Row = New Row()
                    Dim rowText As String = moGrid.GetGroupRowHeaderText(oCol, poGridRow)

                    Dim colCount As Integer = 0
                    For Each oColHeader As GridColumn In moGrid.Columns
                        If oColHeader.Visible Then
                            Dim cell As New Cell
                            cell.DataType = CellValues.String
                            cell.StyleIndex = 2 'Gruppenheadersyle
                            ' Only the first visible cell gets the text; clearing rowText leaves
                            ' the rest empty, and a blank text leaves every cell empty.
                            If Not String.IsNullOrWhiteSpace(rowText) Then
                                cell.CellValue = New CellValue(rowText)
                                rowText = ""

                            End If
                            headerRow.Append(cell)
                            colCount = colCount + 1
                        End If
                    Next

                    moSheetData.Append(headerRow)
                    rowNo = rowNo + 1
                    ' The reference uses the incremented count, so r must equal the rows already
                    ' written: r = 3 gives a header in row 4 and a range from A4 to column
                    ' GetColumnLetter(colCount) in row 4. Visible columns are assumed to start at
                    ' column A.
                    Dim MergeExp = "A" + rowNo.ToString() + ":" + OpenXMLUtil.GetColumnLetter(colCount) + rowNo.ToString
                    moMergeCells.Add(MergeExp)

                End If

                ' The index advances only for grouped columns, keeping it aligned with
                ' listLastGroupValues.
                listLastGroupValuesIndex = listLastGroupValuesIndex + 1
            End If

        Next

        Return rowNo

    End Function
    Public Sub AddRowGroupHeaderMerges()
        Dim bHasMerges As Boolean = moMergeCells.Count > 0
        ' No MergeCells element is added when no group headers were written.
        If bHasMerges Then
            Dim newMerges = New MergeCells()
            For Each cellref As String In moMergeCells
                newMerges.Append(New MergeCell() With {
                    .Reference = New StringValue(cellref)
                })
            Next
            ' SpreadsheetML expects mergeCells after sheetData, hence placing it directly behind
            ' SheetData.
            moWorkSheet.InsertAfter(newMerges, moSheetData)
        End If
    End Sub
End Class
