Imports DALLEDEX.T4Grid

Namespace OptionSheet
    ''' <summary>
    ''' The sheet's cells are matrix cell items (BuildSheet): the grid asks each for its style, its text and
    ''' its painting.
    ''' </summary>
    Partial Friend Class OptionSheetGridController

        Private Shared Function CellAt(ByVal poRow As GridRow, ByVal poColumn As GridColumn) As Global.DALLEDEX.T4Grid.Matrix.CellItem
            If poRow Is Nothing OrElse poColumn Is Nothing Then Return Nothing
            Return TryCast(poRow(poColumn.DataIndex), Global.DALLEDEX.T4Grid.Matrix.CellItem)
        End Function

        Private Sub moGrid_CustomCellStyle(ByVal sender As Object, ByVal e As CustomCellStyleEventArgs) Handles moGrid.CustomCellStyle
            Dim loItem = CellAt(e.Row, e.Column)
            If loItem IsNot Nothing Then loItem.OnCustomizeDisplayStyle(moGrid, e)
        End Sub

        Private Sub moGrid_CustomFormatCellDisplayText(ByVal sender As Object, ByVal e As CustomFormatTextEventArgs) Handles moGrid.CustomFormatCellDisplayText
            Dim loItem = CellAt(e.Row, e.Column)
            If loItem IsNot Nothing Then loItem.OnCustomizeDisplayText(moGrid, e)
        End Sub

        Private Sub moGrid_CustomDrawGridCell(ByVal sender As Object, ByVal e As CustomDrawGridCellEventArgs) Handles moGrid.CustomDrawGridCell
            Dim loItem = CellAt(e.Row, e.Column)
            If loItem IsNot Nothing Then loItem.OnCustomPaint(moGrid, e)
        End Sub

    End Class
End Namespace
