Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Asks the RTD server for a market's depth.
''' </summary>
Public Class MsgRTDMarketDepthSubscribe
  Inherits Message

  ''' <summary>
  ''' Version stamped on subscriptions built here; the parsing constructor passes it to the base
  ''' class next to the received version.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public ExchangeID As String
  Public ContractID As String
  Public MarketID As String
  Public DepthBuffer As DepthBuffer
  Public DepthLevels As DepthLevels
  Public Text As String

  Public Sub New()
    ' This message carries MessageType.MarketSubscription, so its XML root element takes that
    ' name.
    MyBase.New(MessageType.MarketSubscription, MessageCategory.RTD, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketSubscription, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Runs the parameterless constructor first and then sets the five values. Text is not a
  ''' parameter, so it must be assigned on the field afterwards when needed.
  ''' </summary>
  Public Sub New(ByVal pExchangeID As String, ByVal pContractID As String, ByVal pMarketID As String, ByVal pDepthBuffer As DepthBuffer, ByVal pDepthLevels As DepthLevels)
    Me.New()
    ExchangeID = pExchangeID
    ContractID = pContractID
    MarketID = pMarketID
    DepthBuffer = pDepthBuffer
    DepthLevels = pDepthLevels
  End Sub

  Protected Overrides Sub InitMessageData()
    ExchangeID = ""
    ContractID = ""
    MarketID = ""
    DepthBuffer = DepthBuffer.None
    DepthLevels = DepthLevels.None
    Text = ""
  End Sub

  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    WriteShortString(w, MarketID)
    ' Both enums are written as their integer values. Text follows them last, and ReadFields must
    ' read in exactly this order.
    Write7BitInt(w, CInt(DepthBuffer))
    Write7BitInt(w, CInt(DepthLevels))
    WriteShortString(w, Text)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    MarketID = ReadShortString(r)
    ' The integers are cast back to enums without a check. An unknown number becomes an unnamed
    ' value, and its ToString in the XML form shows the number itself.
    DepthBuffer = CType(Read7BitInt(r), DepthBuffer)
    DepthLevels = CType(Read7BitInt(r), DepthLevels)
    Text = ReadShortString(r)
  End Sub

  ''' <summary>
  ''' Enums are saved by name through ToString, while the byte form carries their integers. All six
  ''' fields appear as attributes on the root.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "DepthBuffer", DepthBuffer.ToString)
    SaveAttribute(node, "DepthLevels", DepthLevels.ToString)
    SaveAttribute(node, "Text", Text)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    ' Reads the body from the start of pbData. Bytes after Text are ignored.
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
