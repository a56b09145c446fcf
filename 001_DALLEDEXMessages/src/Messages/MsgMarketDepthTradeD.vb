Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A trade in a market.
''' </summary>
Public Class MsgMarketDepthTradeD
  Inherits MsgMarketBase

  ''' <summary>
  ''' Version that the parameterless constructor stamps on new messages; the data constructor also
  ''' passes it to the base, next to the version the received bytes carry.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public Time As Date
  Public TradeDate As Date
  Public LastTradePrice As Price?
  Public LastTradeVolume As Integer
  Public TotalTradedVolume As Integer
  Public TotalTradeCount As Integer
  Public AtBidOrOffer As BidOffer
  Public DueToSpread As Boolean
  Public Delayed As Boolean
  ''' <summary>
  ''' Goes into the binary form only; SaveXMLFields writes no attribute for it.
  ''' </summary>
  Public OrderVolumes As Integer()

  Public Sub New()
    MyBase.New(MessageType.MarketDepthTrade, MessageCategory.Depth, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' Builds a message from received bytes; the sender's version and the payload go to the base,
  ''' with this class's own version beside them.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketDepthTrade, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Resets every field to its empty value; OrderVolumes becomes a zero-length array rather than
  ''' Nothing.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MarketID = ""
    MarketIdent = 0
    Time = Date.MinValue
    TradeDate = Date.MinValue
    LastTradePrice = Nothing
    LastTradeVolume = 0
    TotalTradedVolume = 0
    TotalTradeCount = 0
    AtBidOrOffer = BidOffer.None
    DueToSpread = False
    Delayed = False
    OrderVolumes = New Integer() {}
  End Sub

  ''' <summary>
  ''' The order of these writes is the binary layout of the message, and ReadFields reads the fields
  ''' back in the same order. Adding, removing or moving a field means changing both methods
  ''' together; otherwise every later field is read from the wrong bytes.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, MarketID)
    Write7BitInt(w, MarketIdent)
    Write7BitDatetime(w, Time)
    Write7BitDatetime(w, TradeDate)
    WritePrice(w, LastTradePrice)
    Write7BitInt(w, LastTradeVolume)
    Write7BitInt(w, TotalTradedVolume)
    Write7BitInt(w, TotalTradeCount)
    ' The enum goes out as its integer value, so renumbering BidOffer members changes what older
    ' readers decode.
    Write7BitInt(w, CInt(AtBidOrOffer))
    WriteBoolean(w, DueToSpread)
    WriteBoolean(w, Delayed)
    WriteIntArray(w, OrderVolumes)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    MarketID = ReadShortString(r)
    MarketIdent = Read7BitInt(r)
    Time = Read7BitDatetime(r)
    TradeDate = Read7BitDatetime(r)
    LastTradePrice = ReadPrice(r)
    LastTradeVolume = Read7BitInt(r)
    TotalTradedVolume = Read7BitInt(r)
    TotalTradeCount = Read7BitInt(r)
    ' CType does not check the number, so a value with no BidOffer member is kept as it is.
    AtBidOrOffer = CType(Read7BitInt(r), BidOffer)
    DueToSpread = ReadBoolean(r)
    Delayed = ReadBoolean(r)
    OrderVolumes = ReadIntArray(r)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "MarketIdent", MarketIdent)
    SaveAttribute(node, "Time", Time)
    SaveAttribute(node, "TradeDate", TradeDate)
    ' A missing price leaves the attribute out entirely rather than writing an empty one.
    If LastTradePrice IsNot Nothing Then SaveAttribute(node, "LastTradePrice", LastTradePrice.ToString)
    SaveAttribute(node, "LastTradeVolume", LastTradeVolume)
    SaveAttribute(node, "TotalTradedVolume", TotalTradedVolume)
    SaveAttribute(node, "TotalTradeCount", TotalTradeCount)
    SaveAttribute(node, "AtBidOrOffer", AtBidOrOffer.ToString)
    SaveAttribute(node, "DueToSpread", DueToSpread)
    SaveAttribute(node, "Delayed", Delayed)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    ' The writer's UTF8 encoding must match the reader's in ParseMessageBytes, so that strings
    ' written here decode the same there.
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    ' The root element is named after the message type and holds each field as an attribute; only
    ' that element's markup is returned.
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
