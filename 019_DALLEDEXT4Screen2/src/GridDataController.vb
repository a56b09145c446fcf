' Writes the visible columns of a grid into the worksheet's SheetData, one header row of captions
' and then one row per grid row. Cells hold each row's display values, styled through
' StyleSheetController. Both methods take the current row count and return it plus one, so the
' caller threads that counter through successive calls. Rows get no RowIndex, so their sheet
' position follows append order.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DALLEDEX.T4Grid

Public Class GridDataController
    Public ReadOnly FullTheme As Boolean
    Private moGrid As T4Grid.T4Grid
    Private moStyleSheetController As StyleSheetController
    Private moSheetData As SheetData
    Private moWorkSheet As Worksheet

    Public Sub New(ByVal poGrid As DALLEDEX.T4Grid.T4Grid, ByVal poWorksheet As Worksheet, ByVal poStyleSheetController As StyleSheetController, ByVal pblnFullTheme As Boolean)

        moGrid = poGrid
        moStyleSheetController = poStyleSheetController
        FullTheme = pblnFullTheme
        moWorkSheet = poWorksheet
        ' First throws if the worksheet has no SheetData child, so the worksheet must already
        ' contain one.
        moSheetData = moWorkSheet.Elements(Of SheetData)().First

    End Sub
    ''' <summary>
    ''' The argument r does not position the row; it is only returned incremented, so r = 1 gives
    ''' back 2.
    ''' </summary>
    Public Function AddHeaderRow(ByVal r As Integer) As Integer
        Dim rowNo As Integer = r
        Dim headerRow As Row = New Row()

        For Each oCol As DALLEDEX.T4Grid.GridColumn In moGrid.Columns
            If oCol.Visible Then
                Dim cell As New Cell
                cell.DataType = CellValues.String
                cell.CellValue = New CellValue(oCol.Caption)
                ' Style index 1 must already exist in the stylesheet's cell formats.
                cell.StyleIndex = 1
                headerRow.AppendChild(cell)
            End If

        Next
        moSheetData.AppendChild(headerRow)
        rowNo = rowNo + 1
        Return rowNo
    End Function
    Public Function AddRow(ByVal poGridRow As DALLEDEX.T4Grid.GridRow, ByVal r As Integer) As Integer
        Dim rowNo As Integer = r
        Dim row As Row = New Row()

        For Each oCol As DALLEDEX.T4Grid.GridColumn In moGrid.Columns
            If oCol.Visible Then
                Dim value = poGridRow.GetCellDisplayValue(oCol)
                Dim cell = OpenXMLUtil.CreateCellFromString(value)
                Dim style = poGridRow.GetCellDisplayStyle(oCol)
                Dim foreColor = style.ForeColor
                Dim backColor = style.BackColor
                Dim alignment = OpenXMLUtil.GetSimpleColAlignment(oCol)
                Dim stylerow = 0
                ' If no matching style is found, StyleIndex stays unset and the cell falls back to
                ' the default format 0.
                If moStyleSheetController.TryGetCellStyleIndex(foreColor, backColor, alignment, stylerow) Then
                    cell.StyleIndex = CUInt(stylerow)
                End If

                row.AppendChild(cell)
            End If

        Next
        moSheetData.AppendChild(row)
        rowNo = rowNo + 1

        Return rowNo
    End Function
End Class
