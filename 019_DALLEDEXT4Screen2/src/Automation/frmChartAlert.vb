' Hosts a settings grid in which the user configures an alert on a chart, built from a
' SubmitChartAlertEventArgs. The form implements IConfigHost. The ConfigurationGridController
' pulls the editable objects from GetConfigurationParameters, edits them with the editors
' registered in moContext, and calls PostConfig after each change. PostConfig clears a selected
' value field whenever its input provider changes, because the value list is built from that
' provider's fields. InitializeConfigContext must run before the controller is created, and moArgs
' must be set before the title, the combo lists or the parameters are built. After each change
' that can alter the grid's row count, the form height is refitted to the grid.
Imports System.Threading
Imports System.Reflection
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Chart
Imports DALLEDEX.T4Chart.Configuration.GridEditors
Imports DALLEDEX.T4Chart.ChartDataProvider
Imports DALLEDEX.T4Chart.DataProvider
Imports DALLEDEX.Automation.Alerts
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.UserEdit.Editors
Imports DALLEDEX.T4Grid.UserEdit


Namespace Automation
Public Class frmChartAlert
    Inherits frmCore
    Implements IConfigHost
    ''' <summary>
    ''' Holds the localization, member filter and editor registrations that the grid controller uses
    ''' to build and edit rows.
    ''' </summary>
    Private moContext As New ConfigContext
    Private moConfigGridContrller As ConfigurationGridController
    ''' <summary>
    ''' The submission being edited; its Config holds Input1/Input2 and Value1/Value2, and its Chart
    ''' supplies the data providers and the title.
    ''' </summary>
    Private moArgs As SubmitChartAlertEventArgs
    ''' <summary>
    ''' Declared WithEvents, so every assignment detaches SettingChanged from the previous config
    ''' and attaches it to the new one.
    ''' </summary>
    Private WithEvents moAlertConfig As AlertDetailConfig

#Region "Constructor"


    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub New(ByVal poParams As WindowStartupParams)
        MyBase.New(poParams, T4ClientWindow.Undefined, IcoResource.Alert)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitializeConfigContext()
        ' Created after InitializeConfigContext so the controller sees the registered editors and
        ' filter.
        moConfigGridContrller = New ConfigurationGridController(Me, AlertSettingsGrid)
    End Sub

    Public Sub New(ByVal poArgs As SubmitChartAlertEventArgs)
        MyBase.New(WindowStartupParams.Empty, T4ClientWindow.Undefined, IcoResource.Alert)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitializeConfigContext()
        moArgs = poArgs
        moAlertConfig = poArgs.AlertConfig
        moConfigGridContrller = New ConfigurationGridController(Me, AlertSettingsGrid)
        InitializeScreenText()
        ' Applies the Display theme at construction time rather than waiting for a settings
        ' notification.
        Me.OnCoreSettingsChanged(T4Screen2.Settings.DefaultSettings.SettingType.Display)
    End Sub

#End Region

    ''' <summary>
    ''' Replaces the edited submission in place. It notifies the grid, retitles the form and refits
    ''' the height to the new content.
    ''' </summary>
    Public Sub DisplaySubmission(poArgs As SubmitChartAlertEventArgs)
        moArgs = poArgs
        moAlertConfig = poArgs.AlertConfig
        RaiseConfigChanged()
        Me.InitializeScreenText()
        RaiseEvent ConfigurationChanged(Me, New ConfigChangedEventArgs(True))
        UpdateFormSize()
    End Sub

#Region "Overrides"  ' Overriden functions of baseclass

    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        MyBase.OnShown(e)

        ' Sizing waits until the form is shown, when the grid's TotalDisplayHeight reflects its
        ' rows.
        UpdateFormSize()
    End Sub

    Public Overrides Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing)

        MyBase.LoadSettings(poNode)

    End Sub

    Public Overrides Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, _
     Optional ByVal pblnMinimum As Boolean = False)

        MyBase.SaveSettings(poNode, pblnMinimum)

    End Sub

    Protected Overrides Sub OnCoreSettingsChanged(ByVal SettingType As DALLEDEX.T4Screen2.Settings.DefaultSettings.SettingType)
        MyBase.OnCoreSettingsChanged(SettingType)
        ' SettingType is tested as a bit flag, so a combined notification that includes Display
        ' still re-themes the grid and the form colours.
        If (SettingType And Settings.DefaultSettings.SettingType.Display) = Settings.DefaultSettings.SettingType.Display Then
            ThemeController.ApplyThemeToGrid(AlertSettingsGrid)
            Me.BackColor = Theme.Instance.Styles.FormDisplay.BackColor
            Me.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Raised by the alert config when one of its settings changes; the grid is told to rebuild and
    ''' the height is refitted, since rows may appear or disappear.
    ''' </summary>
    Private Sub moAlertConfig_SettingChanged(sender As Object, e As EventArgs) Handles moAlertConfig.SettingChanged
        RaiseEvent ConfigurationChanged(Me, New ConfigChangedEventArgs(True))
        UpdateFormSize()
    End Sub

    Private Sub btnSubmit_Click(sender As System.Object, e As System.EventArgs) Handles btnSubmit.Click
        Try
        Catch ex As Exception
            Tracing.ErrorTrace("frmPriceAlert.btnSubmit_Click(), Error: {0}", ex)
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub


#Region "Implementation of IConfigHost"

    <Browsable(False)> _
    Public Event ConfigurationChanged As EventHandler(Of ConfigChangedEventArgs) Implements IConfigHost.ConfigurationChanged
    <Browsable(False)> _
    Public ReadOnly Property ConfigContext As ConfigContext Implements IConfigHost.ConfigContext
        Get
            Return moContext
        End Get
    End Property


    Public Sub RaiseConfigChanged() Implements IConfigHost.RaiseConfigChanged
        RaiseEvent ConfigurationChanged(Me, ConfigChangedEventArgs.Empty)
    End Sub

    Public Sub PostConfig(ByVal e As DALLEDEX.T4Grid.Configuration.PostConfigArgs) Implements DALLEDEX.T4Grid.Configuration.IConfigHost.PostConfig
        ' NameOf yields just "Input1", so this matches the edited property by name. If both old
        ' and new values are providers, Value1 is cleared only when the alias differs, because
        ' Value1 names a field of the old provider. If either side is not a DataProviderItem, such
        ' as Nothing, Value1 is cleared unconditionally.
        If e.PropertyInfo.Name = NameOf(moArgs.Config.Input1) Then
            If TypeOf e.NewValue Is DataProviderItem AndAlso TypeOf e.OldValue Is DataProviderItem Then
                Dim NewValueItem As DataProviderItem = CType(e.NewValue, DataProviderItem)
                Dim OldValueItem As DataProviderItem = CType(e.OldValue, DataProviderItem)
                If NewValueItem.Alias <> OldValueItem.Alias Then _
                    moArgs.Config.Value1 = DataProviderValueItem.Empty
            Else
                moArgs.Config.Value1 = DataProviderValueItem.Empty
            End If
        End If

        ' Same rule for the second input and Value2.
        If e.PropertyInfo.Name = NameOf(moArgs.Config.Input2) Then
            If TypeOf e.NewValue Is DataProviderItem AndAlso TypeOf e.OldValue Is DataProviderItem Then
                Dim NewValueItem As DataProviderItem = CType(e.NewValue, DataProviderItem)
                Dim OldValueItem As DataProviderItem = CType(e.OldValue, DataProviderItem)
                If NewValueItem.Alias <> OldValueItem.Alias Then _
                    moArgs.Config.Value2 = DataProviderValueItem.Empty
            Else
                moArgs.Config.Value2 = DataProviderValueItem.Empty
            End If
        End If
        UpdateFormSize()
    End Sub

    ''' <summary>
    ''' The builder itself is returned as the enumerable of parameters. Config's members come first,
    ''' then the alert settings. moArgs must be set before this is called.
    ''' </summary>
    Public Function GetConfigurationParameters() As System.Collections.Generic.IEnumerable(Of ConfigParameter) Implements IConfigHost.GetConfigurationParameters
        Dim loBuilder As New ConfigBuilder(Me, ConfigContext)
        loBuilder.AddComponent(moArgs.Config)
        loBuilder.AddComponent(moAlertConfig)
        Return loBuilder
    End Function

#End Region

#Region "Initialization"

    Private Sub InitializeScreenText()
        ' Title reads "<chart description> - <localized 'Chart Alert'>".
        MyBase.Text = String.Concat(moArgs.Chart.Description, " - ", ResourceManager.GetResourceString(Me.GetType, "Chart Alert"))
    End Sub

    Private Sub InitializeConfigContext()
        ' Labels are localized against this form's type.
        moContext.Localize = Function(s As String) ResourceManager.GetResourceString(Me.GetType(), s)
        ' In alpha builds nothing is hidden. Otherwise a member carrying one RequiresBetaAttribute
        ' is hidden unless the build is beta and the attribute's level is exactly Beta. And binds
        ' tighter than OrElse here, giving the grouping Not IsBeta OrElse (IsBeta And level <>
        ' Beta). Members without the attribute are always shown.
        moContext.MemberFilter = Function(mi As MemberInfo, r As FilterReason) As ConfigFilter
                                     If APIPlus.Settings.IsAlpha() Then
                                         Return ConfigFilter.None
                                     Else
                                         Dim loAttributes As Object() = mi.GetCustomAttributes(GetType(RequiresBetaAttribute), True)
                                         If loAttributes.Length = 1 Then
                                             Dim leLevel As BetaLevel = CType(loAttributes(0), RequiresBetaAttribute).BetaLevel
                                             If Not APIPlus.Settings.IsBeta() OrElse APIPlus.Settings.IsBeta() And Not (leLevel = BetaLevel.Beta) Then Return ConfigFilter.Hide
                                         End If
                                         Return ConfigFilter.None
                                     End If
                                 End Function

        'Add Editor for intervals
        moContext.RegisterEditor(GetType(DALLEDEX.T4Chart.BarInterval), _
                                 Function() New T4Chart.Configuration.GridEditors.IntervalEditor, _
                                 Function(v As Object) If(TypeOf v Is BarInterval, DirectCast(v, BarInterval).ToString(False), v.ToString()))


        ' Alert actions open as a nested configurable popup that shares this context, so the same
        ' editors and filter apply inside it.
        moContext.RegisterEditor(GetType(AlertActionConfig), _
                                 Function() New T4Grid.Configuration.GridEditors.ConfigurablePopupEditor(Me, moContext) With _
                                 {.PopupTipMethod = T4Grid.Configuration.TipMethod.Thread, _
                                  .PopupShowGroups = False,
                                 .PopupAutoSizeForm = True})
        ' The item list is filled through InitializeComboItems rather than at creation, so it
        ' reflects the chart's providers each time the combo is initialized.
        moContext.RegisterEditor(GetType(DataProviderItem), _
                                             Function()
                                                 Dim editor As New Editors.ComboBoxEditor
                                                 editor.InitializeComboItems = _
                                                        Sub()
                                                            editor.Items.Clear()
                                                            For Each item As DataProviderItem In GetChartDataProviders()
                                                                editor.Items.Add(item)
                                                            Next
                                                        End Sub
                                                 Return editor
                                             End Function)

        ' Editors registered under a name rather than a type. The list is rebuilt from the current
        ' Input1 on each initialization, so it follows the most recent provider choice.
        moContext.RegisterEditor("Input1ValueCombo", _
                         Function()
                             Dim editor As New Editors.ComboBoxEditor
                             editor.InitializeComboItems = _
                                    Sub()
                                        editor.Items.Clear()
                                        For Each Item As DataProviderValueItem In GetProvider1Values()
                                            editor.Items.Add(Item)
                                        Next
                                    End Sub
                             Return editor
                         End Function)

        moContext.RegisterEditor("Input2ValueCombo", _
                 Function()
                     Dim editor As New Editors.ComboBoxEditor
                     editor.InitializeComboItems = _
                            Sub()
                                editor.Items.Clear()
                                For Each Item As DataProviderValueItem In GetProvider2Values()
                                    editor.Items.Add(Item)
                                Next
                            End Sub
                     Return editor
                 End Function)

        ' Two fixed placeholder entries come first, then one entry per system time zone's display
        ' string. This list is built once per editor instance.
        moContext.RegisterEditor("TimeZone", _
                         Function()
                             Dim loEditor As New Editors.ComboBoxEditor
                             loEditor.Items.Add("( system )")
                             loEditor.Items.Add("( local )")
                             For Each loTimeZoneInfo As TimeZoneInfo In TimeZoneInfo.GetSystemTimeZones
                                 loEditor.Items.Add(loTimeZoneInfo.ToString)
                             Next
                             Return loEditor
                         End Function)

        moContext.RegisterEditor(GetType(T4Grid.Configuration.GridEditors.TimeSpanValue), _
                                 Function() New T4Grid.Configuration.GridEditors.TimeSpanEditor)

    End Sub

    ''' <summary>
    ''' Lists the chart's providers behind a leading Empty entry, giving each a unique alias by
    ''' appending the lowest free number from 2 upward. For three providers whose default alias is
    ''' "SMA": the first stays "SMA"; the second finds "SMA" taken and "SMA2" free; the third finds
    ''' "SMA2" taken too, so ALO reaches 3 and it becomes "SMA3".
    ''' </summary>
    Private Function GetChartDataProviders() As IEnumerable(Of DataProviderItem)
        Dim loProviders As New List(Of DataProviderItem)
        Dim loAliases As New HashSet(Of String)
        loProviders.Add(DataProviderItem.Empty)
        For Each Provider As IChartDataProvider In moArgs.Chart.GetChartDataProviders
            Dim sAlias As String = Provider.DefaultAlias
            Dim ALO As Integer = 2
            If loAliases.Contains(sAlias) Then
                While loAliases.Contains(String.Format("{0}{1}", sAlias, ALO))
                    ALO += 1
                End While
                sAlias = String.Format("{0}{1}", sAlias, ALO)
            End If
            loAliases.Add(sAlias)
            loProviders.Add(New DataProviderItem(sAlias, Provider))
        Next
        Return loProviders
    End Function

    ''' <summary>
    ''' A blank entry always comes first so the value can be cleared. When Input1 is Nothing or the
    ''' Empty item (compared by reference), only that blank entry is returned; otherwise one entry
    ''' per field of the provider's data definition follows.
    ''' </summary>
    Private Function GetProvider1Values() As IEnumerable(Of DataProviderValueItem)
        Dim loProviders As New List(Of DataProviderValueItem)
        loProviders.Add(New DataProviderValueItem("", ""))
        If moArgs.Config.Input1 Is Nothing OrElse _
            moArgs.Config.Input1 Is DataProviderItem.Empty Then Return loProviders
        For Each field As DataField In moArgs.Config.Input1.DataProvider.DataDefinition
            loProviders.Add(New DataProviderValueItem(field.Name, field.Name))
        Next
        Return loProviders
    End Function

    Private Function GetProvider2Values() As IEnumerable(Of DataProviderValueItem)
        Dim loProviders As New List(Of DataProviderValueItem)
        loProviders.Add(New DataProviderValueItem("", ""))
        If moArgs.Config.Input2 Is Nothing OrElse _
            moArgs.Config.Input2 Is DataProviderItem.Empty Then Return loProviders
        For Each field As DataField In moArgs.Config.Input2.DataProvider.DataDefinition
            loProviders.Add(New DataProviderValueItem(field.Name, field.Name))
        Next
        Return loProviders
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' The margin is the current space below the button panel plus 2. Height includes the window
    ''' border and caption, while Top is in client coordinates, so this margin also absorbs the
    ''' window chrome. Example: Height 400 with the panel at Top 350 and Height 40 gives a margin of
    ''' 12. A grid needing 300 pixels at Top 10 then sets Height to 300+10+40+12 = 362. Math.Max
    ''' keeps a negative margin from shrinking the form further.
    ''' </summary>
    Private Sub UpdateFormSize()
        Dim lnTopMargin As Integer = Me.Height - (ButtonPanel.Top + ButtonPanel.Height) + 2
        Me.Height = AlertSettingsGrid.TotalDisplayHeight + _
                                    AlertSettingsGrid.Top + _
                                    ButtonPanel.Height + _
                                    Math.Max(0, lnTopMargin)
    End Sub

#End Region
    Private Sub Label1_Click(sender As Object, e As EventArgs)

    End Sub
End Class
End Namespace
