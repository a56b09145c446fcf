Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The chart data of all markets of a contract on a trade date, in one block.
''' </summary>
Public Class MsgChartConsolidatedData
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public RequestID As String
  Public ExchangeID As String
  Public ContractID As String
  Public TradeDate As Date
  Public Status As Integer
  Public Expired As Boolean
  ''' <summary>
  ''' An opaque block, written and read as one byte array and never parsed in this class.
  ''' </summary>
  Public ConsolidatedChartData As Byte()

  Public Sub New()
    MyBase.New(MessageType.ChartConsolidatedData, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.ChartConsolidatedData, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    RequestID = ""
    ExchangeID = ""
    ContractID = ""
    TradeDate = Date.MinValue
    Status = 0
    Expired = False
    ' An empty array rather than Nothing, so a message with no chart data can still be written.
    ConsolidatedChartData = New Byte() {}
  End Sub

  ''' <summary>
  ''' The six header fields come first and the byte array last. ReadFields mirrors this order
  ''' exactly, and each field is read from where the previous one ended.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, RequestID)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    Write7BitDatetime(w, TradeDate)
    Write7BitInt(w, Status)
    WriteBoolean(w, Expired)
    WriteByteArray(w, ConsolidatedChartData)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    RequestID = ReadShortString(r)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    TradeDate = Read7BitDatetime(r)
    Status = Read7BitInt(r)
    Expired = ReadBoolean(r)
    ConsolidatedChartData = ReadByteArray(r)
  End Sub

  ''' <summary>
  ''' ConsolidatedChartData is left out, so the XML shows only the header fields.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "RequestID", RequestID)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
    SaveAttribute(node, "TradeDate", TradeDate)
    SaveAttribute(node, "Status", Status)
    SaveAttribute(node, "Expired", Expired)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Fields are read from the start of pbData; any bytes after the last field are not read.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
