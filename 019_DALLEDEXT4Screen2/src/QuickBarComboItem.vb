''' <summary>
''' Wraps a chart bar interval so it can be placed in a combo list. ToString shows the interval's
''' own text, or "Custom..." when the wrapped interval is Nothing. Equals matches either a bare
''' BarInterval or another item holding an equal interval. An item holding Nothing, or an argument
''' of any other type, compares False.
''' </summary>
Class QuickBarComboItem
    Private moBarInterval As T4Chart.BarInterval
    Public Sub New(poBarInterval As T4Chart.BarInterval)
        moBarInterval = poBarInterval
    End Sub
    ReadOnly Property BarInterval As T4Chart.BarInterval
        Get
            Return moBarInterval
        End Get
    End Property
    Public Overrides Function Equals(obj As Object) As Boolean
        If moBarInterval Is Nothing Then
            Return False
        Else
            If TypeOf (obj) Is T4Chart.BarInterval Then
                Return moBarInterval.Equals(obj)
            ElseIf TypeOf obj Is QuickBarComboItem Then
                Return moBarInterval.Equals(DirectCast(obj, QuickBarComboItem).moBarInterval)
            End If
        End If
    End Function
    Public Overrides Function ToString() As String
        If moBarInterval IsNot Nothing Then
            Return moBarInterval.ToString
        End If
        Return "Custom..."
    End Function
End Class
