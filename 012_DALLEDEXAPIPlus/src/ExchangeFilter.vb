' Filters exchange rows with a case-insensitive substring match of the trimmed search text against
' each exchange's description.
Imports DALLEDEX.T4Grid

Public Class ExchangeFilter
    Implements IRowFilter

    Dim mstrSearch As String = ""

    Public Sub New(search As String)
        ' search must not be Nothing, because ToLower is called on it; normalising it once here
        ' means each row check only has to lowercase the description.
        mstrSearch = search.ToLower.Trim
    End Sub


    Public Function IsFiltered(row As GridRow) As Boolean Implements IRowFilter.IsFiltered
        Dim filtered As Boolean = False
        Dim re As ExchangeRowData = TryCast(row.RowData, ExchangeRowData)

        ' Rows that hold any other kind of data are never filtered, and a blank search lets every
        ' exchange row through.
        If re IsNot Nothing Then
            filtered = True
            If String.IsNullOrWhiteSpace(mstrSearch) Then
                filtered = False
            ElseIf re.Exchange.Description.ToLower.Contains(mstrSearch) Then
                filtered = False
            End If
        End If

        Return filtered

    End Function
End Class
