' Provides the window for setting up a market alert and submitting it. The user edits the alert's
' detail configuration in a settings grid. The alert constructor keeps the submit arguments and
' their AlertConfig, builds the ConfigContext, and then hands this form, as IConfigHost, to a
' ConfigurationGridController. The controller gets the context and the parameter list from this
' form. The context supplies localization, member visibility and custom editors, and the parameter
' list is built from the alert config alone. Each setting change raises ConfigurationChanged and
' refits the form height to the grid. Submit passes the stored arguments to AlertSubmit and closes
' the form once the alert is sent.
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.Configuration.GridEditors

Imports DALLEDEX.T4Chart
Imports DALLEDEX.T4Chart.Configuration.GridEditors
Imports DALLEDEX.Automation.Alerts
Imports DALLEDEX.APIPlus

Namespace Automation
    Public Class frmAccountAlert
        Inherits frmCore
        Implements IConfigHost

        ''' <summary>
        ''' Shared with the grid through the ConfigContext property and filled once by
        ''' InitializeConfigContext with localization, the visibility filter and the editor
        ''' factories.
        ''' </summary>
        Private moContext As New ConfigContext
        Private moConfigGridContrller As ConfigurationGridController
        ''' <summary>
        ''' Set only by the alert constructor, it supplies the market for the title, the price
        ''' editor and the submission.
        ''' </summary>
        Private moArgs As SubmitMarketAlertEventArgs

        ''' <summary>
        ''' Declared WithEvents so its SettingChanged event reaches the handler below, and it is the
        ''' only component given to the config builder.
        ''' </summary>
        Private WithEvents moAlertConfig As AlertDetailConfig

        Sub New()
            ' This call is required by the Windows Form Designer.
            InitializeComponent()
        End Sub

        Sub New(ByVal poParams As WindowStartupParams)
            MyBase.New(poParams, T4ClientWindow.Undefined, CType(100, IcoResource))
            ' This call is required by the Windows Form Designer.
            InitializeComponent()
            InitializeConfigContext()
            moConfigGridContrller = New ConfigurationGridController(Me, SettingsGrid)
        End Sub

        ''' <summary>
        ''' The context is built before the controller is created, and the arguments are stored
        ''' before InitializeScreenText reads their market. Passing Display applies the theme once
        ''' at startup.
        ''' </summary>
        Sub New(ByVal poArgs As SubmitMarketAlertEventArgs)
            MyBase.New(WindowStartupParams.Empty, T4ClientWindow.Undefined, CType(100, IcoResource))
            ' This call is required by the Windows Form Designer.
            InitializeComponent()
            InitializeConfigContext()

            moArgs = poArgs
            moAlertConfig = poArgs.AlertConfig

            moConfigGridContrller = New ConfigurationGridController(Me, SettingsGrid)
            InitializeScreenText()
            OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.Display)
        End Sub

        ''' <summary>
        ''' The height is refitted only after the form is shown, using the grid's display height at
        ''' that point.
        ''' </summary>
        Protected Overrides Sub OnShown(e As EventArgs)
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

            ' SettingType is tested as a bit flag, so the theme is applied whenever the Display
            ' bit is set, even if other bits are combined with it.
            If (SettingType And Settings.DefaultSettings.SettingType.Display) = Settings.DefaultSettings.SettingType.Display Then
                ' SET THE DISPLAY COLORS

                ThemeController.ApplyThemeToGrid(SettingsGrid)

                Me.BackColor = Theme.Instance.Styles.FormDisplay.BackColor
                Me.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor

            End If
        End Sub

        ''' <summary>
        ''' Each alert setting change is reported to IConfigHost listeners with True in the event
        ''' args, and then the form is refitted to the grid.
        ''' </summary>
        Private Sub moAlertConfig_SettingChanged(sender As Object, e As EventArgs) Handles moAlertConfig.SettingChanged
            RaiseEvent ConfigurationChanged(Me, New ConfigChangedEventArgs(True))
            UpdateFormSize()
        End Sub

        ''' <summary>
        ''' If AlertSubmit reports NeedsPrompt, nothing is submitted here and the form stays open.
        ''' Any exception is traced and also leaves the form open.
        ''' </summary>
        Private Sub btnSubmit_Click(sender As Object, e As EventArgs) Handles btnSubmit.Click
            Try
                Dim loAlert = New AlertSubmit(moArgs, GlobalCore.Host)

                If Not loAlert.NeedsPrompt Then
                    Dim loResult As OrderSendResult = loAlert.Submit()
                    Tracing.InfoTrace("frmPriceAlert.btnSubmit_Click(), Submitted alert task with result: {0}", loResult)
                    Close()
                End If

            Catch ex As Exception
                Tracing.ErrorTrace("frmPriceAlert.btnSubmit_Click(), Error: {0}", ex)
            End Try
        End Sub

        Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
            Close()
        End Sub

        ' INTERFACE IMPLEMENTATION

        Public Event ConfigurationChanged As EventHandler(Of ConfigChangedEventArgs) Implements IConfigHost.ConfigurationChanged

        ''' <summary>
        ''' Returns the single context instance that was configured during construction.
        ''' </summary>
        Public ReadOnly Property ConfigContext As ConfigContext Implements IConfigHost.ConfigContext
            Get
                Return moContext
            End Get
        End Property

        ''' <summary>
        ''' Raises the event with empty args, unlike the setting change handler, which passes True.
        ''' </summary>
        Public Sub RaiseConfigChanged() Implements IConfigHost.RaiseConfigChanged
            RaiseEvent ConfigurationChanged(Me, ConfigChangedEventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Refits the form after the grid applies the configuration.
        ''' </summary>
        Public Sub PostConfig(e As PostConfigArgs) Implements IConfigHost.PostConfig
            UpdateFormSize()
        End Sub

        ''' <summary>
        ''' The builder itself is returned as the parameter sequence, and it holds only the alert
        ''' detail configuration.
        ''' </summary>
        Public Function GetConfigurationParameters() As IEnumerable(Of ConfigParameter) Implements IConfigHost.GetConfigurationParameters
            Dim loBuilder = New ConfigBuilder(Me, Me.ConfigContext)
            loBuilder.AddComponent(moAlertConfig)
            Return loBuilder
        End Function

        ''' <summary>
        ''' Produces a title such as "contract description - market short description - Market
        ''' Alert", where the last part is localized.
        ''' </summary>
        Private Sub InitializeScreenText()
            Text = (moArgs.Market.Contract.Display.Description(True) &
                    " - " &
                    moArgs.Market.Display.ShortDescription(False) &
                    " - " &
                    ResourceManager.GetResourceString(Me.GetType, "Market Alert"))
        End Sub

        Private Sub InitializeConfigContext()
            ' Each label is localized by a resource lookup keyed on this form's type.
            moContext.Localize = Function(s) ResourceManager.GetResourceString(Me.GetType(), s)
            ' In an alpha build every member is shown. Otherwise a member with exactly one
            ' RequiresBeta attribute is shown only in a beta build, and only when the attribute's
            ' level is BetaLevel.Beta. A member with no such attribute is always shown.
            moContext.MemberFilter =
                Function(mi, r)

                    If DALLEDEX.APIPlus.Settings.IsAlpha() Then Return ConfigFilter.Display

                    Dim oFounds() As Object = mi.GetCustomAttributes(GetType(RequiresBetaAttribute), True)

                    If oFounds.Length = 1 Then
                        Dim oBetaAttribute = DirectCast(oFounds(0), RequiresBetaAttribute)

                        If Not DALLEDEX.APIPlus.Settings.IsBeta() OrElse (DALLEDEX.APIPlus.Settings.IsBeta() And Not oBetaAttribute.BetaLevel = BetaLevel.Beta) Then Return ConfigFilter.Hidden
                    End If

                    Return ConfigFilter.Display
                End Function


            ' The formatter shows BarInterval values with ToString(False) and falls back to plain
            ' ToString for any other value.
            moContext.RegisterEditor(GetType(BarInterval), Function() New IntervalEditor(),
                                        Function(v)
                                            If TypeOf v Is BarInterval Then
                                                Return DirectCast(v, BarInterval).ToString(False)
                                            Else
                                                Return v.ToString
                                            End If
                                        End Function)

            ' Nested action settings open in a popup editor that shares this same context, so they
            ' pass the same filter and use the same editors.
            moContext.RegisterEditor(GetType(AlertActionConfig), Function()
                                                                     Dim loMod = New ConfigurablePopupEditor(Me, moContext)
                                                                     loMod.PopupTipMethod = TipMethod.AutoPopup
                                                                     loMod.PopupShowGroups = False
                                                                     loMod.PopupAutoSizeForm = True
                                                                     Return loMod
                                                                 End Function)


            ' Nullable prices are edited with a picker bound to the alert's market and limited to
            ' the range from -999,999,999 to 999,999,999.
            moContext.RegisterEditor(GetType(Price?), Function()
                                                          Dim oNumpicker = New NumPicker2
                                                          oNumpicker.Market = moArgs.Market
                                                          oNumpicker.Maximum = 999999999
                                                          oNumpicker.Minimum = -999999999
                                                          Return oNumpicker
                                                      End Function)

            ' This editor is registered by the name "TimeZone" rather than by a type. Its list
            ' starts with the two fixed entries, followed by each system time zone's display text.
            moContext.RegisterEditor("TimeZone", Function()
                                                     Dim oCombo As New DALLEDEX.T4Grid.UserEdit.Editors.ComboBoxEditor
                                                     oCombo.Items.Add("( system )")
                                                     oCombo.Items.Add("( local )")

                                                     For Each loZone As TimeZoneInfo In TimeZoneInfo.GetSystemTimeZones
                                                         oCombo.Items.Add(loZone.ToString)
                                                     Next

                                                     Return oCombo
                                                 End Function)

            moContext.RegisterEditor(GetType(TimeSpanValue), Function() New TimeSpanEditor())
        End Sub


        ''' <summary>
        ''' Called when the form is shown, after each setting change and after PostConfig, so the
        ''' form height keeps following the grid's content.
        ''' </summary>
        Private Sub UpdateFormSize()
            ' CALCULATE THE DESIRED HEIGHT
            Dim liBottomOff As Integer = Me.Height - (ButtonPanel.Top + ButtonPanel.Height) + 2
            ' Form Height includes the title bar and borders, so liBottomOff is that extra height
            ' below the button panel, plus 2, and never less than 0. Example: Height 400 with the
            ' panel ending at 364 gives 38; a grid display height of 250 then gives 250 + 0 + 46 +
            ' 38 = 334.
            Me.Height = SettingsGrid.TotalDisplayHeight + SettingsGrid.Top + ButtonPanel.Height + Math.Max(0, liBottomOff)
        End Sub
    End Class
End Namespace
