Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The short integer ident the server gives a market.
''' </summary>
Public Class MsgMarketIdent
  Inherits MsgMarketBase

  ''' <summary>
  ''' Version stamped on new messages; the data constructor also passes the version that arrived
  ''' with the bytes.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' Sent together with MarketID and MarketIdent, so that one message carries both the market's
  ''' string ID and its integer ident.
  ''' </summary>
  Public ExchangeID As String
  Public ContractID As String
  Public ContractType As ContractType

  Public Sub New()
    MyBase.New(MessageType.MarketIdent, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketIdent, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' The ident starts at 0 and the strings start as "".
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MarketID = ""
    MarketIdent = 0
    ExchangeID = ""
    ContractID = ""
    ContractType = ContractType.Undefined
  End Sub

  ''' <summary>
  ''' Layout: the two market keys first, then exchange, contract and contract type. ReadFields reads
  ''' them in exactly this order.
  ''' </summary>
  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, MarketID)
    Write7BitInt(w, MarketIdent)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    Write7BitInt(w, CInt(ContractType))
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    MarketID = ReadShortString(r)
    MarketIdent = Read7BitInt(r)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    ' The contract type arrives as a number and is cast without range checking.
    ContractType = CType(Read7BitInt(r), ContractType)
  End Sub

  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "MarketIdent", MarketIdent)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
    ' Saved by enum member name, not by number.
    SaveAttribute(node, "ContractType", ContractType.ToString)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    ' The UTF8 writer matches the reader in ParseMessageBytes.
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
