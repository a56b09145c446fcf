Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgSubscriptionCount
  Inherits Message

  ''' <summary>
  ''' Version number this class writes. It is passed to the base alone for new messages, and beside
  ''' the received version when parsing.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' Four integer counters. They travel as Write7BitInt values in declaration order, and
  ''' InitMessageData resets all of them to zero.
  ''' </summary>
  Public Depth As Integer
  Public MaxDepth As Integer
  Public Trade As Integer
  Public MaxTrade As Integer

  Public Sub New()
    MyBase.New(MessageType.SubscriptionCount, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.SubscriptionCount, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    Depth = 0
    MaxDepth = 0
    Trade = 0
    MaxTrade = 0
  End Sub

  ''' <summary>
  ''' The binary layout is these four values in this order, with no names or markers. ReadFields
  ''' must read them in the same order.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    Write7BitInt(w, Depth)
    Write7BitInt(w, MaxDepth)
    Write7BitInt(w, Trade)
    Write7BitInt(w, MaxTrade)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    Depth = Read7BitInt(r)
    MaxDepth = Read7BitInt(r)
    Trade = Read7BitInt(r)
    MaxTrade = Read7BitInt(r)
  End Sub

  ''' <summary>
  ''' All four attributes are always written, even when zero. For example, a message with Depth = 3
  ''' and the rest at zero still carries MaxDepth, Trade and MaxTrade.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "Depth", Depth)
    SaveAttribute(node, "MaxDepth", MaxDepth)
    SaveAttribute(node, "Trade", Trade)
    SaveAttribute(node, "MaxTrade", MaxTrade)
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
  ''' Builds a single element named by the message type and returns its markup without an XML
  ''' declaration.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
