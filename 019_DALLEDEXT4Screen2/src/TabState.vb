''' <summary>
''' Holds a tab's grouping state: the grouping flag, RowGroup definitions keyed by integer, and
''' column sorts. The sort list starts empty, and the group definitions start unset.
''' </summary>
Class TabState
    Public Property IsGrouped As Boolean
    Public Property GroupDefintions As Dictionary(Of Integer, RowGroup)
    Public Property ColumSorts As New List(Of ColumnSort)
End Class
