Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The reference data of one market: its contract, expiry, price format, tick value and, for a strategy, its legs.
''' </summary>
Public Class MsgMarketDetails
  Inherits MsgMarketBase

  ''' <summary>
  ''' Stamped on messages built here; messages decoded from bytes also receive the sender's version,
  ''' which ReadFields passes on to Legs.Read.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public ExchangeID As String
  Public ContractID As String
  Public ContractType As ContractType
  Public StrategyType As StrategyType
  Public MarketRef As String
  Public Description As String
  Public Group As String
  Public SecurityGroup As String
  Public Details As String
  ''' <summary>
  ''' Kept as a plain integer and copied as it is in the binary and XML forms.
  ''' </summary>
  Public ExpiryDate As Integer
  Public LastTradingDate As Date
  Public ActivationDate As Date
  Public DelistDate As Date
  Public ExchangeDelistDate As Date
  Public Disabled As Boolean
  Public Changed As Boolean
  Public Decimals As Integer
  Public ClearingDecimals As Integer
  Public RealDecimals As Integer
  Public DisplayDecimals As Integer
  Public PriceCode As String
  Public ClearingPriceCode As String
  ''' <summary>
  ''' Not nullable, unlike MinCabPrice and StrikePrice, so it always has a value and is always
  ''' written, even when never set.
  ''' </summary>
  Public MinPriceIncrement As Price
  Public TickValue As Decimal
  Public ClearingTickValue As Decimal
  ''' <summary>
  ''' Derived by UpdatePointValue as TickValue divided by MinPriceIncrement; it is also carried on
  ''' the wire, so a reader takes the sender's value instead of computing it again.
  ''' </summary>
  Public PointValue As Decimal
  Public MinCabPrice As Price?
  Public StrikePrice As Price?
  Public UnderlyingMarketID As String
  Public VolumeIncrement As Integer
  Public OrderTypes As Integer
  ''' <summary>
  ''' The only field written as a raw 8-byte double instead of a 7-bit encoded value.
  ''' </summary>
  Public StrategyRatio As Double
  Public MaintMargin As Decimal
  Public MaintIntraMargin As Decimal
  Public MaintVolScan As Decimal
  Public VTT As String
  ''' <summary>
  ''' Replaced by a new list on every reset and every read, so a reference kept from before does not
  ''' see later data.
  ''' </summary>
  Public Legs As MsgMarketDetails.LegList

  Public Sub New()
    MyBase.New(MessageType.MarketDetails, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketDetails, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

    ''' <summary>
    ''' One leg of a strategy; the string fields start empty so that writing never meets a Nothing
    ''' string.
    ''' </summary>
    Public Class LegItem
      Public Index As Integer
      Public MarketID As String = ""
      Public Volume As Integer
      Public MarketRef As String = ""
      Public Delta As String = ""
      Public Price As Price?
      Public Group As Integer
    End Class
  
    ''' <summary>
    ''' The legs of a strategy market, by leg index.
    ''' </summary>
    Public Class LegList
      ''' <summary>
      ''' Keyed and sorted by leg index, so the legs are enumerated from the lowest index up
      ''' whatever order they were added in.
      ''' </summary>
      Private ReadOnly moItems As New SortedDictionary(Of Integer, LegItem)
  
      Public Sub Add(ByVal piIndex As Integer, ByVal psMarketID As String, ByVal piVolume As Integer, ByVal psMarketRef As String, ByVal psDelta As String, ByVal poPrice As Price?, ByVal piGroup As Integer)
        ' A second Add with the same index replaces the earlier leg instead of failing. Nothing
        ' strings become "", so the Write call that follows always has a string to write.
        moItems(piIndex) = New LegItem With {.Index = piIndex, .MarketID = If(psMarketID, ""), .Volume = piVolume, .MarketRef = If(psMarketRef, ""), .Delta = If(psDelta, ""), .Price = poPrice, .Group = piGroup}
      End Sub
  
      ''' <summary>
      ''' The leg at index, or Nothing.
      ''' </summary>
      Default Public ReadOnly Property Item(ByVal index As Integer) As LegItem
        Get
          Dim loItem As LegItem = Nothing
          ' TryGetValue sets loItem to Nothing when the index is missing, so an absent leg comes
          ' back as Nothing rather than an exception.
          moItems.TryGetValue(index, loItem)
          Return loItem
        End Get
      End Property
  
      Public ReadOnly Property Count As Integer
        Get
          Return moItems.Count
        End Get
      End Property
  
      Public Sub Clear()
        moItems.Clear()
      End Sub
  
      ''' <summary>
      ''' Writes the leg count first, then each leg's seven fields in ascending index order. Read
      ''' depends on exactly this layout.
      ''' </summary>
      Public Sub Write(ByVal w As BinaryWriter)
        Write7BitInt(w, moItems.Count)
        For Each loItem As LegItem In moItems.Values
          Write7BitInt(w, loItem.Index)
          WriteShortString(w, loItem.MarketID)
          Write7BitInt(w, loItem.Volume)
          WriteShortString(w, loItem.MarketRef)
          WriteShortString(w, loItem.Delta)
          WritePrice(w, loItem.Price)
          Write7BitInt(w, loItem.Group)
        Next
      End Sub
  
      Public Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
        ' Clears any existing legs so that a repeated read does not mix old and new legs.
        moItems.Clear()
        Dim liCount As Integer = Read7BitInt(r)
        For i As Integer = 1 To liCount
          ' Visual Basic evaluates the arguments left to right, so the reads follow the order
          ' Write used: index, market ID, volume, market ref, delta, price, group. Reordering the
          ' parameters of Add would break this unless Write changes too.
          Add(Read7BitInt(r), ReadShortString(r), Read7BitInt(r), ReadShortString(r), ReadShortString(r), ReadPrice(r), Read7BitInt(r))
        Next
      End Sub
  
      Public Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
        ' Each leg becomes a Leg element appended straight under poParent, in index order.
        For Each loItem As LegItem In moItems.Values
          Dim node As XmlNode = poParent.OwnerDocument.CreateElement("Leg")
          poParent.AppendChild(node)
          SaveAttribute(node, "Index", loItem.Index)
          SaveAttribute(node, "MarketID", loItem.MarketID)
          SaveAttribute(node, "Volume", loItem.Volume)
          SaveAttribute(node, "Delta", loItem.Delta)
          ' A leg without a price gets no Price attribute.
          If loItem.Price.HasValue Then SaveAttribute(node, "Price", loItem.Price.Value.ToString)
          SaveAttribute(node, "Group", loItem.Group)
        Next
      End Sub
    End Class
  
    ''' <summary>
    ''' Only Decimals changes; ClearingDecimals, RealDecimals and DisplayDecimals keep their values.
    ''' </summary>
    Public Sub SetDecimals(ByVal piDecimals As Integer)
      Decimals = piDecimals
      Unprepared()
    End Sub
  
    Public Sub SetPriceCode(ByVal psPriceCode As String, ByVal psClearingPriceCode As String)
      ' Nothing is stored as "", which keeps WriteFields free of Nothing strings.
      PriceCode = If(psPriceCode, "")
      ClearingPriceCode = If(psClearingPriceCode, "")
      Unprepared()
    End Sub
  
    ''' <summary>
    ''' Sets the value of one price increment; the point value follows from the increment.
    ''' </summary>
    Public Sub SetTickValue(ByVal pdTickValue As Double, ByVal pdClearingTickValue As Double)
      ' Doubles are converted to Decimal here, and every later sum is done in Decimal.
      TickValue = CDec(pdTickValue)
      ClearingTickValue = CDec(pdClearingTickValue)
      UpdatePointValue()
    End Sub
  
    Public Sub SetMinPriceIncrement(ByVal poIncrement As Price)
      MinPriceIncrement = poIncrement
      ' The point value depends on the increment too, so it is computed again whenever either
      ' input changes.
      UpdatePointValue()
    End Sub
  
    Private Sub UpdatePointValue()
      ' For example, a tick value of 12.5 with an increment of 0.25 gives 12.5 / 0.25 = 50. If
      ' either value is zero, PointValue keeps its earlier value instead of being cleared, and the
      ' division by zero cannot happen.
      If CDec(MinPriceIncrement) <> 0D AndAlso TickValue <> 0D Then PointValue = TickValue / CDec(MinPriceIncrement)
      ' Called even when the guard above skips the calculation, so every setter finishes with
      ' Unprepared.
      Unprepared()
    End Sub
  
  Protected Overrides Sub InitMessageData()
    MarketID = ""
    MarketIdent = 0
    ExchangeID = ""
    ContractID = ""
    ContractType = ContractType.Undefined
    StrategyType = StrategyType.None
    MarketRef = ""
    Description = ""
    Group = ""
    SecurityGroup = ""
    Details = ""
    ExpiryDate = 0
    LastTradingDate = Date.MinValue
    ActivationDate = Date.MinValue
    DelistDate = Date.MinValue
    ExchangeDelistDate = Date.MinValue
    Disabled = False
    Changed = False
    Decimals = 0
    ClearingDecimals = 0
    RealDecimals = 0
    DisplayDecimals = 0
    PriceCode = ""
    ClearingPriceCode = ""
    ' Price is a value type, so Nothing here sets its default value rather than leaving it empty.
    MinPriceIncrement = Nothing
    TickValue = 0D
    ClearingTickValue = 0D
    PointValue = 0D
    MinCabPrice = Nothing
    StrikePrice = Nothing
    UnderlyingMarketID = ""
    VolumeIncrement = 0
    OrderTypes = 0
    StrategyRatio = 0.0R
    MaintMargin = 0D
    MaintIntraMargin = 0D
    MaintVolScan = 0D
    VTT = ""
    ' A new empty list, so a message that has been reset never shares legs with a previous one.
    Legs = New MsgMarketDetails.LegList
  End Sub

  ''' <summary>
  ''' Field order here is the binary layout and must match ReadFields exactly, ending with the leg
  ''' list.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, MarketID)
    Write7BitInt(w, MarketIdent)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    Write7BitInt(w, CInt(ContractType))
    Write7BitInt(w, CInt(StrategyType))
    WriteShortString(w, MarketRef)
    WriteShortString(w, Description)
    WriteShortString(w, Group)
    WriteShortString(w, SecurityGroup)
    WriteShortString(w, Details)
    Write7BitInt(w, ExpiryDate)
    Write7BitDatetime(w, LastTradingDate)
    Write7BitDatetime(w, ActivationDate)
    Write7BitDatetime(w, DelistDate)
    Write7BitDatetime(w, ExchangeDelistDate)
    WriteBoolean(w, Disabled)
    WriteBoolean(w, Changed)
    Write7BitInt(w, Decimals)
    Write7BitInt(w, ClearingDecimals)
    Write7BitInt(w, RealDecimals)
    Write7BitInt(w, DisplayDecimals)
    WriteShortString(w, PriceCode)
    WriteShortString(w, ClearingPriceCode)
    ' A different writer from the WritePrice calls below, because this price cannot be absent.
    Write7BitPrice(w, MinPriceIncrement)
    Write7BitDecimal(w, TickValue)
    Write7BitDecimal(w, ClearingTickValue)
    Write7BitDecimal(w, PointValue)
    WritePrice(w, MinCabPrice)
    WritePrice(w, StrikePrice)
    WriteShortString(w, UnderlyingMarketID)
    Write7BitInt(w, VolumeIncrement)
    Write7BitInt(w, OrderTypes)
    ' BinaryWriter writes a Double as 8 little-endian bytes; ReadDouble reads the same width back.
    w.Write(StrategyRatio)
    Write7BitDecimal(w, MaintMargin)
    Write7BitDecimal(w, MaintIntraMargin)
    Write7BitDecimal(w, MaintVolScan)
    WriteShortString(w, VTT)
    Legs.Write(w)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    MarketID = ReadShortString(r)
    MarketIdent = Read7BitInt(r)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    ContractType = CType(Read7BitInt(r), ContractType)
    StrategyType = CType(Read7BitInt(r), StrategyType)
    MarketRef = ReadShortString(r)
    Description = ReadShortString(r)
    Group = ReadShortString(r)
    SecurityGroup = ReadShortString(r)
    Details = ReadShortString(r)
    ExpiryDate = Read7BitInt(r)
    LastTradingDate = Read7BitDatetime(r)
    ActivationDate = Read7BitDatetime(r)
    DelistDate = Read7BitDatetime(r)
    ExchangeDelistDate = Read7BitDatetime(r)
    Disabled = ReadBoolean(r)
    Changed = ReadBoolean(r)
    Decimals = Read7BitInt(r)
    ClearingDecimals = Read7BitInt(r)
    RealDecimals = Read7BitInt(r)
    DisplayDecimals = Read7BitInt(r)
    PriceCode = ReadShortString(r)
    ClearingPriceCode = ReadShortString(r)
    MinPriceIncrement = Read7BitPrice(r)
    TickValue = Read7BitDecimal(r)
    ClearingTickValue = Read7BitDecimal(r)
    PointValue = Read7BitDecimal(r)
    MinCabPrice = ReadPrice(r)
    StrikePrice = ReadPrice(r)
    UnderlyingMarketID = ReadShortString(r)
    VolumeIncrement = Read7BitInt(r)
    OrderTypes = Read7BitInt(r)
    StrategyRatio = r.ReadDouble
    MaintMargin = Read7BitDecimal(r)
    MaintIntraMargin = Read7BitDecimal(r)
    MaintVolScan = Read7BitDecimal(r)
    VTT = ReadShortString(r)
    ' A fresh list is created before reading, so the list the message had before is left
    ' unchanged.
    Legs = New MsgMarketDetails.LegList
    ' The sender's message version is passed on to the leg reader.
    Legs.Read(r, MessageVersion)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "MarketIdent", MarketIdent)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
    SaveAttribute(node, "ContractType", ContractType.ToString)
    SaveAttribute(node, "StrategyType", StrategyType.ToString)
    SaveAttribute(node, "MarketRef", MarketRef)
    SaveAttribute(node, "Description", Description)
    SaveAttribute(node, "Group", Group)
    SaveAttribute(node, "SecurityGroup", SecurityGroup)
    SaveAttribute(node, "Details", Details)
    SaveAttribute(node, "ExpiryDate", ExpiryDate)
    SaveAttribute(node, "LastTradingDate", LastTradingDate)
    SaveAttribute(node, "ActivationDate", ActivationDate)
    SaveAttribute(node, "DelistDate", DelistDate)
    SaveAttribute(node, "ExchangeDelistDate", ExchangeDelistDate)
    SaveAttribute(node, "Disabled", Disabled)
    SaveAttribute(node, "Changed", Changed)
    SaveAttribute(node, "Decimals", Decimals)
    SaveAttribute(node, "ClearingDecimals", ClearingDecimals)
    SaveAttribute(node, "RealDecimals", RealDecimals)
    SaveAttribute(node, "DisplayDecimals", DisplayDecimals)
    SaveAttribute(node, "PriceCode", PriceCode)
    SaveAttribute(node, "ClearingPriceCode", ClearingPriceCode)
    ' Always written, because the increment cannot be absent.
    SaveAttribute(node, "MinPriceIncrement", MinPriceIncrement.ToString)
    SaveAttribute(node, "TickValue", TickValue)
    SaveAttribute(node, "ClearingTickValue", ClearingTickValue)
    SaveAttribute(node, "PointValue", PointValue)
    ' Nullable prices are written only when present.
    If MinCabPrice IsNot Nothing Then SaveAttribute(node, "MinCabPrice", MinCabPrice.ToString)
    If StrikePrice IsNot Nothing Then SaveAttribute(node, "StrikePrice", StrikePrice.ToString)
    SaveAttribute(node, "UnderlyingMarketID", UnderlyingMarketID)
    SaveAttribute(node, "VolumeIncrement", VolumeIncrement)
    SaveAttribute(node, "OrderTypes", OrderTypes)
    SaveAttribute(node, "StrategyRatio", StrategyRatio)
    SaveAttribute(node, "MaintMargin", MaintMargin)
    SaveAttribute(node, "MaintIntraMargin", MaintIntraMargin)
    SaveAttribute(node, "MaintVolScan", MaintVolScan)
    SaveAttribute(node, "VTT", VTT)
    ' Leg elements go directly under the message element; the name "Legs" given here does not
    ' create an element of its own.
    Legs.SaveXML(node, "Legs")
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    ' Reads with the same UTF8 encoding that BuildMessageBytes writes with.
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
