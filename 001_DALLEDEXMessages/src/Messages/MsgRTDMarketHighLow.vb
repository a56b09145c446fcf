Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A market's open, high and low for Excel.
''' </summary>
Public Class MsgRTDMarketHighLow
  Inherits Message

  ''' <summary>
  ''' Version this class writes; the byte constructor passes it to the base next to the
  ''' piMessageVersion it was given.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public ExchangeID As String
  Public ContractID As String
  Public MarketID As String
  Public MarketIdent As Integer
  ''' <summary>
  ''' Any of the three prices may be Nothing; each travels through WritePrice and ReadPrice and is
  ''' left out of the XML when it has no value.
  ''' </summary>
  Public OpenPrice As Price?
  Public HighPrice As Price?
  Public LowPrice As Price?
  ''' <summary>
  ''' Both dates default to Date.MinValue and, unlike the prices, always appear in the binary form
  ''' and the XML.
  ''' </summary>
  Public Time As Date
  Public TradeDate As Date

  Public Sub New()
    MyBase.New(MessageType.RTDMarketHighLow, MessageCategory.RTD, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.RTDMarketHighLow, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    ExchangeID = ""
    ContractID = ""
    MarketID = ""
    MarketIdent = 0
    OpenPrice = Nothing
    HighPrice = Nothing
    LowPrice = Nothing
    Time = Date.MinValue
    TradeDate = Date.MinValue
  End Sub

  ''' <summary>
  ''' Binary layout: three short strings, the integer ident, three prices, then two dates;
  ''' ReadFields consumes them in this same order, so both methods must change together.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    WriteShortString(w, MarketID)
    Write7BitInt(w, MarketIdent)
    WritePrice(w, OpenPrice)
    WritePrice(w, HighPrice)
    WritePrice(w, LowPrice)
    Write7BitDatetime(w, Time)
    Write7BitDatetime(w, TradeDate)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    MarketID = ReadShortString(r)
    MarketIdent = Read7BitInt(r)
    OpenPrice = ReadPrice(r)
    HighPrice = ReadPrice(r)
    LowPrice = ReadPrice(r)
    Time = Read7BitDatetime(r)
    TradeDate = Read7BitDatetime(r)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "MarketIdent", MarketIdent)
    ' An absent price produces no attribute, so the XML shows open, high or low only when a value
    ' exists.
    If OpenPrice IsNot Nothing Then SaveAttribute(node, "OpenPrice", OpenPrice.ToString)
    If HighPrice IsNot Nothing Then SaveAttribute(node, "HighPrice", HighPrice.ToString)
    If LowPrice IsNot Nothing Then SaveAttribute(node, "LowPrice", LowPrice.ToString)
    SaveAttribute(node, "Time", Time)
    SaveAttribute(node, "TradeDate", TradeDate)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Reads from the first byte of pbData; any bytes left after TradeDate are not looked at.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' The root element is named after MessageType and returned through OuterXml, which gives the
  ''' element alone without a declaration.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
