Partial Public Class ContractTicket
    Inherits ctlCoreBase
    Implements DALLEDEX.APIPlus.ISettings

#Region " Constants "
    'Changed to defaulting as True
    Private Const DEF_RESETPRICETRACKING As Boolean = True
    Private Const DEF_TRADEVOLUME1 As Integer = 1
    Private Const DEF_TRADEVOLUME2 As Integer = 2
    Private Const DEF_TRADEVOLUME3 As Integer = 5
    Private Const DEF_TRADEVOLUME4 As Integer = 10
    Private Const DEF_TRADEVOLUME5 As Integer = 15
    Private Const DEF_TRADEVOLUME6 As Integer = 20
    Private Const DEF_SHOWWORKINGORDERS As Boolean = True
    Private Const DEF_SHOWORDERSUMMARY As Boolean = False
#End Region

#Region "Events"
    Public Shadows Event WorkingOrders As WorkingOrdersEventHandler
    Public Shadows Event WorkingOrder As WorkingOrderEventHandler
    Public Shadows Event SubmitOrder As SubmitOrderEventHandler
    Public Shadows Event PullAllOrders As PullAllOrdersEventHandler
    Public Shadows Event BidPriceChanged As BidPriceChangedEventHandler
    Public Shadows Event OfferPriceChanged As OfferPriceChangedEventHandler
    Public Shadows Event MouseUp As MouseUpEventHandler
#End Region

#Region " Member Variables "
    Private moContractPosition As ContractPosition
    Private mbMouseDownTrading As Boolean
#End Region

    Friend WithEvents lblBidCaption As System.Windows.Forms.Label
    Friend WithEvents lblOfferCaption As System.Windows.Forms.Label
    Private moMouseDownHitTest As DALLEDEX.T4Grid.HitInfo 'Member variable for Button Details
    Friend WithEvents bbSellJoinOffer As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbBuyJoinBid As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbBuyPull2 As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbSellPull2 As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents pnlSellTop As System.Windows.Forms.Panel
    Friend WithEvents pnlBuyBottom As System.Windows.Forms.Panel
    Friend WithEvents BuyGridPanel As System.Windows.Forms.Panel
    Friend WithEvents SellGridPanel As System.Windows.Forms.Panel
    Private moSellRevise As DALLEDEX.APIPlus.OrderRevise

    Private components As System.ComponentModel.IContainer
    Friend WithEvents pnlBuy As System.Windows.Forms.Panel
    Friend WithEvents pnlSell As System.Windows.Forms.Panel
    Friend WithEvents bcbBuyTrack As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents npSellPrice As NumPicker2
    Friend WithEvents npBuyPrice As NumPicker2
    Friend WithEvents bbBuy As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbBuyRevise As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbBuyReviseCancel As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbSell As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbSellRevise As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbSellReviseCancel As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents flxSellWorking As DALLEDEX.T4Grid.T4Grid
    Friend WithEvents flxBuyWorking As DALLEDEX.T4Grid.T4Grid
    Friend WithEvents bbBuyHitOffer As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbSellHitBid As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbBuy3 As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbBuy2 As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbBuy1 As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbSell3 As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbSell2 As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbSell1 As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents ttTips As DALLEDEX.APIPlus.BetterTip
    Friend WithEvents bbSellPull As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbBuyPull As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bcbSellTrack As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents bbSell6 As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbSell5 As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbSell4 As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbBuy6 As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbBuy5 As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbBuy4 As DALLEDEX.APIPlus.BetterButton2
End Class
