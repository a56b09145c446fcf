' Ordered store of an order's fills, cast to Trade on read, with a text form that joins every
' fill.
Option Explicit On
Option Strict On

Public Class TradeList
  Implements System.Collections.IEnumerable

  Private moHost As Host
  Private moOrder As Order
  Private moCol As New ArrayList

  Friend Sub New(ByVal poHost As Host, ByVal poOrder As Order)
    moHost = poHost
    moOrder = poOrder
  End Sub

  Friend Sub Add(ByVal poTrade As Trade)
    moCol.Add(poTrade)
  End Sub

  Default Public ReadOnly Property Item(ByVal index As Int32) As Trade
    Get
      Return CType(moCol.Item(index), Trade)
    End Get
  End Property

  Public ReadOnly Property Count() As Int32
    Get
      Return moCol.Count
    End Get
  End Property

  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return moCol.GetEnumerator
  End Function

  ''' <summary>
  ''' Declared with Overloads, so a call through an Object reference reaches Object.ToString
  ''' instead. Joins each fill's text with ", " under the host's read lock, and the Finally releases
  ''' the lock even when a fill's ToString throws.
  ''' </summary>
  Public Overloads Function ToString() As String
    Dim sRet As String = ""
    moHost.EnterReadLock("TradeList::ToString", -1)
    Try
      For Each oTrade As Trade In moCol
        If sRet <> "" Then
          sRet += ", "
        End If
        sRet += oTrade.ToString()
      Next
    Finally
      moHost.ExitLock("TradeList::ToString")
    End Try
    Return sRet
  End Function

  Friend Sub Clear()
    moCol.Clear()
  End Sub

End Class
