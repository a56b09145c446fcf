' Reports one trade in a market's by-order feed: its time, price, volume, the side it occurred at,
' a sequence number, and the orders involved with their volumes and sides. BuildMessageBytes
' writes the header, then the trade fields, then a count and one record per order.
' ParseMessageBytes reads them back in the same sequence and replaces Orders with a fresh list.
' The XML view emits the orders in list order, unsorted, unlike the snapshot message's view.
Imports System.IO
Imports System.Text

Public Class MsgMarketByOrderTrade
  Inherits MsgMarketBase

#Region " Const "
  Private Const mciMessageVersion As Int16 = 1
#End Region

#Region " Constructors "
  Public Sub New()
    MyBase.New(MessageType.MarketByOrderTrade, MessageCategory.Depth, MsgMarketByOrderTrade.mciMessageVersion)
  End Sub
  ''' <summary>
  ''' The current version is 1 and ParseMessageBytes has no version checks, so every field is read
  ''' unconditionally.
  ''' </summary>
  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.MarketByOrderTrade, MessageCategory.Depth, piMessageVersion, MsgMarketByOrderTrade.mciMessageVersion, pbData, True)
  End Sub
#End Region

#Region " Public Class Members "
  Public Time As Date
  Public TradePrice As Price
  Public TradeVolume As Integer
  Public AtBidOrOffer As BidOffer
  ''' <summary>
  ''' Sent right after the trade fields and before the order records, not as a trailing field as in
  ''' the snapshot and update messages.
  ''' </summary>
  Public Sequence As ULong
  ''' <summary>
  ''' Each entry carries only ID, volume and side, with no price or priority.
  ''' </summary>
  Public Orders As List(Of OrderDetail)
#End Region

  ''' <summary>
  ''' Gives Orders an empty list so BuildMessageBytes can read Orders.Count on a freshly made
  ''' message.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    Orders = New List(Of OrderDetail)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMemoryStream As MemoryStream
    Dim loMessageWriter As BinaryWriter

    loMemoryStream = New MemoryStream
    loMessageWriter = New BinaryWriter(loMemoryStream, Encoding.UTF8)

    Message.Write7BitInt(loMessageWriter, MarketIdent)
    If MarketIdent = 0 Then
      Message.WriteShortString(loMessageWriter, MarketID)
    End If

    Message.Write7BitDatetime(loMessageWriter, Time)
    Message.Write7BitPrice(loMessageWriter, TradePrice)
    Message.Write7BitInt(loMessageWriter, TradeVolume)
    Message.Write7BitInt(loMessageWriter, AtBidOrOffer)
    Message.Write7BitULong(loMessageWriter, Sequence)

    ' Each order record is OrderID, Volume, BidOffer in that order. This differs from the snapshot
    ' layout, where side comes before price and volume, and the parse loop mirrors it.
    Message.Write7BitInt(loMessageWriter, Orders.Count)
    For Each loOrder As OrderDetail In Orders
      Message.Write7BitULong(loMessageWriter, loOrder.OrderID)
      Message.Write7BitInt(loMessageWriter, loOrder.Volume)
      Message.Write7BitInt(loMessageWriter, loOrder.BidOffer)
    Next

    Return loMemoryStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim loMemoryStream As MemoryStream
    Dim loMessageReader As BinaryReader

    loMemoryStream = New MemoryStream(pbData)
    loMessageReader = New BinaryReader(loMemoryStream, Encoding.UTF8)

    MarketIdent = Message.Read7BitInt(loMessageReader)
    If MarketIdent = 0 Then
      MarketID = Message.ReadShortString(loMessageReader)
    End If

    Time = Message.Read7BitDatetime(loMessageReader)
    TradePrice = Message.Read7BitPrice(loMessageReader)
    TradeVolume = Message.Read7BitInt(loMessageReader)
    AtBidOrOffer = CType(Message.Read7BitInt(loMessageReader), BidOffer)
    Sequence = Message.Read7BitULong(loMessageReader)

    Orders = New List(Of OrderDetail)
    ' The count is read once as the loop bound; zero leaves Orders empty.
    For liOrderIndex As Integer = 0 To Message.Read7BitInt(loMessageReader) - 1
      Dim loOrder As New OrderDetail
      loOrder.OrderID = Message.Read7BitULong(loMessageReader)
      loOrder.Volume = Message.Read7BitInt(loMessageReader)
      loOrder.BidOffer = CType(Message.Read7BitInt(loMessageReader), BidOffer)
      Orders.Add(loOrder)
    Next
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loDocument As New Xml.XmlDocument
    Dim loRoot As Xml.XmlNode

    loRoot = loDocument.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    loDocument.AppendChild(loRoot)

    XMLUtil.SaveAttribute(loRoot, "MarketID", MarketID)
    XMLUtil.SaveAttribute(loRoot, "MarketIdent", MarketIdent)
    ' Time.ToString follows the current culture, so this attribute's text can differ between
    ' machines.
    XMLUtil.SaveAttribute(loRoot, "Time", Time.ToString)
    XMLUtil.SaveAttribute(loRoot, "TradePrice", TradePrice)
    XMLUtil.SaveAttribute(loRoot, "TradeVolume", TradeVolume)
    XMLUtil.SaveAttribute(loRoot, "AtBidOrOffer", AtBidOrOffer.ToString)
    XMLUtil.SaveAttribute(loRoot, "Sequence", Sequence.ToString)

    ' Orders keep their wire order here; nothing sorts them.
    For Each loOrder As OrderDetail In Orders
      Dim loXMLOrder As Xml.XmlNode
      loXMLOrder = loRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Order", "")
      loRoot.AppendChild(loXMLOrder)

      XMLUtil.SaveAttribute(loXMLOrder, "OrderID", loOrder.OrderID)
      XMLUtil.SaveAttribute(loXMLOrder, "Volume", loOrder.Volume)
      XMLUtil.SaveAttribute(loXMLOrder, "BidOffer", loOrder.BidOffer.ToString)
    Next

    Return loRoot.OuterXml
  End Function

#Region " Classes "
  Public Class OrderDetail
    Public OrderID As ULong
    Public Volume As Integer
    Public BidOffer As BidOffer
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Fills all three fields at once, the same ones BuildMessageBytes sends for each order.
    ''' </summary>
    Public Sub New(piOrderID As ULong, piVolume As Integer, penBidOffer As BidOffer)
      OrderID = piOrderID
      Volume = piVolume
      BidOffer = penBidOffer
    End Sub
  End Class
#End Region
End Class
