' Pairs a grid column name with the direction it is sorted in.
Imports DALLEDEX.T4Grid

Friend Class ColumnSort
    Public Property ColumnName As String
    Public Property SortDirection As SortDirection
End Class
