Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Starts or stops a market's depth at a buffer and depth level.
''' </summary>
Public Class MsgMarketDepthSubscribe
  Inherits Message

  ''' <summary>
  ''' The version this class writes. It is passed to the base next to the version of any received
  ''' bytes.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public ExchangeID As String
  Public ContractID As String
  Public MarketID As String
  Public Group As String
  Public Subscribe As Boolean
  ''' <summary>
  ''' Both depth settings are sent as integers and saved to XML by name.
  ''' </summary>
  Public DepthBuffer As DepthBuffer
  Public DepthLevels As DepthLevels

  Public Sub New()
    MyBase.New(MessageType.MarketDepthSubscribe, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketDepthSubscribe, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Gives the identifiers empty values, sets Subscribe to False, and sets both depth settings to
  ''' None.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    ExchangeID = ""
    ContractID = ""
    MarketID = ""
    Group = ""
    Subscribe = False
    DepthBuffer = DepthBuffer.None
    DepthLevels = DepthLevels.None
  End Sub

  ''' <summary>
  ''' Wire layout: four short strings, the flag, then the buffer and level as 7-bit ints. ReadFields
  ''' must match it field for field.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    WriteShortString(w, MarketID)
    WriteShortString(w, Group)
    WriteBoolean(w, Subscribe)
    Write7BitInt(w, CInt(DepthBuffer))
    Write7BitInt(w, CInt(DepthLevels))
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    MarketID = ReadShortString(r)
    Group = ReadShortString(r)
    Subscribe = ReadBoolean(r)
    ' CType keeps any number the enums don't define, exactly as read.
    DepthBuffer = CType(Read7BitInt(r), DepthBuffer)
    DepthLevels = CType(Read7BitInt(r), DepthLevels)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "Group", Group)
    SaveAttribute(node, "Subscribe", Subscribe)
    SaveAttribute(node, "DepthBuffer", DepthBuffer.ToString)
    SaveAttribute(node, "DepthLevels", DepthLevels.ToString)
  End Sub

  ''' <summary>
  ''' Writes into an in-memory stream with UTF-8 strings and returns every byte written.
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
  ''' The root element is named after MessageType, with each field saved as an attribute.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
