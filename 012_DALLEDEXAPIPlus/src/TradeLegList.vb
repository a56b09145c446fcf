' Ordered, untyped store of an order's leg fills: items come back in the order they were added and
' are cast to TradeLeg on read. Only code in the same assembly can add or clear.
Option Explicit On
Option Strict On

Public Class TradeLegList
  Implements System.Collections.IEnumerable

  Private moHost As Host
  Private moOrder As Order
  Private moCol As New ArrayList

  Friend Sub New(ByVal poHost As Host, ByVal poOrder As Order)
    moHost = poHost
    moOrder = poOrder
  End Sub

  Friend Sub Add(ByVal poTradeLeg As TradeLeg)
    moCol.Add(poTradeLeg)
  End Sub

  Default Public ReadOnly Property Item(ByVal index As Int32) As TradeLeg
    Get
      Return CType(moCol.Item(index), TradeLeg)
    End Get
  End Property

  Public ReadOnly Property Count() As Int32
    Get
      Return moCol.Count
    End Get
  End Property

  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    ' Enumerates the underlying ArrayList, so adding or clearing during a loop makes the
    ' enumerator throw.
    Return moCol.GetEnumerator
  End Function

  Friend Sub Clear()
    moCol.Clear()
  End Sub

End Class
