Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The reference data of a contract: type, currency, trading day, margins, yield terms and related contracts.
''' </summary>
Public Class MsgContractDetails2
  Inherits Message

  ''' <summary>
  ''' Version used by the parameterless constructor. The other constructor passes it to the base
  ''' alongside the version read with the payload.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public ExchangeID As String
  Public ContractID As String
  Public ContractType As ContractType
  Public Category As CategoryType
  Public Description As String
  Public Currency As String
  Public ClearingCode As String
  Public FloorCode As String
  Public ClearingExchange As String
  Public Disabled As Boolean
  Public UDS As Boolean
  Public MarketDataType As MarketDataType
  Public DetailsJSON As String
  Public TradingSchedule As String
  Public DayChangeTime As Date
  Public DayChangeTimeExceptions As String
  Public DayChangeTimeAlt As Date
  ''' <summary>
  ''' The seven margin fields travel as text. WriteFields stores each one's ToString and ReadFields
  ''' rebuilds it with PercentOrNumber.Parse, so the round trip depends on Parse accepting exactly
  ''' what ToString produces.
  ''' </summary>
  Public MarginInitialSpec As PercentOrNumber
  Public MarginMaintenanceSpec As PercentOrNumber
  Public MarginInitialHedge As PercentOrNumber
  Public MarginMaintenanceHedge As PercentOrNumber
  Public MarginMaintToInit As PercentOrNumber
  Public MarginVolScan As PercentOrNumber
  Public MarginSOM As PercentOrNumber
  ''' <summary>
  ''' The yield integers go through the 7-bit helper, while the four Double yield fields are written
  ''' as raw BinaryWriter doubles.
  ''' </summary>
  Public YieldBasis As Integer
  Public YieldParValue As Double
  Public YieldPaymentsPerYear As Double
  Public YieldRate As Double
  Public YieldRedemption As Double
  Public YieldValueDenominator As Integer
  Public YieldYears As Integer
  ''' <summary>
  ''' InitMessageData and ReadFields always replace this with a new list. WriteFields reads its
  ''' Count, so it must not be Nothing when the message is built.
  ''' </summary>
  Public Relations As List(Of MsgContractDetails2.Relation)

  Public Sub New()
    MyBase.New(MessageType.ContractDetails2, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.ContractDetails2, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' One related contract. The field defaults mean a fresh instance writes empty strings, a zero
  ''' priority, ContractType.Undefined and Date.MinValue dates.
  ''' </summary>
  Public Class Relation
    Public Priority As Integer = 0
    Public ExchangeID As String = ""
    Public ContractID As String = ""
    Public ContractType As ContractType = ContractType.Undefined
    Public StartDate As Date = Date.MinValue
    Public EndDate As Date = Date.MinValue
    Public Details As String = ""

    ''' <summary>
    ''' The field order here is the wire layout of one relation and must match Read exactly.
    ''' </summary>
    Public Overridable Sub Write(ByVal w As BinaryWriter)
      Write7BitInt(w, Priority)
      WriteShortString(w, ExchangeID)
      WriteShortString(w, ContractID)
      Write7BitInt(w, CInt(ContractType))
      Write7BitDatetime(w, StartDate)
      Write7BitDatetime(w, EndDate)
      WriteShortString(w, Details)
    End Sub

    ''' <summary>
    ''' Reads in Write's order. If one field is out of step, every later field of this relation and
    ''' of all following relations is misread.
    ''' </summary>
    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      Priority = Read7BitInt(r)
      ExchangeID = ReadShortString(r)
      ContractID = ReadShortString(r)
      ' CType does not check the number against ContractType, so an unknown value read from the
      ' wire is kept as it is.
      ContractType = CType(Read7BitInt(r), ContractType)
      StartDate = Read7BitDatetime(r)
      EndDate = Read7BitDatetime(r)
      Details = ReadShortString(r)
    End Sub

    ''' <summary>
    ''' Adds one child element named psName under poParent and stores every field of the relation as
    ''' an attribute. The enum is stored by name.
    ''' </summary>
    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "Priority", Priority)
      SaveAttribute(node, "ExchangeID", ExchangeID)
      SaveAttribute(node, "ContractID", ContractID)
      SaveAttribute(node, "ContractType", ContractType.ToString)
      SaveAttribute(node, "StartDate", StartDate)
      SaveAttribute(node, "EndDate", EndDate)
      SaveAttribute(node, "Details", Details)
    End Sub
  End Class

  ''' <summary>
  ''' Gives every field an empty value, so a fresh message serializes without Nothing strings and
  ''' with an empty relation list.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    ExchangeID = ""
    ContractID = ""
    ContractType = ContractType.Undefined
    Category = CategoryType.Undefined
    Description = ""
    Currency = ""
    ClearingCode = ""
    FloorCode = ""
    ClearingExchange = ""
    Disabled = False
    UDS = False
    MarketDataType = MarketDataType.None
    DetailsJSON = ""
    TradingSchedule = ""
    DayChangeTime = Date.MinValue
    DayChangeTimeExceptions = ""
    DayChangeTimeAlt = Date.MinValue
    MarginInitialSpec = PercentOrNumber.Empty
    MarginMaintenanceSpec = PercentOrNumber.Empty
    MarginInitialHedge = PercentOrNumber.Empty
    MarginMaintenanceHedge = PercentOrNumber.Empty
    MarginMaintToInit = PercentOrNumber.Empty
    MarginVolScan = PercentOrNumber.Empty
    MarginSOM = PercentOrNumber.Empty
    YieldBasis = 0
    YieldParValue = 0.0R
    YieldPaymentsPerYear = 0.0R
    YieldRate = 0.0R
    YieldRedemption = 0.0R
    YieldValueDenominator = 0
    YieldYears = 0
    Relations = New List(Of MsgContractDetails2.Relation)
  End Sub

  ''' <summary>
  ''' Wire order: IDs and text fields, enum values as 7-bit integers, two Booleans, dates, the seven
  ''' margins as text, the yield values, then a count and the relations. ReadFields must read the
  ''' same sequence.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    Write7BitInt(w, CInt(ContractType))
    Write7BitInt(w, CInt(Category))
    WriteShortString(w, Description)
    WriteShortString(w, Currency)
    WriteShortString(w, ClearingCode)
    WriteShortString(w, FloorCode)
    WriteShortString(w, ClearingExchange)
    WriteBoolean(w, Disabled)
    WriteBoolean(w, UDS)
    Write7BitInt(w, CInt(MarketDataType))
    WriteShortString(w, DetailsJSON)
    WriteShortString(w, TradingSchedule)
    Write7BitDatetime(w, DayChangeTime)
    WriteShortString(w, DayChangeTimeExceptions)
    Write7BitDatetime(w, DayChangeTimeAlt)
    WriteShortString(w, MarginInitialSpec.ToString)
    WriteShortString(w, MarginMaintenanceSpec.ToString)
    WriteShortString(w, MarginInitialHedge.ToString)
    WriteShortString(w, MarginMaintenanceHedge.ToString)
    WriteShortString(w, MarginMaintToInit.ToString)
    WriteShortString(w, MarginVolScan.ToString)
    WriteShortString(w, MarginSOM.ToString)
    Write7BitInt(w, YieldBasis)
    ' BinaryWriter.Write(Double) always takes 8 bytes, so these four fields add 32 bytes whatever
    ' their values.
    w.Write(YieldParValue)
    w.Write(YieldPaymentsPerYear)
    w.Write(YieldRate)
    w.Write(YieldRedemption)
    Write7BitInt(w, YieldValueDenominator)
    Write7BitInt(w, YieldYears)
    ' The count comes first so the reader knows how many relation blocks follow. For example, two
    ' relations write 2 and then two Relation blocks back to back.
    Write7BitInt(w, Relations.Count)
    For Each loItem As MsgContractDetails2.Relation In Relations
      loItem.Write(w)
    Next
  End Sub

  ''' <summary>
  ''' Mirrors WriteFields field by field. Any field added to one method has to be added at the same
  ''' position in the other.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    ' Enum casts are not range-checked, so numbers outside ContractType or CategoryType pass
    ' through unchanged.
    ContractType = CType(Read7BitInt(r), ContractType)
    Category = CType(Read7BitInt(r), CategoryType)
    Description = ReadShortString(r)
    Currency = ReadShortString(r)
    ClearingCode = ReadShortString(r)
    FloorCode = ReadShortString(r)
    ClearingExchange = ReadShortString(r)
    Disabled = ReadBoolean(r)
    UDS = ReadBoolean(r)
    MarketDataType = CType(Read7BitInt(r), MarketDataType)
    DetailsJSON = ReadShortString(r)
    TradingSchedule = ReadShortString(r)
    DayChangeTime = Read7BitDatetime(r)
    DayChangeTimeExceptions = ReadShortString(r)
    DayChangeTimeAlt = Read7BitDatetime(r)
    ' Each margin is rebuilt from the text that WriteFields produced with ToString.
    MarginInitialSpec = PercentOrNumber.Parse(ReadShortString(r))
    MarginMaintenanceSpec = PercentOrNumber.Parse(ReadShortString(r))
    MarginInitialHedge = PercentOrNumber.Parse(ReadShortString(r))
    MarginMaintenanceHedge = PercentOrNumber.Parse(ReadShortString(r))
    MarginMaintToInit = PercentOrNumber.Parse(ReadShortString(r))
    MarginVolScan = PercentOrNumber.Parse(ReadShortString(r))
    MarginSOM = PercentOrNumber.Parse(ReadShortString(r))
    YieldBasis = Read7BitInt(r)
    YieldParValue = r.ReadDouble
    YieldPaymentsPerYear = r.ReadDouble
    YieldRate = r.ReadDouble
    YieldRedemption = r.ReadDouble
    YieldValueDenominator = Read7BitInt(r)
    YieldYears = Read7BitInt(r)
    ' A fresh list, so relations from an earlier parse of the same object are not kept.
    Relations = New List(Of MsgContractDetails2.Relation)
    ' VB evaluates the upper bound once, before the first pass, so the count is read before any
    ' relation. A count of 0 means the loop body never runs.
    For i As Integer = 1 To Read7BitInt(r)
      Dim loItem As New MsgContractDetails2.Relation
      ' The message's own version is handed down to each relation's Read.
      loItem.Read(r, MessageVersion)
      Relations.Add(loItem)
    Next
  End Sub

  ''' <summary>
  ''' Enums and margins are saved as their ToString text and other values through SaveAttribute.
  ''' After all the attributes, each relation becomes a Relation child element.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
    SaveAttribute(node, "ContractType", ContractType.ToString)
    SaveAttribute(node, "Category", Category.ToString)
    SaveAttribute(node, "Description", Description)
    SaveAttribute(node, "Currency", Currency)
    SaveAttribute(node, "ClearingCode", ClearingCode)
    SaveAttribute(node, "FloorCode", FloorCode)
    SaveAttribute(node, "ClearingExchange", ClearingExchange)
    SaveAttribute(node, "Disabled", Disabled)
    SaveAttribute(node, "UDS", UDS)
    SaveAttribute(node, "MarketDataType", MarketDataType.ToString)
    SaveAttribute(node, "DetailsJSON", DetailsJSON)
    SaveAttribute(node, "TradingSchedule", TradingSchedule)
    SaveAttribute(node, "DayChangeTime", DayChangeTime)
    SaveAttribute(node, "DayChangeTimeExceptions", DayChangeTimeExceptions)
    SaveAttribute(node, "DayChangeTimeAlt", DayChangeTimeAlt)
    SaveAttribute(node, "MarginInitialSpec", MarginInitialSpec.ToString)
    SaveAttribute(node, "MarginMaintenanceSpec", MarginMaintenanceSpec.ToString)
    SaveAttribute(node, "MarginInitialHedge", MarginInitialHedge.ToString)
    SaveAttribute(node, "MarginMaintenanceHedge", MarginMaintenanceHedge.ToString)
    SaveAttribute(node, "MarginMaintToInit", MarginMaintToInit.ToString)
    SaveAttribute(node, "MarginVolScan", MarginVolScan.ToString)
    SaveAttribute(node, "MarginSOM", MarginSOM.ToString)
    SaveAttribute(node, "YieldBasis", YieldBasis)
    SaveAttribute(node, "YieldParValue", YieldParValue)
    SaveAttribute(node, "YieldPaymentsPerYear", YieldPaymentsPerYear)
    SaveAttribute(node, "YieldRate", YieldRate)
    SaveAttribute(node, "YieldRedemption", YieldRedemption)
    SaveAttribute(node, "YieldValueDenominator", YieldValueDenominator)
    SaveAttribute(node, "YieldYears", YieldYears)
    For Each loItem As MsgContractDetails2.Relation In Relations
      loItem.SaveXML(node, "Relation")
    Next
  End Sub

  ''' <summary>
  ''' Serializes the fields through a UTF-8 BinaryWriter and returns the stream contents as the
  ''' payload.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Reads the payload with the same UTF-8 encoding used to build it, so string fields decode
  ''' consistently.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' The root element is named after the MessageType enum. Only its OuterXml is returned, without
  ''' an XML declaration.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
