Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Asks for a contract's market list by exchange, contract and strategy type; the binary body is
''' two short strings and the strategy type as an integer.
''' </summary>
Public Class MsgRTDMarketListRequest
  Inherits Message

  ''' <summary>
  ''' Version this class writes; both constructors hand it to the base.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  Public ExchangeID As String
  Public ContractID As String
  Public StrategyType As StrategyType

  Public Sub New()
    MyBase.New(MessageType.RTDMarketListRequest, MessageCategory.RTD, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.RTDMarketListRequest, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Chains to the parameterless constructor first, so the base gets this type and version before
  ''' the three values are stored.
  ''' </summary>
  Public Sub New(ByVal pExchangeID As String, ByVal pContractID As String, ByVal pStrategyType As StrategyType)
    Me.New()
    ExchangeID = pExchangeID
    ContractID = pContractID
    StrategyType = pStrategyType
  End Sub

  Protected Overrides Sub InitMessageData()
    ExchangeID = ""
    ContractID = ""
    StrategyType = StrategyType.None
  End Sub

  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    Write7BitInt(w, CInt(StrategyType))
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    ' CType turns the number back into StrategyType without checking it against the named members,
    ' so an unknown value is kept as a bare number.
    StrategyType = CType(Read7BitInt(r), StrategyType)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
    ' The strategy type is saved by name, while the binary body carries its number.
    SaveAttribute(node, "StrategyType", StrategyType.ToString)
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

  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveXMLFields(node)
    Return node.OuterXml
  End Function

End Class
