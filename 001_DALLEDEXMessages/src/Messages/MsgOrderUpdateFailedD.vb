Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' A request on an order that failed.
''' </summary>
Public Class MsgOrderUpdateFailedD
  Inherits MsgOrderUpdateBaseD

  ''' <summary>
  ''' Version this class writes; the default constructor passes it to the base, and the parsing
  ''' constructor passes it next to the version of the incoming bytes.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public Change As OrderChange
  Public StatusDetail As String
  Public ResponsePending As ResponsePending
  Public Time As Date
  Public ExchangeTime As Date
  Public ExchangeSvr As String
  Public AccountSvr As String
  Public UserSvr As String
  Public SequenceOrder As Integer

  ''' <summary>
  ''' Builds an empty outgoing failure message of type OrderUpdateError.
  ''' </summary>
  Public Sub New()
    MyBase.New(MessageType.OrderUpdateError, MessageCategory.Order, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OrderUpdateError, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Runs the base reset first, then sets each field here to its empty value: "" for text,
  ''' Date.MinValue for times and 0 for SequenceOrder.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MyBase.InitMessageData()
    Change = OrderChange.None
    StatusDetail = ""
    ResponsePending = ResponsePending.None
    Time = Date.MinValue
    ExchangeTime = Date.MinValue
    ExchangeSvr = ""
    AccountSvr = ""
    UserSvr = ""
    SequenceOrder = 0
  End Sub

  ''' <summary>
  ''' Writes the base fields first, then these nine fields in declaration order; ReadFields must
  ''' read the same sequence, or every later field is misread.
  ''' </summary>
  Protected Overrides Sub WriteFields(ByVal w As BinaryWriter)
    MyBase.WriteFields(w)
    Write7BitInt(w, CInt(Change))
    WriteShortString(w, StatusDetail)
    Write7BitInt(w, CInt(ResponsePending))
    Write7BitDatetime(w, Time)
    Write7BitDatetime(w, ExchangeTime)
    WriteShortString(w, ExchangeSvr)
    WriteShortString(w, AccountSvr)
    WriteShortString(w, UserSvr)
    Write7BitInt(w, SequenceOrder)
  End Sub

  Protected Overrides Sub ReadFields(ByVal r As BinaryReader)
    MyBase.ReadFields(r)
    ' CType does not check the integer against OrderChange's members, so an unknown number is kept
    ' as an unnamed value.
    Change = CType(Read7BitInt(r), OrderChange)
    StatusDetail = ReadShortString(r)
    ResponsePending = CType(Read7BitInt(r), ResponsePending)
    Time = Read7BitDatetime(r)
    ExchangeTime = Read7BitDatetime(r)
    ExchangeSvr = ReadShortString(r)
    AccountSvr = ReadShortString(r)
    UserSvr = ReadShortString(r)
    SequenceOrder = Read7BitInt(r)
  End Sub

  Protected Overrides Sub SaveXMLFields(ByVal node As XmlNode)
    MyBase.SaveXMLFields(node)
    ' Enums are saved by name; the other fields are passed as values.
    SaveAttribute(node, "Change", Change.ToString)
    SaveAttribute(node, "StatusDetail", StatusDetail)
    SaveAttribute(node, "ResponsePending", ResponsePending.ToString)
    SaveAttribute(node, "Time", Time)
    SaveAttribute(node, "ExchangeTime", ExchangeTime)
    SaveAttribute(node, "ExchangeSvr", ExchangeSvr)
    SaveAttribute(node, "AccountSvr", AccountSvr)
    SaveAttribute(node, "UserSvr", UserSvr)
    SaveAttribute(node, "SequenceOrder", SequenceOrder)
  End Sub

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
  ''' Returns only the element named after MessageType, here OrderUpdateError, with no XML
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
