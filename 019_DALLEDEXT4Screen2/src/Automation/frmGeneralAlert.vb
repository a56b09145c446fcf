' Hosts a configuration grid for a chart alert inside a themed window. The form implements
' IConfigHost: it exposes a ConfigContext with localization, a beta-aware member filter and
' registered editors, and supplies the parameters from the submitted chart alert config and its
' AlertDetailConfig. PostConfig reacts to edits by clearing a dependent field value when its data
' provider input changes. UpdateFormSize is called on first show and after each config change so
' the panels and window fit the grids' current display heights.
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.Automation.Alerts
Imports DALLEDEX.T4Chart.Configuration
Imports DALLEDEX.T4Grid.UserEdit.Editors
Imports DALLEDEX.T4Screen2.Settings

Namespace Automation
Public Class frmGeneralAlert
    Inherits frmCore
    Implements DALLEDEX.T4Grid.Configuration.IConfigHost

    ''' <summary>
    ''' Shared with the grid through the ConfigContext property; its localizer, filter and editors
    ''' are filled in by InitializeConfigContext.
    ''' </summary>
    Private moContext As New T4Grid.Configuration.ConfigContext
    Private moConfigGridContrller As ConfigurationGridController
    ''' <summary>
    ''' Holds the chart and alert config being edited; GetConfigurationParameters, PostConfig, the
    ''' combo item sources and the window title all read it.
    ''' </summary>
    Private moArgs As SubmitChartAlertEventArgs

    Public Sub New()
        InitializeComponent()

    End Sub
    Public Sub New(poParams As WindowStartupParams)
        MyBase.New(poParams, T4ClientWindow.Undefined, IcoResource.ReplayButton)
        InitializeComponent()
        ' The context is populated before the grid controller is created with this form as its
        ' host.
        InitializeConfigContext()

        moConfigGridContrller = New DALLEDEX.T4Grid.Configuration.ConfigurationGridController(Me, AlertSettingsGrid)

    End Sub
    Public Sub New(poArgs As SubmitChartAlertEventArgs)
        MyBase.New(WindowStartupParams.Empty, T4ClientWindow.Undefined, IcoResource.ReplayButton)
        InitializeComponent()
        InitializeConfigContext()

        ' Both fields are assigned before the grid controller is created, because the parameter,
        ' PostConfig and combo item code dereferences them.
        moArgs = poArgs
        moAlertConfig = poArgs.AlertConfig
        moConfigGridContrller = New DALLEDEX.T4Grid.Configuration.ConfigurationGridController(Me, AlertSettingsGrid)
        InitializeScreenText()
        ' Applies the Display theme once at construction so the grid and form colours match the
        ' current theme before the window is shown.
        OnCoreSettingsChanged(DefaultSettings.SettingType.Display)
    End Sub
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Sizing happens after the base OnShown, once the grids have laid out their rows.
        UpdateFormSize()
    End Sub

    Public Overrides Sub LoadSettings(Optional poNode As System.Xml.XmlNode = Nothing)
        MyBase.LoadSettings(poNode)
    End Sub
    Public Overrides Sub SaveSettings(poNode As System.Xml.XmlNode, Optional pblnMinimum As Boolean = False)
        MyBase.SaveSettings(poNode, pblnMinimum)

    End Sub
    Protected Overrides Sub OnCoreSettingsChanged(SettingType As DefaultSettings.SettingType)
        MyBase.OnCoreSettingsChanged(SettingType)

        ' SettingType is a flag set, so the masked test also matches a change that carries Display
        ' together with other flags.
        If (SettingType And DefaultSettings.SettingType.Display) = DefaultSettings.SettingType.Display Then
            APIPlus.ThemeController.ApplyThemeToGrid(AlertSettingsGrid)
            Me.BackColor = APIPlus.Theme.Instance.Styles.FormDisplay.BackColor
            Me.ForeColor = APIPlus.Theme.Instance.Styles.FlatStyleDisplay.FontColor
        End If
    End Sub
    Private WithEvents moAlertConfig As AlertDetailConfig
    ''' <summary>
    ''' Forwards the alert detail change to the grid host's listeners, then resizes because the
    ''' grid's display height may have changed.
    ''' </summary>
    Private Sub moAlertConfig_SettingChanged(sender As Object, e As EventArgs) Handles moAlertConfig.SettingChanged
        RaiseEvent ConfigurationChanged(Me, New ConfigChangedEventArgs(True))
        UpdateFormSize()
    End Sub

    Private Sub btnSubmit_Click(sender As Object, e As EventArgs) Handles btnSubmit.Click
        Try
        Catch ex As Exception
            Tracing.ErrorTrace("frmPriceAlert.btnSubmit_Click(), Error: {0}", ex)
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Public Event ConfigurationChanged As EventHandler(Of ConfigChangedEventArgs) Implements IConfigHost.ConfigurationChanged

    ReadOnly Property ConfigContext As ConfigContext Implements IConfigHost.ConfigContext
        Get
            Return moContext
        End Get
    End Property

    Public Sub RaiseConfigChanged() Implements IConfigHost.RaiseConfigChanged
        RaiseEvent ConfigurationChanged(Me, ConfigChangedEventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Called after a grid property edit; a value field names a data field of the chosen input
    ''' provider, so it is cleared when that provider changes.
    ''' </summary>
    Public Sub PostConfig(e As PostConfigArgs) Implements IConfigHost.PostConfig
        If e.PropertyInfo.Name = "Input1" Then
            ' Only when both old and new values are provider items is the alias compared; choosing
            ' the same alias keeps Value1, while any other case, such as an old or new value of
            ' Nothing, clears it.
            If TypeOf e.NewValue Is DataProviderItem AndAlso TypeOf e.OldValue Is DataProviderItem Then
                Dim loNew As DataProviderItem = e.NewValue
                Dim loOld As DataProviderItem = e.OldValue
                If loNew.Alias <> loOld.Alias Then
                    moArgs.Config.Value1 = DataProviderValueItem.Empty
                End If
            Else
                moArgs.Config.Value1 = DataProviderValueItem.Empty
            End If
        End If
        ' Same rule for the second input and Value2.
        If e.PropertyInfo.Name = "Input2" Then
            If TypeOf e.NewValue Is DataProviderItem AndAlso TypeOf e.OldValue Is DataProviderItem Then
                Dim loNew As DataProviderItem = e.NewValue
                Dim loOld As DataProviderItem = e.OldValue
                If loNew.Alias <> loOld.Alias Then
                    moArgs.Config.Value2 = DataProviderValueItem.Empty
                End If
            Else
                moArgs.Config.Value2 = DataProviderValueItem.Empty
            End If
        End If
        UpdateFormSize()
    End Sub
    ''' <summary>
    ''' Parameters from the chart alert config are added first, then those of the alert detail
    ''' config; the builder itself is returned as the sequence.
    ''' </summary>
    Public Function GetConfigurationParameters() As IEnumerable(Of ConfigParameter) Implements IConfigHost.GetConfigurationParameters
        Dim loBuilder As New ConfigBuilder(Me, ConfigContext)
        loBuilder.AddComponent(moArgs.Config)
        loBuilder.AddComponent(moAlertConfig)

        Return loBuilder
    End Function

    Private Sub InitializeScreenText()
        ' The title is the chart description followed by " - " and the localized "Chart Alert"
        ' text.
        Me.Text = moArgs.Chart.Description & " - " & ResourceManager.GetResourceString(Me.GetType, "Chart Alert")
    End Sub
    Private Sub InitializeConfigContext()

        ' Strings are resolved against this form's type in the resource manager.
        moContext.Localize = Function(s) ResourceManager.GetResourceString(Me.GetType, s)
        ' In alpha mode no member is hidden. Otherwise a member carrying exactly one RequiresBeta
        ' attribute is hidden unless the settings are beta and the attribute's level is Beta;
        ' members without the attribute are always shown.
        moContext.MemberFilter = Function(mi, r)
                                     If APIPlus.Settings.IsAlpha = True Then
                                         Return ConfigFilter.None
                                     Else
                                         Dim loAttributes = mi.GetCustomAttributes(GetType(RequiresBetaAttribute), True)
                                         If loAttributes.Length = 1 Then
                                             Dim loAtt As RequiresBetaAttribute = loAttributes(0)
                                             If APIPlus.Settings.IsBeta = False OrElse (APIPlus.Settings.IsBeta = True And loAtt.BetaLevel <> BetaLevel.Beta) Then
                                                 Return ConfigFilter.Hide
                                             End If
                                         End If
                                     End If
                                     Return ConfigFilter.None
                                 End Function
        ' The formatter shows a bar interval via ToString(False) and falls back to ToString for
        ' any other value.
        moContext.RegisterEditor(GetType(T4Chart.BarInterval), Function() New DALLEDEX.T4Chart.Configuration.GridEditors.IntervalEditor, Function(v) If(TypeOf v Is T4Chart.BarInterval, DirectCast(v, T4Chart.BarInterval).ToString(False), v.ToString))

        ' Alert action settings open in a popup editor that shares this form and context, with the
        ' tip on the left, no groups and an auto-sized form.
        moContext.RegisterEditor(GetType(AlertActionConfig),
                                 Function()
                                     Dim loEditor = New DALLEDEX.T4Grid.Configuration.GridEditors.ConfigurablePopupEditor(Me, moContext)
                                     loEditor.PopupTipMethod = TipMethod.Left
                                     loEditor.PopupShowGroups = False
                                     loEditor.PopupAutoSizeForm = True
                                     Return loEditor
                                 End Function)

        moContext.RegisterEditor(GetType(DataProviderItem),
                                 Function()
                                     Dim loEditor = New ComboBoxEditor
                                     ' The item list is cleared and rebuilt each time the combo
                                     ' initializes its items, so it follows the chart's current
                                     ' providers.
                                     loEditor.InitializeComboItems = Sub()
                                                                         DirectCast(loEditor, ComboBoxEditor).Items.Clear()
                                                                         For Each loItem In GetChartDataProviders()
                                                                             DirectCast(loEditor, ComboBoxEditor).Items.Add(loItem)
                                                                         Next
                                                                     End Sub
                                     Return loEditor
                                 End Function)
        ' The value combos are keyed by name and rebuild from the currently selected input, so
        ' after PostConfig clears a value the list shows the new provider's fields.
        moContext.RegisterEditor("Input1ValueCombo",
                                 Function()
                                     Dim loEditor = New ComboBoxEditor
                                     loEditor.InitializeComboItems = Sub()
                                                                         DirectCast(loEditor, ComboBoxEditor).Items.Clear()
                                                                         For Each loItem In GetProvider1Values()
                                                                             DirectCast(loEditor, ComboBoxEditor).Items.Add(loItem)
                                                                         Next
                                                                     End Sub
                                     Return loEditor
                                 End Function)
        moContext.RegisterEditor("Input2ValueCombo",
                                 Function()
                                     Dim loEditor = New ComboBoxEditor
                                     loEditor.InitializeComboItems = Sub()
                                                                         DirectCast(loEditor, ComboBoxEditor).Items.Clear()
                                                                         For Each loItem In GetProvider2Values()
                                                                             DirectCast(loEditor, ComboBoxEditor).Items.Add(loItem)
                                                                         Next
                                                                     End Sub
                                     Return loEditor
                                 End Function)
        ' Two fixed entries come first, then every system time zone; this list is built once when
        ' the editor is created and is not refreshed.
        moContext.RegisterEditor("TimeZone",
                                 Function()
                                     Dim loEditor = New ComboBoxEditor
                                     loEditor.Items.Add("( system )")
                                     loEditor.Items.Add("( local )")
                                     For Each loTZ In TimeZoneInfo.GetSystemTimeZones
                                         loEditor.Items.Add(loTZ.ToString)
                                     Next
                                     Return loEditor
                                 End Function)

        moContext.RegisterEditor(GetType(DALLEDEX.T4Grid.Configuration.GridEditors.TimeSpanValue), Function() New DALLEDEX.T4Grid.Configuration.GridEditors.TimeSpanEditor)


    End Sub

    ''' <summary>
    ''' The first entry is DataProviderItem.Empty so no provider can be chosen. Duplicate default
    ''' aliases get the lowest free numeric suffix from 2: three providers aliased "SMA" become
    ''' "SMA", "SMA2", "SMA3".
    ''' </summary>
    Private Function GetChartDataProviders() As IEnumerable(Of DataProviderItem)
        Dim loDP As New List(Of DataProviderItem)
        Dim loUsed As New HashSet(Of String)

        loDP.Add(DataProviderItem.Empty)

        For Each lo In moArgs.Chart.GetChartDataProviders
            Dim lsAlias = lo.DefaultAlias
            Dim lnDup = 2
            If loUsed.Contains(lsAlias) Then
                ' The loop skips suffixes already taken, so a provider already named "SMA2" pushes
                ' the next duplicate "SMA" to "SMA3".
                While loUsed.Contains(String.Format("{0}{1}", lsAlias, lnDup))
                    lnDup += 1
                End While

                lsAlias = String.Format("{0}{1}", lsAlias, lnDup)
            End If

            loUsed.Add(lsAlias)
            loDP.Add(New DataProviderItem(lsAlias, lo))
        Next
        Return loDP
    End Function
    ''' <summary>
    ''' A blank entry comes first; field names are added only when Input1 is set and not the empty
    ''' item, so with no provider the list holds only the blank.
    ''' </summary>
    Private Function GetProvider1Values() As IEnumerable(Of DataProviderValueItem)
        Dim loList As New List(Of DataProviderValueItem)
        loList.Add(New DataProviderValueItem("", ""))

        If moArgs.Config.Input1 IsNot Nothing AndAlso moArgs.Config.Input1 IsNot DataProviderItem.Empty Then
            For Each loItem As T4Chart.DataProvider.DataField In moArgs.Config.Input1.DataProvider.DataDefinition
                loList.Add(New DataProviderValueItem(loItem.Name, loItem.Name))
            Next
        End If

        Return loList
    End Function
    ''' <summary>
    ''' Same as GetProvider1Values but for Input2.
    ''' </summary>
    Private Function GetProvider2Values() As IEnumerable(Of DataProviderValueItem)
        Dim loList As New List(Of DataProviderValueItem)
        loList.Add(New DataProviderValueItem("", ""))

        If moArgs.Config.Input2 IsNot Nothing AndAlso moArgs.Config.Input2 IsNot DataProviderItem.Empty Then
            For Each loItem As T4Chart.DataProvider.DataField In moArgs.Config.Input2.DataProvider.DataDefinition
                loList.Add(New DataProviderValueItem(loItem.Name, loItem.Name))
            Next
        End If

        Return loList
    End Function
    ''' <summary>
    ''' The gap below the button panel is measured before resizing and preserved. Example: Height
    ''' 400, ButtonPanel.Top 350 and Height 40 give spacing 12; a 20-high studies label with grid
    ''' height 80 gives 20+120=140 (120 is the minimum); a 20-high alert label with grid height 200
    ''' gives 220; with StudiesPanel.Top 10 the new height is 140+220+10+40+12=422.
    ''' </summary>
    Private Sub UpdateFormSize()
        Dim lnButtonSpacing As Integer = Me.Height - (ButtonPanel.Top + ButtonPanel.Height) + 2

        Dim lnStudies As Integer = StudiesLabel.Height + Math.Max(StudiesGrid.TotalDisplayHeight, 120)
        StudiesPanel.Height = lnStudies

        Dim lnAlerts As Integer = AlertLabel.Height + AlertSettingsGrid.TotalDisplayHeight
        AlertPanel.Height = lnAlerts

        ' A negative spacing, when the button panel extends past the form, is treated as zero.
        Me.Height = lnStudies + lnAlerts + StudiesPanel.Top + ButtonPanel.Height + Math.Max(0, lnButtonSpacing)
    End Sub

    Private Sub Label1_Click(sender As Object, e As EventArgs) Handles AlertLabel.Click

    End Sub


End Class
End Namespace
