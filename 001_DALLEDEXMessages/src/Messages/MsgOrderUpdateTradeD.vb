Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A fill of an order.
''' </summary>
Public Class MsgOrderUpdateTradeD
  Inherits MsgOrderUpdateBaseD

  ''' <summary>
  ''' Version this class writes; the byte-array constructor hands it to the base along with the
  ''' version the sender used.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public Change As OrderChange
  Public Status As OrderStatus
  Public StatusDetail As String
  Public ResponsePending As ResponsePending
  ''' <summary>
  ''' Time, ExchangeTime and TradeDate use Date.MinValue as their empty value, as set in
  ''' InitMessageData.
  ''' </summary>
  Public Time As Date
  Public ExchangeTime As Date
  Public TradeDate As Date
  Public Volume As Integer
  Public Price As Price
  Public ResidualVolume As Integer
  Public TotalFillVolume As Integer
  Public WorkingVolume As Integer
  Public ExchangeTradeID As String
  Public ContraTrader As String
  Public ContraBroker As String
  Public ExchangeSvr As String
  Public AccountSvr As String
  Public UserSvr As String
  Public SequenceOrder As Integer

  ''' <summary>
  ''' Builds an outgoing fill stamped with the current version; callers fill in the public fields
  ''' afterwards by assignment.
  ''' </summary>
  Public Sub New()
    MyBase.New(MessageType.OrderUpdateTrade, MessageCategory.Order, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' Builds a fill from received bytes: the sender's version and the payload go to the base
  ''' constructor together with this class's own version.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OrderUpdateTrade, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Resets the base fields first, then each field here: zero counts, empty strings, None enums,
  ''' Date.MinValue times and no price.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
    Change = OrderChange.None
    Status = OrderStatus.None
    StatusDetail = ""
    ResponsePending = ResponsePending.None
    Time = Date.MinValue
    ExchangeTime = Date.MinValue
    TradeDate = Date.MinValue
    Volume = 0
    Price = Nothing
    ResidualVolume = 0
    TotalFillVolume = 0
    WorkingVolume = 0
    ExchangeTradeID = ""
    ContraTrader = ""
    ContraBroker = ""
    ExchangeSvr = ""
    AccountSvr = ""
    UserSvr = ""
    SequenceOrder = 0
  End Sub

  ''' <summary>
  ''' Field order here is the wire format and must match ReadFields step for step; base fields come
  ''' first, so any reader must also start with the base. A new field must be appended at the same
  ''' position in both methods.
  ''' </summary>
  Protected Overrides Sub WriteFields(ByVal w As BinaryWriter)
    MyBase.WriteFields(w)
    ' Enums travel as their integer value, so renumbering members of OrderChange, OrderStatus or
    ' ResponsePending changes what stored or in-flight data decodes to.
    Write7BitInt(w, CInt(Change))
    Write7BitInt(w, CInt(Status))
    WriteShortString(w, StatusDetail)
    Write7BitInt(w, CInt(ResponsePending))
    Write7BitDatetime(w, Time)
    Write7BitDatetime(w, ExchangeTime)
    Write7BitDatetime(w, TradeDate)
    Write7BitInt(w, Volume)
    Write7BitPrice(w, Price)
    Write7BitInt(w, ResidualVolume)
    Write7BitInt(w, TotalFillVolume)
    Write7BitInt(w, WorkingVolume)
    WriteShortString(w, ExchangeTradeID)
    WriteShortString(w, ContraTrader)
    WriteShortString(w, ContraBroker)
    WriteShortString(w, ExchangeSvr)
    WriteShortString(w, AccountSvr)
    WriteShortString(w, UserSvr)
    Write7BitInt(w, SequenceOrder)
  End Sub

  ''' <summary>
  ''' Mirror of WriteFields: each read consumes exactly what the matching write produced, so one
  ''' mismatch shifts every later field.
  ''' </summary>
  Protected Overrides Sub ReadFields(ByVal r As BinaryReader)
    MyBase.ReadFields(r)
    ' CType does not check the integer; a value with no matching member, say 99, stays 99 and
    ' prints as "99" in the XML instead of a name.
    Change = CType(Read7BitInt(r), OrderChange)
    Status = CType(Read7BitInt(r), OrderStatus)
    StatusDetail = ReadShortString(r)
    ResponsePending = CType(Read7BitInt(r), ResponsePending)
    Time = Read7BitDatetime(r)
    ExchangeTime = Read7BitDatetime(r)
    TradeDate = Read7BitDatetime(r)
    Volume = Read7BitInt(r)
    Price = Read7BitPrice(r)
    ResidualVolume = Read7BitInt(r)
    TotalFillVolume = Read7BitInt(r)
    WorkingVolume = Read7BitInt(r)
    ExchangeTradeID = ReadShortString(r)
    ContraTrader = ReadShortString(r)
    ContraBroker = ReadShortString(r)
    ExchangeSvr = ReadShortString(r)
    AccountSvr = ReadShortString(r)
    UserSvr = ReadShortString(r)
    SequenceOrder = Read7BitInt(r)
  End Sub

  ''' <summary>
  ''' Adds each field as an attribute on the given element after the base fields; enums go by member
  ''' name, not by number.
  ''' </summary>
  Protected Overrides Sub SaveXMLFields(ByVal node As XmlNode)
    MyBase.SaveXMLFields(node)
    SaveAttribute(node, "Change", Change.ToString)
    SaveAttribute(node, "Status", Status.ToString)
    SaveAttribute(node, "StatusDetail", StatusDetail)
    SaveAttribute(node, "ResponsePending", ResponsePending.ToString)
    SaveAttribute(node, "Time", Time)
    SaveAttribute(node, "ExchangeTime", ExchangeTime)
    SaveAttribute(node, "TradeDate", TradeDate)
    SaveAttribute(node, "Volume", Volume)
    SaveAttribute(node, "Price", Price.ToString)
    SaveAttribute(node, "ResidualVolume", ResidualVolume)
    SaveAttribute(node, "TotalFillVolume", TotalFillVolume)
    SaveAttribute(node, "WorkingVolume", WorkingVolume)
    SaveAttribute(node, "ExchangeTradeID", ExchangeTradeID)
    SaveAttribute(node, "ContraTrader", ContraTrader)
    SaveAttribute(node, "ContraBroker", ContraBroker)
    SaveAttribute(node, "ExchangeSvr", ExchangeSvr)
    SaveAttribute(node, "AccountSvr", AccountSvr)
    SaveAttribute(node, "UserSvr", UserSvr)
    SaveAttribute(node, "SequenceOrder", SequenceOrder)
  End Sub

  ''' <summary>
  ''' Serializes into a fresh in-memory stream and returns its contents, so the result holds only
  ''' what WriteFields wrote.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Reads from the start of the array; bytes left over after SequenceOrder are ignored.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' Builds a standalone element named after the message type, for example OrderUpdateTrade, and
  ''' returns only that element's markup.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
