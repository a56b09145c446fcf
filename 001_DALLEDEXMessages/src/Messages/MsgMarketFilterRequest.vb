Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Asks for the markets of a contract.
''' </summary>
Public Class MsgMarketFilterRequest
  Inherits Message

  ''' <summary>
  ''' Version stamped on new requests; requests decoded from bytes also carry the sender's version.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' A request is based on Message rather than MsgMarketBase, so it has no market ID or ident; it
  ''' names a contract instead.
  ''' </summary>
  Public FilterID As String
  Public ExchangeID As String
  Public ContractID As String
  Public ContractType As ContractType
  Public StrategyType As StrategyType
  Public ExpiryDate As Integer
  Public IncludeExpired As Boolean

  Public Sub New()
    MyBase.New(MessageType.MarketFilterRequest, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketFilterRequest, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Enum fields reset to their Undefined or None members, and strings to "", never Nothing.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    FilterID = ""
    ExchangeID = ""
    ContractID = ""
    ContractType = ContractType.Undefined
    StrategyType = StrategyType.None
    ExpiryDate = 0
    IncludeExpired = False
  End Sub

  ''' <summary>
  ''' Binary layout of the request: three strings, two enums as integers, the expiry as an integer,
  ''' then one boolean. ReadFields must follow the same order.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, FilterID)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    Write7BitInt(w, CInt(ContractType))
    Write7BitInt(w, CInt(StrategyType))
    Write7BitInt(w, ExpiryDate)
    WriteBoolean(w, IncludeExpired)
  End Sub

  ''' <summary>
  ''' Enum values are cast back without checking, so an unknown number is kept as it is.
  ''' </summary>
  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    FilterID = ReadShortString(r)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    ContractType = CType(Read7BitInt(r), ContractType)
    StrategyType = CType(Read7BitInt(r), StrategyType)
    ExpiryDate = Read7BitInt(r)
    IncludeExpired = ReadBoolean(r)
  End Sub

  ''' <summary>
  ''' Enums are saved by member name, whereas the binary form stores their numbers.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "FilterID", FilterID)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
    SaveAttribute(node, "ContractType", ContractType.ToString)
    SaveAttribute(node, "StrategyType", StrategyType.ToString)
    SaveAttribute(node, "ExpiryDate", ExpiryDate)
    SaveAttribute(node, "IncludeExpired", IncludeExpired)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' The byte array is wrapped in a MemoryStream and read from the start, using the UTF8 encoding
  ''' that BuildMessageBytes writes with.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ReadFields(r)
  End Sub

  ''' <summary>
  ''' The root element is named after the message type, so each message kind gets its own element
  ''' name.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
