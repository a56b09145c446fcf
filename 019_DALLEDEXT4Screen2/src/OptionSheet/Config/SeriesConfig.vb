' Holds the per-series settings the option sheet edits, split into three configurable objects.
' SeriesConfig is a thin wrapper. It keeps three identifier strings, marked Obsolete, in its own
' fields, and every model property reads and writes straight through to the APIPlus series
' configuration handed to its constructor. Loading, saving and defaulting are delegated to
' ConfigUtil, and failures are only traced. VolatilitySkewConfig keeps six skew controls locally,
' and on each assignment it records the previous value and the difference, so callers can read how
' far the last edit moved a control. It owns a VolatilitySkewIncrementConfig holding the step
' sizes, reached through Increments. All three answer IConfigurable with fixed names and
' categories, a fresh Guid per instance, FilterProperty False and IsEnabled True for every name.
Imports DALLEDEX.T4Screen2.ModelManagement
Imports System.Xml
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.OptionSheet.View
Imports DALLEDEX.T4Screen2.OptionSheet.Config
Imports DALLEDEX.T4Grid.Configuration
Imports System.ComponentModel

Namespace OptionSheet.Config
    ''' <summary>
    ''' Declared Friend, so only code in this assembly can use it. It shares its simple name with
    ''' the imported DALLEDEX.APIPlus.SeriesConfig, which is why the wrapped type is written fully
    ''' qualified in the field and the constructor. Implementing both IConfigurable and
    ''' IModelSettings lets one object serve the T4Grid configuration calls and the XML load, save
    ''' and default calls. Every model property here is tagged with the Model kind of SeriesChange.
    ''' </summary>
    <Configurable("Model Settings", "User configurable settings.")> _
Friend Class SeriesConfig
        Implements IConfigurable
        Implements IModelSettings

        ''' <summary>
        ''' The wrapped API configuration, set once in the constructor and never reassigned. Each
        ''' model property reads and writes this object directly and nothing is cached here, so a
        ''' change made elsewhere on the same instance shows up through these getters at once.
        ''' </summary>
        Private moAPIConfig As DALLEDEX.APIPlus.SeriesConfig
        ''' <summary>
        ''' Unlike the exchange and contract fields, this one has no initializer, so SeriesID
        ''' returns Nothing, not an empty string, until it is assigned or restored.
        ''' </summary>
        Private mstrSeriesID As String
        Private mstrExchangeID As String = ""
        Private mstrContractID As String = ""

        ''' <summary>
        ''' Generated per instance and never saved by this class, so ObjectId differs for every
        ''' SeriesConfig and between runs. It identifies an object instance, not a series.
        ''' </summary>
        Private mConfigId As Guid = Guid.NewGuid()

        ''' <summary>
        ''' Requires a non-null API configuration. The forwarding properties dereference moAPIConfig
        ''' without any check, so this constructor is the one place that keeps later property access
        ''' from hitting a null reference.
        ''' </summary>
        Public Sub New(ByVal config As DALLEDEX.APIPlus.SeriesConfig)
            ' Fails fast with a plain Exception rather than building a wrapper whose every model
            ' property would fail on first use.
            If config Is Nothing Then Throw New Exception("ModelConfig::New() APIPlus.SeriesConfig can not be nothing.")
            moAPIConfig = config
        End Sub

        ''' <summary>
        ''' Load the settings from XML
        ''' </summary>
        Public Sub LoadSettings(ByVal node As System.Xml.XmlNode) Implements IModelSettings.LoadSettings

            ' Unlike SaveSettings, this passes node on even when it is Nothing. Any exception
            ' raised while restoring is caught below, so the caller gets no exception and cannot
            ' tell from this call whether restoring succeeded.
            Try
                ' The whole object is handed over, not individual values, so which properties get
                ' restored is decided inside ConfigUtil. Any value it assigns through a model
                ' property lands directly in the wrapped API configuration.
                ConfigUtil.RestoreConfigSettings(Me, node)
            Catch ex As Exception
                ' Traced at Error level and swallowed. Loading never propagates a failure to the
                ' caller.
                TraceException(TraceLevel.Error, ex)
            End Try

        End Sub
        ''' <summary>
        ''' Save the settings into XML
        ''' </summary>
        Public Sub SaveSettings(ByVal node As System.Xml.XmlNode) Implements IModelSettings.SaveSettings

            Try
                ' A Nothing node is skipped silently, so calling SaveSettings without a target
                ' writes nothing and raises nothing.
                If node IsNot Nothing Then ConfigUtil.SaveConfigSettings(Me, node)
            Catch ex As Exception
                ' Save failures are traced and swallowed just like load failures, so the caller
                ' cannot detect that saving went wrong.
                TraceException(TraceLevel.Error, ex)
            End Try

        End Sub
        ''' <summary>
        ''' Set settings to default
        ''' </summary>
        Public Sub SetToDefaultSettings() Implements IModelSettings.SetToDefaultSettings
            Try
                ' The whole object goes to ResetConfigDefaults. Any model property reset through
                ' its setter writes into the wrapped API configuration as well, not only into this
                ' wrapper.
                ConfigUtil.ResetConfigDefaults(Me)
            Catch ex As Exception
                ' Same trace-and-swallow handling as LoadSettings and SaveSettings, so a failed
                ' reset is invisible to the caller.
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' SeriesID
        ''' </summary>
        ''' <remarks>
        ''' Preference for accessing the SeriesID
        ''' Other is SeriesMap.ID() which will return the same thing
        ''' </remarks>
        <PropertyConfig("SeriesID", "SeriesID")> _
        <Obsolete("This only exists for backward compatability.  Once Users have been on version 4.3.66 or later, saved and are stable these can go.  Removing will break backward compatability to earlier verisons.  Search this message to locate all that can go.", False)> _
        <System.ComponentModel.DefaultValue("")> _
        Public Property SeriesID() As String
            Get
                ' Plain local storage, independent of the wrapped API configuration. The Obsolete
                ' attribute passes False as its second argument, so using this property produces a
                ' compiler warning, not an error, and existing callers still build.
                Return mstrSeriesID
            End Get
            Set(ByVal Value As String)
                ' Stored as given, with no validation. Nothing and empty strings are both
                ' accepted.
                mstrSeriesID = Value
            End Set
        End Property


        ''' <summary>
        ''' ExchangeID
        ''' </summary>
        ''' <remarks>
        ''' Preference for accessing the ExchangeID
        ''' </remarks>
        <PropertyConfig("ExchangeID", "ExchangeID")> _
        <Obsolete("This only exists for backward compatability.  Once Users have been on version 4.3.66 or later, saved and are stable these can go.  Removing will break backward compatability to earlier verisons.  Search this message to locate all that can go.", False)> _
        <System.ComponentModel.DefaultValue("")> _
        Public Property ExchangeID() As String
            Get
                ' Starts as an empty string, matching its DefaultValue attribute. Like SeriesID,
                ' the value is never pushed into the wrapped API configuration.
                Return mstrExchangeID
            End Get
            Set(ByVal Value As String)
                mstrExchangeID = Value
            End Set
        End Property


        ''' <summary>
        ''' ContractID
        ''' </summary>
        ''' <remarks>
        ''' Preference for accessing the ContractID
        ''' </remarks>
        <PropertyConfig("ContractID", "ContractID")> _
        <Obsolete("This only exists for backward compatability.  Once Users have been on version 4.3.66 or later, saved and are stable these can go.  Removing will break backward compatability to earlier verisons.  Search this message to locate all that can go.", False)> _
        <System.ComponentModel.DefaultValue("")> _
        Public Property ContractID() As String
            Get
                ' Same local pattern as ExchangeID. These three identifiers, the wrapped object
                ' and the Guid are the only state this class holds.
                Return mstrContractID
            End Get
            Set(ByVal Value As String)
                mstrContractID = Value
            End Set
        End Property

        ''' <summary>
        ''' Model Type
        ''' </summary>
        <PropertyConfig("Model Type", _
                         "<h4>TYPE OF MODEL</h4><hr>" & _
                         "The type of options model being used to calculate theoreticals. " & _
                         "<h5><u>Details:</u></h5>" & _
                         "Choose from:" & _
                         "<ul>" & _
                         "<li>Binomial</li>" & _
                         "<li>Black Scholes</li>" & _
                         "<li>Whaley</li>" & _
                         "</ul>" & _
                         "<h5><u>Comments:</u></h5>" & _
                         "<ul>" & _
                         "<li>Binomial: Configure Steps and choose between American or European</li>" & _
                         "</ul>", _
                         CustomGroup:="Settings", Restorable:=False)> _
        <System.ComponentModel.DefaultValue(OptionsMath.ModelType.CRR)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.Model)> _
        Public Property ModelType() As OptionsMath.ModelType
            Get
                ' Read straight from the wrapped API configuration, so the value reflects changes
                ' made to that object from anywhere, not only changes made through this property.
                Return moAPIConfig.ModelType
            End Get
            Set(ByVal value As OptionsMath.ModelType)
                ' Write-through with no enum check. Whatever value arrives is handed to the API
                ' configuration unchanged.
                moAPIConfig.ModelType = value
            End Set
        End Property

        ''' <summary>
        ''' Adjust DTE
        ''' </summary>
        <PropertyConfig("Adjust DTE", _
                        "<h4>ADJUST DTE FOR THIS SERIES</h4>" & _
                        "<hr>" & _
                        "Add or subtract time manually for all months for this series." & _
                        "<h5><u>Details:</u></h5>" & _
                        "  Adjust the number of DTE in order to increase or decrease the DTE.  " & _
                        "<ul><li>Positive = increases DTE. </li> " & _
                        "<li>Negative = reduces DTE.</li>  " & _
                        "<ul> " & _
                        "<li>DTE Display: If there is an adjustment to the DTE it will be followed by the amount of the adjustment in parenthesis.</li>  " & _
                        "<li> " & _
                        "Option Sheets: The back color of the DTE turns green " & _
                        "</li>" & _
                        "</ul>  " & _
                        "<h5><u>Comments:</u></h5>  " & _
                        "<ul>" & _
                        "<li>There is a global adjust DTE in the main window:  This will change all adjust DTE simultaneously.</li>  " & _
                        "<li>A possible use is to take the weekend out earlier.</li>" & _
                        "</ul>  " & _
                        "<h5><u>Also Known As:</u></h5>  " & _
                        "<ul>" & _
                        "<li>DTE = Days to expiration.</li>" & _
                        "<li>DTE = Days to expiry.</li>" & _
                        "<li>Increases DTE = Adding time.</li>" & _
                        "<li>Reduces DTE =Subtracting time.</li>" & _
                        "</ul>", _
                        DisplayDecimals:=2, _
                        MaxValue:=1000.0, MinValue:=-1000.0, _
                        ValueIncrement:=1.0, _
                        CustomEditor:="CommitOnlyNumSpin", _
                        CustomGroup:="Time", Restorable:=False)> _
        <System.ComponentModel.DefaultValue(0.0)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.Model)> _
        Public Property AdjustDTE() As Double
            Get
                ' The attribute gives the editor a range of -1000 to 1000 in steps of 1, shown
                ' with two decimals. The getter and setter enforce no range, though, so a value
                ' set in code reaches the API configuration as is.
                Return moAPIConfig.AdjustDTE
            End Get
            Set(ByVal Value As Double)
                ' For example, setting 2.5 stores 2.5 on the wrapped object, and -1 is passed
                ' through the same way. There is no rounding to whole days here.
                moAPIConfig.AdjustDTE = Value
            End Set
        End Property

        ''' <summary>
        ''' Expiry Date Type
        ''' </summary>
        <PropertyConfig("Expiry Date Type", _
                        "<h4>EXPIRY DATE TYPE</h4><hr>" & _
                         "<h5><u>Details:</u></h5>" & _
                         "<ul>" & _
                         "<li>Last Trade Date = DTE are 0 on the last day of trading.</li>" & _
                         "<li>Settlement Date = DTE are 1 on the last day of trading.</li>" & _
                         "</ul>" & _
                         "<h5><u>AKA for DTE:</u></h5>" & _
                         "<ul>" & _
                         "<li>Days to expiration</li>" & _
                         "<li>Days to expiry</li>" & _
                         "</ul>", _
                         CustomGroup:="Time", _
                         Restorable:=False)> _
        <System.ComponentModel.DefaultValue(ExpirationDateType.SettlementDate)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.Model)> _
        Public Property ExpiryDateType() As ExpirationDateType
            Get
                ' Forwarded without conversion. The default declared for resetting is
                ' SettlementDate, not LastTradeDate.
                Return moAPIConfig.ExpiryDateType
            End Get
            Set(ByVal Value As ExpirationDateType)
                moAPIConfig.ExpiryDateType = Value
            End Set
        End Property

        ''' <summary>
        ''' DTE Calculation Type
        ''' </summary>
        <PropertyConfig("DTE Calculation Type", _
                        "<h4>DTE CALCULATION TYPE</h4>" & _
                         "<hr>" & _
                         "Select how the DTE are to be calculated." & _
                         "<h5><u>Details:</u></h5>" & _
                         "<ul>" & _
                         "<li><b>Calendar</b> = Count every day from today until expiration, which includes weekends. This is also known as a 7 day week.</li>" & _
                         "<br><li><b>Week Days Only</b> = Count every weekday between now and expiration, which excludes saturday and sunday. This is also known as a 5 day week.</li>" & _
                         "</ul>" & _
                         "<h5><u>AKA for DTE:</u></h5>" & _
                         "<ul>" & _
                         "<li>Days to expiration</li>" & _
                         "<li>Days to expiry</li>" & _
                         "</ul>", _
                         CustomGroup:="Time", _
                         Restorable:=False)> _
        <System.ComponentModel.DefaultValue(DaysToExpiryCalculationType.Calendar)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.Model)> _
        Public Property DTECalcType() As DaysToExpiryCalculationType
            Get
                ' Forwarded unchanged. The declared default is Calendar.
                Return moAPIConfig.DTECalcType
            End Get
            Set(ByVal Value As DaysToExpiryCalculationType)
                moAPIConfig.DTECalcType = Value
            End Set
        End Property

        ''' <summary>
        ''' Risk Free Interest Rate
        ''' </summary>
        <PropertyConfig("Interest Rate", "<h4>INTEREST RATE</h4>" & _
                         "<hr>" & _
                         "Risk free interest rate.", _
                         DisplayDecimals:=4, MaxValue:=1.0, MinValue:=0.0001, ValueIncrement:=0.0005, _
                         CustomGroup:="Interest Rate Components", Restorable:=False)> _
        <System.ComponentModel.DefaultValue(0.01)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.Model)> _
        Public Property RiskFreeRate() As Double
            Get
                ' The editor bounds are 0.0001 to 1.0 in 0.0005 steps, shown with four decimals,
                ' with a default of 0.01. As with every forwarding property, nothing here checks
                ' those bounds, so a zero or negative rate set in code reaches the API
                ' configuration.
                Return moAPIConfig.RiskFreeRate
            End Get
            Set(ByVal value As Double)
                moAPIConfig.RiskFreeRate = value
            End Set
        End Property

        ''' <summary>
        ''' Risk Free Interest Rate Type
        ''' </summary>
        <PropertyConfig("Interest Rate Type", "<h4>INTEREST RATE TYPE</h4>" & _
                         "<hr>" & _
                         "Risk free interest rate type." & _
                         "<h5><u>Details:</u></h5>" & _
                         "<ul>" & _
                         "<li>Continuous</li>" & _
                         "<li>Annual</li>" & _
                         "<li>Semi-Annual</li>" & _
                         "<li>Quarterly</li>" & _
                         "<li>Monthly</li>" & _
                         "</ul>", _
                         CustomGroup:="Interest Rate Components", Restorable:=False)> _
        <System.ComponentModel.DefaultValue(OptionsMath.ModelRateType.Annual)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.Model)> _
        Public Property RiskFreeRateType() As OptionsMath.ModelRateType
            Get
                ' The rate and its compounding type are separate properties forwarded
                ' independently, so changing one never adjusts the other.
                Return moAPIConfig.RiskFreeRateType
            End Get
            Set(ByVal value As OptionsMath.ModelRateType)
                moAPIConfig.RiskFreeRateType = value
            End Set
        End Property

        ''' <summary>
        ''' Cost of Carry Interest Rate 
        ''' </summary>
        <PropertyConfig("Cost of Carry", "<h4>COST OF CARRY RATE</h4>" & _
                         "<hr>" & _
                         " The cost of interest plus any additional costs.  Always compounded.", _
                         DisplayDecimals:=4, MaxValue:=1.0, MinValue:=0.0, ValueIncrement:=0.0005, _
                         CustomGroup:="Interest Rate Components", Restorable:=False)> _
        <System.ComponentModel.DefaultValue(0.0)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.Model)> _
        Public Property CostOfCarry() As Double
            Get
                ' The editor minimum here is 0, unlike RiskFreeRate whose minimum is 0.0001, so
                ' zero is a valid editor entry and is also the declared default.
                Return moAPIConfig.CostOfCarry
            End Get
            Set(ByVal value As Double)
                moAPIConfig.CostOfCarry = value
            End Set
        End Property

        ''' <summary>
        ''' Cost of Carry Interest Rate Type
        ''' </summary>
        <PropertyConfig("Cost of Carry Rate Type", "<h4>COST OF CARRY RATE TYPE</h4>" & _
                         "<hr>" & _
                         " The type of cost of carry rate that should be applied.", _
                         CustomGroup:="Interest Rate Components", Restorable:=False)> _
        <System.ComponentModel.DefaultValue(OptionsMath.ModelRateType.Annual)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.Model)> _
        Public Property CostOfCarryType() As OptionsMath.ModelRateType
            Get
                ' Forwarded unchanged and independent of CostOfCarry, mirroring the risk-free
                ' pair. Both rate types default to Annual.
                Return moAPIConfig.CostOfCarryType
            End Get
            Set(ByVal value As OptionsMath.ModelRateType)
                moAPIConfig.CostOfCarryType = value
            End Set
        End Property

        ''' <summary>
        ''' Determines which delta to use.
        ''' </summary>
        <PropertyConfig("Hedge Method (Delta)", "<h4>HEDGE METHOD</h4>" & _
                         "<hr>" & _
                         " Select the method to be used for hedging.  Generally if the float rate is not zero use iterative delta.", _
                         CustomGroup:="Hedge Type", Restorable:=False)> _
        <System.ComponentModel.DefaultValue(HedgeDeltaType.IterativeDelta)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.Model)> _
        Public Property HedgeType() As HedgeDeltaType
            Get
                ' Forwarded unchanged. The declared default is IterativeDelta.
                Return moAPIConfig.HedgeType
            End Get
            Set(ByVal value As HedgeDeltaType)
                moAPIConfig.HedgeType = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the Iterative Delta Run Steps or the Rate for An Iterative Delta
        ''' </summary>
        ''' <value>Integer</value>
        ''' <returns>Integer</returns>
        <PropertyConfig("Rate", "<h4>RATE FOR ITERATIVE DELTA</h4>" & _
                        "<hr>" & _
                        "Set the number of futures ticks for the iterative delta.  Iterative delta is used to offset the slide of volatility derived from futures movement and probability of ending in the money. " & _
                        "<h5><u>Example:</u></h5> " & _
                        "<ul><li> If rate = 40 and the minimum futures tick is .25:  the iteration would be (40*.25) = 10. ", _
                        MinValue:=1.0, MaxValue:=50000.0, ValueIncrement:=1.0, DisplayDecimals:=0, _
                        CustomEditor:="CommitOnlyNumSpin", CustomGroup:="Hedge Type", Restorable:=False)> _
        <System.ComponentModel.DefaultValue(25)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.Model)> _
        Public Property IterativeDeltaRun() As Integer
            Get
                ' Integer end to end, so the editor shows zero decimals. The editor range is 1 to
                ' 50000 with a default of 25, and neither bound is checked when the value is set
                ' in code.
                Return moAPIConfig.IterativeDeltaRun
            End Get
            Set(ByVal value As Integer)
                moAPIConfig.IterativeDeltaRun = value
            End Set
        End Property

        ''' <summary>
        ''' The only model property without a summary block. Its editor steps by 25 between 0 and
        ''' 1000000, and its declared default is 25.0. Like the other model properties, it is
        ''' forwarded without checks.
        ''' </summary>
        <PropertyConfig("Basis Cash", "<h4>Basis Cash</h4>" & _
                         "<hr>" & _
                         " The cash amount used for basis volatility in Bachelier model. For example, in Eurodollars, a basis point is $25." & _
                         " The volatiltiy will represent the number of $25 increments (aka basis points) fed into the model." & _
                         " Soybean CSO example: If you want to format volatility for 1 cent, you set the basis to $50," & _
                         " since that is the cash value of a 1 cent change in the spread.", DisplayDecimals:=2, MaxValue:=1000000, MinValue:=0, ValueIncrement:=25, _
                         CustomGroup:="Other Model Components", Restorable:=False)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.Model)> _
        <System.ComponentModel.DefaultValue(25.0)> _
        Public Property BasisCash() As Double
            Get
                Return moAPIConfig.BasisCash
            End Get
            Set(ByVal value As Double)
                ' Written straight to the API configuration. For example, 50 replaces the default
                ' 25 with no scaling applied.
                moAPIConfig.BasisCash = value
            End Set
        End Property

        ''' <summary>
        ''' name of the configurable
        ''' </summary>
        Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
            Get
                ' A fixed string, the same for every instance, so it cannot tell two series apart.
                ' ObjectId does that.
                Return "Settings"
            End Get
        End Property
        ''' <summary>
        ''' Unique Id of the configurable
        ''' </summary>
        Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
            Get
                ' String form of the per-instance Guid. It stays the same for the object's
                ' lifetime.
                Return mConfigId.ToString
            End Get
        End Property

        ''' <summary>
        ''' Category 
        ''' </summary>
        Public ReadOnly Property Category() As String Implements IConfigurable.Category
            Get
                ' A constant category shared by every SeriesConfig instance.
                Return "Model"
            End Get
        End Property

        ''' <summary>
        ''' Returns False for every property name, including unknown ones. No instance state affects
        ''' the answer.
        ''' </summary>
        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.FilterProperty
            Return False
        End Function

        ''' <summary>
        ''' Returns True for every property name, so this class never reports any property as
        ''' disabled.
        ''' </summary>
        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.IsEnabled
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Volatility Skew Controls config
    ''' </summary>
    ''' <remarks>
    ''' The properties for this class are initialized in Series.VolatilitySkewControl property
    ''' </remarks>
    <DALLEDEX.T4Grid.Configuration.Configurable("Profile Skew Controls", "User configurable settings.")> _
    Public Class VolatilitySkewConfig
        Implements IConfigurable

        ''' <summary>
        ''' Each skew control keeps three values: its current value, the value it replaced at the
        ''' last assignment, and the difference between them. Every setter keeps net = current -
        ''' last, and Reset zeroes all three together. The properties of this class are tagged with
        ''' the ProfileSkew kind of SeriesChange.
        ''' </summary>
        Private mdblUpSide As Double = 0.0, mdblLastUpside As Double = 0.0, mdblNetUpsideChange As Double = 0.0
        Private mdblDownSide As Double = 0.0, mdblLastDownside As Double = 0.0, mdblNetDownsideChange As Double = 0.0
        Private mdblTilt As Double = 0.0, mdblLastTilt As Double = 0.0, mdblNetTiltChange As Double = 0.0
        Private mdblWidth As Double = 0.0, mdblLastWidth As Double = 0.0, mdblNetWidthChange As Double = 0.0
        ''' <summary>
        ''' HShift's triple is Integer rather than Double. Within the editor range of -10000 to
        ''' 10000, the largest possible difference is 20000, well inside Integer.
        ''' </summary>
        Private mintHShift As Integer = 0, mintLastHShift As Integer = 0, mintNetHShiftChange As Integer = 0
        Private mdblVShift As Double = 0.0, mdblLastVShift As Double = 0.0, mdblNetVShiftChange As Double = 0.0
        ''' <summary>
        ''' Created together with this object, so Increments is never Nothing unless a caller
        ''' assigns Nothing. Reset leaves this object untouched.
        ''' </summary>
        Private moVolSkewIncrementConfig As New VolatilitySkewIncrementConfig
        ''' <summary>
        ''' Not part of any value, last and net triple, and Reset does not clear it, so an enabled
        ''' pivot stays enabled after a reset.
        ''' </summary>
        Private mblnEnablePivotPoint As Boolean = False
        ''' <summary>
        ''' Cleared by Reset, unlike the enable flag.
        ''' </summary>
        Private mdblPivotCash As Double = 0.0

        ''' <summary>
        ''' A per-instance Guid, as in SeriesConfig. It backs ObjectId and is never persisted here.
        ''' </summary>
        Private mConfigId As Guid = Guid.NewGuid()

        ''' <summary>
        ''' Does nothing beyond the field initializers, so every control starts at zero with no
        ''' recorded change.
        ''' </summary>
        Public Sub New()

        End Sub
        ''' <summary>
        ''' VShift
        ''' </summary>
        <PropertyConfig("Change All Vols", "<h4>CHANGE ALL VOLATILITIES</h4>  " & _
                         "Simultaneously change all the volatilities for this expiry.", _
                     DisplayDecimals:=4, MaxValue:=9999.9999, MinValue:=-9999.9999, ValueIncrement:=0.0001, _
                     CustomEditor:="VShiftEditor", CustomGroup:="Vol Skew Controls", Restorable:=False)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.ProfileSkew)> _
        <System.ComponentModel.DefaultValue(0.0001)> _
        Public Property VShift() As Double
            Get
                ' Returns the stored value only. This class wraps no API object and keeps all of
                ' its state itself.
                Return mdblVShift

            End Get
            Set(ByVal value As Double)
                ' The order matters. The old value must be captured before the field is
                ' overwritten, otherwise last would equal current and the net change would always
                ' be zero.
                mdblLastVShift = mdblVShift
                mdblVShift = value
                ' Net change is measured against the previous assignment only and is not
                ' accumulated. Setting 0.02 and then 0.05 gives net 0.03, and setting 0.05 again
                ' gives net 0. A reader that polls slowly sees only the latest step.
                mdblNetVShiftChange = mdblVShift - mdblLastVShift
            End Set
        End Property


        ''' <summary>
        ''' No Restorable argument here, unlike the skew controls. The flag is stored as given, with
        ''' no value, last and net tracking.
        ''' </summary>
        <PropertyConfig("Enable Pivot Point", "<h4>ENABLE PIVOT POINT</h4>" & _
                         "<hr>" & _
                         " Enabling the pivot point allows the slopes to be changed from a specific strike.", _
                         CustomGroup:="Vol Skew Controls")> _
        <System.ComponentModel.DefaultValue(False)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.ProfileSkew)> _
        Public Property EnablePivotPoint() As Boolean
            Get
                Return mblnEnablePivotPoint
            End Get
            Set(ByVal value As Boolean)
                ' Toggling the flag does not touch PivotCash. The two fields are independent.
                mblnEnablePivotPoint = value
            End Set
        End Property

        ''' <summary>
        ''' Uses a strike editor rather than a numeric spin and declares no range. The value is
        ''' stored as given and no change history is kept for it.
        ''' </summary>
        <PropertyConfig("Pivot Point", "<h4>PIVOT PRICE</h4>" & _
                         "<hr>" & _
                         " ", _
                         CustomEditor:="StrikeEditor", CustomGroup:="Vol Skew Controls")> _
        <System.ComponentModel.DefaultValue(0.0)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.ProfileSkew)> _
        Public Property PivotCash() As Double
            Get
                Return mdblPivotCash

            End Get
            Set(ByVal value As Double)
                mdblPivotCash = value
            End Set
        End Property

        ''' <summary>
        ''' UpSide
        ''' </summary>
        <PropertyConfig("Upside", "<h4>UPSIDE SKEW CHANGE</h4> " & _
                         "Change all the strikes' volatilities above the reference price.", _
                     DisplayDecimals:=5, MaxValue:=0.05, MinValue:=-0.05, ValueIncrement:=0.00001, _
                     CustomEditor:="UpSideEditor", CustomGroup:="Vol Skew Controls", Restorable:=False)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.ProfileSkew)> _
        <System.ComponentModel.DefaultValue(0.00001)> _
        Public Property UpSide() As Double
            Get
                ' Returns only the current value. Callers that need the size of the last edit read
                ' NetUpSideChange instead.
                Return mdblUpSide
            End Get
            Set(ByVal value As Double)
                ' Captures the outgoing value first, for the same reason as in VShift.
                mdblLastUpside = mdblUpSide
                mdblUpSide = value
                ' For example, going from 0.00002 to -0.00001 leaves last at 0.00002 and net at
                ' -0.00003. The sign of net shows the direction of the edit.
                mdblNetUpsideChange = mdblUpSide - mdblLastUpside
            End Set

        End Property

        ''' <summary>
        ''' DownSide
        ''' </summary>
        <PropertyConfig("Downside", "<h4>DOWNSIDE SKEW CHANGE</h4> " & _
                         "Change all the strikes' volatilities below the reference price.", _
                     DisplayDecimals:=5, MaxValue:=0.05, MinValue:=-0.05, ValueIncrement:=0.00001, _
                     CustomEditor:="DownSideEditor", CustomGroup:="Vol Skew Controls", Restorable:=False)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.ProfileSkew)> _
        <System.ComponentModel.DefaultValue(0.00001)> _
        Public Property DownSide() As Double
            Get
                Return mdblDownSide
            End Get
            Set(ByVal value As Double)
                ' Same capture, overwrite and difference sequence as UpSide. Each control's triple
                ' is independent, so editing DownSide never changes the upside net change.
                mdblLastDownside = mdblDownSide
                mdblDownSide = value
                mdblNetDownsideChange = mdblDownSide - mdblLastDownside
            End Set
        End Property


        ''' <summary>
        ''' Tilt 
        ''' </summary>
        <PropertyConfig("Tilt", "<h4>TILT SKEW CHANGE</h4> " & _
                         " Tilt the skew clockwise or counterwise.", _
                     DisplayDecimals:=5, MaxValue:=0.05, MinValue:=-0.05, ValueIncrement:=0.00001, _
                     CustomEditor:="TiltEditor", CustomGroup:="Vol Skew Controls", Restorable:=False)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.ProfileSkew)> _
        <System.ComponentModel.DefaultValue(0.00001)> _
        Public Property Tilt() As Double
            Get
                Return mdblTilt
            End Get
            Set(ByVal value As Double)
                mdblLastTilt = mdblTilt
                mdblTilt = value
                ' Assigning the current value again records a net change of 0. A repeated write
                ' therefore erases the record of the previous edit.
                mdblNetTiltChange = mdblTilt - mdblLastTilt
            End Set
        End Property

        ''' <summary>
        ''' Increase or decrease the width of the skew
        ''' </summary>
        <PropertyConfig("Width", "<h4>WIDTH CHANGE</h4>" & _
                         " Widen or narrow the skew.", _
                     DisplayDecimals:=5, MaxValue:=0.05, MinValue:=-0.05, ValueIncrement:=0.00001, _
                     CustomEditor:="WidthEditor", CustomGroup:="Vol Skew Controls", Restorable:=False)> _
        <System.ComponentModel.DefaultValue(0.00001)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.ProfileSkew)> _
        Public Property Width() As Double
            Get
                Return mdblWidth
            End Get
            Set(ByVal value As Double)
                ' Same three-step sequence. Width shares the -0.05 to 0.05 editor range of the
                ' other slope controls, and the setter itself checks no range.
                mdblLastWidth = mdblWidth
                mdblWidth = value
                ' For example, going from 0.001 to 0.0015 gives net 0.0005. Because the
                ' subtraction is done in Double, the result may carry tiny rounding residue.
                mdblNetWidthChange = mdblWidth - mdblLastWidth
            End Set
        End Property

        ''' <summary>
        ''' HShift 
        ''' </summary>
        <PropertyConfig("Shift", "<h4>SHIFT</h4>" & _
                         " Shift the skew to the right or left by one strike increment.", _
                     DisplayDecimals:=0, MaxValue:=10000.0, MinValue:=-10000.0, ValueIncrement:=1.0, _
                     CustomEditor:="HShiftEditor", CustomGroup:="Vol Skew Controls", Restorable:=False)> _
        <System.ComponentModel.DefaultValue(0)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.ProfileSkew)> _
        Public Property HShift() As Integer
            Get
                Return mintHShift
            End Get
            Set(ByVal value As Integer)
                ' Integer version of the same sequence. Going from 3 to -2 leaves last at 3 and
                ' net at -5, and no fractional shift can be stored.
                mintLastHShift = mintHShift
                mintHShift = value
                mintNetHShiftChange = mintHShift - mintLastHShift
            End Set
        End Property

        ''' <summary>
        ''' Increments for the upside, downside, tilt, and width
        ''' </summary>
        <PropertyConfig("Increments", "<h4>INCREMENTS</h4> " & _
                         "Set the increments for the volatility skew controls", _
                     CustomGroup:="Vol Skew Controls", Restorable:=False)> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.ProfileSkew)> _
        Public Property Increments() As VolatilitySkewIncrementConfig
            Get
                ' Returns the live instance, not a copy. Edits made through the returned object
                ' change this configuration's increments directly.
                Return moVolSkewIncrementConfig
            End Get
            Set(ByVal value As VolatilitySkewIncrementConfig)
                ' Replaces the reference outright. Nothing is accepted and would then be returned
                ' by the getter.
                moVolSkewIncrementConfig = value
            End Set
        End Property

        ''' <summary>
        ''' Net Upside change since the last reset
        ''' </summary>
        Public ReadOnly Property NetUpSideChange() As Double
            Get
                ' Reflects only the most recent UpSide assignment. It is 0 before any assignment
                ' and after Reset.
                Return mdblNetUpsideChange
            End Get
        End Property

        ''' <summary>
        ''' Net Downside change since the last reset
        ''' </summary>
        Public ReadOnly Property NetDownSideChange() As Double
            Get
                ' Difference between the last two DownSide assignments, or 0 after Reset.
                Return mdblNetDownsideChange
            End Get
        End Property

        ''' <summary>
        ''' Net Tilt change since the last reset
        ''' </summary>
        Public ReadOnly Property NetTiltChange() As Double
            Get
                ' Difference between the last two Tilt assignments, or 0 after Reset.
                Return mdblNetTiltChange
            End Get
        End Property

        ''' <summary>
        ''' Net Width change since the last reset
        ''' </summary>
        Public ReadOnly Property NetWidthChange() As Double
            Get
                ' Difference between the last two Width assignments, or 0 after Reset.
                Return mdblNetWidthChange
            End Get
        End Property

        ''' <summary>
        ''' Net Shift change since the last reset
        ''' </summary>
        Public ReadOnly Property NetHShiftChange() As Integer
            Get
                ' An Integer difference of the last two HShift values, for example -5 after moving
                ' from 3 to -2.
                Return mintNetHShiftChange
            End Get
        End Property
        ''' <summary>
        ''' Net VShift change since the last reset
        ''' </summary>
        Public ReadOnly Property NetVShiftChange() As Double
            Get
                ' Difference between the last two VShift assignments, or 0 before any assignment
                ' and after Reset.
                Return mdblNetVShiftChange
            End Get
        End Property

        ''' <summary>
        ''' Reset all config properties to zero
        ''' </summary>
        Public Sub Reset()
            ' Zeroes value, last and net together, so net = value - last still holds afterwards.
            ' The first assignment after a reset then records the full new value as the net
            ' change: setting UpSide to 0.004 gives net 0.004.
            mdblUpSide = 0.0 : mdblLastUpside = 0.0 : mdblNetUpsideChange = 0.0
            mdblDownSide = 0.0 : mdblLastDownside = 0.0 : mdblNetDownsideChange = 0.0
            mdblTilt = 0.0 : mdblLastTilt = 0.0 : mdblNetTiltChange = 0.0
            mdblWidth = 0.0 : mdblLastWidth = 0.0 : mdblNetWidthChange = 0.0
            mintHShift = 0 : mintLastHShift = 0 : mintNetHShiftChange = 0
            mdblVShift = 0.0 : mdblLastVShift = 0.0 : mdblNetVShiftChange = 0.0
            ' PivotCash is cleared, but EnablePivotPoint and the Increments object keep their
            ' values, so a reset neither restores the step sizes nor turns the pivot off.
            mdblPivotCash = 0.0
        End Sub


        ''' <summary>
        ''' name of the configurable
        ''' </summary>
        Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
            Get
                ' Each of the three configurables reports its own fixed name, and this one differs
                ' from the increments class's name.
                Return "VolatilitySkewControlConfig"
            End Get
        End Property

        Public ReadOnly Property ObjectId() As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectId
            Get
                ' String form of this instance's Guid, fixed for the object's lifetime.
                Return mConfigId.ToString
            End Get
        End Property

        ''' <summary>
        ''' Category for the Configurable
        ''' </summary>
        Public ReadOnly Property Category() As String Implements IConfigurable.Category
            Get
                ' A constant category. The increments class reports a different one.
                Return "Volatility and Skew Controls"
            End Get
        End Property

        ''' <summary>
        ''' Returns False for every property name, regardless of state.
        ''' </summary>
        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.FilterProperty
            Return False
        End Function

        ''' <summary>
        ''' Returns True for every property name, so no skew control is reported as disabled.
        ''' </summary>
        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.IsEnabled
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Volatility spin increment config
    ''' </summary>
    ''' <remarks>
    ''' The properties for this class are initialized in Series.VolatilityIncrement property
    ''' </remarks>
    <DALLEDEX.T4Grid.Configuration.Configurable("Profile Skew Increments", "User configurable settings.")> _
    Public Class VolatilitySkewIncrementConfig
        Implements IConfigurable

        ''' <summary>
        ''' The initial values equal the DefaultValue attributes on the matching properties, so a
        ''' new instance already holds the declared defaults. These properties are tagged with the
        ''' Profile kind of SeriesChange, not ProfileSkew.
        ''' </summary>
        Private mdblVolatilityIncrement As Double = 0.001
        Private mdblUpSideIncrement As Double = 0.00001
        Private mdblDownSideIncrement As Double = 0.00001
        Private mdblTiltIncrement As Double = 0.00001
        Private mdblWidthIncrement As Double = 0.00001

        ''' <summary>
        ''' A per-instance Guid that backs ObjectId. It is not persisted here.
        ''' </summary>
        Private mConfigId As Guid = Guid.NewGuid()

        ''' <summary>
        ''' No setup beyond the field initializers.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Volatility Change Increment
        ''' </summary>
        <PropertyConfig("Volatility Increment", "<h4>VOLATILITY CHANGE INCREMENT</h4>" & _
                         "<hr>" & _
                         "Set the increment for the amount of volatility change for this month. " & _
                         "<h5><u>Details:</u></h5>" & _
                         "<ul>" & _
                         "<li>It is applied using the up and down arrows associated with volatility change. </li>" & _
                         "<li>The increment is applied to all strikes in the month.</li>" & _
                         "</ul>", _
                         DisplayDecimals:=4, MaxValue:=0.5, MinValue:=0.0001, ValueIncrement:=0.0001, _
                         CustomGroup:="Vol Skew Controls")> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.Profile)> _
        <System.ComponentModel.DefaultValue(0.001)> _
        Public Property VolatilityIncrement() As Double
            Get
                Return mdblVolatilityIncrement
            End Get
            Set(ByVal value As Double)
                ' Stored as given. The editor range of 0.0001 to 0.5 is not enforced here, so a
                ' zero or negative step can be set from code.
                mdblVolatilityIncrement = value
            End Set
        End Property

        ''' <summary>
        ''' UpSide Skew Increment
        ''' </summary>
        <PropertyConfig("Up Side Increment", "<h4>UP SIDE SKEW CHANGE INCREMENT</h4>" & _
                         "<hr>" & _
                         "Set the increment for the amount of up side strikes' volatility change for this month. " & _
                         "<h5><u>Details:</u></h5>" & _
                         "<ul>" & _
                         "<li>It is applied using the up and down arrows associated with volatility change. </li>" & _
                         "<li>The increment is applied to all strikes to the up side in the month.</li>" & _
                         "</ul>", _
                         DisplayDecimals:=5, MaxValue:=0.05, MinValue:=0.00001, ValueIncrement:=0.00001, _
                         CustomGroup:="Vol Skew Controls")> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.Profile)> _
        <System.ComponentModel.DefaultValue(0.00001)> _
        Public Property UpSideIncrement() As Double
            Get
                Return mdblUpSideIncrement
            End Get
            Set(ByVal value As Double)
                ' Stored without checks. The 0.00001 to 0.05 editor range matches the range of the
                ' UpSide control itself.
                mdblUpSideIncrement = value
            End Set
        End Property

        <PropertyConfig("Down Side Increment", "<h4>DOWN SIDE SKEW CHANGE INCREMENT</h4>" & _
                         "<hr>" & _
                         "Set the increment for the amount of down side strikes' volatility change for this month. " & _
                         "<h5><u>Details:</u></h5>" & _
                         "<ul>" & _
                         "<li>It is applied using the up and down arrows associated with volatility change. </li>" & _
                         "<li>The increment is applied to all strikes to the down side in the month.</li>" & _
                         "</ul>", _
                         DisplayDecimals:=5, MaxValue:=0.05, MinValue:=0.00001, ValueIncrement:=0.00001, _
                         CustomGroup:="Vol Skew Controls")> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.Profile)> _
        <System.ComponentModel.DefaultValue(0.00001)> _
        Public Property DownSideIncrement() As Double
            Get
                Return mdblDownSideIncrement
            End Get
            Set(ByVal value As Double)
                ' Stored without checks. The editor range and default match UpSideIncrement, but
                ' the two are independent fields.
                mdblDownSideIncrement = value
            End Set
        End Property

        <PropertyConfig("Tilt Increment", "<h4>TILT SKEW CHANGE INCREMENT</h4>" & _
                         "<hr>" & _
                         "Set the increment for the amount in volatility change to tilt the skew clockwise and counter clockwise for this month. " & _
                         "<h5><u>Details:</u></h5>" & _
                         "<ul>" & _
                         "<li>It is applied using the up and down arrows associated with increment change. </li>" & _
                         "<li>The increment is applied to all strikes in the month.</li>" & _
                         "</ul>", _
                         DisplayDecimals:=5, MaxValue:=0.05, MinValue:=0.00001, ValueIncrement:=0.00001, _
                         CustomGroup:="Vol Skew Controls")> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.Profile)> _
        <System.ComponentModel.DefaultValue(0.00001)> _
        Public Property TiltIncrement() As Double
            Get
                Return mdblTiltIncrement
            End Get
            Set(ByVal value As Double)
                ' Stored without checks. The editor minimum of 0.00001 is the same as the default.
                mdblTiltIncrement = value
            End Set
        End Property

        ''' <summary>
        ''' Increment the Widen and narrow the skew
        ''' </summary>
        <PropertyConfig("Width Increment", "<h4>WIDTH CHANGE INCREMENT</h4>" & _
                         "<hr>" & _
                         "Set the increment for the amount in volatility change for increasing and decreasing the skew for this month. " & _
                         "<h5><u>Details:</u></h5>" & _
                         "<ul>" & _
                         "<li>It is applied using the up and down arrows associated with increment change. </li>" & _
                         "<li>The increment is applied to all strikes in the month.</li>" & _
                         "</ul>", _
                         DisplayDecimals:=5, MaxValue:=0.05, MinValue:=0.00001, ValueIncrement:=0.00001, _
                         CustomGroup:="Vol Skew Controls")> _
        <ModelManagement.SeriesChange(modOptions.SeriesChange.Profile)> _
        <System.ComponentModel.DefaultValue(0.00001)> _
        Public Property WidthIncrement() As Double
            Get
                Return mdblWidthIncrement
            End Get
            Set(ByVal value As Double)
                ' Stored without checks, like the other three skew increments.
                mdblWidthIncrement = value
            End Set
        End Property

        ''' <summary>
        ''' Overridden so the object's text comes from a resource lookup keyed by this type and the
        ''' given string, rather than the type name that Object.ToString would return.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ResourceManager.GetResourceString(Me.GetType(), "Click to edit...")
        End Function

        ''' <summary>
        ''' name of the configurable
        ''' </summary>
        Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
            Get
                ' A fixed name that differs from the skew-control class's, so the two
                ' configurables can be told apart by name.
                Return "VolatilitySkewConfig"
            End Get
        End Property

        Public ReadOnly Property ObjectId() As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectId
            Get
                ' String form of this instance's Guid, so two increment objects never share an id.
                Return mConfigId.ToString
            End Get
        End Property

        Public ReadOnly Property Category() As String Implements IConfigurable.Category
            Get
                ' A constant category, distinct from the skew-control class's.
                Return "Volatility and Skew Config"
            End Get
        End Property

        ''' <summary>
        ''' Returns False for every property name.
        ''' </summary>
        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.FilterProperty
            Return False
        End Function

        ''' <summary>
        ''' Returns True for every property name.
        ''' </summary>
        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.IsEnabled
            Return True
        End Function
    End Class

End Namespace
