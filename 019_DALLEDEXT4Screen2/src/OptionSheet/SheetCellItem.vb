Namespace OptionSheet

    ''' <summary>
    ''' Base of the option sheet's cell items: a matrix cell of the sheet's grid at a row and column.
    ''' </summary>
    Friend MustInherit Class SheetCellItem
        Inherits T4Grid.Matrix.CellItem

        Private ReadOnly moGrid As T4Grid.T4Grid

        Public Sub New(ByVal grid As T4Grid.T4Grid, ByVal row As Integer, ByVal col As Integer)
            MyBase.New(row, col)
            moGrid = grid
        End Sub

        Public Sub New(ByVal grid As T4Grid.T4Grid, ByVal row As Integer, ByVal col As Integer, ByVal style As T4Grid.Style)
            MyBase.New(row, col, style)
            moGrid = grid
        End Sub

        ''' <summary>
        ''' Starts the cell's live updates while it is displayed. Cells without live data have
        ''' nothing to start.
        ''' </summary>
        Public Overridable Sub Start()
        End Sub

        ''' <summary>Stops the cell's live updates when it is no longer displayed.</summary>
        Public Overridable Sub [Stop]()
        End Sub

        ''' <summary>
        ''' Raises Updated, and the grid repaints the cell's row on its next update: the index is the
        ''' row's place in the grid's order (the sheet's view order), not the cell's Row.
        ''' </summary>
        Public Overrides Sub OnUpdated()
            MyBase.OnUpdated()
            Dim liRow As Integer = 0
            For Each loRow As T4Grid.GridRow In moGrid.Rows
                If loRow(Column) Is Me Then
                    moGrid.InvalidateCell(liRow, Column)
                    Exit For
                End If
                liRow += 1
            Next
        End Sub

        ''' <summary>The grid the cell belongs to.</summary>
        Public ReadOnly Property Grid As T4Grid.T4Grid
            Get
                Return moGrid
            End Get
        End Property
    End Class

    ''' <summary>
    ''' What lies under a point of the sheet: the cell's row and column, its rectangles, and the
    ''' strike, display, model output and call/put of the cell item there. Row and column are -1
    ''' when the point is over no cell item.
    ''' </summary>
    Friend Class SheetHitInfo
        Public ReadOnly Location As Point
        Public ReadOnly Row As Integer
        Public ReadOnly Column As Integer
        Public ReadOnly CellRect As Rectangle
        Public ReadOnly GridCellRect As Rectangle
        Public ReadOnly StrikeGroup As ContractExpiryStrike
        Public ReadOnly Display As modOptions.OptionSheetCellItemDisplayType
        Public ReadOnly ModelDisplay As OptionsMath.Util.ModelOutputType
        Public ReadOnly CallPut As OptionsMath.CallPutType

        Public Sub New(ByVal location As Point, ByVal row As Integer, ByVal column As Integer, ByVal cellrect As Rectangle, ByVal gridcellrect As Rectangle,
                       ByVal strikegroup As ContractExpiryStrike, ByVal display As modOptions.OptionSheetCellItemDisplayType,
                       ByVal modeldisplay As OptionsMath.Util.ModelOutputType, ByVal callput As OptionsMath.CallPutType)
            Me.Location = location
            Me.Row = row
            Me.Column = column
            Me.CellRect = cellrect
            Me.GridCellRect = gridcellrect
            Me.StrikeGroup = strikegroup
            Me.Display = display
            Me.ModelDisplay = modeldisplay
            Me.CallPut = callput
        End Sub
    End Class
End Namespace
