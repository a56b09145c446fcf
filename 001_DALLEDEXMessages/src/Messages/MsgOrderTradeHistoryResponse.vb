Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The trades of a trade date with the exchanges, contracts, markets and users they refer to.
''' </summary>
Public Class MsgOrderTradeHistoryResponse
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' AccountID, TradeDate and ExchangeID form the header. The five lists follow, each serialised as
  ''' a count and then its items.
  ''' </summary>
  Public AccountID As String
  Public TradeDate As Date
  Public ExchangeID As String
  ''' <summary>
  ''' The lookup lists and the trades travel side by side. Nothing here checks that a Trade's
  ''' MarketID or UserID, or a Market's ContractID, has a matching entry in another list.
  ''' </summary>
  Public Exchanges As List(Of MsgOrderTradeHistoryResponse.Exchange)
  Public Contracts As List(Of MsgOrderTradeHistoryResponse.Contract)
  Public Markets As List(Of MsgOrderTradeHistoryResponse.Market)
  Public Users As List(Of MsgOrderTradeHistoryResponse.User)
  Public Trades As List(Of MsgOrderTradeHistoryResponse.Trade)

  Public Sub New()
    MyBase.New(MessageType.OrderTradeHistoryResponse, MessageCategory.Order, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' The parsing constructor hands the version the bytes were written with, this class's latest
  ''' version and the raw data to Message.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OrderTradeHistoryResponse, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' An exchange entry of two strings. Write, Read and SaveXML all use the order ExchangeID,
  ''' Description.
  ''' </summary>
  Public Class Exchange
    Public ExchangeID As String = ""
    Public Description As String = ""

    Public Overridable Sub Write(ByVal w As BinaryWriter)
      WriteShortString(w, ExchangeID)
      WriteShortString(w, Description)
    End Sub

    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      ExchangeID = ReadShortString(r)
      Description = ReadShortString(r)
    End Sub

    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "ExchangeID", ExchangeID)
      SaveAttribute(node, "Description", Description)
    End Sub
  End Class

  ''' <summary>
  ''' A contract entry with its currency. CurrencyRate is a Decimal that defaults to 0 and is
  ''' carried with Write7BitDecimal and Read7BitDecimal.
  ''' </summary>
  Public Class Contract
    Public ExchangeID As String = ""
    Public ContractID As String = ""
    Public Description As String = ""
    Public Currency As String = ""
    Public CurrencyRate As Decimal = 0D

    ''' <summary>
    ''' This field order is the wire layout and must match Read exactly.
    ''' </summary>
    Public Overridable Sub Write(ByVal w As BinaryWriter)
      WriteShortString(w, ExchangeID)
      WriteShortString(w, ContractID)
      WriteShortString(w, Description)
      WriteShortString(w, Currency)
      Write7BitDecimal(w, CurrencyRate)
    End Sub

    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      ExchangeID = ReadShortString(r)
      ContractID = ReadShortString(r)
      Description = ReadShortString(r)
      Currency = ReadShortString(r)
      CurrencyRate = Read7BitDecimal(r)
    End Sub

    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "ExchangeID", ExchangeID)
      SaveAttribute(node, "ContractID", ContractID)
      SaveAttribute(node, "Description", Description)
      SaveAttribute(node, "Currency", Currency)
      SaveAttribute(node, "CurrencyRate", CurrencyRate)
    End Sub
  End Class

  ''' <summary>
  ''' The largest item type in the message, with fourteen fields. ExpiryDate is an Integer, not a
  ''' Date, and goes on the wire through Write7BitInt, while DelistDate goes through
  ''' Write7BitDatetime.
  ''' </summary>
  Public Class Market
    Public MarketID As String = ""
    Public ExchangeID As String = ""
    Public ContractID As String = ""
    Public Description As String = ""
    Public ExpiryDate As Integer = 0
    Public Details As String = ""
    Public DelistDate As Date = Date.MinValue
    Public ContractType As ContractType = ContractType.Undefined
    Public StrategyType As StrategyType = StrategyType.None
    Public OrderTypes As Integer = 0
    Public Denominator As Integer = 0
    Public Numerator As Integer = 0
    Public PriceCode As String = ""
    Public TickValue As Decimal = 0D

    ''' <summary>
    ''' Writes fourteen values in declaration order. ContractType and StrategyType go out as their
    ''' integer values, and Read casts them back without checking that they are defined members.
    ''' </summary>
    Public Overridable Sub Write(ByVal w As BinaryWriter)
      WriteShortString(w, MarketID)
      WriteShortString(w, ExchangeID)
      WriteShortString(w, ContractID)
      WriteShortString(w, Description)
      Write7BitInt(w, ExpiryDate)
      WriteShortString(w, Details)
      Write7BitDatetime(w, DelistDate)
      Write7BitInt(w, CInt(ContractType))
      Write7BitInt(w, CInt(StrategyType))
      Write7BitInt(w, OrderTypes)
      Write7BitInt(w, Denominator)
      Write7BitInt(w, Numerator)
      WriteShortString(w, PriceCode)
      Write7BitDecimal(w, TickValue)
    End Sub

    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      MarketID = ReadShortString(r)
      ExchangeID = ReadShortString(r)
      ContractID = ReadShortString(r)
      Description = ReadShortString(r)
      ExpiryDate = Read7BitInt(r)
      Details = ReadShortString(r)
      DelistDate = Read7BitDatetime(r)
      ContractType = CType(Read7BitInt(r), ContractType)
      StrategyType = CType(Read7BitInt(r), StrategyType)
      OrderTypes = Read7BitInt(r)
      Denominator = Read7BitInt(r)
      Numerator = Read7BitInt(r)
      PriceCode = ReadShortString(r)
      TickValue = Read7BitDecimal(r)
    End Sub

    ''' <summary>
    ''' Attributes follow the declaration order, with the two enums saved by name through ToString.
    ''' </summary>
    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "MarketID", MarketID)
      SaveAttribute(node, "ExchangeID", ExchangeID)
      SaveAttribute(node, "ContractID", ContractID)
      SaveAttribute(node, "Description", Description)
      SaveAttribute(node, "ExpiryDate", ExpiryDate)
      SaveAttribute(node, "Details", Details)
      SaveAttribute(node, "DelistDate", DelistDate)
      SaveAttribute(node, "ContractType", ContractType.ToString)
      SaveAttribute(node, "StrategyType", StrategyType.ToString)
      SaveAttribute(node, "OrderTypes", OrderTypes)
      SaveAttribute(node, "Denominator", Denominator)
      SaveAttribute(node, "Numerator", Numerator)
      SaveAttribute(node, "PriceCode", PriceCode)
      SaveAttribute(node, "TickValue", TickValue)
    End Sub
  End Class

  ''' <summary>
  ''' A user entry. Its second field is spelled Username, so its XML attribute is Username, unlike
  ''' the UserName field of MsgOrderSubmission2.
  ''' </summary>
  Public Class User
    Public UserID As String = ""
    Public Username As String = ""

    Public Overridable Sub Write(ByVal w As BinaryWriter)
      WriteShortString(w, UserID)
      WriteShortString(w, Username)
    End Sub

    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      UserID = ReadShortString(r)
      Username = ReadShortString(r)
    End Sub

    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "UserID", UserID)
      SaveAttribute(node, "Username", Username)
    End Sub
  End Class

  ''' <summary>
  ''' One trade of the requested date. Price is nullable and defaults to Nothing, and RTS is carried
  ''' with WriteBoolean and ReadBoolean.
  ''' </summary>
  Public Class Trade
    Public UniqueID As String = ""
    Public AccountID As String = ""
    Public MarketID As String = ""
    Public UserID As String = ""
    Public BuySell As BuySell = BuySell.Undefined
    Public Volume As Integer = 0
    Public Price As Price? = Nothing
    Public SequenceOrder As Integer = 0
    Public Time As Date = Date.MinValue
    Public SubmitTime As Date = Date.MinValue
    Public PriceType As PriceType = CType(0, PriceType)
    Public RTS As Boolean = False

    ''' <summary>
    ''' Writes twelve values in declaration order. Time and SubmitTime both go through
    ''' Write7BitDatetime, and Read must consume them in the same order.
    ''' </summary>
    Public Overridable Sub Write(ByVal w As BinaryWriter)
      WriteShortString(w, UniqueID)
      WriteShortString(w, AccountID)
      WriteShortString(w, MarketID)
      WriteShortString(w, UserID)
      Write7BitInt(w, CInt(BuySell))
      Write7BitInt(w, Volume)
      WritePrice(w, Price)
      Write7BitInt(w, SequenceOrder)
      Write7BitDatetime(w, Time)
      Write7BitDatetime(w, SubmitTime)
      Write7BitInt(w, CInt(PriceType))
      WriteBoolean(w, RTS)
    End Sub

    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      UniqueID = ReadShortString(r)
      AccountID = ReadShortString(r)
      MarketID = ReadShortString(r)
      UserID = ReadShortString(r)
      BuySell = CType(Read7BitInt(r), BuySell)
      Volume = Read7BitInt(r)
      Price = ReadPrice(r)
      SequenceOrder = Read7BitInt(r)
      Time = Read7BitDatetime(r)
      SubmitTime = Read7BitDatetime(r)
      PriceType = CType(Read7BitInt(r), PriceType)
      RTS = ReadBoolean(r)
    End Sub

    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "UniqueID", UniqueID)
      SaveAttribute(node, "AccountID", AccountID)
      SaveAttribute(node, "MarketID", MarketID)
      SaveAttribute(node, "UserID", UserID)
      SaveAttribute(node, "BuySell", BuySell.ToString)
      SaveAttribute(node, "Volume", Volume)
      ' When Price is Nothing the attribute is left out entirely.
      If Price IsNot Nothing Then SaveAttribute(node, "Price", Price.ToString)
      SaveAttribute(node, "SequenceOrder", SequenceOrder)
      SaveAttribute(node, "Time", Time)
      SaveAttribute(node, "SubmitTime", SubmitTime)
      SaveAttribute(node, "PriceType", PriceType.ToString)
      SaveAttribute(node, "RTS", RTS)
    End Sub
  End Class

  ''' <summary>
  ''' Gives a new response empty strings, Date.MinValue and five new empty lists, so WriteFields and
  ''' SaveXMLFields can enumerate every list before anything is added.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    AccountID = ""
    TradeDate = Date.MinValue
    ExchangeID = ""
    Exchanges = New List(Of MsgOrderTradeHistoryResponse.Exchange)
    Contracts = New List(Of MsgOrderTradeHistoryResponse.Contract)
    Markets = New List(Of MsgOrderTradeHistoryResponse.Market)
    Users = New List(Of MsgOrderTradeHistoryResponse.User)
    Trades = New List(Of MsgOrderTradeHistoryResponse.Trade)
  End Sub

  ''' <summary>
  ''' The layout is three header fields, then five count-prefixed sections in the fixed order
  ''' Exchanges, Contracts, Markets, Users, Trades. For one exchange and no contracts, the stream
  ''' holds the header, 1, the exchange's two strings, 0, and then the Markets count.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, AccountID)
    Write7BitDatetime(w, TradeDate)
    WriteShortString(w, ExchangeID)
    Write7BitInt(w, Exchanges.Count)
    For Each loItem As MsgOrderTradeHistoryResponse.Exchange In Exchanges
      loItem.Write(w)
    Next
    Write7BitInt(w, Contracts.Count)
    For Each loItem As MsgOrderTradeHistoryResponse.Contract In Contracts
      loItem.Write(w)
    Next
    Write7BitInt(w, Markets.Count)
    For Each loItem As MsgOrderTradeHistoryResponse.Market In Markets
      loItem.Write(w)
    Next
    Write7BitInt(w, Users.Count)
    For Each loItem As MsgOrderTradeHistoryResponse.User In Users
      loItem.Write(w)
    Next
    Write7BitInt(w, Trades.Count)
    For Each loItem As MsgOrderTradeHistoryResponse.Trade In Trades
      loItem.Write(w)
    Next
  End Sub

  ''' <summary>
  ''' Must walk the sections in the same order as WriteFields. Each section's count is read once as
  ''' its loop bound, so a count of 0 reads nothing and leaves that list empty, and one misread
  ''' count shifts every later section.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    AccountID = ReadShortString(r)
    TradeDate = Read7BitDatetime(r)
    ExchangeID = ReadShortString(r)
    Exchanges = New List(Of MsgOrderTradeHistoryResponse.Exchange)
    For i As Integer = 1 To Read7BitInt(r)
      Dim loItem As New MsgOrderTradeHistoryResponse.Exchange
      ' Each item receives the message's MessageVersion as piVersion, and the same holds in the
      ' four loops below.
      loItem.Read(r, MessageVersion)
      Exchanges.Add(loItem)
    Next
    Contracts = New List(Of MsgOrderTradeHistoryResponse.Contract)
    For i As Integer = 1 To Read7BitInt(r)
      Dim loItem As New MsgOrderTradeHistoryResponse.Contract
      loItem.Read(r, MessageVersion)
      Contracts.Add(loItem)
    Next
    Markets = New List(Of MsgOrderTradeHistoryResponse.Market)
    For i As Integer = 1 To Read7BitInt(r)
      Dim loItem As New MsgOrderTradeHistoryResponse.Market
      loItem.Read(r, MessageVersion)
      Markets.Add(loItem)
    Next
    Users = New List(Of MsgOrderTradeHistoryResponse.User)
    For i As Integer = 1 To Read7BitInt(r)
      Dim loItem As New MsgOrderTradeHistoryResponse.User
      loItem.Read(r, MessageVersion)
      Users.Add(loItem)
    Next
    Trades = New List(Of MsgOrderTradeHistoryResponse.Trade)
    For i As Integer = 1 To Read7BitInt(r)
      Dim loItem As New MsgOrderTradeHistoryResponse.Trade
      loItem.Read(r, MessageVersion)
      Trades.Add(loItem)
    Next
  End Sub

  ''' <summary>
  ''' Writes the three header attributes, then child elements grouped by kind: all Exchange
  ''' elements, then Contract, Market, User and Trade, with each group in list order.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "AccountID", AccountID)
    SaveAttribute(node, "TradeDate", TradeDate)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    For Each loItem As MsgOrderTradeHistoryResponse.Exchange In Exchanges
      loItem.SaveXML(node, "Exchange")
    Next
    For Each loItem As MsgOrderTradeHistoryResponse.Contract In Contracts
      loItem.SaveXML(node, "Contract")
    Next
    For Each loItem As MsgOrderTradeHistoryResponse.Market In Markets
      loItem.SaveXML(node, "Market")
    Next
    For Each loItem As MsgOrderTradeHistoryResponse.User In Users
      loItem.SaveXML(node, "User")
    Next
    For Each loItem As MsgOrderTradeHistoryResponse.Trade In Trades
      loItem.SaveXML(node, "Trade")
    Next
  End Sub

  ''' <summary>
  ''' Runs WriteFields into memory and returns the whole buffer, whatever the stream position.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Reads from the start of pbData with the same UTF-8 encoding the writer used. Any trailing
  ''' bytes after the last trade are left unread.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' Returns one element named from the message type, filled through SaveXMLFields.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
