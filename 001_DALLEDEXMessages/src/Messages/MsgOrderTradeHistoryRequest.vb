Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Asks for the trades of an account (or of all the user's accounts) on a trade date.
''' </summary>
Public Class MsgOrderTradeHistoryRequest
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public AccountID As String
  ''' <summary>
  ''' Starts as Date.MinValue until set. It is written with Write7BitDatetime and read back with
  ''' Read7BitDatetime.
  ''' </summary>
  Public TradeDate As Date

  Public Sub New()
    MyBase.New(MessageType.OrderTradeHistoryRequest, MessageCategory.Order, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OrderTradeHistoryRequest, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' An empty AccountID and Date.MinValue are what a new request carries until the caller fills
  ''' them in.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    AccountID = ""
    TradeDate = Date.MinValue
  End Sub

  ''' <summary>
  ''' The wire layout is AccountID and then TradeDate. ReadFields reads the same two values in the
  ''' same order.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, AccountID)
    Write7BitDatetime(w, TradeDate)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    AccountID = ReadShortString(r)
    TradeDate = Read7BitDatetime(r)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "AccountID", AccountID)
    SaveAttribute(node, "TradeDate", TradeDate)
  End Sub

  ''' <summary>
  ''' Runs WriteFields into memory and returns the whole buffer. ParseMessageBytes decodes it with
  ''' the same UTF-8 encoding.
  ''' </summary>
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
  ''' Returns one element named from the message type, carrying AccountID and TradeDate as
  ''' attributes.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
