''' <summary>
''' Holds the history entries of one order in the order they were added, backed by an untyped
''' ArrayList and exposed by index and through ICollection. Add makes no duplicate or null check,
''' and the ICollection members simply forward to the ArrayList.
''' </summary>
Public Class OrderHistoryList
  Implements System.Collections.ICollection

  Private moHost As Host
  Private moOrder As Order
  Private moCol As New ArrayList

  Public ReadOnly Property Host() As DALLEDEX.APIPlus.Host
    Get
      Return moHost
    End Get
  End Property

  Public Sub New(ByVal poHost As Host, ByVal poOrder As Order)
    moHost = poHost
    moOrder = poOrder
  End Sub

  Public Sub Add(ByVal poHistory As OrderHistory)
    moCol.Add(poHistory)
  End Sub

  Default Public ReadOnly Property Item(ByVal index As Integer) As OrderHistory
    Get
      ' The cast succeeds for every stored entry because Add accepts only OrderHistory. An index
      ' outside 0 to Count-1 throws from the ArrayList.
      Return DirectCast(moCol(index), OrderHistory)
    End Get
  End Property

#Region "ICollection Members"

  Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
    Get
      Return moCol.Count
    End Get
  End Property

  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.ICollection.GetEnumerator
    Return moCol.GetEnumerator()
  End Function

  Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
    Get
      Return moCol.IsSynchronized
    End Get
  End Property

  Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
    Get
      Return moCol.SyncRoot
    End Get
  End Property

  Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
    moCol.CopyTo(array, index)
  End Sub

#End Region

End Class
