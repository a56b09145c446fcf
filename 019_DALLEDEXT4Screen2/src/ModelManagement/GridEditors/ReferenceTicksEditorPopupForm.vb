Imports DALLEDEX.APIPlus

Namespace ModelManagement.GridEditors

    ''' <summary>
    ''' The reference-cash popup of ReferenceTicksEditor: the price column of CashPriceEditorPopupForm
    ''' on the given market, centred on its live price (the value set by the editor re-centres it).
    ''' </summary>
    Public Class ReferenceTicksEditorPopupForm
        Inherits CashPriceEditorPopupForm

        Public Sub New(ByVal market As Market)
            MyBase.New(Sub(f) f.Init(market, GetLiveCash(market)))
        End Sub

        ''' <summary>The market's last trade (or 0 without one), as the column's first centre.</summary>
        Private Shared Function GetLiveCash(ByVal market As Market) As Double
            If market Is Nothing Then Return 0
            Dim loTrade As MarketTrade = market.GetTrade()
            If loTrade Is Nothing OrElse Not loTrade.DisplayLastTradePrice.HasValue Then Return 0
            Return CDbl(Price.ToCash(market, loTrade.DisplayLastTradePrice.Value))
        End Function
    End Class

End Namespace
