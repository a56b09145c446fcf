''' <summary>
''' Wraps one price-limits message for a market, giving read-only access to its high price, low
''' price and time together with the owning host and market. The two-argument constructor starts
''' from a new empty message.
''' </summary>
Public Class MarketPriceLimits

#Region " Declarations "
    Private moHost As Host
    Private moMarket As Market
    Private moLimits As Messages.MsgMarketPriceLimitsD
#End Region

#Region " Properties "

    Public ReadOnly Property Host() As Host
        Get
            Return moHost
        End Get
    End Property

    Friend ReadOnly Property Market() As Market
        Get
            Return moMarket
        End Get
    End Property

    Public ReadOnly Property HighPrice() As Nullable(Of Price)
        Get
            ' A limit without a value is returned as Nothing.
            If moLimits.HighPrice.HasValue Then Return moLimits.HighPrice Else Return Nothing
        End Get
    End Property

    Public ReadOnly Property LowPrice() As Nullable(Of Price)
        Get
            If moLimits.LowPrice.HasValue Then Return moLimits.LowPrice Else Return Nothing
        End Get
    End Property

    Public ReadOnly Property Time() As DateTime
        Get
            Return moLimits.Time
        End Get
    End Property

#End Region

#Region " Constructor "
    Friend Sub New(ByVal poHost As Host, ByVal poMarket As Market, ByVal poLimits As Messages.MsgMarketPriceLimitsD)
        Me.moHost = poHost
        Me.moMarket = poMarket
        Me.moLimits = poLimits
    End Sub

    Friend Sub New(ByVal poHost As Host, ByVal poMarket As Market)
        Me.moHost = poHost
        Me.moMarket = poMarket
        ' A fresh message, so the properties read whatever its defaults are.
        Me.moLimits = New Messages.MsgMarketPriceLimitsD
    End Sub
#End Region

End Class
