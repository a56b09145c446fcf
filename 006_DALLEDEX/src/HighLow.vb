' Pairs a market high/low message with the market and RTD server it belongs to, and exposes the
' message's high and low prices read-only. The first constructor starts from a new, blank message;
' the second adopts a message that has already been received.
#Region " Imports "

Imports DALLEDEX.Messages

#End Region

Friend Class HighLow

#Region " Member Variables "

    Private ReadOnly moRTDServer As RTD
    Private ReadOnly moMarket As Market
    Private ReadOnly moHighLow As MsgRTDMarketHighLow
    Private mbEmptyHighLow As Boolean = True

#End Region

#Region " Constructors "

    Friend Sub New(ByVal poRTDServer As RTD, ByVal poMarket As Market)
        moRTDServer = poRTDServer
        moMarket = poMarket
        moHighLow = New MsgRTDMarketHighLow
        mbEmptyHighLow = True
    End Sub

    Friend Sub New(ByVal poRTDServer As RTD, ByVal poMarket As Market, ByVal poMessage As MsgRTDMarketHighLow)
        moRTDServer = poRTDServer
        moMarket = poMarket
        moHighLow = poMessage
        mbEmptyHighLow = False
    End Sub

#End Region

#Region " Public Properties "

    Public ReadOnly Property RTDServer() As RTD
        Get
            Return moRTDServer
        End Get
    End Property

    Public ReadOnly Property Market() As Market
        Get
            Return moMarket
        End Get
    End Property

    ''' <summary>
    ''' Read from the held message on each call rather than copied at construction. It is Nothing
    ''' when the message carries no high price.
    ''' </summary>
    Public ReadOnly Property HighPrice() As Nullable(Of Price)
        Get
            Return moHighLow.HighPrice
        End Get
    End Property

    Public ReadOnly Property LowPrice() As Nullable(Of Price)
        Get
            Return moHighLow.LowPrice
        End Get
    End Property

#End Region

End Class
