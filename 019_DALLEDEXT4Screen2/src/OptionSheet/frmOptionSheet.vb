' Shows one option sheet grid per contract expiry, lined up side by side or stacked, and pages
' through them with a navigation bar. Sheets come from CreateSheet, which is fed by saved XML,
' startup parameters, the expiry picker or an external node; they are kept in display order in
' moSheets and removed only through DeleteSheet. Events raised by each sheet lead back into
' OrganizeSheets and BuildNavBar. OrganizeSheets sizes every visible sheet from the largest fitted
' sheet and shows only the run that starts at TopSheet. Form-wide options live in moMinConfig and
' are pushed to every sheet on change, on creation and in PostConfig. No layout happens until
' LoadSettings sets mblnLoadedSettings.
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Settings
Imports DALLEDEX.T4Screen2.OptionSheet.Config
Imports DALLEDEX.T4Screen2.OptionSheet.Config.Formats
Imports DALLEDEX.T4Screen2.Options
Imports DALLEDEX.T4Screen2.OptionSheet.EventArgs
Imports DALLEDEX.T4Screen2.Properties
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.UserEdit
Imports DALLEDEX.T4Grid.UserEdit.Editors
Imports DALLEDEX.T4Grid.Configuration.GridEditors
Imports System.Xml
Imports DALLEDEX.T4Grid.Overrides
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.Configuration.Serializer


Namespace OptionSheet
''' <summary>
''' Option Sheet
''' </summary>
<Configurable("Option Sheet Settings", "User configurable settings.")> _
Public Class frmOptionSheet
    Inherits frmCore
    Implements IConfigHost, IConfigurable

#Region "Property Variables"

    ''' <summary>
    ''' Holds the default value for the button value setting. This is used to call the OnSetDefaultWindow
    ''' </summary>
    Private mDefaultButtonValue As Configuration.ButtonValue
    ''' <summary>
    ''' Button value for "Save Copy", created in OnLoad and exposed through NewSaveCopy; it is
    ''' Nothing until OnLoad has run.
    ''' </summary>
    Private mDefaultSaveCopyValue As Configuration.ButtonValue

    ''' <summary>
    ''' Holds the context of the config object to add width the editor if available
    ''' </summary>
    Private moCContext As ConfigContext

#End Region

    ''' <summary>
    ''' Thickness in pixels of the navigation bar. OrganizeSheets takes it off the panel's height
    ''' (vertical layout) or width (horizontal layout) when there is more than one sheet, and
    ''' BuildNavBar uses it as the bar's height or width.
    ''' </summary>
    Private Const mconNavDistFromEdge As Integer = 24


#Region "Class Variables"

    ''' <summary>   Private Holder of the inital settings for the window editor </summary>
    Private moMinConfig As SheetMinimumConfig = New SheetMinimumConfig()

    ''' <summary> Maximum number of Sheets that can fit right now in the frame.</summary>
    Private miNumberOfSheetsThatCanFit As Integer = 1


    ''' <summary>
    ''' Holds all the Sheets.
    ''' </summary>
    Private moSheets As New List(Of OptionSheetGrid)

    ''' <summary>
    ''' Drop-down for the Views button; InitControls attaches it to ddbViews, and it is refilled
    ''' each time the drop-down opens.
    ''' </summary>
    Private WithEvents ddmViews As New ToolStripDropDownMenu

    ''' <summary> True once the settings have been loaded.</summary>
    Private mblnLoadedSettings As Boolean = False


#End Region


#Region "Constructors"

    ''' <summary>Inititalize the Option Sheet form.</summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' Builds the editor and formatter context that GetConfigurationParameters and the settings
        ' save and restore use. No sheets exist yet; they are created later by LoadSettings during
        ' OnLoad.
        InitCContext()
        InitControls()
    End Sub

    ''' <summary>Inititalize the Option Sheet form.</summary>
    Public Sub New(ByVal poParams As WindowStartupParams)
        ' The startup parameters passed to the base form are read back later through
        ' StartupParams, which supplies both the settings node and the expiry list to
        ' LoadSettings.
        MyBase.New(poParams, T4ClientWindow.OptionsSheet, IcoResource.icoOptionSheet)
        InitializeComponent()
        InitCContext()
        InitControls()
    End Sub

#End Region

#Region "Custom Events"

    ''' <summary>Raised when the configuration has changed.</summary>
    Public Event ConfigurationChanged As EventHandler(Of ConfigChangedEventArgs) Implements IConfigHost.ConfigurationChanged

    ''' <summary>Raises the configuration changed event.</summary>
    Public Sub RaiseConfigChanged() Implements IConfigHost.RaiseConfigChanged
        ' Listeners get no detail about what changed, only that the configuration of this host
        ' changed.
        RaiseEvent ConfigurationChanged(Me, ConfigChangedEventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The shared settings have changed: refresh the sheets.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Sub SharedSettingsHost_SettingsChanged(ByVal sender As Object, ByVal e As SharedSettingsChangedEventArgs)
        ' Each sheet refreshes its display first, so the navigation bar and layout that follow are
        ' rebuilt from the refreshed sheets, and the tooltips pick up the current ShowTooltips
        ' value. Errors are traced and not rethrown because this runs from the shared host's
        ' event.
        Try
            For Each loSheet In moSheets
                loSheet.DisplayRefresh()
            Next
            BuildNavBar()
            OrganizeSheets()

            SetAllToolTips()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Shared settings to the config have changed. Reflect the changes
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Public Sub SharedSettingsHost_ConfigurationChanged(sender As Object, e As System.EventArgs)
        Try
            ' Passes the shared host's configuration change on as this form's own
            ' ConfigurationChanged, so anything listening to this IConfigHost is notified too.
            RaiseEvent ConfigurationChanged(Me, ConfigChangedEventArgs.Empty)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region


#Region "Setting Events"

    ''' <summary>
    ''' Shows the general properties popup below the properties button.
    ''' </summary>
    ''' <param name="poSheet">Sheet the properties were requested for.</param>
    Private Sub Sheet_Properties(ByVal poSheet As OptionSheetGrid)
        Try
            Dim loGeneralPropertiesForm As frmGeneralProperties

            ' The popup edits this form as its single config host, so it shows what
            ' GetConfigurationParameters builds: the form's own properties plus those of
            ' moMinConfig.
            loGeneralPropertiesForm = New frmGeneralProperties(New IConfigHost() {Me})
            loGeneralPropertiesForm.grdConfigEditor.GridControl.GroupCollapseMode = GroupCollapseMode.Collapse

            ' The anchor rectangle is the properties button turned into screen coordinates;
            ' GetPopupDesktopLocation places the popup relative to it.
            Dim loBounds = New Rectangle(tsControls.PointToScreen(btnProperties.Bounds.Location), btnProperties.Size)
            DALLEDEX.T4Grid.Util.PopupHelper.ShowPopup(Me, loGeneralPropertiesForm, DALLEDEX.APIPlus.Util.GetPopupDesktopLocation(loBounds, loGeneralPropertiesForm))
        Catch ex As Exception
            Tracing.ErrorTrace("frmOptionSheet.Sheet_Properties(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sheet needs to be removed from the collection.
    ''' </summary>
    ''' <param name="poSheet">Sheet being removed.</param>
    Private Sub Sheet_Remove(ByVal poSheet As OptionSheetGrid)
        ' DeleteSheet takes the sheet out of moSheets first. This lets OrganizeSheets clamp
        ' TopSheet against the smaller count, and lets the nav bar and title list only the
        ' remaining sheets.
        DeleteSheet(poSheet)
        OrganizeSheets()
        Me.BuildNavBar()
        UpdateTitleText()
    End Sub

    ''' <summary>
    ''' OrganizeSheets only measures sheets whose fit and center is complete, so a sheet finishing
    ''' that step can change the common sheet size; the layout and nav bar are therefore redone.
    ''' </summary>
    Private Sub Sheet_FitAndCenterComplete(poSheet As OptionSheetGrid)
        OrganizeSheets()
        BuildNavBar()
    End Sub
    ''' <summary>
    ''' Swap the Sheets.
    ''' </summary>
    ''' <param name="poSheet">Sheet being changed with the next one UP/Right</param>
    Private Sub Sheet_ManualMove(ByVal poSheet As OptionSheetGrid, ByVal poMoveUp As Boolean)
        Try
            ' Moves a sheet one place up or down. Example with 3 sheets: moving up the sheet at 0
            ' gives -1, which is clamped to 0; that equals the current index, so nothing happens.
            ' Moving down the sheet at 1 gives 2, so it is taken out and reinserted at 2, trading
            ' places with its neighbour.
            Dim liCurrentLocation As Integer = Me.moSheets.IndexOf(poSheet), liNewLocation As Integer

            If poMoveUp Then
                liNewLocation = liCurrentLocation - 1
            Else
                liNewLocation = liCurrentLocation + 1
            End If

            If liNewLocation < 0 Then
                liNewLocation = 0
            ElseIf liNewLocation >= moSheets.Count Then
                liNewLocation = moSheets.Count - 1
            End If

            If liNewLocation <> liCurrentLocation Then
                ' Because the new index differs by exactly one, removing and reinserting is the
                ' same as swapping the two neighbours.
                Me.moSheets.RemoveAt(liCurrentLocation)
                Me.moSheets.Insert(liNewLocation, poSheet)

                ' The moved sheet becomes TopSheet, so it stays in view after the swap.
                Me.OrganizeSheets(liNewLocation)

                Me.BuildNavBar()


            End If

        Catch ex As Exception
            Tracing.ErrorTrace("frmOptionSheet.Sheet_ManualMove(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' When the layout of a sheet has changed, check to see if all the sheets are finished, after which normalize
    ''' Organize, BuildNav, ect..  When normalized, reset flag for the next change.
    ''' </summary>
    ''' <param name="poSheet"></param>
    Private Sub Sheet_LayoutChangeFinished(poSheet As OptionSheetGrid)
        Try
            ' Layout is redone only when every sheet reports LayoutChangeIsFinished, so only the
            ' last sheet to finish triggers it. The flags are then cleared so the next round of
            ' changes starts from false.
            Dim lblChangeIsFinished As Boolean = True

            For Each loSheet In moSheets
                If Not loSheet.LayoutChangeIsFinished Then
                    lblChangeIsFinished = False
                    Exit For
                End If
            Next

            If lblChangeIsFinished Then
                For Each loSheet In moSheets
                    loSheet.LayoutChangeIsFinished = False
                Next

                OrganizeSheets()
                BuildNavBar()
                UpdateToolstrip()
            End If

        Catch ex As Exception
            Tracing.ErrorTrace("frmOptionSheet.Sheet_LayoutChangeFinished(), Error: {0}", ex)
        End Try
    End Sub

#End Region

#Region "Tool Strip Events"

    Private Sub btnProperties_Click(sender As Object, e As System.EventArgs) _
    Handles btnProperties.MouseUp

        ' Opens on MouseUp rather than Click; no sheet is passed because the popup always covers
        ' the whole form.
        Sheet_Properties(Nothing)

    End Sub

    Private Sub btnAdd_Click(sender As Object, e As System.EventArgs) _
    Handles btnAdd.Click

        ' The current sheets' expiries are handed to the picker, presumably so it can show them as
        ' already chosen.
        Dim loCEs As New List(Of ContractExpiry)
        For Each loSheet In Me.moSheets
            loCEs.Add(loSheet.ContractExpiry)
        Next

        Dim loContractExpiries As List(Of ContractExpiry)

        ' Only when the picker reports acceptance does the chosen list replace the current set of
        ' sheets, through SetSheets.
        If GlobalCore.Host.MarketData.ContractExpiryPicker(loContractExpiries, _
                                                          ResourceManager.GetResourceString(GetType(frmOptionSheet), "Select Contract Months"), _
                                                          ResourceManager.GetResourceString(GetType(frmOptionSheet), "Please select the contract expiry months", ResourceStringFormatType.Instruction), _
                                                          loCEs, Nothing) Then


            SetSheets(loContractExpiries)
        End If
    End Sub

    Private Sub SetSheets(contractexpiries As List(Of ContractExpiry))

        ' Makes the sheets match the given expiry list: keeps the sheets that match, creates the
        ' missing ones, deletes the rest, and adopts the list's order. Saved settings of the
        ' current sheets are kept by ContractExpiryID for reuse.
        Dim lodSettings As New Dictionary(Of String, XmlNode)

        'setup old settings to store for reuse if new sheet
        If moSheets.Count > 0 Then
            ' Each current sheet is saved into its own "MultiSheet" element, so a sheet created
            ' for the same expiry ID can start from that sheet's settings.
            For Each loSheet In moSheets
                Dim lonSettings As XmlNode = New XmlDocument().CreateElement("MultiSheet")
                loSheet.SaveSettings(lonSettings)

                lodSettings(loSheet.ContractExpiry.ContractExpiryID) = lonSettings
            Next
        End If

        Dim loNewSheetList As New List(Of OptionSheetGrid)
        Dim loOldSheetList As New List(Of OptionSheetGrid)

        ' loNewSheetList starts as every current sheet, and each sheet that gets matched is
        ' removed from it. What is left at the end are the sheets to delete. loOldSheetList
        ' collects the sheets to keep, in the new order.
        loNewSheetList.AddRange(moSheets)

        For Each loCE In contractexpiries

            Dim lonSettings As XmlNode = Nothing
            ' When no saved settings exist for this ID, lonSettings stays Nothing and CreateSheet
            ' gets no settings.
            lodSettings.TryGetValue(loCE.ContractExpiryID, lonSettings)


            Dim loSheet As OptionSheetGrid = Nothing

            For Each oldsheet In moSheets
                ' Existing sheets are matched by object identity (Is) with the picked
                ' ContractExpiry, not by ID.
                If oldsheet.ContractExpiry Is loCE Then
                    loSheet = oldsheet
                    Exit For
                End If
            Next

            If loSheet Is Nothing Then
                ' CreateSheet also appends the sheet to moSheets and adds it to the panel;
                ' moSheets is replaced with the ordered list further down anyway.
                loSheet = CreateSheet(loCE.Contract, loCE.ExpiryDate, lonSettings)
            End If

            ' CreateSheet returns Nothing for a contract without expiries; that entry is then
            ' skipped and gets no sheet.
            If loSheet IsNot Nothing Then
                loOldSheetList.Add(loSheet)
                loNewSheetList.Remove(loSheet)
            End If

        Next

        For Each Sheet In loNewSheetList
            ' DeleteSheet removes items from moSheets while this loop walks loNewSheetList, a
            ' separate list, so the enumeration is not disturbed.
            DeleteSheet(Sheet)
        Next

        ' The kept and created sheets now follow the order of the given list.
        Me.moSheets = loOldSheetList


        ' Scrolls to the end of the list. With 5 sheets and 2 fitting, TopSheet becomes 3, showing
        ' sheets 3 and 4. With 1 sheet and 2 fitting, the value is -1, which OrganizeSheets treats
        ' as no target and instead clamps the current TopSheet.
        OrganizeSheets(Me.moSheets.Count - Me.miNumberOfSheetsThatCanFit)


        BuildNavBar()
    End Sub

    Private Sub btnCenterSheet_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles btnCenterSheet.MouseUp

        For Each Sheet As OptionSheetGrid In Me.moSheets
            ' Each sheet recenters itself; this is the same step done once when the form is first
            ' shown.
            Sheet.CenterSheet()
        Next

    End Sub

    Private Sub btnContractWindowEntry_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles btnContractWindowEntry.MouseUp
        ' Goes through the property setter, which pushes the new value to every sheet and updates
        ' the button's checked state.
        Me.UseContractWindowEntry = Not Me.UseContractWindowEntry
    End Sub

#End Region

#Region "Navigation Bar Events and Functions"

    ''' <summary>
    '''This triggers the change of a Sheet.  It sets the new current top Sheet.
    ''' </summary>
    ''' <param name="poItem">item that was clicked.</param>
    ''' <param name="peMouseButton">Mouse button triggered the click.</param>
    Private Sub navSheets_ItemClicked(ByVal poItem As MultiButtonItem, ByVal peMouseButton As System.Windows.Forms.MouseButtons) Handles navSheets.ItemClicked
        Try
            Dim liNewSheet As Integer?

            ' Sheet buttons carry their sheet index in Tag. The arrow buttons have no numeric tag
            ' and are recognised by the names "Left" and "Right", which are used in both layouts,
            ' including for the Up and Down buttons.
            If IsNumeric(poItem.Tag) Then
                liNewSheet = DirectCast(poItem.Tag, Integer)
            ElseIf poItem.Name.ToUpper() = "LEFT" Then
                ' Steps one sheet back or forward, clamped to the range 0 to Count - 1.
                liNewSheet = Math.Max(0, Me.TopSheet - 1)
            ElseIf poItem.Name.ToUpper() = "RIGHT" Then
                liNewSheet = Math.Min(moSheets.Count - 1, Me.TopSheet + 1)
            End If
            ' When no branch matched, liNewSheet is Nothing; the comparison then yields Nothing,
            ' which If treats as False, so nothing changes.
            If liNewSheet <> Me.TopSheet Then

                Me.TopSheet = liNewSheet.Value


                ' With no argument, OrganizeSheets keeps the TopSheet just set, clamped to the
                ' valid range.
                Me.OrganizeSheets()
                Me.UpdateNavBar()


            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub btnSortDTE_Click(sender As Object, e As System.EventArgs) _
    Handles btnSortDTE.Click

        ' Sorts by days to expiry, smallest first, with a missing DTE counted as 0. Example:
        ' sheets with DTE 30, 12 and none end up in the order none (0), 12, 30. Equal DTEs are
        ' ordered by comparing their contracts.
        Me.moSheets.Sort(Function(x, y)
                             If x.DTE.GetValueOrDefault() < y.DTE.GetValueOrDefault() Then
                                 Return -1
                             ElseIf x.DTE.GetValueOrDefault() > y.DTE.GetValueOrDefault() Then
                                 Return 1
                             Else
                                 ' When DTEs are equal, a sheet with no ContractExpiry is placed
                                 ' ahead of the other.
                                 If x.ContractExpiry Is Nothing Then Return -1 Else If y.ContractExpiry Is Nothing Then Return 1
                                 Return x.ContractExpiry.Contract.CompareTo(y.ContractExpiry.Contract)
                             End If
                         End Function)

        OrganizeSheets()
        Me.BuildNavBar()
    End Sub

    Private Sub btnExpandAllToolstrips_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) _
    Handles btnExpandAllToolstrips.MouseUp

        ' Goes through the property setter, which pushes the value to every sheet and syncs the
        ' button's checked state.
        Me.ExpandAllToolStrips = Not Me.ExpandAllToolStrips

        ' Layout is skipped while minimized; the Resize handler lays the sheets out again once the
        ' window is restored.
        If Me.WindowState <> FormWindowState.Minimized Then
            Me.OrganizeSheets()
        End If

    End Sub


#End Region

#Region "Views"

    ''' <summary>
    ''' Views button clicked-build new list here
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ViewsToolStripDropDownButton_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddbViews.DropDownOpening
        Try
            ' The menu is rebuilt from the shared views each time it opens, so views added or
            ' renamed elsewhere appear.
            ddmViews.Items.Clear()
            For Each loSettings In SharedSettingsHost.Instance.SheetViews
                Dim loMenuItem As New ToolStripBetterMenuItem(loSettings.ViewName, Nothing, "")
                ' Tag holds the view's ObjectId so the active view can be found and bolded below.
                loMenuItem.Tag = loSettings.ObjectId
                'User wants to change the view for the sheets.
                AddHandler loMenuItem.Click, Sub(s1 As Object, e1 As System.EventArgs)
                                                 ' Picking a view changes the shared ViewID and
                                                 ' broadcasts the change; this form's SettingsChanged
                                                 ' handler then refreshes every sheet and the layout.
                                                 SharedSettingsHost.Instance.SheetViews.ViewID = loSettings.ObjectId

                                                 Dim loArgs As New SharedSettingsChangedEventArgs(SharedSettingsChangedCategory.SheetViews, loSettings.ObjectId)
                                                 SharedSettingsHost.Instance.RaiseSharedSettingsChanged(loArgs)

                                                 ' The title update is marshalled to the UI thread
                                                 ' when the click arrives on another thread.
                                                 If InvokeRequired Then
                                                     BeginInvoke(New MethodInvoker(AddressOf UpdateTitleText))
                                                 Else
                                                     UpdateTitleText()
                                                 End If
                                             End Sub
                ddmViews.Items.Add(loMenuItem)
            Next

            For Each loMenuItem As ToolStripBetterMenuItem In ddmViews.Items
                ' Object.Equals compares the ViewID with the boxed Tag. Only the first match is
                ' bolded to mark the active view.
                If Object.Equals(SharedSettingsHost.Instance.SheetViews.ViewID, loMenuItem.Tag) Then
                    With loMenuItem
                        .Font = New Font(.Font.FontFamily, .Font.Size, FontStyle.Bold)
                    End With
                    Exit For
                End If
            Next

            SetToolTipsForTSViews()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub frmOptionSheet_Resize(sender As Object, e As System.EventArgs) Handles MyBase.Resize

        If Me.WindowState <> FormWindowState.Minimized Then
            ' Each resize recomputes how many sheets fit and lays them out again.
            Me.OrganizeSheets()
        End If

    End Sub

    Private Sub frmOptionSheet_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown

        For Each Sheet As OptionSheetGrid In Me.moSheets
            ' Once the form is visible, each sheet centers itself.
            Sheet.CenterSheet()
        Next

    End Sub

#End Region

#Region "Window Splitter Menu"

    Private Sub wsbNew_WindowClick(ByVal sender As Object, ByVal e As WindowSplitButtonEventArgs) Handles wsbNew.WindowClick
        ' Opens a related window; afterwards the split button's default entry is set back to the
        ' strategy solver.
        Select Case e.Window
            Case T4ClientWindow.OptionStrategySolver
                GlobalCore.OptionStrategySolverShow(True)
            Case T4ClientWindow.OptionSavedStrategy
                GlobalCore.NewOptionSavedStrategyWindow(Nothing)
            Case T4ClientWindow.PortfolioAnalyzer
                GlobalCore.NewPortfolioAnalyzerWindow(Nothing, GlobalCore.Account)
        End Select
        wsbNew.DefaultWindowMenu = T4ClientWindow.OptionStrategySolver
    End Sub
    Private Sub ShowWindowMenus()
        ' The menu must be built on the GUI thread; any other caller gets an exception rather than
        ' a cross-thread call.
        If Me.InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        End If
        wsbNew.ShowWindowMenus(T4ClientWindow.StartPageSheetTradingWindows, Nothing, Nothing)
        wsbNew.DefaultWindowMenu = T4ClientWindow.OptionStrategySolver
    End Sub

#End Region


    Private Sub InitControls()
        ' The form follows shared setting and configuration changes for as long as these handlers
        ' stay attached.
        AddHandler SharedSettingsHost.Instance.SettingsChanged, AddressOf SharedSettingsHost_SettingsChanged
        AddHandler SharedSettingsHost.Instance.ConfigurationChanged, AddressOf Me.SharedSettingsHost_ConfigurationChanged

        Me.Text = ResourceManager.GetResourceString(Me.GetType(), "Option Sheet")
        ' The views drop-down and both toolstrips share the same borderless renderer.
        ddmViews.Renderer = StandardRenderer.DefaultBorderlessLabelRenderer
        ddbViews.DropDown = ddmViews
        tsControls.Renderer = StandardRenderer.DefaultBorderlessLabelRenderer
        tsMain.Renderer = StandardRenderer.DefaultBorderlessLabelRenderer

        ShowWindowMenus()

        btnExpandAllToolstrips.DisplayStyle = ToolStripItemDisplayStyle.Image

        btnContractWindowEntry.DisplayStyle = ToolStripItemDisplayStyle.Image


        btnCenterSheet.ImageResource = PngResource.pngCenterToolStripButton
        btnProperties.ImageResource = PngResource.pngSettingToolStripButton
        btnAdd.ImageResource = PngResource.pngAddToolStripButton
        btnExpandAllToolstrips.ImageResource = PngResource.pngExpandAll
        btnExpandAllToolstrips.ImageCheckedResource = PngResource.pngCollapseAll
        ' The expand button switches between its expand and collapse images according to its
        ' checked state.
        btnExpandAllToolstrips.DynamicImageMode = DynamicImageMode.ExpressionPath_FileName
        btnContractWindowEntry.ImageResource = PngResource.pngContract
        btnContractWindowEntry.ImageCheckedResource = PngResource.pngWindowLogo

        ' Tooltips read the shared ShowTooltips flag, and the toolstrips are sized from the
        ' current font, so both are set up only after the items and images exist.
        SetAllToolTips()
        SizeToolStrips()

    End Sub

    ''' <summary>
    '''This handles changing the Theme: applies the theme colors to the navigation bar and resizes the toolstrips.
    ''' </summary>
    ''' <param name="sender">Calling object</param>
    ''' <param name="e">Nothing</param>
    Public Overrides Sub OnThemeChanged(ByVal sender As Object, ByVal e As System.EventArgs)


        ' Base theme handling runs first; the navigation bar colours and toolstrip sizes are then
        ' taken from the new theme.
        MyBase.OnThemeChanged(sender, e)

        ' Nothing is restyled while the form is being disposed.
        If Not Disposing Then
            Try
                navSheets.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
                navSheets.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                navSheets.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
                navSheets.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
                navSheets.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor

                SizeToolStrips()


                Me.Invalidate()

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End If
    End Sub

    Private Sub InitCContext()
        moCContext = New ConfigContext()
        ' Labels in the config editor are looked up in resources keyed by this form's type.
        moCContext.Localize = Function(s As String) ResourceManager.GetResourceString(Me.GetType(), s)
        ' Properties tagged with this editor key get a numeric picker limited to -999 to 999, with
        ' no drop-down and left-aligned text.
        moCContext.RegisterEditor("T4.APIPlus.Ticks", Function() New NumPicker2() With {.Minimum = -999, .Maximum = 999, .EnableDropDown = False, .TextAlign = HorizontalAlignment.Left})
        ' Each of these config types is edited in a popup that is hosted by this form and uses
        ' this same context, so nested editors get the same editors and formatters.
        moCContext.RegisterEditor(GetType(PopOutHeadersConfig), Function() New ConfigurablePopupEditor(Me, moCContext))
        moCContext.RegisterEditor(GetType(MonthConfig), Function() New ConfigurablePopupEditor(Me, moCContext))
        moCContext.RegisterEditor(GetType(FuturesToolstripConfig), Function() New ConfigurablePopupEditor(Me, moCContext))
        moCContext.RegisterEditor(GetType(ToolstripConfig), Function() New ConfigurablePopupEditor(Me, moCContext))
        moCContext.RegisterEditor(GetType(WindowsManagementConfig), Function() New ConfigurablePopupEditor(Me, moCContext))

        ' Text edits in this editor are only taken when they are committed.
        moCContext.RegisterEditor("CommitOnlyTxt", Function() New CommitOnlyEditorContainer(New TextEditor(), True))

        ' A nullable Price shows its value's text, and shows an empty string when it has no value.
        moCContext.RegisterTypeFormatter(GetType(Nullable(Of Price)), Function(oVal As Object) As String
                                                                          Dim loVal As Nullable(Of Price) = CType(oVal, Nullable(Of Price))

                                                                          If loVal.HasValue Then
                                                                              Return loVal.Value.ToString()
                                                                          End If

                                                                          Return ""
                                                                      End Function)
        moCContext.RegisterEditor("CommitOnlyNumSpin", Function() New CommitOnlyEditorContainer(New NumericSpinEditor(), True))
        ' A volatility profile is shown by its expiry date display; any other object falls back to
        ' ToString.
        moCContext.RegisterTypeFormatter(GetType(VolatilityProfileBase), Function(oVal As Object) As String
                                                                             Dim loVP As VolatilityProfileBase = TryCast(oVal, VolatilityProfileBase)
                                                                             If loVP IsNot Nothing Then
                                                                                 Return loVP.ExpiryDateDisplay
                                                                             Else
                                                                                 Return oVal.ToString
                                                                             End If
                                                                         End Function)

    End Sub


#Region "IConfigHost"

    ''' <summary>
    ''' Post Config - happens after the config object(s) is(are) closed
    ''' </summary>
    ''' <param name="e">The post configuration arguments</param>
    Public Sub PostConfig(ByVal e As PostConfigArgs) Implements DALLEDEX.T4Grid.Configuration.IConfigHost.PostConfig
        ' Runs after the config editor closes: every sheet receives the form-wide settings from
        ' moMinConfig, then runs its own PostConfig and redraws.
        Try
            UpdateTitleText()
            For Each loSheet In Me.moSheets
                With loSheet
                    .SheetConfig.ExpandAllToolStrips = moMinConfig.ExpandAllToolStrips
                    .SheetLayout = moMinConfig.SheetLayout

                    'Must go into the previous setting to make sure all that is saved is saved.
                    .SheetConfig.UseContractWindowEntry = moMinConfig.UseContractWindowEntry

                    .PostConfig(e)
                    .DisplayRefresh()
                End With
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Update the Title in the Title Bar of the window.  Used just in case it doesn't fix itself automatically.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UpdateTitleText()
        Try
            ' The title begins with the active shared view's name.
            Dim lsTitle As String, loViewConfig As ViewConfig = SharedSettingsHost.Instance.SheetViews.GetView(SharedSettingsHost.Instance.SheetViews.ViewID), loTitles As String
            lsTitle = ""
            lsTitle = loViewConfig.ViewName
            ' Names longer than 15 characters are shortened to 12 plus "...": a 20-character name
            ' becomes 12 characters and "...", 15 in all.
            If lsTitle.Length > 15 Then
                lsTitle = lsTitle.Substring(0, 12) & "..."
            End If

            lsTitle = lsTitle

            If moSheets.Count > 1 Then
                ' Keyed by ContractID so each contract appears once. Three sheets over two
                ' contracts give the two IDs joined by " / ".
                Dim loDictio As New Dictionary(Of String, String)
                For Each loSheet In moSheets
                    loDictio(loSheet.ContractExpiry.Contract.ContractID) = loSheet.ContractExpiry.Contract.ContractID
                Next
                Dim loItems As IEnumerable(Of String) = loDictio.Select(Of String)(Function(item As KeyValuePair(Of String, String)) String.Format("{0}", item.Value))

                loTitles = Join(loItems.ToArray, " / ")
                Me.Text = String.Format("( {0} ) - {1} - {2}", loTitles, lsTitle, ResourceManager.GetResourceString(Me.GetType(), "Multiple Option Sheets"))
            ElseIf moSheets.Count = 1 Then
                ' A single sheet uses its contract's description in place of the ID list.
                Me.Text = String.Format("{0} - {1} - {2}", moSheets.Item(0).ContractExpiry.Contract.Display.Description(True), lsTitle, ResourceManager.GetResourceString(Me.GetType(), "Option Sheets"))
            Else
                Me.Text = String.Format("{0} - {1}", lsTitle, ResourceManager.GetResourceString(Me.GetType(), "Option Sheets"))
            End If

            Me.CombineText = True
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#Region "Sheet management"

    ''' <summary>
    ''' Organizes the laying out of each Sheet
    ''' </summary>
    ''' <param name="GoToSheetNumber">What Sheet to GoTo.</param>
    Private Sub OrganizeSheets(Optional ByVal GoToSheetNumber As Integer? = Nothing)


        Try
            ' Nothing is laid out before LoadSettings has finished; resize and similar events that
            ' arrive earlier are ignored.
            If Not mblnLoadedSettings Then
                Exit Sub
            End If

            If Me.InvokeRequired Then
                ' Called again on the UI thread. A missing target is sent as -1, which the target
                ' check below treats as no target.
                GUIInvoke(Me, New OrganizeSheetsDelegate(AddressOf OrganizeSheets), New Object() {If(GoToSheetNumber, -1)}, True)
                Exit Sub
            End If
            Me.UpdateTitleText()

            Me.pnlToolstrip.Visible = True

            Me.pnlToolstrip.AutoSize = True


            ' With no sheets, the main toolstrip and the sort and expand buttons are hidden.
            Me.tsMain.Visible = Me.moSheets.Count > 0
            Me.btnSortDTE.Visible = Me.moSheets.Count > 0
            Me.btnExpandAllToolstrips.Visible = Me.moSheets.Count > 0

            If Me.moSheets.Count > 0 Then
                Dim loFramSize As Size, liNavHeight = mconNavDistFromEdge, loSheetSize As Size
                ' The navigation bar exists only for two or more sheets, so its space is kept free
                ' only then.
                If Me.moSheets.Count <= 1 Then liNavHeight = 0

                ' In the vertical layout sheets sit side by side and the nav bar is docked at the
                ' bottom, so height is reduced; in the horizontal layout sheets are stacked and
                ' the nav bar is docked at the right, so width is reduced.
                If moMinConfig.SheetLayout = OptionSheetLayoutType.Vertical Then
                    loFramSize = New Size(Me.pnlSheets.Size.Width, Me.pnlSheets.Size.Height - liNavHeight)
                Else
                    loFramSize = New Size(Me.pnlSheets.Size.Width - liNavHeight, Me.pnlSheets.Size.Height)
                End If

                ' Starts from 200 by 200. Any fitted sheet that is larger in either dimension
                ' replaces the whole size: from 200x200, a sheet of 300x150 makes the size
                ' 300x150.
                loSheetSize = New Size(200, 200)

                For Each loSheet As OptionSheetGrid In Me.moSheets
                    If loSheet.IsFitAndCenterComplete Then
                        Dim loNewSize = loSheet.GetSize
                        If loNewSize.Width > loSheetSize.Width OrElse _
                            loNewSize.Height > loSheetSize.Height Then

                            loSheetSize = New Size(loNewSize.Width, loNewSize.Height)
                        End If
                    End If

                Next

                If moMinConfig.SheetLayout = OptionSheetLayoutType.Vertical Then
                    ' Integer division plus one counts a sheet that is only partly visible.
                    ' Example: a frame 1000 wide with sheets 300 wide gives 1000 \ 300 = 3, plus 1
                    ' = 4.
                    Me.miNumberOfSheetsThatCanFit = loFramSize.Width \ loSheetSize.Width + 1
                Else
                    Me.miNumberOfSheetsThatCanFit = loFramSize.Height \ loSheetSize.Height + 1
                End If

                ' At least one sheet is always treated as fitting.
                Me.miNumberOfSheetsThatCanFit = Math.Max(Me.miNumberOfSheetsThatCanFit, 1)

                ' A non-negative requested index is used as given; otherwise the current TopSheet
                ' is clamped into 0 to Count - 1.
                If GoToSheetNumber IsNot Nothing AndAlso GoToSheetNumber >= 0 Then
                    Me.TopSheet = GoToSheetNumber
                Else
                    Me.TopSheet = Math.Min(Math.Max(Me.TopSheet, 0), Me.moSheets.Count - 1)
                End If
                ' Running offsets: each visible sheet is placed at the current offset, which then
                ' moves by one sheet size along the layout axis.
                Dim llPosTop As Integer = 1, llPosLeft As Integer = 0
                For liLop As Integer = 0 To Me.moSheets.Count - 1

                    With Me.moSheets.Item(liLop)
                        ' Only the run starting at TopSheet is visible. With TopSheet 2 and 3
                        ' fitting, indices 2, 3 and 4 are shown.
                        .Visible = liLop >= Me.TopSheet AndAlso liLop < Me.TopSheet + Me.miNumberOfSheetsThatCanFit

                        ' The anchor stretches each sheet across the whole frame along the axis
                        ' that does not scroll.
                        If Me.moMinConfig.SheetLayout = OptionSheetLayoutType.Vertical Then
                            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
                        Else
                            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
                        End If

                        If .Visible Then

                            Dim loNewLoc As Point = New Point(0, 0)
                            Dim loNewSize As Size = New Size(0, 0)
                            Dim lnIndex As Integer = 0

                            If Me.moMinConfig.SheetLayout = OptionSheetLayoutType.Vertical Then
                                loNewLoc = New Point(llPosLeft, llPosTop)

                                ' Every visible sheet gets the common sheet width and the full
                                ' frame height, and the next one is placed one sheet width to the
                                ' right.
                                loNewSize = New Size(loSheetSize.Width, loFramSize.Height)
                                If llPosLeft <> llPosLeft + loSheetSize.Width Then
                                    llPosLeft += loSheetSize.Width
                                End If
                            Else
                                loNewLoc = New Point(llPosLeft, llPosTop)

                                ' In the stacked layout each sheet gets the full frame width and
                                ' the common sheet height, and the next one is placed one sheet
                                ' height lower.
                                loNewSize = New Size(loFramSize.Width, loSheetSize.Height)
                                If llPosTop <> llPosTop + loSheetSize.Height Then
                                    llPosTop += loSheetSize.Height
                                End If
                            End If

                            ' Location and Size are assigned only when they differ, so unchanged
                            ' sheets get no redundant updates.
                            If Not .Location.Equals(loNewLoc) Then .Location = loNewLoc

                            If Not .Size.Equals(loNewSize) Then .Size = loNewSize
                        End If

                    End With
                Next

            End If


            ' The arrow buttons are re-enabled for the new TopSheet even when there are no sheets.
            UpdateNavBar()
        Catch ex As Exception
            Tracing.ErrorTrace("frmOptionSheet.OrganizeSheets(), Error: {0}", ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Lets OrganizeSheets be marshalled to the UI thread with an Integer in place of its optional
    ''' nullable argument.
    ''' </summary>
    Friend Delegate Sub OrganizeSheetsDelegate(GoToSheet As Integer)

#Region "Nav Bar Functions and sub Routines"

    Private Sub BuildNavBar()

        Try
            ' BeginUpdate is paired with EndUpdate in the Finally block, so the bar leaves update
            ' mode even when building fails.
            navSheets.BeginUpdate()
            navSheets.Clear()
            ' The bar is filled only for two or more sheets; otherwise it stays empty and is
            ' hidden below.
            If Me.moSheets.Count > 1 Then

                navSheets.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
                navSheets.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                navSheets.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
                navSheets.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
                navSheets.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor

                navSheets.TextAlign = ContentAlignment.MiddleCenter
                navSheets.AutoScaleText = True

                If moMinConfig.SheetLayout = OptionSheetLayoutType.Vertical Then
                    ' The two arrow buttons share 38 pixels, each taking half, 19 pixels.
                    Dim liSideButtonSize = 38
                    navSheets.Height = mconNavDistFromEdge
                    navSheets.Width = liSideButtonSize
                    navSheets.Dock = DockStyle.Bottom

                    navSheets.BringToFront()


                    '(beginwidth, minheight), maxwidth, beginheight, maxheight)
                    navSheets.SetScaleBothTemplate(New Point(liSideButtonSize, 0), New System.Drawing.Size(Me.moSheets.Count * 10, navSheets.Height))
                    navSheets.SetScaleHeightTemplate(New Point(0, 0), New System.Drawing.Size(liSideButtonSize, navSheets.Height))

                    ' The names "Left" and "Right" are what UpdateNavBar and navSheets_ItemClicked
                    ' look these buttons up by.
                    navSheets.Add("Left", New System.Drawing.Rectangle(0, 0, liSideButtonSize / 2, mconNavDistFromEdge), MultiButtonItem.SpecialButtonType.Left, Nothing, CheckModeType.Undefined, False, MultiButtonItem.ScaleModeType.Height, False, False)
                    navSheets.Add("Right", New System.Drawing.Rectangle(liSideButtonSize / 2, 0, liSideButtonSize / 2, mconNavDistFromEdge), MultiButtonItem.SpecialButtonType.Right, Nothing, CheckModeType.Undefined, False, MultiButtonItem.ScaleModeType.Height, False, False)

                    Dim loSheet As OptionSheetGrid = Nothing

                    For liLop As Integer = 0 To Me.moSheets.Count - 1
                        loSheet = Me.moSheets(liLop)

                        ' Only sheets that have been built get a button. Each button is named
                        ' after its index, carries the index in Tag, and is 10 units wide at index
                        ' times 10, which matches the Count times 10 width given to the scale
                        ' template.
                        If loSheet IsNot Nothing AndAlso loSheet.IsBuilt Then

                            Dim loNewItm As MultiButtonItem = navSheets.Add(liLop.ToString, New System.Drawing.Rectangle(liLop * 10, 0, 10, mconNavDistFromEdge), loSheet.ShortDescription, Nothing, False, CheckModeType.Undefined, False, MultiButtonItem.ScaleModeType.Both, False, False)
                            loNewItm.Tag = liLop

                            loNewItm.SetBorders(True, True, True, True)
                            loNewItm.Enabled = loSheet.IsBuilt

                        End If

                    Next
                Else
                    Dim liSideButtonSize = 38
                    navSheets.Width = mconNavDistFromEdge
                    navSheets.Height = liSideButtonSize
                    navSheets.Dock = DockStyle.Right

                    navSheets.BringToFront()


                    '(beginwidth, minheight), maxwidth, beginheight, maxheight)
                    navSheets.SetScaleBothTemplate(New Point(0, liSideButtonSize), New System.Drawing.Size(mconNavDistFromEdge, Me.moSheets.Count * 10))
                    navSheets.SetScaleWidthTemplate(New Point(0, 0), New System.Drawing.Size(mconNavDistFromEdge, liSideButtonSize))

                    ' The horizontal bar uses Up and Down arrows but keeps the names "Left" and
                    ' "Right", so navigation code is the same for both layouts.
                    navSheets.Add("Left", New System.Drawing.Rectangle(0, 0, mconNavDistFromEdge, liSideButtonSize / 2), MultiButtonItem.SpecialButtonType.Up, Nothing, CheckModeType.Undefined, False, MultiButtonItem.ScaleModeType.Width, False, False)
                    navSheets.Add("Right", New System.Drawing.Rectangle(0, liSideButtonSize / 2, mconNavDistFromEdge, liSideButtonSize / 2), MultiButtonItem.SpecialButtonType.Down, Nothing, CheckModeType.Undefined, False, MultiButtonItem.ScaleModeType.Width, False, False)


                    Dim loSheet As OptionSheetGrid = Nothing

                    For liLop As Integer = 0 To Me.moSheets.Count - 1
                        loSheet = Me.moSheets(liLop)

                        If loSheet IsNot Nothing AndAlso loSheet.IsBuilt Then

                            Dim loNewItm As MultiButtonItem = navSheets.Add(liLop.ToString, New System.Drawing.Rectangle(0, liLop * 10, mconNavDistFromEdge, 10), loSheet.ShortDescription, Nothing, False, CheckModeType.Undefined, False, MultiButtonItem.ScaleModeType.Both, False, True)
                            loNewItm.Tag = liLop

                            loNewItm.SetBorders(True, True, True, True)
                            loNewItm.Enabled = loSheet.IsBuilt

                        End If

                    Next

                End If
            End If
            ' The bar is shown only when there are at least two sheets to page between.
            navSheets.Visible = Me.moSheets.Count > 1

            Me.UpdateNavBar()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            navSheets.EndUpdate()
        End Try
    End Sub
    ''' <summary>
    ''' Disables the back arrow at the first sheet and the forward arrow at the last sheet. With an
    ''' empty bar (one sheet or none) it does nothing.
    ''' </summary>
    Private Sub UpdateNavBar()
        Try
            If navSheets.Count > 0 Then

                ' Example with 4 sheets and TopSheet 3: Left is enabled and Right is disabled.
                ' Right is disabled only when TopSheet is the last index, not when the last sheet
                ' is merely visible.
                If TopSheet = 0 OrElse Me.moSheets.Count <= 1 Then
                    navSheets("Left").Enabled = False
                Else
                    navSheets("Left").Enabled = True
                End If

                If Me.TopSheet = Me.moSheets.Count - 1 OrElse Me.moSheets.Count <= 1 Then
                    navSheets("Right").Enabled = False
                Else
                    navSheets("Right").Enabled = True
                End If


                navSheets.Refresh()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Colours the sheet buttons: sheets in the visible run are dark gray, the top sheet has a
    ''' black border, and a pressed button is gray. Arrow buttons have no numeric tag and keep the
    ''' default colours.
    ''' </summary>
    Private Sub navSheets_ItemCustomColor(ByVal item As MultiButtonItem, ByVal state As ButtonState, ByRef backcolor As System.Drawing.Color, ByRef bordercolor As System.Drawing.Color, ByRef handled As Boolean) Handles navSheets.ItemCustomColor
        Try
            Dim loTag As Object = item.Tag
            Dim liSheetIndex As Integer = -1
            If IsNumeric(loTag) Then
                liSheetIndex = CInt(loTag)
                ' The visible run is TopSheet to TopSheet + fit - 1. With TopSheet 1 and 2
                ' fitting, buttons 1 and 2 are dark gray.
                If liSheetIndex >= Me.TopSheet AndAlso liSheetIndex <= (Me.TopSheet + Me.miNumberOfSheetsThatCanFit - 1) Then
                    backcolor = Color.DarkGray
                    handled = True
                End If
                If liSheetIndex = Me.TopSheet Then
                    bordercolor = Color.Black
                    handled = True
                End If
                If state = ButtonState.Down Then
                    backcolor = Color.Gray
                    handled = True
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

#Region "Delete and update toolstrip"

    ''' <summary>
    ''' Delete sheets.
    ''' </summary>
    ''' <param name="poSheet">Sheet being deleted</param>
    Private Sub DeleteSheet(ByVal poSheet As OptionSheetGrid)
        ' The form's handlers are detached so it stops reacting to the sheet's events before the
        ' sheet is disposed.
        RemoveHandler poSheet.RemoveSheet, AddressOf Sheet_Remove
        RemoveHandler poSheet.LayoutChangeFinished, AddressOf Sheet_LayoutChangeFinished
        RemoveHandler poSheet.ManualMove, AddressOf Sheet_ManualMove
        RemoveHandler poSheet.LayoutChangeFinished, AddressOf Sheet_LayoutChangeFinished
        RemoveHandler poSheet.FitAndCenterComplete, AddressOf Sheet_FitAndCenterComplete
        ' The sheet is taken out of both the list and the panel before it is disposed, so neither
        ' layout nor painting sees a disposed control.
        Me.moSheets.Remove(poSheet)
        Me.pnlSheets.Controls.Remove(poSheet)
        poSheet.Dispose()
    End Sub
    ''' <summary>
    ''' Updates all the toolstrip settings from the Sheet.
    ''' </summary>
    Private Sub UpdateToolstrip()
        ' Makes the buttons' checked state match the values stored in moMinConfig, assigning only
        ' when they differ.
        If Not Me.ExpandAllToolStrips = Me.btnExpandAllToolstrips.Checked Then
            Me.btnExpandAllToolstrips.Checked = Me.ExpandAllToolStrips
        End If
        If Not Me.UseContractWindowEntry = Me.btnContractWindowEntry.Checked Then
            Me.btnContractWindowEntry.Checked = Me.UseContractWindowEntry
        End If

    End Sub

#End Region

#Region "Tool Tips Functions and Subs"
    ''' <summary>
    '''This sets all the tooltips for the form.  The tooltips are enabled or disabled by the shared ShowTooltips setting.
    ''' The tooltips that pop-up with each button on the toolbar and the hover over the Navigation items.
    ''' </summary>
    Private Sub SetAllToolTips()
        ' The form's ToolTip component turns on or off with the shared ShowTooltips setting.
        Me.ttTips.Active = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips

        ' Item tooltips are off at the toolstrip level; each item's AutoToolTip below follows
        ' ShowTooltips.
        Me.tsControls.ShowItemToolTips = False
        Me.tsMain.ShowItemToolTips = False
        Me.SetToolTipsForTSControls()
        Me.SetToolTipsForTSMain()
        Me.SetToolTipsForTSViews()
    End Sub

#Region "SetToolTips for each toolstrip"

    ''' <summary>Sets the tooltips for the Views button.</summary>
    Public Sub SetToolTipsForTSViews()
        Try
            Me.ddbViews.AutoToolTip = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            ' The Views tooltip names the active shared view.
            Dim loViews As ViewConfig = SharedSettingsHost.Instance.SheetViews.GetView(SharedSettingsHost.Instance.SheetViews.ViewID)
            Dim lsViewsName As String = loViews.ViewName
            Dim lsText1 As String = ResourceManager.GetResourceString(Me.GetType(), "view")
            Dim lsText2 As String = ResourceManager.GetResourceString(Me.GetType(), "press to change view")
            Dim ToolTipText As String = String.Format(" ' {0} ' {1}: {2}", lsViewsName, lsText1, lsText2)
            Me.ddbViews.ToolTipText = ToolTipText
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>Sets the tooltips for the control sheet toolstrip.</summary>
    Private Sub SetToolTipsForTSControls()

        btnProperties.AutoToolTip = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
        btnProperties.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Properities and settings.")
        btnAdd.AutoToolTip = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
        btnAdd.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Add a new sheet.")

        btnExpandAllToolstrips.AutoToolTip = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
        btnExpandAllToolstrips.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Expand or Collapse all the sheets toolbars.")

        btnSortDTE.AutoToolTip = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
        btnSortDTE.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Sort all the sheets from lowest to highest by days to expiry.")

    End Sub
    ''' <summary>Sets the tooltips for the main TOolstrip.</summary>
    Private Sub SetToolTipsForTSMain()
        btnCenterSheet.AutoToolTip = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
        btnCenterSheet.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Center all sheets to the ATM Strike.")
        wsbNew.AutoToolTip = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
        wsbNew.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Open new windows.")
        ddbViews.AutoToolTip = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
        ddbViews.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Change the view for all the sheets.")

        btnContractWindowEntry.AutoToolTip = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
        btnContractWindowEntry.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Option Click Trading: Use contract window as trade entry.")


    End Sub

#End Region

#End Region

#Region "Save default and copy"

    Public Sub OnSetDefaultWindow()
        ' Bound to the "Save as Default" button value created in OnLoad; it stores this window as
        ' the quick default with an empty name.
        GlobalCore.Settings.SavedWindows.AddQuick(Me, "")
    End Sub

    Public Sub OnSaveCopy()
        ' Bound to the "Save Copy" button value; it stores a copy named after the current window
        ' title.
        GlobalCore.Settings.SavedWindows.AddSaved(Me, Me.Text, Me)
    End Sub

#End Region

    ''' <summary>
    ''' This method allows you to add an additional sheet from an Xml node.  Currently this is used in the
    '''     portfolio margin scenario builder.
    ''' </summary>
    ''' <param name="poNode">This node must a child node in which the child is of type 
    '''     ContractExpirySettings</param>
    ''' <remarks>Note, this only takes the last ContractExpirySettings, there should only be 1 
    ''' in the child.</remarks>
    Public Sub AddSheetFromNode(ByVal poNode As XmlNode)

        Dim loCES As ContractExpirySettings = Nothing

        ' When the node yields contract expiry settings, one sheet is created from them and the
        ' view scrolls to the end, so the new sheet is among those shown.
        If DALLEDEX.T4Screen2.Options.Util.TryGetContractExpirySettings(poNode, loCES) Then
            CreateSheet(loCES.Contract, loCES.ExpiryDate, loCES.Settings)
            OrganizeSheets(Me.moSheets.Count - Me.miNumberOfSheetsThatCanFit)
            BuildNavBar()

        End If

    End Sub

    ''' <summary>
    ''' Window Settings have been changed
    ''' </summary>
    ''' <param name="SettingType">The type of setting that has changed.</param>
    Protected Overrides Sub OnCoreSettingsChanged(ByVal SettingType As DefaultSettings.SettingType)
        MyBase.OnCoreSettingsChanged(SettingType)
        ' Only a change that includes the Display flag updates the toolstrip fonts.
        If (SettingType And DefaultSettings.SettingType.Display) = DefaultSettings.SettingType.Display Then
            ' The toolstrips take their font size and style from the shared tab display settings
            ' and are then resized to fit the new font.
            Dim loFont As Font = New Font(Me.Font.FontFamily,
                                          SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontSize,
                                          SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontStyle)

            tsControls.Font = loFont
            tsMain.Font = loFont
            SizeToolStrips()
        End If
    End Sub


#Region "Size Toolstrips"


    Private Sub SizeToolStrips()

        Dim loStringSize As SizeF
        ' Toolstrip height is the larger of 23 and the rounded-up height of "M" in the main
        ' strip's font. Example: 17.6 rounds up to 18, so the height is 23; 25.2 gives 26.
        Using loProvidedGraphics As Graphics = Me.CreateGraphics()
            loStringSize = loProvidedGraphics.MeasureString("M", Me.tsMain.Font, 1000)

            Dim liToolStripSize As Integer = Math.Max(23, Math.Ceiling(loStringSize.Height))
            Dim loSize As Size
            Dim loTop As Point

            If pnlToolstrip.Height <> liToolStripSize Then
                pnlToolstrip.Height = liToolStripSize
            End If

            ' Strip width is its horizontal padding plus 2, plus each item's width and horizontal
            ' margin.
            Dim loTSCSize As Int32 = tsControls.Padding.Horizontal + 2

            For Each loItem As ToolStripItem In tsControls.Items
                loTSCSize += loItem.Margin.Horizontal + loItem.Width
            Next

            loSize = New Size(CInt(loTSCSize), liToolStripSize)
            If Not tsControls.Size.Equals(loSize) Then
                tsControls.Size = loSize
            End If
            Dim loTSMSize As Int32 = tsMain.Padding.Horizontal + 2

            For Each loItem As ToolStripItem In tsMain.Items
                loTSMSize += loItem.Margin.Horizontal + loItem.Width
            Next

            loSize = New Size(CInt(loTSMSize), liToolStripSize)
            loTop = New Point(Math.Ceiling(Me.pnlSheets.Width - loSize.Width))
            ' The main toolstrip sits at the top, with its right edge flush with the right edge of
            ' the sheets panel.
            loTop = New Point(pnlSheets.Width - loTSMSize, 0)

            If Not tsMain.Location.Equals(loTop) Then
                tsMain.Location = loTop
            End If
            If Not tsMain.Size.Equals(loSize) Then
                tsMain.Size = loSize
            End If
        End Using


    End Sub

#End Region

#Region "Sheet Factory"


    ''' <summary>
    ''' Builds a sheet for a contract and expiry, adds it to moSheets and the panel, wires its
    ''' events and applies settings. It returns Nothing when no expiry can be found.
    ''' </summary>
    Private Function CreateSheet(ByVal poContract As Contract, expirydate As Int32?, ByVal settings As XmlNode) As OptionSheetGrid

        Dim loSheet As OptionSheetGrid = Nothing

        ' Without a contract, or with a contract that has no expiries, no sheet is made.
        If poContract IsNot Nothing AndAlso poContract.Expiries.Count() > 0 Then
            Dim loCE As ContractExpiry = Nothing
            ' The given expiry date is looked up first; if there is no date or no match, the
            ' contract's first expiry is used.
            If expirydate.HasValue Then loCE = poContract.Expiries(expirydate.Value)
            If loCE Is Nothing Then
                poContract.Expiries.TryGetFirstExpiry(loCE)
            End If

            If loCE IsNot Nothing Then
                loSheet = New OptionSheetGrid(loCE)

                ' The sheet is in the list and the panel before its handlers are attached and its
                ' settings loaded.
                moSheets.Add(loSheet)
                pnlSheets.Controls.Add(loSheet)

                With loSheet
                    AddHandler .RemoveSheet, AddressOf Sheet_Remove
                    AddHandler .LayoutChangeFinished, AddressOf Sheet_LayoutChangeFinished
                    AddHandler .ManualMove, AddressOf Sheet_ManualMove
                    AddHandler .FitAndCenterComplete, AddressOf Sheet_FitAndCenterComplete

                    ' Saved settings load first, so the form-wide layout, toolstrip and
                    ' contract-window values set next take priority over those saved with the
                    ' sheet; Init runs last.
                    loSheet.LoadSettings(settings)
                    .SheetLayout = moMinConfig.SheetLayout
                    .ExpandAllToolStrips = Me.ExpandAllToolStrips
                    .SheetConfig.UseContractWindowEntry = moMinConfig.UseContractWindowEntry
                    .Init()
                End With
            End If
        End If
        Return loSheet
    End Function

#End Region

#Region "Save and Load Settings"

    Public Function GetConfigurationParameters() As System.Collections.Generic.IEnumerable(Of ConfigParameter) Implements IConfigHost.GetConfigurationParameters
        ' Collects the config parameters of both the form and moMinConfig. The builder is returned
        ' even when adding one of them fails, so the result can be partial.
        Dim loConfigBuilder As New ConfigBuilder(Me, moCContext)
        Try
            loConfigBuilder.AddComponent(Me)
            loConfigBuilder.AddComponent(Me.moMinConfig)
        Catch ex As Exception
            Tracing.ErrorTrace("frmOptionSheet.GetConfigurationParameters(), Error: {0}", ex)
        End Try
        Return loConfigBuilder
    End Function

    ''' <summary>
    ''' Overridden to add any fields.
    ''' </summary>
    ''' <param name="poNode"></param>
    ''' <param name="pblnMinimum"></param>
    Public Overrides Sub SaveSettings(poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False)

        MyBase.SaveSettings(poNode, pblnMinimum)
        Try

            ' The flag is set to True when there are two or more sheets and is never set back to
            ' False here.
            If Me.moSheets.Count > 1 Then
                Me.moMinConfig.MultiSheets = True
            End If
            ' moMinConfig is saved on every save, including minimum saves.
            ConfigUtil.SaveConfigSettings(Me.moMinConfig, poNode, False, True, moCContext, True)

            ' A full save also stores the form's own properties and one "MultiSheet" child per
            ' sheet, in display order.
            If Not pblnMinimum AndAlso Not poNode Is Nothing Then
                ConfigUtil.SaveConfigSettings(Me, poNode, False, True, moCContext, True)


                If Me.moSheets.Count > 0 Then


                    For Each loSheet In Me.moSheets
                        ' The child is created from the node's own document so it can be appended
                        ' to it.
                        Dim loNode As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "MultiSheet", "")
                        loSheet.SaveSettings(loNode, pblnMinimum)
                        poNode.AppendChild(loNode)
                    Next

                End If

            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Overridden to load any fields from the Xml node.
    ''' </summary>
    ''' <param name="poNode"></param>
    Public Overrides Sub LoadSettings(Optional poNode As System.Xml.XmlNode = Nothing)
        MyBase.LoadSettings(poNode)

        Try
            ' A saved node that lists expiries takes priority; otherwise the startup parameters'
            ' expiry list is used. If neither exists, no sheets are created.
            If poNode IsNot Nothing AndAlso DALLEDEX.T4Screen2.Options.Util.GetContractExpiryInfoListFromSettings(poNode).Count > 0 Then

                ' moMinConfig is restored before the sheets are created, so CreateSheet applies
                ' the restored layout and toolstrip options.
                ConfigUtil.RestoreConfigSettings(moMinConfig, poNode, True, moCContext)

                ConfigUtil.RestoreConfigSettings(Me, poNode, True, moCContext)

                Dim loCESList As List(Of ContractExpirySettings) = DALLEDEX.T4Screen2.Options.Util.GetContractExpiryInfoListFromSettings(poNode)

                For Each loCES In loCESList
                    CreateSheet(loCES.Contract, loCES.ExpiryDate, loCES.Settings)
                Next
            ElseIf StartupParams.ContractExpiryList IsNot Nothing Then

                ' Settings come from the startup parameters, then SetSheets creates the sheets in
                ' the order of the startup list.
                ConfigUtil.RestoreConfigSettings(moMinConfig, StartupParams.Settings, True, moCContext)
                ConfigUtil.RestoreConfigSettings(Me, StartupParams.Settings, True, moCContext)

                SetSheets(StartupParams.ContractExpiryList)

            End If

            ' The flag is set even when nothing was restored, which unblocks OrganizeSheets for
            ' every later event.
            mblnLoadedSettings = True

            OrganizeSheets()

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try


    End Sub

#End Region

#Region "OnLoad"

    ''' <summary>
    ''' Window Loads
    ''' </summary>
    ''' <param name="e">Event Args</param>
    ''' <remarks>The layout is suspended while the settings are loaded.</remarks>
    Protected Overrides Sub OnLoad(e As System.EventArgs)
        ' The button values are created before LoadSettings, so the restored configuration can
        ' find them.
        MyBase.OnLoad(e)
        SuspendLayout()
        Try

            mDefaultButtonValue = New Configuration.ButtonValue(ResourceManager.GetResourceString(Me.GetType(), "Save as Default"), _
                                                  AddressOf OnSetDefaultWindow)
            mDefaultSaveCopyValue = New Configuration.ButtonValue(ResourceManager.GetResourceString(Me.GetType(), "Save Copy"), _
                                                    AddressOf OnSaveCopy)


            LoadSettings(StartupParams.Settings)

        Catch ex As Exception
            Trace.WriteLine("frmOptionSheet::Display Error: " & ex.ToString(), "Error")
        End Try

        ' Layout resumes without an immediate pass; applying all core settings next sets the fonts
        ' and toolstrip sizes.
        ResumeLayout(False)
        OnCoreSettingsChanged(DefaultSettings.SettingType.All)

        If GlobalCore IsNot Nothing Then
            ' Tells the application's form registry that this window has finished loading.
            GlobalCore.Forms.FormLoaded(Me)
        End If


    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' The title of the frame
    ''' </summary>
    <PropertyConfig("Name", "Custom name for the window.")> <System.ComponentModel.DefaultValue("")> _
    Public Overrides Property CustomText As String
        Get
            ' Passes straight through to the base form; it is declared here so the configuration
            ' attribute can be attached.
            Return MyBase.CustomText
        End Get
        Set(value As String)
            MyBase.CustomText = value
        End Set
    End Property

    ''' <summary>
    ''' Allow the user to set this as the default window.
    ''' </summary>
    <PropertyConfig("Layout", "Sets the default window.", Restorable:=False)> _
    Public ReadOnly Property DefaultWindow() As Configuration.ButtonValue
        Get
            ' Nothing until OnLoad creates the button value.
            Return mDefaultButtonValue
        End Get
    End Property

    ''' <summary>
    ''' Let the user save a copy of the Options Sheet.
    ''' </summary>
    <PropertyConfig("Save", "Saves a copy of the window settings.", Restorable:=False)> _
        Public ReadOnly Property NewSaveCopy() As Configuration.ButtonValue
        Get
            Return mDefaultSaveCopyValue
        End Get
    End Property


    ''' <summary>
    ''' Gives the config framework the same context the form uses, with its registered editors and
    ''' formatters.
    ''' </summary>
    Public ReadOnly Property ConfigContext() As ConfigContext Implements T4Grid.Configuration.IConfigHost.ConfigContext
        Get
            Return moCContext
        End Get
    End Property

    ''' <summary>
    ''' Index of the first visible sheet. The setter does not check the range; OrganizeSheets clamps
    ''' the value when no explicit target is given.
    ''' </summary>
    Private miTopSheet As Integer = 0
    ''' <summary>
    ''' Top Sheet being viewed.
    ''' </summary>
    <PropertyConfig("Top Sheet", "This property needs to be restorable but not visible.")> _
    <System.ComponentModel.DefaultValue(0)> _
    Public Property TopSheet() As Integer
        Get
            Return miTopSheet
        End Get
        Set(ByVal value As Integer)
            miTopSheet = value
        End Set
    End Property

    <Obsolete("This only exists for backward compatability.  Once Users have been on version 4.3.66 or later, saved and are stable these can go.  Removing will break backward compatability to earlier verisons.  Search this message to locate all that can go.")> _
    Public Property MultiSheets() As Boolean
        Get
            Return moMinConfig.MultiSheets
        End Get
        Set(value As Boolean)
            ' When a value different from the stored one arrives, the stored flag is set from the
            ' current sheet count, not from value. Restoring True while only one sheet exists
            ' leaves the flag False.
            If moMinConfig.MultiSheets <> value Then
                moMinConfig.MultiSheets = moSheets.Count > 1
            End If
        End Set

    End Property

    Public Property ExpandAllToolStrips() As Boolean
        Get
            Return moMinConfig.ExpandAllToolStrips
        End Get
        Set(ByVal value As Boolean)
            ' A change is pushed to every sheet, and the expand button's checked state is synced.
            If moMinConfig.ExpandAllToolStrips <> value Then
                moMinConfig.ExpandAllToolStrips = value
                For Each Sheet In Me.moSheets
                    Sheet.ExpandAllToolStrips = value
                Next
                UpdateToolstrip()
            End If
        End Set
    End Property

    Public Property UseContractWindowEntry() As Boolean
        Get
            Return moMinConfig.UseContractWindowEntry
        End Get
        Set(ByVal value As Boolean)
            ' A change is pushed to every sheet's config, and the contract-window button's checked
            ' state is synced.
            If moMinConfig.UseContractWindowEntry <> value Then
                moMinConfig.UseContractWindowEntry = value
                For Each Sheet In Me.moSheets
                    Sheet.SheetConfig.UseContractWindowEntry = value
                Next
                UpdateToolstrip()
            End If
        End Set
    End Property

#End Region

    Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            ' Fixed label under which this configurable object is listed.
            Return "Save as Default & Copy"
        End Get
    End Property

    ''' <summary>
    ''' A new GUID is made for each form instance, so ObjectId differs between windows and between
    ''' runs.
    ''' </summary>
    Private mConfigId As Guid = Guid.NewGuid

    Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return mConfigId.ToString
        End Get
    End Property

    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "General"
        End Get
    End Property

    ''' <summary>
    ''' Returns True only for ExpandAllToolStrips and TopSheet, marking them for the config
    ''' framework's filter; every other name returns False.
    ''' </summary>
    Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Dim lblFilter As Boolean = False

        Select Case propertyname
            Case "ExpandAllToolStrips", "TopSheet"
                lblFilter = True
        End Select

        Return lblFilter
    End Function

    Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        ' No property of this object is ever disabled in the editor.
        Return True
    End Function


    ''' <summary>
    ''' A change in the toolstrip panel's size relays out the sheets.
    ''' </summary>
    Private Sub pnlToolstrip_SizeChanged(sender As Object, e As System.EventArgs) Handles pnlToolstrip.SizeChanged
        OrganizeSheets()
    End Sub

End Class
End Namespace
