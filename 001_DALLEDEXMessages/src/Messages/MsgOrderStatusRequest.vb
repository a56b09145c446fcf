Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Asks the exchange for the state of orders.
''' </summary>
Public Class MsgOrderStatusRequest
  Inherits Message

  ''' <summary>
  ''' Carries a status request for one or more orders under a shared header of account, exchange,
  ''' market, user, application, routing, clearing and allocation fields plus free-form
  ''' InstructionExtra pairs. Each Order entry holds three strings: UniqueID, ExchangeOrderID and
  ''' Tag. WriteFields and ReadFields define the binary layout (header, extras, count, orders) used
  ''' by BuildMessageBytes and ParseMessageBytes, and SaveXMLFields produces attributes plus one
  ''' Order child per entry for BuildMessageXML. The message doubles as a collection of its orders
  ''' through Add, the default Item property, Count and GetEnumerator.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public AccountID As String
  Public ExchangeID As String
  Public MarketID As String
  Public Time As Date
  Public UserID As String
  Public UserName As String
  Public UserAddress As String
  Public SessionID As String
  Public AppID As String
  Public AppName As String
  Public AppType As ApplicationType
  Public ExchangeLoginID As String
  Public ExecutingLoginID As String
  Public ExchangeLocation As String
  Public RoutingUserID As String
  Public RoutingUserName As String
  Public PrimaryUser As PrimaryUserType
  Public ATSRegulatoryID As String
  Public HasDecimalPrices As Boolean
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
  Public InstructionExtra As Dictionary(Of String, String)
  ''' <summary>
  ''' Order entries in the sequence they were added or read; this sequence is kept in the binary
  ''' body and in the XML children.
  ''' </summary>
  Public Orders As List(Of MsgOrderStatusRequest.Order)

  Public Sub New()
    MyBase.New(MessageType.OrderStatusRequest, MessageCategory.Order, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' Builds the message from received bytes, passing the base both the version the bytes carry and
  ''' this class's current version 1.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OrderStatusRequest, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' One entry of the request; all three strings start empty, so an entry left untouched still
  ''' writes and reads cleanly.
  ''' </summary>
  Public Class Order
    Public UniqueID As String = ""
    Public ExchangeOrderID As String = ""
    Public Tag As String = ""

    ''' <summary>
    ''' Writes the three strings in a fixed order that Read must match exactly.
    ''' </summary>
    Public Overridable Sub Write(ByVal w As BinaryWriter)
      WriteShortString(w, UniqueID)
      WriteShortString(w, ExchangeOrderID)
      WriteShortString(w, Tag)
    End Sub

    ''' <summary>
    ''' Reads back the three strings in the order Write put them down.
    ''' </summary>
    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      UniqueID = ReadShortString(r)
      ExchangeOrderID = ReadShortString(r)
      Tag = ReadShortString(r)
    End Sub

    ''' <summary>
    ''' Appends a child element named by psName to poParent, built from the parent's owner document,
    ''' carrying the three strings as attributes.
    ''' </summary>
    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "UniqueID", UniqueID)
      SaveAttribute(node, "ExchangeOrderID", ExchangeOrderID)
      SaveAttribute(node, "Tag", Tag)
    End Sub
  End Class

    ''' <summary>
    ''' Appends a blank entry, calls Unprepared and returns the entry for the caller to fill. Orders
    ''' must already be a list; it has no initializer, and InitMessageData and ReadFields are where
    ''' this class creates it.
    ''' </summary>
    Public Function Add() As Order
      Dim loOrder As New Order
      Orders.Add(loOrder)
      Unprepared()
      Return loOrder
    End Function
  
    ''' <summary>
    ''' Default property, so msg(i) gives the i-th entry; indexes run from 0 to Count - 1, and
    ''' others raise the List's out-of-range exception.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Order
      Get
        Return Orders(index)
      End Get
    End Property
  
    Public ReadOnly Property Count As Integer
      Get
        Return Orders.Count
      End Get
    End Property
  
    ''' <summary>
    ''' Exposes Orders' enumerator so For Each can loop over the message itself, yielding items
    ''' typed as Object.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator
      Return Orders.GetEnumerator
    End Function
  
  ''' <summary>
  ''' Sets each header field to its empty or not-defined value and gives InstructionExtra and Orders
  ''' fresh empty collections.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    AccountID = ""
    ExchangeID = ""
    MarketID = ""
    Time = Date.MinValue
    UserID = ""
    UserName = ""
    UserAddress = ""
    SessionID = ""
    AppID = ""
    AppName = ""
    AppType = ApplicationType.Unassigned
    ExchangeLoginID = ""
    ExecutingLoginID = ""
    ExchangeLocation = ""
    RoutingUserID = ""
    RoutingUserName = ""
    PrimaryUser = CType(0, PrimaryUserType)
    ATSRegulatoryID = ""
    HasDecimalPrices = False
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
    InstructionExtra = New Dictionary(Of String, String)
    Orders = New List(Of MsgOrderStatusRequest.Order)
  End Sub

  ''' <summary>
  ''' The binary layout is the header, then InstructionExtra, then the entry count, then each entry;
  ''' ReadFields assumes this exact sequence.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, AccountID)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, MarketID)
    Write7BitDatetime(w, Time)
    WriteShortString(w, UserID)
    WriteShortString(w, UserName)
    WriteShortString(w, UserAddress)
    WriteShortString(w, SessionID)
    WriteShortString(w, AppID)
    WriteShortString(w, AppName)
    Write7BitInt(w, CInt(AppType))
    WriteShortString(w, ExchangeLoginID)
    WriteShortString(w, ExecutingLoginID)
    WriteShortString(w, ExchangeLocation)
    WriteShortString(w, RoutingUserID)
    WriteShortString(w, RoutingUserName)
    Write7BitInt(w, CInt(PrimaryUser))
    WriteShortString(w, ATSRegulatoryID)
    WriteBoolean(w, HasDecimalPrices)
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
    WriteStringDictionary(w, InstructionExtra)
    ' Writing the count first tells ReadFields how many entries follow; with no entries only 0 is
    ' written.
    Write7BitInt(w, Orders.Count)
    For Each loItem As MsgOrderStatusRequest.Order In Orders
      loItem.Write(w)
    Next
  End Sub

  ''' <summary>
  ''' Consumes the layout from WriteFields in the same order and replaces InstructionExtra and
  ''' Orders with what was read.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    AccountID = ReadShortString(r)
    ExchangeID = ReadShortString(r)
    MarketID = ReadShortString(r)
    Time = Read7BitDatetime(r)
    UserID = ReadShortString(r)
    UserName = ReadShortString(r)
    UserAddress = ReadShortString(r)
    SessionID = ReadShortString(r)
    AppID = ReadShortString(r)
    AppName = ReadShortString(r)
    AppType = CType(Read7BitInt(r), ApplicationType)
    ExchangeLoginID = ReadShortString(r)
    ExecutingLoginID = ReadShortString(r)
    ExchangeLocation = ReadShortString(r)
    RoutingUserID = ReadShortString(r)
    RoutingUserName = ReadShortString(r)
    PrimaryUser = CType(Read7BitInt(r), PrimaryUserType)
    ATSRegulatoryID = ReadShortString(r)
    HasDecimalPrices = ReadBoolean(r)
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
    InstructionExtra = ReadStringDictionary(r)
    Orders = New List(Of MsgOrderStatusRequest.Order)
    ' The bound comes from the stream once; for example, a stored count of 2 reads two entries,
    ' and a count of 0 reads none.
    For i As Integer = 1 To Read7BitInt(r)
      Dim loItem As New MsgOrderStatusRequest.Order
      loItem.Read(r, MessageVersion)
      Orders.Add(loItem)
    Next
  End Sub

  ''' <summary>
  ''' Header values become attributes on the root element, then each extra pair becomes a prefixed
  ''' attribute, then each entry becomes an Order child.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "AccountID", AccountID)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "Time", Time)
    SaveAttribute(node, "UserID", UserID)
    SaveAttribute(node, "UserName", UserName)
    SaveAttribute(node, "UserAddress", UserAddress)
    SaveAttribute(node, "SessionID", SessionID)
    SaveAttribute(node, "AppID", AppID)
    SaveAttribute(node, "AppName", AppName)
    SaveAttribute(node, "AppType", AppType.ToString)
    SaveAttribute(node, "ExchangeLoginID", ExchangeLoginID)
    SaveAttribute(node, "ExecutingLoginID", ExecutingLoginID)
    SaveAttribute(node, "ExchangeLocation", ExchangeLocation)
    SaveAttribute(node, "RoutingUserID", RoutingUserID)
    SaveAttribute(node, "RoutingUserName", RoutingUserName)
    SaveAttribute(node, "PrimaryUser", PrimaryUser.ToString)
    SaveAttribute(node, "ATSRegulatoryID", ATSRegulatoryID)
    SaveAttribute(node, "HasDecimalPrices", HasDecimalPrices)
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
    ' A pair with key Desk becomes the attribute InstructionExtra.Desk, so keys must form legal
    ' XML attribute names once prefixed.
    For Each kvp As KeyValuePair(Of String, String) In InstructionExtra : SaveAttribute(node, "InstructionExtra." & kvp.Key, kvp.Value) : Next
    For Each loItem As MsgOrderStatusRequest.Order In Orders
      loItem.SaveXML(node, "Order")
    Next
  End Sub

  ''' <summary>
  ''' Fills a new MemoryStream through a UTF-8 BinaryWriter and returns everything written as the
  ''' body.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Parses from the start of the array with UTF-8, matching BuildMessageBytes; trailing bytes
  ''' beyond what ReadFields consumes are left unread.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' Uses a new XmlDocument only to build the element named from the message type, and returns that
  ''' element's OuterXml.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
