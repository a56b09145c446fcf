Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A market's open, high and low prices of the trading day.
''' </summary>
Public Class MsgMarketHighLowD
  Inherits MsgMarketBase

  ''' <summary>
  ''' Version stamped on new messages; the data constructor passes the received version as well.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public Time As Date
  Public TradeDate As Date
  ''' <summary>
  ''' Each price may be absent; an absent price is written through WritePrice and left out of the
  ''' XML.
  ''' </summary>
  Public OpenPrice As Price?
  Public HighPrice As Price?
  Public LowPrice As Price?

  Public Sub New()
    MyBase.New(MessageType.MarketHighLow, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketHighLow, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' A copy of another message of this kind, to be changed without touching the original.
  ''' </summary>
  Public Sub New(ByVal poSource As MsgMarketHighLowD)
    ' Runs the parameterless constructor first, so a Nothing source gives a message with its
    ' default values.
    Me.New()
    If poSource Is Nothing Then Return
    Dim loStream As New MemoryStream
    ' The copy goes through the binary form: the source writes its fields, and this instance reads
    ' them back. Only fields that WriteFields handles are copied.
    poSource.WriteFields(New BinaryWriter(loStream, Encoding.UTF8))
    ' Rewinds the stream; without this the reader would start at the end of the written data and
    ' find nothing to read.
    loStream.Position = 0
    ReadFields(New BinaryReader(loStream, Encoding.UTF8))
  End Sub

  Protected Overrides Sub InitMessageData()
    MarketID = ""
    MarketIdent = 0
    Time = Date.MinValue
    TradeDate = Date.MinValue
    OpenPrice = Nothing
    HighPrice = Nothing
    LowPrice = Nothing
  End Sub

  ''' <summary>
  ''' Layout: market ID, ident, two timestamps, then the open, high and low prices. ReadFields and
  ''' the copy constructor both depend on this order.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, MarketID)
    Write7BitInt(w, MarketIdent)
    Write7BitDatetime(w, Time)
    Write7BitDatetime(w, TradeDate)
    WritePrice(w, OpenPrice)
    WritePrice(w, HighPrice)
    WritePrice(w, LowPrice)
  End Sub

  ''' <summary>
  ''' Reads in the same order WriteFields writes. The copy constructor uses this method too.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    MarketID = ReadShortString(r)
    MarketIdent = Read7BitInt(r)
    Time = Read7BitDatetime(r)
    TradeDate = Read7BitDatetime(r)
    OpenPrice = ReadPrice(r)
    HighPrice = ReadPrice(r)
    LowPrice = ReadPrice(r)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "MarketIdent", MarketIdent)
    SaveAttribute(node, "Time", Time)
    SaveAttribute(node, "TradeDate", TradeDate)
    ' Absent prices produce no attribute, so a reader of the XML must treat a missing attribute as
    ' no price.
    If OpenPrice IsNot Nothing Then SaveAttribute(node, "OpenPrice", OpenPrice.ToString)
    If HighPrice IsNot Nothing Then SaveAttribute(node, "HighPrice", HighPrice.ToString)
    If LowPrice IsNot Nothing Then SaveAttribute(node, "LowPrice", LowPrice.ToString)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    ' The data is read from its first byte, with the encoding that BuildMessageBytes uses.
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
