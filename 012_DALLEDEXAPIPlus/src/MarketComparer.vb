Public Class MarketComparer
    Implements IComparer(Of Market)
    Implements IComparer

    'Compares a market object against another.
    ' Return a value less than 0 if x is less than y
    ' Return 0 if x is considered equal to y
    ' Return a value greater than 0 if x is greater than y
    Public Function Compare(x As Market, y As Market) As Integer Implements IComparer(Of Market).Compare
        Return CompareMarkets(x, y)
    End Function

    Public Shared Function CompareMarkets(x As Market, y As Market) As Integer
        ' Nothing sorts after every market, so null entries end up last in an ascending sort.
        If x Is Nothing AndAlso y Is Nothing Then
            Return 0 'both are equal
        ElseIf x Is Nothing Then
            Return 1 ' x > y
        ElseIf y Is Nothing Then
            Return -1 ' x < y
        Else
            Return x.CompareTo(y)
        End If
    End Function

    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        ' Objects that are not a Market become Nothing here and sort as such.
        Return Compare(TryCast(x, Market), TryCast(y, Market))
    End Function

End Class
