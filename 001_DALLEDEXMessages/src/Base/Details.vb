Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' How commission and fees are charged to an account (sent as one byte).
''' </summary>
<Flags()>
Public Enum CommissionAndFees
  None = 0
  Commission = 1
  Fees = 2
  CommissionAndFees = Commission Or Fees
End Enum

''' <summary>
''' Settings carried in messages as JSON text (the invariant form). The values the server sends
''' are kept as they are, so a message passed on carries them unchanged.
''' </summary>
Public MustInherit Class JsonDetails(Of T As {JsonDetails(Of T), New})

  <JsonExtensionData()>
  Public Values As IDictionary(Of String, JToken) = New Dictionary(Of String, JToken)

  Public Shared Function ToInvariant(ByVal poValue As T) As String
    If poValue Is Nothing Then Return ""
    Return JsonConvert.SerializeObject(poValue, Formatting.None)
  End Function

  Public Shared Function FromInvariant(ByVal psText As String) As T
    If String.IsNullOrWhiteSpace(psText) Then Return New T
    Return If(JsonConvert.DeserializeObject(Of T)(psText), New T)
  End Function
End Class

''' <summary>
''' A firm contract's auto-liquidation settings.
''' </summary>
Public Class AutoLiquidateDetails
  Inherits JsonDetails(Of AutoLiquidateDetails)
End Class

''' <summary>
''' A firm contract's active month settings.
''' </summary>
Public Class ActiveMonthDetails
  Inherits JsonDetails(Of ActiveMonthDetails)
End Class

''' <summary>
''' A firm's algorithm identifiers.
''' </summary>
Public Class AlgoIdentifierDetails
  Inherits JsonDetails(Of AlgoIdentifierDetails)
End Class
