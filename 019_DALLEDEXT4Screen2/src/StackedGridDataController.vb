' Writes a stacked performance grid into an Open XML worksheet as rows of cells. A header row
' takes the captions of the visible level-0 and level-1 columns. Each data row holds one grid view
' row at a chosen level, with optional empty padding cells on either side. Rows are appended in
' call order, and each method returns the caller's counter plus one only when it writes a row.
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.StackedGrid
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml

Public Class StackedGridDataController
    Dim moGrid As StackedPerfGrid
    Dim moStyleSheetController As StyleSheetController
    Dim moSheetData As SheetData
    Dim moWorkSheet As Worksheet

    ''' <summary>
    ''' First() throws if the worksheet holds no SheetData element, so the worksheet must already
    ''' contain one.
    ''' </summary>
    Public Sub New(poGrid As StackedPerfGrid, poWorksheet As Worksheet, poStyleSheetController As StyleSheetController)
        moGrid = poGrid
        moStyleSheetController = poStyleSheetController
        moWorkSheet = poWorksheet
        moSheetData = moWorkSheet.Elements(Of SheetData)().First()
    End Sub

    Public Function AddHeaderRow(r As Int32) As Int32
        AddHeaderRow = r
        Dim oRow As New Row

        For Each oStackedGridColumn In moGrid.GetColumns(0)
            If oStackedGridColumn.Visible Then
                Dim oCell As New Cell
                oCell.DataType = CellValues.String
                oCell.CellValue = New CellValue(oStackedGridColumn.Caption)
                oCell.StyleIndex = 1
                oRow.AppendChild(oCell)
            End If
        Next

        ' Level-1 captions follow level-0 captions in the same row, so one header spans both
        ' levels.
        For Each oStackedGridColumn In moGrid.GetColumns(1)
            If oStackedGridColumn.Visible Then
                Dim oCell As New Cell
                oCell.DataType = CellValues.String
                oCell.CellValue = New CellValue(oStackedGridColumn.Caption)
                oCell.StyleIndex = 1
                oRow.AppendChild(oCell)
            End If
        Next

        moSheetData.AppendChild(oRow)
        AddHeaderRow += 1
    End Function

    ''' <summary>
    ''' Returns r + 1 when a row is written, else r unchanged; for example, r = 5 on a filtered row
    ''' returns 5.
    ''' </summary>
    Public Function AddRow(poViewRow As StackedGridViewRow, piLevel As Int32, r As Int32, piLeadingEmptyCells As Int32, piTrailingEmptyCells As Int32) As Int32
        AddRow = r
        If poViewRow.IsFiltered = False Then
            Dim oRow As New Row

            ' Padding cells carry only StyleIndex 3 and no value; a count of zero or less adds
            ' none.
            For t = 0 To piLeadingEmptyCells - 1
                oRow.AppendChild(New Cell With {.StyleIndex = 3})
            Next

            For Each oColumn In moGrid.GetColumns(piLevel)
                If oColumn.Visible Then
                    Dim sValue = poViewRow.GetFormattedCellText(oColumn)
                    Dim oCell = OpenXMLUtil.CreateCellFromString(sValue)
                    Dim oStyle = poViewRow.GetCellStyle(oColumn)
                    Dim oBackColor = oStyle.BackColor
                    Dim oForeColor = oStyle.ForeColor
                    Dim eAlign = OpenXMLUtil.GetSimpleColAlignment(oColumn)
                    Dim iStyleIndex = 0

                    ' If no matching style index is found, no StyleIndex is assigned here and the
                    ' cell keeps what CreateCellFromString gave it.
                    If moStyleSheetController.TryGetCellStyleIndex(oForeColor, oBackColor, eAlign, iStyleIndex) Then
                        oCell.StyleIndex = CUInt(iStyleIndex)
                    End If

                    oRow.AppendChild(oCell)
                End If
            Next

            For z = 0 To piTrailingEmptyCells - 1
                oRow.AppendChild(New Cell With {.StyleIndex = 3})
            Next

            moSheetData.AppendChild(oRow)
            AddRow += 1
        End If
    End Function
End Class
