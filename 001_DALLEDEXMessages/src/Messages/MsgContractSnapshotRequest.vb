Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Asks for a snapshot of the markets of a contract.
''' </summary>
Public Class MsgContractSnapshotRequest
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public ExchangeID As String
  Public ContractID As String
  ''' <summary>
  ''' RequestID is only carried through. Nothing in this class generates or checks it.
  ''' </summary>
  Public RequestID As String
  Public Group As String
  Public ExpiryDate As Integer
  Public StrategyType As StrategyType
  Public Include As SnapshotInclude
  Public Mode As MarketMode
  ''' <summary>
  ''' Market IDs go out in list order through WriteStringList and come back as the list
  ''' ReadStringList returns.
  ''' </summary>
  Public Markets As List(Of String)

  Public Sub New()
    MyBase.New(MessageType.ContractSnapshotRequest, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.ContractSnapshotRequest, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    ExchangeID = ""
    ContractID = ""
    RequestID = ""
    Group = ""
    ExpiryDate = 0
    StrategyType = StrategyType.None
    Include = SnapshotInclude.None
    Mode = MarketMode.Unknown
    ' Markets starts as an empty list, so WriteFields and the XML join get a list unless a caller
    ' sets Nothing.
    Markets = New List(Of String)
  End Sub

  ''' <summary>
  ''' Wire order is four strings, then four integers (the expiry date and the three enums as
  ''' numbers), then the market list. ReadFields reads exactly this order.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    WriteShortString(w, RequestID)
    WriteShortString(w, Group)
    Write7BitInt(w, ExpiryDate)
    Write7BitInt(w, CInt(StrategyType))
    Write7BitInt(w, CInt(Include))
    Write7BitInt(w, CInt(Mode))
    WriteStringList(w, Markets)
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    RequestID = ReadShortString(r)
    Group = ReadShortString(r)
    ExpiryDate = Read7BitInt(r)
    ' Enum values are cast back from integers with no range check. A number that has no member in
    ' this build is kept as an unnamed enum value.
    StrategyType = CType(Read7BitInt(r), StrategyType)
    Include = CType(Read7BitInt(r), SnapshotInclude)
    Mode = CType(Read7BitInt(r), MarketMode)
    Markets = ReadStringList(r)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
    SaveAttribute(node, "RequestID", RequestID)
    SaveAttribute(node, "Group", Group)
    SaveAttribute(node, "ExpiryDate", ExpiryDate)
    SaveAttribute(node, "StrategyType", StrategyType.ToString)
    SaveAttribute(node, "Include", Include.ToString)
    SaveAttribute(node, "Mode", Mode.ToString)
    ' Markets are joined with commas into one attribute. An empty list gives an empty value, and a
    ' single ID containing a comma cannot be told apart from two IDs.
    SaveAttribute(node, "Markets", String.Join(",", Markets))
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
