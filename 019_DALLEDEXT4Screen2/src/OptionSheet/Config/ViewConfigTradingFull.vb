' Defines the "Trading Full" option-sheet view as a ViewConfig subclass. It enables every column
' the "Trading Compact" view enables, and adds InventoryNet, bid/ask volume, edge, volatility, the
' Greeks, the OEV/OEG/OET columns, slope premium and LastTradePriceOverUnderTheoPrice. After the
' flags are set, the constructor builds the sort order from them. The id property and ObjectId
' both report ViewName, "Trading Full", and the attributes file the class under the "Views" group
' and the SheetViews settings category.
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Settings

Namespace OptionSheet.Config
    <Configurable("Views"), SharedSettingsChanged(SharedSettingsChangedCategory.SheetViews)> Public Class ViewConfigTradingFull
        Inherits ViewConfig
        Public Overrides ReadOnly Property ObjectId As String
            Get
                Return Me.id
            End Get
        End Property

        Public Sub New()
            ' The base constructor gets a placeholder that ViewName overwrites at once.
            MyBase.New("(view name)")
            Me.ViewName = "Trading Full"
            Me.ShowStrike = True
            Me.ShowSeparator1 = False
            Me.ShowStrikeTwo = True
            Me.ShowInventoryCP = False
            Me.ShowInventoryNet = True
            Me.ShowCPTheo = True
            Me.ShowCPDelta = True
            Me.ShowStraddle = True
            Me.ShowWorkingOrders = True
            Me.ShowBidOfferPrice = True
            ' BidOfferVolatility stays off even though most other pricing and risk columns are on.
            Me.ShowBidOfferVolatility = False
            Me.ShowBidAskVolume = True
            Me.ShowEdge = True
            Me.ShowVolatility = True
            Me.ShowVega = True
            Me.ShowOEV = True
            Me.ShowOEG = True
            Me.ShowOET = True
            Me.ShowGamma = True
            Me.ShowTheta = True
            ' The cash-denominated VegaCash and ThetaCash stay off, while the plain Vega and Theta
            ' columns above are on.
            Me.ShowVegaCash = False
            Me.ShowThetaCash = False
            Me.ShowSlopePremium = True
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
            ' Only the price comparison against theo is shown here; the diff variant on the next
            ' line stays off.
            Me.ShowLastTradePriceOverUnderTheoPrice = True
            Me.ShowLastTradeDiffOverUnderTheoPrice = False
            ' Called after every flag is set so the sort order is built from this view's final
            ' columns.
            Me.CreateSortOrder()
        End Sub

        Public Overrides Function IsDefaultView() As Boolean
            ' Returns True for every instance.
            Return True
        End Function

        ''' <summary>
        ''' Assignments to id are dropped by the empty setter, so it always returns ViewName.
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
