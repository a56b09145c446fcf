''' <summary>
''' Holds a string key with two boolean flags, and orders rows by key alone so they can be sorted or
''' searched.
''' </summary>
Public Class CheckedRow
    Implements IComparable(Of CheckedRow)
    Implements IComparable
    Public Function CompareTo(ByVal other As CheckedRow) As Integer Implements IComparable(Of T4Screen2.CheckedRow).CompareTo
        ' A null row sorts before any instance, because this instance reports itself as greater.
        If other Is Nothing Then
            Return 1
        Else
            If other Is Me Then
                Return 0
            Else
                ' Only the key is compared, so two rows with the same key compare as equal even
                ' when their flags differ.
                Return Key.CompareTo(other.Key)
            End If
        End If
    End Function

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Objects that are not a CheckedRow cast to Nothing and are handled like null, which ranks
        ' this row after them.
        Return CompareTo(TryCast(obj, CheckedRow))
    End Function

    Public ReadOnly Property Key As String
    Public ReadOnly Property Chk1 As Boolean
    Public ReadOnly Property Chk2 As Boolean
    Sub New(key As String, chk1 As Boolean, chk2 As Boolean)
        Me.Key = key
        Me.Chk1 = chk1
        Me.Chk2 = chk2
    End Sub
End Class
