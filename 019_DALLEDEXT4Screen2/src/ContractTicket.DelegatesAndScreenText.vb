' Declares the contract ticket's event delegate signatures and fills its buy and sell buttons and
' tooltips with localized text. InitializeScreenText looks up each caption through
' ResourceManager.GetResourceString, keyed by a type and an English phrase, and writes straight
' into the existing controls, so those controls must already exist when it is called. Two tick
' handlers clear the matching track checkbox whenever a price is stepped by hand. GridData holds
' fixed integer constants that cannot be instantiated.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid

Partial Public Class ContractTicket

    Inherits DALLEDEX.T4Screen2.ctlCoreBase
    Implements DALLEDEX.APIPlus.ISettings

#Region " Windows Form Designer generated code "

#End Region

    ''' <summary>
    ''' Every delegate that carries a price takes a Nullable(Of Price), so its handlers must allow
    ''' for a call that supplies no price.
    ''' </summary>
    Public Delegate Sub BidPriceChangedEventHandler(poPrice As Nullable(Of Price))
    Public Delegate Sub MouseUpEventHandler(sender As Object, e As MouseEventArgs)
    Public Delegate Sub OfferPriceChangedEventHandler(poPrice As Nullable(Of Price))
    ''' <summary>
    ''' Pulling all orders needs only the side and the mouse button that was pressed, so no price or
    ''' volume is passed.
    ''' </summary>
    Public Delegate Sub PullAllOrdersEventHandler(penBuySell As BuySell, penButton As MouseButtons)
    Public Delegate Sub SubmitOrderEventHandler(penBuySell As BuySell, poPrice As Nullable(Of Price), penButton As MouseButtons, piVolume As Integer)
    ''' <summary>
    ''' Names one working order by its unique ID string and passes the on-screen rectangle of its
    ''' price, rather than the BuySell side.
    ''' </summary>
    Public Delegate Sub WorkingOrderEventHandler(psUniqueID As String, penButton As MouseButtons, poPriceScrRect As Rectangle)
    Public Delegate Sub WorkingOrdersEventHandler(penBuySell As BuySell, poPrice As Nullable(Of Price), penButton As MouseButtons)

    ''' <summary>
    ''' Most lookups pass Me.GetType, which is the runtime type, so a class derived from
    ''' ContractTicket would resolve these strings under its own type.
    ''' </summary>
    Protected Sub InitializeScreenText()

        bbBuyHitOffer.Text = ResourceManager.GetResourceString(Me.GetType, "Hit Offer")
        ' The Buy and Sell captions are keyed by the BuySell enum type and the enum member's name,
        ' not by this control's type.
        bbBuy.Text = ResourceManager.GetResourceString(GetType(BuySell), BuySell.BUY.ToString)
        bbBuyRevise.Text = ResourceManager.GetResourceString(Me.GetType, "Revise")
        ' The revise-cancel buttons on both sides look up the same key "X", so they always show
        ' the same caption.
        bbBuyReviseCancel.Text = ResourceManager.GetResourceString(Me.GetType, "X")
        bbSellHitBid.Text = ResourceManager.GetResourceString(Me.GetType, "Hit Bid")
        bbSell.Text = ResourceManager.GetResourceString(GetType(BuySell), BuySell.SELL.ToString)
        bbSellRevise.Text = ResourceManager.GetResourceString(Me.GetType, "Revise")
        bbSellReviseCancel.Text = ResourceManager.GetResourceString(Me.GetType, "X")

        ' All six buy volume buttons share one tooltip phrase, which is resolved separately for
        ' each button.
        ttTips.SetToolTip(bbBuy6, ResourceManager.GetResourceString(Me.GetType, "Buy this volume at the specified price above"))
        ttTips.SetToolTip(bbBuy5, ResourceManager.GetResourceString(Me.GetType, "Buy this volume at the specified price above"))
        ttTips.SetToolTip(bbBuy4, ResourceManager.GetResourceString(Me.GetType, "Buy this volume at the specified price above"))
        ttTips.SetToolTip(bbBuyPull, ResourceManager.GetResourceString(Me.GetType, "Pull all working bids"))
        ttTips.SetToolTip(bbBuy3, ResourceManager.GetResourceString(Me.GetType, "Buy this volume at the specified price above"))
        ttTips.SetToolTip(bbBuy2, ResourceManager.GetResourceString(Me.GetType, "Buy this volume at the specified price above"))
        ttTips.SetToolTip(bbBuy1, ResourceManager.GetResourceString(Me.GetType, "Buy this volume at the specified price above"))
        ttTips.SetToolTip(bbBuyHitOffer, ResourceManager.GetResourceString(Me.GetType, "Buy at the best offer price"))
        ttTips.SetToolTip(flxBuyWorking, ResourceManager.GetResourceString(Me.GetType, "Displays working buy orders"))
        ttTips.SetToolTip(bbBuy, ResourceManager.GetResourceString(Me.GetType, "Buy at the price specified above"))
        ttTips.SetToolTip(bbBuyRevise, ResourceManager.GetResourceString(Me.GetType, "Revise the order at the price displayed above"))
        ttTips.SetToolTip(bbBuyReviseCancel, ResourceManager.GetResourceString(Me.GetType, "Cancel the buy order revision"))
        ttTips.SetToolTip(npBuyPrice, ResourceManager.GetResourceString(Me.GetType, "The price to buy at"))
        ttTips.SetToolTip(bcbBuyTrack, ResourceManager.GetResourceString(Me.GetType, "Whether or not to track the best bid price"))

        ' The sell block mirrors the buy block control for control, with the phrasing changed from
        ' above to below.
        ttTips.SetToolTip(bbSell6, ResourceManager.GetResourceString(Me.GetType, "Sell this volume at the specified price below"))
        ttTips.SetToolTip(bbSell5, ResourceManager.GetResourceString(Me.GetType, "Sell this volume at the specified price below"))
        ttTips.SetToolTip(bbSell4, ResourceManager.GetResourceString(Me.GetType, "Sell this volume at the specified price below"))
        ttTips.SetToolTip(bbSellPull, ResourceManager.GetResourceString(Me.GetType, "Pull all working offers"))
        ttTips.SetToolTip(bbSell3, ResourceManager.GetResourceString(Me.GetType, "Sell this volume at the specified price below"))
        ttTips.SetToolTip(bbSell2, ResourceManager.GetResourceString(Me.GetType, "Sell this volume at the specified price below"))
        ttTips.SetToolTip(bbSell1, ResourceManager.GetResourceString(Me.GetType, "Sell this volume at the specified price below"))
        ttTips.SetToolTip(bbSellHitBid, ResourceManager.GetResourceString(Me.GetType, "Sell at the best bid price"))
        ttTips.SetToolTip(flxSellWorking, ResourceManager.GetResourceString(Me.GetType, "Displays working sell orders"))
        ttTips.SetToolTip(bbSell, ResourceManager.GetResourceString(Me.GetType, "Sell at the price displayed below"))
        ttTips.SetToolTip(bbSellRevise, ResourceManager.GetResourceString(Me.GetType, "Revise the order at the price displayed below"))
        ttTips.SetToolTip(bbSellReviseCancel, ResourceManager.GetResourceString(Me.GetType, "Cancel the sell order revision"))
        ttTips.SetToolTip(npSellPrice, ResourceManager.GetResourceString(Me.GetType, "The price to sell at"))
        ttTips.SetToolTip(bcbSellTrack, ResourceManager.GetResourceString(Me.GetType, "Whether or not to track the best offer price"))


    End Sub

    ''' <summary>
    ''' One handler serves both TickUp and TickDown, so stepping the buy price in either direction
    ''' unchecks bcbBuyTrack. The If leaves the checkbox untouched when it is already cleared.
    ''' </summary>
    Private Sub npBuyPrice_TickUp() Handles npBuyPrice.TickUp, npBuyPrice.TickDown

        If bcbBuyTrack.Checked Then bcbBuyTrack.Checked = False

    End Sub

    ''' <summary>
    ''' Mirrors the buy handler for the sell side: any step of npSellPrice, up or down, clears
    ''' bcbSellTrack if it is checked.
    ''' </summary>
    Private Sub npSellPrice_TickUp() Handles npSellPrice.TickUp, npSellPrice.TickDown

        If bcbSellTrack.Checked Then bcbSellTrack.Checked = False

    End Sub

    ''' <summary>
    ''' Groups four integer constants, numbered 0 through 3, under a single name so they can be
    ''' referenced as GridData.UniqueID and so on.
    ''' </summary>
    Private Class GridData

        Public Const UniqueID As Integer = 0
        Public Const Working As Integer = 1
        Public Const Price As Integer = 2
        Public Const SubmitTime As Integer = 3

        ''' <summary>
        ''' The private constructor keeps GridData from being instantiated from outside, so it acts
        ''' only as a holder for its constants.
        ''' </summary>
        Private Sub New()
        End Sub

    End Class

End Class
