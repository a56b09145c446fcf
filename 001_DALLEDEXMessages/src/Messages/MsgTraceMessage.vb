Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A trace line of a server.
''' </summary>
Public Class MsgTraceMessage
  Inherits Message

  ''' <summary>
  ''' Version number this class writes. It is passed to the base on both constructors.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public MessageID As String
  Public MachineName As String
  Public TraceFile As String
  Public Time As Date
  Public Thread As String
  ''' <summary>
  ''' This field shares its name with the base class Message. Inside this class, the bare name
  ''' Message therefore refers to this string field.
  ''' </summary>
  Public Message As String
  Public Category As String
  Public IsCloudLogging As Boolean
  Public ServerType As String

  Public Sub New()
    MyBase.New(MessageType.TraceMessage, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.TraceMessage, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Empty state: every string is "", Time is Date.MinValue, and IsCloudLogging is False.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MessageID = ""
    MachineName = ""
    TraceFile = ""
    Time = Date.MinValue
    Thread = ""
    Message = ""
    Category = ""
    IsCloudLogging = False
    ServerType = ""
  End Sub

  ''' <summary>
  ''' The binary order is three strings, the time, three more strings, the flag, then ServerType.
  ''' ReadFields must follow it exactly, because nothing in the bytes names a field.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, MessageID)
    WriteShortString(w, MachineName)
    WriteShortString(w, TraceFile)
    Write7BitDatetime(w, Time)
    WriteShortString(w, Thread)
    WriteShortString(w, Message)
    WriteShortString(w, Category)
    ' The Boolean sits between strings. Moving it, or reading it with a different helper, would
    ' shift where ServerType starts.
    WriteBoolean(w, IsCloudLogging)
    WriteShortString(w, ServerType)
  End Sub

  ''' <summary>
  ''' Mirror of WriteFields. Any bytes after ServerType are left unread.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    MessageID = ReadShortString(r)
    MachineName = ReadShortString(r)
    TraceFile = ReadShortString(r)
    Time = Read7BitDatetime(r)
    Thread = ReadShortString(r)
    Message = ReadShortString(r)
    Category = ReadShortString(r)
    IsCloudLogging = ReadBoolean(r)
    ServerType = ReadShortString(r)
  End Sub

  ''' <summary>
  ''' All nine attributes are always written, including empty strings and a Time still at
  ''' Date.MinValue. A missing value therefore still appears in the XML.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "MessageID", MessageID)
    SaveAttribute(node, "MachineName", MachineName)
    SaveAttribute(node, "TraceFile", TraceFile)
    SaveAttribute(node, "Time", Time)
    SaveAttribute(node, "Thread", Thread)
    SaveAttribute(node, "Message", Message)
    SaveAttribute(node, "Category", Category)
    SaveAttribute(node, "IsCloudLogging", IsCloudLogging)
    SaveAttribute(node, "ServerType", ServerType)
  End Sub

  ''' <summary>
  ''' UTF-8 BinaryWriter over a new MemoryStream. WriteFields fills it, and ToArray returns every
  ''' byte written.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' The whole buffer goes to ReadFields, which reads only as far as the last field.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' One element named by the message type, returned as its own markup.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
