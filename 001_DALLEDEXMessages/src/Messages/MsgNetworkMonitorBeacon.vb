Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Two dates, Now and Last, sent as one message. The binary form writes Now then Last, and the XML
''' has one attribute for each.
''' </summary>
Public Class MsgNetworkMonitorBeacon
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' Both are Date.MinValue until set.
  ''' </summary>
  Public Now As Date
  Public Last As Date

  Public Sub New()
    MyBase.New(MessageType.NetworkMonitorBeacon, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.NetworkMonitorBeacon, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    Now = Date.MinValue
    Last = Date.MinValue
  End Sub

  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    ' Now is written before Last; ReadFields must keep the same order.
    Write7BitDatetime(w, Now)
    Write7BitDatetime(w, Last)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    Now = Read7BitDatetime(r)
    Last = Read7BitDatetime(r)
  End Sub

  ''' <summary>
  ''' Both dates are written as attributes even when still Date.MinValue.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "Now", Now)
    SaveAttribute(node, "Last", Last)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' The body is read from its start, and any bytes after Last are ignored.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
