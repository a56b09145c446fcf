Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The answer to a market details request: the market's details, or a text saying why there are none.
''' </summary>
Public Class MsgRTDMarketDetailsResponse
  Inherits Message

  ''' <summary>
  ''' Version this class writes; the byte constructor hands it to the base next to the
  ''' piMessageVersion that came with the data.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public ExchangeID As String
  Public ContractID As String
  Public MarketID As String
  Public MarketIdent As Integer
  Public ExchangeDescription As String
  Public ContractDescription As String
  Public MarketDescription As String
  Public MarketShortDescription As String
  Public Currency As String
  Public Enabled As Boolean
  Public ExpiryDate As Integer
  Public LastTradingDate As Date
  Public PointValue As Decimal
  Public PriceCode As String
  Public OrderTypes As Integer
  Public ContractType As ContractType
  Public StrategyType As StrategyType
  Public Decimals As Integer
  Public RealDecimals As Integer
  Public DisplayDecimals As Integer
  Public ClearingDecimals As Integer
  Public VTT As String
  ''' <summary>
  ''' MinCabPrice and StrikePrice may be absent: they go through WritePrice and ReadPrice, and the
  ''' XML leaves out their attributes when they are Nothing.
  ''' </summary>
  Public MinCabPrice As Price?
  Public StrikePrice As Price?
  ''' <summary>
  ''' Not nullable, unlike the two prices above: it uses the Write7BitPrice and Read7BitPrice pair
  ''' and its attribute is always written. Assigning Nothing to it in InitMessageData gives the
  ''' structure's default value.
  ''' </summary>
  Public MinPriceIncrement As Price
  Public YieldYears As Integer
  Public YieldParValue As Double
  Public YieldRate As Double
  Public YieldValueDenominator As Integer
  Public YieldRedemption As Double
  Public YieldPaymentsPerYear As Double
  Public YieldBasis As Integer
  Public Text As String

  Public Sub New()
    MyBase.New(MessageType.RTDMarketDetailsResponse, MessageCategory.RTD, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.RTDMarketDetailsResponse, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Chains to the parameterless constructor, then fills only the three identifiers and Text; the
  ''' other fields are not touched here, so a reply built this way carries identifiers and a text.
  ''' </summary>
  Public Sub New(ByVal pExchangeID As String, ByVal pContractID As String, ByVal pMarketID As String, ByVal pText As String)
    Me.New()
    ExchangeID = pExchangeID
    ContractID = pContractID
    MarketID = pMarketID
    Text = pText
  End Sub

  ''' <summary>
  ''' Gives every field a value for WriteFields and SaveXMLFields to emit; the two nullable prices
  ''' start as Nothing and are therefore left out of the XML.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    ExchangeID = ""
    ContractID = ""
    MarketID = ""
    MarketIdent = 0
    ExchangeDescription = ""
    ContractDescription = ""
    MarketDescription = ""
    MarketShortDescription = ""
    Currency = ""
    Enabled = False
    ExpiryDate = 0
    LastTradingDate = Date.MinValue
    PointValue = 0D
    PriceCode = ""
    OrderTypes = 0
    ContractType = ContractType.Undefined
    StrategyType = StrategyType.None
    Decimals = 0
    RealDecimals = 0
    DisplayDecimals = 0
    ClearingDecimals = 0
    VTT = ""
    MinCabPrice = Nothing
    StrikePrice = Nothing
    MinPriceIncrement = Nothing
    YieldYears = 0
    YieldParValue = 0.0R
    YieldRate = 0.0R
    YieldValueDenominator = 0
    YieldRedemption = 0.0R
    YieldPaymentsPerYear = 0.0R
    YieldBasis = 0
    Text = ""
  End Sub

  ''' <summary>
  ''' The wire layout is this exact sequence of 33 fields; ReadFields mirrors it call for call, so
  ''' adding, removing or reordering a field in one method without the other shifts every later
  ''' field.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    WriteShortString(w, MarketID)
    Write7BitInt(w, MarketIdent)
    WriteShortString(w, ExchangeDescription)
    WriteShortString(w, ContractDescription)
    WriteShortString(w, MarketDescription)
    WriteShortString(w, MarketShortDescription)
    WriteShortString(w, Currency)
    WriteBoolean(w, Enabled)
    Write7BitInt(w, ExpiryDate)
    Write7BitDatetime(w, LastTradingDate)
    Write7BitDecimal(w, PointValue)
    WriteShortString(w, PriceCode)
    Write7BitInt(w, OrderTypes)
    ' Enums travel as their integer values and are turned back with CType in ReadFields.
    Write7BitInt(w, CInt(ContractType))
    Write7BitInt(w, CInt(StrategyType))
    Write7BitInt(w, Decimals)
    Write7BitInt(w, RealDecimals)
    Write7BitInt(w, DisplayDecimals)
    Write7BitInt(w, ClearingDecimals)
    WriteShortString(w, VTT)
    WritePrice(w, MinCabPrice)
    WritePrice(w, StrikePrice)
    Write7BitPrice(w, MinPriceIncrement)
    Write7BitInt(w, YieldYears)
    ' The yield doubles are written by BinaryWriter itself as eight bytes each, so ReadFields must
    ' use r.ReadDouble at the same positions, not Read7BitInt.
    w.Write(YieldParValue)
    w.Write(YieldRate)
    Write7BitInt(w, YieldValueDenominator)
    w.Write(YieldRedemption)
    w.Write(YieldPaymentsPerYear)
    Write7BitInt(w, YieldBasis)
    WriteShortString(w, Text)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    MarketID = ReadShortString(r)
    MarketIdent = Read7BitInt(r)
    ExchangeDescription = ReadShortString(r)
    ContractDescription = ReadShortString(r)
    MarketDescription = ReadShortString(r)
    MarketShortDescription = ReadShortString(r)
    Currency = ReadShortString(r)
    Enabled = ReadBoolean(r)
    ExpiryDate = Read7BitInt(r)
    LastTradingDate = Read7BitDatetime(r)
    PointValue = Read7BitDecimal(r)
    PriceCode = ReadShortString(r)
    OrderTypes = Read7BitInt(r)
    ' CType does not check the number against the enum, so a value without a named member stays as
    ' a bare number, and SaveXMLFields then writes its digits instead of a name.
    ContractType = CType(Read7BitInt(r), ContractType)
    StrategyType = CType(Read7BitInt(r), StrategyType)
    Decimals = Read7BitInt(r)
    RealDecimals = Read7BitInt(r)
    DisplayDecimals = Read7BitInt(r)
    ClearingDecimals = Read7BitInt(r)
    VTT = ReadShortString(r)
    MinCabPrice = ReadPrice(r)
    StrikePrice = ReadPrice(r)
    MinPriceIncrement = Read7BitPrice(r)
    YieldYears = Read7BitInt(r)
    YieldParValue = r.ReadDouble
    YieldRate = r.ReadDouble
    YieldValueDenominator = Read7BitInt(r)
    YieldRedemption = r.ReadDouble
    YieldPaymentsPerYear = r.ReadDouble
    YieldBasis = Read7BitInt(r)
    Text = ReadShortString(r)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "MarketIdent", MarketIdent)
    SaveAttribute(node, "ExchangeDescription", ExchangeDescription)
    SaveAttribute(node, "ContractDescription", ContractDescription)
    SaveAttribute(node, "MarketDescription", MarketDescription)
    SaveAttribute(node, "MarketShortDescription", MarketShortDescription)
    SaveAttribute(node, "Currency", Currency)
    SaveAttribute(node, "Enabled", Enabled)
    SaveAttribute(node, "ExpiryDate", ExpiryDate)
    SaveAttribute(node, "LastTradingDate", LastTradingDate)
    SaveAttribute(node, "PointValue", PointValue)
    SaveAttribute(node, "PriceCode", PriceCode)
    SaveAttribute(node, "OrderTypes", OrderTypes)
    ' Enums are saved by name through ToString, while the binary form carries their numbers.
    SaveAttribute(node, "ContractType", ContractType.ToString)
    SaveAttribute(node, "StrategyType", StrategyType.ToString)
    SaveAttribute(node, "Decimals", Decimals)
    SaveAttribute(node, "RealDecimals", RealDecimals)
    SaveAttribute(node, "DisplayDecimals", DisplayDecimals)
    SaveAttribute(node, "ClearingDecimals", ClearingDecimals)
    SaveAttribute(node, "VTT", VTT)
    ' A price without a value writes no attribute at all, so a reader of the XML tells a missing
    ' price from a present one by the attribute's absence.
    If MinCabPrice IsNot Nothing Then SaveAttribute(node, "MinCabPrice", MinCabPrice.ToString)
    If StrikePrice IsNot Nothing Then SaveAttribute(node, "StrikePrice", StrikePrice.ToString)
    ' Written unconditionally because this field is not nullable; a default value still yields an
    ' attribute.
    SaveAttribute(node, "MinPriceIncrement", MinPriceIncrement.ToString)
    SaveAttribute(node, "YieldYears", YieldYears)
    SaveAttribute(node, "YieldParValue", YieldParValue)
    SaveAttribute(node, "YieldRate", YieldRate)
    SaveAttribute(node, "YieldValueDenominator", YieldValueDenominator)
    SaveAttribute(node, "YieldRedemption", YieldRedemption)
    SaveAttribute(node, "YieldPaymentsPerYear", YieldPaymentsPerYear)
    SaveAttribute(node, "YieldBasis", YieldBasis)
    SaveAttribute(node, "Text", Text)
  End Sub

  ''' <summary>
  ''' ToArray copies every byte written to the stream, whatever its position, so the array holds
  ''' exactly the WriteFields output.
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
  ''' The element takes its name from MessageType and has an empty namespace; OuterXml returns only
  ''' this element with its attributes, without an XML declaration.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
