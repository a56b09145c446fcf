' Defines six fixed portfolio views, each a ViewConfig subclass whose constructor fills the same
' long set of Show flags with its own pattern of True and False. The patterns range from the
' sparse "Simple" view to "All", where every assignment is True. Each class stores its label in
' ViewName, and both id and ObjectId read back through that label, so the name string is also the
' view's identity. The id setter discards its input, so that identity stays fixed whatever assigns
' to id afterward. All six answer True from IsDefaultView and carry the same two attributes, so
' they differ only in the name and flag values their constructors set.
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Settings


Namespace Portfolio.Config.Views

    ''' <summary>
    ''' Tagged exactly as the other five views here, with the "Views" argument and the
    ''' PortfolioViews change category, so the six classes are marked alike and differ only in their
    ''' bodies.
    ''' </summary>
    <Configurable("Views")>
    <SharedSettingsChanged(SharedSettingsChangedCategory.PortfolioViews)>
    Public Class ViewConfigSkew
        Inherits ViewConfig

        ''' <summary>
        ''' The constructor is the whole definition of the "Skew Risk" view. It runs the base
        ''' constructor, sets the name, then assigns each flag in order, so where a flag is assigned
        ''' twice the later statement is the one that stands.
        ''' </summary>
        Public Sub New()
            ' The "(view name)" placeholder handed to the base is followed at once by the ViewName
            ' assignment below, and ViewName is what id and ObjectId return.
            MyBase.New("(view name)")

            ' This literal is the view's identity as well as its label. Because id returns
            ' ViewName, changing this text changes id and ObjectId too.
            ViewName = "Skew Risk"
            ' Among the slide flags this view turns on underlying price, interval change, delta,
            ' vega dollars, the net option counts, the skew-risk set and the change-to-theo P&L
            ' set. It leaves position equity, time and vol variants, the OE and COE flags and
            ' margin off.
            ShowSlideChangeToTheoPLChange = True
            ShowSlidePositionEquity = False
            ShowSlidePositionEquityChange = False
            ShowSlidePositionEquityShock = False
            ShowSlidePositionEquityShockChange = False
            ShowSlidePositionEquitySlideAndShockChange = False
            ShowSlidePEChangeShockImpact = False
            ShowSlidePositionEquityChangeAtExpiration = False
            ShowSlidePositionEquityAtExpiration = False
            ' ShowSlideExpiryDelta is assigned again a few statements down; both assignments in
            ' this view are False, so it ends False.
            ShowSlideExpiryDelta = False
            ShowSlideUnderlyingPrice = True
            ShowSlideIntervalChange = True
            ShowSlideDelta = True
            ShowSlideExpiryDelta = False
            ShowSlideVegaDollars = True
            ShowSlideGamma = False
            ShowSlideThetaDollars = False
            ShowSlideDeltaTime = False
            ShowSlideVegaDollarsTime = False
            ShowSlideCOEV = False
            ShowSlideCOEG = False
            ShowSlideCOET = False
            ShowSlideOEV = False
            ShowSlideOEG = False
            ShowSlideOET = False
            ShowSlideDeltaVol = False
            ShowSlideVegaDollarsVol = False
            ShowSlideDeltaInterestRate = False
            ' The three net option count flags and the three skew-risk flags are all True here,
            ' whereas "Simple" sets all six False.
            ShowSlideNetOptionCountUpsideDownside = True
            ShowSlideNetOptionCountAboveBelowUnderlying = True
            ShowSlideNetOptionCount = True
            ShowSlideSkewRiskCashUpsideDownside = True
            ShowSlideSkewRiskDeltaUpsideDownside = True
            ShowSlideSkewRiskVegaUpsideDownside = True
            ShowSlideChangeToTheoPLPreviousInventoryOnly = True
            ShowSlideChangeToTheoPLTodayTradesOnly = True
            ShowSlideChangeToTheoPL = True
            ShowSlideMaintenanceMargin = False
            ShowSlideMaintenanceMarginVarianceScan = False
            ShowSlideInitialMargin = False
            ShowSlideInitialMarginVarianceScan = False
            ' In the account inventory group, strike inventory, price, vol and every net greek
            ' flag are on, including the vol-based ones. The distance percentage and both
            ' standard-deviation flags are off.
            ShowAcctInvStrikeCallPutInventory = True
            ShowAcctInvPrice = True
            ShowAcctInvStrikeDistancePercentage = False
            ShowAcctInvStrikeStDevDTE = False
            ShowAcctInvStrikeStDev = False
            ShowAcctInvStrikeVol = True
            ShowAcctInvStrikeNetDelta = True
            ShowAcctInvStrikeNetExpiryDelta = True
            ShowAcctInvStrikeNetVegaDollars = True
            ShowAcctInvStrikeNetGamma = True
            ShowAcctInvStrikeNetThetaDollars = True
            ShowAcctInvStrikeNetOEV = True
            ShowAcctInvStrikeNetOEG = True
            ShowAcctInvStrikeNetOET = True
            ShowAcctInvStrikeNetDeltaVol = True
            ShowAcctInvStrikeNetVegaVolDollars = True
            ' Of the four AIVGN flags, only ShowAIVGNTheoPL is True in this view.
            ShowAIVGNPriorDayInvTheoPL = False
            ShowAIVGNTodaysInvTheoPL = False
            ShowAIVGNTheoPL = True
            ShowAIVGNNetEquity = False
            ' Every MA flag except ShowMAEquitySlides is True here.
            ShowMAAccountName = True
            ShowMADayTheoPL = True
            ShowMADelta = True
            ShowMAVega = True
            ShowMAGamma = True
            ShowMATheta = True
            ShowMAWorstCaseShockImpactCash = True
            ShowMARiskNumberPercentageUsed = True
            ShowMAWorstCaseShockImpactLocation = True
            ShowMARiskNumber = True
            ShowMAEquitySlides = False
        End Sub

        ''' <summary>
        ''' Returns True with no condition; the other five views in this namespace do the same.
        ''' </summary>
        Public Overrides Function IsDefaultView() As Boolean

            Return True
        End Function

        ''' <summary>
        ''' ObjectId delegates to id, so for this class it resolves to ViewName, "Skew Risk" after
        ''' construction.
        ''' </summary>
        Public Overrides ReadOnly Property ObjectId As String
            Get
                Return id
            End Get
        End Property

        ''' <summary>
        ''' id is computed from ViewName on each read rather than stored. Since the setter throws
        ''' its value away, assigning "X" to id still leaves it reading "Skew Risk".
        ''' </summary>
        Public Overrides Property id As String
            Get
                Return ViewName
            End Get
            Set(value As String)
                ' ignore
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Carries the same attribute pair as ViewConfigSkew.
    ''' </summary>
    <Configurable("Views")>
    <SharedSettingsChanged(SharedSettingsChangedCategory.PortfolioViews)>
    Public Class ViewConfigSimple
        Inherits ViewConfig
        ''' <summary>
        ''' "Simple" is the sparsest of the six. Among slide flags it keeps only change-to-theo
        ''' P&amp;L change, interval change, delta and vega dollars. Among account inventory flags
        ''' it keeps only price, vol, net delta and net vega dollars.
        ''' </summary>
        Public Sub New()
            MyBase.New("(view name)")

            ' Changing this text also changes id and ObjectId, which both resolve to ViewName.
            ViewName = "Simple"
            ShowSlideChangeToTheoPLChange = True
            ShowSlidePositionEquity = False
            ShowSlidePositionEquityChange = False
            ShowSlidePositionEquityShock = False
            ShowSlidePositionEquityShockChange = False
            ShowSlidePositionEquitySlideAndShockChange = False
            ShowSlidePEChangeShockImpact = False
            ShowSlidePositionEquityAtExpiration = False
            ShowSlidePositionEquityChangeAtExpiration = False
            ' ShowSlideExpiryDelta is assigned here and again below, both times False, so it ends
            ' False.
            ShowSlideExpiryDelta = False
            ' Unlike "Skew Risk", this view turns the underlying price flag off.
            ShowSlideUnderlyingPrice = False
            ShowSlideIntervalChange = True
            ShowSlideDelta = True
            ShowSlideExpiryDelta = False
            ShowSlideVegaDollars = True
            ShowSlideGamma = False
            ShowSlideThetaDollars = False
            ShowSlideDeltaTime = False
            ShowSlideVegaDollarsTime = False
            ShowSlideCOEV = False
            ShowSlideCOEG = False
            ShowSlideCOET = False
            ShowSlideOEV = False
            ShowSlideOEG = False
            ShowSlideOET = False
            ShowSlideDeltaVol = False
            ShowSlideVegaDollarsVol = False
            ShowSlideDeltaInterestRate = False
            ' The net option count, skew-risk and change-to-theo P&L flags that "Skew Risk" turns
            ' on are all False here.
            ShowSlideNetOptionCountUpsideDownside = False
            ShowSlideNetOptionCountAboveBelowUnderlying = False
            ShowSlideNetOptionCount = False
            ShowSlideSkewRiskCashUpsideDownside = False
            ShowSlideSkewRiskDeltaUpsideDownside = False
            ShowSlideSkewRiskVegaUpsideDownside = False
            ShowSlideChangeToTheoPLPreviousInventoryOnly = False
            ShowSlideChangeToTheoPLTodayTradesOnly = False
            ShowSlideChangeToTheoPL = False
            ShowSlideMaintenanceMargin = False
            ShowSlideMaintenanceMarginVarianceScan = False
            ShowSlideInitialMargin = False
            ShowSlideInitialMarginVarianceScan = False
            ShowAcctInvStrikeCallPutInventory = False
            ShowAcctInvPrice = True
            ShowAcctInvStrikeDistancePercentage = False
            ShowAcctInvStrikeStDevDTE = False
            ShowAcctInvStrikeStDev = False
            ShowAcctInvStrikeVol = True
            ShowAcctInvStrikeNetDelta = True
            ShowAcctInvStrikeNetExpiryDelta = False
            ShowAcctInvStrikeNetVegaDollars = True
            ShowAcctInvStrikeNetGamma = False
            ShowAcctInvStrikeNetThetaDollars = False
            ShowAcctInvStrikeNetOEV = False
            ShowAcctInvStrikeNetOEG = False
            ShowAcctInvStrikeNetOET = False
            ShowAcctInvStrikeNetDeltaVol = False
            ShowAcctInvStrikeNetVegaVolDollars = False
            ShowAIVGNPriorDayInvTheoPL = False
            ShowAIVGNTodaysInvTheoPL = False
            ShowAIVGNTheoPL = False
            ShowAIVGNNetEquity = False
            ' ShowMAAccountName is False only in this view among the six; the remaining MA flags
            ' match "Skew Risk".
            ShowMAAccountName = False
            ShowMADayTheoPL = True
            ShowMADelta = True
            ShowMAVega = True
            ShowMAGamma = True
            ShowMATheta = True
            ShowMAWorstCaseShockImpactCash = True
            ShowMARiskNumberPercentageUsed = True
            ShowMAWorstCaseShockImpactLocation = True
            ShowMARiskNumber = True
            ShowMAEquitySlides = False
        End Sub

        ''' <summary>
        ''' Unconditionally True, like every view in this namespace.
        ''' </summary>
        Public Overrides Function IsDefaultView() As Boolean

            Return True
        End Function

        ''' <summary>
        ''' Resolves through id to ViewName, so it reads "Simple".
        ''' </summary>
        Public Overrides ReadOnly Property ObjectId As String
            Get
                Return id
            End Get
        End Property

        ''' <summary>
        ''' The getter reads ViewName live and the setter ignores its input, so id cannot be set
        ''' apart from the name.
        ''' </summary>
        Public Overrides Property id As String
            Get
                Return ViewName
            End Get
            Set(value As String)
                ' ignore
            End Set
        End Property
    End Class

    <Configurable("Views")>
    <SharedSettingsChanged(SharedSettingsChangedCategory.PortfolioViews)>
    Public Class ViewConfigBasic
        Inherits ViewConfig
        ''' <summary>
        ''' "Basic" sits between "Simple" and "Skew Risk". It adds gamma, theta dollars and the cash
        ''' skew-risk flag to the slide set, and turns on most account inventory net greeks.
        ''' </summary>
        Public Sub New()
            MyBase.New("(view name)")

            ' Serves as both label and identity, since id returns ViewName.
            ViewName = "Basic"
            ShowSlideChangeToTheoPLChange = True
            ShowSlidePositionEquity = False
            ShowSlidePositionEquityChange = False
            ShowSlidePositionEquityShock = False
            ShowSlidePositionEquityShockChange = False
            ShowSlidePositionEquitySlideAndShockChange = False
            ShowSlidePEChangeShockImpact = False
            ShowSlidePositionEquityChangeAtExpiration = False
            ShowSlidePositionEquityAtExpiration = False
            ' ShowSlideExpiryDelta is set True here and False again a few statements later.
            ' Constructor statements run in order, so the view ends with it False.
            ShowSlideExpiryDelta = True
            ShowSlideUnderlyingPrice = True
            ShowSlideIntervalChange = True
            ShowSlideDelta = True
            ShowSlideExpiryDelta = False
            ShowSlideVegaDollars = True
            ' Gamma and theta dollars are on here, unlike in "Skew Risk" and "Simple".
            ShowSlideGamma = True
            ShowSlideThetaDollars = True
            ShowSlideDeltaTime = False
            ShowSlideVegaDollarsTime = False
            ShowSlideCOEV = False
            ShowSlideCOEG = False
            ShowSlideCOET = False
            ShowSlideOEV = False
            ShowSlideOEG = False
            ShowSlideOET = False
            ShowSlideDeltaVol = False
            ShowSlideVegaDollarsVol = False
            ShowSlideDeltaInterestRate = False
            ShowSlideNetOptionCountUpsideDownside = False
            ShowSlideNetOptionCountAboveBelowUnderlying = False
            ShowSlideNetOptionCount = False
            ' Only the cash skew-risk flag of the three is on; the delta and vega skew-risk flags
            ' stay off.
            ShowSlideSkewRiskCashUpsideDownside = True
            ShowSlideSkewRiskDeltaUpsideDownside = False
            ShowSlideSkewRiskVegaUpsideDownside = False
            ShowSlideChangeToTheoPLPreviousInventoryOnly = False
            ShowSlideChangeToTheoPLTodayTradesOnly = False
            ShowSlideChangeToTheoPL = True
            ShowSlideMaintenanceMargin = False
            ShowSlideMaintenanceMarginVarianceScan = False
            ShowSlideInitialMargin = False
            ShowSlideInitialMarginVarianceScan = False
            ShowAcctInvStrikeCallPutInventory = True
            ShowAcctInvPrice = True
            ShowAcctInvStrikeDistancePercentage = False
            ShowAcctInvStrikeStDevDTE = False
            ShowAcctInvStrikeStDev = False
            ShowAcctInvStrikeVol = True
            ShowAcctInvStrikeNetDelta = True
            ShowAcctInvStrikeNetExpiryDelta = True
            ShowAcctInvStrikeNetVegaDollars = True
            ShowAcctInvStrikeNetGamma = True
            ShowAcctInvStrikeNetThetaDollars = True
            ShowAcctInvStrikeNetOEV = True
            ShowAcctInvStrikeNetOEG = True
            ShowAcctInvStrikeNetOET = True
            ' The two vol-based net flags are off here, although "Skew Risk" turns them on.
            ShowAcctInvStrikeNetDeltaVol = False
            ShowAcctInvStrikeNetVegaVolDollars = False
            ShowAIVGNPriorDayInvTheoPL = False
            ShowAIVGNTodaysInvTheoPL = False
            ShowAIVGNTheoPL = True
            ' ShowAIVGNNetEquity is True here alongside theo P&L, while prior-day and today's
            ' inventory theo P&L stay off.
            ShowAIVGNNetEquity = True
            ShowMAAccountName = True
            ShowMADayTheoPL = True
            ShowMADelta = True
            ShowMAVega = True
            ShowMAGamma = True
            ShowMATheta = True
            ShowMAWorstCaseShockImpactCash = True
            ShowMARiskNumberPercentageUsed = True
            ShowMAWorstCaseShockImpactLocation = True
            ' ShowMARiskNumber is False only in this view of the six, even though the risk-number
            ' percentage flag above is True.
            ShowMARiskNumber = False
            ShowMAEquitySlides = False
        End Sub

        ''' <summary>
        ''' Returns True unconditionally.
        ''' </summary>
        Public Overrides Function IsDefaultView() As Boolean

            Return True
        End Function

        ''' <summary>
        ''' Reads through id, so it yields "Basic".
        ''' </summary>
        Public Overrides ReadOnly Property ObjectId As String
            Get
                Return id
            End Get
        End Property

        ''' <summary>
        ''' Computed from ViewName on each read; values assigned to id are discarded.
        ''' </summary>
        Public Overrides Property id As String
            Get
                Return ViewName
            End Get
            Set(value As String)
                ' ignore
            End Set
        End Property
    End Class

    <Configurable("Views")>
    <SharedSettingsChanged(SharedSettingsChangedCategory.PortfolioViews)>
    Public Class ViewConfigPositionEquity
        Inherits ViewConfig
        ''' <summary>
        ''' This view turns on the whole position-equity group, the margin flags and all four AIVGN
        ''' flags. It turns off most greek flags, both on the slide and in the account inventory.
        ''' </summary>
        Public Sub New()
            MyBase.New("(view name)")

            ' The comma and ampersand are part of the identity string, so anything that looks a
            ' view up by id or ObjectId must match this exact text.
            ViewName = "Margin, P&L, PE, Impact"
            ShowSlideChangeToTheoPLChange = True
            ' The position-equity flags, including the shock, expiration and shock-impact
            ' variants, are all True only here and in "All".
            ShowSlidePositionEquity = True
            ShowSlidePositionEquityChange = True
            ShowSlidePositionEquityShock = True
            ShowSlidePositionEquityShockChange = True
            ShowSlidePositionEquitySlideAndShockChange = True
            ShowSlidePEChangeShockImpact = True
            ShowSlidePositionEquityChangeAtExpiration = True
            ShowSlidePositionEquityAtExpiration = True
            ' ShowSlideExpiryDelta is set True here and False again below, so the view ends with
            ' it False.
            ShowSlideExpiryDelta = True
            ShowSlideUnderlyingPrice = True
            ShowSlideIntervalChange = True
            ' ShowSlideDelta is False only in this view of the six.
            ShowSlideDelta = False
            ShowSlideExpiryDelta = False
            ShowSlideVegaDollars = False
            ShowSlideGamma = False
            ShowSlideThetaDollars = False
            ShowSlideDeltaTime = False
            ShowSlideVegaDollarsTime = False
            ShowSlideCOEV = False
            ShowSlideCOEG = False
            ShowSlideCOET = False
            ShowSlideOEV = False
            ShowSlideOEG = False
            ShowSlideOET = False
            ShowSlideDeltaVol = False
            ShowSlideVegaDollarsVol = False
            ShowSlideDeltaInterestRate = False
            ShowSlideNetOptionCountUpsideDownside = False
            ShowSlideNetOptionCountAboveBelowUnderlying = False
            ShowSlideNetOptionCount = False
            ShowSlideSkewRiskCashUpsideDownside = False
            ShowSlideSkewRiskDeltaUpsideDownside = False
            ShowSlideSkewRiskVegaUpsideDownside = False
            ShowSlideChangeToTheoPLPreviousInventoryOnly = True
            ShowSlideChangeToTheoPLTodayTradesOnly = True
            ShowSlideChangeToTheoPL = True
            ' The maintenance and initial margin flags, with their variance-scan variants, are on
            ' here, as in "Advanced" and "All".
            ShowSlideMaintenanceMargin = True
            ShowSlideMaintenanceMarginVarianceScan = True
            ShowSlideInitialMargin = True
            ShowSlideInitialMarginVarianceScan = True
            ShowAcctInvStrikeCallPutInventory = True
            ' ShowAcctInvPrice is False only in this view, while the strike distance percentage
            ' flag is turned on.
            ShowAcctInvPrice = False
            ShowAcctInvStrikeDistancePercentage = True
            ShowAcctInvStrikeStDevDTE = False
            ShowAcctInvStrikeStDev = False
            ShowAcctInvStrikeVol = False
            ShowAcctInvStrikeNetDelta = False
            ShowAcctInvStrikeNetExpiryDelta = False
            ShowAcctInvStrikeNetVegaDollars = False
            ShowAcctInvStrikeNetGamma = False
            ShowAcctInvStrikeNetThetaDollars = False
            ShowAcctInvStrikeNetOEV = False
            ShowAcctInvStrikeNetOEG = False
            ShowAcctInvStrikeNetOET = False
            ShowAcctInvStrikeNetDeltaVol = False
            ShowAcctInvStrikeNetVegaVolDollars = False
            ' All four AIVGN flags are True here, as in "Advanced" and "All".
            ShowAIVGNPriorDayInvTheoPL = True
            ShowAIVGNTodaysInvTheoPL = True
            ShowAIVGNTheoPL = True
            ShowAIVGNNetEquity = True
            ShowMAAccountName = True
            ShowMADayTheoPL = True
            ShowMADelta = True
            ShowMAVega = True
            ShowMAGamma = True
            ShowMATheta = True
            ShowMAWorstCaseShockImpactCash = True
            ShowMARiskNumberPercentageUsed = True
            ShowMAWorstCaseShockImpactLocation = True
            ShowMARiskNumber = True
            ' ShowMAEquitySlides is True only here and in "All".
            ShowMAEquitySlides = True
        End Sub

        ''' <summary>
        ''' Unconditionally True.
        ''' </summary>
        Public Overrides Function IsDefaultView() As Boolean

            Return True
        End Function

        ''' <summary>
        ''' Yields the view name through id.
        ''' </summary>
        Public Overrides ReadOnly Property ObjectId As String
            Get
                Return id
            End Get
        End Property

        ''' <summary>
        ''' Returns ViewName each time; the setter drops any incoming value, so the identity stays
        ''' "Margin, P&amp;L, PE, Impact".
        ''' </summary>
        Public Overrides Property id As String
            Get
                Return ViewName
            End Get
            Set(value As String)
                ' ignore
            End Set
        End Property
    End Class

    <Configurable("Views")>
    <SharedSettingsChanged(SharedSettingsChangedCategory.PortfolioViews)>
    Public Class ViewConfigAdvanced
        Inherits ViewConfig
        ''' <summary>
        ''' "Advanced" turns on most greek, OE, skew-risk, margin and account inventory flags, but
        ''' leaves the position-equity group and the COE flags off.
        ''' </summary>
        Public Sub New()
            MyBase.New("(view name)")

            ' Because id returns ViewName, this text is the view's identity.
            ViewName = "Advanced"
            ShowSlideChangeToTheoPLChange = True
            ShowSlidePositionEquity = False
            ShowSlidePositionEquityChange = False
            ShowSlidePositionEquityShock = False
            ShowSlidePositionEquityShockChange = False
            ShowSlidePositionEquitySlideAndShockChange = False
            ShowSlidePositionEquityChangeAtExpiration = False
            ShowSlidePositionEquityAtExpiration = False
            ' ShowSlideExpiryDelta starts False here and is set True a few statements later, so it
            ' ends True. Only this view and "All" end with it True.
            ShowSlideExpiryDelta = False
            ShowSlideUnderlyingPrice = True
            ShowSlideIntervalChange = True
            ShowSlideDelta = True
            ShowSlideExpiryDelta = True
            ShowSlideVegaDollars = True
            ShowSlideGamma = True
            ShowSlideThetaDollars = True
            ' Delta over time, the three OE flags and delta-vol are on, while the three COE flags
            ' stay off.
            ShowSlideDeltaTime = True
            ShowSlideVegaDollarsTime = False
            ShowSlideCOEV = False
            ShowSlideCOEG = False
            ShowSlideCOET = False
            ShowSlideOEV = True
            ShowSlideOEG = True
            ShowSlideOET = True
            ShowSlideDeltaVol = True
            ShowSlideVegaDollarsVol = False
            ShowSlideDeltaInterestRate = False
            ShowSlideNetOptionCountUpsideDownside = True
            ShowSlideNetOptionCountAboveBelowUnderlying = True
            ShowSlideNetOptionCount = True
            ShowSlideSkewRiskCashUpsideDownside = True
            ShowSlideSkewRiskDeltaUpsideDownside = True
            ShowSlideSkewRiskVegaUpsideDownside = True
            ShowSlideChangeToTheoPLPreviousInventoryOnly = True
            ShowSlideChangeToTheoPLTodayTradesOnly = True
            ShowSlideChangeToTheoPL = True
            ShowSlideMaintenanceMargin = True
            ShowSlideMaintenanceMarginVarianceScan = True
            ShowSlideInitialMargin = True
            ShowSlideInitialMarginVarianceScan = True
            ShowAcctInvStrikeCallPutInventory = True
            ShowAcctInvPrice = True
            ShowAcctInvStrikeDistancePercentage = True
            ' Both standard-deviation flags are True only here and in "All".
            ShowAcctInvStrikeStDevDTE = True
            ShowAcctInvStrikeStDev = True
            ShowAcctInvStrikeVol = True
            ShowAcctInvStrikeNetDelta = True
            ShowAcctInvStrikeNetExpiryDelta = True
            ShowAcctInvStrikeNetVegaDollars = True
            ShowAcctInvStrikeNetGamma = True
            ShowAcctInvStrikeNetThetaDollars = True
            ShowAcctInvStrikeNetOEV = True
            ShowAcctInvStrikeNetOEG = True
            ShowAcctInvStrikeNetOET = True
            ' The vol-based net flags stay off here, as in "Basic".
            ShowAcctInvStrikeNetDeltaVol = False
            ShowAcctInvStrikeNetVegaVolDollars = False
            ShowAIVGNPriorDayInvTheoPL = True
            ShowAIVGNTodaysInvTheoPL = True
            ShowAIVGNTheoPL = True
            ShowAIVGNNetEquity = True
            ShowMAAccountName = True
            ShowMADayTheoPL = True
            ShowMADelta = True
            ShowMAVega = True
            ShowMAGamma = True
            ShowMATheta = True
            ShowMAWorstCaseShockImpactCash = True
            ShowMARiskNumberPercentageUsed = True
            ShowMAWorstCaseShockImpactLocation = True
            ShowMARiskNumber = True
            ' Unlike "Margin, P&L, PE, Impact", this view leaves the equity slides flag off.
            ShowMAEquitySlides = False
        End Sub

        ''' <summary>
        ''' Returns True with no condition.
        ''' </summary>
        Public Overrides Function IsDefaultView() As Boolean

            Return True
        End Function

        ''' <summary>
        ''' Resolves through id to "Advanced".
        ''' </summary>
        Public Overrides ReadOnly Property ObjectId As String
            Get
                Return id
            End Get
        End Property

        ''' <summary>
        ''' Reads ViewName each time and ignores assignments.
        ''' </summary>
        Public Overrides Property id As String
            Get
                Return ViewName
            End Get
            Set(value As String)
                ' ignore
            End Set
        End Property
    End Class

    <Configurable("Views")>
    <SharedSettingsChanged(SharedSettingsChangedCategory.PortfolioViews)>
    Public Class ViewConfigAll
        Inherits ViewConfig
        ''' <summary>
        ''' Every flag assignment in this constructor is True, so "All" is the superset of the other
        ''' five views' settings.
        ''' </summary>
        Public Sub New()
            MyBase.New("(view name)")

            ' Also the value id and ObjectId return.
            ViewName = "All"
            ShowSlideChangeToTheoPLChange = True
            ShowSlidePositionEquity = True
            ShowSlidePositionEquityChange = True
            ShowSlidePositionEquityShock = True
            ShowSlidePositionEquityShockChange = True
            ShowSlidePositionEquitySlideAndShockChange = True
            ShowSlidePEChangeShockImpact = True
            ShowSlidePositionEquityChangeAtExpiration = True
            ShowSlidePositionEquityAtExpiration = True
            ' ShowSlideExpiryDelta is assigned True twice, so the repeat does not change the
            ' result here.
            ShowSlideExpiryDelta = True
            ShowSlideUnderlyingPrice = True
            ShowSlideIntervalChange = True
            ShowSlideDelta = True
            ShowSlideExpiryDelta = True
            ShowSlideVegaDollars = True
            ShowSlideGamma = True
            ShowSlideThetaDollars = True
            ShowSlideDeltaTime = True
            ShowSlideVegaDollarsTime = True
            ' The three COE flags are True only in this view.
            ShowSlideCOEV = True
            ShowSlideCOEG = True
            ShowSlideCOET = True
            ShowSlideOEV = True
            ShowSlideOEG = True
            ShowSlideOET = True
            ShowSlideDeltaVol = True
            ' Vega dollars over vol and delta against interest rate are True only in this view.
            ShowSlideVegaDollarsVol = True
            ShowSlideDeltaInterestRate = True
            ShowSlideNetOptionCountUpsideDownside = True
            ShowSlideNetOptionCountAboveBelowUnderlying = True
            ShowSlideNetOptionCount = True
            ShowSlideSkewRiskCashUpsideDownside = True
            ShowSlideSkewRiskDeltaUpsideDownside = True
            ShowSlideSkewRiskVegaUpsideDownside = True
            ShowSlideChangeToTheoPLPreviousInventoryOnly = True
            ShowSlideChangeToTheoPLTodayTradesOnly = True
            ShowSlideChangeToTheoPL = True
            ShowSlideMaintenanceMargin = True
            ShowSlideMaintenanceMarginVarianceScan = True
            ShowSlideInitialMargin = True
            ShowSlideInitialMarginVarianceScan = True
            ShowAcctInvStrikeCallPutInventory = True
            ShowAcctInvPrice = True
            ShowAcctInvStrikeDistancePercentage = True
            ShowAcctInvStrikeStDevDTE = True
            ShowAcctInvStrikeStDev = True
            ShowAcctInvStrikeVol = True
            ShowAcctInvStrikeNetDelta = True
            ShowAcctInvStrikeNetExpiryDelta = True
            ShowAcctInvStrikeNetVegaDollars = True
            ShowAcctInvStrikeNetGamma = True
            ShowAcctInvStrikeNetThetaDollars = True
            ShowAcctInvStrikeNetOEV = True
            ShowAcctInvStrikeNetOEG = True
            ShowAcctInvStrikeNetOET = True
            ' The vol-based net flags are on here, as in "Skew Risk".
            ShowAcctInvStrikeNetDeltaVol = True
            ShowAcctInvStrikeNetVegaVolDollars = True
            ShowAIVGNPriorDayInvTheoPL = True
            ShowAIVGNTodaysInvTheoPL = True
            ShowAIVGNTheoPL = True
            ShowAIVGNNetEquity = True
            ShowMAAccountName = True
            ShowMADayTheoPL = True
            ShowMADelta = True
            ShowMAVega = True
            ShowMAGamma = True
            ShowMATheta = True
            ShowMAWorstCaseShockImpactCash = True
            ShowMARiskNumberPercentageUsed = True
            ShowMAWorstCaseShockImpactLocation = True
            ShowMARiskNumber = True
            ShowMAEquitySlides = True
        End Sub

        ''' <summary>
        ''' Unconditionally True, matching the other five views.
        ''' </summary>
        Public Overrides Function IsDefaultView() As Boolean

            Return True
        End Function

        ''' <summary>
        ''' Delegates to id, giving "All".
        ''' </summary>
        Public Overrides ReadOnly Property ObjectId As String
            Get
                Return id
            End Get
        End Property

        ''' <summary>
        ''' id mirrors ViewName and discards assigned values, so this view's identity stays "All".
        ''' </summary>
        Public Overrides Property id As String
            Get
                Return ViewName
            End Get
            Set(value As String)
                ' ignore
            End Set
        End Property
    End Class
End Namespace
