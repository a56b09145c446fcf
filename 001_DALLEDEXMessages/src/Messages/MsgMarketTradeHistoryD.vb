Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The trades of a market in the trading day, oldest first.
''' </summary>
Public Class MsgMarketTradeHistoryD
  Inherits MsgMarketBase

  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' Date.MinValue until set. It is written in both the binary and the XML form.
  ''' </summary>
  Public TradeDate As Date
  ''' <summary>
  ''' moList is what gets sent. moQueue gathers trades between flushes, and being ReadOnly it stays
  ''' the same object that every SyncLock uses.
  ''' </summary>
  Private moList As List(Of TradeHistory)
  Private ReadOnly moQueue As New List(Of TradeHistory)

  ''' <summary>
  ''' One trade: its price, volume and time.
  ''' </summary>
  Public Class TradeHistory
    Public Price As Price
    Public Volume As Integer
    Public Time As Date
  End Class

  Public Sub New()
    MyBase.New(MessageType.MarketTradeHistory, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketTradeHistory, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Public Function GetList() As List(Of TradeHistory)
    ' Returns the live list, not a copy, and no lock is taken around it.
    Return moList
  End Function

  ''' <summary>
  ''' Holds a trade until FlushQueue appends it to the list.
  ''' </summary>
  Public Sub QueueUpdateTrade(ByVal poPrice As Price, ByVal piVolume As Integer, ByVal pdTime As Date)
    ' The lock lets several threads queue trades while another flushes.
    SyncLock moQueue
      moQueue.Add(New TradeHistory With {.Price = poPrice, .Volume = piVolume, .Time = pdTime})
    End SyncLock
  End Sub

  ''' <summary>
  ''' Appends queued trades in the order they were queued, so the list keeps that order. It then
  ''' empties the queue and calls Unprepared.
  ''' </summary>
  Public Sub FlushQueue()
    SyncLock moQueue
      moList.AddRange(moQueue)
      moQueue.Clear()
    End SyncLock
    Unprepared()
  End Sub

  Protected Overrides Sub InitMessageData()
    MarketID = ""
    MarketIdent = 0
    TradeDate = Date.MinValue
    moList = New List(Of TradeHistory)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteShortString(w, MarketID)
    Write7BitInt(w, MarketIdent)
    Write7BitDatetime(w, TradeDate)
    ' The trade count is a 7-bit int, unlike the Int16 count of MsgMarketSnapshotD.
    Write7BitInt(w, moList.Count)
    For Each loItem As TradeHistory In moList
      Write7BitPrice(w, loItem.Price)
      Write7BitInt(w, loItem.Volume)
      Write7BitDatetime(w, loItem.Time)
    Next
    Return loStream.ToArray
  End Function

  ''' <summary>
  ''' Appends to moList, which is assumed to be empty from InitMessageData when parsing starts.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    MarketID = ReadShortString(r)
    MarketIdent = Read7BitInt(r)
    TradeDate = Read7BitDatetime(r)
    Dim liCount As Integer = Read7BitInt(r)
    For i As Integer = 1 To liCount
      Dim loItem As New TradeHistory
      loItem.Price = Read7BitPrice(r)
      loItem.Volume = Read7BitInt(r)
      loItem.Time = Read7BitDatetime(r)
      moList.Add(loItem)
    Next
  End Sub

  ''' <summary>
  ''' The XML carries MarketID and TradeDate but not MarketIdent. Each trade is a child element with
  ''' its price, volume and time.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "TradeDate", TradeDate)
    For Each loItem As TradeHistory In moList
      Dim loNode As XmlNode = xml.CreateElement("TradeHistory")
      node.AppendChild(loNode)
      SaveAttribute(loNode, "Price", loItem.Price.ToString)
      SaveAttribute(loNode, "Volume", loItem.Volume)
      SaveAttribute(loNode, "Time", loItem.Time)
    Next
    Return node.OuterXml
  End Function
End Class
