Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The traffic figures and state of one server link.
''' </summary>
Public Class MsgTracePortStatus
  Inherits Message

  ''' <summary>
  ''' Version number this class writes. It is passed to the base on both constructors.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public PortName As String
  Public Group As String
  Public Time As Date
  ''' <summary>
  ''' An enum field, carried on the wire as its integer value and in XML as its name.
  ''' </summary>
  Public PortStatus As PortStatus
  ''' <summary>
  ''' The traffic figures are Long values, sent with Write7BitLong and read back with Read7BitLong
  ''' in declaration order.
  ''' </summary>
  Public InOctetsPerSecond As Long
  Public OutOctetsPerSecond As Long
  Public InUPacketsPerSecond As Long
  Public OutUPacketsPerSecond As Long
  Public InMPacketsPerSecond As Long
  Public OutMPacketsPerSecond As Long
  Public OutQueueDropsPerSecond As Long
  Public OctetPerSecondLimit As Long

  Public Sub New()
    MyBase.New(MessageType.TracePortStatus, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.TracePortStatus, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Resets the strings to "", Time to Date.MinValue, the status to Unknown, and every counter to
  ''' zero.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    PortName = ""
    Group = ""
    Time = Date.MinValue
    PortStatus = PortStatus.Unknown
    InOctetsPerSecond = 0
    OutOctetsPerSecond = 0
    InUPacketsPerSecond = 0
    OutUPacketsPerSecond = 0
    InMPacketsPerSecond = 0
    OutMPacketsPerSecond = 0
    OutQueueDropsPerSecond = 0
    OctetPerSecondLimit = 0
  End Sub

  ''' <summary>
  ''' Binary order: two strings, the time, the status as an integer, then the eight Long counters.
  ''' ReadFields must follow it exactly.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, PortName)
    WriteShortString(w, Group)
    Write7BitDatetime(w, Time)
    ' The enum is narrowed with CInt and written as a 7-bit int. The numeric values of PortStatus
    ' members are therefore the wire format, and renumbering them changes what existing messages
    ' decode to.
    Write7BitInt(w, CInt(PortStatus))
    Write7BitLong(w, InOctetsPerSecond)
    Write7BitLong(w, OutOctetsPerSecond)
    Write7BitLong(w, InUPacketsPerSecond)
    Write7BitLong(w, OutUPacketsPerSecond)
    Write7BitLong(w, InMPacketsPerSecond)
    Write7BitLong(w, OutMPacketsPerSecond)
    Write7BitLong(w, OutQueueDropsPerSecond)
    Write7BitLong(w, OctetPerSecondLimit)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    PortName = ReadShortString(r)
    Group = ReadShortString(r)
    Time = Read7BitDatetime(r)
    ' CType does not check that the number matches a defined member. A value with no member is
    ' kept as that number.
    PortStatus = CType(Read7BitInt(r), PortStatus)
    InOctetsPerSecond = Read7BitLong(r)
    OutOctetsPerSecond = Read7BitLong(r)
    InUPacketsPerSecond = Read7BitLong(r)
    OutUPacketsPerSecond = Read7BitLong(r)
    InMPacketsPerSecond = Read7BitLong(r)
    OutMPacketsPerSecond = Read7BitLong(r)
    OutQueueDropsPerSecond = Read7BitLong(r)
    OctetPerSecondLimit = Read7BitLong(r)
  End Sub

  ''' <summary>
  ''' Every attribute is always written. The status uses ToString, which gives the member name, or
  ''' just the digits for a number with no member; a hypothetical undefined value 7 would appear as
  ''' "7".
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "PortName", PortName)
    SaveAttribute(node, "Group", Group)
    SaveAttribute(node, "Time", Time)
    SaveAttribute(node, "PortStatus", PortStatus.ToString)
    SaveAttribute(node, "InOctetsPerSecond", InOctetsPerSecond)
    SaveAttribute(node, "OutOctetsPerSecond", OutOctetsPerSecond)
    SaveAttribute(node, "InUPacketsPerSecond", InUPacketsPerSecond)
    SaveAttribute(node, "OutUPacketsPerSecond", OutUPacketsPerSecond)
    SaveAttribute(node, "InMPacketsPerSecond", InMPacketsPerSecond)
    SaveAttribute(node, "OutMPacketsPerSecond", OutMPacketsPerSecond)
    SaveAttribute(node, "OutQueueDropsPerSecond", OutQueueDropsPerSecond)
    SaveAttribute(node, "OctetPerSecondLimit", OctetPerSecondLimit)
  End Sub

  ''' <summary>
  ''' UTF-8 BinaryWriter over a new MemoryStream. ToArray returns every byte written.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' The whole buffer is handed to ReadFields; bytes after OctetPerSecondLimit are not read.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' A single element named by the message type, returned as its own markup without a declaration.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
