Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A position of an account in one market for Excel.
''' </summary>
Public Class MsgRTDPositionUpdate
  Inherits MsgRTDAccountBase

  ''' <summary>
  ''' Version number this class writes. It is passed to the base alone for a new message, and beside
  ''' the received version when parsing bytes.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' The plain fields, from here through PrevMargin, always go on the wire and always appear in the
  ''' XML. AccountID and AccountNumber are not declared here; they come from MsgRTDAccountBase.
  ''' </summary>
  Public MarketID As String
  Public Buys As Integer
  Public Sells As Integer
  Public WorkingBuys As Integer
  Public WorkingSells As Integer
  Public OvernightUPL As Decimal
  Public Margin As Decimal
  Public MP As Decimal
  Public OvernightPosition As Integer
  Public DayBuys As Integer
  Public DaySells As Integer
  Public TradeDate As Date
  Public Premium As Decimal
  Public TotalOpenVolume As Integer
  Public FeesAndCommissions As Decimal
  Public PrevNet As Integer
  Public PrevMargin As Decimal
  ''' <summary>
  ''' From here down every field is nullable. Nothing is a valid value that InitMessageData sets,
  ''' WritePrice or Write7BitDecimalN writes, and SaveXMLFields leaves out. Because Price is used
  ''' with ?, it must be a value type.
  ''' </summary>
  Public AverageOpenPrice As Price?
  Public TotalOpenPrice As Price?
  Public TotalBuyFillPrice As Price?
  Public TotalSellFillPrice As Price?
  Public DayTotalBuyFillPrice As Price?
  Public DayTotalSellFillPrice As Price?
  Public TotalOvernightPrice As Price?
  Public UPLPrevDayTheo As Decimal?
  Public UPLCurDayTheo As Decimal?
  Public UPL As Decimal?
  Public RPL As Decimal?
  Public UPLT As Decimal?
  Public UPLUSD As Decimal?
  Public UPLTUSD As Decimal?
  Public DayRPL As Decimal?
  Public DayRPLUSD As Decimal?
  Public DayUPL As Decimal?
  Public DayUPLUSD As Decimal?
  Public DayUPLT As Decimal?
  Public DayUPLTUSD As Decimal?
  Public UPLPrevDayHeldSettleSettle As Decimal?
  Public UPLCurDayHeldSettle As Decimal?
  Public UPLPrevDayMidPrice As Decimal?
  Public UPLCurDayMidPrice As Decimal?

  Public Sub New()
    MyBase.New(MessageType.rtdPositionUpdate, MessageCategory.RTD, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.rtdPositionUpdate, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Parameters follow the field declaration order, with the two account strings first. Many
  ''' neighbours share a type, so a shifted or swapped argument, such as pBuys given where pSells
  ''' belongs, still compiles and silently stores the wrong figure. Me.New() sets type, category and
  ''' version before any field is assigned.
  ''' </summary>
  Public Sub New(ByVal pAccountID As String, ByVal pAccountNumber As String, ByVal pMarketID As String, ByVal pBuys As Integer, ByVal pSells As Integer, ByVal pWorkingBuys As Integer, ByVal pWorkingSells As Integer, ByVal pOvernightUPL As Decimal, ByVal pMargin As Decimal, ByVal pMP As Decimal, ByVal pOvernightPosition As Integer, ByVal pDayBuys As Integer, ByVal pDaySells As Integer, ByVal pTradeDate As Date, ByVal pPremium As Decimal, ByVal pTotalOpenVolume As Integer, ByVal pFeesAndCommissions As Decimal, ByVal pPrevNet As Integer, ByVal pPrevMargin As Decimal, ByVal pAverageOpenPrice As Price?, ByVal pTotalOpenPrice As Price?, ByVal pTotalBuyFillPrice As Price?, ByVal pTotalSellFillPrice As Price?, ByVal pDayTotalBuyFillPrice As Price?, ByVal pDayTotalSellFillPrice As Price?, ByVal pTotalOvernightPrice As Price?, ByVal pUPLPrevDayTheo As Decimal?, ByVal pUPLCurDayTheo As Decimal?, ByVal pUPL As Decimal?, ByVal pRPL As Decimal?, ByVal pUPLT As Decimal?, ByVal pUPLUSD As Decimal?, ByVal pUPLTUSD As Decimal?, ByVal pDayRPL As Decimal?, ByVal pDayRPLUSD As Decimal?, ByVal pDayUPL As Decimal?, ByVal pDayUPLUSD As Decimal?, ByVal pDayUPLT As Decimal?, ByVal pDayUPLTUSD As Decimal?, ByVal pUPLPrevDayHeldSettleSettle As Decimal?, ByVal pUPLCurDayHeldSettle As Decimal?, ByVal pUPLPrevDayMidPrice As Decimal?, ByVal pUPLCurDayMidPrice As Decimal?)
    Me.New()
    AccountID = pAccountID
    AccountNumber = pAccountNumber
    MarketID = pMarketID
    Buys = pBuys
    Sells = pSells
    WorkingBuys = pWorkingBuys
    WorkingSells = pWorkingSells
    OvernightUPL = pOvernightUPL
    Margin = pMargin
    MP = pMP
    OvernightPosition = pOvernightPosition
    DayBuys = pDayBuys
    DaySells = pDaySells
    TradeDate = pTradeDate
    Premium = pPremium
    TotalOpenVolume = pTotalOpenVolume
    FeesAndCommissions = pFeesAndCommissions
    PrevNet = pPrevNet
    PrevMargin = pPrevMargin
    AverageOpenPrice = pAverageOpenPrice
    TotalOpenPrice = pTotalOpenPrice
    TotalBuyFillPrice = pTotalBuyFillPrice
    TotalSellFillPrice = pTotalSellFillPrice
    DayTotalBuyFillPrice = pDayTotalBuyFillPrice
    DayTotalSellFillPrice = pDayTotalSellFillPrice
    TotalOvernightPrice = pTotalOvernightPrice
    UPLPrevDayTheo = pUPLPrevDayTheo
    UPLCurDayTheo = pUPLCurDayTheo
    UPL = pUPL
    RPL = pRPL
    UPLT = pUPLT
    UPLUSD = pUPLUSD
    UPLTUSD = pUPLTUSD
    DayRPL = pDayRPL
    DayRPLUSD = pDayRPLUSD
    DayUPL = pDayUPL
    DayUPLUSD = pDayUPLUSD
    DayUPLT = pDayUPLT
    DayUPLTUSD = pDayUPLTUSD
    UPLPrevDayHeldSettleSettle = pUPLPrevDayHeldSettleSettle
    UPLCurDayHeldSettle = pUPLCurDayHeldSettle
    UPLPrevDayMidPrice = pUPLPrevDayMidPrice
    UPLCurDayMidPrice = pUPLCurDayMidPrice
  End Sub

  ''' <summary>
  ''' Sets the empty state: strings to "", counts and amounts to zero, and TradeDate to
  ''' Date.MinValue. Every nullable field becomes Nothing, so an empty message's XML holds only the
  ''' plain attributes.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    AccountID = ""
    AccountNumber = ""
    MarketID = ""
    Buys = 0
    Sells = 0
    WorkingBuys = 0
    WorkingSells = 0
    OvernightUPL = 0D
    Margin = 0D
    MP = 0D
    OvernightPosition = 0
    DayBuys = 0
    DaySells = 0
    TradeDate = Date.MinValue
    Premium = 0D
    TotalOpenVolume = 0
    FeesAndCommissions = 0D
    PrevNet = 0
    PrevMargin = 0D
    AverageOpenPrice = Nothing
    TotalOpenPrice = Nothing
    TotalBuyFillPrice = Nothing
    TotalSellFillPrice = Nothing
    DayTotalBuyFillPrice = Nothing
    DayTotalSellFillPrice = Nothing
    TotalOvernightPrice = Nothing
    UPLPrevDayTheo = Nothing
    UPLCurDayTheo = Nothing
    UPL = Nothing
    RPL = Nothing
    UPLT = Nothing
    UPLUSD = Nothing
    UPLTUSD = Nothing
    DayRPL = Nothing
    DayRPLUSD = Nothing
    DayUPL = Nothing
    DayUPLUSD = Nothing
    DayUPLT = Nothing
    DayUPLTUSD = Nothing
    UPLPrevDayHeldSettleSettle = Nothing
    UPLCurDayHeldSettle = Nothing
    UPLPrevDayMidPrice = Nothing
    UPLCurDayMidPrice = Nothing
  End Sub

  ''' <summary>
  ''' Binary layout in fixed order: the three strings, then the plain counts, amounts and the date,
  ''' then the seven prices, then the nullable decimals. Nothing marks a field's name or position,
  ''' so ReadFields must match this list call for call. Inserting, removing or retyping one slot
  ''' shifts every later field for any reader using the old order.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, AccountID)
    WriteShortString(w, AccountNumber)
    WriteShortString(w, MarketID)
    ' Counts go through Write7BitInt and money-like amounts through Write7BitDecimal. Each slot's
    ' Write helper has a matching Read helper in ReadFields, and the pair must stay the same type.
    Write7BitInt(w, Buys)
    Write7BitInt(w, Sells)
    Write7BitInt(w, WorkingBuys)
    Write7BitInt(w, WorkingSells)
    Write7BitDecimal(w, OvernightUPL)
    Write7BitDecimal(w, Margin)
    Write7BitDecimal(w, MP)
    Write7BitInt(w, OvernightPosition)
    Write7BitInt(w, DayBuys)
    Write7BitInt(w, DaySells)
    ' TradeDate is written even when it still holds Date.MinValue from InitMessageData, so readers
    ' get that value back rather than an absent date.
    Write7BitDatetime(w, TradeDate)
    Write7BitDecimal(w, Premium)
    Write7BitInt(w, TotalOpenVolume)
    Write7BitDecimal(w, FeesAndCommissions)
    Write7BitInt(w, PrevNet)
    Write7BitDecimal(w, PrevMargin)
    ' The Price? fields use WritePrice, and the Decimal? fields below use Write7BitDecimalN.
    ' Swapping one of these for a non-nullable helper would change the bytes written for that slot
    ' and for everything after it.
    WritePrice(w, AverageOpenPrice)
    WritePrice(w, TotalOpenPrice)
    WritePrice(w, TotalBuyFillPrice)
    WritePrice(w, TotalSellFillPrice)
    WritePrice(w, DayTotalBuyFillPrice)
    WritePrice(w, DayTotalSellFillPrice)
    WritePrice(w, TotalOvernightPrice)
    ' Nullable decimals, written in declaration order. The reader reads them back in exactly this
    ' sequence with Read7BitDecimalN.
    Write7BitDecimalN(w, UPLPrevDayTheo)
    Write7BitDecimalN(w, UPLCurDayTheo)
    Write7BitDecimalN(w, UPL)
    Write7BitDecimalN(w, RPL)
    Write7BitDecimalN(w, UPLT)
    Write7BitDecimalN(w, UPLUSD)
    Write7BitDecimalN(w, UPLTUSD)
    Write7BitDecimalN(w, DayRPL)
    Write7BitDecimalN(w, DayRPLUSD)
    Write7BitDecimalN(w, DayUPL)
    Write7BitDecimalN(w, DayUPLUSD)
    Write7BitDecimalN(w, DayUPLT)
    Write7BitDecimalN(w, DayUPLTUSD)
    Write7BitDecimalN(w, UPLPrevDayHeldSettleSettle)
    Write7BitDecimalN(w, UPLCurDayHeldSettle)
    Write7BitDecimalN(w, UPLPrevDayMidPrice)
    Write7BitDecimalN(w, UPLCurDayMidPrice)
  End Sub

  ''' <summary>
  ''' Mirror of WriteFields, line for line. For example, if TradeDate were read before DayBuys, the
  ''' date's bytes would be taken as a count and every later field would shift. Bytes left in the
  ''' buffer after UPLCurDayMidPrice are not read, and nothing here checks for them.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    AccountID = ReadShortString(r)
    AccountNumber = ReadShortString(r)
    MarketID = ReadShortString(r)
    Buys = Read7BitInt(r)
    Sells = Read7BitInt(r)
    WorkingBuys = Read7BitInt(r)
    WorkingSells = Read7BitInt(r)
    OvernightUPL = Read7BitDecimal(r)
    Margin = Read7BitDecimal(r)
    MP = Read7BitDecimal(r)
    OvernightPosition = Read7BitInt(r)
    DayBuys = Read7BitInt(r)
    DaySells = Read7BitInt(r)
    ' Read7BitDatetime pairs with Write7BitDatetime above. TradeDate is the only date in the
    ' layout.
    TradeDate = Read7BitDatetime(r)
    Premium = Read7BitDecimal(r)
    TotalOpenVolume = Read7BitInt(r)
    FeesAndCommissions = Read7BitDecimal(r)
    PrevNet = Read7BitInt(r)
    PrevMargin = Read7BitDecimal(r)
    ' The prices come back through ReadPrice and the decimals below through Read7BitDecimalN, in
    ' the same slots they were written.
    AverageOpenPrice = ReadPrice(r)
    TotalOpenPrice = ReadPrice(r)
    TotalBuyFillPrice = ReadPrice(r)
    TotalSellFillPrice = ReadPrice(r)
    DayTotalBuyFillPrice = ReadPrice(r)
    DayTotalSellFillPrice = ReadPrice(r)
    TotalOvernightPrice = ReadPrice(r)
    UPLPrevDayTheo = Read7BitDecimalN(r)
    UPLCurDayTheo = Read7BitDecimalN(r)
    UPL = Read7BitDecimalN(r)
    RPL = Read7BitDecimalN(r)
    UPLT = Read7BitDecimalN(r)
    UPLUSD = Read7BitDecimalN(r)
    UPLTUSD = Read7BitDecimalN(r)
    DayRPL = Read7BitDecimalN(r)
    DayRPLUSD = Read7BitDecimalN(r)
    DayUPL = Read7BitDecimalN(r)
    DayUPLUSD = Read7BitDecimalN(r)
    DayUPLT = Read7BitDecimalN(r)
    DayUPLTUSD = Read7BitDecimalN(r)
    UPLPrevDayHeldSettleSettle = Read7BitDecimalN(r)
    UPLCurDayHeldSettle = Read7BitDecimalN(r)
    UPLPrevDayMidPrice = Read7BitDecimalN(r)
    UPLCurDayMidPrice = Read7BitDecimalN(r)
  End Sub

  ''' <summary>
  ''' The plain fields are always written, so a freshly reset message still shows Buys as 0 and
  ''' TradeDate as Date.MinValue. The attribute text for these comes from the SaveAttribute overload
  ''' that matches each field's type.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "AccountID", AccountID)
    SaveAttribute(node, "AccountNumber", AccountNumber)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "Buys", Buys)
    SaveAttribute(node, "Sells", Sells)
    SaveAttribute(node, "WorkingBuys", WorkingBuys)
    SaveAttribute(node, "WorkingSells", WorkingSells)
    SaveAttribute(node, "OvernightUPL", OvernightUPL)
    SaveAttribute(node, "Margin", Margin)
    SaveAttribute(node, "MP", MP)
    SaveAttribute(node, "OvernightPosition", OvernightPosition)
    SaveAttribute(node, "DayBuys", DayBuys)
    SaveAttribute(node, "DaySells", DaySells)
    SaveAttribute(node, "TradeDate", TradeDate)
    SaveAttribute(node, "Premium", Premium)
    SaveAttribute(node, "TotalOpenVolume", TotalOpenVolume)
    SaveAttribute(node, "FeesAndCommissions", FeesAndCommissions)
    SaveAttribute(node, "PrevNet", PrevNet)
    SaveAttribute(node, "PrevMargin", PrevMargin)
    ' Each nullable field is written only when it has a value, so a missing attribute stands for
    ' Nothing. Its text comes from ToString of the underlying Price or Decimal.
    If AverageOpenPrice IsNot Nothing Then SaveAttribute(node, "AverageOpenPrice", AverageOpenPrice.ToString)
    If TotalOpenPrice IsNot Nothing Then SaveAttribute(node, "TotalOpenPrice", TotalOpenPrice.ToString)
    If TotalBuyFillPrice IsNot Nothing Then SaveAttribute(node, "TotalBuyFillPrice", TotalBuyFillPrice.ToString)
    If TotalSellFillPrice IsNot Nothing Then SaveAttribute(node, "TotalSellFillPrice", TotalSellFillPrice.ToString)
    If DayTotalBuyFillPrice IsNot Nothing Then SaveAttribute(node, "DayTotalBuyFillPrice", DayTotalBuyFillPrice.ToString)
    If DayTotalSellFillPrice IsNot Nothing Then SaveAttribute(node, "DayTotalSellFillPrice", DayTotalSellFillPrice.ToString)
    If TotalOvernightPrice IsNot Nothing Then SaveAttribute(node, "TotalOvernightPrice", TotalOvernightPrice.ToString)
    ' For example, UPL = Nothing produces no UPL attribute at all. UPL = 12.5D produces
    ' UPL="12.5", because Decimal.ToString follows the current culture; a culture with a comma
    ' decimal separator would give "12,5" instead.
    If UPLPrevDayTheo IsNot Nothing Then SaveAttribute(node, "UPLPrevDayTheo", UPLPrevDayTheo.ToString)
    If UPLCurDayTheo IsNot Nothing Then SaveAttribute(node, "UPLCurDayTheo", UPLCurDayTheo.ToString)
    If UPL IsNot Nothing Then SaveAttribute(node, "UPL", UPL.ToString)
    If RPL IsNot Nothing Then SaveAttribute(node, "RPL", RPL.ToString)
    If UPLT IsNot Nothing Then SaveAttribute(node, "UPLT", UPLT.ToString)
    If UPLUSD IsNot Nothing Then SaveAttribute(node, "UPLUSD", UPLUSD.ToString)
    If UPLTUSD IsNot Nothing Then SaveAttribute(node, "UPLTUSD", UPLTUSD.ToString)
    If DayRPL IsNot Nothing Then SaveAttribute(node, "DayRPL", DayRPL.ToString)
    If DayRPLUSD IsNot Nothing Then SaveAttribute(node, "DayRPLUSD", DayRPLUSD.ToString)
    If DayUPL IsNot Nothing Then SaveAttribute(node, "DayUPL", DayUPL.ToString)
    If DayUPLUSD IsNot Nothing Then SaveAttribute(node, "DayUPLUSD", DayUPLUSD.ToString)
    If DayUPLT IsNot Nothing Then SaveAttribute(node, "DayUPLT", DayUPLT.ToString)
    If DayUPLTUSD IsNot Nothing Then SaveAttribute(node, "DayUPLTUSD", DayUPLTUSD.ToString)
    If UPLPrevDayHeldSettleSettle IsNot Nothing Then SaveAttribute(node, "UPLPrevDayHeldSettleSettle", UPLPrevDayHeldSettleSettle.ToString)
    If UPLCurDayHeldSettle IsNot Nothing Then SaveAttribute(node, "UPLCurDayHeldSettle", UPLCurDayHeldSettle.ToString)
    If UPLPrevDayMidPrice IsNot Nothing Then SaveAttribute(node, "UPLPrevDayMidPrice", UPLPrevDayMidPrice.ToString)
    If UPLCurDayMidPrice IsNot Nothing Then SaveAttribute(node, "UPLCurDayMidPrice", UPLCurDayMidPrice.ToString)
  End Sub

  ''' <summary>
  ''' Same build path as the other messages: a UTF-8 BinaryWriter over a new MemoryStream, filled by
  ''' WriteFields and returned whole with ToArray.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Wraps the whole buffer in a reader and hands it to ReadFields, which decides how many bytes
  ''' are used.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' The element is named by the message type's text and made the document root. It is filled by
  ''' SaveXMLFields, and only its own markup is returned.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
