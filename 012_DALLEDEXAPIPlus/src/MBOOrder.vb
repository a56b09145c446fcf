''' <summary>
''' Wraps one market-by-order entry as a read-only view whose properties pass straight through to a
''' snapshot Order record. An entry built from an update message is first converted into that
''' snapshot Order type, so snapshot and update orders expose the same shape. ToString prints side,
''' volume at price, priority and ID.
''' </summary>
Public Class MBOOrder

    Private moOrder As Messages.MsgMarketByOrderSnapshot.Order

    Public ReadOnly Property OrderID As ULong
        Get
            Return moOrder.OrderID
        End Get
    End Property

    Public ReadOnly Property BidOffer As BidOffer
        Get
            Return moOrder.BidOffer
        End Get
    End Property

    Public ReadOnly Property Price As Price
        Get
            Return moOrder.Price
        End Get
    End Property

    Public ReadOnly Property Priority As ULong
        Get
            Return moOrder.Priority
        End Get
    End Property

    Public ReadOnly Property Volume As Integer
        Get
            Return moOrder.Volume
        End Get
    End Property

    Friend Sub New(poItem As Messages.MsgMarketByOrderSnapshot.Order)
        moOrder = poItem
    End Sub

    Friend Sub New(poItem As Messages.MsgMarketByOrderUpdate.Update)
        moOrder = New Messages.MsgMarketByOrderSnapshot.Order(poItem)
    End Sub

    Public Overrides Function ToString() As String
        Return $"[{BidOffer} {Volume}@{Price} Priority: {Priority} ID: {OrderID}]"
    End Function


End Class
