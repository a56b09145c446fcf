Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Carries one contract details message (MsgContractDetails2 or MsgContractDetailsMulti) as a
''' nested message.
''' </summary>
Public Class MsgContractDetailsD
  Inherits DALLEDEX.Messages.Message

  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' The wrapped message. It is Nothing after InitMessageData until it is assigned or filled by
  ''' ParseMessageBytes.
  ''' </summary>
  Public Message As DALLEDEX.Messages.Message

  Public Sub New()
    MyBase.New(MessageType.ContractDetailsD, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.ContractDetailsD, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    Message = Nothing
  End Sub

  ''' <summary>
  ''' The whole payload is whatever WriteMessage writes for the nested message. This class adds no
  ''' fields of its own.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteMessage(w, Message)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Replaces Message with the message that ReadMessage decodes from the payload.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    Message = ReadMessage(r)
  End Sub

  ''' <summary>
  ''' When Message is Nothing, the result is an empty ContractDetailsD element. Otherwise the nested
  ''' message's own XML is appended inside it.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    If Message IsNot Nothing Then AppendXML(node, Message.ToXML)
    Return node.OuterXml
  End Function
End Class
