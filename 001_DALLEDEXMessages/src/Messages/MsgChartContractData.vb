Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The traded volume of each market of a contract on a trade date.
''' </summary>
Public Class MsgChartContractData
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public RequestID As String
  Public ExchangeID As String
  Public ContractID As String
  Public TradeDate As Date
  Public Status As Integer
  Public Expired As Boolean
  Public Markets As List(Of MsgChartContractData.MarketData)

  Public Sub New()
    MyBase.New(MessageType.ChartContractData, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.ChartContractData, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' One market entry: MarketID, then TTV as a 7-bit integer. The parent creates one entry and
  ''' calls Read on it for each unit of the count it reads.
  ''' </summary>
  Public Class MarketData
    Public MarketID As String = ""
    Public TTV As Integer = 0

    Public Overridable Sub Write(ByVal w As BinaryWriter)
      WriteShortString(w, MarketID)
      Write7BitInt(w, TTV)
    End Sub

    Public Overridable Sub Read(ByVal r As BinaryReader, ByVal piVersion As Short)
      MarketID = ReadShortString(r)
      TTV = Read7BitInt(r)
    End Sub

    ''' <summary>
    ''' Creates the child through poParent's OwnerDocument, so poParent must already sit in a
    ''' document, as the root built in BuildMessageXML does.
    ''' </summary>
    Public Overridable Sub SaveXML(ByVal poParent As XmlNode, ByVal psName As String)
      Dim node As XmlNode = poParent.OwnerDocument.CreateElement(psName)
      poParent.AppendChild(node)
      SaveAttribute(node, "MarketID", MarketID)
      SaveAttribute(node, "TTV", TTV)
    End Sub
  End Class

  ''' <summary>
  ''' Markets starts as an empty list, not Nothing, so WriteFields can always take its Count.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    RequestID = ""
    ExchangeID = ""
    ContractID = ""
    TradeDate = Date.MinValue
    Status = 0
    Expired = False
    Markets = New List(Of MsgChartContractData.MarketData)
  End Sub

  Protected Overridable Sub WriteFields(ByVal w As BinaryWriter)
    WriteShortString(w, RequestID)
    WriteShortString(w, ExchangeID)
    WriteShortString(w, ContractID)
    Write7BitDatetime(w, TradeDate)
    Write7BitInt(w, Status)
    WriteBoolean(w, Expired)
    ' The market count sits after the six header fields and before the entries. A reader must take
    ' the header first to reach it.
    Write7BitInt(w, Markets.Count)
    For Each loItem As MsgChartContractData.MarketData In Markets
      loItem.Write(w)
    Next
  End Sub

  Protected Overridable Sub ReadFields(ByVal r As BinaryReader)
    RequestID = ReadShortString(r)
    ExchangeID = ReadShortString(r)
    ContractID = ReadShortString(r)
    TradeDate = Read7BitDatetime(r)
    Status = Read7BitInt(r)
    Expired = ReadBoolean(r)
    Markets = New List(Of MsgChartContractData.MarketData)
    ' The count is read once as the loop bound. A count of 3 reads three MarketData entries in
    ' list order; a count of 0 leaves Markets empty.
    For i As Integer = 1 To Read7BitInt(r)
      Dim loItem As New MsgChartContractData.MarketData
      loItem.Read(r, MessageVersion)
      Markets.Add(loItem)
    Next
  End Sub

  ''' <summary>
  ''' Header values become attributes of the message element, and each market becomes a MarketData
  ''' child, in list order.
  ''' </summary>
  Protected Overridable Sub SaveXMLFields(ByVal node As XmlNode)
    SaveAttribute(node, "RequestID", RequestID)
    SaveAttribute(node, "ExchangeID", ExchangeID)
    SaveAttribute(node, "ContractID", ContractID)
    SaveAttribute(node, "TradeDate", TradeDate)
    SaveAttribute(node, "Status", Status)
    SaveAttribute(node, "Expired", Expired)
    For Each loItem As MsgChartContractData.MarketData In Markets
      loItem.SaveXML(node, "MarketData")
    Next
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteFields(w)
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Reading starts at the beginning of pbData and stops after the last market entry.
  ''' </summary>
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
