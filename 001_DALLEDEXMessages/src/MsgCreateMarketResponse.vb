' Carries the outcome of a create-market request back to the requester. It holds the echoed
' RequestID, a CreateMarketResult status with detail text, and the exchange, contract, market and
' market reference strings. Fields are written and read in one fixed order, so both byte methods
' must change together. The status sits between RequestID and StatusDetail as a 7-bit integer,
' written by Write7BitInt and read by Read7BitInt. BuildMessageXML turns the same values into
' attributes and shows Status by its enum name.
Imports System.IO
Imports System.Text
Imports System.Xml

Imports T4.Api

Public Class MsgCreateMarketResponse
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public RequestID As String
  Public Status As CreateMarketResult
  Public StatusDetail As String
  Public ExchangeID As String
  Public ContractID As String
  Public MarketID As String
  Public MarketRef As String

  Public Sub New()
    MyBase.New(MessageType.CreateMarketResponse, MessageCategory.Order, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.CreateMarketResponse, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    Me.RequestID = ""
    ' Status starts at whichever CreateMarketResult member has the value 0, because no named
    ' default is used.
    Me.Status = CType(0, CreateMarketResult)
    Me.StatusDetail = ""
    Me.ExchangeID = ""
    Me.ContractID = ""
    Me.MarketID = ""
    Me.MarketRef = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim moStream As New MemoryStream
    Dim moWriter As New BinaryWriter(moStream, Encoding.UTF8)

    moWriter.Write(RequestID)
    ' The enum is cast to Integer for the helper, and on parse the integer is cast back. A number
    ' with no matching member still comes through as an unnamed enum value.
    Write7BitInt(moWriter, CType(Status, Integer))
    moWriter.Write(StatusDetail)
    moWriter.Write(ExchangeID)
    moWriter.Write(ContractID)
    moWriter.Write(MarketID)
    moWriter.Write(MarketRef)

    Return moStream.ToArray()
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim moStream As New MemoryStream(pbData)
    Dim moReader As New BinaryReader(moStream, Encoding.UTF8)

    ' Upper-casing keeps the echoed ID comparable with the upper-case GUID that MsgCreateMarket
    ' generates.
    RequestID = moReader.ReadString.ToUpper
    Status = CType(Read7BitInt(moReader), CreateMarketResult)
    StatusDetail = moReader.ReadString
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

    XMLUtil.SaveAttribute(node, "RequestID", RequestID, True)
    XMLUtil.SaveAttribute(node, "Status", Status.ToString, True)
    XMLUtil.SaveAttribute(node, "StatusDetail", StatusDetail, True)
    XMLUtil.SaveAttribute(node, "ExchangeID", ExchangeID, True)
    XMLUtil.SaveAttribute(node, "ContractID", ContractID, True)
    XMLUtil.SaveAttribute(node, "MarketID", MarketID, True)
    XMLUtil.SaveAttribute(node, "MarketRef", MarketRef, True)

    Return node.OuterXml


  End Function

End Class
