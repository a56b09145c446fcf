' Wraps one market trade so it can be raised through a standard .NET event. The trade is set in
' the constructor and can only be read after that.
Namespace OptionSheet.EventArgs

    Public Class MarketDepthTradeEventArgs
        Inherits System.EventArgs

        Public Sub New(poTrade As DALLEDEX.APIPlus.MarketTrade)
            moTrade = poTrade
        End Sub

#Region " Public Properties "

        Public ReadOnly Property Trade As DALLEDEX.APIPlus.MarketTrade
            Get
                Return moTrade
            End Get
        End Property
        Private moTrade As DALLEDEX.APIPlus.MarketTrade

#End Region

    End Class

End Namespace
