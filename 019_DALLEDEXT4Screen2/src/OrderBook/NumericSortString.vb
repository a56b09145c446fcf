Namespace OrderBook

   ''' <summary>
   ''' ' handles special values >TE, QU etc)
   ''' </summary>
   ''' <remarks></remarks>
   Public Class NumericSortString : Implements IComparable, IComparable(Of NumericSortString)

      Public ReadOnly DisplayValue As String = ""
      ''' <summary>
      ''' Compared first when ordering; it stays zero when the second constructor gets no price or
      ''' no market, so those entries sort alongside real zero values.
      ''' </summary>
      Public ReadOnly SortValue As Decimal = 0.0D

      Public Sub New(ByVal displayvalue As String, ByVal sortvalue As Decimal)
         Me.DisplayValue = displayvalue
         Me.SortValue = sortvalue
      End Sub

      ''' <summary>
      ''' Both fields keep their defaults (empty text, zero) unless the price has a value and a
      ''' market is supplied.
      ''' </summary>
      Public Sub New(ByVal price As Price?, ByVal market As Market)
         If (price.HasValue AndAlso market IsNot Nothing) Then
            DisplayValue = price.Value.ToDisplay(market)
            SortValue = CType(price.Value, Decimal)
         End If
      End Sub

      Public Function CompareTo(ByVal other As NumericSortString) As Integer Implements IComparable(Of NumericSortString).CompareTo
         ' Nothing sorts before any instance.
         If (other Is Nothing) Then
            Return 1
         End If
         If (other Is Me) Then
            Return 0
         End If

         Dim lnResult = Me.SortValue.CompareTo(other.SortValue)
         ' Equal sort values fall back to comparing the display text, so two entries both valued 5
         ' order by how they are shown.
         If lnResult = 0 Then
            lnResult = Me.DisplayValue.CompareTo(other.DisplayValue)
         End If
         Return lnResult
      End Function

      Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
         ' An object of another type becomes Nothing through TryCast, so this instance compares
         ' greater and 1 is returned.
         Return Me.CompareTo(TryCast(obj, NumericSortString))
      End Function

      Public Overrides Function ToString() As String
         Return Me.DisplayValue
      End Function

   End Class

End Namespace
