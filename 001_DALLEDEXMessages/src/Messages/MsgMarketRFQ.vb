Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A request for quote in a market.
''' </summary>
Public Class MsgMarketRFQ
  Inherits MsgMarketBase

  ''' <summary>
  ''' Version stamped on new requests for quote; the data constructor also receives the sender's
  ''' version.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public RFQID As String
  ''' <summary>
  ''' Starts as BuySell.Undefined, so a request whose side was never set keeps that member.
  ''' </summary>
  Public BuySell As BuySell
  Public Volume As Integer
  Public Time As Date

  Public Sub New()
    MyBase.New(MessageType.MarketRFQ, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketRFQ, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Each field goes back to its empty value: "" for strings, 0 for the volume, Date.MinValue for
  ''' the time.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MarketID = ""
    MarketIdent = 0
    RFQID = ""
    BuySell = BuySell.Undefined
    Volume = 0
    Time = Date.MinValue
  End Sub

  ''' <summary>
  ''' Layout: market ID, ident, request ID, side as an integer, volume, time. ReadFields reads in
  ''' the same order.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, MarketID)
    Write7BitInt(w, MarketIdent)
    WriteShortString(w, RFQID)
    Write7BitInt(w, CInt(BuySell))
    Write7BitInt(w, Volume)
    Write7BitDatetime(w, Time)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    MarketID = ReadShortString(r)
    MarketIdent = Read7BitInt(r)
    RFQID = ReadShortString(r)
    ' The side number is cast back without validation; an unknown value passes through unchanged.
    BuySell = CType(Read7BitInt(r), BuySell)
    Volume = Read7BitInt(r)
    Time = Read7BitDatetime(r)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "MarketIdent", MarketIdent)
    SaveAttribute(node, "RFQID", RFQID)
    ' The side is written by enum member name, while the binary form carries its number.
    SaveAttribute(node, "BuySell", BuySell.ToString)
    SaveAttribute(node, "Volume", Volume)
    SaveAttribute(node, "Time", Time)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    ' The whole payload is read from the start with the encoding BuildMessageBytes uses.
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    ' The element takes its name from the message type, and the fields become its attributes.
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
