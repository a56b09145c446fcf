' Defines the "Settle & Info" option-sheet view as a ViewConfig subclass. Its constructor turns on
' the strike, StrikeTwo, inventory, settlement, net change, TTV and open interest columns, turns
' the others off, and then builds the sort order from those flags. Its identity comes entirely
' from ViewName, because id returns ViewName and ObjectId returns id, so both read "Settle &
' Info". The attributes place the class in the "Views" configurable group and link it to the
' SheetViews shared-settings category.
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Settings

Namespace OptionSheet.Config
    <Configurable("Views"), SharedSettingsChanged(SharedSettingsChangedCategory.SheetViews)> Public Class ViewConfigSettleInfo
        Inherits ViewConfig
        Public Overrides ReadOnly Property ObjectId As String
            Get
                Return Me.id
            End Get
        End Property

        Public Sub New()
            ' The base constructor gets a placeholder name, which the next line replaces, and
            ' ViewName is the value id and ObjectId later report.
            MyBase.New("(view name)")
            Me.ViewName = "Settle & Info"
            Me.ShowStrike = True
            Me.ShowSeparator1 = False
            Me.ShowStrikeTwo = True
            Me.ShowInventoryCP = True
            Me.ShowInventoryNet = True
            Me.ShowCPTheo = False
            Me.ShowCPDelta = False
            Me.ShowStraddle = False
            Me.ShowWorkingOrders = False
            Me.ShowBidOfferPrice = False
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
            ' The settlement columns are switched on as a group, except ShowSettlesLessTheo, which
            ' stays off.
            Me.ShowTheoAtFutSettle = True
            Me.ShowSettlesLessTheoPriceAtFutSettleOverUnder = True
            Me.ShowTheoVolAtFutSettle = True
            Me.ShowSettleVol = True
            Me.ShowSettleVolLessVolAtSettle = True
            Me.ShowSettles = True
            Me.ShowSettlesLessTheo = False
            Me.ShowNetChange = True
            Me.ShowLastTradeVolume = False
            Me.ShowTTV = True
            Me.ShowOI = True
            Me.ShowOINetChg = True
            Me.ShowLastTradePriceOverUnderTheoPrice = False
            Me.ShowLastTradeDiffOverUnderTheoPrice = False
            ' This runs only after every column flag is assigned, so it works from this view's
            ' final flag values.
            Me.CreateSortOrder()
        End Sub

        Public Overrides Function IsDefaultView() As Boolean
            ' Returns True for every instance, whatever ViewName holds.
            Return True
        End Function

        ''' <summary>
        ''' The setter discards any value it is given, so id always follows ViewName, and a rename
        ''' has to go through ViewName.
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
