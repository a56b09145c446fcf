Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' One part of a message too large for one frame; PartitionUtil joins the parts.
''' </summary>
Public Class MsgPartitioned
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public PartitionID As String
  Public PartIndex As Integer
  Public PartCount As Integer
  ''' <summary>
  ''' InnerType and InnerVersion are written with BinaryWriter.Write as fixed two-byte little-endian
  ''' Int16 values, not in the 7-bit form used for the index and count.
  ''' </summary>
  Public InnerType As Short
  Public InnerVersion As Short
  ''' <summary>
  ''' Slice of the inner message's bytes; defaults to an empty array rather than Nothing.
  ''' </summary>
  Public Data As Byte()

  Public Sub New()
    MyBase.New(MessageType.Partitioned, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.Partitioned, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Derives from Message directly, so there is no base reset to call here.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    PartitionID = ""
    PartIndex = 0
    PartCount = 0
    InnerType = 0
    InnerVersion = 0
    Data = New Byte() {}
  End Sub

  ''' <summary>
  ''' Order must match ReadFields: ID, index, count, the two Int16 values, then Data last.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, PartitionID)
    Write7BitInt(w, PartIndex)
    Write7BitInt(w, PartCount)
    w.Write(InnerType)
    w.Write(InnerVersion)
    WriteByteArray(w, Data)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    PartitionID = ReadShortString(r)
    PartIndex = Read7BitInt(r)
    PartCount = Read7BitInt(r)
    ' ReadInt16 throws EndOfStreamException when fewer than two bytes remain, so a truncated part
    ' fails here.
    InnerType = r.ReadInt16
    InnerVersion = r.ReadInt16
    Data = ReadByteArray(r)
  End Sub

  ''' <summary>
  ''' Data is not added as an attribute, so the XML form shows which part of which message this is
  ''' but not the payload.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "PartitionID", PartitionID)
    SaveAttribute(node, "PartIndex", PartIndex)
    SaveAttribute(node, "PartCount", PartCount)
    SaveAttribute(node, "InnerType", InnerType)
    SaveAttribute(node, "InnerVersion", InnerVersion)
  End Sub

  ''' <summary>
  ''' Serializes header and payload into one array through WriteFields.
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
  ''' Element is named after MessageType, here Partitioned.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
