Imports System.IO
Imports System.Text

''' <summary>
''' Messages as a self-contained byte block (the streaming hubs carry them this way): for each
''' message Int16 type, Int16 version, Int32 length and its bytes.
''' </summary>
Public Module MessageEncoding

  Public Function EncodeMessage(ByVal poMessage As Message) As Byte()
    Dim loStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)
    Message.WriteMessage(loWriter, poMessage)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' The messages in a block, in order. Types this assembly does not know are skipped.
  ''' </summary>
  Public Function DecodeMessages(ByVal pbData() As Byte) As List(Of Message)
    Dim loResult As New List(Of Message)
    If pbData Is Nothing Then Return loResult
    Dim loStream As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(loStream, Encoding.UTF8)
    Do While loStream.Position < loStream.Length
      Dim loMessage As Message = Message.ReadMessage(loReader)
      If loMessage IsNot Nothing Then loResult.Add(loMessage)
    Loop
    Return loResult
  End Function

End Module

''' <summary>
''' Joins the parts (MsgPartitioned) of a message split for sending, and splits one.
''' </summary>
Public Class PartitionUtil

  Private ReadOnly moParts As New Dictionary(Of String, MsgPartitioned())

  ''' <summary>
  ''' Keeps the part; when it completes its message, returns the whole message, else Nothing.
  ''' </summary>
  Public Function AddMessage(ByVal poPart As MsgPartitioned) As Message
    If poPart Is Nothing OrElse poPart.PartCount <= 0 Then Return Nothing
    Dim loParts() As MsgPartitioned = Nothing
    SyncLock moParts
      If Not moParts.TryGetValue(poPart.PartitionID, loParts) Then
        ReDim loParts(poPart.PartCount - 1)
        moParts(poPart.PartitionID) = loParts
      End If
      If poPart.PartIndex < 0 OrElse poPart.PartIndex >= loParts.Length Then Return Nothing
      loParts(poPart.PartIndex) = poPart
      For Each loItem As MsgPartitioned In loParts
        If loItem Is Nothing Then Return Nothing
      Next
      moParts.Remove(poPart.PartitionID)
    End SyncLock

    Dim loStream As New MemoryStream
    For Each loItem As MsgPartitioned In loParts
      loStream.Write(loItem.Data, 0, loItem.Data.Length)
    Next
    Return Message.GetMessageFromMessageType(poPart.InnerType, poPart.InnerVersion, loStream.ToArray)
  End Function

  ''' <summary>
  ''' Splits a message into parts of at most piMaxPartSize body bytes.
  ''' </summary>
  Public Shared Function Partition(ByVal poMessage As Message, ByVal piMaxPartSize As Integer) As List(Of MsgPartitioned)
    Dim lbData() As Byte = poMessage.Bytes
    Dim liCount As Integer = Math.Max(1, CInt(Math.Ceiling(lbData.Length / CDbl(piMaxPartSize))))
    Dim lsID As String = Guid.NewGuid.ToString.ToUpper
    Dim loResult As New List(Of MsgPartitioned)
    For i As Integer = 0 To liCount - 1
      Dim liStart As Integer = i * piMaxPartSize
      Dim lbPart(Math.Min(piMaxPartSize, lbData.Length - liStart) - 1) As Byte
      Array.Copy(lbData, liStart, lbPart, 0, lbPart.Length)
      loResult.Add(New MsgPartitioned With {.PartitionID = lsID, .PartIndex = i, .PartCount = liCount,
                                            .InnerType = CShort(poMessage.MessageType), .InnerVersion = poMessage.MessageVersion, .Data = lbPart})
    Next
    Return loResult
  End Function

End Class

''' <summary>
''' A firm's actions on risk triggers, kept as the JSON the server sends (MsgFirmDetails.TriggerActionJSON).
''' </summary>
Partial Public Class FirmTriggerActions
  Inherits JsonDetails(Of FirmTriggerActions)
End Class

''' <summary>
''' A named trace category for market data and execution events: lines go to the trace under the
''' category; LabelWithNotification also gives a notification message for the host to show.
''' </summary>
Public Class MarketDataEditor

  Private ReadOnly msCategory As String
  Private ReadOnly msPrefix As String

  Public Sub New(ByVal psCategory As String, Optional ByVal psPrefix As String = "")
    msCategory = If(psCategory, "")
    msPrefix = If(psPrefix, "")
  End Sub

  Public ReadOnly Property Category As String
    Get
      Return msCategory
    End Get
  End Property

  Public Sub Label(ByVal psText As String)
    Trace.WriteLine(msPrefix & psText, msCategory)
  End Sub

  ''' <summary>
  ''' Traces the text and returns it as a notification for the user.
  ''' </summary>
  Public Function LabelWithNotification(ByVal psText As String, Optional ByVal psExchangeID As String = "", Optional ByVal pbImportant As Boolean = False, Optional ByVal psMarketID As String = "", Optional ByVal psAccountID As String = "", Optional ByVal psDetail As String = "") As Message
    Label(psText)
    Return New MsgNotification With {.Text = msPrefix & psText, .ExchangeID = If(psExchangeID, ""), .Important = pbImportant, .MarketID = If(psMarketID, "")}
  End Function

  ''' <summary>
  ''' Traces a depth message (its XML).
  ''' </summary>
  Public Sub DepthOnly(ByVal poDepth As Message)
    If poDepth IsNot Nothing Then Trace.WriteLine(msPrefix & poDepth.ToXML, msCategory)
  End Sub

  ''' <summary>
  ''' The caller's stack without its piSkip innermost frames, headed by psTitle.
  ''' </summary>
  Public Function StackTrace(ByVal piSkip As Integer, ByVal psTitle As String) As String
    Return psTitle & Environment.NewLine & New System.Diagnostics.StackTrace(piSkip, False).ToString
  End Function

End Class
