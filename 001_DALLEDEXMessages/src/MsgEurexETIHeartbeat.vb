' Represents a heartbeat message with no body. Building returns an empty byte array whatever
' MessageVersion is, parsing consumes nothing from pbData, and the XML trace is an empty element
' named after MessageType.
Imports System.IO
Imports System.Xml

<CLSCompliant(False)>
Public Class MsgEurexETIHeartbeat
    Inherits MsgEurexETIBase

    Public Sub New()
        MyBase.New(MessageType.EurexETIHeartbeat, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.EurexETIHeartbeat, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms, System.Text.Encoding.UTF8)
        ' Nothing is written to bw, so the stream stays empty and ToArray returns zero bytes.
        Return ms.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        Dim ms As New MemoryStream(pbData)
        Dim br As New BinaryReader(ms, System.Text.Encoding.UTF8)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim msgDom As New XmlDocument()
        Dim msgNode As XmlNode = msgDom.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        msgDom.AppendChild(msgNode)

        Return msgNode.OuterXml
    End Function

End Class
