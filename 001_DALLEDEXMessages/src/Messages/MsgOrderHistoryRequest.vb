Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Asks for the history of an order.
''' </summary>
Public Class MsgOrderHistoryRequest
  Inherits Message

  ''' <summary>
  ''' Holds a request naming one account, market, order identifier and trade date, and turns it into
  ''' bytes or XML and back. BuildMessageBytes runs WriteFields over a UTF-8 BinaryWriter on a
  ''' memory stream, ParseMessageBytes runs ReadFields over the received bytes, and BuildMessageXML
  ''' puts each field on one element as an attribute. InitMessageData sets the empty defaults, with
  ''' Date.MinValue as the unset trade date.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public AccountID As String
  Public MarketID As String
  Public UniqueID As String
  Public TradeDate As Date

  Public Sub New()
    MyBase.New(MessageType.OrderHistoryRequest, MessageCategory.Order, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OrderHistoryRequest, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    AccountID = ""
    MarketID = ""
    UniqueID = ""
    TradeDate = Date.MinValue
  End Sub

  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, AccountID)
    WriteShortString(w, MarketID)
    WriteShortString(w, UniqueID)
    Write7BitDatetime(w, TradeDate)
  End Sub

  ''' <summary>
  ''' Reads in exactly the order WriteFields writes, three short strings and then the date, because
  ''' the bytes carry no field names; reordering either side shifts every later field.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    AccountID = ReadShortString(r)
    MarketID = ReadShortString(r)
    UniqueID = ReadShortString(r)
    TradeDate = Read7BitDatetime(r)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "AccountID", AccountID)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "UniqueID", UniqueID)
    SaveAttribute(node, "TradeDate", TradeDate)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' The root element is named from the message type's text, and only that element's markup is
  ''' returned, with no XML declaration in front of it.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
