Imports System.IO

Partial Public MustInherit Class Message

  ''' <summary>
  ''' A nullable price as its decimal value (see Write7BitDecimalN).
  ''' </summary>
  Public Shared Sub WritePrice(ByVal poWriter As BinaryWriter, ByVal poValue As Price?)
    If poValue.HasValue Then
      Write7BitDecimalN(poWriter, CDec(poValue.Value))
    Else
      Write7BitDecimalN(poWriter, Nothing)
    End If
  End Sub

  Public Shared Function ReadPrice(ByVal poReader As BinaryReader) As Price?
    Dim ldValue As Decimal? = Read7BitDecimalN(poReader)
    If ldValue.HasValue Then Return New Price(ldValue.Value)
    Return Nothing
  End Function

  ''' <summary>
  ''' A price that is always set, as its decimal value (see Write7BitDecimal).
  ''' </summary>
  Public Shared Sub Write7BitPrice(ByVal poWriter As BinaryWriter, ByVal poValue As Price)
    Write7BitDecimal(poWriter, CDec(poValue))
  End Sub

  Public Shared Function Read7BitPrice(ByVal poReader As BinaryReader) As Price
    Return New Price(Read7BitDecimal(poReader))
  End Function

End Class
