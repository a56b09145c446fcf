Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' The volume traded at each price of a market in the trading day.
''' </summary>
Public Class MsgMarketTradeVolumeD
  Inherits MsgMarketBase

  Private Const mciMessageVersion As Short = 1

  Public TradeDate As Date
  Public Time As Date
  ''' <summary>
  ''' False on the parts of a list sent in several messages but the last.
  ''' </summary>
  Public Complete As Boolean
  ''' <summary>
  ''' Keyed by price, so each price has one entry and the entries stay sorted by price.
  ''' BuildMessageBytes and BuildMessageXML therefore write prices in that order.
  ''' </summary>
  Private moList As SortedList(Of Price, TradeVolume)
  ''' <summary>
  ''' Pending changes between flushes; its SyncLock guards both the queue and the merge into moList.
  ''' </summary>
  Private ReadOnly moQueue As New List(Of TradeVolume)

  Public Class TradeVolume
    Public Price As Price
    Public Volume As Integer
    Public Time As Date
  End Class

  Public Sub New()
    MyBase.New(MessageType.MarketTradeVolume, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketTradeVolume, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Public Function GetList() As SortedList(Of Price, TradeVolume)
    Return moList
  End Function

  ''' <summary>
  ''' Holds a trade until FlushQueue adds it to the list. pbAdd False sets the price's volume
  ''' instead of adding to it.
  ''' </summary>
  Public Sub QueueUpdateTrade(ByVal poPrice As Price, ByVal piVolume As Integer, ByVal pdTime As Date, Optional ByVal pbAdd As Boolean = True)
    SyncLock moQueue
      ' A set is stored as -piVolume-1, so 5 becomes -6 and 0 becomes -1, while any added volume
      ' stays at 0 or above. FlushQueue tells the two apart by sign, so an added volume must not
      ' be negative.
      moQueue.Add(New TradeVolume With {.Price = poPrice, .Volume = If(pbAdd, piVolume, -piVolume - 1), .Time = pdTime})
    End SyncLock
  End Sub

  ''' <summary>
  ''' Applies queued changes in order. Starting from 10 at a price, an add of 3 gives 13, then a set
  ''' of 5 (queued as -6) gives -(-6)-1 = 5. A new price starts at volume 0 and time Date.MinValue.
  ''' </summary>
  Public Sub FlushQueue()
    SyncLock moQueue
      For Each loTrade As TradeVolume In moQueue
        Dim loItem As TradeVolume = Nothing
        If Not moList.TryGetValue(loTrade.Price, loItem) Then
          loItem = New TradeVolume With {.Price = loTrade.Price}
          moList.Add(loTrade.Price, loItem)
        End If
        If loTrade.Volume >= 0 Then
          loItem.Volume += loTrade.Volume
        Else
          loItem.Volume = -loTrade.Volume - 1
        End If
        ' Each price keeps the latest trade time it has seen, and the message's Time keeps the
        ' latest of all of them.
        If loTrade.Time > loItem.Time Then loItem.Time = loTrade.Time
        If loTrade.Time > Time Then Time = loTrade.Time
      Next
      moQueue.Clear()
    End SyncLock
    Unprepared()
  End Sub

  Protected Overrides Sub InitMessageData()
    MarketID = ""
    MarketIdent = 0
    TradeDate = Date.MinValue
    Time = Date.MinValue
    ' A fresh message counts as a whole list, until a sender marks a part as not the last.
    Complete = True
    moList = New SortedList(Of Price, TradeVolume)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim w As New BinaryWriter(loStream, Encoding.UTF8)
    WriteShortString(w, MarketID)
    Write7BitInt(w, MarketIdent)
    Write7BitDatetime(w, TradeDate)
    Write7BitDatetime(w, Time)
    ' Complete travels in the binary form.
    WriteBoolean(w, Complete)
    Write7BitInt(w, moList.Count)
    For Each loItem As TradeVolume In moList.Values
      Write7BitPrice(w, loItem.Price)
      Write7BitInt(w, loItem.Volume)
      Write7BitDatetime(w, loItem.Time)
    Next
    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim r As New BinaryReader(New MemoryStream(pbData), Encoding.UTF8)
    MarketID = ReadShortString(r)
    MarketIdent = Read7BitInt(r)
    TradeDate = Read7BitDatetime(r)
    Time = Read7BitDatetime(r)
    Complete = ReadBoolean(r)
    Dim liCount As Integer = Read7BitInt(r)
    For i As Integer = 1 To liCount
      Dim loItem As New TradeVolume
      loItem.Price = Read7BitPrice(r)
      loItem.Volume = Read7BitInt(r)
      loItem.Time = Read7BitDatetime(r)
      ' Assigning by key rather than calling Add means a price repeated in the data replaces the
      ' earlier entry instead of throwing.
      moList(loItem.Price) = loItem
    Next
  End Sub

  ''' <summary>
  ''' The XML holds MarketID, TradeDate and Complete but not MarketIdent or Time, then one child
  ''' element per price in sorted order.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    SaveAttribute(node, "MarketID", MarketID)
    SaveAttribute(node, "TradeDate", TradeDate)
    SaveAttribute(node, "Complete", Complete)
    For Each loItem As TradeVolume In moList.Values
      Dim loNode As XmlNode = xml.CreateElement("TradeVolume")
      node.AppendChild(loNode)
      SaveAttribute(loNode, "Price", loItem.Price.ToString)
      SaveAttribute(loNode, "Volume", loItem.Volume)
      SaveAttribute(loNode, "Time", loItem.Time)
    Next
    Return node.OuterXml
  End Function
End Class
