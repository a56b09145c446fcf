' Carries a Subscribe flag and a DueToConnection flag for one market's by-order depth, naming the
' market by the base header plus exchange, contract and group strings. BuildMessageBytes and
' ParseMessageBytes handle the fields in one fixed sequence with no version branching. The XML
' view lists every field as an attribute.
Imports System.IO
Imports System.Text

Public Class MsgMarketByOrderSubscribe
  Inherits MsgMarketBase

#Region " Const "
  Private Const mciMessageVersion As Int16 = 1
#End Region

#Region " Constructor "
  Public Sub New()
    MyBase.New(MessageType.MarketByOrderSubscribe, MessageCategory.Depth, MsgMarketByOrderSubscribe.mciMessageVersion)
  End Sub
  ''' <summary>
  ''' The current version is 1, and ParseMessageBytes reads every field unconditionally whatever
  ''' version arrives.
  ''' </summary>
  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.MarketByOrderSubscribe, MessageCategory.Depth, piMessageVersion, MsgMarketByOrderSubscribe.mciMessageVersion, pbData, True)
  End Sub
#End Region

#Region "Public Class Members "
  Public ExchangeID As String
  Public ContractID As String
  Public Group As String
  Public DueToConnection As Boolean
  Public Subscribe As Boolean
#End Region

  ''' <summary>
  ''' Nothing to prepare: there is no list field, and the string fields stay Nothing until assigned.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
  End Sub
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMemoryStream As MemoryStream
    Dim loMessageWriter As BinaryWriter

    loMemoryStream = New MemoryStream
    loMessageWriter = New BinaryWriter(loMemoryStream, Encoding.UTF8)

    ' MarketID is written only when MarketIdent is zero; ParseMessageBytes uses the same test, so
    ' the strings after it stay aligned.
    Message.Write7BitInt(loMessageWriter, MarketIdent)
    If MarketIdent = 0 Then
      Message.WriteShortString(loMessageWriter, MarketID)
    End If
    Message.WriteShortString(loMessageWriter, ExchangeID)
    Message.WriteShortString(loMessageWriter, ContractID)
    Message.WriteShortString(loMessageWriter, Group)
    Message.WriteBoolean(loMessageWriter, DueToConnection)
    Message.WriteBoolean(loMessageWriter, Subscribe)

    Return loMemoryStream.ToArray
  End Function
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim loMemoryStream As MemoryStream
    Dim loMessageReader As BinaryReader

    loMemoryStream = New MemoryStream(pbData)
    loMessageReader = New BinaryReader(loMemoryStream, Encoding.UTF8)

    ' Fields are read in exactly the order BuildMessageBytes writes them, so changing the order in
    ' either method alone misreads every field after the change.
    MarketIdent = Message.Read7BitInt(loMessageReader)
    If MarketIdent = 0 Then
      MarketID = Message.ReadShortString(loMessageReader)
    End If
    ExchangeID = Message.ReadShortString(loMessageReader)
    ContractID = Message.ReadShortString(loMessageReader)
    Group = Message.ReadShortString(loMessageReader)
    DueToConnection = Message.ReadBoolean(loMessageReader)
    Subscribe = Message.ReadBoolean(loMessageReader)
  End Sub
  Protected Overrides Function BuildMessageXML() As String
    Dim loDocument As New Xml.XmlDocument
    Dim loRoot As Xml.XmlNode

    loRoot = loDocument.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    loDocument.AppendChild(loRoot)

    ' Both MarketID and MarketIdent appear in the XML, even though the binary form carries
    ' MarketID only when MarketIdent is zero.
    XMLUtil.SaveAttribute(loRoot, "MarketID", MarketID)
    XMLUtil.SaveAttribute(loRoot, "MarketIdent", MarketIdent)
    XMLUtil.SaveAttribute(loRoot, "ExchangeID", ExchangeID)
    XMLUtil.SaveAttribute(loRoot, "ContractID", ContractID)
    XMLUtil.SaveAttribute(loRoot, "Group", Group)
    XMLUtil.SaveAttribute(loRoot, "DueToConnection", DueToConnection)
    XMLUtil.SaveAttribute(loRoot, "Subscribe", Subscribe)

    Return loRoot.OuterXml
  End Function

End Class
