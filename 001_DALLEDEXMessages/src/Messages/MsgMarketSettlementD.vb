Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A market's settlement, held settlement, open interest, cleared volume, VWAP and implied prices.
''' </summary>
Public Class MsgMarketSettlementD
  Inherits MsgMarketBase

  ''' <summary>
  ''' Version this class writes. The second constructor passes it to the base beside the version the
  ''' bytes were sent with.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public ExchangeID As String
  Public Time As Date
  Public TradeDate As Date
  ''' <summary>
  ''' Each price is nullable and Nothing means no price. Dates have no such state, so Date.MinValue
  ''' stands for unset, as InitMessageData sets it.
  ''' </summary>
  Public SettlementPrice As Price?
  Public SettlementTime As Date
  Public SettlementTradeDate As Date
  Public SettlementHeldPrice As Price?
  Public SettlementHeldTime As Date
  Public SettlementHeldTradeDate As Date
  ''' <summary>
  ''' OpenInterest and PrevOpenInterest each carry their own time and trade date, so the current and
  ''' previous figures can come from different days.
  ''' </summary>
  Public OpenInterest As Integer
  Public OpenInterestChanged As Boolean
  Public OpenInterestTime As Date
  Public OpenInterestTradeDate As Date
  Public PrevOpenInterest As Integer
  Public PrevOpenInterestTime As Date
  Public PrevOpenInterestTradeDate As Date
  Public ClearedVolume As Integer
  Public ClearedVolumeTime As Date
  Public ClearedVolumeTradeDate As Date
  Public VWAPrice As Price?
  Public VWAPTime As Date
  Public VWAPTradeDate As Date
  Public ImpliedPrice As Price?
  Public ImpliedHeldPrice As Price?
  Public ImpliedTime As Date

  ''' <summary>
  ''' An empty message of this type at the version this class writes.
  ''' </summary>
  Public Sub New()
    MyBase.New(MessageType.MarketSettlement, MessageCategory.Depth, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' Takes the received body with the version it was written at; the base is given both versions
  ''' and the bytes.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketSettlement, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' A copy of another message of this kind, to be changed without touching the original.
  ''' </summary>
  Public Sub New(ByVal poSource As MsgMarketSettlementD)
    ' The new message starts empty, so a Nothing source gives an empty message.
    Me.New()
    If poSource Is Nothing Then Return
    ' The copy runs through this class's own binary form: WriteFields into memory, then ReadFields
    ' back. Every field is copied exactly as it would travel, and a field left out of WriteFields
    ' or ReadFields is left out of the copy too.
    Dim loStream As New MemoryStream
    poSource.WriteFields(New BinaryWriter(loStream, Encoding.UTF8))
    ' Rewinding is needed because writing leaves the position at the end; ReadFields would
    ' otherwise start at end of stream and fail.
    loStream.Position = 0
    ReadFields(New BinaryReader(loStream, Encoding.UTF8))
  End Sub

  ''' <summary>
  ''' Resets every field to its empty value: "" for text, 0 for counts, Nothing for prices,
  ''' Date.MinValue for dates and False for the flag.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MarketID = ""
    MarketIdent = 0
    ExchangeID = ""
    Time = Date.MinValue
    TradeDate = Date.MinValue
    SettlementPrice = Nothing
    SettlementTime = Date.MinValue
    SettlementTradeDate = Date.MinValue
    SettlementHeldPrice = Nothing
    SettlementHeldTime = Date.MinValue
    SettlementHeldTradeDate = Date.MinValue
    OpenInterest = 0
    OpenInterestChanged = False
    OpenInterestTime = Date.MinValue
    OpenInterestTradeDate = Date.MinValue
    PrevOpenInterest = 0
    PrevOpenInterestTime = Date.MinValue
    PrevOpenInterestTradeDate = Date.MinValue
    ClearedVolume = 0
    ClearedVolumeTime = Date.MinValue
    ClearedVolumeTradeDate = Date.MinValue
    VWAPrice = Nothing
    VWAPTime = Date.MinValue
    VWAPTradeDate = Date.MinValue
    ImpliedPrice = Nothing
    ImpliedHeldPrice = Nothing
    ImpliedTime = Date.MinValue
  End Sub

  ''' <summary>
  ''' The order of these writes is the wire format. ReadFields must read the same fields in the same
  ''' order, or every later field is read from the wrong bytes.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, MarketID)
    Write7BitInt(w, MarketIdent)
    WriteShortString(w, ExchangeID)
    Write7BitDatetime(w, Time)
    Write7BitDatetime(w, TradeDate)
    WritePrice(w, SettlementPrice)
    Write7BitDatetime(w, SettlementTime)
    Write7BitDatetime(w, SettlementTradeDate)
    WritePrice(w, SettlementHeldPrice)
    Write7BitDatetime(w, SettlementHeldTime)
    Write7BitDatetime(w, SettlementHeldTradeDate)
    Write7BitInt(w, OpenInterest)
    WriteBoolean(w, OpenInterestChanged)
    Write7BitDatetime(w, OpenInterestTime)
    Write7BitDatetime(w, OpenInterestTradeDate)
    Write7BitInt(w, PrevOpenInterest)
    Write7BitDatetime(w, PrevOpenInterestTime)
    Write7BitDatetime(w, PrevOpenInterestTradeDate)
    Write7BitInt(w, ClearedVolume)
    Write7BitDatetime(w, ClearedVolumeTime)
    Write7BitDatetime(w, ClearedVolumeTradeDate)
    WritePrice(w, VWAPrice)
    Write7BitDatetime(w, VWAPTime)
    Write7BitDatetime(w, VWAPTradeDate)
    WritePrice(w, ImpliedPrice)
    WritePrice(w, ImpliedHeldPrice)
    Write7BitDatetime(w, ImpliedTime)
  End Sub

  ''' <summary>
  ''' Mirrors WriteFields field for field, in the same order. Each field is overwritten, so nothing
  ''' left from before survives a read.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    MarketID = ReadShortString(r)
    MarketIdent = Read7BitInt(r)
    ExchangeID = ReadShortString(r)
    Time = Read7BitDatetime(r)
    TradeDate = Read7BitDatetime(r)
    SettlementPrice = ReadPrice(r)
    SettlementTime = Read7BitDatetime(r)
    SettlementTradeDate = Read7BitDatetime(r)
    SettlementHeldPrice = ReadPrice(r)
    SettlementHeldTime = Read7BitDatetime(r)
    SettlementHeldTradeDate = Read7BitDatetime(r)
    OpenInterest = Read7BitInt(r)
    OpenInterestChanged = ReadBoolean(r)
    OpenInterestTime = Read7BitDatetime(r)
    OpenInterestTradeDate = Read7BitDatetime(r)
    PrevOpenInterest = Read7BitInt(r)
    PrevOpenInterestTime = Read7BitDatetime(r)
    PrevOpenInterestTradeDate = Read7BitDatetime(r)
    ClearedVolume = Read7BitInt(r)
    ClearedVolumeTime = Read7BitDatetime(r)
    ClearedVolumeTradeDate = Read7BitDatetime(r)
    VWAPrice = ReadPrice(r)
    VWAPTime = Read7BitDatetime(r)
    VWAPTradeDate = Read7BitDatetime(r)
    ImpliedPrice = ReadPrice(r)
    ImpliedHeldPrice = ReadPrice(r)
    ImpliedTime = Read7BitDatetime(r)
  End Sub

  ''' <summary>
  ''' The four nullable prices become attributes only when set, so a missing attribute means no
  ''' price. Dates and counts are always written, even at Date.MinValue or 0.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "MarketIdent", MarketIdent)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "Time", Time)
    SaveAttribute(node, "TradeDate", TradeDate)
    If SettlementPrice IsNot Nothing Then SaveAttribute(node, "SettlementPrice", SettlementPrice.ToString)
    SaveAttribute(node, "SettlementTime", SettlementTime)
    SaveAttribute(node, "SettlementTradeDate", SettlementTradeDate)
    If SettlementHeldPrice IsNot Nothing Then SaveAttribute(node, "SettlementHeldPrice", SettlementHeldPrice.ToString)
    SaveAttribute(node, "SettlementHeldTime", SettlementHeldTime)
    SaveAttribute(node, "SettlementHeldTradeDate", SettlementHeldTradeDate)
    SaveAttribute(node, "OpenInterest", OpenInterest)
    SaveAttribute(node, "OpenInterestChanged", OpenInterestChanged)
    SaveAttribute(node, "OpenInterestTime", OpenInterestTime)
    SaveAttribute(node, "OpenInterestTradeDate", OpenInterestTradeDate)
    SaveAttribute(node, "PrevOpenInterest", PrevOpenInterest)
    SaveAttribute(node, "PrevOpenInterestTime", PrevOpenInterestTime)
    SaveAttribute(node, "PrevOpenInterestTradeDate", PrevOpenInterestTradeDate)
    SaveAttribute(node, "ClearedVolume", ClearedVolume)
    SaveAttribute(node, "ClearedVolumeTime", ClearedVolumeTime)
    SaveAttribute(node, "ClearedVolumeTradeDate", ClearedVolumeTradeDate)
    If VWAPrice IsNot Nothing Then SaveAttribute(node, "VWAPrice", VWAPrice.ToString)
    SaveAttribute(node, "VWAPTime", VWAPTime)
    SaveAttribute(node, "VWAPTradeDate", VWAPTradeDate)
    If ImpliedPrice IsNot Nothing Then SaveAttribute(node, "ImpliedPrice", ImpliedPrice.ToString)
    If ImpliedHeldPrice IsNot Nothing Then SaveAttribute(node, "ImpliedHeldPrice", ImpliedHeldPrice.ToString)
    SaveAttribute(node, "ImpliedTime", ImpliedTime)
  End Sub

  ''' <summary>
  ''' The body is exactly what WriteFields produces. ToArray returns only the bytes written, not the
  ''' stream's spare capacity.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Reads the fields from the start of the body. Bytes after the last field are left unread.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' One element named after the message type, with the fields as attributes. OuterXml returns that
  ''' element alone.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
