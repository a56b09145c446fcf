Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A market's book: the bid and offer lines (real and implied), the market mode and the last trade.
''' Its type is MarketDepth.
''' </summary>
Public Class MsgMarketDepthD
  Inherits MsgMarketBase

  ''' <summary>
  ''' The version this class writes. It is passed to the base next to the version of any received
  ''' bytes.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' Copied by both copy constructors, and taken from the reject by the reject constructor.
  ''' </summary>
  Public Time As Date
  Public TradeDate As Date
  ''' <summary>
  ''' The change buffer and level are changed only through SetChangeBuffer and SetChangeLevel, which
  ''' mark the bytes out of date. Both are sent as integers.
  ''' </summary>
  Private menChangeBuffer As DepthBuffer
  Private menChangeLevel As DepthLevels
  ''' <summary>
  ''' These four parts are private. Their Set methods replace Nothing with an empty object, so those
  ''' methods never store Nothing.
  ''' </summary>
  Private moDepth As DepthData
  Private moMode As ModeData
  Private moTrade As TradeData
  Private moIndicativeOpen As IndicativeOpenData

#Region " Nested classes "

  ''' <summary>
  ''' One price level of the book: its price, total volume and number of orders.
  ''' </summary>
  Public Class DepthLine
    Public Price As Price
    Public Volume As Integer
    Public NumOfOrders As Integer

    Public Sub New()
    End Sub

    Public Sub New(ByVal poPrice As Price, ByVal piVolume As Integer, ByVal piNumOfOrders As Integer)
      Price = poPrice
      Volume = piVolume
      NumOfOrders = piNumOfOrders
    End Sub

    ''' <summary>
    ''' Writes price, volume and order count in that order; Read must take them the same way.
    ''' </summary>
    Friend Sub Write(ByVal w As BinaryWriter)
      Write7BitPrice(w, Price)
      Write7BitInt(w, Volume)
      Write7BitInt(w, NumOfOrders)
    End Sub

    ''' <summary>
    ''' A shared factory that builds a new line from the reader, which the caller adds to whatever
    ''' list it is filling.
    ''' </summary>
    Friend Shared Function Read(ByVal r As BinaryReader) As DepthLine
      Dim loLine As New DepthLine
      loLine.Price = Read7BitPrice(r)
      loLine.Volume = Read7BitInt(r)
      loLine.NumOfOrders = Read7BitInt(r)
      Return loLine
    End Function
  End Class

  ''' <summary>
  ''' The four sides of the book. Best looks only at the first line of each list, so the Best
  ''' properties are right only while each list keeps its best line first.
  ''' </summary>
  Public Class DepthData
    Public Bids As New List(Of DepthLine)
    Public Offers As New List(Of DepthLine)
    Public ImpliedBids As New List(Of DepthLine)
    Public ImpliedOffers As New List(Of DepthLine)

    ''' <summary>
    ''' The best bid of the real and implied lines together.
    ''' </summary>
    Public ReadOnly Property BestBidWithImplied As DepthLine
      Get
        Return Best(Bids, ImpliedBids, True, False)
      End Get
    End Property

    ''' <summary>
    ''' Offer counterpart of BestBidWithImplied, where the lower price wins.
    ''' </summary>
    Public ReadOnly Property BestOfferWithImplied As DepthLine
      Get
        Return Best(Offers, ImpliedOffers, False, False)
      End Get
    End Property

    ''' <summary>
    ''' As BestBidWithImplied, but an implied line counts only where a real line stands at the
    ''' same price.
    ''' </summary>
    Public ReadOnly Property BestBidWithMatchingImplied As DepthLine
      Get
        Return Best(Bids, ImpliedBids, True, True)
      End Get
    End Property

    ''' <summary>
    ''' Offer counterpart of BestBidWithMatchingImplied.
    ''' </summary>
    Public ReadOnly Property BestOfferWithMatchingImplied As DepthLine
      Get
        Return Best(Offers, ImpliedOffers, False, True)
      End Get
    End Property

    ''' <summary>
    ''' Compares only the first line of each list. With no implied line, the real one is returned,
    ''' which may be Nothing. With only an implied line, that line is returned unless pbMatching is
    ''' set. When the prices match, a new line sums both sides: real 100 x 5 (2 orders) and implied
    ''' 100 x 3 (1 order) give 100 x 8 (3 orders), and the lists stay unchanged. Otherwise
    ''' pbMatching returns the real line. If it is not set, the higher price wins for bids and the
    ''' lower for offers, so a real bid at 100 against an implied bid at 101 returns the implied
    ''' line.
    ''' </summary>
    Private Shared Function Best(ByVal poReal As List(Of DepthLine), ByVal poImplied As List(Of DepthLine), ByVal pbBid As Boolean, ByVal pbMatching As Boolean) As DepthLine
      Dim loReal As DepthLine = If(poReal.Count > 0, poReal(0), Nothing)
      Dim loImplied As DepthLine = If(poImplied.Count > 0, poImplied(0), Nothing)
      If loImplied Is Nothing Then Return loReal
      If loReal Is Nothing Then Return If(pbMatching, Nothing, loImplied)
      If loReal.Price = loImplied.Price Then
        Return New DepthLine(loReal.Price, loReal.Volume + loImplied.Volume, loReal.NumOfOrders + loImplied.NumOfOrders)
      End If
      If pbMatching Then Return loReal
      Dim lbImpliedBetter As Boolean = If(pbBid, loImplied.Price > loReal.Price, loImplied.Price < loReal.Price)
      Return If(lbImpliedBetter, loImplied, loReal)
    End Function

    ''' <summary>
    ''' Makes new lists holding the same DepthLine objects. Adding or removing lines in the copy
    ''' leaves the original alone, but changing a line's fields shows in both.
    ''' </summary>
    Public Function Copy() As DepthData
      Dim loCopy As New DepthData
      loCopy.Bids.AddRange(Bids)
      loCopy.Offers.AddRange(Offers)
      loCopy.ImpliedBids.AddRange(ImpliedBids)
      loCopy.ImpliedOffers.AddRange(ImpliedOffers)
      Return loCopy
    End Function

    ''' <summary>
    ''' Each side is sent as a count and then its lines, in the order Bids, Offers, ImpliedBids,
    ''' ImpliedOffers. An empty book is four zero counts.
    ''' </summary>
    Friend Sub Write(ByVal w As BinaryWriter)
      For Each loList As List(Of DepthLine) In {Bids, Offers, ImpliedBids, ImpliedOffers}
        Write7BitInt(w, loList.Count)
        For Each loLine As DepthLine In loList
          loLine.Write(w)
        Next
      Next
    End Sub

    ''' <summary>
    ''' Fills the existing lists in place, clearing each one first. References already held to them
    ''' see the parsed lines, and nothing from before is kept.
    ''' </summary>
    Friend Sub Read(ByVal r As BinaryReader)
      For Each loList As List(Of DepthLine) In {Bids, Offers, ImpliedBids, ImpliedOffers}
        loList.Clear()
        Dim liCount As Integer = Read7BitInt(r)
        For i As Integer = 1 To liCount
          loList.Add(DepthLine.Read(r))
        Next
      Next
    End Sub
  End Class

  Public Class ModeData
    Public Mode As MarketMode
    Public Flags As Integer

    ''' <summary>
    ''' A field-by-field clone, used by the copy constructor so the copy's mode can change without
    ''' touching the source.
    ''' </summary>
    Public Function Copy() As ModeData
      Return DirectCast(Me.MemberwiseClone, ModeData)
    End Function
  End Class

  Public Class TradeData
    Public LastTradePrice As Price?
    Public LastTradeVolume As Integer
    Public LastTradeTotalVolume As Integer
    Public LastTradeSpdPrice As Price?
    Public LastTradeSpdVolume As Integer
    Public LastTradeSpdTotalVolume As Integer
    Public TotalTradedVolume As Integer
    Public TotalTradeCount As Integer
    Public AtBidOrOffer As BidOffer
    Public DueToSpread As Boolean
    Public Time As Date

    ''' <summary>
    ''' A field-by-field clone. Price? requires Price to be a structure, so both prices are copied
    ''' by value.
    ''' </summary>
    Public Function Copy() As TradeData
      Return DirectCast(Me.MemberwiseClone, TradeData)
    End Function

    ''' <summary>
    ''' The nullable prices go through WritePrice and ReadPrice, while the book lines' prices go
    ''' through Write7BitPrice. Read must keep this same field order.
    ''' </summary>
    Friend Sub Write(ByVal w As BinaryWriter)
      WritePrice(w, LastTradePrice)
      Write7BitInt(w, LastTradeVolume)
      Write7BitInt(w, LastTradeTotalVolume)
      WritePrice(w, LastTradeSpdPrice)
      Write7BitInt(w, LastTradeSpdVolume)
      Write7BitInt(w, LastTradeSpdTotalVolume)
      Write7BitInt(w, TotalTradedVolume)
      Write7BitInt(w, TotalTradeCount)
      Write7BitInt(w, CInt(AtBidOrOffer))
      WriteBoolean(w, DueToSpread)
      Write7BitDatetime(w, Time)
    End Sub

    Friend Sub Read(ByVal r As BinaryReader)
      LastTradePrice = ReadPrice(r)
      LastTradeVolume = Read7BitInt(r)
      LastTradeTotalVolume = Read7BitInt(r)
      LastTradeSpdPrice = ReadPrice(r)
      LastTradeSpdVolume = Read7BitInt(r)
      LastTradeSpdTotalVolume = Read7BitInt(r)
      TotalTradedVolume = Read7BitInt(r)
      TotalTradeCount = Read7BitInt(r)
      AtBidOrOffer = CType(Read7BitInt(r), BidOffer)
      DueToSpread = ReadBoolean(r)
      Time = Read7BitDatetime(r)
    End Sub
  End Class

  ''' <summary>
  ''' The indicative opening price and volume during an auction.
  ''' </summary>
  Public Class IndicativeOpenData
    ''' <summary>
    ''' Has no Write or Read of its own; BuildMessageBytes and ParseMessageBytes handle its three
    ''' fields directly.
    ''' </summary>
    Public Price As Price?
    Public Volume As Integer
    Public Time As Date
  End Class

#End Region

#Region " Constructors "

  Public Sub New()
    MyBase.New(MessageType.MarketDepth, MessageCategory.Depth, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' Builds the message from received bytes written at piMessageVersion.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketDepth, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' A depth that records a refused subscription: no book, mode Rejected.
  ''' </summary>
  Public Sub New(ByVal poReject As MsgMarketDepthSubscribeReject)
    ' Only the market identity and time come from the reject. The book, trade and indicative open
    ' stay as Me.New() leaves them.
    Me.New()
    MarketID = poReject.MarketID
    MarketIdent = poReject.MarketIdent
    Time = poReject.Time
    ' Marks the depth as a refused subscription; the mode flags are left as they were.
    moMode.Mode = MarketMode.Rejected
  End Sub

  ''' <summary>
  ''' A copy of another depth message.
  ''' </summary>
  Public Sub New(ByVal poCopy As MsgMarketDepthD)
    ' -1 means every line on every side, and True copies the book.
    Me.New(poCopy, -1, True)
  End Sub

  ''' <summary>
  ''' A copy of another depth message keeping its market, time, mode and trade. The book is copied
  ''' only when pbCopyDepth is set, at most piLevels lines a side (-1 for all).
  ''' </summary>
  Public Sub New(ByVal poCopy As MsgMarketDepthD, ByVal piLevels As Integer, ByVal pbCopyDepth As Boolean)
    ' Mode and trade are cloned, but the indicative open object is shared with poCopy, so changing
    ' its fields through either message shows in both.
    Me.New()
    MarketID = poCopy.MarketID
    MarketIdent = poCopy.MarketIdent
    Time = poCopy.Time
    TradeDate = poCopy.TradeDate
    menChangeBuffer = poCopy.menChangeBuffer
    menChangeLevel = poCopy.menChangeLevel
    moMode = poCopy.moMode.Copy
    moTrade = poCopy.moTrade.Copy
    moIndicativeOpen = poCopy.moIndicativeOpen
    ' Without pbCopyDepth, the book stays as Me.New() left it.
    If pbCopyDepth Then
      moDepth = New DepthData
      ' Pairs each source side with its matching new list, so all four sides go through one loop.
      For Each loPair In {({poCopy.moDepth.Bids, moDepth.Bids}), ({poCopy.moDepth.Offers, moDepth.Offers}), ({poCopy.moDepth.ImpliedBids, moDepth.ImpliedBids}), ({poCopy.moDepth.ImpliedOffers, moDepth.ImpliedOffers})}
        Dim loFrom As List(Of DepthLine) = loPair(0)
        ' A negative piLevels takes the whole side; otherwise at most piLevels lines are taken.
        ' With 5 lines on a side, 2 copies 2, 10 copies 5, and 0 copies none.
        Dim liCount As Integer = If(piLevels < 0, loFrom.Count, Math.Min(piLevels, loFrom.Count))
        ' Copies references to the first liCount lines, so the lines themselves are shared with
        ' poCopy.
        loPair(1).AddRange(loFrom.GetRange(0, liCount))
      Next
    End If
  End Sub

#End Region

#Region " Members "

  Public ReadOnly Property Mode As MarketMode
    Get
      Return moMode.Mode
    End Get
  End Property

  Public ReadOnly Property ChangeBuffer As DepthBuffer
    Get
      Return menChangeBuffer
    End Get
  End Property

  Public ReadOnly Property ChangeLevel As DepthLevels
    Get
      Return menChangeLevel
    End Get
  End Property

  Public Sub SetChangeBuffer(ByVal penBuffer As DepthBuffer)
    menChangeBuffer = penBuffer
    Unprepared()
  End Sub

  Public Sub SetChangeLevel(ByVal penLevel As DepthLevels)
    menChangeLevel = penLevel
    Unprepared()
  End Sub

  ''' <summary>
  ''' Returns the live object. Changes made through it don't call Unprepared, unlike SetDepth.
  ''' </summary>
  Public Function GetDepth() As DepthData
    Return moDepth
  End Function

  Public Sub SetDepth(ByVal poDepth As DepthData)
    ' Nothing is replaced by an empty book, so this never stores Nothing. Unprepared then marks
    ' the bytes out of date.
    moDepth = If(poDepth, New DepthData)
    Unprepared()
  End Sub

  Public Function GetMode() As ModeData
    Return moMode
  End Function

  Public Sub SetMode(ByVal poMode As ModeData)
    ' Same pattern as SetDepth: Nothing becomes an empty object, and the bytes are marked out of
    ' date.
    moMode = If(poMode, New ModeData)
    Unprepared()
  End Sub

  Public Function GetTrade() As TradeData
    Return moTrade
  End Function

  Public Sub SetTrade(ByVal poTrade As TradeData)
    moTrade = If(poTrade, New TradeData)
    Unprepared()
  End Sub

  Public Function GetIndicativeOpen() As IndicativeOpenData
    Return moIndicativeOpen
  End Function

  Public Sub SetIndicativeOpen(ByVal poOpen As IndicativeOpenData)
    moIndicativeOpen = If(poOpen, New IndicativeOpenData)
    Unprepared()
  End Sub

#End Region

#Region " Serialisation "

  ''' <summary>
  ''' Gives every part a new empty object, so serialising a new message needs no null checks.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MarketID = ""
    MarketIdent = 0
    Time = Date.MinValue
    TradeDate = Date.MinValue
    menChangeBuffer = DepthBuffer.None
    menChangeLevel = DepthLevels.None
    moDepth = New DepthData
    moMode = New ModeData
    moTrade = New TradeData
    moIndicativeOpen = New IndicativeOpenData
  End Sub

  ''' <summary>
  ''' Wire order is market, the two times, change buffer and level, mode and flags, the book, the
  ''' trade, then the indicative open's price, volume and time. ParseMessageBytes reads in exactly
  ''' this order.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteShortString(w, MarketID)
    Write7BitInt(w, MarketIdent)
    Write7BitDatetime(w, Time)
    Write7BitDatetime(w, TradeDate)
    Write7BitInt(w, CInt(menChangeBuffer))
    Write7BitInt(w, CInt(menChangeLevel))
    Write7BitInt(w, CInt(moMode.Mode))
    Write7BitInt(w, moMode.Flags)
    moDepth.Write(w)
    moTrade.Write(w)
    WritePrice(w, moIndicativeOpen.Price)
    Write7BitInt(w, moIndicativeOpen.Volume)
    Write7BitDatetime(w, moIndicativeOpen.Time)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Reads into the mode, book, trade and indicative open objects already held rather than creating
  ''' new ones, so they must not be Nothing here.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    MarketID = ReadShortString(r)
    MarketIdent = Read7BitInt(r)
    Time = Read7BitDatetime(r)
    TradeDate = Read7BitDatetime(r)
    menChangeBuffer = CType(Read7BitInt(r), DepthBuffer)
    menChangeLevel = CType(Read7BitInt(r), DepthLevels)
    moMode.Mode = CType(Read7BitInt(r), MarketMode)
    moMode.Flags = Read7BitInt(r)
    moDepth.Read(r)
    moTrade.Read(r)
    moIndicativeOpen.Price = ReadPrice(r)
    moIndicativeOpen.Volume = Read7BitInt(r)
    moIndicativeOpen.Time = Read7BitDatetime(r)
  End Sub

  ''' <summary>
  ''' The XML is a summary. It carries the market, time, mode, flags, change settings, two trade
  ''' volumes, the last trade price if there is one, and every book line. TradeDate, the indicative
  ''' open and the other trade fields do not appear.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "MarketIdent", MarketIdent)
    SaveAttribute(node, "Time", Time)
    SaveAttribute(node, "Mode", moMode.Mode.ToString)
    SaveAttribute(node, "Flags", moMode.Flags)
    SaveAttribute(node, "ChangeBuffer", menChangeBuffer.ToString)
    SaveAttribute(node, "ChangeLevel", menChangeLevel.ToString)
    SaveAttribute(node, "TotalTradedVolume", moTrade.TotalTradedVolume)
    SaveAttribute(node, "LastTradeVolume", moTrade.LastTradeVolume)
    ' A missing last trade price leaves the attribute out rather than writing an empty value.
    If moTrade.LastTradePrice.HasValue Then SaveAttribute(node, "LastTradePrice", moTrade.LastTradePrice.Value.ToString)
    ' Each book line becomes an element named for its side, in list order, directly under the
    ' message element.
    For Each loSide In {New KeyValuePair(Of String, List(Of DepthLine))("Bid", moDepth.Bids), New KeyValuePair(Of String, List(Of DepthLine))("Offer", moDepth.Offers),
                        New KeyValuePair(Of String, List(Of DepthLine))("ImpliedBid", moDepth.ImpliedBids), New KeyValuePair(Of String, List(Of DepthLine))("ImpliedOffer", moDepth.ImpliedOffers)}
      For Each loLine As DepthLine In loSide.Value
        Dim loNode As XmlNode = xml.CreateElement(loSide.Key)
        node.AppendChild(loNode)
        SaveAttribute(loNode, "Price", loLine.Price.ToString)
        SaveAttribute(loNode, "Volume", loLine.Volume)
        SaveAttribute(loNode, "NumOfOrders", loLine.NumOfOrders)
      Next
    Next
    Return node.OuterXml
  End Function

#End Region

End Class
