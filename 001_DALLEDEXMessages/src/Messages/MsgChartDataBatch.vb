Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Chart data of a market, one item per trade date.
''' </summary>
Public Class MsgChartDataBatch
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public RequestID As String
  Public ExchangeID As String
  Public ContractID As String
  Public MarketID As String
  ''' <summary>
  ''' Stored by number in the bytes and by name in the XML.
  ''' </summary>
  Public DataType As ChartDataType
  Public TradeDateStart As Date
  Public TradeDateEnd As Date
  Public SessionStartTime As Date
  Public SessionEndTime As Date
  Public Status As Integer
  ''' <summary>
  ''' Written as a plain 7-bit integer; this class gives its bits no meaning.
  ''' </summary>
  Public Flags As Integer
  Public Expired As Boolean
  Public CacheGenerationDate As Date
  ''' <summary>
  ''' Starts empty on InitMessageData and is replaced by a new list on every ReadFields, so parsing
  ''' never appends to older entries.
  ''' </summary>
  Public BatchData As List(Of MsgChartDataBatch.MarketData)

  Public Sub New()
    MyBase.New(MessageType.ChartDataBatch, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.ChartDataBatch, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Public Class MarketData
    Public MarketID As String = ""
    Public TradeDate As Date = Date.MinValue
    Public TTV As Integer = 0
    ''' <summary>
    ''' Defaults to enum value 0, whichever member that is.
    ''' </summary>
    Public DataFormat As ChartDataFormat = CType(0, ChartDataFormat)
    Public Data As String = ""
    Public BinData As Byte() = New Byte() {}

    ''' <summary>
    ''' Order is MarketID, TradeDate, TTV, the DataFormat number, Data, then BinData, and Read
    ''' mirrors it. Data and BinData are both always written, even when one of them is empty.
    ''' </summary>
    Public Overridable Sub Write(ByVal w As BinaryWriter)
      WriteShortString(w, MarketID)
      Write7BitDatetime(w, TradeDate)
      Write7BitInt(w, TTV)
      Write7BitInt(w, CInt(DataFormat))
      WriteShortString(w, Data)
      WriteByteArray(w, BinData)
    End Sub

    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      MarketID = ReadShortString(r)
      TradeDate = Read7BitDatetime(r)
      TTV = Read7BitInt(r)
      DataFormat = CType(Read7BitInt(r), ChartDataFormat)
      Data = ReadShortString(r)
      BinData = ReadByteArray(r)
    End Sub

    ''' <summary>
    ''' Data and BinData are left out, so each XML child shows only the market, date, TTV and
    ''' format.
    ''' </summary>
    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "MarketID", MarketID)
      SaveAttribute(node, "TradeDate", TradeDate)
      SaveAttribute(node, "TTV", TTV)
      SaveAttribute(node, "DataFormat", DataFormat.ToString)
    End Sub
  End Class

  Protected Overrides Sub InitMessageData()
    RequestID = ""
    ExchangeID = ""
    ContractID = ""
    MarketID = ""
    DataType = ChartDataType.None
    TradeDateStart = Date.MinValue
    TradeDateEnd = Date.MinValue
    SessionStartTime = Date.MinValue
    SessionEndTime = Date.MinValue
    Status = 0
    Flags = 0
    Expired = False
    CacheGenerationDate = Date.MinValue
    BatchData = New List(Of MsgChartDataBatch.MarketData)
  End Sub

  ''' <summary>
  ''' Thirteen header fields come first, then the entry count, then the entries. Adding a header
  ''' field means changing ReadFields at the same position, or the reader takes the wrong bytes as
  ''' the count.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, RequestID)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    WriteShortString(w, MarketID)
    Write7BitInt(w, CInt(DataType))
    Write7BitDatetime(w, TradeDateStart)
    Write7BitDatetime(w, TradeDateEnd)
    Write7BitDatetime(w, SessionStartTime)
    Write7BitDatetime(w, SessionEndTime)
    Write7BitInt(w, Status)
    Write7BitInt(w, Flags)
    WriteBoolean(w, Expired)
    ' CacheGenerationDate sits between Expired and the count. Moving it on one side only makes the
    ' reader take a date's bytes as the count.
    Write7BitDatetime(w, CacheGenerationDate)
    Write7BitInt(w, BatchData.Count)
    For Each loItem As MsgChartDataBatch.MarketData In BatchData
      loItem.Write(w)
    Next
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    RequestID = ReadShortString(r)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    MarketID = ReadShortString(r)
    DataType = CType(Read7BitInt(r), ChartDataType)
    TradeDateStart = Read7BitDatetime(r)
    TradeDateEnd = Read7BitDatetime(r)
    SessionStartTime = Read7BitDatetime(r)
    SessionEndTime = Read7BitDatetime(r)
    Status = Read7BitInt(r)
    Flags = Read7BitInt(r)
    Expired = ReadBoolean(r)
    CacheGenerationDate = Read7BitDatetime(r)
    BatchData = New List(Of MsgChartDataBatch.MarketData)
    ' The bound is read once. With a count of 2, two MarketData entries are read and added in the
    ' order they were written.
    For i As Integer = 1 To Read7BitInt(r)
      Dim loItem As New MsgChartDataBatch.MarketData
      loItem.Read(r, MessageVersion)
      BatchData.Add(loItem)
    Next
  End Sub

  ''' <summary>
  ''' All thirteen header fields become attributes, with DataType by name. Each batch entry then
  ''' becomes a MarketData child.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "RequestID", RequestID)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "DataType", DataType.ToString)
    SaveAttribute(node, "TradeDateStart", TradeDateStart)
    SaveAttribute(node, "TradeDateEnd", TradeDateEnd)
    SaveAttribute(node, "SessionStartTime", SessionStartTime)
    SaveAttribute(node, "SessionEndTime", SessionEndTime)
    SaveAttribute(node, "Status", Status)
    SaveAttribute(node, "Flags", Flags)
    SaveAttribute(node, "Expired", Expired)
    SaveAttribute(node, "CacheGenerationDate", CacheGenerationDate)
    For Each loItem As MsgChartDataBatch.MarketData In BatchData
      loItem.SaveXML(node, "MarketData")
    Next
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Parsing starts at the first byte of pbData; bytes after the last entry are ignored.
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
