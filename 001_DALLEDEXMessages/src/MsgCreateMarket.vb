' Builds, serializes and parses a request to create a market, made of request, exchange, contract,
' market and market reference strings. InitMessageData gives a new instance a fresh upper-case
' GUID as RequestID. The byte-array constructor hands received data and its version to the base
' Message. BuildMessageBytes and ParseMessageBytes must keep the same five-field order, because
' the strings carry no tags. BuildMessageXML renders the same fields as attributes.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgCreateMarket
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public RequestID As String
  Public ExchangeID As String
  Public ContractID As String
  Public MarketID As String
  Public MarketRef As String

  Public Sub New()
    MyBase.New(MessageType.CreateMarket, MessageCategory.Order, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.CreateMarket, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    ' ParseMessageBytes also upper-cases RequestID on read, so the ID compares equal on both ends.
    Me.RequestID = Guid.NewGuid.ToString.ToUpper
    Me.ExchangeID = ""
    Me.ContractID = ""
    Me.MarketID = ""
    Me.MarketRef = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim moStream As New MemoryStream
    Dim moWriter As New BinaryWriter(moStream, Encoding.UTF8)

    ' BinaryWriter.Write(String) puts the UTF-8 byte length, 7-bit encoded, before each string, so
    ' "AB" becomes 02 41 42. A Nothing field here would throw.
    moWriter.Write(RequestID)
    moWriter.Write(ExchangeID)
    moWriter.Write(ContractID)
    moWriter.Write(MarketID)
    moWriter.Write(MarketRef)

    Return moStream.ToArray()
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim moStream As New MemoryStream(pbData)
    Dim moReader As New BinaryReader(moStream, Encoding.UTF8)

    RequestID = moReader.ReadString.ToUpper
    ExchangeID = moReader.ReadString
    ContractID = moReader.ReadString
    MarketID = moReader.ReadString
    MarketRef = moReader.ReadString

  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim xml As XmlDocument
    Dim node As XmlNode


    xml = New XmlDocument
    node = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")

    xml.AppendChild(node)

    XMLUtil.SaveAttribute(node, "RequestID", RequestID)
    XMLUtil.SaveAttribute(node, "ExchangeID", ExchangeID)
    XMLUtil.SaveAttribute(node, "ContractID", ContractID)
    XMLUtil.SaveAttribute(node, "MarketID", MarketID)
    XMLUtil.SaveAttribute(node, "MarketRef", MarketRef)

    Return node.OuterXml
  End Function

End Class
