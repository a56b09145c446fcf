Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A request body of two user strings and one Boolean option, with no lists.
''' </summary>
Public Class MsgUserContractDataHistoryRequest
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public UserID As String
  Public Username As String
  ''' <summary>
  ''' InitMessageData sets it to False, and it is written last, after both strings.
  ''' </summary>
  Public LastRecordForEachExpiryOnly As Boolean

  Public Sub New()
    MyBase.New(MessageType.UserContractDataHistoryRequest, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.UserContractDataHistoryRequest, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    UserID = ""
    Username = ""
    LastRecordForEachExpiryOnly = False
  End Sub

  ''' <summary>
  ''' Order is UserID, Username, then the flag; ReadFields reads the same three fields in the same
  ''' order.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, UserID)
    WriteShortString(w, Username)
    WriteBoolean(w, LastRecordForEachExpiryOnly)
  End Sub

  ''' <summary>
  ''' Must stay in step with WriteFields, because any mismatch in field order corrupts every later
  ''' value.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    UserID = ReadShortString(r)
    Username = ReadShortString(r)
    LastRecordForEachExpiryOnly = ReadBoolean(r)
  End Sub

  ''' <summary>
  ''' All three fields become attributes on the root element, including the flag.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "UserID", UserID)
    SaveAttribute(node, "Username", Username)
    SaveAttribute(node, "LastRecordForEachExpiryOnly", LastRecordForEachExpiryOnly)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Reads only the three fields from a stream over the given bytes; any bytes after them are not
  ''' read.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' The root element is named UserContractDataHistoryRequest after the MessageType, and only its
  ''' markup is returned.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
