Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml

''' <summary>
''' Sent on a quiet connection; answered with MsgHeartbeatResponse carrying the same TimeStamp.
''' </summary>
Public Class MsgHeartbeat
  Inherits Message

  ''' <summary>
  ''' The version this class writes. The parsing constructor passes it to the base next to the
  ''' version the received bytes carry.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' BuildMessageBytes writes this as 8 bytes and then LastPingTime as 4, so a heartbeat body is
  ''' always 12 bytes.
  ''' </summary>
  Public TimeStamp As Long
  Public LastPingTime As Integer

  Public Sub New()
    MyBase.New(MessageType.Heartbeat, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.Heartbeat, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' BinaryWriter writes little-endian. For example, TimeStamp 1 and LastPingTime 2 give 01 00 00
  ''' 00 00 00 00 00 02 00 00 00.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)
    loWriter.Write(TimeStamp)
    loWriter.Write(LastPingTime)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Reads the fields in the order BuildMessageBytes wrote them. A body shorter than 12 bytes makes
  ''' BinaryReader throw EndOfStreamException.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loReader As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    TimeStamp = loReader.ReadInt64
    LastPingTime = loReader.ReadInt32
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    ' Both values are numbers, so they go straight into the attribute text without escaping.
    Return String.Format("<{0} TimeStamp=""{1}"" LastPingTime=""{2}""></{0}>", MessageType.ToString, TimeStamp, LastPingTime)
  End Function
End Class

''' <summary>
''' The response body is only the 8-byte TimeStamp, so the heartbeat's LastPingTime is not sent
''' back.
''' </summary>
Public Class MsgHeartbeatResponse
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public TimeStamp As Long

  Public Sub New()
    MyBase.New(MessageType.HeartbeatResponse, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.HeartbeatResponse, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' The result is 8 bytes: TimeStamp, little-endian.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)
    loWriter.Write(TimeStamp)
    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loReader As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    TimeStamp = loReader.ReadInt64
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Return String.Format("<{0} TimeStamp=""{1}""></{0}>", MessageType.ToString, TimeStamp)
  End Function
End Class

''' <summary>
''' Tells the other end that this end is closing the connection. No body.
''' </summary>
Public Class MsgDisconnecting
  Inherits Message

  ''' <summary>
  ''' Overrides none of the build, parse or XML methods, so the base class's handling of an empty
  ''' body applies.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public Sub New()
    MyBase.New(MessageType.ControlDisconnecting, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.ControlDisconnecting, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub
End Class

''' <summary>
''' Sent by each end after connecting: who it is.
''' </summary>
Public Class MsgConnectionSettings
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' Each string goes through WriteShortString and ReadShortString. Application goes through the
  ''' 7-bit integer helpers as its enum number.
  ''' </summary>
  Public SessionID As String
  Public Application As Application
  Public ServerName As String
  Public ProcessID As String
  Public DebuggerIsAttached As Boolean

  Public Sub New()
    MyBase.New(MessageType.ConnectionSettings, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.ConnectionSettings, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Describes the local end: machine name, process id as text, and whether a debugger is attached.
  ''' ParseMessageBytes assigns all five fields, so a received message replaces these values.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    SessionID = ""
    Application = Messages.Application.Unknown
    ServerName = Environment.MachineName
    ProcessID = Process.GetCurrentProcess.Id.ToString
    DebuggerIsAttached = Debugger.IsAttached
  End Sub

  ''' <summary>
  ''' The field order here must match ParseMessageBytes exactly, because nothing on the wire marks
  ''' which field is which. For example, Application.T4APIPlus goes out as the integer 3.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)
    WriteShortString(loWriter, SessionID)
    Write7BitInt(loWriter, Application)
    WriteShortString(loWriter, ServerName)
    WriteShortString(loWriter, ProcessID)
    WriteBoolean(loWriter, DebuggerIsAttached)
    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loReader As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    SessionID = ReadShortString(loReader)
    ' CType does not check that the number is a defined Application value, so an unlisted number
    ' stays as that number.
    Application = CType(Read7BitInt(loReader), Application)
    ServerName = ReadShortString(loReader)
    ProcessID = ReadShortString(loReader)
    DebuggerIsAttached = ReadBoolean(loReader)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    ' The string fields are written as attributes of a DOM node through SaveAttribute rather than
    ' pasted into a format string.
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveAttribute(node, "SessionID", SessionID)
    SaveAttribute(node, "Application", Application.ToString)
    SaveAttribute(node, "ServerName", ServerName)
    SaveAttribute(node, "ProcessID", ProcessID)
    SaveAttribute(node, "DebuggerIsAttached", DebuggerIsAttached)
    Return node.OuterXml
  End Function
End Class

''' <summary>
''' A batch of messages (a MessageArray's bytes) compressed with Deflate.
''' </summary>
Public Class MsgCompressed
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' Holds the batch. Compress sets it directly, InitMessageData gives it an empty MessageArray,
  ''' and ParseMessageBytes replaces it with the decompressed one.
  ''' </summary>
  Private moArray As MessageArray

  Public Sub New()
    MyBase.New(MessageType.Compressed, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.Compressed, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Packs the messages into one compressed message.
  ''' </summary>
  Public Shared Function Compress(ByVal poMessages As ICollection) As Message
    ' Nothing is compressed here. The deflate step runs only when BuildMessageBytes produces the
    ' bytes.
    Dim loMsg As New MsgCompressed
    loMsg.moArray = New MessageArray(poMessages)
    Return loMsg
  End Function

  ''' <summary>
  ''' The unpacked batch.
  ''' </summary>
  Public ReadOnly Property Message As MessageArray
    Get
      Return moArray
    End Get
  End Property

  Protected Overrides Sub InitMessageData()
    moArray = New MessageArray
  End Sub

  ''' <summary>
  ''' Layout: the batch's MessageVersion, the Int32 uncompressed length, then deflate data. For a
  ''' 1000-byte batch, 6 header bytes precede the compressed block and the length field reads 1000.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim lbData() As Byte = moArray.Bytes
    Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)
    loWriter.Write(moArray.MessageVersion)
    loWriter.Write(lbData.Length)
    ' Flushing puts the header into the stream before DeflateStream writes after it on the same
    ' stream.
    loWriter.Flush()
    ' leaveOpen is True so loStream stays usable after the Using. Disposing the DeflateStream
    ' writes its final block, so ToArray must come after End Using.
    Using loZip As New DeflateStream(loStream, CompressionMode.Compress, True)
      loZip.Write(lbData, 0, lbData.Length)
    End Using
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Reads the header back as Int16 and Int32, then inflates exactly liLength bytes.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loStream As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(loStream, Encoding.UTF8)
    Dim liVersion As Short = loReader.ReadInt16
    Dim liLength As Integer = loReader.ReadInt32
    Dim lbData(liLength - 1) As Byte
    Using loZip As New DeflateStream(loStream, CompressionMode.Decompress)
      Dim liRead As Integer = 0
      ' Read may return fewer bytes than asked, so the loop keeps reading until liLength bytes are
      ' in. A zero return means the deflate data ran out before that. A length of 0 gives an empty
      ' array and skips the loop.
      Do While liRead < liLength
        Dim liCount As Integer = loZip.Read(lbData, liRead, liLength - liRead)
        If liCount <= 0 Then Throw New InvalidDataException("Compressed message ends early.")
        liRead += liCount
      Loop
    End Using
    moArray = New MessageArray(liVersion, lbData)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    ' The batch's own XML becomes the children of this element.
    node.InnerXml = moArray.ToXML
    Return node.OuterXml
  End Function
End Class

''' <summary>
''' A snapshot of another message's type, version and bytes, for the send queue. The bytes are
''' not parsed.
''' </summary>
Public Class MsgBinaryClone
  Inherits Message

  Public Sub New(ByVal poMessage As Message)
    ' The bytes are taken first: building them sets the version they were built with.
    Me.New(poMessage, poMessage.Bytes)
  End Sub

  Private Sub New(ByVal poMessage As Message, ByVal pbData() As Byte)
    ' The clone keeps the source's type, category and version, and the bytes taken in the public
    ' constructor become its body.
    MyBase.New(poMessage.MessageType, poMessage.MessageCategory, poMessage.MessageVersion, poMessage.MessageVersion, pbData, False, True)
    Original = poMessage
  End Sub

  ''' <summary>
  ''' The message the clone was taken from.
  ''' </summary>
  Public ReadOnly Original As Message

  ''' <summary>
  ''' The log shows the original message's parsed fields instead of the unparsed bytes. Without an
  ''' original, the base form is used.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    If Original IsNot Nothing Then Return Original.ToXML
    Return MyBase.BuildMessageXML
  End Function

  ''' <summary>
  ''' The log hides what the original message hides (a login's password).
  ''' </summary>
  Public Overrides Function GetScrubbedBytes(ByVal pbData() As Byte) As Byte()
    If Original IsNot Nothing Then Return Original.GetScrubbedBytes(pbData)
    Return MyBase.GetScrubbedBytes(pbData)
  End Function
End Class

''' <summary>
''' Bytes received on a raw socket, passed on as they came.
''' </summary>
Public Class MsgRawData
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' BuildMessageBytes returns this same array and ParseMessageBytes stores the received array
  ''' itself. Data and the message body are therefore one array, not copies.
  ''' </summary>
  Public Data As Byte()

  ''' <summary>
  ''' With only bytes given, this class's version stands for both the received and the current
  ''' version.
  ''' </summary>
  Public Sub New(ByVal pbData() As Byte)
    MyBase.New(MessageType.RawData, MessageCategory.Misc, mciMessageVersion, mciMessageVersion, pbData)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.RawData, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    Data = New Byte() {}
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Return Data
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Data = pbData
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    ' Only the byte count is logged, not the contents.
    Return String.Format("<{0} Length=""{1}""></{0}>", MessageType.ToString, Data.Length)
  End Function
End Class
