' Defines the "Theo Only" option-sheet view as a ViewConfig subclass. Its constructor switches on
' only the strike, CPTheo, CPDelta and straddle columns and sets every other column flag to False.
' After the flags are set, the sort order is built from them. The id property and ObjectId both
' return ViewName, so the view is identified as "Theo Only". The attributes register the class
' under the "Views" configurable group and the SheetViews shared-settings category.
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Settings

Namespace OptionSheet.Config
    <Configurable("Views"), SharedSettingsChanged(SharedSettingsChangedCategory.SheetViews)> Public Class ViewConfigTheo
        Inherits ViewConfig
        Public Overrides ReadOnly Property ObjectId As String
            Get
                Return Me.id
            End Get
        End Property

        Public Sub New()
            ' The placeholder passed to the base is overwritten at once by ViewName, which is the
            ' value id and ObjectId report.
            MyBase.New("(view name)")
            Me.ViewName = "Theo Only"
            ' Of the column flags, only this one and CPTheo, CPDelta and Straddle are set to True.
            Me.ShowStrike = True
            Me.ShowSeparator1 = False
            Me.ShowStrikeTwo = False
            Me.ShowInventoryCP = False
            Me.ShowInventoryNet = False
            Me.ShowCPTheo = True
            Me.ShowCPDelta = True
            Me.ShowStraddle = True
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
            ' Called last so that the sort order is built after every flag has its final value for
            ' this view.
            Me.CreateSortOrder()
        End Sub

        Public Overrides Function IsDefaultView() As Boolean
            ' Returns True for every instance, whatever its flags hold.
            Return True
        End Function

        ''' <summary>
        ''' Assigning id has no effect because the setter is empty, so reads always return ViewName.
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
