' Shows one strike's volatility in an option-sheet grid cell, and holds the user settings for the
' volatility chart and profile. The cell checks its inputs and subscribes to the
' DynamicDataHandler's Changed event. It then works out its text and colours again on each display
' request, from the handler's profile, the at-the-money cash and shared display settings. An
' at-the-money change makes the cell call OnUpdated, and Dispose removes the subscription. The
' settings class is mostly attributed auto-properties for the configuration editor; the
' volatility-range setters clamp their values, and the two DTE properties read and write the
' profile's own Config.
Imports System.Collections.Immutable

Imports DALLEDEX.T4Screen2.Settings
Imports DALLEDEX.T4Screen2.OptionSheet.Config
Imports DALLEDEX.T4Screen2.OptionSheet.EventArgs
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration

Namespace OptionSheet.CellItems
''' <summary>
''' Displays Volatility for an Option Month Strike.
''' </summary>
Friend Class CellVolatilityItem
    Inherits SheetCellItem
    Implements IDisposable

    ''' <summary>
    ''' Strike price in cash units. Init refuses an empty value, so after construction it always has
    ''' one; it is passed to GetVolatility and IsStrikeAtTheMoney.
    ''' </summary>
    Private mdblStrikeCash As Double?
    Private msDisplayValue As String = ""
    Private moConfig As SheetConfig

    Private WithEvents moContract As DALLEDEX.APIPlus.Contract


    ''' <summary>
    ''' Shared source of the volatility profile and the at-the-money cash. Init subscribes to its
    ''' Changed event and Dispose unsubscribes.
    ''' </summary>
    Private moDynamicDataHandler As DynamicDataHandler

    ''' <summary>
    ''' Once set, the display methods stop touching the handler and the event handler does nothing.
    ''' </summary>
    Private mbIsDisposed As Boolean = False

    ''' <summary>
    ''' The base constructor runs first, then Init. Any invalid argument throws from Init before the
    ''' Changed subscription is made.
    ''' </summary>
    Public Sub New(grid As T4Grid.T4Grid, poDynamicDataHandler As DynamicDataHandler,
                   poStrikeCash As Double?,
                   poConfig As SheetConfig, piRow As Integer, piCol As Integer)
        MyBase.New(grid, piRow, piCol)
        Init(poDynamicDataHandler, poStrikeCash, poConfig)
    End Sub

    ''' <summary>
    ''' All four checks run before any field is assigned or any handler is attached. A rejected
    ''' argument therefore leaves no subscription holding a reference to a half-built cell.
    ''' </summary>
    Private Sub Init(poDynamicDataHandler As DynamicDataHandler, poStrikeCash As Double?, poConfig As SheetConfig)

        If poDynamicDataHandler Is Nothing Then
            Throw New Exception("CellVolatilityItem::Init poDynamicDataHandler cannot be nothing")
        End If

        ' A precondition on the handler itself: it must already carry a contract expiry before a
        ' volatility cell can be built for it.
        If poDynamicDataHandler.ContractExpiry Is Nothing Then
            Throw New Exception("CellVolatilityItem::Init ContractExpiry cannot be nothing")
        End If

        If Not poStrikeCash.HasValue Then
            Throw New Exception("CellVolatilityItem::Init poStrikeCash must have a value")
        End If

        If poConfig Is Nothing Then
            Throw New Exception("CellVolatilityItem::Init poConfig cannot be nothing")
        End If

        moConfig = poConfig
        mdblStrikeCash = poStrikeCash
        moDynamicDataHandler = poDynamicDataHandler

        ' This subscription keeps the handler holding a reference to the cell until Dispose
        ' removes it.
        AddHandler moDynamicDataHandler.Changed, AddressOf moDynamicDataHandler_Changed
    End Sub


    ''' <summary>
    ''' Dispose is idempotent: a second call returns at once. After disposal the text override
    ''' writes an empty string and the style override keeps only the plain volatility format.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        If (mbIsDisposed) Then Return
        mbIsDisposed = True

        ' Guards the RemoveHandler call in case the handler field was never assigned.
        If moDynamicDataHandler IsNot Nothing Then
            RemoveHandler moDynamicDataHandler.Changed, AddressOf moDynamicDataHandler_Changed
        End If

    End Sub

    ''' <summary>
    ''' The value is recomputed on every display request from current profile data and is not
    ''' cached. The cell shows empty text when it is disposed or when no volatility is available.
    ''' </summary>
    Overrides Sub OnCustomizeDisplayText(grid As T4Grid.T4Grid, e As CustomFormatTextEventArgs)
        MyBase.OnCustomizeDisplayText(grid, e)

        Try

            Dim strValue As String = ""

            If Not mbIsDisposed Then

                ' Volatility comes from the profile's calculator for this strike, relative to the
                ' current at-the-money cash. A result with no value leaves strValue empty.
                Dim vol As Double? = moDynamicDataHandler.Profile.VolCalc.GetVolatility(mdblStrikeCash, moDynamicDataHandler.AtTheMoneyCash)

                If vol.HasValue Then

                    ' Precision comes from the global options format string. For example, with a
                    ' format of "{0:0.0000}", a volatility of 0.253417 shows as "0.2534".
                    strValue = String.Format(SharedSettingsHost.Instance.OptionsGlobalSettings.VolatilityPrecisionFullFormat, vol.Value)
                End If


            End If

            ' Assigned even when empty, so a disposed cell or one with no volatility shows blank
            ' instead of earlier text.
            e.FormattedValue = strValue

        Catch ex As Exception
            ' Any failure is traced and swallowed. In that case this method does not assign
            ' FormattedValue.
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Base styling is applied first, then the volatility format from shared settings. The font
    ''' size is scaled by the sheet zoom: size 9 at zoom 1.5 gives 13.5.
    ''' </summary>
    Overrides Sub OnCustomizeDisplayStyle(grid As T4Grid.T4Grid, e As CustomCellStyleEventArgs)
        MyBase.OnCustomizeDisplayStyle(grid, e)
        Dim fZoomFactor As Double = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OptionSheetZoom
        With e.Style


            .BackColor = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.VolatilityFormat.BackColor
            .ForeColor = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.VolatilityFormat.FontColor
            .FontSize = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.VolatilityFormat.FontSize * fZoomFactor
            .FontStyle = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.VolatilityFormat.FontStyle

            ' The at-the-money check needs the handler, so it is skipped after disposal.
            If Not mbIsDisposed Then

                ' For the at-the-money strike only the back and fore colours are replaced with the
                ' ATM format. Font size and style stay as set above.
                If moDynamicDataHandler.IsStrikeAtTheMoney(mdblStrikeCash) Then

                    .BackColor = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.GreekATMFormat.BackColor
                    .ForeColor = SharedSettingsHost.Instance.DisplaySettings.SheetFormats.GreekATMFormat.FontColor

                End If


            End If


        End With

    End Sub


    ''' <summary>
    ''' Only at-the-money changes are acted on. The ATM cash feeds both the GetVolatility call and
    ''' the ATM colouring, so either may now differ.
    ''' </summary>
    Private Sub moDynamicDataHandler_Changed(sender As Object, e As DynamicDataChangedEventArgs)
        ' Ignores an event that is delivered after Dispose has run.
        If mbIsDisposed Then Return

        If (e.AtTheMoneyChanged) Then Me.OnUpdated()

    End Sub


End Class
End Namespace

Namespace OptionSheet.Config
''' <summary>
''' User definable volatility chart options.
''' </summary>
<DALLEDEX.T4Grid.Configuration.ConfigurableAttribute("Profile Advanced", "User configurable settings.")>
Class ProfileAdvancedConfig
    Implements DALLEDEX.T4Grid.Configuration.IConfigurable

#Region "Fields"

    ''' <summary>
    ''' A new identifier is made for each instance, so ObjectId differs between two instances even
    ''' with identical settings.
    ''' </summary>
    Private mConfigId As Guid = Guid.NewGuid()

#End Region

#Region "IConfigurable"

    Private ReadOnly Property ObjectName As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectName
        Get
            Return "VolatilityAdvancedConfig"
        End Get
    End Property

    Private ReadOnly Property ObjectId As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectId
        Get
            Return mConfigId.ToString()
        End Get
    End Property

    Private ReadOnly Property Category As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.Category
        Get
            Return "Advanced"
        End Get
    End Property

    ''' <summary>
    ''' No property is filtered out. Together with IsEnabled always returning True, every attributed
    ''' property is shown and editable.
    ''' </summary>
    Public Function FilterProperty(propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.FilterProperty

        Return False

    End Function

    Public Function IsEnabled(propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.IsEnabled

        Return True

    End Function

#End Region

    ''' <summary>
    ''' Each setting carries its editor label, HTML help text and group in PropertyConfig, and is
    ''' tagged SeriesChange.Advanced. DefaultValue mirrors the field initializer.
    ''' </summary>
    <PropertyConfig("Enable Selected Strike ", "<h4>ENABLE SELECTED STRIKE</h4><hr> Enable the ability to select which strike's detailed information to display.",
                      CustomGroup:="Show On Chart")>
    <System.ComponentModel.DefaultValue(True)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property EnableStrikeSelected As Boolean = True

    <PropertyConfig("Strike Selected ", "<h4>SELECTED STRIKE</h4><hr> The strike that was selected to display the detailed strike information . ",
                      CustomEditor:="StrikeEditor",
                      CustomGroup:="Show On Chart")>
    <System.ComponentModel.DefaultValue(0.0)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property StrikeSelectedCash As Double = 0.0

    <PropertyConfig("Base Skew Price", "<h4>DISPLAY THE BASE PRICE AND FLOATED BASE PRICE</h4><hr> Show the base price and floated base price on the volatility chart. " _
                            & "<ul><li> Base Price = dashed gray line.</li>  <li> Floated Base Price = dashed dot dot black line .</li></ul> ",
                      CustomGroup:="Show On Chart")>
    <System.ComponentModel.DefaultValue(False)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property ShowBase As Boolean = False

    <PropertyConfig("Theoretical Vol Points", "<h4>THEORETICAL VOL POINTS</h4><hr> " &
                      "Show each theoretical volatility point on the theoretical skew.  Each point is represneted as a black circle.",
                      CustomGroup:="Show On Chart")>
    <System.ComponentModel.DefaultValue(True)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property ShowTheoPoints As Boolean = True


    <PropertyConfig("Original Theoretical Skew", "<h4>ORIGINAL THEORETICAL SKEW</h4><hr> Show the theoretical skew prior to being manipulated.  This allows the ability to see the " _
                            & "differences in the adjusted skew and the original skew. <ul><li>This is represented by dots. </li></ul> ",
                                     CustomGroup:="Show On Chart")>
    <System.ComponentModel.DefaultValue(True)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property ShowOriginalTheoSkew As Boolean = True

    <PropertyConfig("Live Market Vol Points", "<h4>LIVE MARKET VOL POINTS</h4><hr>  " _
                            & "Display the fair value volatlity of the current live market place.  " _
                            & "<ul><li>This is represented by solid green dots.</li>  <li>Only out of the money options with a bid and offer will be represented.</li></ul>",
                     CustomGroup:="Show On Chart")>
    <System.ComponentModel.DefaultValue(True)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property ShowElectronicVols As Boolean = True

    <PropertyConfig("Settlement Vol Points", "<h4>SETTLEMENT VOL POINTS</h4><hr>" _
                           & "Display the settlement volatlity.  " _
                           & "<ul><li>This is represented by solid orange dots.</li>  <li>Only out of the money options with a settlement will be represented.</li></ul> ",
                      CustomGroup:="Show On Chart")>
    <System.ComponentModel.DefaultValue(True)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property ShowSettleVols As Boolean = True


    <PropertyConfig("Show StDev", "<h4>SHOW STANDARD DEVIATION</h4><hr> Show the standard deviation on the chart.",
                                      CustomGroup:="Studies")>
    <System.ComponentModel.DefaultValue(False)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property ShowStandardDeviation As Boolean = False

    ''' <summary>
    ''' The 0 to 50 range and 0.05 step are declared only for the editor; the property stores any
    ''' value assigned.
    ''' </summary>
    <PropertyConfig("StdDev Rate", "<h4>STANDARD DEVIATION RATE</h4><hr> Set the standard deviation rate. <ul><li> 1 = one standard deviation.</li> " _
                     & "<li> .25 = .25 standard deviation or 25 percent of a standard deviation.</li></ul>",
                     DisplayDecimals:=4, MaxValue:=50, MinValue:=0, ValueIncrement:=0.05,
                     CustomGroup:="Studies")>
    <System.ComponentModel.DefaultValue(0.5)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property StandardDeviationRate As Double = 0.5

    ''' <summary>
    ''' The DefaultValue here is given as text converted to the enum type, while the initializer
    ''' sets Weekly.
    ''' </summary>
    <PropertyConfig("StDev Period", "<h4>STANDARD DEVIATION PERIOD</h4><hr>Set the time frame for the standard deviation. " _
                            & "<ul> <li>Daily</li>  <li>Weekly</li> <li>Monthly</li> <li>Quarterly</li> <li>Bi-Annually</li>  <li>Annually</li> </ul>",
                        CustomGroup:="Studies")>
    <System.ComponentModel.DefaultValue(GetType(modOptions.StdDevTimeType), "2")>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property StandardDeviationTimeType As modOptions.StdDevTimeType = modOptions.StdDevTimeType.Weekly

    ''' <summary>
    ''' The editor allows from 1 to 20 deviation lines.
    ''' </summary>
    <PropertyConfig("StdDev Iterations", "<h4> STANDARD DEVIATION ITERATIONS</h4><hr> Set the number of standard deviation to show on the chart.",
                 MaxValue:=20, MinValue:=1, ValueIncrement:=1,
                      CustomGroup:="Studies")>
    <System.ComponentModel.DefaultValue(3)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property StandardDeviationIterations As Integer = 3

    <PropertyConfig("Show Vol Histogram ", "<h4>SHOW VOLATILITY HISTOGRAM</h4><hr> Shows a histogram of over and under valued options.",
                              CustomGroup:="Studies")>
    <System.ComponentModel.DefaultValue(False)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property ShowVolHistogram As Boolean = False

    ''' <summary>
    ''' As with the period setting, the default is expressed as enum text, and the initializer sets
    ''' TheoVsMkt.
    ''' </summary>
    <PropertyConfig("Vol Histogram Type", "<h4>VOLATILITY HISTOGRAM TYPE</h4><hr> Set the time frame for the standard deviation. " _
                            & "<ul> <li>Theoretical Volatility vs Market Volatility</li>  " _
                            & "<li>Theoretical Volatility vs Settlement Volatility</li> " _
                            & "<li>Market Volatility vs Settlement Volatility</li>  " _
                            & "</ul>",
                              CustomGroup:="Studies")>
    <System.ComponentModel.DefaultValue(GetType(VolatilityHistogramType), "1")>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property VolHistogramType As VolatilityHistogramType = VolatilityHistogramType.TheoVsMkt


    <PropertyConfig("Auto Size", "<h4>AUTO SIZE VOLATILITY RANGE</h4><hr>Automatically size the volatility range on the chart.",
                         CustomGroup:="Volatility Range")>
    <System.ComponentModel.DefaultValue(True)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property EnableVolChartAutoSizeVolRange As Boolean = True

    ''' <summary>
    ''' Unlike most settings here, the setter enforces the same range the attribute declares.
    ''' </summary>
    <PropertyConfig("Maximum ", "<h4>VOLATILITY MAXIMUM</h4><hr>Set the maximum volatlity to be shown on the chart.",
    DisplayDecimals:=4, MinValue:=0.0001, MaxValue:=9999.9999, ValueIncrement:=0.0001,
                        CustomGroup:="Volatility Range")>
    <System.ComponentModel.DefaultValue(1)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property VolChartMax As Double
        Get
            Return mdblVolChartMax
        End Get
        Set(value As Double)
            ' Clamps to the range 0.0001 to 9999.9999: 0 becomes 0.0001 and 12000 becomes
            ' 9999.9999. Lowering the maximum does not adjust an existing minimum.
            mdblVolChartMax = Math.Max(Math.Min(value, 9999.9999), 0.0001)
        End Set
    End Property
    ''' <summary>
    ''' Backing field whose initial 1.0 matches DefaultValue(1).
    ''' </summary>
    Private mdblVolChartMax As Double = 1.0

    <PropertyConfig("Minimum", "<h4>VOLATILITY MINIMUM</h4><hr>Set the minimum volatlity to be shown on the chart.",
                    DisplayDecimals:=4, MinValue:=0.0001, MaxValue:=9999.9999, ValueIncrement:=0.0001,
                        CustomGroup:="Volatility Range")>
    <System.ComponentModel.DefaultValue(0.0001)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property VolChartMin As Double
        Get
            Return mdblVolChartMin
        End Get
        Set(value As Double)
            ' The minimum is compared with the maximum current at the time of assignment, so the
            ' order of setting matters. With the default maximum of 1.0, assigning a minimum of 2
            ' before raising the maximum to 5 stores 0.9999.
            If VolChartMax <= value Then
                ' Keeps the minimum just below the maximum: with a maximum of 1.0 and a value of
                ' 1.5, the result is 0.9999. If the maximum is 0.0001, the clamp below lifts the
                ' result back to 0.0001, equal to the maximum.
                mdblVolChartMin = VolChartMax - 0.0001
            Else
                mdblVolChartMin = value
            End If
            ' Applies the same bounds as VolChartMax after the relative adjustment.
            mdblVolChartMin = Math.Max(Math.Min(mdblVolChartMin, 9999.9999), 0.0001)
        End Set
    End Property
    Private mdblVolChartMin As Double = 0.0001

    <PropertyConfig("Increment", "<h4>SPINNER INCREMENT</h4><hr> Set the difference detween each volatlity on the y axis to be shown on the chart.",
                    DisplayDecimals:=4, MinValue:=0.0001, MaxValue:=9999.9999, ValueIncrement:=0.0001,
                        CustomGroup:="Volatility Range")>
    <System.ComponentModel.DefaultValue(0.0005)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property VolChartMaxMinSpinIncr As Double = 0.0005

    <PropertyConfig("Auto Size", "<h4>AUTO SIZE STRIKE RANGE</h4><hr>Automatically size the strike range on the chart.",
                     CustomGroup:="Strike Range")>
    <System.ComponentModel.DefaultValue(True)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property EnableVolChartAutoSizeStrikeRange As Boolean = True

    ''' <summary>
    ''' The wide default bounds of -999999 and 9999999 impose no practical strike limit until the
    ''' user narrows them.
    ''' </summary>
    <PropertyConfig("High", "<h4>HIGH STRIKE</h4><hr> Select the highest strike to be displayed. ",
                    CustomEditor:="StrikeEditor",
                        CustomGroup:="Strike Range")>
    <System.ComponentModel.DefaultValue(9999999.0)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property StrikeRangeHighStrikeCash As Double = 9999999

    <PropertyConfig("Low", "<h4>LOW STRIKE</h4><hr> Select the lowest strike to be displayed. ",
                    CustomEditor:="StrikeEditor",
                        CustomGroup:="Strike Range")>
    <System.ComponentModel.DefaultValue(-999999.0)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property StrikeRangeLowStrikeCash As Double = -999999


    ''' <summary>
    ''' Starts as Undefined, meaning no fit or adapt method has been recorded.
    ''' </summary>
    <PropertyConfig("Fit or Adapt Used", "<h4>TYPE OF FIT OR ADAPT METHOD USED</h4><hr>The type of fit adapt method used.",
                   CustomGroup:="Fit or Adapt Method")>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    <System.ComponentModel.DefaultValue(GetType(modOptions.FitAdaptTypeUsed), "0")>
    Public Property FitAdaptTypeUsed As modOptions.FitAdaptTypeUsed = modOptions.FitAdaptTypeUsed.Undefined


    ''' <summary>
    ''' Nothing gives the Date type's default value, matching the empty-text DefaultValue.
    ''' </summary>
    <PropertyConfig("Fit or Adapt Time", "<h4>FIT OR ADAPT TIME</h4><hr>The type of fit adapt method used.",
                    CustomGroup:="Fit or Adapt Method")>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    <System.ComponentModel.DefaultValue(GetType(Date), "")>
    Public Property AdaptFitTime As Date = Nothing


    ''' <summary>
    ''' CommitOnlyNumSpin is the custom editor used for this value, within a range of 0 to 1000 in
    ''' steps of 0.1.
    ''' </summary>
    <PropertyConfig("Adapt Min Ticks Used", "<h4>Min Ticks Used</h4><hr>The min ticks used when fitting or adapting.",
                    DisplayDecimals:=2, MaxValue:=1000, MinValue:=0, ValueIncrement:=0.1, CustomEditor:="CommitOnlyNumSpin",
                    CustomGroup:="Fit or Adapt Method")>
    <System.ComponentModel.DefaultValue(1)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property AdaptFitMinTicksUsed As Double = 1.0


    ''' <summary>
    ''' Shifts sheet centering by a whole number of strikes, from -50 to 50.
    ''' </summary>
    <PropertyConfig("Offset Centering of Sheet ", "<h4>OFFSET THE CENTERING OF THE SHEET</h4><hr>Offset the centering of the sheet by a number of strikes for this month when " _
                    & "clicking the 'center the sheet' button on the option sheet window.", MinValue:=-50.0, MaxValue:=50.0, ValueIncrement:=1.0, CustomEditor:="CommitOnlyNumSpin",
                        CustomGroup:="Centering Sheet")>
    <System.ComponentModel.DefaultValue(0)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property CenterOffset As Integer = 0

    ''' <summary>
    ''' Not stored in this object: it reads and writes the profile's own Config, so an edit takes
    ''' effect on the profile straight away. Restorable is False for it.
    ''' </summary>
    <PropertyConfig("Allow Manual DTE", "<h4>ALLOW MANUAL DTE</h4><hr>Allow the DTE for this month to be set manually.  This overrides any other DTE calculation for this month. <ul><li> The back color of the DTE turns green on the sheet</li></ul>" _
                            & "<h5><u>Also Known As:</u></h5><ul><li>DTE = Days to expiration.</li><li>DTE = Days to expiry.</li><</ul>",
                        Restorable:=False, CustomGroup:="Time")>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property AllowManualDTE As Boolean
        Get
            Return moProfile.Config.AllowManualDTE
        End Get
        Set(value As Boolean)
            moProfile.Config.AllowManualDTE = value
        End Set
    End Property

    ''' <summary>
    ''' Like AllowManualDTE, this passes straight through to the profile configuration. It has no
    ''' DefaultValue attribute.
    ''' </summary>
    <PropertyConfig("Manual DTE", "<h4>MANUAL DTE</h4><hr>Set the DTE manually.",
                             Restorable:=False, DisplayDecimals:=2, MaxValue:=1000, MinValue:=0, ValueIncrement:=0.1, CustomEditor:="CommitOnlyNumSpin",
                        CustomGroup:="Time")>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property ManualDTE As Double
        Get
            Return moProfile.Config.ManualDTE
        End Get
        Set(value As Double)
            moProfile.Config.ManualDTE = value
        End Set
    End Property

    ''' <summary>
    ''' The default of 0.0001 is the skew shift used for upside risk, within a range of -0.25 to
    ''' 0.25.
    ''' </summary>
    <PropertyConfig("Upside", "<h4>UPSIDE SKEW RISK</h4><hr>Set the amount of change for the upside skew to evaluate different skew risks . " _
                    & "<ul><li> Upside Skew = strikes above the floated base futures price</li>  </ul>   <h5><u>Example: value of .001</u></h5>  " _
                    & "<ul><li> Upside Skew Risk $ =  the profit or loss in dollars if the skew changes by .001</li>  " _
                    & "<li> Upside Skew Risk Delta = the change in delta if the skew changes by .001 </li>  " _
                    & "<li>Upside Skew Risk Vega$ = the change in vega if the skew changes by .001</li></ul>",
                        DisplayDecimals:=5, MaxValue:=0.25, MinValue:=-0.25, ValueIncrement:=0.00001, CustomGroup:="Skew Risk")>
    <System.ComponentModel.DefaultValue(0.0001)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property SkewRiskUpside As Double = 0.0001


    <PropertyConfig("Downside", "<h4>DOWNSIDE SKEW RISK</h4><hr>Set the amount of change for the downside skew to evaluate different skew risks. " _
                    & "<ul><li> Downside Skew = strikes below the floated base futures price.</li></ul>  <h5><u>Example: value of .0005</u></h5>  " _
                    & "<ul><li> Downside Skew Risk $ =  the profit or loss in dollars if the skew changes by .0005</li>  " _
                    & "<li> Downside Skew Risk Delta = the change in delta if the skew changes by .0005 </li>  " _
                    & "<li>Downside Skew Risk Vega$ = the change in vega if the skew changes by .0005</li></ul>",
                        DisplayDecimals:=5, MaxValue:=0.25, MinValue:=-0.25, ValueIncrement:=0.00001, CustomGroup:="Skew Risk")>
    <System.ComponentModel.DefaultValue(0.0001)>
    <ModelManagement.SeriesChange(SeriesChange.Advanced)>
    Public Property SkewRiskDownside As Double = 0.0001

    ''' <summary>
    ''' Set once by the constructor and never reassigned. Both DTE properties depend on it.
    ''' </summary>
    Private moProfile As DALLEDEX.APIPlus.VolatilityProfileBase


    Public Sub New(profile As DALLEDEX.APIPlus.VolatilityProfileBase)

        ' A missing profile is rejected before assignment, so the DTE accessors can use moProfile
        ' without a null check.
        If profile Is Nothing Then Throw New Exception("VolatilityProfileGeneralConfig::New() Profile can not be nothing.")

        moProfile = profile

    End Sub

End Class
End Namespace
