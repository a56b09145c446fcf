Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A text notice for the user, optionally about an exchange or market.
''' </summary>
Public Class MsgNotification
  Inherits Message

  ''' <summary>
  ''' Layout version this class writes, handed to the base Message.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public Text As String
  Public Important As Boolean
  Public Success As Boolean
  ''' <summary>
  ''' Both IDs default to empty strings and are still written on the wire and in XML when empty.
  ''' </summary>
  Public ExchangeID As String
  Public MarketID As String

  Public Sub New()
    MyBase.New(MessageType.Notification, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.Notification, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    Text = ""
    Important = False
    Success = False
    ExchangeID = ""
    MarketID = ""
  End Sub

  ''' <summary>
  ''' Order on the wire: Text, Important, Success, ExchangeID, MarketID. ReadFields must read them
  ''' back in this order, since no tags separate the values.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, Text)
    WriteBoolean(w, Important)
    WriteBoolean(w, Success)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, MarketID)
  End Sub

  ''' <summary>
  ''' Reads the five values in WriteFields order, starting at the reader's current position.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    Text = ReadShortString(r)
    Important = ReadBoolean(r)
    Success = ReadBoolean(r)
    ExchangeID = ReadShortString(r)
    MarketID = ReadShortString(r)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "Text", Text)
    SaveAttribute(node, "Important", Important)
    SaveAttribute(node, "Success", Success)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "MarketID", MarketID)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Reads from the first byte of pbData; trailing bytes are not examined.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' Returns one element named from MessageType, with the five fields as attributes.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
