' Keeps one shared store of settings and configuration for the screen: the option sheet, portfolio
' and FAST board view collections, per-theme display settings, account search, option settings and
' order and trade check marks. It also acts as the host that a configuration grid queries for its
' parameter list and editors. The constructor builds the theme table and registers editors on one
' ConfigContext. LoadSettings reads the XML, applies the stored theme through SetTheme, and then
' restores per-contract and per-order state. SaveSettings writes all of this back under the same
' element names. Edits come back through PostConfig, which reapplies colours and raises
' SettingsChanged for listeners.
Imports System.Xml
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Settings.Config
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.UserEdit
Imports DALLEDEX.T4Grid.UserEdit.Editors
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports DALLEDEX.T4Screen2.OptionSheet
Imports System.Reflection
Imports DALLEDEX.T4Grid.Configuration.GridEditors
Imports DALLEDEX.Automation.Alerts
Imports DALLEDEX.T4Chart.Configuration.GridEditors
Imports DALLEDEX.APIPlus
Imports DALLEDEX.APIPlus.OrderTemplates
Imports DALLEDEX.T4Screen2.Options.GlobalConfig
Imports DALLEDEX.T4Screen2.Portfolio.Config
Imports DALLEDEX.T4Screen2.FastBoard.Config
Imports DALLEDEX.T4Screen2.OptionStrategySolver.Config
Imports DALLEDEX.T4Screen2.Properties.Editors

Namespace Settings
''' <summary>
''' Implements IConfigHost so a configuration grid can ask it for parameters, editors and change
''' notices, and ISettings so callers can load, save and switch themes without knowing this type.
''' </summary>
Friend Class SharedSettingsHost
    Implements IConfigHost, ISettings, IDisposable
    ''' <summary>
    ''' The single shared instance, built when the type initialises. The constructor is private, so
    ''' every caller reaches state through this field, and the editor lambdas below refer to it as
    ''' Instance.
    ''' </summary>
    Public Shared ReadOnly Instance As SharedSettingsHost = New SharedSettingsHost

    ''' <summary>
    ''' True once the shared field has been set by type initialisation.
    ''' </summary>
    Public Shared ReadOnly Property HasInstance As Boolean
        Get
            If Instance IsNot Nothing Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' View collections built in the constructor with RaiseConfigChanged as their callback, so a
    ''' change inside a collection raises ConfigurationChanged on this host.
    ''' </summary>
    Private moSheetViews As OptionSheet.Config.ViewConfigs
    Private moPortfolioViews As Portfolio.Config.ViewConfigs
    Private moPortfolioSettings As PortfolioSettings
    Private moFASTViews As FastBoard.Config.ViewConfigs
    Private moAccountSearch As ListSearchConfig
    Private moOptionsGlobalSettings As OptionsGlobalSettings
    Private moOptionsGlobalClickTradingConfig As OptionsClickTradingConfig = New OptionsClickTradingConfig()
    Private moOptionStrategySolverConfig As OptionStrategySolverConfig = New OptionStrategySolverConfig()
    ''' <summary>
    ''' Guards the one-time part of LoadSettings; after the first load, later calls only reapply
    ''' contract and order state.
    ''' </summary>
    Private mblnSettingsLoaded As Boolean = False
    ''' <summary>
    ''' Shared by every editor registration and by ConfigBuilder in GetConfigurationParameters, so
    ''' editors, the member filter and localisation act the same in every grid this host feeds.
    ''' </summary>
    Private moContext As ConfigContext = New ConfigContext
    Private miCurrentLayoutIndex As Integer = -1
    Private mbIsDisposed As Boolean = False

    ''' <summary>
    ''' Display settings per theme, keyed by each entry's Config.ThemeName. The empty-string key is
    ''' the fallback used by SetTheme and the entry whose sheet formats and heat map LoadSettings
    ''' and SaveSettings handle.
    ''' </summary>
    Private moDisplaySettingsList As Dictionary(Of String, DisplaySettings) = New Dictionary(Of String, DisplaySettings)
    Private moDisplayTheme As DisplayTheme = New DisplayTheme
    ''' <summary>
    ''' Starts as a fresh object that is not in the theme table, so the first SetTheme call always
    ''' finds a different entry and applies colours and raises its events.
    ''' </summary>
    Private moDisplaySettings As DisplaySettings = New DisplaySettings

    ''' <summary>
    ''' Builds the theme table, the view collections and the shared ConfigContext with its member
    ''' filter and editors. Order matters: the context must be set up before InitConfigEditors
    ''' registers the rest of the editors on it.
    ''' </summary>
    Private Sub New()
        ' At design time the theme table stays empty; only at runtime are the default and "Dark"
        ' entries created.
        If LicenseManager.UsageMode = LicenseUsageMode.Runtime Then
            Dim displaySettings1 As DisplaySettings = New DisplaySettings()
            ' Each theme entry and its Styles, Config and SheetFormats parts are reset through a
            ' filter built from the theme name, so each entry starts from that theme's defaults
            ' before any stored values are loaded over it.
            ConfigUtil.ResetConfigDefaults(displaySettings1, New DisplayThemeDefaultValueFilter(""))
            ConfigUtil.ResetConfigDefaults(displaySettings1.Styles, New DisplayThemeDefaultValueFilter(""))
            ConfigUtil.ResetConfigDefaults(displaySettings1.Config, New DisplayThemeDefaultValueFilter(""))
            ConfigUtil.ResetConfigDefaults(displaySettings1.SheetFormats, New DisplayThemeDefaultValueFilter(""))
            ' The key is read from Config.ThemeName after the reset, so the entry is stored under
            ' whatever name that theme's defaults give it.
            moDisplaySettingsList.Add(displaySettings1.Config.ThemeName, displaySettings1)

            Dim displaySettings2 As DisplaySettings = New DisplaySettings()
            ConfigUtil.ResetConfigDefaults(displaySettings2, New DisplayThemeDefaultValueFilter("Dark"))
            ConfigUtil.ResetConfigDefaults(displaySettings2.Styles, New DisplayThemeDefaultValueFilter("Dark"))
            ConfigUtil.ResetConfigDefaults(displaySettings2.Config, New DisplayThemeDefaultValueFilter("Dark"))
            ConfigUtil.ResetConfigDefaults(displaySettings2.SheetFormats, New DisplayThemeDefaultValueFilter("Dark"))
            moDisplaySettingsList.Add(displaySettings2.Config.ThemeName, displaySettings2)
        End If
        ' Passing RaiseConfigChanged lets each collection tell this host that its contents
        ' changed.
        moSheetViews = New OptionSheet.Config.ViewConfigs(AddressOf Me.RaiseConfigChanged)
        moPortfolioViews = New Portfolio.Config.ViewConfigs(AddressOf Me.RaiseConfigChanged)
        moPortfolioSettings = New PortfolioSettings()
        moFASTViews = New FastBoard.Config.ViewConfigs(AddressOf Me.RaiseConfigChanged)
        moOptionsGlobalSettings = New OptionsGlobalSettings()
        moAccountSearch = New ListSearchConfig()
        ' Labels are looked up as resource strings for this type, so the grid shows localised
        ' text.
        moContext.Localize = Function(s) ResourceManager.GetResourceString(Me.GetType(), s)
        ' Decides for each member whether the configuration grid shows it. Alpha builds see
        ' everything. Members with no RequiresBetaAttribute are always shown. A member with one
        ' such attribute is shown in a beta build only when its level is BetaLevel.Beta; in any
        ' build that is neither alpha nor beta it is hidden.
        moContext.MemberFilter = Function(mi As MemberInfo, r As FilterReason) As ConfigFilter
                                     If APIPlus.Settings.IsAlpha() Then Return ConfigFilter.Include
                                     Dim attr As Object() = mi.GetCustomAttributes(GetType(RequiresBetaAttribute), True)
                                     ' Only the case of exactly one attribute is checked; with
                                     ' zero the member falls through to Include.
                                     If attr.Length = 1 Then
                                         Dim attr1 As RequiresBetaAttribute = DirectCast(attr(0), RequiresBetaAttribute)
                                         Dim bl = attr1.BetaLevel
                                         ' Example: in a beta build a member marked with a level
                                         ' other than BetaLevel.Beta is excluded, while one marked
                                         ' BetaLevel.Beta is included.
                                         If (Not APIPlus.Settings.IsBeta()) OrElse (APIPlus.Settings.IsBeta() And bl <> BetaLevel.Beta) Then Return ConfigFilter.Exclude
                                     End If
                                     Return ConfigFilter.Include
                                 End Function
        ' Editors are registered by type, and the second lambda turns a value into display text.
        ' BarInterval values use ToString(False); any other value falls back to its plain
        ' ToString.
        moContext.RegisterEditor(GetType(T4Chart.BarInterval),
                              Function() New IntervalEditor(),
                              Function(v As Object)
                                  If TypeOf v Is T4Chart.BarInterval Then
                                      Return DirectCast(v, T4Chart.BarInterval).ToString(False)
                                  Else
                                      Return v.ToString()
                                  End If
                              End Function)

        ' Alert action settings open in a popup editor that is auto-sized, shows no groups and
        ' shows tips on the control.
        moContext.RegisterEditor(GetType(AlertActionConfig),
                        Function()
                            Dim popup As ConfigurablePopupEditor = New ConfigurablePopupEditor(Me, Me.moContext)
                            popup.PopupTipMethod = TipMethod.Control
                            popup.PopupShowGroups = False
                            popup.PopupAutoSizeForm = True
                            Return popup
                        End Function)

        ' Registered by key, not by type, so a member asks for this editor by name. The list
        ' offers two special entries first and then every system time zone in the order the system
        ' returns them.
        moContext.RegisterEditor("TimeZone",
                            Function()
                                Dim editor As ComboBoxEditor = New ComboBoxEditor()
                                editor.Items.Add("( system )")
                                editor.Items.Add("( local )")
                                For Each ti As TimeZoneInfo In TimeZoneInfo.GetSystemTimeZones()
                                    editor.Items.Add(ti.ToString())
                                Next
                                Return editor
                            End Function)
        ' Registers the rest of the editors on the same context once the setup above is done.
        Me.InitConfigEditors()
    End Sub

    ''' <summary>
    ''' Only sets the disposed flag; it frees nothing and unhooks no handlers.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If mbIsDisposed = False Then
            Me.mbIsDisposed = True
        End If
    End Sub

    ''' <summary>
    ''' Plain lookup in the theme table, exact key match; returns False and leaves the output
    ''' Nothing when the theme is absent.
    ''' </summary>
    Public Function TryGetDisplaySettings(theme As String, ByRef displaysettings As DisplaySettings) As Boolean Implements ISettings.TryGetDisplaySettings
        Return moDisplaySettingsList.TryGetValue(theme, displaysettings)
    End Function

    ''' <summary>
    ''' Switches the active display settings. An unknown name falls back to the empty-string entry.
    ''' Example: SetTheme("Blue") with no "Blue" key picks the "" entry, and if that is already
    ''' active nothing is raised.
    ''' </summary>
    Public Sub SetTheme(theme As String) Implements ISettings.SetTheme
        Dim oDisplaySettings As DisplaySettings = Nothing
        If Not moDisplaySettingsList.TryGetValue(theme, oDisplaySettings) Then
            moDisplaySettingsList.TryGetValue("", oDisplaySettings)
        End If
        ' Reference comparison, so setting the current theme again raises nothing and repaints
        ' nothing.
        If moDisplaySettings IsNot oDisplaySettings Then
            moDisplaySettings = oDisplaySettings
            ' Keeps the DisplayTheme object in step with the active entry; ResetTheme compares
            ' against this name.
            moDisplayTheme.Theme = moDisplaySettings.Config.ThemeName
            ' Colours are pushed into the shared statics before the theme-changed and
            ' settings-changed events fire, so handlers read the new values.
            UpdateT4Colors()
            APIPlus.Theme.Instance.RaiseThemeChanged()
            Dim args = New OptionSheet.EventArgs.SharedSettingsChangedEventArgs(SharedSettingsChangedCategory.Theme, "")
            RaiseEvent SettingsChanged(Me, args)
            Me.RaiseConfigChanged()
        End If
    End Sub

    ''' <summary>
    ''' Resets the named theme's entry and its parts to that theme's defaults. Unknown names do
    ''' nothing. Events and colour updates happen only when the reset theme is the one now active.
    ''' </summary>
    Public Sub ResetTheme(theme As String) Implements ISettings.ResetTheme
        Dim oDisplaySettings As DisplaySettings = Nothing
        If moDisplaySettingsList.TryGetValue(theme, oDisplaySettings) Then
            Dim filter As DisplayThemeDefaultValueFilter = New DisplayThemeDefaultValueFilter(theme)
            ConfigUtil.ResetConfigDefaults(oDisplaySettings.Config, filter)
            ConfigUtil.ResetConfigDefaults(oDisplaySettings, filter)
            ConfigUtil.ResetConfigDefaults(oDisplaySettings.Styles, filter)
            ConfigUtil.ResetConfigDefaults(oDisplaySettings.SheetFormats, filter)
            ConfigUtil.ResetConfigDefaults(oDisplaySettings.OptionsGlobalHeatMap, filter)
            ' Compares against the name stored by SetTheme, so resetting a theme that is not
            ' active changes only its stored values and does not repaint.
            If theme.Equals(DisplayThemes.Theme) Then
                ' When the theme is active, the DisplaySettings property returns the same object
                ' found in the table, so these resets repeat the ones above on that entry before
                ' colours are reapplied.
                ConfigUtil.ResetConfigDefaults(SharedSettingsHost.Instance.DisplaySettings, filter)
                ConfigUtil.ResetConfigDefaults(SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap, filter)
                ConfigUtil.ResetConfigDefaults(SharedSettingsHost.Instance.DisplaySettings.Config, filter)
                ConfigUtil.ResetConfigDefaults(SharedSettingsHost.Instance.DisplaySettings.Styles, filter)
                ConfigUtil.ResetConfigDefaults(SharedSettingsHost.Instance.DisplaySettings.SheetFormats, filter)
                UpdateT4Colors()
                Dim args = New OptionSheet.EventArgs.SharedSettingsChangedEventArgs(SharedSettingsChangedCategory.Theme, "")
                RaiseEvent SettingsChanged(Me, args)
                Me.RaiseConfigChanged()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Exposed as the component that holds the theme choice; GetConfigurationParameters adds it to
    ''' the grid.
    ''' </summary>
    Public ReadOnly Property DisplayThemes As DisplayTheme Implements ISettings.DisplayThemes
        Get
            Return moDisplayTheme
        End Get
    End Property

    ''' <summary>
    ''' The display settings of the active theme, replaced whenever SetTheme picks a different
    ''' entry.
    ''' </summary>
    Public ReadOnly Property DisplaySettings As DisplaySettings Implements ISettings.DisplaySettings
        Get
            Return Me.moDisplaySettings
        End Get
    End Property

    Public ReadOnly Property AccountSearch As ListSearchConfig Implements ISettings.AccountSearch
        Get
            Return moAccountSearch
        End Get
    End Property

    Public ReadOnly Property SheetViews As OptionSheet.Config.ViewConfigs
        Get
            Return Me.moSheetViews
        End Get
    End Property

    Public ReadOnly Property OptionStrategySolverConfig As OptionStrategySolverConfig
        Get
            Return moOptionStrategySolverConfig
        End Get
    End Property

    Public ReadOnly Property PortfolioViews As Portfolio.Config.ViewConfigs
        Get
            Return Me.moPortfolioViews
        End Get
    End Property

    Public ReadOnly Property PortfolioSettings As Config.PortfolioSettings
        Get
            Return Me.moPortfolioSettings
        End Get
    End Property

    Public ReadOnly Property FASTViews As FastBoard.Config.ViewConfigs
        Get
            Return Me.moFASTViews
        End Get
    End Property

    Public ReadOnly Property OptionsGlobalSettings As Options.GlobalConfig.OptionsGlobalSettings
        Get
            Return Me.moOptionsGlobalSettings
        End Get
    End Property

    Public ReadOnly Property OptionsGlobalClickTradingConfig As Options.GlobalConfig.OptionsClickTradingConfig
        Get
            Return Me.moOptionsGlobalClickTradingConfig
        End Get
    End Property

    ''' <summary>
    ''' Raises ConfigurationChanged with empty arguments; the view collections and the add-view
    ''' editors call it after their contents change.
    ''' </summary>
    Public Sub RaiseConfigChanged() Implements IConfigHost.RaiseConfigChanged
        RaiseEvent ConfigurationChanged(Me, ConfigChangedEventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Same event, but carries the flag that tells listeners whether open editors should close.
    ''' </summary>
    Public Sub RaiseConfigChanged(pbCloseEditors As Boolean)
        RaiseEvent ConfigurationChanged(Me, New ConfigChangedEventArgs(pbCloseEditors))
    End Sub

    Public ReadOnly Property ConfigContext As ConfigContext Implements IConfigHost.ConfigContext
        Get
            Return moContext
        End Get
    End Property

    Public Event ConfigurationChanged(sender As Object, e As ConfigChangedEventArgs) Implements IConfigHost.ConfigurationChanged

    ''' <summary>
    ''' Builds the parameter list for the configuration grid by adding components in a fixed
    ''' sequence. Global settings always come first; alert settings are added only in alpha builds;
    ''' option, sheet, portfolio and FAST parts depend on the user's roles.
    ''' </summary>
    Public Function GetConfigurationParameters() As IEnumerable(Of ConfigParameter) Implements IConfigHost.GetConfigurationParameters
        Dim builder As ConfigBuilder = New ConfigBuilder(Me, Me.moContext)
        Try
            builder.AddComponent(GlobalCore.Settings.GlobalSettings)
            builder.AddComponent(GlobalCore.Settings.OrderTicketSettings)
            builder.AddComponent(GlobalCore.Settings.DDESettings)
            builder.AddComponent(GlobalCore.Settings.RTDSettings)
            builder.AddComponent(GlobalCore.Settings.ReportSettings)
            ' Theme components come from the shared instance, so the grid edits the active theme's
            ' objects.
            builder.AddComponent(Instance.DisplayThemes)
            builder.AddComponent(Instance.DisplaySettings.Styles)
            builder.AddComponent(Instance.DisplaySettings.Config)
            builder.AddComponent(Instance.DisplaySettings)
            builder.AddComponent(GlobalCore.Settings.OrderEntrySettings)
            builder.AddComponent(GlobalCore.Settings.NumPickerSettings)
            builder.AddComponent(OrderTemplateManager.Instance.SystemTemplates.FlattenPositionTemplate)
            builder.AddComponent(OrderTemplateManager.Instance.SystemTemplates.ReversePositionTemplate)
            builder.AddComponent(GlobalCore.Forms.MainForm)
            builder.AddComponent(GlobalCore.Settings.ContractSettings)
            builder.AddComponent(GlobalCore.Settings.ChartSettings)
            builder.AddComponent(GlobalCore.Settings.OrderbookSettings)
            builder.AddComponent(GlobalCore.Settings.FillsSettings)
            builder.AddComponent(GlobalCore.Settings.QuoteBoardSettings)
            builder.AddComponent(GlobalCore.Settings.AccountBoardSettings)
            builder.AddComponent(GlobalCore.Settings.AccountActivitySettings)
            ' Adds one component for each alert view display returned at call time.
            For Each avd As AlertView In GlobalCore.Alerts.GetViewDisplay()
                builder.AddComponent(avd.Config)
            Next
            If APIPlus.Settings.IsAlpha() Then
                builder.AddComponent(GlobalCore.Settings.AlertSettings)
            End If
            ' Either role adds the option settings and sheet views; only ANTS1 also adds the heat
            ' map, portfolio and FAST parts.
            If GlobalCore.Host.UserData.InRoleANTS1 OrElse GlobalCore.Host.UserData.InRoleANTSAuto1 Then
                builder.AddComponent(moOptionsGlobalSettings)
                builder.AddComponent(moOptionsGlobalClickTradingConfig)
                If GlobalCore.Host.UserData.InRoleANTS1 Then
                    builder.AddComponent(Me.moDisplaySettings.OptionsGlobalHeatMap)
                End If

                builder.AddComponent(moSheetViews)

                ' Each view is also added through its display wrapper, next to the collection
                ' itself.
                For Each vc As OptionSheet.Config.ViewConfig In moSheetViews
                    builder.AddComponent(New OptionSheet.Config.ViewConfigDisplayWrapper(vc))
                Next

                builder.AddComponent(Me.moDisplaySettings.SheetFormats)
                If GlobalCore.Host.UserData.InRoleANTS1 Then
                    builder.AddComponent(moPortfolioSettings)
                    builder.AddComponent(moPortfolioViews)

                    For Each vc As Portfolio.Config.ViewConfig In moPortfolioViews
                        builder.AddComponent(New Portfolio.Config.ViewConfigDisplayWrapper(vc))
                    Next

                    builder.AddComponent(moFASTViews)
                    For Each vc As FastBoard.Config.ViewConfig In moFASTViews
                        builder.AddComponent(New FastBoard.Config.ViewConfigDisplayWrapper(vc))
                    Next

                End If
            End If
        Catch e As Exception
            ' A failure is traced and the builder is still returned with whatever was added before
            ' it, so the grid shows a partial list instead of failing.
            Tracing.ErrorTrace("frmProperties2.GetConfigurationParameters(), Error: {0}", e)
        End Try
        ' The builder itself is returned as the parameter list.
        Return builder
    End Function

    ''' <summary>
    ''' Runs after a grid edit. It works out a change category and then, unless the edited owner is
    ''' the alert settings, reapplies colours and raises the global and shared change events.
    ''' </summary>
    Public Sub PostConfig(e As PostConfigArgs) Implements IConfigHost.PostConfig
        Try
            ' Default when no category can be found: Undefined with an empty object id.
            Dim args = New OptionSheet.EventArgs.SharedSettingsChangedEventArgs(SharedSettingsChangedCategory.Undefined, "")
            If e IsNot Nothing AndAlso e.Parameter IsNot Nothing AndAlso e.Parameter.Owner IsNot Nothing Then
                ' The category comes from a SharedSettingsChangedAttribute on the owner's type,
                ' inherited ones included; the first one found wins and the edited object's id
                ' goes with it.
                Dim sca As Object() = e.Parameter.Owner.GetType().GetCustomAttributes(GetType(SharedSettingsChangedAttribute), True)
                If sca IsNot Nothing AndAlso sca.Length > 0 Then
                    Dim ssca As SharedSettingsChangedAttribute = TryCast(sca(0), SharedSettingsChangedAttribute)
                    If ssca IsNot Nothing Then
                        args = New OptionSheet.EventArgs.SharedSettingsChangedEventArgs(ssca.ConfigUpdateCategory, e.ObjectID)
                    End If
                End If
            End If
            ' Edits to alert settings skip the whole refresh, so no repaint or settings-changed
            ' event follows them.
            If e.Parameter.Owner IsNot GlobalCore.Settings.AlertSettings Then
                UpdateT4Colors()
                Theme.Instance.RaiseThemeChanged()
                GlobalCore.Settings.RaiseSettingsChanged(DefaultSettings.SettingType.All)
                ' The numpad gets its own event only when the edited object is the NumPicker
                ' settings, matched by object id.
                If e.ObjectID = GlobalCore.Settings.NumPickerSettings.ObjectId Then
                    GlobalCore.Settings.RaiseNumpadSettingsChanged()
                End If
                ' Raised with the shared instance as sender, the same sender
                ' RaiseSharedSettingsChanged uses.
                RaiseEvent SettingsChanged(Instance, args)
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the active theme's styles into the theme, the grid editor styles and several shared
    ''' static colour defaults. Anything drawn later reads these, so it must run after every change
    ''' of moDisplaySettings.
    ''' </summary>
    Public Sub UpdateT4Colors() Implements ISettings.UpdateT4Colors
        Try
            Theme.Instance.UpdateStyles(moDisplaySettings.Styles)
            Theme.Instance.UpdateConfig(moDisplaySettings.Config)
            T4Grid.T4Grid.RegisterEditorThemeStyles(New GridEditorThemeStyles(moDisplaySettings.Styles))
            With moDisplaySettings.Styles
                ' The config grid theme takes its colours from the grid styles; row colours copy
                ' the base grid colours.
                Controls.Themes.ConfigGridTheme.Default.BackColor = .GridDisplay.BackColor
                Controls.Themes.ConfigGridTheme.Default.ForeColor = .GridDisplay.FontColor
                Controls.Themes.ConfigGridTheme.Default.HeaderBackColor = .GridHeaderDisplay.BackColor
                Controls.Themes.ConfigGridTheme.Default.HeaderForeColor = .GridHeaderDisplay.FontColor
                Controls.Themes.ConfigGridTheme.Default.HeaderLineColor = .GridHeaderDisplay.BorderColor
                Controls.Themes.ConfigGridTheme.Default.RowBackColor = .GridDisplay.BackColor
                Controls.Themes.ConfigGridTheme.Default.RowForeColor = .GridDisplay.FontColor
                ' Group headers reuse the header colours, so one style drives both.
                Controls.Themes.ConfigGridTheme.Default.GroupHeaderBackColor = .GridHeaderDisplay.BackColor
                Controls.Themes.ConfigGridTheme.Default.GroupHeaderForeColor = .GridHeaderDisplay.FontColor
                Controls.Themes.ConfigGridTheme.Default.RowSelectedBackColor = .GridRowSelectedDisplay.BackColor
                Controls.Themes.ConfigGridTheme.Default.AppWorkspace = .GridAppWorkspace.BackColor
                Controls.Themes.ConfigGridTheme.Default.LineColor = .GridDisplay.BorderColor
                ConfigurationGridController.DisabledForeColor = .GridDisabledDisplay.FontColor
                ConfigurationGridController.DisabledBackColor = .GridDisabledDisplay.BackColor

                ' Scrollbar colours are split into arrow, channel and thumb states; each property
                ' takes either the back or the font colour of its style.
                Scroll.ThemeScrollControl.DefaultScrollbarStyle.ArrowBackcolor = .ScrollArrowDisplay.BackColor
                Scroll.ThemeScrollControl.DefaultScrollbarStyle.ArrowDownForecolor = .ScrollArrowDownDisplay.FontColor
                Scroll.ThemeScrollControl.DefaultScrollbarStyle.ArrowForecolor = .ScrollArrowDisplay.FontColor
                Scroll.ThemeScrollControl.DefaultScrollbarStyle.ArrowOverForecolor = .ScrollArrowOverDisplay.FontColor
                Scroll.ThemeScrollControl.DefaultScrollbarStyle.ChannelBackcolor = .ScrollChannelDisplay.BackColor
                Scroll.ThemeScrollControl.DefaultScrollbarStyle.ThumbBackcolor = .ScrollThumbDisplay.BackColor
                Scroll.ThemeScrollControl.DefaultScrollbarStyle.ThumbDownBackcolor = .ScrollThumbDownDisplay.BackColor
                Scroll.ThemeScrollControl.DefaultScrollbarStyle.ThumbOverBackcolor = .ScrollThumbOverDisplay.BackColor

            End With
        Catch ex As Exception
            ' A failure partway through is traced, and the values set before it stay applied.
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Lists the layouts for the Layout editor. In dual mode it returns two server entries,
    ''' otherwise one, then the local settings file names. Example: dual with names A and B gives
    ''' "(Primary) - A", "(Secondary) - B", then the files.
    ''' </summary>
    Private Function GetLayoutList() As String()
        Dim layouts As List(Of String) = New List(Of String)
        Try
            If GlobalCore.DualLayout Then
                layouts.Add($"(Primary) - {GlobalCore.PrimaryName}")
                layouts.Add($"(Secondary) - {GlobalCore.SecondaryName}")
            Else
                layouts.Add($"(Primary) - Server")
            End If
            ' If this throws, the entries added so far are still returned.
            layouts.AddRange(GlobalCore.GetLocalSettingsFileNames())
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return layouts.ToArray()
    End Function

    ''' <summary>
    ''' Registers the remaining named and typed editors on the shared context; any exception is
    ''' traced and stops later registrations.
    ''' </summary>
    Private Sub InitConfigEditors()
        Try
            ' Both sound keys open a WAV file picker; they differ only in the starting folder
            ' passed in.
            moContext.RegisterEditor("SoundFileOpen",
                                Function() New Editors.FileOpenEditor("Wav (*.Wav)|*.Wav", "Wav", Audio_Path),
                                Function(oVal As Object) oVal.ToString)
            moContext.RegisterEditor("AlarmFileOpen",
                                Function() New Editors.FileOpenEditor("Wav (*.Wav)|*.Wav", "Wav", Alarm_Audio_Path),
                                Function(oVal As Object) oVal.ToString)

            ' Drop-down only, so users cannot type a layout name.
            moContext.RegisterEditor("Layout",
                                Function()
                                    Dim editor As ComboBoxEditor = New ComboBoxEditor()
                                    editor.DropDownStyle = ComboBoxStyle.DropDownList
                                    ' Refills the items each time the combo is initialised, so
                                    ' layout files added since the last open appear; Sorted
                                    ' reorders the list after it is filled.
                                    editor.InitializeComboItems = Sub()
                                                                      editor.Items.Clear()
                                                                      editor.Sorted = True
                                                                      editor.Items.AddRange(Me.GetLayoutList())
                                                                  End Sub
                                    ' Wrapped so a value is committed only when the user confirms
                                    ' it, not on every change.
                                    Return New CommitOnlyEditorContainer(editor, True)
                                End Function,
                                Function(oVal As Object) oVal.ToString)

            ' Every style type below gets the same popup editor and renders its value through
            ' Theme.CustomRenderStyleProperty.
            moContext.RegisterEditor(GetType(StyleFc),
                                Function() New ConfigurablePopupEditor(Instance, moContext),
                                AddressOf Theme.CustomRenderStyleProperty)
            moContext.RegisterEditor(GetType(StylePc),
                                Function() New ConfigurablePopupEditor(Instance, moContext),
                                AddressOf Theme.CustomRenderStyleProperty)
            moContext.RegisterEditor(GetType(StyleBg),
                                Function() New ConfigurablePopupEditor(Instance, moContext),
                                AddressOf Theme.CustomRenderStyleProperty)
            moContext.RegisterEditor(GetType(StyleBgFc),
                                Function() New ConfigurablePopupEditor(Instance, moContext),
                                AddressOf Theme.CustomRenderStyleProperty)
            moContext.RegisterEditor(GetType(StyleBgFcPc),
                                Function() New ConfigurablePopupEditor(Instance, moContext),
                                AddressOf Theme.CustomRenderStyleProperty)
            moContext.RegisterEditor(GetType(StyleBgAltBg),
                                Function() New ConfigurablePopupEditor(Instance, moContext),
                                AddressOf Theme.CustomRenderStyleProperty)
            moContext.RegisterEditor(GetType(StyleBgAltBgFc),
                                Function() New ConfigurablePopupEditor(Instance, moContext),
                                AddressOf Theme.CustomRenderStyleProperty)
            moContext.RegisterEditor(GetType(StyleBgAltBgFcPc),
                                Function() New ConfigurablePopupEditor(Instance, moContext),
                                AddressOf Theme.CustomRenderStyleProperty)
            moContext.RegisterEditor(GetType(StyleBrdr),
                                Function() New ConfigurablePopupEditor(Instance, moContext),
                                AddressOf Theme.CustomRenderStyleProperty)
            moContext.RegisterEditor(GetType(StyleBgBrdr),
                                Function() New ConfigurablePopupEditor(Instance, moContext),
                                AddressOf Theme.CustomRenderStyleProperty)
            moContext.RegisterEditor(GetType(StyleBgFcBrdr),
                                Function() New ConfigurablePopupEditor(Instance, moContext),
                                AddressOf Theme.CustomRenderStyleProperty)
            moContext.RegisterEditor(GetType(StyleFszFsty),
                                Function() New ConfigurablePopupEditor(Instance, moContext),
                                AddressOf Theme.CustomRenderStyleProperty)
            moContext.RegisterEditor(GetType(StyleFszFstyAlgn),
                                Function() New ConfigurablePopupEditor(Instance, moContext),
                                AddressOf Theme.CustomRenderStyleProperty)
            moContext.RegisterEditor(GetType(StyleFcFszFsty),
                                Function() New ConfigurablePopupEditor(Instance, moContext),
                                AddressOf Theme.CustomRenderStyleProperty)
            moContext.RegisterEditor(GetType(StyleBgFcFszFsty),
                                Function() New ConfigurablePopupEditor(Instance, moContext),
                                AddressOf Theme.CustomRenderStyleProperty)
            moContext.RegisterEditor(GetType(StyleBgFcFszFstyAlgn),
                                Function() New ConfigurablePopupEditor(Instance, moContext),
                                AddressOf Theme.CustomRenderStyleProperty)
            moContext.RegisterEditor(GetType(StyleBgFcFszFstyBrdr),
                                Function() New ConfigurablePopupEditor(Instance, moContext),
                                AddressOf Theme.CustomRenderStyleProperty)
            moContext.RegisterEditor(GetType(StyleBgAltBgFcFszFstyBrdrMgn),
                                Function() New ConfigurablePopupEditor(Instance, moContext),
                                AddressOf Theme.CustomRenderStyleProperty)
            moContext.RegisterEditor(GetType(StyleBgFcFszFstyBrdrMgn),
                                Function() New ConfigurablePopupEditor(Instance, moContext),
                                AddressOf Theme.CustomRenderStyleProperty)

            ' These format types open a popup with no custom display text.
            moContext.RegisterEditor(GetType(OptionSheet.Config.Formats.PopOutHeadersConfig),
                                Function() New ConfigurablePopupEditor(Instance, moContext))
            moContext.RegisterEditor(GetType(OptionSheet.Config.Formats.MonthConfig),
                                Function() New ConfigurablePopupEditor(Instance, moContext))
            moContext.RegisterEditor(GetType(OptionSheet.Config.Formats.FuturesToolstripConfig),
                                Function() New ConfigurablePopupEditor(Instance, moContext))
            moContext.RegisterEditor(GetType(OptionSheet.Config.Formats.ToolstripConfig),
                                Function() New ConfigurablePopupEditor(Instance, moContext))

            ' View configs open a grouped popup and show their ToString in the cell.
            moContext.RegisterEditor(GetType(OptionSheet.Config.ViewConfig),
                                Function()
                                    Dim popup As ConfigurablePopupEditor = New ConfigurablePopupEditor(Instance, Me.moContext)
                                    popup.PopupTipMethod = TipMethod.Control
                                    popup.PopupShowGroups = True
                                    Return popup
                                End Function,
                                Function(oVal As Object) oVal.ToString)

            moContext.RegisterEditor(GetType(Portfolio.Config.ViewConfig),
                                Function()
                                    Dim popup As ConfigurablePopupEditor = New ConfigurablePopupEditor(Instance, Me.moContext)
                                    popup.PopupTipMethod = TipMethod.Control
                                    popup.PopupShowGroups = True
                                    Return popup
                                End Function,
                                Function(oVal As Object) oVal.ToString)
            moContext.RegisterEditor(GetType(FastBoard.Config.ViewConfig),
                                Function()
                                    Dim popup As ConfigurablePopupEditor = New ConfigurablePopupEditor(Instance, Me.moContext)
                                    popup.PopupTipMethod = TipMethod.Control
                                    popup.PopupShowGroups = True
                                    Return popup
                                End Function,
                                Function(oVal As Object) oVal.ToString)

            moContext.RegisterEditor(GetType(FastBoard.Config.FilterConfig),
                                Function()
                                    Dim popup As ConfigurablePopupEditor = New ConfigurablePopupEditor(Instance, Me.moContext)
                                    popup.PopupTipMethod = TipMethod.Control
                                    popup.PopupShowGroups = True
                                    Return popup
                                End Function,
                                Function(oVal As Object) oVal.ToString)

            moContext.RegisterEditor(GetType(FastBoard.Config.IFilterEditor),
                                Function()
                                    Dim popup As ConfigurablePopupEditor = New ConfigurablePopupEditor(Instance, Me.moContext)
                                    popup.PopupTipMethod = TipMethod.Control
                                    popup.PopupShowGroups = True
                                    Return popup
                                End Function,
                                Function(oVal As Object) oVal.ToString)

            moContext.RegisterEditor(GetType(FastBoard.Config.SortConfig),
                                Function()
                                    Dim popup As ConfigurablePopupEditor = New ConfigurablePopupEditor(Instance, Me.moContext)
                                    popup.PopupTipMethod = TipMethod.Control
                                    popup.PopupShowGroups = True
                                    Return popup
                                End Function,
                                Function(oVal As Object) oVal.ToString)

            ' Text and number editors that commit only when the user confirms.
            moContext.RegisterEditor("CommitOnlyTxt",
                                Function() New CommitOnlyEditorContainer(New Editors.TextEditor, True))
            moContext.RegisterEditor("CommitOnlyNumSpin",
                                Function() New CommitOnlyEditorContainer(New Editors.NumericSpinEditor, True))

            ' Offers a fresh set of portfolio view templates each time it opens. Choosing one
            ' copies it into a new view named "(view name)", adds that view to the portfolio
            ' collection and raises ConfigurationChanged.
            moContext.RegisterEditor("AddPortfolioViewEditor",
                                Function()
                                    Return New ObjectListEditor(
                                    "Select Template...",
                                    Function() New List(Of Object)(New Object() {New Portfolio.Config.ViewConfig("(default)") _
                                                                                 , New Portfolio.Config.Views.ViewConfigAll _
                                                                                 , New Portfolio.Config.Views.ViewConfigAdvanced _
                                                                                 , New Portfolio.Config.Views.ViewConfigBasic _
                                                                                 , New Portfolio.Config.Views.ViewConfigSimple _
                                                                                 , New Portfolio.Config.Views.ViewConfigSkew _
                                                                                 , New Portfolio.Config.Views.ViewConfigPositionEquity _
                                             }),
                                     Sub(obj As Object)
                                         ' Any other object type is ignored, so no view is added.
                                         Dim view As Portfolio.Config.ViewConfig = TryCast(obj, Portfolio.Config.ViewConfig)
                                         If view IsNot Nothing Then
                                             Dim newView As Portfolio.Config.ViewConfig = New Portfolio.Config.ViewConfig("(view name)")
                                             ' The template is copied into a new object, so the
                                             ' list entry itself is never stored.
                                             view.CopyTo(newView)
                                             Instance.PortfolioViews.Add(newView)
                                             ' Raised so the grid rebuilds and shows the new view.
                                             Me.RaiseConfigChanged()
                                         End If
                                     End Sub)
                                End Function)
            ' Same pattern for FAST views, with the single default system view as the only
            ' template.
            moContext.RegisterEditor("AddFASTViewEditor",
                                Function()
                                    Return New ObjectListEditor(
                                    "Select Template...",
                                    Function() New List(Of Object)(New Object() {New FastBoard.Config.SystemViews.ViewConfigDefault}),
                                     Sub(obj As Object)
                                         Dim view As FastBoard.Config.ViewConfig = TryCast(obj, FastBoard.Config.ViewConfig)
                                         If view IsNot Nothing Then
                                             Dim newView As FastBoard.Config.ViewConfig = New FastBoard.Config.ViewConfig("(view name)")
                                             view.CopyTo(newView)
                                             Instance.FASTViews.Add(newView)
                                             Me.RaiseConfigChanged()
                                         End If
                                     End Sub)
                                End Function)

            ' Same pattern for option sheet views; the first template is a plain ViewConfig named
            ' "(default)".
            moContext.RegisterEditor("AddSheetViewEditor",
                                Function()
                                    Return New ObjectListEditor(
                                    "Select Template...",
                                    Function() New List(Of Object)(New Object() {New OptionSheet.Config.ViewConfig("(default)") _
                                                                                 , New OptionSheet.Config.ViewConfigInventory _
                                                                                 , New OptionSheet.Config.ViewConfigSettleInfo _
                                                                                 , New OptionSheet.Config.ViewConfigTheo _
                                                                                 , New OptionSheet.Config.ViewConfigTradingCompact _
                                                                                 , New OptionSheet.Config.ViewConfigTradingFull _
                                             }),
                                     Sub(obj As Object)
                                         Dim view As OptionSheet.Config.ViewConfig = TryCast(obj, OptionSheet.Config.ViewConfig)
                                         If view IsNot Nothing Then
                                             Dim newView As OptionSheet.Config.ViewConfig = New OptionSheet.Config.ViewConfig("(view name)")
                                             view.CopyTo(newView)
                                             Instance.SheetViews.Add(newView)
                                             Me.RaiseConfigChanged()
                                         End If
                                     End Sub)
                                End Function)

            ' Named editors created fresh on each request; the strings are the labels they show.
            moContext.RegisterEditor("SelectT4TemplateEditor",
                Function() New FastBoard.Config.CheckListEditor("Click")
                    )

            moContext.RegisterEditor("OrderTagEditor",
                Function() New StringListEditor("Add Order Tags...")
                    )

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Lets other code raise SettingsChanged with its own category; the sender is always the shared
    ''' instance.
    ''' </summary>
    Public Sub RaiseSharedSettingsChanged(ByVal e As OptionSheet.EventArgs.SharedSettingsChangedEventArgs)
        RaiseEvent SettingsChanged(Instance, e)
    End Sub

    ''' <summary>
    ''' Raised by SetTheme, by ResetTheme for the active theme, by PostConfig and by
    ''' RaiseSharedSettingsChanged.
    ''' </summary>
    Public Event SettingsChanged(sender As Object, e As OptionSheet.EventArgs.SharedSettingsChangedEventArgs)

    ''' <summary>
    ''' Reads settings from the node. The first call loads views, themes and account search once;
    ''' every call with a node then restores per-contract config and order, trade and leg check
    ''' marks, which can change as market and account data arrive.
    ''' </summary>
    Public Sub LoadSettings(Optional poNode As XmlNode = Nothing) Implements ISettings.LoadSettings
        Dim ndeList As XmlNodeList
        Dim ndeOrderList As XmlNodeList
        Dim nde As XmlNode
        Dim nde1 As XmlNode
        Dim strChecked1 As String
        Dim strChecked2 As String
        Dim oTmpContract As Contract
        Dim strUniqueID As String
        Dim strTradeID As String
        Dim strExchangeID As String
        Dim strContractID As String
        Dim iChecked1 As Integer
        Dim iChecked2 As Integer
        Dim oOrder As Order
        Dim oTrade As Trade
        Dim oLeg As TradeLeg
        Try
            ' After one successful pass, later calls skip this block even when given a different
            ' node.
            If Not Me.mblnSettingsLoaded Then
                ' The same role test as GetConfigurationParameters, so users without these roles
                ' never load option, portfolio or FAST settings.
                If GlobalCore.Host.UserData.InRoleANTS1 OrElse GlobalCore.Host.UserData.InRoleANTSAuto1 Then
                    moSheetViews.LoadSettings(poNode)
                    Dim ds As DisplaySettings = Nothing
                    ' Sheet formats and the heat map are read into the empty-string theme entry,
                    ' matching where SaveSettings writes them.
                    If Me.TryGetDisplaySettings("", ds) Then
                        ds.SheetFormats.LoadSettings(poNode)
                        ds.OptionsGlobalHeatMap.LoadSettings(poNode)
                    End If
                    moPortfolioSettings.LoadSettings(poNode)
                    moPortfolioViews.LoadSettings(poNode)
                    moFASTViews.LoadSettings(poNode)
                    moOptionStrategySolverConfig.LoadSettings(poNode)
                    moOptionsGlobalSettings.LoadSettings(poNode)
                    moOptionsGlobalClickTradingConfig.LoadSettings(poNode)
                End If
                ' With no node there is no theme element; loading then falls back to the empty
                ' theme name below.
                nde1 = If(poNode Is Nothing, Nothing, poNode.SelectSingleNode("descendant-or-self::DisplayTheme"))
                If nde1 IsNot Nothing Then
                    ndeList = nde1.SelectNodes("Display")
                    If ndeList IsNot Nothing Then
                        For Each nde In ndeList
                            Dim strTheme As String = XMLUtil.GetAttribute(nde, "Theme", "")
                            Dim ds As DisplaySettings = Nothing
                            ' Display elements whose Theme attribute matches no table key are
                            ' skipped.
                            If Me.moDisplaySettingsList.TryGetValue(strTheme, ds) Then
                                ' Resetting to theme defaults before loading means values missing
                                ' from the XML go back to defaults instead of keeping earlier
                                ' values.
                                ConfigUtil.ResetConfigDefaults(ds, New DisplayThemeDefaultValueFilter(strTheme))
                                ConfigUtil.ResetConfigDefaults(ds.Styles, New DisplayThemeDefaultValueFilter(strTheme))
                                ConfigUtil.ResetConfigDefaults(ds.Config, New DisplayThemeDefaultValueFilter(strTheme))
                                ConfigUtil.ResetConfigDefaults(ds.SheetFormats, New DisplayThemeDefaultValueFilter(strTheme))
                                ' Loaded only into the theme the element names.
                                ds.LoadSettings(nde)
                            End If
                        Next
                    End If
                End If

                ' The active theme name; empty when there is no attribute, which makes SetTheme
                ' use the "" entry.
                Dim defaultTheme As String = XMLUtil.GetAttribute(nde1, "Theme", "")
                ' Called after the theme entries are loaded, so the colours applied match the
                ' stored values.
                Me.SetTheme(defaultTheme)

                Me.moAccountSearch.LoadSettings(poNode)

                ' Set only when everything above succeeds; an exception leaves it False, so the
                ' next call tries the whole block again.
                mblnSettingsLoaded = True
            End If

            ' Contract and order state needs a node; a call with none stops here.
            If poNode Is Nothing Then Exit Sub
            ' Contracts are found by exchange and contract id; ids the market data cannot resolve
            ' are skipped.
            ndeList = poNode.SelectNodes("descendant-or-self::ContractConfigs/Contract")
            For Each nde In ndeList
                strExchangeID = modGlobal.GetAttribute(nde, "ExchangeID", "")
                strContractID = modGlobal.GetAttribute(nde, "ContractID", "")
                oTmpContract = GlobalCore.Host.MarketData.GetContract(strExchangeID, strContractID)
                If oTmpContract IsNot Nothing Then
                    ConfigUtil.RestoreConfigSettings(oTmpContract.Config, nde, False, ConfigContext.Default)
                End If
            Next

            ' The order book is read once and reused for orders, trades and legs.
            ndeOrderList = poNode.SelectNodes("descendant-or-self::OrderConfigs/Order")
            Dim oOrderbook As APIPlus.Orderbook = GlobalCore.Host.AccountData.Orderbook
            For Each nde In ndeOrderList
                strUniqueID = modGlobal.GetAttribute(nde, "UniqueID", "")
                strChecked1 = modGlobal.GetAttribute(nde, "Checked1", "")
                strChecked2 = modGlobal.GetAttribute(nde, "Checked2", "")
                iChecked1 = 0
                iChecked2 = 0
                ' Both values must parse as integers or the element is skipped. Example:
                ' Checked1="1" with an empty Checked2 changes nothing.
                If Integer.TryParse(strChecked1, iChecked1) AndAlso Integer.TryParse(strChecked2, iChecked2) Then
                    ' Lookup by unique id; orders not in the book are skipped.
                    oOrder = oOrderbook(strUniqueID)
                    If oOrder IsNot Nothing Then
                        oOrder.Checked1 = iChecked1
                        oOrder.Checked2 = iChecked2
                    End If
                End If
            Next

            ' Trade elements carry their parent order's id, so the order is found first and then
            ' its trades are searched.
            ndeOrderList = poNode.SelectNodes("descendant-or-self::OrderConfigs/Trade")
            For Each nde In ndeOrderList
                strUniqueID = modGlobal.GetAttribute(nde, "UniqueID", "")
                strTradeID = GetAttribute(nde, "TradeID", "")
                strChecked1 = modGlobal.GetAttribute(nde, "Checked1", "")
                strChecked2 = modGlobal.GetAttribute(nde, "Checked2", "")
                iChecked1 = 0
                iChecked2 = 0
                If Integer.TryParse(strChecked1, iChecked1) _
                  AndAlso Integer.TryParse(strChecked2, iChecked2) Then
                    oOrder = oOrderbook(strUniqueID)
                    If Not oOrder Is Nothing Then
                        For Each oTrade In oOrder.Trades.Trades
                            ' Only the first trade whose TradeID matches is updated.
                            If oTrade.TradeID = strTradeID Then
                                oTrade.Checked1 = iChecked1
                                oTrade.Checked2 = iChecked2
                                Exit For
                            End If
                        Next
                    End If
                End If
            Next
            ' Legs are matched the same way through the order's leg list; the first matching
            ' TradeID wins.
            ndeOrderList = poNode.SelectNodes("descendant-or-self::OrderConfigs/TradeLeg")
            For Each nde In ndeOrderList
                strUniqueID = modGlobal.GetAttribute(nde, "UniqueID", "")
                strTradeID = modGlobal.GetAttribute(nde, "TradeID", "")
                strChecked1 = modGlobal.GetAttribute(nde, "Checked1", "")
                strChecked2 = modGlobal.GetAttribute(nde, "Checked2", "")
                iChecked1 = 0
                iChecked2 = 0
                If Integer.TryParse(strChecked1, iChecked1) _
                  AndAlso Integer.TryParse(strChecked2, iChecked2) Then
                    oOrder = oOrderbook(strUniqueID)
                    If Not oOrder Is Nothing Then
                        For Each oLeg In oOrder.Trades.TradeLegs
                            If oLeg.TradeID = strTradeID Then
                                oLeg.Checked1 = iChecked1
                                oLeg.Checked2 = iChecked2
                                Exit For
                            End If
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes every part that LoadSettings reads, under the same element names, into poNode.
    ''' Exceptions are traced, so a failure partway through leaves a partly written node.
    ''' </summary>
    Public Sub SaveSettings(poNode As XmlNode, Optional pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
        Dim ndeList As XmlNodeList
        Dim nde As XmlNode
        Dim nde1 As XmlNode
        Dim nde2 As XmlNode
        Dim nde3 As XmlNode
        Try
            ' Drops any DisplayTheme element already below the node so repeated saves do not build
            ' up copies; the node itself is kept if it is one.
            ndeList = poNode.SelectNodes("descendant-or-self::DisplayTheme")
            For Each nde In ndeList
                If nde IsNot poNode Then nde.ParentNode.RemoveChild(nde)
            Next

            ' The theme choice goes on the new element and per-theme Display elements go under it,
            ' the layout LoadSettings looks for.
            nde1 = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "DisplayTheme", "")
            Me.moDisplayTheme.SaveSettings(nde1, False)
            poNode.AppendChild(nde1)
            ' One Display element per table entry, tagged with the theme name that LoadSettings
            ' matches against the table keys.
            For Each ds As DisplaySettings In Me.moDisplaySettingsList.Values
                Dim nde4 As XmlNode = nde1.OwnerDocument.CreateNode(XmlNodeType.Element, "Display", "")
                XMLUtil.SaveAttribute(nde4, "Theme", ds.Config.ThemeName)
                ds.SaveSettings(nde4, False)
                ' Elements with no attributes are dropped, so they add nothing to the output.
                If nde4.Attributes.Count > 0 Then
                    nde1.AppendChild(nde4)
                End If
            Next

            ' Sheet formats and the heat map are saved from the empty-string entry only, the same
            ' entry LoadSettings fills.
            Dim Ds1 As DisplaySettings = Nothing
            If Me.TryGetDisplaySettings("", Ds1) Then
                Ds1.SheetFormats.SaveSettings(poNode, False)
                Ds1.OptionsGlobalHeatMap.SaveSettings(poNode, False)
            End If

            ' The view collections and other settings write straight into poNode.
            moSheetViews.SaveSettings(poNode, False)

            moPortfolioSettings.SaveSettings(poNode, False)
            moPortfolioViews.SaveSettings(poNode, False)

            moFASTViews.SaveSettings(poNode, False)

            moOptionStrategySolverConfig.SaveSettings(poNode, False)

            moOptionsGlobalSettings.SaveSettings(poNode, False)
            moOptionsGlobalClickTradingConfig.SaveSettings(poNode, False)

            moAccountSearch.SaveSettings(poNode, False)
            ' Only contracts whose config wrote child nodes are kept, and the ContractConfigs
            ' element is appended only when it is not empty.
            nde1 = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "ContractConfigs", "")
            For Each oEx As Exchange In GlobalCore.Host.MarketData.Exchanges
                For Each oContract As Contract In oEx.Contracts
                    nde2 = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "Contract", "")
                    ConfigUtil.SaveConfigSettings(oContract.Config, nde2, False, False, ConfigContext.Default, True)
                    ' The ids are added only after config content is found, so empty contracts
                    ' leave no element.
                    If nde2.ChildNodes.Count > 0 Then
                        SaveAttribute(nde2, "ExchangeID", oEx.ExchangeID)
                        SaveAttribute(nde2, "ContractID", oContract.ContractID)
                        nde1.AppendChild(nde2)
                    End If
                Next
            Next
            If Not modGlobal.IsEmptyXMLElement(nde1) Then
                poNode.AppendChild(nde1)
            End If

            ' Only nonzero check marks are written; on load a missing element leaves the value as
            ' it was.
            nde1 = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "OrderConfigs", "")
            For Each oOrder As Order In GlobalCore.Host.AccountData.Orderbook
                ' An order with both values zero writes no element of its own, but its trades and
                ' legs are still checked below.
                If oOrder.Checked1 <> 0 OrElse oOrder.Checked2 <> 0 Then
                    nde2 = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "Order", "")
                    SaveAttribute(nde2, "UniqueID", oOrder.UniqueID)
                    SaveAttribute(nde2, "Checked1", CStr(oOrder.Checked1))
                    SaveAttribute(nde2, "Checked2", CStr(oOrder.Checked2))
                    nde1.AppendChild(nde2)
                End If
                For Each oTrade As Trade In oOrder.Trades.Trades
                    If oTrade.Checked1 <> 0 OrElse oTrade.Checked2 <> 0 Then
                        nde3 = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "Trade", "")
                        ' Trades and legs store the parent order's unique id, which LoadSettings
                        ' uses to find the order before matching TradeID.
                        SaveAttribute(nde3, "UniqueID", oOrder.UniqueID)
                        SaveAttribute(nde3, "TradeID", oTrade.TradeID)
                        SaveAttribute(nde3, "Checked1", CStr(oTrade.Checked1))
                        SaveAttribute(nde3, "Checked2", CStr(oTrade.Checked2))
                        nde1.AppendChild(nde3)
                    End If
                Next
                For Each oLeg As TradeLeg In oOrder.Trades.TradeLegs
                    If oLeg.Checked1 <> 0 OrElse oLeg.Checked2 <> 0 Then
                        nde3 = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "TradeLeg", "")
                        SaveAttribute(nde3, "UniqueID", oOrder.UniqueID)
                        SaveAttribute(nde3, "TradeID", oLeg.TradeID)
                        SaveAttribute(nde3, "Checked1", CStr(oLeg.Checked1))
                        SaveAttribute(nde3, "Checked2", CStr(oLeg.Checked2))
                        nde1.AppendChild(nde3)
                    End If
                Next
            Next
            ' OrderConfigs is appended only when at least one check mark was written.
            If Not modGlobal.IsEmptyXMLElement(nde1) Then
                poNode.AppendChild(nde1)
            End If

        Catch e As Exception
            modTrace.TraceException(TraceLevel.Error, e, "", "")
        End Try
    End Sub

End Class
End Namespace
