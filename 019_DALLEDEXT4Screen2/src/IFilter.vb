''' <summary>
''' A named filter bound to a column property; ColumnBelongs tests one item.
''' </summary>
Public Interface IFilter
    Property Name As String
    Property ColumnPropertyName As String
    Function ColumnBelongs(poItem As Object) As Boolean
End Interface
