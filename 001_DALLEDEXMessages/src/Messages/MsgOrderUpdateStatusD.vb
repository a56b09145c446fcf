Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A change of an order's state (accepted, revised, pulled...).
''' </summary>
Public Class MsgOrderUpdateStatusD
  Inherits MsgOrderUpdateBaseD

  ''' <summary>
  ''' Version this class writes; the parsing constructor also passes the version of the incoming
  ''' bytes to the base.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' Many of these fields also appear in MsgOrderUpdateD, but the stream order differs: here
  ''' PriceType, TimeType and ActivationType come after the prices. Neither class's ReadFields can
  ''' read the other's bytes.
  ''' </summary>
  Public Change As OrderChange
  Public Status As OrderStatus
  Public StatusDetail As String
  Public ResponsePending As ResponsePending
  Public Time As Date
  Public ExchangeTime As Date
  Public CurrentVolume As Integer
  Public NewVolume As Integer
  Public WorkingVolume As Integer
  Public CurrentMaxShow As Integer
  Public NewMaxShow As Integer
  ''' <summary>
  ''' Nullable so that "no price" differs from a zero price; a price left as Nothing is left out of
  ''' the XML.
  ''' </summary>
  Public CurrentLimitPrice As Price?
  Public NewLimitPrice As Price?
  Public CurrentStopPrice As Price?
  Public NewStopPrice As Price?
  Public TrailPrice As Price?
  Public PriceType As PriceType
  Public TimeType As TimeType
  Public ActivationType As ActivationType
  Public ActivationDetails As String
  Public ExchangeOrderID As String
  Public ExchangeLoginID As String
  Public ExchangeLocation As String
  Public ExecutingLoginID As String
  Public UserID As String
  Public UserName As String
  Public RoutingUserID As String
  Public RoutingUserName As String
  Public UserAddress As String
  Public SessionID As String
  Public AppID As String
  Public AppName As String
  Public AppType As ApplicationType
  Public ExchangeSvr As String
  Public AccountSvr As String
  Public UserSvr As String
  Public Tag As String
  ''' <summary>
  ''' Spelled with "Id", so SaveXMLFields writes the attributes TagClOrdId and TagOrigClOrdId, which
  ''' differ in case from TagClOrdID and TagOrigClOrdID in MsgOrderUpdateD's XML; consumers that
  ''' match case-sensitively must handle both.
  ''' </summary>
  Public TagClOrdId As String
  Public TagOrigClOrdId As String
  Public FirstExchangeTag As String
  Public LastExchangeTag As String
  Public SequenceOrder As Integer
  Public SMPID As String
  Public AuthorizedTraderID As String
  Public ATSRegulatoryID As String
  ''' <summary>
  ''' Extra key/value pairs, written in the binary form as one dictionary and flattened in XML into
  ''' InstructionExtra.&lt;key&gt; attributes.
  ''' </summary>
  Public InstructionExtra As Dictionary(Of String, String)

  ''' <summary>
  ''' Builds an empty outgoing status message of type OrderUpdateStatus.
  ''' </summary>
  Public Sub New()
    MyBase.New(MessageType.OrderUpdateStatus, MessageCategory.Order, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' Builds a message from received bytes; the version those bytes came with and this class's
  ''' version both go to the base constructor.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OrderUpdateStatus, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Runs the base reset, then sets "" strings, Date.MinValue times, zero counts, Nothing prices
  ''' and zero values for PriceType, TimeType and ActivationType, and creates a new InstructionExtra
  ''' dictionary, so no field here is left Nothing except the prices.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
    Change = OrderChange.None
    Status = OrderStatus.None
    StatusDetail = ""
    ResponsePending = ResponsePending.None
    Time = Date.MinValue
    ExchangeTime = Date.MinValue
    CurrentVolume = 0
    NewVolume = 0
    WorkingVolume = 0
    CurrentMaxShow = 0
    NewMaxShow = 0
    CurrentLimitPrice = Nothing
    NewLimitPrice = Nothing
    CurrentStopPrice = Nothing
    NewStopPrice = Nothing
    TrailPrice = Nothing
    PriceType = CType(0, PriceType)
    TimeType = CType(0, TimeType)
    ActivationType = CType(0, ActivationType)
    ActivationDetails = ""
    ExchangeOrderID = ""
    ExchangeLoginID = ""
    ExchangeLocation = ""
    ExecutingLoginID = ""
    UserID = ""
    UserName = ""
    RoutingUserID = ""
    RoutingUserName = ""
    UserAddress = ""
    SessionID = ""
    AppID = ""
    AppName = ""
    AppType = ApplicationType.Unassigned
    ExchangeSvr = ""
    AccountSvr = ""
    UserSvr = ""
    Tag = ""
    TagClOrdId = ""
    TagOrigClOrdId = ""
    FirstExchangeTag = ""
    LastExchangeTag = ""
    SequenceOrder = 0
    SMPID = ""
    AuthorizedTraderID = ""
    ATSRegulatoryID = ""
    InstructionExtra = New Dictionary(Of String, String)
  End Sub

  ''' <summary>
  ''' Writes the base fields first, then every field in declaration order, ending with
  ''' InstructionExtra; unlike MsgOrderUpdateD, no fill lists follow.
  ''' </summary>
  Protected Overrides Sub WriteFields(ByVal w As BinaryWriter)
    MyBase.WriteFields(w)
    ' Enums travel as integers through CInt, so renumbering an enum member changes the meaning of
    ' data written before the change.
    Write7BitInt(w, CInt(Change))
    Write7BitInt(w, CInt(Status))
    WriteShortString(w, StatusDetail)
    Write7BitInt(w, CInt(ResponsePending))
    Write7BitDatetime(w, Time)
    Write7BitDatetime(w, ExchangeTime)
    Write7BitInt(w, CurrentVolume)
    Write7BitInt(w, NewVolume)
    Write7BitInt(w, WorkingVolume)
    Write7BitInt(w, CurrentMaxShow)
    Write7BitInt(w, NewMaxShow)
    ' WritePrice takes the nullable prices directly; ReadFields reads them back with ReadPrice at
    ' the same five positions.
    WritePrice(w, CurrentLimitPrice)
    WritePrice(w, NewLimitPrice)
    WritePrice(w, CurrentStopPrice)
    WritePrice(w, NewStopPrice)
    WritePrice(w, TrailPrice)
    Write7BitInt(w, CInt(PriceType))
    Write7BitInt(w, CInt(TimeType))
    Write7BitInt(w, CInt(ActivationType))
    WriteShortString(w, ActivationDetails)
    WriteShortString(w, ExchangeOrderID)
    WriteShortString(w, ExchangeLoginID)
    WriteShortString(w, ExchangeLocation)
    WriteShortString(w, ExecutingLoginID)
    WriteShortString(w, UserID)
    WriteShortString(w, UserName)
    WriteShortString(w, RoutingUserID)
    WriteShortString(w, RoutingUserName)
    WriteShortString(w, UserAddress)
    WriteShortString(w, SessionID)
    WriteShortString(w, AppID)
    WriteShortString(w, AppName)
    Write7BitInt(w, CInt(AppType))
    WriteShortString(w, ExchangeSvr)
    WriteShortString(w, AccountSvr)
    WriteShortString(w, UserSvr)
    WriteShortString(w, Tag)
    WriteShortString(w, TagClOrdId)
    WriteShortString(w, TagOrigClOrdId)
    WriteShortString(w, FirstExchangeTag)
    WriteShortString(w, LastExchangeTag)
    Write7BitInt(w, SequenceOrder)
    WriteShortString(w, SMPID)
    WriteShortString(w, AuthorizedTraderID)
    WriteShortString(w, ATSRegulatoryID)
    ' Last field in the stream; a field added after it must also be read after InstructionExtra in
    ' ReadFields.
    WriteStringDictionary(w, InstructionExtra)
  End Sub

  ''' <summary>
  ''' Mirrors WriteFields field by field; each read consumes one field, so one missing or extra read
  ''' misaligns every field after it.
  ''' </summary>
  Protected Overrides Sub ReadFields(ByVal r As BinaryReader)
    MyBase.ReadFields(r)
    ' CType does not check the integer against the enum's members, so an unknown number is kept as
    ' an unnamed value rather than failing.
    Change = CType(Read7BitInt(r), OrderChange)
    Status = CType(Read7BitInt(r), OrderStatus)
    StatusDetail = ReadShortString(r)
    ResponsePending = CType(Read7BitInt(r), ResponsePending)
    Time = Read7BitDatetime(r)
    ExchangeTime = Read7BitDatetime(r)
    CurrentVolume = Read7BitInt(r)
    NewVolume = Read7BitInt(r)
    WorkingVolume = Read7BitInt(r)
    CurrentMaxShow = Read7BitInt(r)
    NewMaxShow = Read7BitInt(r)
    CurrentLimitPrice = ReadPrice(r)
    NewLimitPrice = ReadPrice(r)
    CurrentStopPrice = ReadPrice(r)
    NewStopPrice = ReadPrice(r)
    TrailPrice = ReadPrice(r)
    PriceType = CType(Read7BitInt(r), PriceType)
    TimeType = CType(Read7BitInt(r), TimeType)
    ActivationType = CType(Read7BitInt(r), ActivationType)
    ActivationDetails = ReadShortString(r)
    ExchangeOrderID = ReadShortString(r)
    ExchangeLoginID = ReadShortString(r)
    ExchangeLocation = ReadShortString(r)
    ExecutingLoginID = ReadShortString(r)
    UserID = ReadShortString(r)
    UserName = ReadShortString(r)
    RoutingUserID = ReadShortString(r)
    RoutingUserName = ReadShortString(r)
    UserAddress = ReadShortString(r)
    SessionID = ReadShortString(r)
    AppID = ReadShortString(r)
    AppName = ReadShortString(r)
    AppType = CType(Read7BitInt(r), ApplicationType)
    ExchangeSvr = ReadShortString(r)
    AccountSvr = ReadShortString(r)
    UserSvr = ReadShortString(r)
    Tag = ReadShortString(r)
    TagClOrdId = ReadShortString(r)
    TagOrigClOrdId = ReadShortString(r)
    FirstExchangeTag = ReadShortString(r)
    LastExchangeTag = ReadShortString(r)
    SequenceOrder = Read7BitInt(r)
    SMPID = ReadShortString(r)
    AuthorizedTraderID = ReadShortString(r)
    ATSRegulatoryID = ReadShortString(r)
    ' Replaces the dictionary with the one just read; nothing from the earlier dictionary is
    ' merged in.
    InstructionExtra = ReadStringDictionary(r)
  End Sub

  ''' <summary>
  ''' Builds the XML view after the base attributes: enums by name, prices only when set, and extras
  ''' as separate attributes, so key "A" with value "1" gives InstructionExtra.A="1".
  ''' </summary>
  Protected Overrides Sub SaveXMLFields(ByVal node As XmlNode)
    MyBase.SaveXMLFields(node)
    SaveAttribute(node, "Change", Change.ToString)
    SaveAttribute(node, "Status", Status.ToString)
    SaveAttribute(node, "StatusDetail", StatusDetail)
    SaveAttribute(node, "ResponsePending", ResponsePending.ToString)
    SaveAttribute(node, "Time", Time)
    SaveAttribute(node, "ExchangeTime", ExchangeTime)
    SaveAttribute(node, "CurrentVolume", CurrentVolume)
    SaveAttribute(node, "NewVolume", NewVolume)
    SaveAttribute(node, "WorkingVolume", WorkingVolume)
    SaveAttribute(node, "CurrentMaxShow", CurrentMaxShow)
    SaveAttribute(node, "NewMaxShow", NewMaxShow)
    If CurrentLimitPrice IsNot Nothing Then SaveAttribute(node, "CurrentLimitPrice", CurrentLimitPrice.ToString)
    If NewLimitPrice IsNot Nothing Then SaveAttribute(node, "NewLimitPrice", NewLimitPrice.ToString)
    If CurrentStopPrice IsNot Nothing Then SaveAttribute(node, "CurrentStopPrice", CurrentStopPrice.ToString)
    If NewStopPrice IsNot Nothing Then SaveAttribute(node, "NewStopPrice", NewStopPrice.ToString)
    If TrailPrice IsNot Nothing Then SaveAttribute(node, "TrailPrice", TrailPrice.ToString)
    SaveAttribute(node, "PriceType", PriceType.ToString)
    SaveAttribute(node, "TimeType", TimeType.ToString)
    SaveAttribute(node, "ActivationType", ActivationType.ToString)
    SaveAttribute(node, "ActivationDetails", ActivationDetails)
    SaveAttribute(node, "ExchangeOrderID", ExchangeOrderID)
    SaveAttribute(node, "ExchangeLoginID", ExchangeLoginID)
    SaveAttribute(node, "ExchangeLocation", ExchangeLocation)
    SaveAttribute(node, "ExecutingLoginID", ExecutingLoginID)
    SaveAttribute(node, "UserID", UserID)
    SaveAttribute(node, "UserName", UserName)
    SaveAttribute(node, "RoutingUserID", RoutingUserID)
    SaveAttribute(node, "RoutingUserName", RoutingUserName)
    SaveAttribute(node, "UserAddress", UserAddress)
    SaveAttribute(node, "SessionID", SessionID)
    SaveAttribute(node, "AppID", AppID)
    SaveAttribute(node, "AppName", AppName)
    SaveAttribute(node, "AppType", AppType.ToString)
    SaveAttribute(node, "ExchangeSvr", ExchangeSvr)
    SaveAttribute(node, "AccountSvr", AccountSvr)
    SaveAttribute(node, "UserSvr", UserSvr)
    SaveAttribute(node, "Tag", Tag)
    SaveAttribute(node, "TagClOrdId", TagClOrdId)
    SaveAttribute(node, "TagOrigClOrdId", TagOrigClOrdId)
    SaveAttribute(node, "FirstExchangeTag", FirstExchangeTag)
    SaveAttribute(node, "LastExchangeTag", LastExchangeTag)
    SaveAttribute(node, "SequenceOrder", SequenceOrder)
    SaveAttribute(node, "SMPID", SMPID)
    SaveAttribute(node, "AuthorizedTraderID", AuthorizedTraderID)
    SaveAttribute(node, "ATSRegulatoryID", ATSRegulatoryID)
    ' The extras are written in the order the dictionary enumerates them, one attribute per entry.
    For Each kvp As KeyValuePair(Of String, String) In InstructionExtra : SaveAttribute(node, "InstructionExtra." & kvp.Key, kvp.Value) : Next
  End Sub

  ''' <summary>
  ''' Writes all fields into a MemoryStream through a UTF-8 BinaryWriter and returns a copy of
  ''' everything written.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Reads from the first byte with UTF-8, matching the encoding BuildMessageBytes uses.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' Returns the element named after MessageType, here OrderUpdateStatus, as markup without an XML
  ''' declaration.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
