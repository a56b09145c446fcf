Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Trades, settlements, highs and lows and mode changes of the markets of a contract, as a list of items.
''' </summary>
Public Class MsgContractTradeD2
  Inherits Message

  ''' <summary>
  ''' Version handed to the base. ReadFields passes the base's MessageVersion through ItemList.Read
  ''' to each item's Read.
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
  ''' Items keep their order. For each item, its Type picks the class on reading, and that class
  ''' decides which fields follow the shared ones on the wire.
  ''' </summary>
  Public Items As MsgContractTradeD2.ItemList

  Public Sub New()
    MyBase.New(MessageType.ContractTradeD2, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.ContractTradeD2, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Shared fields of every item kind. Item.Write does not write Type; ItemList writes it before
  ''' each item so the reader can choose the class before reading the fields.
  ''' </summary>
  Public Class Item
    Public MarketID As String = ""
    Public Time As Date = Date.MinValue
    Public OpenPrice As Price? = Nothing
    Public HighPrice As Price? = Nothing
    Public LowPrice As Price? = Nothing
    Public HighLowTime As Date = Date.MinValue
    Public HighLowTradeDate As Date = Date.MinValue
    Public SettlementPrice As Price? = Nothing
    Public SettlementTime As Date = Date.MinValue
    Public SettlementTradeDate As Date = Date.MinValue
    Public SettlementHeldPrice As Price? = Nothing
    Public SettlementHeldTime As Date = Date.MinValue
    Public SettlementHeldTradeDate As Date = Date.MinValue
    Public OpenInterest As Integer = 0
    Public OpenInterestTime As Date = Date.MinValue
    Public OpenInterestTradeDate As Date = Date.MinValue
    Public PrevOpenInterest As Integer = 0
    Public PrevOpenInterestTime As Date = Date.MinValue
    Public PrevOpenInterestTradeDate As Date = Date.MinValue
    Public ClearedVolume As Integer = 0
    Public ClearedVolumeTime As Date = Date.MinValue
    Public ClearedVolumeTradeDate As Date = Date.MinValue
    Public LastTradeTime As Date = Date.MinValue

        ''' <summary>
        ''' Defaults to Settlement, so a plain Item built in code reports that type unless it is
        ''' changed. Each subclass constructor overwrites it, and ItemList.Read sets it from the
        ''' data after construction.
        ''' </summary>
        Public Type As ItemType = ItemType.Settlement
    ''' <summary>
    ''' Base layout of every item. Each subclass calls this first and then appends its own fields,
    ''' so Read in every class must mirror Write in the same class.
    ''' </summary>
    Public Overridable Sub Write(ByVal w As BinaryWriter)
      WriteShortString(w, MarketID)
      Write7BitDatetime(w, Time)
      WritePrice(w, OpenPrice)
      WritePrice(w, HighPrice)
      WritePrice(w, LowPrice)
      Write7BitDatetime(w, HighLowTime)
      Write7BitDatetime(w, HighLowTradeDate)
      WritePrice(w, SettlementPrice)
      Write7BitDatetime(w, SettlementTime)
      Write7BitDatetime(w, SettlementTradeDate)
      WritePrice(w, SettlementHeldPrice)
      Write7BitDatetime(w, SettlementHeldTime)
      Write7BitDatetime(w, SettlementHeldTradeDate)
      Write7BitInt(w, OpenInterest)
      Write7BitDatetime(w, OpenInterestTime)
      Write7BitDatetime(w, OpenInterestTradeDate)
      Write7BitInt(w, PrevOpenInterest)
      Write7BitDatetime(w, PrevOpenInterestTime)
      Write7BitDatetime(w, PrevOpenInterestTradeDate)
      Write7BitInt(w, ClearedVolume)
      Write7BitDatetime(w, ClearedVolumeTime)
      Write7BitDatetime(w, ClearedVolumeTradeDate)
      Write7BitDatetime(w, LastTradeTime)
    End Sub

    ''' <summary>
    ''' Reads the base fields in Write's order. piVersion is passed on to subclasses but not used to
    ''' choose fields.
    ''' </summary>
    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      MarketID = ReadShortString(r)
      Time = Read7BitDatetime(r)
      OpenPrice = ReadPrice(r)
      HighPrice = ReadPrice(r)
      LowPrice = ReadPrice(r)
      HighLowTime = Read7BitDatetime(r)
      HighLowTradeDate = Read7BitDatetime(r)
      SettlementPrice = ReadPrice(r)
      SettlementTime = Read7BitDatetime(r)
      SettlementTradeDate = Read7BitDatetime(r)
      SettlementHeldPrice = ReadPrice(r)
      SettlementHeldTime = Read7BitDatetime(r)
      SettlementHeldTradeDate = Read7BitDatetime(r)
      OpenInterest = Read7BitInt(r)
      OpenInterestTime = Read7BitDatetime(r)
      OpenInterestTradeDate = Read7BitDatetime(r)
      PrevOpenInterest = Read7BitInt(r)
      PrevOpenInterestTime = Read7BitDatetime(r)
      PrevOpenInterestTradeDate = Read7BitDatetime(r)
      ClearedVolume = Read7BitInt(r)
      ClearedVolumeTime = Read7BitDatetime(r)
      ClearedVolumeTradeDate = Read7BitDatetime(r)
      LastTradeTime = Read7BitDatetime(r)
    End Sub

    ''' <summary>
    ''' Creates the element named psName and appends it to poParent last. That is why the subclass
    ''' overrides can find it through poParent.LastChild after calling this.
    ''' </summary>
    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "MarketID", MarketID)
      SaveAttribute(node, "Time", Time)
      ' Null prices get no attribute. Dates and volumes are always written, even at Date.MinValue
      ' or zero.
      If OpenPrice IsNot Nothing Then SaveAttribute(node, "OpenPrice", OpenPrice.ToString)
      If HighPrice IsNot Nothing Then SaveAttribute(node, "HighPrice", HighPrice.ToString)
      If LowPrice IsNot Nothing Then SaveAttribute(node, "LowPrice", LowPrice.ToString)
      SaveAttribute(node, "HighLowTime", HighLowTime)
      SaveAttribute(node, "HighLowTradeDate", HighLowTradeDate)
      If SettlementPrice IsNot Nothing Then SaveAttribute(node, "SettlementPrice", SettlementPrice.ToString)
      SaveAttribute(node, "SettlementTime", SettlementTime)
      SaveAttribute(node, "SettlementTradeDate", SettlementTradeDate)
      If SettlementHeldPrice IsNot Nothing Then SaveAttribute(node, "SettlementHeldPrice", SettlementHeldPrice.ToString)
      SaveAttribute(node, "SettlementHeldTime", SettlementHeldTime)
      SaveAttribute(node, "SettlementHeldTradeDate", SettlementHeldTradeDate)
      SaveAttribute(node, "OpenInterest", OpenInterest)
      SaveAttribute(node, "OpenInterestTime", OpenInterestTime)
      SaveAttribute(node, "OpenInterestTradeDate", OpenInterestTradeDate)
      SaveAttribute(node, "PrevOpenInterest", PrevOpenInterest)
      SaveAttribute(node, "PrevOpenInterestTime", PrevOpenInterestTime)
      SaveAttribute(node, "PrevOpenInterestTradeDate", PrevOpenInterestTradeDate)
      SaveAttribute(node, "ClearedVolume", ClearedVolume)
      SaveAttribute(node, "ClearedVolumeTime", ClearedVolumeTime)
      SaveAttribute(node, "ClearedVolumeTradeDate", ClearedVolumeTradeDate)
      SaveAttribute(node, "LastTradeTime", LastTradeTime)
    End Sub
  End Class

  Public Class Trade
    Inherits Item
    ''' <summary>
    ''' Trade adds its own last-trade fields after the base layout. The base's price fields are
    ''' still written alongside them.
    ''' </summary>
    Public LastTradePrice As Price? = Nothing
    Public LastTradeVolume As Integer = 0
    Public TotalTradedVolume As Integer = 0
    Public TotalTradeCount As Integer = 0
    Public AtBidOrOffer As BidOffer = BidOffer.None
    Public DueToSpread As Boolean = False
    Public Mode As MarketMode = MarketMode.Unknown
    Public OrderVolumes As Integer() = New Integer() {}

        ''' <summary>
        ''' ItemList.Read uses this parameterless constructor; it only fixes Type.
        ''' </summary>
        Public Sub New()
          Type = ItemType.Trade
        End Sub

        ''' <summary>
        ''' The trade of a market's depth trade message, as a contract trade item.
        ''' </summary>
        Public Sub New(ByVal poTrade As MsgMarketDepthTradeD)
          ' Both Time and LastTradeTime take the depth trade's Time, so the two match for items
          ' built here.
          Type = ItemType.Trade
          MarketID = poTrade.MarketID
          Time = poTrade.Time
          LastTradeTime = poTrade.Time
          LastTradePrice = poTrade.LastTradePrice
          LastTradeVolume = poTrade.LastTradeVolume
          TotalTradedVolume = poTrade.TotalTradedVolume
          TotalTradeCount = poTrade.TotalTradeCount
          AtBidOrOffer = poTrade.AtBidOrOffer
          DueToSpread = poTrade.DueToSpread
          ' OrderVolumes keeps its empty array when the source has none, so Write never passes
          ' Nothing to WriteIntArray from this path.
          If poTrade.OrderVolumes IsNot Nothing Then OrderVolumes = poTrade.OrderVolumes
        End Sub
    ''' <summary>
    ''' Base fields come first, then the trade fields. Read below follows the same order.
    ''' </summary>
    Public Overrides Sub Write(ByVal w As BinaryWriter)
      MyBase.Write(w)
      WritePrice(w, LastTradePrice)
      Write7BitInt(w, LastTradeVolume)
      Write7BitInt(w, TotalTradedVolume)
      Write7BitInt(w, TotalTradeCount)
      Write7BitInt(w, CInt(AtBidOrOffer))
      WriteBoolean(w, DueToSpread)
      Write7BitInt(w, CInt(Mode))
      WriteIntArray(w, OrderVolumes)
    End Sub

    Public Overrides Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      MyBase.Read(r, piVersion)
      LastTradePrice = ReadPrice(r)
      LastTradeVolume = Read7BitInt(r)
      TotalTradedVolume = Read7BitInt(r)
      TotalTradeCount = Read7BitInt(r)
      AtBidOrOffer = CType(Read7BitInt(r), BidOffer)
      DueToSpread = ReadBoolean(r)
      Mode = CType(Read7BitInt(r), MarketMode)
      OrderVolumes = ReadIntArray(r)
    End Sub

    ''' <summary>
    ''' The base appended the element last, so LastChild is this item's element. OrderVolumes
    ''' appears only in the binary form, not in the XML.
    ''' </summary>
    Public Overrides Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      MyBase.SaveXML(poParent, psName)
      Dim node As XmlNode = poParent.LastChild
      If LastTradePrice IsNot Nothing Then SaveAttribute(node, "LastTradePrice", LastTradePrice.ToString)
      SaveAttribute(node, "LastTradeVolume", LastTradeVolume)
      SaveAttribute(node, "TotalTradedVolume", TotalTradedVolume)
      SaveAttribute(node, "TotalTradeCount", TotalTradeCount)
      SaveAttribute(node, "AtBidOrOffer", AtBidOrOffer.ToString)
      SaveAttribute(node, "DueToSpread", DueToSpread)
      SaveAttribute(node, "Mode", Mode.ToString)
    End Sub
  End Class

  Public Class ExpiryMode
    Inherits Item
    ''' <summary>
    ''' This Mode, Flags and ExpiryDate belong to the item and are separate from the message-level
    ''' fields of the same names. The item's XML element is named Mode because ItemList uses the
    ''' Type name.
    ''' </summary>
    Public Mode As MarketMode = MarketMode.Unknown
    Public Flags As Integer = 0
    Public ExpiryDate As Integer = 0
    Public SecurityGroup As String = ""

        Public Sub New()
          Type = ItemType.Mode
        End Sub
    ''' <summary>
    ''' The four mode fields follow the base layout and are read back in the same order.
    ''' </summary>
    Public Overrides Sub Write(ByVal w As BinaryWriter)
      MyBase.Write(w)
      Write7BitInt(w, CInt(Mode))
      Write7BitInt(w, Flags)
      Write7BitInt(w, ExpiryDate)
      WriteShortString(w, SecurityGroup)
    End Sub

    Public Overrides Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      MyBase.Read(r, piVersion)
      Mode = CType(Read7BitInt(r), MarketMode)
      Flags = Read7BitInt(r)
      ExpiryDate = Read7BitInt(r)
      SecurityGroup = ReadShortString(r)
    End Sub

    Public Overrides Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      MyBase.SaveXML(poParent, psName)
      Dim node As XmlNode = poParent.LastChild
      SaveAttribute(node, "Mode", Mode.ToString)
      SaveAttribute(node, "Flags", Flags)
      SaveAttribute(node, "ExpiryDate", ExpiryDate)
      SaveAttribute(node, "SecurityGroup", SecurityGroup)
    End Sub
  End Class

  ''' <summary>
  ''' An item of one price with its trade date: the base of Open, High, Low, Settlement and HeldSettlement.
  ''' </summary>
  Public MustInherit Class PriceItem
    Inherits Item
    ''' <summary>
    ''' Price is separate from the base's OpenPrice, HighPrice and other price fields. Both sets are
    ''' written, the base's first.
    ''' </summary>
    Public Price As Price? = Nothing
    Public TradeDate As Date = Date.MinValue

    ''' <summary>
    ''' Price and TradeDate are appended after the base fields, so Open, High, Low, Settlement and
    ''' HeldSettlement all share one layout.
    ''' </summary>
    Public Overrides Sub Write(ByVal w As BinaryWriter)
      MyBase.Write(w)
      WritePrice(w, Price)
      Write7BitDatetime(w, TradeDate)
    End Sub

    Public Overrides Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      MyBase.Read(r, piVersion)
      Price = ReadPrice(r)
      TradeDate = Read7BitDatetime(r)
    End Sub

    Public Overrides Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      MyBase.SaveXML(poParent, psName)
      Dim node As XmlNode = poParent.LastChild
      ' A Price of Nothing gets no attribute; TradeDate is always written.
      If Price IsNot Nothing Then SaveAttribute(node, "Price", Price.ToString)
      SaveAttribute(node, "TradeDate", TradeDate)
    End Sub
  End Class

  Public Class Open
    Inherits PriceItem
    Public Sub New()
      Type = ItemType.Open
    End Sub
  End Class

  Public Class High
    Inherits PriceItem
    Public Sub New()
      Type = ItemType.High
    End Sub
  End Class

  Public Class Low
    Inherits PriceItem
    Public Sub New()
      Type = ItemType.Low
    End Sub
  End Class

  Public Class Settlement
    Inherits PriceItem
    Public Sub New()
      Type = ItemType.Settlement
    End Sub
  End Class

  Public Class HeldSettlement
    Inherits PriceItem
    Public Sub New()
      Type = ItemType.HeldSettlement
    End Sub
  End Class

  ''' <summary>
  ''' A volume item with its trade date: the value is in the base item's field of the same name
  ''' (ClearedVolume, OpenInterest; PrevOpenInterest also carries its value in OpenInterest).
  ''' </summary>
  Public MustInherit Class VolumeItem
    Inherits Item
    ''' <summary>
    ''' Only TradeDate is added to the base layout. The volume itself travels in the inherited
    ''' field.
    ''' </summary>
    Public TradeDate As Date = Date.MinValue

    Public Overrides Sub Write(ByVal w As BinaryWriter)
      MyBase.Write(w)
      Write7BitDatetime(w, TradeDate)
    End Sub

    Public Overrides Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      MyBase.Read(r, piVersion)
      TradeDate = Read7BitDatetime(r)
    End Sub

    Public Overrides Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      MyBase.SaveXML(poParent, psName)
      ' LastChild is the element the base just appended for this item.
      SaveAttribute(poParent.LastChild, "TradeDate", TradeDate)
    End Sub
  End Class

  Public Class ClearedVolume
    Inherits VolumeItem
    Public Sub New()
      Type = ItemType.ClearedVolume
    End Sub
  End Class

  Public Class OpenInterest
    Inherits VolumeItem
    Public Sub New()
      Type = ItemType.OpenInterest
    End Sub
  End Class

  Public Class PrevOpenInterest
    Inherits VolumeItem
    Public Sub New()
      Type = ItemType.PrevOpenInterest
    End Sub
  End Class

    ''' <summary>
    ''' The numbers are what goes on the wire, so renumbering or reordering members breaks reading
    ''' of data written with the old numbers.
    ''' </summary>
    Public Enum ItemType
      Trade = 0
      Mode = 1
      Settlement = 2
      HeldSettlement = 3
      SettlementDetails = 4
      SettlementDetailsEDSP = 5
      SettlementDetailsEdspOverride = 6
      SettlementDetailsNonEdsp = 7
      SettlementDetailsNonEdspOverride = 8
      Open = 9
      High = 10
      Low = 11
      DailyHigh = 12
      Reset = 13
      OpenInterest = 14
      PrevOpenInterest = 15
      ClearedVolume = 16
    End Enum
  
    ''' <summary>
    ''' The items in order; each is written with its type first, which selects the class read.
    ''' </summary>
    Public Class ItemList
      Inherits List(Of Item)
  
      ''' <summary>
      ''' Each item goes out as its Type number followed by its own Write. Example: a High item
      ''' writes 10, then the base fields, then Price and TradeDate.
      ''' </summary>
      Public Sub Write(ByVal w As BinaryWriter)
        Write7BitInt(w, Count)
        For Each loItem As Item In Me
          Write7BitInt(w, CInt(loItem.Type))
          loItem.Write(w)
        Next
      End Sub
  
      Public Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
        Clear()
        Dim liCount As Integer = Read7BitInt(r)
        ' A count of zero leaves the list empty after the Clear above.
        For i As Integer = 1 To liCount
          Dim lenType As ItemType = CType(Read7BitInt(r), ItemType)
          Dim loItem As Item
          Select Case lenType
            Case ItemType.Trade : loItem = New Trade
            Case ItemType.Mode : loItem = New ExpiryMode
            Case ItemType.Open : loItem = New Open
            Case ItemType.High : loItem = New High
            Case ItemType.Low : loItem = New Low
            Case ItemType.Settlement : loItem = New Settlement
            Case ItemType.HeldSettlement : loItem = New HeldSettlement
            Case ItemType.ClearedVolume : loItem = New ClearedVolume
            Case ItemType.OpenInterest : loItem = New OpenInterest
            Case ItemType.PrevOpenInterest : loItem = New PrevOpenInterest
            ' Types without a class here, such as SettlementDetails, DailyHigh or Reset, and any
            ' unknown number, are read as a plain Item with only the base fields.
            Case Else : loItem = New Item
          End Select
          ' Setting Type after construction keeps the number from the data even for a plain Item,
          ' whose default would otherwise claim Settlement.
          loItem.Type = lenType
          loItem.Read(r, piVersion)
          Add(loItem)
        Next
      End Sub
  
      Public Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
        For Each loItem As Item In Me
          ' Element names come from the Type name, for example Trade, Mode or PrevOpenInterest.
          ' The elements are placed directly under poParent in list order.
          loItem.SaveXML(poParent, loItem.Type.ToString)
        Next
      End Sub
    End Class
  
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
    Items = New MsgContractTradeD2.ItemList
  End Sub

  ''' <summary>
  ''' Wire order is four strings, the expiry date, the three enums as integers, Delayed, Sequence
  ''' and then the item list. ReadFields mirrors this exactly.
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
    Items.Write(w)
  End Sub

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
    ' A new list replaces any earlier one before reading, so a reused message keeps no old items.
    Items = New MsgContractTradeD2.ItemList
    Items.Read(r, MessageVersion)
  End Sub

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
    Items.SaveXML(node, "Items")
  End Sub

  ''' <summary>
  ''' The body is exactly the output of WriteFields, copied out by ToArray whatever the stream's
  ''' position.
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
  ''' The root element is named after the message type, and the items follow it as children named by
  ''' their Type.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
