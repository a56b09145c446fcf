Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Settings

Namespace Portfolio.Config
    ''' <summary>
    ''' One portfolio-analyzer layout: which slide and account-inventory columns show. The presets
    ''' in Views/ViewConfigs.vb set the flags.
    ''' </summary>
    <Configurable("Views"), SharedSettingsChanged(SharedSettingsChangedCategory.PortfolioViews)>
    Public Class ViewConfig
        Inherits ViewConfigBase

        ''' <summary>
        ''' Passes only the view name; how the id is set then is left to ViewConfigBase.
        ''' </summary>
        Public Sub New(viewname As String)
            MyBase.New(viewname)
        End Sub

        ''' <summary>
        ''' Passes an id along with the view name to ViewConfigBase.
        ''' </summary>
        Public Sub New(id As String, viewname As String)
            MyBase.New(id, viewname)
        End Sub

        ''' <summary>
        ''' The same fixed category for every view, whatever its name.
        ''' </summary>
        Public Overrides ReadOnly Property Category As String
            Get
                Return "Options.Portfolio Analyzer.Views"
            End Get
        End Property

        ''' <summary>
        ''' Like every flag here it defaults to True, so a new view shows every column until one is
        ''' switched off; IsConfigEnabled maps the PLChange row to this flag.
        ''' </summary>
        <PropertyConfig("Slide Change To Theo PL Change", "Shows the Slide Change To Theo PL Change column.")>
        Public Property ShowSlideChangeToTheoPLChange As Boolean = True

        ''' <summary>
        ''' IsConfigEnabled maps the PositionEquity row here.
        ''' </summary>
        <PropertyConfig("Slide Position Equity", "Shows the Slide Position Equity column.")>
        Public Property ShowSlidePositionEquity As Boolean = True

        ''' <summary>
        ''' IsConfigEnabled maps the PositionEquityChange row here.
        ''' </summary>
        <PropertyConfig("Slide Position Equity Change", "Shows the Slide Position Equity Change column.")>
        Public Property ShowSlidePositionEquityChange As Boolean = True

        ''' <summary>
        ''' One flag covers both the PositionEquityShockUp and PositionEquityShockDown rows.
        ''' </summary>
        <PropertyConfig("Slide Position Equity Shock", "Shows the Slide Position Equity Shock column.")>
        Public Property ShowSlidePositionEquityShock As Boolean = True

        ''' <summary>
        ''' One flag covers both the up and down shock change rows.
        ''' </summary>
        <PropertyConfig("Slide Position Equity Shock Change", "Shows the Slide Position Equity Shock Change column.")>
        Public Property ShowSlidePositionEquityShockChange As Boolean = True

        ''' <summary>
        ''' One flag covers both the up and down slide-and-shock change rows.
        ''' </summary>
        <PropertyConfig("Slide Position Equity Slide And Shock Change", "Shows the Slide Position Equity Slide And Shock Change column.")>
        Public Property ShowSlidePositionEquitySlideAndShockChange As Boolean = True

        ''' <summary>
        ''' One flag covers all four PEChangeShockImpact rows, underlying up or down crossed with
        ''' vol up or down.
        ''' </summary>
        <PropertyConfig("Slide PE Change Shock Impact", "Shows the Slide PE Change Shock Impact column.")>
        Public Property ShowSlidePEChangeShockImpact As Boolean = True

        ''' <summary>
        ''' IsConfigEnabled maps the PositionEquityChangeAtExpiration row here.
        ''' </summary>
        <PropertyConfig("Slide Position Equity Change At Expiration", "Shows the Slide Position Equity Change At Expiration column.")>
        Public Property ShowSlidePositionEquityChangeAtExpiration As Boolean = True

        ''' <summary>
        ''' IsConfigEnabled maps the PositionEquityAtExpiration row here.
        ''' </summary>
        <PropertyConfig("Slide Position Equity At Expiration", "Shows the Slide Position Equity At Expiration column.")>
        Public Property ShowSlidePositionEquityAtExpiration As Boolean = True

        ''' <summary>
        ''' IsConfigEnabled maps the ExpiryDelta row here.
        ''' </summary>
        <PropertyConfig("Slide Expiry Delta", "Shows the Slide Expiry Delta column.")>
        Public Property ShowSlideExpiryDelta As Boolean = True

        ''' <summary>
        ''' The row is named just Price, not UnderlyingPrice.
        ''' </summary>
        <PropertyConfig("Slide Underlying Price", "Shows the Slide Underlying Price column.")>
        Public Property ShowSlideUnderlyingPrice As Boolean = True

        ''' <summary>
        ''' IsConfigEnabled maps the IntervalChange row here.
        ''' </summary>
        <PropertyConfig("Slide Interval Change", "Shows the Slide Interval Change column.")>
        Public Property ShowSlideIntervalChange As Boolean = True

        ''' <summary>
        ''' IsConfigEnabled maps the Delta row here.
        ''' </summary>
        <PropertyConfig("Slide Delta", "Shows the Slide Delta column.")>
        Public Property ShowSlideDelta As Boolean = True

        ''' <summary>
        ''' The row is named just Vega, without Dollars.
        ''' </summary>
        <PropertyConfig("Slide Vega Dollars", "Shows the Slide Vega Dollars column.")>
        Public Property ShowSlideVegaDollars As Boolean = True

        ''' <summary>
        ''' IsConfigEnabled maps the Gamma row here.
        ''' </summary>
        <PropertyConfig("Slide Gamma", "Shows the Slide Gamma column.")>
        Public Property ShowSlideGamma As Boolean = True

        ''' <summary>
        ''' The row is named just Theta, without Dollars.
        ''' </summary>
        <PropertyConfig("Slide Theta Dollars", "Shows the Slide Theta Dollars column.")>
        Public Property ShowSlideThetaDollars As Boolean = True

        ''' <summary>
        ''' IsConfigEnabled maps the DeltaTime row here.
        ''' </summary>
        <PropertyConfig("Slide Delta Time", "Shows the Slide Delta Time column.")>
        Public Property ShowSlideDeltaTime As Boolean = True

        ''' <summary>
        ''' The row is named VegaTime, without Dollars.
        ''' </summary>
        <PropertyConfig("Slide Vega Dollars Time", "Shows the Slide Vega Dollars Time column.")>
        Public Property ShowSlideVegaDollarsTime As Boolean = True

        ''' <summary>
        ''' IsConfigEnabled maps the COEV row here; COEG and COET below follow the same pattern.
        ''' </summary>
        <PropertyConfig("Slide COEV", "Shows the Slide COEV column.")>
        Public Property ShowSlideCOEV As Boolean = True

        <PropertyConfig("Slide COEG", "Shows the Slide COEG column.")>
        Public Property ShowSlideCOEG As Boolean = True

        <PropertyConfig("Slide COET", "Shows the Slide COET column.")>
        Public Property ShowSlideCOET As Boolean = True

        ''' <summary>
        ''' IsConfigEnabled maps the OEV row here; OEG and OET below follow the same pattern.
        ''' </summary>
        <PropertyConfig("Slide OEV", "Shows the Slide OEV column.")>
        Public Property ShowSlideOEV As Boolean = True

        <PropertyConfig("Slide OEG", "Shows the Slide OEG column.")>
        Public Property ShowSlideOEG As Boolean = True

        <PropertyConfig("Slide OET", "Shows the Slide OET column.")>
        Public Property ShowSlideOET As Boolean = True

        ''' <summary>
        ''' IsConfigEnabled maps the DeltaVol row here.
        ''' </summary>
        <PropertyConfig("Slide Delta Vol", "Shows the Slide Delta Vol column.")>
        Public Property ShowSlideDeltaVol As Boolean = True

        ''' <summary>
        ''' The row is named VegaVol, without Dollars.
        ''' </summary>
        <PropertyConfig("Slide Vega Dollars Vol", "Shows the Slide Vega Dollars Vol column.")>
        Public Property ShowSlideVegaDollarsVol As Boolean = True

        ''' <summary>
        ''' IsConfigEnabled maps the DeltaInterestRate row here.
        ''' </summary>
        <PropertyConfig("Slide Delta Interest Rate", "Shows the Slide Delta Interest Rate column.")>
        Public Property ShowSlideDeltaInterestRate As Boolean = True

        ''' <summary>
        ''' One flag covers both the NetOptionCountUpside and NetOptionCountDownside rows.
        ''' </summary>
        <PropertyConfig("Slide Net Option Count Upside Downside", "Shows the Slide Net Option Count Upside Downside column.")>
        Public Property ShowSlideNetOptionCountUpsideDownside As Boolean = True

        ''' <summary>
        ''' One flag covers both the NetOptionCountAboveUnderlying and NetOptionCountBelowUnderlying
        ''' rows.
        ''' </summary>
        <PropertyConfig("Slide Net Option Count Above Below Underlying", "Shows the Slide Net Option Count Above Below Underlying column.")>
        Public Property ShowSlideNetOptionCountAboveBelowUnderlying As Boolean = True

        ''' <summary>
        ''' IsConfigEnabled maps the plain NetOptionCount row here, apart from its split rows.
        ''' </summary>
        <PropertyConfig("Slide Net Option Count", "Shows the Slide Net Option Count column.")>
        Public Property ShowSlideNetOptionCount As Boolean = True

        ''' <summary>
        ''' One flag covers both the upside and downside SkewRiskCash rows.
        ''' </summary>
        <PropertyConfig("Slide Skew Risk Cash Upside Downside", "Shows the Slide Skew Risk Cash Upside Downside column.")>
        Public Property ShowSlideSkewRiskCashUpsideDownside As Boolean = True

        ''' <summary>
        ''' One flag covers both the upside and downside SkewRiskDelta rows.
        ''' </summary>
        <PropertyConfig("Slide Skew Risk Delta Upside Downside", "Shows the Slide Skew Risk Delta Upside Downside column.")>
        Public Property ShowSlideSkewRiskDeltaUpsideDownside As Boolean = True

        ''' <summary>
        ''' One flag covers both the upside and downside SkewRiskVega rows.
        ''' </summary>
        <PropertyConfig("Slide Skew Risk Vega Upside Downside", "Shows the Slide Skew Risk Vega Upside Downside column.")>
        Public Property ShowSlideSkewRiskVegaUpsideDownside As Boolean = True

        ''' <summary>
        ''' The row for this flag is named PriorDayInvTheoPL.
        ''' </summary>
        <PropertyConfig("Slide Change To Theo PL Previous Inventory Only", "Shows the Slide Change To Theo PL Previous Inventory Only column.")>
        Public Property ShowSlideChangeToTheoPLPreviousInventoryOnly As Boolean = True

        ''' <summary>
        ''' The row for this flag is named TodaysInvTheoPL.
        ''' </summary>
        <PropertyConfig("Slide Change To Theo PL Today Trades Only", "Shows the Slide Change To Theo PL Today Trades Only column.")>
        Public Property ShowSlideChangeToTheoPLTodayTradesOnly As Boolean = True

        ''' <summary>
        ''' The row for this flag is named TheoPL.
        ''' </summary>
        <PropertyConfig("Slide Change To Theo PL", "Shows the Slide Change To Theo PL column.")>
        Public Property ShowSlideChangeToTheoPL As Boolean = True

        ''' <summary>
        ''' IsConfigEnabled maps the MaintenanceMargin row here.
        ''' </summary>
        <PropertyConfig("Slide Maintenance Margin", "Shows the Slide Maintenance Margin column.")>
        Public Property ShowSlideMaintenanceMargin As Boolean = True

        ''' <summary>
        ''' One flag covers both the MaintenanceMarginUVS and MaintenanceMarginLVS rows.
        ''' </summary>
        <PropertyConfig("Slide Maintenance Margin Variance Scan", "Shows the Slide Maintenance Margin Variance Scan column.")>
        Public Property ShowSlideMaintenanceMarginVarianceScan As Boolean = True

        ''' <summary>
        ''' IsConfigEnabled maps the InitialMargin row here.
        ''' </summary>
        <PropertyConfig("Slide Initial Margin", "Shows the Slide Initial Margin column.")>
        Public Property ShowSlideInitialMargin As Boolean = True

        ''' <summary>
        ''' One flag covers both the InitialMarginUVS and InitialMarginLVS rows.
        ''' </summary>
        <PropertyConfig("Slide Initial Margin Variance Scan", "Shows the Slide Initial Margin Variance Scan column.")>
        Public Property ShowSlideInitialMarginVarianceScan As Boolean = True

        ''' <summary>
        ''' From here on the flags are for account-inventory columns; IsConfigEnabled reads none of
        ''' the AcctInv, AIVGN or MA flags.
        ''' </summary>
        <PropertyConfig("Acct Inv Strike Call Put Inventory", "Shows the Acct Inv Strike Call Put Inventory column.")>
        Public Property ShowAcctInvStrikeCallPutInventory As Boolean = True

        <PropertyConfig("Acct Inv Price", "Shows the Acct Inv Price column.")>
        Public Property ShowAcctInvPrice As Boolean = True

        <PropertyConfig("Acct Inv Strike Distance Percentage", "Shows the Acct Inv Strike Distance Percentage column.")>
        Public Property ShowAcctInvStrikeDistancePercentage As Boolean = True

        <PropertyConfig("Acct Inv Strike St Dev DTE", "Shows the Acct Inv Strike St Dev DTE column.")>
        Public Property ShowAcctInvStrikeStDevDTE As Boolean = True

        <PropertyConfig("Acct Inv Strike St Dev", "Shows the Acct Inv Strike St Dev column.")>
        Public Property ShowAcctInvStrikeStDev As Boolean = True

        <PropertyConfig("Acct Inv Strike Vol", "Shows the Acct Inv Strike Vol column.")>
        Public Property ShowAcctInvStrikeVol As Boolean = True

        <PropertyConfig("Acct Inv Strike Net Delta", "Shows the Acct Inv Strike Net Delta column.")>
        Public Property ShowAcctInvStrikeNetDelta As Boolean = True

        <PropertyConfig("Acct Inv Strike Net Expiry Delta", "Shows the Acct Inv Strike Net Expiry Delta column.")>
        Public Property ShowAcctInvStrikeNetExpiryDelta As Boolean = True

        <PropertyConfig("Acct Inv Strike Net Vega Dollars", "Shows the Acct Inv Strike Net Vega Dollars column.")>
        Public Property ShowAcctInvStrikeNetVegaDollars As Boolean = True

        <PropertyConfig("Acct Inv Strike Net Gamma", "Shows the Acct Inv Strike Net Gamma column.")>
        Public Property ShowAcctInvStrikeNetGamma As Boolean = True

        <PropertyConfig("Acct Inv Strike Net Theta Dollars", "Shows the Acct Inv Strike Net Theta Dollars column.")>
        Public Property ShowAcctInvStrikeNetThetaDollars As Boolean = True

        <PropertyConfig("Acct Inv Strike Net OEV", "Shows the Acct Inv Strike Net OEV column.")>
        Public Property ShowAcctInvStrikeNetOEV As Boolean = True

        <PropertyConfig("Acct Inv Strike Net OEG", "Shows the Acct Inv Strike Net OEG column.")>
        Public Property ShowAcctInvStrikeNetOEG As Boolean = True

        <PropertyConfig("Acct Inv Strike Net OET", "Shows the Acct Inv Strike Net OET column.")>
        Public Property ShowAcctInvStrikeNetOET As Boolean = True

        <PropertyConfig("Acct Inv Strike Net Delta Vol", "Shows the Acct Inv Strike Net Delta Vol column.")>
        Public Property ShowAcctInvStrikeNetDeltaVol As Boolean = True

        <PropertyConfig("Acct Inv Strike Net Vega Vol Dollars", "Shows the Acct Inv Strike Net Vega Vol Dollars column.")>
        Public Property ShowAcctInvStrikeNetVegaVolDollars As Boolean = True

        ''' <summary>
        ''' The AIVGN flags follow the same True default and are not reached through
        ''' IsConfigEnabled.
        ''' </summary>
        <PropertyConfig("AIVGN Prior Day Inv Theo PL", "Shows the AIVGN Prior Day Inv Theo PL column.")>
        Public Property ShowAIVGNPriorDayInvTheoPL As Boolean = True

        <PropertyConfig("AIVGN Todays Inv Theo PL", "Shows the AIVGN Todays Inv Theo PL column.")>
        Public Property ShowAIVGNTodaysInvTheoPL As Boolean = True

        <PropertyConfig("AIVGN Theo PL", "Shows the AIVGN Theo PL column.")>
        Public Property ShowAIVGNTheoPL As Boolean = True

        <PropertyConfig("AIVGN Net Equity", "Shows the AIVGN Net Equity column.")>
        Public Property ShowAIVGNNetEquity As Boolean = True

        ''' <summary>
        ''' The MA flags likewise default to True and are not reached through IsConfigEnabled.
        ''' </summary>
        <PropertyConfig("MA Account Name", "Shows the MA Account Name column.")>
        Public Property ShowMAAccountName As Boolean = True

        <PropertyConfig("MA Day Theo PL", "Shows the MA Day Theo PL column.")>
        Public Property ShowMADayTheoPL As Boolean = True

        <PropertyConfig("MA Delta", "Shows the MA Delta column.")>
        Public Property ShowMADelta As Boolean = True

        <PropertyConfig("MA Vega", "Shows the MA Vega column.")>
        Public Property ShowMAVega As Boolean = True

        <PropertyConfig("MA Gamma", "Shows the MA Gamma column.")>
        Public Property ShowMAGamma As Boolean = True

        <PropertyConfig("MA Theta", "Shows the MA Theta column.")>
        Public Property ShowMATheta As Boolean = True

        <PropertyConfig("MA Worst Case Shock Impact Cash", "Shows the MA Worst Case Shock Impact Cash column.")>
        Public Property ShowMAWorstCaseShockImpactCash As Boolean = True

        <PropertyConfig("MA Risk Number Percentage Used", "Shows the MA Risk Number Percentage Used column.")>
        Public Property ShowMARiskNumberPercentageUsed As Boolean = True

        <PropertyConfig("MA Worst Case Shock Impact Location", "Shows the MA Worst Case Shock Impact Location column.")>
        Public Property ShowMAWorstCaseShockImpactLocation As Boolean = True

        <PropertyConfig("MA Risk Number", "Shows the MA Risk Number column.")>
        Public Property ShowMARiskNumber As Boolean = True

        <PropertyConfig("MA Equity Slides", "Shows the MA Equity Slides column.")>
        Public Property ShowMAEquitySlides As Boolean = True

        ''' <summary>
        ''' Whether the slide report row of this name shows in the view; each row name maps to one of
        ''' the Show flags (for example "Delta" to ShowSlideDelta, "PositionEquityShockUp" and
        ''' "PositionEquityShockDown" to ShowSlidePositionEquityShock). Unknown names are hidden.
        ''' </summary>
        Public Function IsConfigEnabled(ByVal name As String) As Boolean
            ' Several names can share one flag, so hiding a flag hides every row mapped to it, for
            ' example both MaintenanceMarginUVS and MaintenanceMarginLVS.
            Select Case name
                Case "PriorDayInvTheoPL" : Return ShowSlideChangeToTheoPLPreviousInventoryOnly
                Case "TodaysInvTheoPL" : Return ShowSlideChangeToTheoPLTodayTradesOnly
                Case "TheoPL" : Return ShowSlideChangeToTheoPL
                Case "PLChange" : Return ShowSlideChangeToTheoPLChange
                Case "PositionEquity" : Return ShowSlidePositionEquity
                Case "PositionEquityShockUp", "PositionEquityShockDown" : Return ShowSlidePositionEquityShock
                Case "PositionEquityChange" : Return ShowSlidePositionEquityChange
                Case "PositionEquityShockUpChange", "PositionEquityShockDownChange" : Return ShowSlidePositionEquityShockChange
                Case "PositionEquitySlideAndShockUpChange", "PositionEquitySlideAndShockDownChange" : Return ShowSlidePositionEquitySlideAndShockChange
                Case "PositionEquityChangeAtExpiration" : Return ShowSlidePositionEquityChangeAtExpiration
                Case "PositionEquityAtExpiration" : Return ShowSlidePositionEquityAtExpiration
                ' All four shock impact combinations answer to the one flag.
                Case "PEChangeShockImpactUndUpVolUp", "PEChangeShockImpactUndUpVolDown", "PEChangeShockImpactUndDownVolUp", "PEChangeShockImpactUndDownVolDown" : Return ShowSlidePEChangeShockImpact
                Case "MaintenanceMargin" : Return ShowSlideMaintenanceMargin
                Case "MaintenanceMarginUVS", "MaintenanceMarginLVS" : Return ShowSlideMaintenanceMarginVarianceScan
                Case "InitialMargin" : Return ShowSlideInitialMargin
                Case "InitialMarginUVS", "InitialMarginLVS" : Return ShowSlideInitialMarginVarianceScan
                Case "Price" : Return ShowSlideUnderlyingPrice
                Case "IntervalChange" : Return ShowSlideIntervalChange
                Case "Delta" : Return ShowSlideDelta
                Case "ExpiryDelta" : Return ShowSlideExpiryDelta
                Case "Vega" : Return ShowSlideVegaDollars
                Case "Gamma" : Return ShowSlideGamma
                Case "Theta" : Return ShowSlideThetaDollars
                Case "OEV" : Return ShowSlideOEV
                Case "OEG" : Return ShowSlideOEG
                Case "OET" : Return ShowSlideOET
                Case "COEV" : Return ShowSlideCOEV
                Case "COEG" : Return ShowSlideCOEG
                Case "COET" : Return ShowSlideCOET
                Case "DeltaTime" : Return ShowSlideDeltaTime
                Case "VegaTime" : Return ShowSlideVegaDollarsTime
                Case "DeltaVol" : Return ShowSlideDeltaVol
                Case "VegaVol" : Return ShowSlideVegaDollarsVol
                Case "DeltaInterestRate" : Return ShowSlideDeltaInterestRate
                ' Split count rows each have their own flag, apart from the plain NetOptionCount
                ' row below.
                Case "NetOptionCountUpside", "NetOptionCountDownside" : Return ShowSlideNetOptionCountUpsideDownside
                Case "NetOptionCountAboveUnderlying", "NetOptionCountBelowUnderlying" : Return ShowSlideNetOptionCountAboveBelowUnderlying
                Case "NetOptionCount" : Return ShowSlideNetOptionCount
                Case "SkewRiskCashUpside", "SkewRiskCashDownside" : Return ShowSlideSkewRiskCashUpsideDownside
                Case "SkewRiskDeltaUpside", "SkewRiskDeltaDownside" : Return ShowSlideSkewRiskDeltaUpsideDownside
                Case "SkewRiskVegaUpside", "SkewRiskVegaDownside" : Return ShowSlideSkewRiskVegaUpsideDownside
            End Select
            ' Any name without a case, including an empty one, falls through to False, so a new
            ' row name stays hidden until it gets a case here.
            Return False
        End Function

    End Class
End Namespace
