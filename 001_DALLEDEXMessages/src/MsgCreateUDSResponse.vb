' Reports the outcome of creating a UDS market. RequestID, StatusDetail and MarketRef are written
' as short strings, followed by a UDSStatus. New messages are built at version 2 and always write
' the status as one trailing byte-sized integer. ParseMessageBytes reads that integer only when
' the received MessageVersion is above 1. BuildMessageXML lists the same four values and shows
' Status by its enum name.
Imports Microsoft.VisualBasic.CompilerServices
Imports System.IO
Imports System.Text
Imports System.Xml

Imports T4.Api

Public Class MsgCreateUDSResponse
  Inherits Message

  Private Const mciMessageVersion As Short = 2

  Public RequestID As String
  Public StatusDetail As String
  Public MarketRef As String
  Public Status As UDSStatus

  Public Sub New()
    MyBase.New(MessageType.CreateUDSResponse, MessageCategory.Order, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.CreateUDSResponse, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    Me.RequestID = ""
    Me.Status = Api.UDSStatus.Unknown
    Me.StatusDetail = ""
    Me.MarketRef = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim moStream As New MemoryStream
    Dim moWriter As New BinaryWriter(moStream, Encoding.UTF8)

    WriteShortString(moWriter, Me.RequestID)
    WriteShortString(moWriter, Me.StatusDetail)
    WriteShortString(moWriter, Me.MarketRef)
    ' The status value must fit the byte-sized field. It goes last, after the three strings that a
    ' version 1 payload holds.
    WriteInt(moWriter, CInt(Me.Status), IntSize.Byte)

    Return moStream.ToArray()

  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim moStream As New MemoryStream(pbData)
    Dim moReader As New BinaryReader(moStream, Encoding.UTF8)

    Me.RequestID = ReadShortString(moReader)
    Me.StatusDetail = ReadShortString(moReader)
    Me.MarketRef = ReadShortString(moReader)

    ' A version 1 payload ends after MarketRef, so Status is not assigned and keeps its prior
    ' value.
    If (Me.MessageVersion > 1) Then
      Me.Status = CType(ReadInt(moReader, IntSize.Byte), UDSStatus)
    End If
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim xml As XmlDocument
    Dim node As XmlNode

    xml = New XmlDocument
    node = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")

    xml.AppendChild(node)

    XMLUtil.SaveAttribute(node, "RequestID", Me.RequestID)
    XMLUtil.SaveAttribute(node, "Status", Me.Status.ToString)
    XMLUtil.SaveAttribute(node, "StatusDetail", Me.StatusDetail)
    XMLUtil.SaveAttribute(node, "MarketRef", Me.MarketRef)

    Return node.OuterXml
  End Function

End Class
