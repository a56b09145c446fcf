Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgNewsSubscribe
  Inherits Message

  ''' <summary>
  ''' Layout version this class writes, handed to the base Message.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' These two flags are the entire payload. WriteFields emits Subscribe then DirectNews, and
  ''' ReadFields must take them in that same order.
  ''' </summary>
  Public Subscribe As Boolean
  Public DirectNews As Boolean

  Public Sub New()
    MyBase.New(MessageType.NewsSubscribe, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.NewsSubscribe, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Both flags start False, so a freshly built message carries two False values.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    Subscribe = False
    DirectNews = False
  End Sub

  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteBoolean(w, Subscribe)
    WriteBoolean(w, DirectNews)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    Subscribe = ReadBoolean(r)
    DirectNews = ReadBoolean(r)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "Subscribe", Subscribe)
    SaveAttribute(node, "DirectNews", DirectNews)
  End Sub

  ''' <summary>
  ''' The resulting bytes are just the two flag encodings from WriteFields.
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
  ''' Produces a root element whose only attributes are Subscribe and DirectNews.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
