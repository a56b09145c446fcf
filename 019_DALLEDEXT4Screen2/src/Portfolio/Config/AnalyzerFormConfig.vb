' Holds the per-window settings of a portfolio analysis form and exposes them to a configuration
' screen through IConfigurable. Each public property pairs a private field with PropertyConfig and
' DefaultValue attributes, and the fields start at the same defaults the attributes declare.
' FilterProperty decides which properties are shown, partly by calling a delegate, given at
' construction, that returns the current report. IsEnabled greys out settings whose controlling
' choice makes them irrelevant. The slide helpers combine SlideUnits and SlideShift into the index
' range and array length used by slide reports.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Portfolio.Reports

Namespace Portfolio.Config

  ''' <summary>
  ''' Configuration object for one analysis window; visibility and enabled state are computed per
  ''' property name rather than stored.
  ''' </summary>
  <ConfigurableAttribute("Analysis Config")>
  Public Class AnalyzerFormConfig
    Implements IConfigurable

#Region " Local Variables "
    ''' <summary>
    ''' Supplied by the constructor and may be Nothing; FilterProperty calls it on every call, so
    ''' visibility follows whichever report is current at that moment.
    ''' </summary>
    Private moGetCurrentReport As Func(Of DALLEDEX.T4Screen2.Portfolio.Reports.ReportBase)

#End Region

#Region " Local Variables Supporting Properties "

    ''' <summary>
    ''' Undefined is member 0 and is shown as All Inventory, so the DefaultValue(0) on TradeDataType
    ''' selects all inventory.
    ''' </summary>
    Public Enum TypeOfTradeData
      <Description("All Inventory")> Undefined
      <Description("Previous Inventory")> PreviousTradeDate
      <Description("Current Day Inventory")> CurrentTradeDate
    End Enum

    ''' <summary>
    ''' FilterProperty shows TradeDataType only for Settlement; both Undefined and PrelimSettlement
    ''' hide it.
    ''' </summary>
    Public Enum AnalyzerModeType
      <Description("Default")> Undefined
      <Description("Settlement")> Settlement
      <Description("Prelim Settlement")> PrelimSettlement
    End Enum

    ''' <summary>
    ''' Member 0, Undefined, means no crosshairs and is the field's starting value.
    ''' </summary>
    Public Enum TypeOfCrosshairs
      <Description("None")> Undefined
      <Description("Cell")> CrosshairCell
      <Description("Row")> CrosshairRow
      <Description("Column")> CrosshairColumnn
      <Description("Row and Column")> CrosshairRowAndColumn
    End Enum

    ''' <summary>
    ''' Only Percentage enables StepIntervalOverridePercentageAmount in IsEnabled.
    ''' </summary>
    Public Enum StepIntervalOverrideModeType
      <Description("Underlying Basis")> UnderlyingBucket
      <Description("Percentage")> Percentage
    End Enum

    ''' <summary>
    ''' UnderlyingBucket, member 0, disables the PE volatility settings in IsEnabled; Manual enables
    ''' them.
    ''' </summary>
    Public Enum ShockMatrixType
      <Description("Underlying Basis")> UnderlyingBucket
      <Description("Manual")> Manual
    End Enum

    ''' <summary>
    ''' SelectMultiRow is member 2, which is why RowSelectionType declares DefaultValue "2".
    ''' </summary>
    Public Enum TypeOfRowSelection
      <Description("None")> Undefined
      <Description("Row")> SelectRow
      <Description("Multiple Row")> SelectMultiRow
    End Enum

    ''' <summary>
    ''' Member 0, Undefined, is shown as Account and is the starting value of the shock impact
    ''' field.
    ''' </summary>
    Public Enum ShockImpactType
      <Description("Account")> Undefined
      <Description("Underlying Basis")> UnderlyingBucket
    End Enum

#End Region

#Region " Local Variables for Properties "
    ''' <summary>
    ''' Backs AnalyzerMode despite its name.
    ''' </summary>
    Private meUnderlyingPriceType As AnalyzerModeType = AnalyzerModeType.Undefined
    Private meTradeDataType As TypeOfTradeData = TypeOfTradeData.Undefined
    Private meStepIntervalOverrideType As StepIntervalOverrideModeType = StepIntervalOverrideModeType.UnderlyingBucket
    ''' <summary>
    ''' Matches the DefaultValue of 0.025 and sits inside the editor range 0.0001 to 0.5.
    ''' </summary>
    Private mdblStepIntervalOverridePercentageAmount As Double = 0.025
    Private mblnApplyWeight As Boolean = False
    Private mbDisableLiveMarketUpdates As Boolean = False
    Private menPEShockMatrixOverrideType As ShockMatrixType = ShockMatrixType.UnderlyingBucket
    ''' <summary>
    ''' Matches DefaultValue 0.20; with the percentage flag defaulting to True, the shock scales
    ''' volatility rather than adding to it.
    ''' </summary>
    Private mdblPEShockMatrixVolatility As Double = 0.20
    Private mblnPEShockMatrixVolatilityIsPercentage As Boolean = True
    Private menPEShockImpactOverrideType As ShockImpactType = ShockImpactType.Undefined
    Private mblnApplyWhatIf As Boolean = False
    Private mdblWhatIfVolatility As Double = 0.1
    Private mblnWhatIfVolatilityIsPercentage As Boolean = False
    Private mdblWhatIfDTE As Double = 0.0
    Private mdblWhatIfMinDTEToAnalyze As Double = 0.0
    Private mdblWhatIfSlideIncrementFactor As Double = 3.0
    Private mblnHideCSRNet As Boolean = False
    Private mblnHideCSRContract As Boolean = False
    Private mblnHideCSRContractMonth As Boolean = False
    Private mblnHideCSRMonth As Boolean = False
    Private menCrosshairType As TypeOfCrosshairs = TypeOfCrosshairs.Undefined
    Private menRowSelectionType As TypeOfRowSelection = TypeOfRowSelection.SelectMultiRow
    ''' <summary>
    ''' With 2 units and 0 shift the slide indices run from -2 to 2, an array length of 5.
    ''' </summary>
    Private miSlideUnits As Integer = 2
    Private miSlideShift As Integer = 0
    ''' <summary>
    ''' Has no initializer, so it stays Nothing until ViewID is assigned.
    ''' </summary>
    Private mstrViewID As String
    Private mblnApplyExpandedToolbar As Boolean = True
    Private mblnCenteringRequired As Boolean = False
    ''' <summary>
    ''' A new GUID per instance, created when the object is built and returned unchanged by
    ''' ObjectId.
    ''' </summary>
    Private msConfigID As String = Guid.NewGuid.ToString()
#End Region

#Region " Initialization "

    ''' <summary>
    ''' The delegate may be Nothing; FilterProperty then applies only the rules that do not need the
    ''' current report.
    ''' </summary>
    Friend Sub New(ByVal getcurrentreport As Func(Of DALLEDEX.T4Screen2.Portfolio.Reports.ReportBase))
      moGetCurrentReport = getcurrentreport
    End Sub

#End Region

#Region " Public Properties "

#Region " UNDERLYING PRICE STEPS (4)"
#Region " Analysis Mode Type "
    ''' <summary>
    ''' DefaultValue(0) corresponds to AnalyzerModeType.Undefined, shown as Default.
    ''' </summary>
    <PropertyConfig("Mode Type", "<h4>ANALYSIS MODE TYPE</h4><hr> Set the mode for this portfolio analysis window. <ul><li>Default = Midpoint or static </li> <li>Settlement =  use settlements</li> <li>Prelim Settlement = use preliminary settlements</li></ul>", CustomGroup:="General")>
    <DefaultValue(0)>
    Public Property AnalyzerMode As AnalyzerModeType
      Get
        Return meUnderlyingPriceType
      End Get
      Set
        ' Assigning the current value leaves the field untouched; no change notification is raised
        ' either way.
        If meUnderlyingPriceType <> Value Then
          meUnderlyingPriceType = Value
        End If
      End Set
    End Property

#End Region
#Region " Inventory Type "

    ''' <summary>
    ''' The description lists three choices, but FilterProperty shows this property only in
    ''' Settlement mode.
    ''' </summary>
    <PropertyConfig("Inventory Type", "<h4>INVENTORY TYPE</h4><hr> Set the inventory type for this portfolio analysis window. <ul><li>All</li> <li>Current Day</li> <li>Previous Day</li></ul>", CustomGroup:="General")>
    <DefaultValue(0)>
    Public Property TradeDataType As TypeOfTradeData
      Get
        Return meTradeDataType
      End Get
      Set
        If meTradeDataType <> Value Then
          meTradeDataType = Value
        End If
      End Set
    End Property

#End Region
#Region " Type of SIS (Step Interval)"

    ''' <summary>
    ''' FilterProperty always hides this property, so it keeps its value unless set from code.
    ''' </summary>
    <PropertyConfig("Step Interval Type", "<h4>STEP INTERVAL TYPE</h4><hr> Override the step interval type for this portfolio analysis window. <ul><li> Underlying Basis = step interval settings are in the series area of the model management.  This setting is shared by all option contracts of the same underlying contract. </li> <li>Percentage</li></ul>", CustomGroup:="General")>
    <DefaultValue(GetType(StepIntervalOverrideModeType), "0")>
    Public Property StepIntervalOverrideType As StepIntervalOverrideModeType
      Get
        Return meStepIntervalOverrideType
      End Get
      Set(ByVal value As StepIntervalOverrideModeType)
        If meStepIntervalOverrideType <> value Then
          meStepIntervalOverrideType = value
        End If
      End Set
    End Property

#End Region
#Region " Override Percentage SIS"

    ''' <summary>
    ''' Min, max and increment are hints for the CommitOnlyNumSpin editor; the setter itself does
    ''' not clamp.
    ''' </summary>
    <PropertyConfig("Step Percentage", "<h4>PERCENTAGE INTERVAL AMOUNT</h4><hr> Override the step intervals' percentage amount for this portfolio analysis window.",
                   DisplayDecimals:=5, MinValue:=0.0001, MaxValue:=0.5, ValueIncrement:=0.0025, CustomEditor:="CommitOnlyNumSpin", CustomGroup:="General")>
    <DefaultValue(0.025)>
    Public Property StepIntervalOverridePercentageAmount As Double
      Get
        Return mdblStepIntervalOverridePercentageAmount
      End Get
      Set(ByVal value As Double)
        ' Used only when StepIntervalOverrideType is Percentage, which IsEnabled enforces in the
        ' editor.
        If mdblStepIntervalOverridePercentageAmount <> value Then
          mdblStepIntervalOverridePercentageAmount = value
        End If
      End Set
    End Property

#End Region
#End Region
#Region " Apply Weight "

    ''' <summary>
    ''' Always hidden by FilterProperty.
    ''' </summary>
    <PropertyConfig("Apply Weighted Greeks", "<h4>APPLY WEIGHTED GREEKS</h4><hr>Apply the weighting to the greeks to this portfolio analysis window.   The amount of the weighting is set in the model management.", CustomGroup:="General")>
    <DefaultValue(False)>
    Public Property ApplyWeight As Boolean
      Get
        Return mblnApplyWeight
      End Get
      Set
        If mblnApplyWeight <> Value Then
          mblnApplyWeight = Value
        End If
      End Set
    End Property

#End Region
#Region " Disable Live Updates "

    ''' <summary>
    ''' Always hidden by FilterProperty.
    ''' </summary>
    <PropertyConfig("Disable Live Updates", "<h4>DISABLE LIVE UPDATES</h4><hr>Disable the live updates in this window. A change to the underlying future will not force the report to recalculate.  <h5><u>Comments:</u></h5> <ul><li> When switching reports, a new live snapshot will occur once and then live updates will not continue. </li> <li> If you want to set a specific price: set the underlying price statically.  </li></ul>  ", CustomGroup:="General")>
    <DefaultValue(False)>
    Public Property DisableLiveMarketUpdates As Boolean
      Get
        Return mbDisableLiveMarketUpdates
      End Get
      Set
        ' Assigned without a change check; the result is the same as the guarded setters.
        mbDisableLiveMarketUpdates = Value
      End Set
    End Property
#End Region

#Region " PE PRICE SHOCK MATRIX (3)"

#Region " Shock MatrixType"
    ''' <summary>
    ''' Choosing Manual is what enables the two PE volatility properties below.
    ''' </summary>
    <PropertyConfig("Shock Matix Type", "<h4>CHOOSE THE SHOCK MATRIX TYPE </h4> <hr>  Choose the shock matrix type for this window. <ul><li> Underlying Basis = Shock matrix settings are in the series area of the model management.  This setting is shared by all option contracts of the same underlying contract.</li><li> Manual = Set for this window.  </li></ul> </hr>  <h5><u>Also Known As:</u></h5>  <ul><li>Position Equity = PE </li></ul>", CustomGroup:="PE (Position Equity) shock matrix per step")>
    <DefaultValue(GetType(ShockMatrixType), "0")>
    Public Property PEShockMatrixOverrideType As ShockMatrixType
      Get
        Return menPEShockMatrixOverrideType
      End Get
      Set(ByVal value As ShockMatrixType)
        If menPEShockMatrixOverrideType <> value Then
          menPEShockMatrixOverrideType = value
        End If
      End Set
    End Property
#End Region
#Region "Shock Matrix Volatility per step"
    ''' <summary>
    ''' The editor range is 0.001 to 1, but the setter stores any value.
    ''' </summary>
    <PropertyConfig("Volatility", "<h4>POSITION EQUITY VOLATILITY SHOCK MATIX PER STEP</h4> <hr> The amount of volatility to shock the position equity matrix per step. </hr>  <h5><u>Also Known As:</u></h5>  <ul><li>Position Equity = PE </li></ul>",
                    DisplayDecimals:=5, MinValue:=0.001, MaxValue:=1, ValueIncrement:=0.001, CustomEditor:="CommitOnlyNumSpin", CustomGroup:="PE (Position Equity) shock matrix per step")>
    <DefaultValue(0.20)>
    Public Property PEShockMatrixVolatility As Double
      Get
        Return mdblPEShockMatrixVolatility
      End Get
      Set(ByVal value As Double)
        If mdblPEShockMatrixVolatility <> value Then
          mdblPEShockMatrixVolatility = value
        End If
      End Set
    End Property
#End Region
#Region " Shock Matrix Is Pct of Vol"
    ''' <summary>
    ''' Per its description, with vol 0.30 and shock 0.20: unchecked gives 0.30 + 0.20 = 0.50,
    ''' checked gives 0.30 + 0.30 * 0.20 = 0.36.
    ''' </summary>
    <PropertyConfig("Is Percentage of Volatlity", "<h4>VOLATILITY SHOCK MATRIX TYPE</h4><hr> Choose whether the volatility shock matrix per step is percentage of volatility. <ul><li>Unchecked = Vol + Vol Shock </li> <li>Checked = Vol + (Vol * Vol Shock)</li></ul>", CustomGroup:="PE (Position Equity) shock matrix per step")>
    <DefaultValue(True)>
    Public Property PEShockMatrixVolatilityIsPercentage As Boolean
      Get
        Return mblnPEShockMatrixVolatilityIsPercentage
      End Get
      Set(ByVal value As Boolean)
        If mblnPEShockMatrixVolatilityIsPercentage <> value Then
          mblnPEShockMatrixVolatilityIsPercentage = value
        End If
      End Set
    End Property
#End Region

#End Region

#Region " SHOCK IMPACT OVERRIDE "
    ''' <summary>
    ''' Always hidden by FilterProperty.
    ''' </summary>
    <PropertyConfig("Shock Impact Type", "<h4>CHOOSE THE SHOCK IMAPCT TYPE </h4> <hr>  Choose the shock impact type for this window. <ul><li> Account = Shock impact settings are in the admin screen.  </li><li> Underlying Basis =  Shock impact settings are in the series area of the model management.This setting is shared by all option contracts of the same underlying contract.  </li></ul> </hr>  <h5><u>Also Known As:</u></h5>  <ul><li>Position Equity = PE </li></ul>", CustomGroup:="Shock Impact")>
    <DefaultValue(GetType(ShockImpactType), "0")>
    Public Property PEShockImpactOverrideType As ShockImpactType
      Get
        Return menPEShockImpactOverrideType
      End Get
      Set(ByVal value As ShockImpactType)
        If menPEShockImpactOverrideType <> value Then
          menPEShockImpactOverrideType = value
        End If
      End Set
    End Property
#End Region

#Region "  What If Scenario (4)"

#Region " Apply "
    ''' <summary>
    ''' Shown only while the current report is an AccountNetReport.
    ''' </summary>
    <PropertyConfig("Apply", "<h4>APPLY THE WHAT IF SCENARIO</h4><hr> Apply the what if scenario to this portfolio analysis window.", CustomGroup:="What If Scenario")>
    <DefaultValue(False)>
    Public Property ApplyWhatIf As Boolean
      Get
        Return mblnApplyWhatIf
      End Get
      Set
        If mblnApplyWhatIf <> Value Then
          mblnApplyWhatIf = Value
        End If
      End Set
    End Property
#End Region
#Region " Volatility Adjuster Amount"
    ''' <summary>
    ''' The editor allows -0.5 to 0.5, so a negative value lowers volatility in the what if
    ''' scenario.
    ''' </summary>
    <PropertyConfig("Vol. Adjustment", "<h4>AMOUNT OF VOLATILITY ADJUSTMENT FOR THE WHAT IF SCENARIO</h4><hr> The amount all volatilities are adjusted by when the what if scenario is applied.",
                    DisplayDecimals:=5, MinValue:=-0.5, MaxValue:=0.5, ValueIncrement:=0.001, CustomEditor:="CommitOnlyNumSpin", CustomGroup:="What If Scenario")>
    <DefaultValue(0.1)>
    Public Property WhatIfVolatility As Double
      Get
        Return mdblWhatIfVolatility
      End Get
      Set(ByVal value As Double)
        If mdblWhatIfVolatility <> value Then
          mdblWhatIfVolatility = value
        End If
      End Set
    End Property
#End Region
#Region " Volatility Is Pct "
    ''' <summary>
    ''' Default False makes WhatIfVolatility additive: vol 0.25 with adjustment 0.1 gives 0.35; when
    ''' checked it gives 0.25 + 0.025 = 0.275.
    ''' </summary>
    <PropertyConfig("Vol Adj Is Percentage", "<h4>WHAT IF VOLATILITY  TYPE</h4><hr> Choose whether the what if volatility is percentage of volatility. <ul><li>Unchecked = Vol + Vol Shock </li> <li>Checked = Vol + (Vol * Vol Shock)</li></ul>", CustomGroup:="What If Scenario")>
    <DefaultValue(False)>
    Public Property WhatIfVolatilityIsPercentage As Boolean
      Get
        Return mblnWhatIfVolatilityIsPercentage
      End Get
      Set(ByVal value As Boolean)
        If mblnWhatIfVolatilityIsPercentage <> value Then
          mblnWhatIfVolatilityIsPercentage = value
        End If
      End Set
    End Property
#End Region
#Region " DTE Adjuster Amount"
    ''' <summary>
    ''' Fractional days are allowed, since the editor shows 2 decimals and the field is a Double.
    ''' </summary>
    <PropertyConfig("Adjust DTE by", "<h4>DAYS TO EXPIRY ADJUSTMENT FOR THE WHAT IF SCENARIO</h4><hr> Days to Expiry (DTE) what if SCENARIO.  <ul><li>The amount all days to expiry (DTE) are adjusted by when the what if scenario applied. </li></ul>",
                    DisplayDecimals:=2, MinValue:=-5000.0, MaxValue:=5000.0, ValueIncrement:=1.0, CustomEditor:="CommitOnlyNumSpin", CustomGroup:="What If Scenario")>
    <DefaultValue(0)>
    Public Property WhatIfDTE As Double
      Get
        Return mdblWhatIfDTE
      End Get
      Set(ByVal value As Double)
        If mdblWhatIfDTE <> value Then
          mdblWhatIfDTE = value
        End If
      End Set
    End Property
#End Region
#Region " Min DTE for an option to analyze "
    ''' <summary>
    ''' Not part of the AccountNetReport rule; its visibility changes only under the IsAlpha rule in
    ''' FilterProperty.
    ''' </summary>
    <PropertyConfig("Min DTE to Analyze Options", "<h4>MINIMUM DAYS TO EXPIRY (DTE) FOR OPTION EXPIRY TO BE ANALYZED</h4><hr> Analyze option expiries that are not less the the Min DTE.",
                    DisplayDecimals:=2, MinValue:=0.0, MaxValue:=99.0, ValueIncrement:=1.0, CustomEditor:="CommitOnlyNumSpin", CustomGroup:="What If Scenario")>
    <DefaultValue(0)>
    Public Property WhatIfMinDTEToAnalyze As Double
      Get
        Return mdblWhatIfMinDTEToAnalyze
      End Get
      Set(ByVal value As Double)
        If mdblWhatIfMinDTEToAnalyze <> value Then
          mdblWhatIfMinDTEToAnalyze = value
        End If
      End Set
    End Property
#End Region
#Region " SLIDE INCREMENT ADJUSTMENT MULTIPLIER"

    ''' <summary>
    ''' The editor minimum of 1.0 keeps the factor from shrinking the slide increment when set
    ''' through the screen.
    ''' </summary>
    <PropertyConfig("Slide Increment Factor", "<h4>SLIDE INCREMENT FACTOR FOR THE WHAT IF SCENARIO</h4><hr> Slide increment multipler for  the what if scenario.  <ul><li>The amount the slide increment is multiplied by when the what if scenario is applied. </li></ul> <h5><u>Also Known As:</u></h5> <ul><li> Slide Increment Factor = SIF </li></ul>",
               DisplayDecimals:=2, MinValue:=1.0, MaxValue:=5000.0, ValueIncrement:=1.0, CustomEditor:="CommitOnlyNumSpin", CustomGroup:="What If Scenario")>
    <DefaultValue(3.0)>
    Public Property WhatIfSlideIncrementFactor As Double
      Get
        Return mdblWhatIfSlideIncrementFactor
      End Get
      Set(ByVal value As Double)
        If mdblWhatIfSlideIncrementFactor <> value Then
          mdblWhatIfSlideIncrementFactor = value
        End If
      End Set
    End Property

#End Region

#End Region

#Region " Combined Slide Report (COMBINED SLIDE WINDOW)  (3)"
#Region " HIDE NET "
    ''' <summary>
    ''' The four CSR properties share a visibility rule that depends on whether the current report
    ''' is a SlideReportCombined.
    ''' </summary>
    <PropertyConfig("Hide Net", "<h4>HIDE NET</h4><hr> Choose whether to hide the net portion on the combined slide report.", CustomGroup:="Combined Slide Report")>
    <DefaultValue(False)>
    Public Property HideCSRNet As Boolean
      Get
        Return mblnHideCSRNet
      End Get
      Set
        If mblnHideCSRNet <> Value Then
          mblnHideCSRNet = Value
        End If
      End Set
    End Property

#End Region
#Region " HIDE CONTRACT"

    <PropertyConfig("Hide Contract", "<h4>HIDE CONTRACT</h4><hr> Choose whether to hide the contract portion on the combined slide report. ", CustomGroup:="Combined Slide Report")>
    <DefaultValue(False)>
    Public Property HideCSRContract As Boolean
      Get
        Return mblnHideCSRContract
      End Get
      Set
        If mblnHideCSRContract <> Value Then
          mblnHideCSRContract = Value
        End If
      End Set
    End Property
#End Region
#Region " HIDE CONTRACT MONTH "
    <PropertyConfig("Hide Contract Month", "<h4>HIDE CONTRACT MONTH</h4><hr> Choose whether to hide the contract month portion on the combined slide report.", CustomGroup:="Combined Slide Report")>
    <DefaultValue(False)>
    Public Property HideCSRContractMonth As Boolean
      Get
        Return mblnHideCSRContractMonth
      End Get
      Set
        If mblnHideCSRContractMonth <> Value Then
          mblnHideCSRContractMonth = Value
        End If
      End Set
    End Property
#End Region
#Region " HIDE MONTH "

    <PropertyConfig("Hide Month", "<h4>HIDE MONTH</h4><hr> Choose whether to hide the month portion on the combined slide report.", CustomGroup:="Combined Slide Report")>
    <DefaultValue(False)>
    Public Property HideCSRMonth As Boolean
      Get
        Return mblnHideCSRMonth
      End Get
      Set
        If mblnHideCSRMonth <> Value Then
          mblnHideCSRMonth = Value
        End If
      End Set
    End Property

#End Region

#End Region

#Region " Analyzer Grid: GRID DISPLAY RELATED PROPERTIES   (2)"
#Region " Crosshair Type"
    ''' <summary>
    ''' Always hidden by FilterProperty.
    ''' </summary>
    <PropertyConfig("Crosshair Type", "<h4>TYPE OF CROSSHAIRS</h4><hr> Choose the type of crosshairs when hovering over the analyzer grid. The crosshairs make the font bold. <ul> <li> None </li> <li> Cell </li> <li> Row </li> <li> Column </li> <li> Row and Column </li></ul>", CustomGroup:="Display")>
    <DefaultValue(GetType(TypeOfCrosshairs), "0")>
    Public Property CrosshairType As TypeOfCrosshairs
      Get
        Return menCrosshairType
      End Get
      Set(ByVal value As TypeOfCrosshairs)
        If menCrosshairType <> value Then
          menCrosshairType = value
        End If
      End Set
    End Property

#End Region
#Region " Row Selection "
    ''' <summary>
    ''' Always hidden by FilterProperty.
    ''' </summary>
    <PropertyConfig("Select Type", "<h4>TYPE OF SELECTION</h4><hr> Choose the type of selection when the mouse is pressed down on the analyzer grid.  <ul> <li> None </li> <li> Row </li> <li> Multiple Rows </li> </ul>", CustomGroup:="Display")>
    <DefaultValue(GetType(TypeOfRowSelection), "2")>
    Public Property RowSelectionType As TypeOfRowSelection
      Get
        Return menRowSelectionType
      End Get
      Set(ByVal value As TypeOfRowSelection)
        If menRowSelectionType <> value Then
          menRowSelectionType = value
        End If
      End Set
    End Property
#End Region

#End Region

#Region " SIX SLIDE INCREMENT RELATED PROPERTIES"
    ''' <summary>
    ''' Unlike most properties, the setter clamps to the editor range, so values set from code are
    ''' limited too.
    ''' </summary>
    <PropertyConfig("Slide Units", "<h4>SLIDE UNITS</h4><hr> The half the number of slide intervals interations to show in the analyzer's slide reports.", MaxValue:=8, MinValue:=0)>
    <DefaultValue(2)>
    Public Property SlideUnits As Integer
      Get
        Return miSlideUnits
      End Get
      Set(value As Integer)
        ' Clamps to 0 to 8: assigning 12 stores 8, and -3 stores 0.
        miSlideUnits = Math.Min(8, Math.Max(0, value))
      End Set
    End Property

    ''' <summary>
    ''' The shift moves the whole slide window without changing its width.
    ''' </summary>
    <PropertyConfig("Shift", "<h4>SLIDE SHIFT</h4><hr>Shift the analysis slide.", DisplayDecimals:=0, ValueIncrement:=1, MaxValue:=1000, MinValue:=-1000, CustomEditor:="CommitOnlyNumSpin")>
    <DefaultValue(0)>
    Public Property SlideShift As Integer
      Get
        Return miSlideShift
      End Get
      Set(value As Integer)
        ' Clamps to -1000 to 1000, matching the editor limits.
        miSlideShift = Math.Min(1000, Math.Max(-1000, value))
      End Set
    End Property

#End Region

    ''' <summary>
    ''' Carries no DefaultValue attribute.
    ''' </summary>
    <PropertyConfig("ViewID", "The unique id of the view being used for the portfolio.")>
    Public Property ViewID As String
      Get
        ' The empty string is overwritten by the field, so the getter returns Nothing when no view
        ' has been assigned.
        Dim strReturn As String = ""
        Try
          strReturn = mstrViewID
        Catch ex As Exception
          TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return strReturn
      End Get
      Set(value As String)
        Try
          mstrViewID = value
        Catch ex As Exception
          TraceException(TraceLevel.Error, ex, "", "")
        End Try
      End Set
    End Property

    <PropertyConfig("Expand Toolbar", "<h4>EXPAND AND COLLAPSE TOOLBAR</h4><hr> Expand and collapse the toolbar.  <h5><u>Comments:</u></h5>  <ul><li>There is button on the toolbar that also controls the expand and collpase of the toolbar. </li><li> Its image looks like a greater then or less than symbol.</li></ul>", CustomGroup:="Settings")>
    <DefaultValue(True)>
    Public Property ApplyExpandedToolbar As Boolean
      Get
        Return mblnApplyExpandedToolbar
      End Get
      Set
        If mblnApplyExpandedToolbar <> Value Then
          mblnApplyExpandedToolbar = Value
        End If
      End Set
    End Property

#Region "Present Slide Reports Related"

    ''' <summary>
    ''' Has no PropertyConfig or DefaultValue attribute, unlike the configurable properties.
    ''' </summary>
    Public Property CenteringRequired As Boolean
      Get
        Return mblnCenteringRequired
      End Get
      Set(value As Boolean)
        If mblnCenteringRequired <> value Then
          mblnCenteringRequired = value
        End If
      End Set
    End Property

    ''' <summary>
    ''' Low index is minus SlideUnits plus SlideShift; with units 2 and shift 3 it is -2 + 3 = 1.
    ''' </summary>
    Public Function GetSlideLowIndex() As Integer
      Dim iReturn As Integer = 0
      Try
        iReturn = (SlideUnits * -1) + SlideShift
      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try
      Return iReturn
    End Function

    ''' <summary>
    ''' High index is SlideUnits plus SlideShift; with units 2 and shift 3 it is 5, giving the range
    ''' 1 to 5.
    ''' </summary>
    Public Function GetSlideHighIndex() As Integer
      Dim iReturn As Integer = 0
      Try
        iReturn = SlideUnits + SlideShift
      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try
      Return iReturn
    End Function


    ''' <summary>
    ''' The shift cancels out, so the length is 2 * SlideUnits + 1: 5 at the default, 1 at 0 units,
    ''' 17 at the maximum of 8.
    ''' </summary>
    Public Function GetSlideResultArrayLength() As Integer
      Dim iReturn As Integer = 0
      Try
        iReturn = GetSlideHighIndex() - GetSlideLowIndex() + 1
      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try
      Return iReturn
    End Function

#End Region

    ''' <summary>
    ''' A constant category, the same for every instance.
    ''' </summary>
    Public ReadOnly Property Category As String Implements IConfigurable.Category
      Get
        Return "General"
      End Get
    End Property

#End Region

    ''' <summary>
    ''' Starts from visible and applies the rules in order, so a later matching rule overrides an
    ''' earlier one; unknown names stay visible.
    ''' </summary>
    Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
      Dim blnKeep As Boolean = True

      ' if false do not show the property in the config screen.
      Select Case propertyname
        ' These names are hidden in every mode and for every report.
        Case "ApplyWeight",
           "RowSelectionType",
           "AnalyzerMode",
           "CrosshairType",
           "DisableLiveMarketUpdates",
           "PEShockImpactOverrideType",
           "StepIntervalOverrideType"
          blnKeep = False
        ' Hidden unconditionally, even though IsEnabled also has a rule for it.
        Case "StepIntervalOverridePercentageAmount"
          blnKeep = False
      End Select

      ' Only Settlement shows TradeDataType; PrelimSettlement and Default hide it.
      If propertyname = "TradeDataType" Then
        If AnalyzerMode = AnalyzerModeType.Settlement Then
          ' show it
        Else
          blnKeep = False
        End If
      End If

      Dim oCurrentReport As ReportBase = Nothing
      If Me.moGetCurrentReport IsNot Nothing Then
        ' The delegate is invoked here each time, and a Nothing result skips every report-based
        ' rule.
        oCurrentReport = moGetCurrentReport()
        If oCurrentReport IsNot Nothing Then

          Select Case propertyname
            Case "ApplyWhatIf",
               "WhatIfVolatility",
               "WhatIfDTE",
               "WhatIfSlideIncrementFactor",
               "WhatIfVolatilityIsPercentage",
               "PEShockMatrixOverrideType",
               "PEShockMatrixVolatility",
               "PEShockMatrixVolatilityIsPercentage"
              ' Sets visibility from the report type in both directions, so these properties show
              ' only for an AccountNetReport.
              blnKeep = TypeOf oCurrentReport Is Reports.AccountNetReport.AccountNetReport
          End Select

          ' if not in combined slide window then show these
          Select Case propertyname
            Case "HideCSRNet",
                "HideCSRContract",
                "HideCSRContractMonth",
                "HideCSRMonth"
              ' Overwrites blnKeep for the four CSR names, so the result depends only on the
              ' report type.
              blnKeep = Not TypeOf oCurrentReport Is Reports.SlideReportCombined.SlideReportCombined
          End Select

          ' Applies only when the IsAlpha setting is on; otherwise WhatIfMinDTEToAnalyze stays
          ' visible for every report.
          If DALLEDEX.APIPlus.Settings.IsAlpha Then
            If propertyname = "WhatIfMinDTEToAnalyze" Then
              ' Hides the minimum DTE setting when the current report is account specific.
              blnKeep = Not oCurrentReport.AccountSpecific
            End If
          End If

        End If
      End If 'GetCurrentReport IsNot Nothing

      ' With no delegate or no current report, only the fixed rules and the TradeDataType rule
      ' have applied.
      Return blnKeep

    End Function

    ''' <summary>
    ''' Controls whether a visible property can be edited, separately from FilterProperty's
    ''' visibility; unknown names stay enabled.
    ''' </summary>
    Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
      Dim blnReturn As Boolean = True

      If propertyname = "StepIntervalOverridePercentageAmount" Then
        ' The percentage amount is editable only when the step interval type is Percentage.
        If StepIntervalOverrideType <> StepIntervalOverrideModeType.Percentage Then blnReturn = False
      End If

      If propertyname = "PEShockMatrixVolatility" OrElse propertyname = "PEShockMatrixVolatilityIsPercentage" Then
        ' Both PE volatility inputs are read-only under UnderlyingBucket and editable under
        ' Manual.
        If PEShockMatrixOverrideType = ShockMatrixType.UnderlyingBucket Then blnReturn = False
      End If

      Return blnReturn
    End Function

    ''' <summary>
    ''' Stable for the lifetime of the instance because the GUID is assigned once at field
    ''' initialization.
    ''' </summary>
    Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
      Get
        Return msConfigID
      End Get
    End Property

    ''' <summary>
    ''' A constant display name, the same for every instance.
    ''' </summary>
    Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
      Get
        Return "General Analysis"
      End Get
    End Property

  End Class

End Namespace
