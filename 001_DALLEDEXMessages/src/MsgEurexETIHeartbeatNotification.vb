' Represents a heartbeat notification whose body is only the shared notification header. That
' header is written, read and traced through the base class helpers. Version 1 and the listed
' later versions take the same path. Any other MessageVersion matches no Case, so building yields
' zero bytes and parsing reads nothing.
Imports System.IO
Imports System.Xml

<CLSCompliant(False)>
Public Class MsgEurexETIHeartbeatNotification
    Inherits MsgEurexETIBase

    Public Sub New()
        MyBase.New(MessageType.EurexETIHeartbeatNotification, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.EurexETIHeartbeatNotification, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms, System.Text.Encoding.UTF8)
        Select Case MessageVersion
            Case 1
                WriteNotifHeader(bw)
            ' Same as version 1; a new supported version has to be added here and to the matching
            ' list in ParseMessageBytes, or it builds and parses nothing.
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                WriteNotifHeader(bw)
        End Select
        Return ms.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        Dim ms As New MemoryStream(pbData)
        Dim br As New BinaryReader(ms, System.Text.Encoding.UTF8)
        Select Case MessageVersion
            Case 1
                ReadNotifHeader(br)
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                ReadNotifHeader(br)
        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim msgDom As New XmlDocument()
        Dim msgNode As XmlNode = msgDom.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        msgDom.AppendChild(msgNode)

        ' Unlike MsgEurexETIHeartbeat, this trace carries the header attributes on the root
        ' element.
        TraceNotifHeader(msgNode)

        Return msgNode.OuterXml
    End Function

End Class
