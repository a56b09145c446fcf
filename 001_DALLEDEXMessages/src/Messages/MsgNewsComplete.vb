Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The end of the news a subscription starts with (categories and stories): from here on the client
''' raises an event for each change (012 NewsData). It carries no fields.
''' </summary>
Public Class MsgNewsComplete
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public Sub New()
    MyBase.New(MessageType.eMsgNewsComplete, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.eMsgNewsComplete, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Return New Byte() {}
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    Return node.OuterXml
  End Function

End Class
