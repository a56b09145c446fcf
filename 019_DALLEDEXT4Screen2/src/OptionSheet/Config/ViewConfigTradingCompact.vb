' Defines the "Trading Compact" option-sheet view as a ViewConfig subclass. Its constructor turns
' on the strike, StrikeTwo, CPTheo, CPDelta, straddle, working-order and bid/offer price columns
' and turns off every other column flag. The columns it enables are a subset of those enabled by
' the "Trading Full" view. CreateSortOrder then runs on the finished flags, and id and ObjectId
' both return ViewName.
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Settings

Namespace OptionSheet.Config
    <Configurable("Views"), SharedSettingsChanged(SharedSettingsChangedCategory.SheetViews)> Public Class ViewConfigTradingCompact
        Inherits ViewConfig
        Public Overrides ReadOnly Property ObjectId As String
            Get
                Return Me.id
            End Get
        End Property

        Public Sub New()
            ' The placeholder name passed to the base is replaced by ViewName on the next line,
            ' and id and ObjectId both resolve to ViewName.
            MyBase.New("(view name)")
            Me.ViewName = "Trading Compact"
            Me.ShowStrike = True
            Me.ShowSeparator1 = False
            Me.ShowStrikeTwo = True
            Me.ShowInventoryCP = False
            Me.ShowInventoryNet = False
            Me.ShowCPTheo = True
            Me.ShowCPDelta = True
            Me.ShowStraddle = True
            ' Working orders and bid/offer prices are the trading columns this compact view adds
            ' to the theo columns. Bid/offer volatility and bid/ask volume stay off.
            Me.ShowWorkingOrders = True
            Me.ShowBidOfferPrice = True
            Me.ShowBidOfferVolatility = False
            Me.ShowBidAskVolume = False
            Me.ShowEdge = False
            Me.ShowVolatility = False
            Me.ShowVega = False
            Me.ShowOEV = False
            Me.ShowOEG = False
            Me.ShowOET = False
            Me.ShowGamma = False
            Me.ShowTheta = False
            Me.ShowVegaCash = False
            Me.ShowThetaCash = False
            Me.ShowSlopePremium = False
            Me.ShowStrikeDistancePercentage = False
            Me.ShowStrikeStDevDTE = False
            Me.ShowStrikeStDev = False
            Me.ShowStrikeRent = False
            Me.ShowLastTrade = False
            Me.ShowTheoAtFutSettle = False
            Me.ShowSettlesLessTheoPriceAtFutSettleOverUnder = False
            Me.ShowTheoVolAtFutSettle = False
            Me.ShowSettleVol = False
            Me.ShowSettleVolLessVolAtSettle = False
            Me.ShowSettles = False
            Me.ShowSettlesLessTheo = False
            Me.ShowNetChange = False
            Me.ShowLastTradeVolume = False
            Me.ShowTTV = False
            Me.ShowOI = False
            Me.ShowOINetChg = False
            Me.ShowLastTradePriceOverUnderTheoPrice = False
            Me.ShowLastTradeDiffOverUnderTheoPrice = False
            ' Runs only after all flags are assigned, so the sort order reflects this view's final
            ' column choices.
            Me.CreateSortOrder()
        End Sub

        Public Overrides Function IsDefaultView() As Boolean
            ' Returns True for every instance.
            Return True
        End Function

        ''' <summary>
        ''' The empty setter ignores assignments, so id and ObjectId always equal ViewName.
        ''' </summary>
        Public Overrides Property id() As String
            Get
                Return Me.ViewName
            End Get
            Set(value As String)
            End Set
        End Property
    End Class
End Namespace
