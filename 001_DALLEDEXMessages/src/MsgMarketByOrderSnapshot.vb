' Carries a full by-order depth picture for one market: the market header, a time, the market
' mode, and each resting order with its side, price, volume and priority. BuildMessageBytes writes
' the fields in a fixed sequence, and ParseMessageBytes reads them back in that same sequence, so
' the two methods must change together. GapRecovery and LastSequence come last and are read only
' when the message version is high enough, so payloads with a lower version still parse. The
' nested Order type holds one order, can be built from or refreshed by an update entry, and
' defines the sort order used by the XML view.
Imports System.IO
Imports System.Text

Public Class MsgMarketByOrderSnapshot
  Inherits MsgMarketBase

#Region " Const "
  ''' <summary>
  ''' Version for messages built here; BuildMessageBytes always emits GapRecovery and LastSequence,
  ''' which a reader expects only from version 3.
  ''' </summary>
  Private Const mciMessageVersion As Int16 = 3
#End Region

#Region " Constructors "
  Public Sub New()
    MyBase.New(MessageType.MarketByOrderSnapshot, MessageCategory.Depth, MsgMarketByOrderSnapshot.mciMessageVersion)
  End Sub
  ''' <summary>
  ''' Decoding constructor; ParseMessageBytes later branches on MessageVersion so it does not read
  ''' fields that payloads with a lower version lack.
  ''' </summary>
  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.MarketByOrderSnapshot, MessageCategory.Depth, piMessageVersion, MsgMarketByOrderSnapshot.mciMessageVersion, pbData, True)
  End Sub
#End Region

#Region " Public Class Members "
  Public Time As Date
  Public Mode As MarketMode
  Public LastSequence As ULong
  Public DueToConnection As Boolean
  ''' <summary>
  ''' Kept in list order on the wire; only the XML view sorts, and it sorts a copy.
  ''' </summary>
  Public Orders As List(Of Order)
  Public GapRecovery As Boolean
#End Region


  ''' <summary>
  ''' Orders must be a list, not Nothing, before BuildMessageBytes reads Orders.Count.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    Orders = New List(Of Order)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMemoryStream As MemoryStream
    Dim loMessageWriter As BinaryWriter

    loMemoryStream = New MemoryStream
    loMessageWriter = New BinaryWriter(loMemoryStream, Encoding.UTF8)

    ' When MarketIdent is zero, the MarketID string is written after it; otherwise only the number
    ' is sent. ParseMessageBytes applies the same test, so the fields that follow stay aligned.
    Message.Write7BitInt(loMessageWriter, MarketIdent)
    If MarketIdent = 0 Then
      Message.WriteShortString(loMessageWriter, MarketID)
    End If

    Message.Write7BitDatetime(loMessageWriter, Time)
    Message.Write7BitInt(loMessageWriter, Mode)
    Message.WriteBoolean(loMessageWriter, DueToConnection)

    ' The count comes first so the reader knows how many five-field records follow, and each
    ' record's field order must match the parse loop.
    Message.Write7BitInt(loMessageWriter, Orders.Count)
    For Each loOrder As Order In Orders
      Message.Write7BitULong(loMessageWriter, loOrder.OrderID)
      Message.Write7BitInt(loMessageWriter, loOrder.BidOffer)
      Message.Write7BitPrice(loMessageWriter, loOrder.Price)
      Message.Write7BitInt(loMessageWriter, loOrder.Volume)
      Message.Write7BitULong(loMessageWriter, loOrder.Priority)
    Next

    ' Written last because ParseMessageBytes reads GapRecovery only above version 1 and
    ' LastSequence only from version 3. Placing them earlier would misalign payloads with a lower
    ' version.
    Message.WriteBoolean(loMessageWriter, GapRecovery)
    Message.Write7BitULong(loMessageWriter, LastSequence)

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
    Mode = CType(Message.Read7BitInt(loMessageReader), MarketMode)
    DueToConnection = Message.ReadBoolean(loMessageReader)

    Orders = New List(Of Order)
    ' The upper bound is read once, before the first record, so the count is consumed first; a
    ' count of zero gives 0 To -1 and no iterations.
    For liOrderIndex As Integer = 0 To Message.Read7BitInt(loMessageReader) - 1
      Dim loOrder As New Order
      loOrder.OrderID = Message.Read7BitULong(loMessageReader)
      loOrder.BidOffer = CType(Message.Read7BitInt(loMessageReader), BidOffer)
      loOrder.Price = Message.Read7BitPrice(loMessageReader)
      loOrder.Volume = Message.Read7BitInt(loMessageReader)
      loOrder.Priority = Message.Read7BitULong(loMessageReader)
      Orders.Add(loOrder)
    Next

    ' A version 1 payload ends after the orders, so GapRecovery stays False; a version 2 payload
    ' has GapRecovery but no LastSequence, which stays 0.
    If MessageVersion > 1 Then
      GapRecovery = Message.ReadBoolean(loMessageReader)
    End If

    If MessageVersion >= 3 Then
      LastSequence = Message.Read7BitULong(loMessageReader)
    End If
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loDocument As New Xml.XmlDocument
    Dim loRoot As Xml.XmlNode

    loRoot = loDocument.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    loDocument.AppendChild(loRoot)

    XMLUtil.SaveAttribute(loRoot, "MarketID", MarketID)
    XMLUtil.SaveAttribute(loRoot, "MarketIdent", MarketIdent)
    XMLUtil.SaveAttribute(loRoot, "Time", Time.ToString)
    XMLUtil.SaveAttribute(loRoot, "Mode", Mode.ToString)
    XMLUtil.SaveAttribute(loRoot, "LastSequence", LastSequence.ToString)
    XMLUtil.SaveAttribute(loRoot, "DueToConnection", DueToConnection)
    XMLUtil.SaveAttribute(loRoot, "GapRecovery", GapRecovery)

    ' Sorting a copy leaves Orders in its wire order for BuildMessageBytes.
    Dim loSortedOrders As New List(Of Order)(Orders)
    loSortedOrders.Sort()

    For Each loOrder As Order In loSortedOrders
      Dim loXMLOrder As Xml.XmlNode
      loXMLOrder = loRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Order", "")
      loRoot.AppendChild(loXMLOrder)

      XMLUtil.SaveAttribute(loXMLOrder, "OrderID", loOrder.OrderID)
      XMLUtil.SaveAttribute(loXMLOrder, "BidOffer", loOrder.BidOffer.ToString)
      XMLUtil.SaveAttribute(loXMLOrder, "Price", loOrder.Price)
      XMLUtil.SaveAttribute(loXMLOrder, "Volume", loOrder.Volume)
      XMLUtil.SaveAttribute(loXMLOrder, "Priority", loOrder.Priority)
    Next

    Return loRoot.OuterXml

  End Function
#Region " Classes "
  Public Class Order
    Implements IComparable(Of Order)
    Public OrderID As ULong
    Public BidOffer As BidOffer
    Public Price As Price
    Public Volume As Integer
    Public Priority As ULong
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Builds an order from all five fields of an update entry.
    ''' </summary>
    Public Sub New(poUpdate As MsgMarketByOrderUpdate.Update)
      OrderID = poUpdate.OrderID
      BidOffer = poUpdate.BidOffer
      Price = poUpdate.Price
      Volume = poUpdate.Volume
      Priority = poUpdate.Priority
    End Sub
    ''' <summary>
    ''' Refreshes everything except OrderID, so the order keeps its identity while its side, price,
    ''' volume and priority take the update's values.
    ''' </summary>
    Public Sub Update(poUpdate As MsgMarketByOrderUpdate.Update)
      BidOffer = poUpdate.BidOffer
      Price = poUpdate.Price
      Volume = poUpdate.Volume
      Priority = poUpdate.Priority
    End Sub
    ''' <summary>
    ''' When the sides differ, the result is the negated numeric value of this order's side, so its
    ''' sign alone decides which side leads. Within one side, price is multiplied by the side value
    ''' and the larger product sorts first, so a negative-valued side ranks lower prices first.
    ''' Equal prices fall back to ascending Priority.
    ''' </summary>
    Public Function CompareTo(other As Order) As Integer Implements IComparable(Of Order).CompareTo
      If BidOffer <> other.BidOffer Then
        Return -BidOffer
      ElseIf Price <> other.Price Then
        If Price * BidOffer > other.Price * other.BidOffer Then
          Return -1
        Else
          Return 1
        End If
      Else
        Return Priority.CompareTo(other.Priority)
      End If
    End Function
  End Class
#End Region
End Class
