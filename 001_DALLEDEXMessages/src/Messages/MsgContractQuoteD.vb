Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The best quotes of the markets of a contract.
''' </summary>
Public Class MsgContractQuoteD
  Inherits Message

  ''' <summary>
  ''' Version written by the parameterless constructor. It is also passed with the received version
  ''' by the other constructor.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public ExchangeID As String
  Public ContractID As String
  Public RequestID As String
  Public Group As String
  Public ExpiryDate As Integer
  Public StrategyType As StrategyType
  Public Include As SnapshotInclude
  Public Mode As MarketMode
  Public Delayed As Boolean
  Public Sequence As Integer
  ''' <summary>
  ''' InitMessageData and ReadFields always replace this with a new list. WriteFields needs it to be
  ''' non-Nothing for Count.
  ''' </summary>
  Public Quotes As List(Of MsgContractQuoteD.Quote)

  Public Sub New()
    MyBase.New(MessageType.ContractQuoteD, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.ContractQuoteD, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' The quote of one market. Prices are nullable, with Nothing meaning no price, while volumes
  ''' default to 0 and times to Date.MinValue.
  ''' </summary>
  Public Class Quote
    Public MarketID As String = ""
    Public Time As Date = Date.MinValue
    Public Mode As MarketMode = MarketMode.Unknown
    Public Flags As Integer = 0
    Public BidPrice As Price? = Nothing
    Public BidVolume As Integer = 0
    Public BidRealPrice As Price? = Nothing
    Public BidRealVolume As Integer = 0
    Public OfferPrice As Price? = Nothing
    Public OfferVolume As Integer = 0
    Public OfferRealPrice As Price? = Nothing
    Public OfferRealVolume As Integer = 0
    Public BestBidPrice As Price? = Nothing
    Public BestBidVolume As Integer = 0
    Public BestOfferPrice As Price? = Nothing
    Public BestOfferVolume As Integer = 0
    Public LastTradeTime As Date = Date.MinValue
    Public HighLowTime As Date = Date.MinValue
    Public SettlementTime As Date = Date.MinValue
    Public OpenInterestTime As Date = Date.MinValue
    Public PrevOpenInterestTime As Date = Date.MinValue
    Public ClearedVolumeTime As Date = Date.MinValue

    ''' <summary>
    ''' Wire layout of one quote: market, time, mode and flags, then price/volume pairs for bid,
    ''' real bid, offer, real offer, best bid and best offer, then six timestamps. Read must follow
    ''' the same order.
    ''' </summary>
    Public Overridable Sub Write(ByVal w As BinaryWriter)
      WriteShortString(w, MarketID)
      Write7BitDatetime(w, Time)
      Write7BitInt(w, CInt(Mode))
      Write7BitInt(w, Flags)
      ' The nullable price goes to WritePrice unchanged, so encoding Nothing is left to that
      ' helper.
      WritePrice(w, BidPrice)
      Write7BitInt(w, BidVolume)
      WritePrice(w, BidRealPrice)
      Write7BitInt(w, BidRealVolume)
      WritePrice(w, OfferPrice)
      Write7BitInt(w, OfferVolume)
      WritePrice(w, OfferRealPrice)
      Write7BitInt(w, OfferRealVolume)
      WritePrice(w, BestBidPrice)
      Write7BitInt(w, BestBidVolume)
      WritePrice(w, BestOfferPrice)
      Write7BitInt(w, BestOfferVolume)
      Write7BitDatetime(w, LastTradeTime)
      Write7BitDatetime(w, HighLowTime)
      Write7BitDatetime(w, SettlementTime)
      Write7BitDatetime(w, OpenInterestTime)
      Write7BitDatetime(w, PrevOpenInterestTime)
      Write7BitDatetime(w, ClearedVolumeTime)
    End Sub

    ''' <summary>
    ''' Reads in the same order as Write. piVersion carries the message version down to the quote.
    ''' </summary>
    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      MarketID = ReadShortString(r)
      Time = Read7BitDatetime(r)
      ' The cast does not check the value against MarketMode, so unknown numbers are kept.
      Mode = CType(Read7BitInt(r), MarketMode)
      Flags = Read7BitInt(r)
      BidPrice = ReadPrice(r)
      BidVolume = Read7BitInt(r)
      BidRealPrice = ReadPrice(r)
      BidRealVolume = Read7BitInt(r)
      OfferPrice = ReadPrice(r)
      OfferVolume = Read7BitInt(r)
      OfferRealPrice = ReadPrice(r)
      OfferRealVolume = Read7BitInt(r)
      BestBidPrice = ReadPrice(r)
      BestBidVolume = Read7BitInt(r)
      BestOfferPrice = ReadPrice(r)
      BestOfferVolume = Read7BitInt(r)
      LastTradeTime = Read7BitDatetime(r)
      HighLowTime = Read7BitDatetime(r)
      SettlementTime = Read7BitDatetime(r)
      OpenInterestTime = Read7BitDatetime(r)
      PrevOpenInterestTime = Read7BitDatetime(r)
      ClearedVolumeTime = Read7BitDatetime(r)
    End Sub

    ''' <summary>
    ''' Creates a child element named psName under poParent. Times and volumes are always saved,
    ''' even at Date.MinValue or 0.
    ''' </summary>
    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "MarketID", MarketID)
      SaveAttribute(node, "Time", Time)
      SaveAttribute(node, "Mode", Mode.ToString)
      SaveAttribute(node, "Flags", Flags)
      ' Each price attribute is written only when a price is present, so a missing BidPrice
      ' attribute means no price. BidVolume is still written, for example as 0.
      If BidPrice IsNot Nothing Then SaveAttribute(node, "BidPrice", BidPrice.ToString)
      SaveAttribute(node, "BidVolume", BidVolume)
      If BidRealPrice IsNot Nothing Then SaveAttribute(node, "BidRealPrice", BidRealPrice.ToString)
      SaveAttribute(node, "BidRealVolume", BidRealVolume)
      If OfferPrice IsNot Nothing Then SaveAttribute(node, "OfferPrice", OfferPrice.ToString)
      SaveAttribute(node, "OfferVolume", OfferVolume)
      If OfferRealPrice IsNot Nothing Then SaveAttribute(node, "OfferRealPrice", OfferRealPrice.ToString)
      SaveAttribute(node, "OfferRealVolume", OfferRealVolume)
      If BestBidPrice IsNot Nothing Then SaveAttribute(node, "BestBidPrice", BestBidPrice.ToString)
      SaveAttribute(node, "BestBidVolume", BestBidVolume)
      If BestOfferPrice IsNot Nothing Then SaveAttribute(node, "BestOfferPrice", BestOfferPrice.ToString)
      SaveAttribute(node, "BestOfferVolume", BestOfferVolume)
      SaveAttribute(node, "LastTradeTime", LastTradeTime)
      SaveAttribute(node, "HighLowTime", HighLowTime)
      SaveAttribute(node, "SettlementTime", SettlementTime)
      SaveAttribute(node, "OpenInterestTime", OpenInterestTime)
      SaveAttribute(node, "PrevOpenInterestTime", PrevOpenInterestTime)
      SaveAttribute(node, "ClearedVolumeTime", ClearedVolumeTime)
    End Sub
  End Class

  ''' <summary>
  ''' Gives all header fields empty values and starts an empty quote list.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    ExchangeID = ""
    ContractID = ""
    RequestID = ""
    Group = ""
    ExpiryDate = 0
    StrategyType = StrategyType.None
    Include = SnapshotInclude.None
    Mode = MarketMode.Unknown
    Delayed = False
    Sequence = 0
    Quotes = New List(Of MsgContractQuoteD.Quote)
  End Sub

  ''' <summary>
  ''' Header fields come first in this order, then the quote count and the quotes. ReadFields
  ''' mirrors the sequence.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    WriteShortString(w, RequestID)
    WriteShortString(w, Group)
    Write7BitInt(w, ExpiryDate)
    Write7BitInt(w, CInt(StrategyType))
    Write7BitInt(w, CInt(Include))
    Write7BitInt(w, CInt(Mode))
    WriteBoolean(w, Delayed)
    Write7BitInt(w, Sequence)
    ' The count precedes the quotes so the reader knows how many follow. With three quotes it
    ' writes 3 and then three Quote blocks.
    Write7BitInt(w, Quotes.Count)
    For Each loItem As MsgContractQuoteD.Quote In Quotes
      loItem.Write(w)
    Next
  End Sub

  ''' <summary>
  ''' Must read in exactly WriteFields' order, or every later field and quote is misaligned.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    RequestID = ReadShortString(r)
    Group = ReadShortString(r)
    ExpiryDate = Read7BitInt(r)
    StrategyType = CType(Read7BitInt(r), StrategyType)
    Include = CType(Read7BitInt(r), SnapshotInclude)
    Mode = CType(Read7BitInt(r), MarketMode)
    Delayed = ReadBoolean(r)
    Sequence = Read7BitInt(r)
    ' A new list, so quotes from an earlier parse are dropped.
    Quotes = New List(Of MsgContractQuoteD.Quote)
    ' The upper bound is evaluated once before the loop, so the count is read first. A count of 0
    ' adds no quotes.
    For i As Integer = 1 To Read7BitInt(r)
      Dim loItem As New MsgContractQuoteD.Quote
      loItem.Read(r, MessageVersion)
      Quotes.Add(loItem)
    Next
  End Sub

  ''' <summary>
  ''' Enums are saved by name, and each quote is appended as a Quote child after the header
  ''' attributes.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
    SaveAttribute(node, "RequestID", RequestID)
    SaveAttribute(node, "Group", Group)
    SaveAttribute(node, "ExpiryDate", ExpiryDate)
    SaveAttribute(node, "StrategyType", StrategyType.ToString)
    SaveAttribute(node, "Include", Include.ToString)
    SaveAttribute(node, "Mode", Mode.ToString)
    SaveAttribute(node, "Delayed", Delayed)
    SaveAttribute(node, "Sequence", Sequence)
    For Each loItem As MsgContractQuoteD.Quote In Quotes
      loItem.SaveXML(node, "Quote")
    Next
  End Sub

  ''' <summary>
  ''' Builds the payload from WriteFields through a UTF-8 BinaryWriter.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Parses with the same UTF-8 encoding used to build the payload.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' Returns only the OuterXml of a root element named after MessageType.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
