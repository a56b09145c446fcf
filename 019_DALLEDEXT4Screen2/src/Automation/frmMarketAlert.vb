' Shows a settings grid for building and submitting a market alert described by a
' SubmitMarketAlertEventArgs. The form is its own IConfigHost: its ConfigContext supplies
' localization, value formatters, a member visibility filter and custom editors, and
' GetConfigurationParameters exposes the submission's Config and AlertDetailConfig as parameters.
' A change to the alert details, or a new submission passed to DisplaySubmission, raises
' ConfigurationChanged and resizes the form to fit the grid. Submit checks input through
' AlertSubmit and closes the form only after the alert is sent.
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.View
Imports System.Reflection
Imports DALLEDEX.Automation.Alerts
Namespace Automation
Partial Public Class frmMarketAlert
    Implements IConfigHost

    ''' <summary>
    ''' Shared by every formatter, filter and editor registered below, and also by the popup editor
    ''' for AlertActionConfig, so nested settings are formatted and filtered the same way.
    ''' </summary>
    Private moContext As New ConfigContext
    Private moConfigGridContrller As ConfigurationGridController
    Private moArgs As SubmitMarketAlertEventArgs
    ''' <summary>
    ''' WithEvents, so reassigning this field moves the SettingChanged handler to the new config
    ''' object.
    ''' </summary>
    Private WithEvents moAlertConfig As AlertDetailConfig


    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Public Sub New(ByVal poParams As WindowStartupParams)
        MyBase.New(poParams, T4ClientWindow.Undefined, IcoResource.TabDepth)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        InitializeConfigContext()
        moConfigGridContrller = New ConfigurationGridController(Me, SettingsGrid)
    End Sub

    ''' <summary>
    ''' Registers the context before moArgs is set; the registered lambdas read moArgs only when
    ''' invoked, so they pick up whatever submission is current at that time.
    ''' </summary>
    Public Sub New(ByVal poArgs As SubmitMarketAlertEventArgs)
        MyBase.New(WindowStartupParams.Empty, T4ClientWindow.Undefined, IcoResource.TabDepth)
        InitializeComponent()

        InitializeConfigContext()

        moArgs = poArgs
        moAlertConfig = poArgs.AlertConfig
        moConfigGridContrller = New ConfigurationGridController(Me, SettingsGrid)

        InitializeScreenText()

        ' Passing the Display flag applies the theme to the grid and form at construction instead
        ' of waiting for a global settings change.
        OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.Display)
    End Sub

    ''' <summary>
    ''' Swaps in a different submission on an open form; both fields are assigned before the events
    ''' fire so listeners reading the host see the new config and market.
    ''' </summary>
    Public Sub DisplaySubmission(ByVal poArgs As SubmitMarketAlertEventArgs)
        moArgs = poArgs
        moAlertConfig = poArgs.AlertConfig
        RaiseConfigChanged()
        InitializeScreenText()
        RaiseEvent ConfigurationChanged(Me, New ConfigChangedEventArgs(True))
        UpdateFormSize()

    End Sub

    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        MyBase.OnShown(e)
        UpdateFormSize()
    End Sub

    Public Overrides Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing)
        MyBase.LoadSettings(poNode)
    End Sub

    Public Overrides Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False)
        MyBase.SaveSettings(poNode, pblnMinimum)
    End Sub

    Protected Overrides Sub OnCoreSettingsChanged(ByVal SettingType As Settings.DefaultSettings.SettingType)
        MyBase.OnCoreSettingsChanged(SettingType)
        ' SettingType is a flag set, so the theme is reapplied whenever the Display bit is
        ' present, even when it is combined with other bits.
        If (SettingType And Settings.DefaultSettings.SettingType.Display) = Settings.DefaultSettings.SettingType.Display Then
            APIPlus.ThemeController.ApplyThemeToGrid(SettingsGrid)
            Me.BackColor = Theme.Instance.Styles.FormDisplay.BackColor
            Me.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
        End If

    End Sub

    ''' <summary>
    ''' Any edit to the alert details can change which rows appear, so the form raises
    ''' ConfigurationChanged and then refits its height.
    ''' </summary>
    Private Sub moAlertConfig_SettingChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles moAlertConfig.SettingChanged
        RaiseEvent ConfigurationChanged(Me, New ConfigChangedEventArgs(True))
        UpdateFormSize()
    End Sub

    Private Sub btnSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        Try
            ' Exceptions from building or submitting are only traced, so on failure the form stays
            ' open with no message to the user.
            Dim loSubmit = New AlertSubmit(moArgs, GlobalCore.Host)
            ' When a prompt is needed nothing is submitted and the form stays open with what is missing.
            If Not loSubmit.NeedsPrompt Then
                Dim res = loSubmit.Submit()
                Tracing.InfoTrace("frmPriceAlert.btnSubmit_Click(), Submitted alert task with result: {0}", res)
                Me.Close()
            Else
                MessageBox.Show(Me, String.Join(Environment.NewLine, loSubmit.ValidationErrors), Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("frmPriceAlert.btnSubmit_Click(), Error: {0}", ex)
        End Try
    End Sub
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Public Event ConfigurationChanged(ByVal sender As Object, ByVal e As ConfigChangedEventArgs) Implements IConfigHost.ConfigurationChanged
    Public ReadOnly Property ConfigContext As ConfigContext Implements IConfigHost.ConfigContext
        Get
            Return moContext
        End Get
    End Property
    Public Sub RaiseConfigChanged() Implements IConfigHost.RaiseConfigChanged
        RaiseEvent ConfigurationChanged(Me, ConfigChangedEventArgs.Empty)
    End Sub
    Public Sub PostConfig(ByVal e As PostConfigArgs) Implements IConfigHost.PostConfig
        UpdateFormSize()
    End Sub

    ''' <summary>
    ''' Market settings are added before the alert detail settings; the builder itself is returned
    ''' as the parameter sequence.
    ''' </summary>
    Public Function GetConfigurationParameters() As System.Collections.Generic.IEnumerable(Of ConfigParameter) Implements IConfigHost.GetConfigurationParameters
        Dim loBuild = New ConfigBuilder(Me, ConfigContext)
        loBuild.AddComponent(moArgs.Config)
        loBuild.AddComponent(moAlertConfig)
        Return loBuild
    End Function

    Private Sub InitializeScreenText()
        ' Title is contract description, market short description and the localized "Market Alert"
        ' label, which requires moArgs.Market and its Contract to be set.
        Text = "{0} - {1} - {2}".Args(moArgs.Market.Contract.Display.Description(True), moArgs.Market.Display.ShortDescription(False), ResourceManager.GetResourceString(Me.GetType, "Market Alert"))
    End Sub

    Private Sub InitializeConfigContext()
        ' Labels are looked up using this form's type as the resource scope.
        moContext.Localize = Function(s) ResourceManager.GetResourceString(Me.GetType, s)
        ' Prices are shown in the market's own display format; without a market the value falls
        ' back to its plain string form.
        moContext.RegisterTypeFormatter(GetType(Price), Function(v) As String
                                                            If moArgs.Market IsNot Nothing Then
                                                                Return Price.ToDisplay(moArgs.Market, CType(v, Price))
                                                            End If
                                                            Return String.Format("{0}", v)
                                                        End Function)

        ' Same rule for nullable prices, with the nullable value passed straight to
        ' Price.ToDisplay.
        moContext.RegisterTypeFormatter(GetType(Price?), Function(v) As String
                                                             If moArgs.Market IsNot Nothing Then
                                                                 Return Price.ToDisplay(moArgs.Market, v)
                                                             End If
                                                             Return String.Format("{0}", v)
                                                         End Function)

        ' Alpha builds show every member; otherwise a member carrying exactly one RequiresBeta
        ' attribute is hidden unless this is a beta build and the attribute's level is Beta, so a
        ' non-beta build hides every such member.
        moContext.MemberFilter = Function(mi, r)
                                     If APIPlus.Settings.IsAlpha Then Return ConfigFilter.Show
                                     Dim loAttrs = mi.GetCustomAttributes(GetType(RequiresBetaAttribute), True)
                                     If loAttrs.Length = 1 Then
                                         Dim loBeta = DirectCast(loAttrs(0), RequiresBetaAttribute).BetaLevel
                                         ' And binds tighter than OrElse, so this reads as "not
                                         ' beta, or (beta and level is not Beta)".
                                         If Not APIPlus.Settings.IsBeta OrElse APIPlus.Settings.IsBeta And Not loBeta = BetaLevel.Beta Then
                                             Return ConfigFilter.Hide
                                         End If
                                     End If
                                     Return ConfigFilter.Show
                                 End Function

        ' Registrations
        moContext.RegisterEditor(GetType(T4Chart.BarInterval), Function()
                                                                   Return New T4Chart.Configuration.GridEditors.IntervalEditor
                                                               End Function, Function(v)
                                                                                 ' Bar intervals use ToString(False); any other value
                                                                                 ' uses its default ToString.
                                                                                 If TypeOf v Is T4Chart.BarInterval Then
                                                                                     Dim loInterval = DirectCast(v, T4Chart.BarInterval)
                                                                                     Return loInterval.ToString(False)
                                                                                 End If
                                                                                 Return v.ToString
                                                                             End Function)

        moContext.RegisterEditor(GetType(AlertActionConfig), Function()
                                                                 ' Alert actions open in a popup that shares this
                                                                 ' form and context, sized to its content and without
                                                                 ' group headings.
                                                                 Dim loAlertType = New Configuration.GridEditors.ConfigurablePopupEditor(Me, moContext)
                                                                 loAlertType.PopupTipMethod = TipMethod.BelowHalf
                                                                 loAlertType.PopupShowGroups = False
                                                                 loAlertType.PopupAutoSizeForm = True
                                                                 Return loAlertType
                                                             End Function)

        moContext.RegisterEditor(GetType(Price?), Function()
                                                      Dim loPicker = New NumPicker2
                                                      loPicker.Market = moArgs.Market
                                                      ' Together with the next line this bounds entry to
                                                      ' ±999999999, and setting Market lets the picker
                                                      ' work in that market's price units.
                                                      loPicker.Maximum = 999999999
                                                      loPicker.Minimum = 0 - 999999999
                                                      Return loPicker
                                                  End Function)

        ' Keyed by member name rather than type; the two bracketed entries come first, followed by
        ' one entry for each system time zone's display string.
        moContext.RegisterEditor("TimeZone", Function()
                                                   Dim loCmb = New T4Grid.UserEdit.Editors.ComboBoxEditor()
                                                   loCmb.Items.Add("( system )")
                                                   loCmb.Items.Add("( local )")
                                                   Dim curZone As System.TimeZoneInfo
                                                   For Each curZone In System.TimeZoneInfo.GetSystemTimeZones()
                                                       loCmb.Items.Add(curZone.ToString())
                                                   Next
                                                   Return loCmb
                                               End Function)

        moContext.RegisterEditor(GetType(T4Grid.Configuration.GridEditors.TimeSpanValue), Function()
                                                                                              Return New Configuration.GridEditors.TimeSpanEditor
                                                                                          End Function)

    End Sub

    Private Sub UpdateFormSize()
        ' Keeps the current gap below the button panel plus 2 pixels; e.g. Height 400 with panel
        ' Top 350 and Height 40 gives 12, so the new height is grid display height + grid Top + 40
        ' + 12.
        Dim bottomPad = (Me.Height - (ButtonPanel.Top + ButtonPanel.Height)) + 2
        ' Math.Max stops a negative gap from shrinking the form when the panel extends past the
        ' current height.
        Me.Height = SettingsGrid.TotalDisplayHeight + SettingsGrid.Top + ButtonPanel.Height + Math.Max(0, bottomPad)
    End Sub
End Class
End Namespace
