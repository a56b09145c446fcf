' Holds the global options settings that a property editor shows, with each value kept in a
' private field that starts at its initial value. Most setters store a value only when
' GlobalCore.Host.UserData.InRoleANTS1 is true; for other users the assignment is silently
' dropped. AdjustDTE and ResetAdjustDTE store nothing of their own: after the user confirms, they
' change the AdjustDTE of every global series, save each series and raise one Display
' settings-changed event. The decimal-place counts are turned into .NET custom numeric format
' strings on demand. The settings are written to and read from an OptionsGlobalSettings XML
' element through ConfigUtil.
Option Strict On
Imports System.ComponentModel
Imports System.Xml
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Options.GlobalConfig
Imports DALLEDEX.T4Screen2.Settings

Namespace Options.GlobalConfig
    ''' <summary>
    ''' The class implements IConfigurable, which supplies the editor metadata (Category,
    ''' FilterProperty, IsEnabled, ObjectId, ObjectName), and ISettings, which supplies the XML load
    ''' and save.
    ''' </summary>
    <Configurable("Global Options Settings Configurations")>
    <SharedSettingsChanged(SharedSettingsChangedCategory.OptionsGlobalGeneral)>
    Public Class OptionsGlobalSettings
        Implements IConfigurable, ISettings

        ''' <summary>
        ''' Each Description attribute holds the text shown for its choice, while the stored value
        ''' is the enum member itself.
        ''' </summary>
        Public Enum OpenRelatedWindowType
            <Description("Option Board")> OptionBoard
            <Description("Option Sheet")> OptionSheet
            <Description("Contract Window")> ContractWindow
        End Enum
#Region "OptionsGlobalConfig Settings"

        'Settings
        <PropertyConfig("Show Helpful Info", "<h4> SHOW HELPFUL INFORMATION </h4><hr> </h5>" &
                        "Show information when hovering over the controls.", CustomGroup:="Settings")>
        <DefaultValue(True)> Public Property ShowTooltips As Boolean
            Get
                Return mblnShowTooltips
            End Get
            Set(value As Boolean)
                ' This setter has no role check, so any user's choice is kept.
                mblnShowTooltips = value
            End Set
        End Property

        <PropertyConfig("Opening Related Contracts", "<h4> OPENING RELATED CONTRACTS </h4><hr> </h5>" &
            "Select the type of window to open when clicking a link to a related contract.", CustomGroup:="Settings")>
        <DefaultValue(True)> Public Property OpenRelatedWindow As OpenRelatedWindowType
            Get
                ' The backing field starts at OptionBoard.
                Return menOpenRelatedWindow
            End Get
            Set(value As OpenRelatedWindowType)
                ' This setter has no role check, so any user can change the window type.
                menOpenRelatedWindow = value
            End Set
        End Property

        <PropertyConfig("Modify All 'Adjust DTE",
        "<h4>MODIFY THE 'ADJUST DTE' FOR EVERY SERIES</h4><hr> This amount will modify every series 'Adjust DTE' in order to increase or decrease DTE. " &
        "<h5><u>Details:</u></h5> " &
              "<ul><li>Positive = increases DTE.</li>   <li>Negative = reduces DTE.</li>   <li>DTE Display: If there is an adjustment to the DTE it will be followed by the amount of the adjustment in parenthesis.</li>  <li> Option Sheets: Additionally the back color of the DTE turns green </li></ul>  " &
              "<h5><u>Comments:</u></h5>  <ul><li>A possible use is to take the weekend out earlier.</li></ul>  " &
              "<h5><u>Also Known As:</u></h5>  <ul><li>DTE = Days to expiration.</li><li>DTE = Days to expiry.</li><li>Increases DTE = Adding time.</li><li>Reduces DTE =Subtracting time.</li></ul>",
        DisplayDecimals:=2, MaxValue:=1000, MinValue:=-1000, ValueIncrement:=1, CustomEditor:="CommitOnlyNumSpin", CustomGroup:="Time")>
        <DefaultValue(0.0)> Public Property AdjustDTE As Double
            Get
                ' The getter always returns 0, so the editor always shows zero and any entry acts
                ' as a one-time change applied to every series, not as a stored setting.
                Return 0
            End Get
            Set(value As Double)
                ' The entered value is added to each series' existing adjustment. For example, a
                ' series at 2 plus an entry of 1.5 ends at 3.5, and an entry of -1000 at the
                ' attribute's minimum brings a series at 2 down to -998.
                If GlobalCore.Host.UserData.InRoleANTS1 Then
                    AdjustAllSeriesDTE(value)

                End If
            End Set
        End Property

        <PropertyConfig("Reset All 'Adjust DTE'",
                "<h4>RESET THE 'ADJUST DTE' FOR EVERY SERIES</h4><hr> This will reset the adjust DTE to 0 for every series.",
                CustomGroup:="Time")>
        <DefaultValue(0.0)> Public Property ResetAdjustDTE As ButtonValue
            Get
                ' The ButtonValue is built at field initialisation with ClearDTE as its action, so
                ' pressing the button resets every series.
                Return moResetAdjustDTE
            End Get
            Set(value As ButtonValue)
                ' Only users in role ANTS1 can replace the button value. Otherwise the original
                ' button, still bound to ClearDTE, stays in place.
                If GlobalCore.Host.UserData.InRoleANTS1 Then
                    moResetAdjustDTE = value
                End If
            End Set
        End Property

        <PropertyConfig("Theorectival Value",
        "<h4>FORCE THEORETICAL VALUE TO TRADEABLE TICK</h4><hr>Make the theoretical value a tradable tick. This reduces precicsion.",
        CustomGroup:="Force to Tradable Tick")>
        <DefaultValue(False)> Public Property ForceToTickTheoPrice As Boolean
            Get
                Return mblnForceToTickTheoPrice
            End Get
            Set(value As Boolean)
                ' Like the other gated setters, this keeps the old value when the user is not in
                ' role ANTS1, with no error and no message.
                If GlobalCore.Host.UserData.InRoleANTS1 Then
                    mblnForceToTickTheoPrice = value
                End If
            End Set
        End Property

        <PropertyConfig("Vega",
        "<h4>FORCE VEGA TO TRADEABLE TICK</h4><hr>Make the vega a tradable tick. This reduces precicsion.",
        CustomGroup:="Force to Tradable Tick")>
        <DefaultValue(False)> Public Property ForceToTickVega As Boolean
            Get
                Return mblnForceToTickVega
            End Get
            Set(value As Boolean)
                If GlobalCore.Host.UserData.InRoleANTS1 Then
                    mblnForceToTickVega = value
                End If
            End Set
        End Property

        <PropertyConfig("Theta",
        "<h4>FORCE THETA TO TRADEABLE TICK</h4><hr>Make the theta a tradable tick. This reduces precicsion.",
        CustomGroup:="Force to Tradable Tick")>
        <DefaultValue(False)> Public Property ForceToTickTheta As Boolean
            Get
                Return mblnForceToTickTheta
            End Get
            Set(value As Boolean)
                If GlobalCore.Host.UserData.InRoleANTS1 Then
                    mblnForceToTickTheta = value
                End If
            End Set
        End Property

        <PropertyConfig("Theoretical Value",
        "<h4>DECIMAL PLACES FOR THEORETICAL VALUE</h4><hr>Set the amount of precision for the theoretical value.",
        MinValue:=0, MaxValue:=6, ValueIncrement:=1, DisplayDecimals:=0, CustomEditor:="CommitOnlyNumSpin",
        CustomGroup:="Decimal Places")>
        <DefaultValue(0)> Public Property PrecisionTheo As Integer
            Get
                ' The 0 to 6 range exists only in the attribute for the spin editor. The setter
                ' itself accepts any integer.
                Return miPrecisionTheo
            End Get
            Set(value As Integer)
                If GlobalCore.Host.UserData.InRoleANTS1 Then
                    miPrecisionTheo = value
                End If
            End Set
        End Property

        <PropertyConfig("Vega",
        "<h4>DECIMAL PLACES FOR VEGA IN TICKS</h4><hr>Set the amount of precision for Vega in ticks.",
        MinValue:=0, MaxValue:=6, ValueIncrement:=1, DisplayDecimals:=0, CustomEditor:="CommitOnlyNumSpin",
        CustomGroup:="Decimal Places")>
        <DefaultValue(0)> Public Property PrecisionVega As Integer
            Get
                Return miPrecisionVega
            End Get
            Set(value As Integer)
                If GlobalCore.Host.UserData.InRoleANTS1 Then
                    miPrecisionVega = value
                End If
            End Set
        End Property

        <PropertyConfig("Theta",
        "<h4>DECIMAL PLACES FOR THETA IN TICKS</h4><hr>Set the amount of precision for Theta in ticks.",
        MinValue:=0, MaxValue:=6, ValueIncrement:=1, DisplayDecimals:=0, CustomEditor:="CommitOnlyNumSpin",
        CustomGroup:="Decimal Places")>
        <DefaultValue(0)> Public Property PrecisionTheta As Integer
            Get
                Return miPrecisionTheta
            End Get
            Set(value As Integer)
                If GlobalCore.Host.UserData.InRoleANTS1 Then
                    miPrecisionTheta = value
                End If
            End Set
        End Property

        <PropertyConfig("Volatility",
        "<h4>DECIMAL PLACES FOR VOLATILITY</h4><hr> Number of decimal places for the volatility.",
        DisplayDecimals:=0, MaxValue:=9, MinValue:=0, ValueIncrement:=1, CustomEditor:="CommitOnlyNumSpin",
        CustomGroup:="Decimal Places")>
        <DefaultValue(4)> Public Property VolatilityDecimalPlaces As Integer
            Get
                Return miVolatilityDecimalPlaces
            End Get
            Set(value As Integer)
                If GlobalCore.Host.UserData.InRoleANTS1 Then
                    ' The format strings are rebuilt only when the count actually changes, so
                    ' setting the same value again does no work.
                    If miVolatilityDecimalPlaces <> value Then
                        miVolatilityDecimalPlaces = value
                        ' With value 3 this produces "##########.000", and the next line wraps it
                        ' as "{0:##########.000}". The doubled braces in "{{0:{0}}}" are escapes
                        ' that yield literal braces around the inner format.
                        mstrVolatiliyDecimalPlaces = String.Format("##########.{0}", New String("0"c, miVolatilityDecimalPlaces))
                        mstrVolatiliyDecimalPlacesFull = String.Format("{{0:{0}}}", mstrVolatiliyDecimalPlaces)
                    End If
                End If
            End Set
        End Property

        <PropertyConfig("Delta",
        "<h4> DECIMAL PLACES FOR DELTA </h4><hr> Number of decimal places for the delta.",
        DisplayDecimals:=0, MaxValue:=9, MinValue:=0, ValueIncrement:=1, CustomEditor:="CommitOnlyNumSpin",
        CustomGroup:="Decimal Places")>
        <DefaultValue(2)> Public Property DeltaDecimalPlaces As Integer
            Get
                Return miDeltaDecimalPlaces
            End Get
            Set(value As Integer)
                If GlobalCore.Host.UserData.InRoleANTS1 Then
                    ' This follows the same rebuild-on-change pattern as volatility. A count of 2
                    ' gives "##########.00".
                    If miDeltaDecimalPlaces <> value Then
                        miDeltaDecimalPlaces = value
                        mstrDeltaDecimalPlaces = String.Format("##########.{0}", New String("0"c, miDeltaDecimalPlaces))
                        mstrDeltaDecimalPlacesFull = String.Format("{{0:{0}}}", mstrDeltaDecimalPlaces)
                    End If
                End If
            End Set
        End Property


        <PropertyConfig("Gamma",
            "<h4>DECIMAL PLACES FOR GAMMA</h4><hr> Number of decimal places for the Gamma.",
            DisplayDecimals:=0, MaxValue:=9, MinValue:=0, ValueIncrement:=1, CustomEditor:="CommitOnlyNumSpin",
            CustomGroup:="Decimal Places")>
        <DefaultValue(4)> Public Property GammaDecimalPlaces As Integer
            Get
                Return miGammaDecimalPlaces
            End Get
            Set(value As Integer)
                ' With a count of 4 this produces "##########.0000" and "{0:##########.0000}".
                If GlobalCore.Host.UserData.InRoleANTS1 Then
                    If miGammaDecimalPlaces <> value Then
                        miGammaDecimalPlaces = value
                        mstrGammaDecimalPlaces = String.Format("##########.{0}", New String("0"c, miGammaDecimalPlaces))
                        mstrGammaDecimalPlacesFull = String.Format("{{0:{0}}}", mstrGammaDecimalPlaces)
                    End If
                End If
            End Set
        End Property

        <PropertyConfig("OEs",
        "<h4> OEs DECIMAL PLACES </h4><hr> Number of decimal places for the all the OEs (OEV, OEG, OET).",
        DisplayDecimals:=0, MaxValue:=9, MinValue:=0, ValueIncrement:=1, CustomEditor:="CommitOnlyNumSpin",
        CustomGroup:="Decimal Places")>
        <DefaultValue(1)> Public Property OEDecimalPlaces As Integer
            Get
                Return miOEDecimalPlaces
            End Get
            Set(value As Integer)
                If GlobalCore.Host.UserData.InRoleANTS1 Then
                    ' One count is shared by every OE value. A count of 1 produces "##########.0".
                    If miOEDecimalPlaces <> value Then
                        miOEDecimalPlaces = value
                        mstrOEDecimalPlaces = String.Format("##########.{0}", New String("0"c, miOEDecimalPlaces))
                        mstrOEDecimalPlacesFull = String.Format("{{0:{0}}}", mstrOEDecimalPlaces)
                    End If
                End If
            End Set
        End Property
        <PropertyConfig("Price Levels",
        "<h4>Static Futures Levels</h4><hr> Globally set the number of visible price levels for the static futures pop out form. " &
        "<h5><u>Definition:</u></h5> <ul><li>A method to move the futures price statically (manually).</li></ul>   " &
        "<h5><u>Also Known As:</u></h5> <ul><li>Static =  manual</li></ul>",
        DisplayDecimals:=0, MinValue:=1, MaxValue:=5000, ValueIncrement:=1, CustomGroup:="Static Futures", CustomEditor:="CommitOnlyNumSpin")>
        <DefaultValue(3)> Public Property ManualFuturesPricePromptLevels As Integer
            Get
                ' The attribute limits the editor to 1 to 5000 levels, and the field starts at 3.
                Return mintManualFuturesPricePromptLevels
            End Get
            Set(value As Integer)
                If GlobalCore.Host.UserData.InRoleANTS1 Then
                    mintManualFuturesPricePromptLevels = value
                End If
            End Set
        End Property

        <PropertyConfig("Sheet Calculation Timer (restart required)",
                        "<h4>Calculation Timer</h4><hr>The number of milliseconds between calculations.",
                        DisplayDecimals:=0, MinValue:=100, MaxValue:=5000, ValueIncrement:=50, CustomGroup:="Calculations", CustomEditor:="CommitOnlyNumSpin")>
        <DefaultValue(3)> Public Property SheetCalculationTimer As Integer
            Get
                Return mintSheetCalculationTimer
            End Get
            Set(value As Integer)
                ' Unlike the strategy timer, this setter has no role check. The label says the new
                ' interval takes effect only after a restart.
                mintSheetCalculationTimer = value
            End Set
        End Property

        <PropertyConfig("Strategy Calculation Timer (restart required)",
                        "<h4>Calculation Timer</h4><hr>The number of milliseconds between calculations.",
                        DisplayDecimals:=0, MinValue:=100, MaxValue:=5000, ValueIncrement:=50, CustomGroup:="Calculations", CustomEditor:="CommitOnlyNumSpin")>
        <DefaultValue(3)> Public Property StrategyCalculationTimer As Integer
            Get
                Return mintStrategyCalculationTimer
            End Get
            Set(value As Integer)
                If GlobalCore.Host.UserData.InRoleANTS1 Then
                    ' Only users in role ANTS1 can change this value, which is in milliseconds
                    ' with editor steps of 50 between 100 and 5000.
                    mintStrategyCalculationTimer = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' These initialisers are the values a new instance actually holds until LoadSettings
        ''' restores saved ones or a setter changes them.
        ''' </summary>
        Private mblnShowTooltips As Boolean = True

        Private menOpenRelatedWindow As OpenRelatedWindowType = OpenRelatedWindowType.OptionBoard
        ''' <summary>
        ''' The button caption is looked up from the resources under the key "Reset".
        ''' </summary>
        Private moResetAdjustDTE As ButtonValue = New ButtonValue(ResourceManager.GetResourceString(Me.GetType(), "Reset"), AddressOf ClearDTE)

        Private mblnForceToTickTheoPrice As Boolean = False
        Private mblnForceToTickVega As Boolean = False
        Private mblnForceToTickTheta As Boolean = False

        Private miPrecisionTheo As Integer = 0
        Private miPrecisionVega As Integer = 0
        Private miPrecisionTheta As Integer = 0

        Private miVolatilityDecimalPlaces As Integer = 4
        Private miDeltaDecimalPlaces As Integer = 2
        Private miGammaDecimalPlaces As Integer = 4
        Private miOEDecimalPlaces As Integer = 1

        Private mintManualFuturesPricePromptLevels As Integer = 3

        ''' <summary>
        ''' Both calculation timers start at 250 milliseconds.
        ''' </summary>
        Private mintSheetCalculationTimer As Integer = 250
        Private mintStrategyCalculationTimer As Integer = 250

        ''' <summary>
        ''' Each pair of cached strings is rewritten only by its decimal-place setter when the count
        ''' changes. The public *PrecisionFormat properties build their result from the integer
        ''' counts instead.
        ''' </summary>
        Private mstrVolatiliyDecimalPlaces As String = "##########.00"
        Private mstrVolatiliyDecimalPlacesFull As String = "{0:##########.00}"
        Private mstrDeltaDecimalPlaces As String = "##########.00"
        Private mstrDeltaDecimalPlacesFull As String = "{0:##########.00}"
        Private mstrOEDecimalPlaces As String = "##########"
        Private mstrOEDecimalPlacesFull As String = "{0:##########.0}"
        Private mstrGammaDecimalPlaces As String = "##########.0000"
        Private mstrGammaDecimalPlacesFull As String = "{0:##########.0000}"

#End Region


        ''' <summary>
        ''' The Reset button's action sets every series to an absolute 0, unlike AdjustDTE, which
        ''' adds to each series.
        ''' </summary>
        Private Sub ClearDTE()
            SetAdjustDTE(0)
        End Sub

        ''' <summary>
        ''' This assigns the same absolute value to every global series after a confirmation dialog.
        ''' </summary>
        Private Sub SetAdjustDTE(ByVal value As Double)
            Dim strTitle As String = ResourceManager.GetResourceString(Me.GetType(), String.Format("Set DTE Adjustment"))
            Dim strConfirm As String = String.Format(
            ResourceManager.GetResourceString(Me.GetType(), "Set all active series DTE adjustments to {0}?"),
            value)
            ' If the user declines the dialog owned by the main property form, the method returns
            ' before any series is touched.
            If Not Dialogs.Confirm(CType(GlobalCore.Forms.MainPropertyForm, Form), strConfirm, strTitle, False, False, False, False, -1) Then Return

            'global series 
            Dim series = Util.GetGlobalSeriesList()
            ' Each series is saved right after its change, so if an exception occurs partway
            ' through, the earlier series are already saved.
            For Each serie As ModelSeriesBase In series.Values
                serie.Config.AdjustDTE = value
                serie.Save()
            Next

            ' The change event is raised once after the loop, not once per series, so displays
            ' refresh a single time.
            GlobalCore.Settings.RaiseSettingsChanged(DefaultSettings.SettingType.Display)
        End Sub

        ''' <summary>
        ''' This adds a signed delta to every global series' AdjustDTE after a confirmation dialog.
        ''' A negative value reduces the adjustment.
        ''' </summary>
        Private Sub AdjustAllSeriesDTE(ByVal value As Double)
            Dim strTitle As String = ResourceManager.GetResourceString(Me.GetType(), String.Format("Adjust All DTE"))
            Dim strConfirm As String = String.Format(
          ResourceManager.GetResourceString(Me.GetType(), "Change all active series DTE adjustments by {0}?"),
          value)
            If Not Dialogs.Confirm(CType(GlobalCore.Forms.MainPropertyForm, Form), strConfirm, strTitle, False, False, False, False, -1) Then Return

            'global series 
            Dim series = Util.GetGlobalSeriesList()
            For Each serie As ModelSeriesBase In series.Values
                ' Using += makes repeated entries add up. Entering 1 twice moves each series by 2.
                serie.Config.AdjustDTE += value
                serie.Save()
            Next

            ' The single Display notification lets the views pick up the new DTE adjustments.
            GlobalCore.Settings.RaiseSettingsChanged(DefaultSettings.SettingType.Display)
        End Sub

        ''' <summary>
        ''' This fixed category string groups the object for the configuration framework.
        ''' </summary>
        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Options.General"
            End Get
        End Property

        ''' <summary>
        ''' In role ANTS1 this returns True only for the four Builder layout names. In role
        ''' ANTSAuto1 it returns True for those names and for every role-gated setting listed below.
        ''' For any other user it returns True for every name.
        ''' </summary>
        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            If GlobalCore.Host.UserData.InRoleANTS1 Then
                Select Case propertyname
                    ' Role ANTS1 is checked first, so a user in both roles gets this shorter list.
                    Case "BuilderLocX", "BuilderLocY", "BuilderHeight", "BuilderWidth"
                        Return True
                    Case Else
                        Return False
                End Select
            ElseIf GlobalCore.Host.UserData.InRoleANTSAuto1 Then
                Select Case propertyname
                    ' This list names the settings whose setters check role ANTS1, plus the
                    ' Builder layout names.
                    Case "AdjustDTE", "ResetAdjustDTE", "ForceToTickTheoPrice", "ForceToTickVega", "ForceToTickTheta", "PrecisionTheo", "PrecisionVega", "PrecisionTheta", "VolatilityDecimalPlaces", "DeltaDecimalPlaces", "GammaDecimalPlaces", "OEDecimalPlaces", "ManualFuturesPricePromptLevels", "StrategyCalculationTimer", "BuilderLocX", "BuilderLocY", "BuilderHeight", "BuilderWidth"
                        Return True
                    Case Else
                        Return False
                End Select
            Else
                ' Users in neither role get True for every property name, including ShowTooltips
                ' and OpenRelatedWindow.
                Return True
            End If
        End Function

        Public Overloads Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            ' Every property reports as enabled whatever its name or the user's role.
            Return True
        End Function

        ''' <summary>
        ''' A new GUID is made for each instance, so ObjectId differs between instances and between
        ''' runs.
        ''' </summary>
        Private msConfigID As String = Guid.NewGuid().ToString
        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return msConfigID
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                ' This fixed name differs from the XML element name "OptionsGlobalSettings" used
                ' by LoadSettings and SaveSettings.
                Return "GlobalOptionsSettings"
            End Get
        End Property

        ''' <summary>
        ''' With a Nothing node this does nothing. Otherwise it takes the first
        ''' OptionsGlobalSettings element at or below the node, and if none is found the current
        ''' values are kept.
        ''' </summary>
        Public Overloads Sub LoadSettings(Optional poNode As XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
            Try
                If poNode IsNot Nothing Then
                    Dim poOptionsConfig As XmlNode = poNode.SelectSingleNode("descendant-or-self::OptionsGlobalSettings")
                    If poOptionsConfig IsNot Nothing Then
                        ' The values are restored into the shared instance held by
                        ' SharedSettingsHost, not necessarily into this object.
                        ConfigUtil.RestoreConfigSettings(SharedSettingsHost.Instance.OptionsGlobalSettings, poOptionsConfig, False, ConfigContext.Default)
                    End If
                End If
            Catch ex As Exception
                ' Any exception is traced at Error level and swallowed, so a bad node leaves the
                ' settings partly or wholly unchanged.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' This replaces any earlier OptionsGlobalSettings element under the node with a fresh one
        ''' built from this instance.
        ''' </summary>
        Public Overloads Sub SaveSettings(poNode As XmlNode, Optional pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
            Try
                If poNode IsNot Nothing Then
                    Dim poNodeConfig As XmlNodeList
                    poNodeConfig = poNode.SelectNodes("descendant-or-self::OptionsGlobalSettings")
                    For Each poDel As XmlNode In poNodeConfig
                        ' Every matching element except poNode itself is removed, so repeated
                        ' saves do not pile up duplicate elements.
                        If poDel IsNot poNode Then poDel.ParentNode.RemoveChild(poDel)
                    Next
                    ' The new element is created from poNode's owner document so that it can be
                    ' appended to poNode.
                    Dim poNewConfig As XmlNode = poNode.OwnerDocument.CreateElement("OptionsGlobalSettings")
                    ConfigUtil.SaveConfigSettings(Me, poNewConfig, False, False, ConfigContext.Default, True)
                    ' The element is added only if it is not empty, so a save with nothing written
                    ' leaves no empty tag behind.
                    If Not IsEmptyXMLElement(poNewConfig) Then poNode.AppendChild(poNewConfig)
                End If
            Catch ex As Exception
                ' Failures are traced and swallowed, and the node may already have lost its old
                ' element by then.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub


        ''' <summary>
        ''' This is built from the current volatility count on each call. A count of 4 gives
        ''' "##########.0000".
        ''' </summary>
        Public ReadOnly Property VolatilityPrecisionFormat As String
            Get
                Return String.Format("##########.{0}", New String("0"c, miVolatilityDecimalPlaces))
            End Get
        End Property
        Public ReadOnly Property VolatilityPrecisionFullFormat As String
            Get
                ' This wraps the format for String.Format use. With 4 places it gives
                ' "{0:##########.0000}".
                Return String.Format("{{0:{0}}}", VolatilityPrecisionFormat)
            End Get
        End Property
        Public ReadOnly Property DeltaPrecisionFormat As String
            Get
                ' With a count of 2 this returns "##########.00", so 0.456 formats as ".46". The
                ' leading '#' placeholders print no zero before the decimal point.
                Return String.Format("##########.{0}", New String("0"c, miDeltaDecimalPlaces))

            End Get
        End Property
        Public ReadOnly Property DeltaPrecisionFullFormat As String
            Get
                Return String.Format("{{0:{0}}}", DeltaPrecisionFormat)
            End Get
        End Property


        Public ReadOnly Property OEPrecisionFormat As String
            Get
                ' With the initial count of 1 this returns "##########.0".
                Return String.Format("##########.{0}", New String("0"c, miOEDecimalPlaces))
            End Get
        End Property
        Public ReadOnly Property OEPrecisionFullFormat As String
            Get
                Return String.Format("{{0:{0}}}", OEPrecisionFormat)
            End Get
        End Property


        Public ReadOnly Property GammaPrecisionFormat As String
            Get
                ' With the initial count of 4 this returns "##########.0000".
                Return String.Format("##########.{0}", New String("0"c, miGammaDecimalPlaces))
            End Get
        End Property
        Public ReadOnly Property GammaPrecisionFullFormat As String
            Get
                ' The gamma format is wrapped as "{0:...}" so callers can pass it straight to
                ' String.Format.
                Return String.Format("{{0:{0}}}", GammaPrecisionFormat)
            End Get
        End Property
    End Class
End Namespace
