Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The load figures of one server.
''' </summary>
Public Class MsgTracePerformance
  Inherits Message

  ''' <summary>
  ''' Version number this class writes. It is passed to the base on both constructors.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public MachineName As String
  Public Group As String
  Public Time As Date
  ''' <summary>
  ''' The Single fields are written by BinaryWriter itself as four little-endian bytes each. The
  ''' strings, Time, Connections and NumberOfCPUs use the 7-bit helpers instead.
  ''' </summary>
  Public AvailableMemory As Single
  ''' <summary>
  ''' Connections is a Long, so it uses Write7BitLong and Read7BitLong rather than the Int helpers.
  ''' </summary>
  Public Connections As Long
  Public CPUUsage As Single
  Public CPUFreqUsage As Single
  Public MemoryUsage As Single
  Public NICBandwidth As Single
  Public NICUsage As Single
  Public NumberOfCPUs As Integer
  Public SystemThreads As Single

  Public Sub New()
    MyBase.New(MessageType.TracePerformance, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.TracePerformance, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Resets everything to empty or zero, with Time at Date.MinValue.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MachineName = ""
    Group = ""
    Time = Date.MinValue
    AvailableMemory = 0.0F
    Connections = 0
    CPUUsage = 0.0F
    CPUFreqUsage = 0.0F
    MemoryUsage = 0.0F
    NICBandwidth = 0.0F
    NICUsage = 0.0F
    NumberOfCPUs = 0
    SystemThreads = 0.0F
  End Sub

  ''' <summary>
  ''' The layout mixes two encodings. Each Single takes a fixed four bytes, while the helper-written
  ''' fields take whatever the helpers emit. For example, changing AvailableMemory to Double would
  ''' need ReadDouble, and every later field would start four bytes further on.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, MachineName)
    WriteShortString(w, Group)
    Write7BitDatetime(w, Time)
    w.Write(AvailableMemory)
    Write7BitLong(w, Connections)
    w.Write(CPUUsage)
    w.Write(CPUFreqUsage)
    w.Write(MemoryUsage)
    w.Write(NICBandwidth)
    w.Write(NICUsage)
    Write7BitInt(w, NumberOfCPUs)
    w.Write(SystemThreads)
  End Sub

  ''' <summary>
  ''' Mirror of WriteFields. Each ReadSingle consumes exactly four bytes, and the helpers consume
  ''' their own encoding, so the reads must stay in the written order.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    MachineName = ReadShortString(r)
    Group = ReadShortString(r)
    Time = Read7BitDatetime(r)
    AvailableMemory = r.ReadSingle
    Connections = Read7BitLong(r)
    CPUUsage = r.ReadSingle
    CPUFreqUsage = r.ReadSingle
    MemoryUsage = r.ReadSingle
    NICBandwidth = r.ReadSingle
    NICUsage = r.ReadSingle
    NumberOfCPUs = Read7BitInt(r)
    SystemThreads = r.ReadSingle
  End Sub

  ''' <summary>
  ''' All twelve attributes are always written, including zero loads and an unset Time.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "MachineName", MachineName)
    SaveAttribute(node, "Group", Group)
    SaveAttribute(node, "Time", Time)
    SaveAttribute(node, "AvailableMemory", AvailableMemory)
    SaveAttribute(node, "Connections", Connections)
    SaveAttribute(node, "CPUUsage", CPUUsage)
    SaveAttribute(node, "CPUFreqUsage", CPUFreqUsage)
    SaveAttribute(node, "MemoryUsage", MemoryUsage)
    SaveAttribute(node, "NICBandwidth", NICBandwidth)
    SaveAttribute(node, "NICUsage", NICUsage)
    SaveAttribute(node, "NumberOfCPUs", NumberOfCPUs)
    SaveAttribute(node, "SystemThreads", SystemThreads)
  End Sub

  ''' <summary>
  ''' UTF-8 BinaryWriter over a new MemoryStream. ToArray returns the finished body.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' The whole buffer is handed to ReadFields.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' A single element named by the message type; only its markup is returned.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
