Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A market's book as the front-end's RTD server sends it to Excel: bid and offer lines (each
''' marked when implied), the market mode and the last trade.
''' </summary>
Public Class MsgRTDMarketDepth
  Inherits Message

  ''' <summary>
  ''' Version stamped on depth messages built here; it is also handed to the base class when parsing
  ''' received bytes.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public ExchangeID As String
  Public ContractID As String
  Public MarketID As String
  Public MarketIdent As Integer
  Public Time As Date
  ''' <summary>
  ''' DepthLevels, ChangeBuffer and ChangeLevel each travel as an integer and are cast back to their
  ''' enum when read. There is no check that the number matches a named member.
  ''' </summary>
  Public DepthLevels As DepthLevels
  ''' <summary>
  ''' The change settings and the three data objects can be set only through the Set methods, and
  ''' each Set method calls Unprepared after storing its value.
  ''' </summary>
  Private menChangeBuffer As DepthBuffer
  Private menChangeLevel As DepthLevels
  Private moDepth As DepthData
  Private moMode As ModeData
  Private moTrade As TradeData

  ''' <summary>
  ''' One price level on one side of the book. Its four fields go on the wire in declaration order:
  ''' price, volume, number of orders and implied type.
  ''' </summary>
  Public Class DepthLine
    Public Price As Price
    Public Volume As Integer
    Public NumOfOrders As Integer
    Public ImpliedPriceType As ImpliedPriceType

    Public Sub New()
    End Sub

    Public Sub New(ByVal poPrice As Price, ByVal piVolume As Integer, ByVal piNumOfOrders As Integer, ByVal penImpliedPriceType As ImpliedPriceType)
      Price = poPrice
      Volume = piVolume
      NumOfOrders = piNumOfOrders
      ImpliedPriceType = penImpliedPriceType
    End Sub
  End Class

  Public Class DepthData
    Public Bids As New List(Of DepthLine)
    Public Offers As New List(Of DepthLine)
  End Class

  Public Class ModeData
    Public Mode As MarketMode
    Public Flags As Integer
  End Class

  Public Class TradeData
    ''' <summary>
    ''' These prices are nullable, so they go through WritePrice and ReadPrice. A depth line's plain
    ''' Price uses the 7-bit price helpers instead.
    ''' </summary>
    Public LastTradePrice As Price?
    Public LastTradeVolume As Integer
    Public NetChange As Price?
    Public TotalTradedVolume As Integer
    Public Time As Date
  End Class

  Public Sub New()
    MyBase.New(MessageType.RTDMarketDepth, MessageCategory.RTD, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.RTDMarketDepth, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData)
  End Sub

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
  ''' Returns the held object itself. Edits made on it skip the Unprepared call that SetDepth makes.
  ''' </summary>
  Public Function GetDepth() As DepthData
    Return moDepth
  End Function

  Public Sub SetDepth(ByVal poDepth As DepthData)
    ' A null argument is replaced with an empty DepthData, so GetDepth never returns Nothing after
    ' a set.
    moDepth = If(poDepth, New DepthData)
    Unprepared()
  End Sub

  Public Function GetMode() As ModeData
    Return moMode
  End Function

  Public Sub SetMode(ByVal poMode As ModeData)
    ' A null argument gives an empty ModeData, just as SetDepth does.
    moMode = If(poMode, New ModeData)
    Unprepared()
  End Sub

  Public Function GetTrade() As TradeData
    Return moTrade
  End Function

  Public Sub SetTrade(ByVal poTrade As TradeData)
    ' A null argument gives an empty TradeData with no last price and no net change.
    moTrade = If(poTrade, New TradeData)
    Unprepared()
  End Sub

  Protected Overrides Sub InitMessageData()
    ExchangeID = ""
    ContractID = ""
    MarketID = ""
    MarketIdent = 0
    Time = Date.MinValue
    DepthLevels = DepthLevels.None
    menChangeBuffer = DepthBuffer.None
    menChangeLevel = DepthLevels.None
    moDepth = New DepthData
    moMode = New ModeData
    moTrade = New TradeData
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    WriteShortString(w, MarketID)
    Write7BitInt(w, MarketIdent)
    Write7BitDatetime(w, Time)
    Write7BitInt(w, CInt(DepthLevels))
    Write7BitInt(w, CInt(menChangeBuffer))
    Write7BitInt(w, CInt(menChangeLevel))
    ' Bids go first and then Offers, each list preceded by its line count. With 2 bids and 1 offer
    ' the section reads: 2, bid line, bid line, 1, offer line.
    For Each loList As List(Of DepthLine) In {moDepth.Bids, moDepth.Offers}
      Write7BitInt(w, loList.Count)
      For Each loLine As DepthLine In loList
        Write7BitPrice(w, loLine.Price)
        Write7BitInt(w, loLine.Volume)
        Write7BitInt(w, loLine.NumOfOrders)
        Write7BitInt(w, CInt(loLine.ImpliedPriceType))
      Next
    Next
    Write7BitInt(w, CInt(moMode.Mode))
    Write7BitInt(w, moMode.Flags)
    ' Nullable prices use WritePrice. ParseMessageBytes must keep the same helper pairing and the
    ' same order, down to the trade time.
    WritePrice(w, moTrade.LastTradePrice)
    Write7BitInt(w, moTrade.LastTradeVolume)
    WritePrice(w, moTrade.NetChange)
    Write7BitInt(w, moTrade.TotalTradedVolume)
    Write7BitDatetime(w, moTrade.Time)
    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    MarketID = ReadShortString(r)
    MarketIdent = Read7BitInt(r)
    Time = Read7BitDatetime(r)
    DepthLevels = CType(Read7BitInt(r), DepthLevels)
    menChangeBuffer = CType(Read7BitInt(r), DepthBuffer)
    menChangeLevel = CType(Read7BitInt(r), DepthLevels)
    ' Lines are added to the lists already held in moDepth, so those lists must start empty, as
    ' they do in a fresh DepthData from InitMessageData.
    For Each loList As List(Of DepthLine) In {moDepth.Bids, moDepth.Offers}
      Dim liCount As Integer = Read7BitInt(r)
      For i As Integer = 1 To liCount
        ' VB evaluates arguments from left to right, so the four reads fill Price, Volume,
        ' NumOfOrders and ImpliedPriceType in the order they were written.
        loList.Add(New DepthLine(Read7BitPrice(r), Read7BitInt(r), Read7BitInt(r), CType(Read7BitInt(r), ImpliedPriceType)))
      Next
    Next
    ' The raw integer is cast to MarketMode with no range check.
    moMode.Mode = CType(Read7BitInt(r), MarketMode)
    moMode.Flags = Read7BitInt(r)
    moTrade.LastTradePrice = ReadPrice(r)
    moTrade.LastTradeVolume = Read7BitInt(r)
    moTrade.NetChange = ReadPrice(r)
    moTrade.TotalTradedVolume = Read7BitInt(r)
    moTrade.Time = Read7BitDatetime(r)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    ' The XML form carries only MarketID, MarketIdent, Time and Mode on the root, plus one child
    ' per depth line. It does not include the exchange and contract IDs, the level and change
    ' settings, the mode flags or the trade data.
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "MarketIdent", MarketIdent)
    SaveAttribute(node, "Time", Time)
    SaveAttribute(node, "Mode", moMode.Mode.ToString)
    ' Each list is paired with its element name, so one loop writes both sides, bids before
    ' offers.
    For Each loSide In {New KeyValuePair(Of String, List(Of DepthLine))("Bid", moDepth.Bids), New KeyValuePair(Of String, List(Of DepthLine))("Offer", moDepth.Offers)}
      For Each loLine As DepthLine In loSide.Value
        Dim loNode As XmlNode = xml.CreateElement(loSide.Key)
        node.AppendChild(loNode)
        SaveAttribute(loNode, "Price", loLine.Price.ToString)
        SaveAttribute(loNode, "Volume", loLine.Volume)
        SaveAttribute(loNode, "NumOfOrders", loLine.NumOfOrders)
        SaveAttribute(loNode, "ImpliedPriceType", loLine.ImpliedPriceType.ToString)
      Next
    Next
    Return node.OuterXml
  End Function
End Class
