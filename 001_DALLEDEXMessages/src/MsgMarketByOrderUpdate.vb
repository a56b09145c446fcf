' Carries an incremental change list for a market's by-order depth. Each entry adds or replaces an
' order, deletes one by ID, or is a Clear entry with no other fields. Each entry is written as its
' type code followed by only the fields that type needs, and ParseMessageBytes branches on the
' same code to know what to read next. A trailing Sequence is always written but read only from
' version 2 payloads. The nested Update factories build entries holding exactly the fields their
' type sends, and the snapshot message's Order type copies from these entries.
Imports System.IO
Imports System.Text

Public Class MsgMarketByOrderUpdate
  Inherits MsgMarketBase

#Region " Const "
  Private Const mciMessageVersion As Int16 = 2
#End Region

#Region " Constructors "
  Public Sub New()
    MyBase.New(MessageType.MarketByOrderUpdate, MessageCategory.Depth, MsgMarketByOrderUpdate.mciMessageVersion)
  End Sub
  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.MarketByOrderUpdate, MessageCategory.Depth, piMessageVersion, MsgMarketByOrderUpdate.mciMessageVersion, pbData, True)
  End Sub
#End Region

#Region " Public Class Members "
  Public Time As Date
  Public Mode As MarketMode
  ''' <summary>
  ''' The last field on the wire; a version 1 payload leaves it at 0.
  ''' </summary>
  Public Sequence As ULong
  Public Updates As List(Of Update)
#End Region

  Protected Overrides Sub InitMessageData()
    Updates = New List(Of Update)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMemoryStream As MemoryStream
    Dim loMessageWriter As BinaryWriter

    loMemoryStream = New MemoryStream
    loMessageWriter = New BinaryWriter(loMemoryStream, Encoding.UTF8)

    Message.Write7BitInt(loMessageWriter, MarketIdent)
    If MarketIdent = 0 Then
      Message.WriteShortString(loMessageWriter, MarketID)
    End If

    Message.Write7BitDatetime(loMessageWriter, Time)
    Message.Write7BitInt(loMessageWriter, Mode)

    Message.Write7BitInt(loMessageWriter, Updates.Count)
    ' The type code goes first because the reader needs it to know which fields follow.
    For Each loUpdate As Update In Updates
      Message.Write7BitInt(loMessageWriter, loUpdate.UpdateType)
      ' Delete sends only OrderID and Clear sends nothing; Case Else sends all five fields, so
      ' AddOrUpdate and any unlisted code take the full form. Example: a Delete then a Clear
      ' writes count 2, code 1, the ID, then code 2.
      Select Case loUpdate.UpdateType
        Case UpdateType.Delete
          Message.Write7BitULong(loMessageWriter, loUpdate.OrderID)
        Case UpdateType.Clear
        Case Else
          Message.Write7BitULong(loMessageWriter, loUpdate.OrderID)
          Message.Write7BitInt(loMessageWriter, loUpdate.BidOffer)
          Message.Write7BitPrice(loMessageWriter, loUpdate.Price)
          Message.Write7BitInt(loMessageWriter, loUpdate.Volume)
          Message.Write7BitULong(loMessageWriter, loUpdate.Priority)
      End Select
    Next

    ' Written after all entries, so a version 1 payload ends right after the list.
    Message.Write7BitULong(loMessageWriter, Sequence)

    Return loMemoryStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim loMemoryStream As MemoryStream
    Dim loMessageReader As BinaryReader

    loMemoryStream = New MemoryStream(pbData)
    loMessageReader = New BinaryReader(loMemoryStream, Encoding.UTF8)

    MarketIdent = Message.Read7BitInt(loMessageReader)
    If MarketIdent = 0 Then
      MarketID = Message.ReadShortString(loMessageReader)
    End If

    Time = Message.Read7BitDatetime(loMessageReader)
    Mode = CType(Message.Read7BitInt(loMessageReader), MarketMode)

    Updates = New List(Of Update)
    ' The count is read once as the loop bound. Each entry's length depends on its type code, so a
    ' misread code shifts every later read.
    For liUpdateIndex As Integer = 0 To Message.Read7BitInt(loMessageReader) - 1
      Dim loUpdate As New Update
      loUpdate.UpdateType = CType(Message.Read7BitInt(loMessageReader), UpdateType)
      Select Case loUpdate.UpdateType
        Case UpdateType.Delete
          loUpdate.OrderID = Message.Read7BitULong(loMessageReader)
        ' Clear reads nothing, leaving OrderID, Price and the other fields at their defaults.
        Case UpdateType.Clear
        Case Else
          loUpdate.OrderID = Message.Read7BitULong(loMessageReader)
          loUpdate.BidOffer = CType(Message.Read7BitInt(loMessageReader), BidOffer)
          loUpdate.Price = Message.Read7BitPrice(loMessageReader)
          loUpdate.Volume = Message.Read7BitInt(loMessageReader)
          loUpdate.Priority = Message.Read7BitULong(loMessageReader)
      End Select
      Updates.Add(loUpdate)
    Next

    ' A version 1 payload has no Sequence, so it stays 0.
    If MessageVersion >= 2 Then
      Sequence = Message.Read7BitULong(loMessageReader)
    End If

  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loDocument As New Xml.XmlDocument
    Dim loRoot As Xml.XmlNode

    loRoot = loDocument.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    loDocument.AppendChild(loRoot)

    XMLUtil.SaveAttribute(loRoot, "MarketID", MarketID)
    XMLUtil.SaveAttribute(loRoot, "MarketIdent", MarketIdent)
    XMLUtil.SaveAttribute(loRoot, "Time", Time.ToString)
    XMLUtil.SaveAttribute(loRoot, "Mode", Mode.ToString)
    XMLUtil.SaveAttribute(loRoot, "Sequence", Sequence.ToString)

    For Each loUpdate As Update In Updates
      Dim loXmlUpdate As Xml.XmlNode
      loXmlUpdate = loRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Update", "")
      loRoot.AppendChild(loXmlUpdate)

      ' Enum ToString on a value shared by two names, such as 0 for AddOrUpdate and ADD, does not
      ' guarantee which name it returns.
      XMLUtil.SaveAttribute(loXmlUpdate, "UpdateType", loUpdate.UpdateType.ToString)
      Select Case loUpdate.UpdateType
        Case UpdateType.Delete
          XMLUtil.SaveAttribute(loXmlUpdate, "OrderID", loUpdate.OrderID)
        Case UpdateType.Clear
        Case Else
          XMLUtil.SaveAttribute(loXmlUpdate, "OrderID", loUpdate.OrderID)
          XMLUtil.SaveAttribute(loXmlUpdate, "BidOffer", loUpdate.BidOffer.ToString)
          XMLUtil.SaveAttribute(loXmlUpdate, "Price", loUpdate.Price)
          XMLUtil.SaveAttribute(loXmlUpdate, "Volume", loUpdate.Volume)
          XMLUtil.SaveAttribute(loXmlUpdate, "Priority", loUpdate.Priority)
      End Select
    Next

    Return loRoot.OuterXml
  End Function

#Region " Classes "
  ''' <summary>
  ''' Which fields matter depends on UpdateType, matching what BuildMessageBytes sends for that
  ''' type.
  ''' </summary>
  Public Class Update
    Public UpdateType As UpdateType
    Public OrderID As ULong
    Public BidOffer As BidOffer
    Public Price As Price
    Public Volume As Integer
    Public Priority As ULong
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Builds a full entry, which takes the Case Else branch with all five fields on the wire and
    ''' in XML.
    ''' </summary>
    Public Shared Function AddOrUpdate(piOrderID As ULong, penBidOffer As BidOffer, poPrice As Price, piVolume As Integer, piPriority As ULong) As Update
      Return New Update With {.UpdateType = UpdateType.AddOrUpdate, .OrderID = piOrderID, .BidOffer = penBidOffer, .Price = poPrice, .Volume = piVolume, .Priority = piPriority}
    End Function
    ''' <summary>
    ''' Only OrderID is set, matching the Delete branch, which sends nothing else.
    ''' </summary>
    Public Shared Function Delete(piOrderID As ULong) As Update
      Return New Update With {.UpdateType = UpdateType.Delete, .OrderID = piOrderID}
    End Function
    Public Shared Function Clear() As Update
      Return New Update With {.UpdateType = UpdateType.Clear}
    End Function
  End Class

  ''' <summary>
  ''' Codes travel as integers, so these numbers are part of the wire format.
  ''' </summary>
  Public Enum UpdateType
    AddOrUpdate = 0
    Delete = 1
    Clear = 2
    ' The client API's names for the same values.
    ADD = AddOrUpdate
    REMOVE = Delete
  End Enum
#End Region
End Class
