Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The state of an automation task; for an order task also the state of its order.
''' </summary>
Public Class MsgAutomationUpdate
  Inherits Message

  ''' <summary>
  ''' Layout version of this class. New messages are stamped with it, and when parsing it goes to
  ''' the base beside the version the bytes carry.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public AutomationID As String
  ''' <summary>
  ''' A plain Integer, not an enum, so it is written and read as a 7-bit int and saved to XML as a
  ''' number.
  ''' </summary>
  Public State As Integer
  ''' <summary>
  ''' Task definition as JSON, carried as one short string and not parsed here.
  ''' </summary>
  Public AutomationTaskJSON As String
  ''' <summary>
  ''' Every field from here on is written and read unconditionally. Unset ones go out as their reset
  ''' values: blank, zero, Nothing or Date.MinValue.
  ''' </summary>
  Public UniqueID As String
  Public AccountID As String
  Public MarketID As String
  Public ExchangeID As String
  ''' <summary>
  ''' BuySell and the other enum fields travel as integers via CInt and come back through CType,
  ''' which accepts any number. In XML they appear by name through ToString.
  ''' </summary>
  Public BuySell As BuySell
  Public PriceType As PriceType
  Public TimeType As TimeType
  Public OpenClose As OpenClose
  ''' <summary>
  ''' Change and Status use different enums, AutomationChange and OrderStatus, and both start at
  ''' their None member.
  ''' </summary>
  Public Change As AutomationChange
  Public Status As OrderStatus
  Public StatusDetail As String
  Public ResponsePending As ResponsePending
  ''' <summary>
  ''' Four times, each Date.MinValue after reset, written in this order with the 7-bit datetime
  ''' writer.
  ''' </summary>
  Public Time As Date
  Public SubmitTime As Date
  Public ExchangeTime As Date
  Public TradeDate As Date
  ''' <summary>
  ''' Volumes and show sizes are plain Integers, 0 after reset, each written as a 7-bit int in the
  ''' order declared.
  ''' </summary>
  Public CurrentVolume As Integer
  Public NewVolume As Integer
  Public WorkingVolume As Integer
  Public TotalFillVolume As Integer
  Public MaxVolume As Integer
  Public CurrentMaxShow As Integer
  Public NewMaxShow As Integer
  ''' <summary>
  ''' Nullable prices. Nothing is handed to WritePrice like any other value, and SaveXMLFields
  ''' leaves the attribute out instead of writing a blank or a zero.
  ''' </summary>
  Public CurrentLimitPrice As Price?
  Public NewLimitPrice As Price?
  Public CurrentStopPrice As Price?
  Public NewStopPrice As Price?
  Public TrailPrice As Price?
  Public TrailRevisionChange As Integer
  Public TrailRevisionInterval As Integer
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
  Public TagRelationID As String
  Public TagClOrdID As String
  Public TagOrigClOrdID As String
  Public FirstExchangeTag As String
  Public LastExchangeTag As String
  Public SequenceOrder As Integer
  Public AccountNumber As String
  Public AccountCode As AccountCode
  Public BillingFee As BillingFee
  Public CTI As CTI
  Public Origin As Origin
  Public CustOrderHandlingInst As CustOrderHandlingInstType
  Public AvgPriceIndicator As AvgPriceIndicatorType
  Public AvgPriceGroupID As String
  Public ClearingTradePriceType As ClearingTradePriceType
  Public CustomerReference As String
  Public MemberAllocation As String
  Public TraderAllocation As String
  Public OmnibusAccount As String
  Public PrimaryUser As PrimaryUserType
  Public OrderLink As OrderLink
  Public OrdersLinked As String
  Public OrderSource As OrderSource
  Public OrderSourceMethod As OrderSourceMethod
  Public MasterType As MasterType
  Public SMPID As String
  Public AuthorizedTraderID As String
  Public ATSRegulatoryID As String
  ''' <summary>
  ''' Free-form extra instructions. After InitMessageData this is an empty dictionary, not Nothing,
  ''' and ReadFields replaces it with whatever ReadStringDictionary returns.
  ''' </summary>
  Public InstructionExtra As Dictionary(Of String, String)
  Public HasDecimalPrices As Boolean

  ''' <summary>
  ''' Creates an empty message of this type at the class's current layout version.
  ''' </summary>
  Public Sub New()
    MyBase.New(MessageType.AutomationUpdate, MessageCategory.Misc, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' For received bytes: passes the version they were written with, this class's version and the
  ''' payload to the base.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.AutomationUpdate, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Resets every field: strings to blank, counts to 0, times to Date.MinValue, prices to Nothing,
  ''' and enums to their named default or to the value 0 where CType(0, ...) is used.
  ''' InstructionExtra becomes an empty dictionary, so the loop in SaveXMLFields has something to
  ''' enumerate.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    AutomationID = ""
    State = 0
    AutomationTaskJSON = ""
    UniqueID = ""
    AccountID = ""
    MarketID = ""
    ExchangeID = ""
    BuySell = BuySell.Undefined
    ' CType(0, ...) gives the zero value of the enum whether or not a member is named for 0.
    ' ToString then prints that member's name or "0".
    PriceType = CType(0, PriceType)
    TimeType = CType(0, TimeType)
    OpenClose = OpenClose.Undefined
    Change = AutomationChange.None
    Status = OrderStatus.None
    StatusDetail = ""
    ResponsePending = ResponsePending.None
    Time = Date.MinValue
    SubmitTime = Date.MinValue
    ExchangeTime = Date.MinValue
    TradeDate = Date.MinValue
    CurrentVolume = 0
    NewVolume = 0
    WorkingVolume = 0
    TotalFillVolume = 0
    MaxVolume = 0
    CurrentMaxShow = 0
    NewMaxShow = 0
    CurrentLimitPrice = Nothing
    NewLimitPrice = Nothing
    CurrentStopPrice = Nothing
    NewStopPrice = Nothing
    TrailPrice = Nothing
    TrailRevisionChange = 0
    TrailRevisionInterval = 0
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
    TagRelationID = ""
    TagClOrdID = ""
    TagOrigClOrdID = ""
    FirstExchangeTag = ""
    LastExchangeTag = ""
    SequenceOrder = 0
    AccountNumber = ""
    AccountCode = AccountCode.NotDefined
    BillingFee = BillingFee.None
    CTI = CTI.NotSet
    Origin = Origin.None
    CustOrderHandlingInst = CustOrderHandlingInstType.None
    AvgPriceIndicator = AvgPriceIndicatorType.None
    AvgPriceGroupID = ""
    ClearingTradePriceType = ClearingTradePriceType.NotDefined
    CustomerReference = ""
    MemberAllocation = ""
    TraderAllocation = ""
    OmnibusAccount = ""
    PrimaryUser = CType(0, PrimaryUserType)
    OrderLink = OrderLink.None
    OrdersLinked = ""
    OrderSource = OrderSource.Unknown
    OrderSourceMethod = OrderSourceMethod.Unknown
    MasterType = MasterType.None
    SMPID = ""
    AuthorizedTraderID = ""
    ATSRegulatoryID = ""
    ' A fresh instance on each reset, so a reused message keeps no entries from its earlier
    ' contents.
    InstructionExtra = New Dictionary(Of String, String)
    HasDecimalPrices = False
  End Sub

  ''' <summary>
  ''' The wire layout follows the field declarations from AutomationID to HasDecimalPrices.
  ''' ReadFields mirrors it one call for one call with the matching reader, because both walk a
  ''' single stream from its start.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, AutomationID)
    Write7BitInt(w, State)
    WriteShortString(w, AutomationTaskJSON)
    WriteShortString(w, UniqueID)
    WriteShortString(w, AccountID)
    WriteShortString(w, MarketID)
    WriteShortString(w, ExchangeID)
    ' Enums go out through CInt as 7-bit ints, so the receiver sees their numeric values, not
    ' their names.
    Write7BitInt(w, CInt(BuySell))
    Write7BitInt(w, CInt(PriceType))
    Write7BitInt(w, CInt(TimeType))
    Write7BitInt(w, CInt(OpenClose))
    Write7BitInt(w, CInt(Change))
    Write7BitInt(w, CInt(Status))
    WriteShortString(w, StatusDetail)
    Write7BitInt(w, CInt(ResponsePending))
    Write7BitDatetime(w, Time)
    Write7BitDatetime(w, SubmitTime)
    Write7BitDatetime(w, ExchangeTime)
    Write7BitDatetime(w, TradeDate)
    Write7BitInt(w, CurrentVolume)
    Write7BitInt(w, NewVolume)
    Write7BitInt(w, WorkingVolume)
    Write7BitInt(w, TotalFillVolume)
    Write7BitInt(w, MaxVolume)
    Write7BitInt(w, CurrentMaxShow)
    Write7BitInt(w, NewMaxShow)
    ' Five prices, in the order current limit, new limit, current stop, new stop, trail.
    ' WritePrice receives the nullable value itself, so Nothing is passed to it as such.
    WritePrice(w, CurrentLimitPrice)
    WritePrice(w, NewLimitPrice)
    WritePrice(w, CurrentStopPrice)
    WritePrice(w, NewStopPrice)
    WritePrice(w, TrailPrice)
    Write7BitInt(w, TrailRevisionChange)
    Write7BitInt(w, TrailRevisionInterval)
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
    WriteShortString(w, TagRelationID)
    WriteShortString(w, TagClOrdID)
    WriteShortString(w, TagOrigClOrdID)
    WriteShortString(w, FirstExchangeTag)
    WriteShortString(w, LastExchangeTag)
    Write7BitInt(w, SequenceOrder)
    WriteShortString(w, AccountNumber)
    Write7BitInt(w, CInt(AccountCode))
    Write7BitInt(w, CInt(BillingFee))
    Write7BitInt(w, CInt(CTI))
    Write7BitInt(w, CInt(Origin))
    Write7BitInt(w, CInt(CustOrderHandlingInst))
    Write7BitInt(w, CInt(AvgPriceIndicator))
    WriteShortString(w, AvgPriceGroupID)
    Write7BitInt(w, CInt(ClearingTradePriceType))
    WriteShortString(w, CustomerReference)
    WriteShortString(w, MemberAllocation)
    WriteShortString(w, TraderAllocation)
    WriteShortString(w, OmnibusAccount)
    Write7BitInt(w, CInt(PrimaryUser))
    Write7BitInt(w, CInt(OrderLink))
    WriteShortString(w, OrdersLinked)
    Write7BitInt(w, CInt(OrderSource))
    Write7BitInt(w, CInt(OrderSourceMethod))
    Write7BitInt(w, CInt(MasterType))
    WriteShortString(w, SMPID)
    WriteShortString(w, AuthorizedTraderID)
    WriteShortString(w, ATSRegulatoryID)
    ' The extra instructions follow all fixed fields, with only HasDecimalPrices after them.
    ' ReadStringDictionary must consume exactly what WriteStringDictionary produced here, or the
    ' boolean is read from the wrong bytes.
    WriteStringDictionary(w, InstructionExtra)
    WriteBoolean(w, HasDecimalPrices)
  End Sub

  ''' <summary>
  ''' Reads the fields back in WriteFields order, overwriting every value set by InitMessageData. A
  ''' payload written with a different field order or count misaligns every field after the first
  ''' difference.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    AutomationID = ReadShortString(r)
    State = Read7BitInt(r)
    AutomationTaskJSON = ReadShortString(r)
    UniqueID = ReadShortString(r)
    AccountID = ReadShortString(r)
    MarketID = ReadShortString(r)
    ExchangeID = ReadShortString(r)
    ' CType converts any integer into the enum without checking it, so codes with no named member
    ' are kept as numbers rather than rejected.
    BuySell = CType(Read7BitInt(r), BuySell)
    PriceType = CType(Read7BitInt(r), PriceType)
    TimeType = CType(Read7BitInt(r), TimeType)
    OpenClose = CType(Read7BitInt(r), OpenClose)
    Change = CType(Read7BitInt(r), AutomationChange)
    Status = CType(Read7BitInt(r), OrderStatus)
    StatusDetail = ReadShortString(r)
    ResponsePending = CType(Read7BitInt(r), ResponsePending)
    Time = Read7BitDatetime(r)
    SubmitTime = Read7BitDatetime(r)
    ExchangeTime = Read7BitDatetime(r)
    TradeDate = Read7BitDatetime(r)
    CurrentVolume = Read7BitInt(r)
    NewVolume = Read7BitInt(r)
    WorkingVolume = Read7BitInt(r)
    TotalFillVolume = Read7BitInt(r)
    MaxVolume = Read7BitInt(r)
    CurrentMaxShow = Read7BitInt(r)
    NewMaxShow = Read7BitInt(r)
    CurrentLimitPrice = ReadPrice(r)
    NewLimitPrice = ReadPrice(r)
    CurrentStopPrice = ReadPrice(r)
    NewStopPrice = ReadPrice(r)
    TrailPrice = ReadPrice(r)
    TrailRevisionChange = Read7BitInt(r)
    TrailRevisionInterval = Read7BitInt(r)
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
    TagRelationID = ReadShortString(r)
    TagClOrdID = ReadShortString(r)
    TagOrigClOrdID = ReadShortString(r)
    FirstExchangeTag = ReadShortString(r)
    LastExchangeTag = ReadShortString(r)
    SequenceOrder = Read7BitInt(r)
    AccountNumber = ReadShortString(r)
    AccountCode = CType(Read7BitInt(r), AccountCode)
    BillingFee = CType(Read7BitInt(r), BillingFee)
    CTI = CType(Read7BitInt(r), CTI)
    Origin = CType(Read7BitInt(r), Origin)
    CustOrderHandlingInst = CType(Read7BitInt(r), CustOrderHandlingInstType)
    AvgPriceIndicator = CType(Read7BitInt(r), AvgPriceIndicatorType)
    AvgPriceGroupID = ReadShortString(r)
    ClearingTradePriceType = CType(Read7BitInt(r), ClearingTradePriceType)
    CustomerReference = ReadShortString(r)
    MemberAllocation = ReadShortString(r)
    TraderAllocation = ReadShortString(r)
    OmnibusAccount = ReadShortString(r)
    PrimaryUser = CType(Read7BitInt(r), PrimaryUserType)
    OrderLink = CType(Read7BitInt(r), OrderLink)
    OrdersLinked = ReadShortString(r)
    OrderSource = CType(Read7BitInt(r), OrderSource)
    OrderSourceMethod = CType(Read7BitInt(r), OrderSourceMethod)
    MasterType = CType(Read7BitInt(r), MasterType)
    SMPID = ReadShortString(r)
    AuthorizedTraderID = ReadShortString(r)
    ATSRegulatoryID = ReadShortString(r)
    ' Replaces the dictionary from InitMessageData rather than adding to it.
    InstructionExtra = ReadStringDictionary(r)
    HasDecimalPrices = ReadBoolean(r)
  End Sub

  ''' <summary>
  ''' Most fields become one attribute each. Enums are saved by name, nullable prices only when set,
  ''' and the dictionary spreads into one attribute per entry.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "AutomationID", AutomationID)
    ' State is saved as its number, since it is an Integer rather than an enum.
    SaveAttribute(node, "State", State)
    SaveAttribute(node, "AutomationTaskJSON", AutomationTaskJSON)
    SaveAttribute(node, "UniqueID", UniqueID)
    SaveAttribute(node, "AccountID", AccountID)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "BuySell", BuySell.ToString)
    SaveAttribute(node, "PriceType", PriceType.ToString)
    SaveAttribute(node, "TimeType", TimeType.ToString)
    SaveAttribute(node, "OpenClose", OpenClose.ToString)
    SaveAttribute(node, "Change", Change.ToString)
    SaveAttribute(node, "Status", Status.ToString)
    SaveAttribute(node, "StatusDetail", StatusDetail)
    SaveAttribute(node, "ResponsePending", ResponsePending.ToString)
    SaveAttribute(node, "Time", Time)
    SaveAttribute(node, "SubmitTime", SubmitTime)
    SaveAttribute(node, "ExchangeTime", ExchangeTime)
    SaveAttribute(node, "TradeDate", TradeDate)
    SaveAttribute(node, "CurrentVolume", CurrentVolume)
    SaveAttribute(node, "NewVolume", NewVolume)
    SaveAttribute(node, "WorkingVolume", WorkingVolume)
    SaveAttribute(node, "TotalFillVolume", TotalFillVolume)
    SaveAttribute(node, "MaxVolume", MaxVolume)
    SaveAttribute(node, "CurrentMaxShow", CurrentMaxShow)
    SaveAttribute(node, "NewMaxShow", NewMaxShow)
    ' An unset price gets no attribute, so an absent attribute means Nothing, while a set price is
    ' saved through ToString.
    If CurrentLimitPrice IsNot Nothing Then SaveAttribute(node, "CurrentLimitPrice", CurrentLimitPrice.ToString)
    If NewLimitPrice IsNot Nothing Then SaveAttribute(node, "NewLimitPrice", NewLimitPrice.ToString)
    If CurrentStopPrice IsNot Nothing Then SaveAttribute(node, "CurrentStopPrice", CurrentStopPrice.ToString)
    If NewStopPrice IsNot Nothing Then SaveAttribute(node, "NewStopPrice", NewStopPrice.ToString)
    If TrailPrice IsNot Nothing Then SaveAttribute(node, "TrailPrice", TrailPrice.ToString)
    SaveAttribute(node, "TrailRevisionChange", TrailRevisionChange)
    SaveAttribute(node, "TrailRevisionInterval", TrailRevisionInterval)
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
    SaveAttribute(node, "TagRelationID", TagRelationID)
    SaveAttribute(node, "TagClOrdID", TagClOrdID)
    SaveAttribute(node, "TagOrigClOrdID", TagOrigClOrdID)
    SaveAttribute(node, "FirstExchangeTag", FirstExchangeTag)
    SaveAttribute(node, "LastExchangeTag", LastExchangeTag)
    SaveAttribute(node, "SequenceOrder", SequenceOrder)
    SaveAttribute(node, "AccountNumber", AccountNumber)
    SaveAttribute(node, "AccountCode", AccountCode.ToString)
    SaveAttribute(node, "BillingFee", BillingFee.ToString)
    SaveAttribute(node, "CTI", CTI.ToString)
    SaveAttribute(node, "Origin", Origin.ToString)
    SaveAttribute(node, "CustOrderHandlingInst", CustOrderHandlingInst.ToString)
    SaveAttribute(node, "AvgPriceIndicator", AvgPriceIndicator.ToString)
    SaveAttribute(node, "AvgPriceGroupID", AvgPriceGroupID)
    SaveAttribute(node, "ClearingTradePriceType", ClearingTradePriceType.ToString)
    SaveAttribute(node, "CustomerReference", CustomerReference)
    SaveAttribute(node, "MemberAllocation", MemberAllocation)
    SaveAttribute(node, "TraderAllocation", TraderAllocation)
    SaveAttribute(node, "OmnibusAccount", OmnibusAccount)
    SaveAttribute(node, "PrimaryUser", PrimaryUser.ToString)
    SaveAttribute(node, "OrderLink", OrderLink.ToString)
    SaveAttribute(node, "OrdersLinked", OrdersLinked)
    SaveAttribute(node, "OrderSource", OrderSource.ToString)
    SaveAttribute(node, "OrderSourceMethod", OrderSourceMethod.ToString)
    SaveAttribute(node, "MasterType", MasterType.ToString)
    SaveAttribute(node, "SMPID", SMPID)
    SaveAttribute(node, "AuthorizedTraderID", AuthorizedTraderID)
    SaveAttribute(node, "ATSRegulatoryID", ATSRegulatoryID)
    ' Each entry becomes an attribute named "InstructionExtra." plus its key; e.g. key Route with
    ' value A gives InstructionExtra.Route="A". Keys must therefore be usable in an XML attribute
    ' name, and an empty dictionary adds no attributes.
    For Each kvp As KeyValuePair(Of String, String) In InstructionExtra : SaveAttribute(node, "InstructionExtra." & kvp.Key, kvp.Value) : Next
    ' Saved after the dictionary attributes, matching its last place in the byte layout.
    SaveAttribute(node, "HasDecimalPrices", HasDecimalPrices)
  End Sub

  ''' <summary>
  ''' WriteFields is overridable, so a subclass can extend or replace this layout and this method
  ''' picks up the change.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Parses the whole layout in one pass from offset 0; any bytes after HasDecimalPrices are not
  ''' read.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' Returns a single element named after the message type, holding every attribute SaveXMLFields
  ''' added, with no XML declaration.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
