Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Two-factor authentication step of a login. The request type, delivery method and authorization type are the APIPlus enums, sent as Int32.
''' </summary>
Public Class Msg2FactorAuthentication
  Inherits Message

  ''' <summary>
  ''' This is the version this class writes. The data constructor also passes Message the version
  ''' the bytes were written with, alongside this latest one.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public Username As String
  ''' <summary>
  ''' The three codes are kept as Integer so the enum values pass through without this class knowing
  ''' them. They are written with Write7BitInt.
  ''' </summary>
  Public RequestType As Integer
  Public AuthorizationType As Integer
  Public DeliveryMethod As Integer
  Public AuthorizationToken As String

  Public Sub New()
    MyBase.New(MessageType.TwoFactorAuthentication, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.TwoFactorAuthentication, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' A new message starts with empty strings and zero codes.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    Username = ""
    RequestType = 0
    AuthorizationType = 0
    DeliveryMethod = 0
    AuthorizationToken = ""
  End Sub

  ''' <summary>
  ''' The write order is the wire format. ReadFields must read the same fields in the same order,
  ''' and an override of one must be matched in the other.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, Username)
    Write7BitInt(w, RequestType)
    Write7BitInt(w, AuthorizationType)
    Write7BitInt(w, DeliveryMethod)
    WriteShortString(w, AuthorizationToken)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    Username = ReadShortString(r)
    RequestType = Read7BitInt(r)
    AuthorizationType = Read7BitInt(r)
    DeliveryMethod = Read7BitInt(r)
    AuthorizationToken = ReadShortString(r)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "Username", Username)
    SaveAttribute(node, "RequestType", RequestType)
    SaveAttribute(node, "AuthorizationType", AuthorizationType)
    SaveAttribute(node, "DeliveryMethod", DeliveryMethod)
    SaveAttribute(node, "AuthorizationToken", AuthorizationToken)
  End Sub

  ''' <summary>
  ''' The body is only what WriteFields emits. The message type and version are not part of these
  ''' bytes.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Parsing starts at the first byte of pbData. Bytes left after AuthorizationToken are ignored.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' The result is a single element named after MessageType, with the fields as attributes. Only
  ''' that element's OuterXml is returned.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
