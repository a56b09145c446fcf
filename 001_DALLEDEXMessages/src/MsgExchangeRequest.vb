' Requests exchange details for a user and carries only UserID as a short string. New messages are
' built at version 2 and always write UserID. ParseMessageBytes reads UserID only from payloads of
' version 2 or later.
Imports System.IO
Imports System.Text

Public Class MsgExchangeRequest
    Inherits Message

    Private Const mciMessageVersion As Short = 2

    Public UserID As String

#Region " Public Methods "

    Public Sub New()
      MyBase.New(MessageType.ExchangeRequest, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
      MyBase.New(MessageType.ExchangeRequest, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
      UserID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
      Dim moStream As New MemoryStream
      Dim moWriter As New BinaryWriter(moStream, Encoding.UTF8)

      WriteShortString(moWriter, UserID)
      Return moStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Dim moStream As New MemoryStream(pbData)
      Dim moReader As New BinaryReader(moStream, Encoding.UTF8)

      ' Version 1 payloads are empty, so UserID becomes "" instead of being read from a stream
      ' with no data.
      If Me.MessageVersion > 1 Then
        UserID = ReadShortString(moReader)
      Else
        UserID = ""
      End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String
      Dim xml As New Xml.XmlDocument
      Dim node As Xml.XmlNode = xml.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")

      xml.AppendChild(node)

      XMLUtil.SaveAttribute(node, "UserID", UserID)

      Return node.OuterXml

    End Function

#End Region

  End Class
