Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A text notice for Excel.
''' </summary>
Public Class MsgRTDNotification
  Inherits Message

  ''' <summary>
  ''' Version number this class writes. It is handed to the base on both construction paths: alone
  ''' for a new message, and beside the received version when the message is built from bytes.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public ExchangeID As String
  Public MarketID As String
  Public Important As Boolean
  Public Text As String

  Public Sub New()
    MyBase.New(MessageType.RTDNotification, MessageCategory.RTD, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.RTDNotification, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Me.New() runs first, so type, category and version are set before the four fields take the
  ''' given values.
  ''' </summary>
  Public Sub New(ByVal pExchangeID As String, ByVal pMarketID As String, ByVal pImportant As Boolean, ByVal pText As String)
    Me.New()
    ExchangeID = pExchangeID
    MarketID = pMarketID
    Important = pImportant
    Text = pText
  End Sub

  Protected Overrides Sub InitMessageData()
    ExchangeID = ""
    MarketID = ""
    Important = False
    Text = ""
  End Sub

  ''' <summary>
  ''' The binary layout is simply the order of these calls. ReadFields must read the same kinds in
  ''' the same order, or every field after the first mismatch is misread.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, MarketID)
    WriteBoolean(w, Important)
    WriteShortString(w, Text)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    ExchangeID = ReadShortString(r)
    MarketID = ReadShortString(r)
    Important = ReadBoolean(r)
    Text = ReadShortString(r)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "Important", Important)
    SaveAttribute(node, "Text", Text)
  End Sub

  ''' <summary>
  ''' Writes into a fresh MemoryStream with UTF-8 as the writer's text encoding. ToArray returns
  ''' every byte written, whatever the stream position.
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

  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    ' The element is named by the text of the message type and becomes the root of a new document.
    ' SaveXMLFields then adds one attribute per field, and OuterXml returns only the element's
    ' markup, with no XML declaration.
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
