Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The RTD handshake: the client sends its machine fingerprint, the server answers whether it is accepted.
''' </summary>
Public Class MsgRTDConnection
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' Name, Verified, ConnectionDetail and FingerPrint travel in that order on the wire.
  ''' </summary>
  Public Name As String
  ''' <summary>
  ''' Defaults to False until a reply sets it.
  ''' </summary>
  Public Verified As Boolean
  Public ConnectionDetail As String
  Public FingerPrint As String

  Public Sub New()
    MyBase.New(MessageType.Connection, MessageCategory.RTD, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.Connection, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Sets only Name; the other fields keep the values the parameterless constructor gave them.
  ''' </summary>
  Public Sub New(ByVal pName As String)
    Me.New()
    Name = pName
  End Sub

  ''' <summary>
  ''' Sets every field, for a message that carries the full connection state.
  ''' </summary>
  Public Sub New(ByVal pName As String, ByVal pVerified As Boolean, ByVal pConnectionDetail As String, ByVal pFingerPrint As String)
    Me.New()
    Name = pName
    Verified = pVerified
    ConnectionDetail = pConnectionDetail
    FingerPrint = pFingerPrint
  End Sub

  ''' <summary>
  ''' Derives from Message directly, so it clears only its own four fields.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    Name = ""
    Verified = False
    ConnectionDetail = ""
    FingerPrint = ""
  End Sub

  ''' <summary>
  ''' Order must match ReadFields: Name, Verified, ConnectionDetail, FingerPrint.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, Name)
    ' The Boolean sits between two strings, so a wrong read here would shift the strings after it.
    WriteBoolean(w, Verified)
    WriteShortString(w, ConnectionDetail)
    WriteShortString(w, FingerPrint)
  End Sub

  ''' <summary>
  ''' Reads in write order; bytes after FingerPrint are ignored.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    Name = ReadShortString(r)
    Verified = ReadBoolean(r)
    ConnectionDetail = ReadShortString(r)
    FingerPrint = ReadShortString(r)
  End Sub

  ''' <summary>
  ''' All four fields, including FingerPrint, become attributes in the XML form.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "Name", Name)
    SaveAttribute(node, "Verified", Verified)
    SaveAttribute(node, "ConnectionDetail", ConnectionDetail)
    SaveAttribute(node, "FingerPrint", FingerPrint)
  End Sub

  ''' <summary>
  ''' Serializes the four fields into a new memory stream.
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
  ''' Element is named after MessageType, here Connection.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
