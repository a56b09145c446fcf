' A user control that shows firms in a two-level stacked grid, with firm rows and their position
' rows beneath them. It also offers tabs that pick a P&L or position filter, a firm dropdown, a
' text search, and PDF, Excel and clipboard export. The constructor builds one column layout per
' view in InitGrid, then the tabs, the export menu and the firm list. LoadSettings later restores
' saved state, attaches a new FirmBoardGridDataAdapter and initializes it last. meViewType,
' mstrFirm, mblnFilterFirm, the search box and tsbSearch are shared state read by
' pgFirms_CustomFilterRow; the handlers for the firm dropdown, search box, case button and search
' toggle call BeginUpdateFilterSort after changing them. SetView switches the grid to the layout
' named after the view (or "Shared") and reapplies price formats, and the IConfigHost members
' expose display settings and per-column visibility to the configuration form.
Imports System.ComponentModel
Imports System.Text
Imports System.Xml

Imports DALLEDEX.APIPlus

Imports T4.Definitions

Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.UserEdit
Imports DALLEDEX.T4Grid.UserEdit.Editors

Imports DALLEDEX.T4Screen2.Properties.Config
Imports DALLEDEX.T4Screen2.Properties.Editors

Namespace FirmBoard
Partial Public Class FirmBoardGrid2
    Implements ISettings
    Implements IConfigHost

#Region " Public Event Declarations "
    ''' <summary>
    ''' Raised by SetView with text of the form "&lt;tab text&gt; - Firms" so a host can show the
    ''' current view; the tab part is empty when no tab is selected.
    ''' </summary>
    Public Event ViewDescription(ByVal pstrDescription As String)
#End Region

#Region " Member Variables "
    ''' <summary>
    ''' While True, pgFirms_CustomCellStyle and pgFirms_CustomRowStyle return at once and
    ''' pgFirms_CustomFilterRow skips its per-view test, though the firm and search tests still run.
    ''' </summary>
    Private mblnDisposed As Boolean = False
    ''' <summary>
    ''' Created anew in every LoadSettings call and attached to pgFirms; Nothing until the first
    ''' load.
    ''' </summary>
    Private moGridAdapter As FirmBoardGridDataAdapter
    ''' <summary>
    ''' Current view; it picks the column layout in SetView (unless the shared layout is on) and the
    ''' row test in pgFirms_CustomFilterRow. Set by View and by TabChanged.
    ''' </summary>
    Private meViewType As FirmViewType = FirmViewType.All
    ''' <summary>
    ''' Name of the firm chosen in ddcbFirms; compared with each firm row's Firm value only while
    ''' mblnFilterFirm is True.
    ''' </summary>
    Private mstrFirm As String
    Private mblnFilterFirm As Boolean = False
    ''' <summary>
    ''' Firm whose row pgFirms_CustomRowStyle paints light gray; compared by reference, so it must
    ''' come from GlobalCore.FirmsUnsorted, as the lookup there does.
    ''' </summary>
    Private moSelectedFirm As Firm
    ''' <summary>
    ''' Market picked by the last position-level click; set through UpdateSelectedContract, which
    ''' compares by reference to skip unchanged picks.
    ''' </summary>
    Private moSelectedMarket As Market

    Private moGoodColor As Color = Color.Green
    Private moThresholdColor As Color = Color.Gold
    Private moBadColor As Color = Color.Red
    Private moGoodBrush As New SolidBrush(moGoodColor)
    Private moThresholdBrush As New SolidBrush(moThresholdColor)
    Private moBadBrush As New SolidBrush(moBadColor)
    Private moRiskRegionPen As New Pen(Color.FromArgb(128, 128, 128), 1)

    ''' <summary>
    ''' Last cell hit recorded by pgFirms_MouseAction: a firm hit fills the firm and column and
    ''' clears the market ID, while a position hit fills the market ID and clears the firm.
    ''' </summary>
    Private msMouseFirm As String = ""
    Private msMouseMarketID As String = ""
    Private msMouseColumn As String = ""

    ''' <summary>
    ''' Created in its field initializer, so it already exists when the constructor body runs
    ''' InitGrid and SetView reads SharedLayout.
    ''' </summary>
    Private moDisplayConfig As DisplayConfig = New DisplayConfig(Me)

    ''' <summary>
    ''' Best-fit column menu handlers on mnuFirmContext, one for the firm level and one for the
    ''' position level; both are created in InitGrid.
    ''' </summary>
    Private moBestFitController As MenuControllerBestFitColumns
    Private moBestFitController2 As MenuControllerBestFitColumns

    Private mstrLoadedExpandedRows As String

    ''' <summary>
    ''' Font currently shared by the tabs, search panel, firm label and firm dropdown. It is owned
    ''' here and disposed only when OnCoreSettingsChanged replaces it with a different font.
    ''' </summary>
    Private moTabFont As Font
#End Region

#Region " DCpn Code "
    ''' <summary>
    ''' Layout is suspended while the screen text, the nine column layouts, and then the tabs, tool
    ''' list and firm list are built, in that order. InitGrid runs before Init, so the layouts exist
    ''' before CreateTabs adds tabs whose names match them. Any exception is traced, and
    ''' construction still finishes with ResumeLayout(False).
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        Me.SuspendLayout()

        Try
            InitializeScreenText()
            InitGrid()
            Init()
        Catch oErr As Exception
            TraceException(TraceLevel.Error, oErr)
        End Try

        Me.ResumeLayout(False)

    End Sub

#End Region

#Region " Tab Methods "
    ''' <summary>
    ''' Assigning an unchanged value does nothing. Otherwise the new view is stored and the matching
    ''' tab is selected, and a value of 0 selects the All tab. This setter does not call SetView
    ''' itself; TabChanged does, when ddTabs raises CheckedChanged.
    ''' </summary>
    Public Property View() As FirmViewType
        Get
            Return meViewType
        End Get
        Set(ByVal Value As FirmViewType)

            If meViewType = Value Then
                Exit Property
            End If

            meViewType = Value
            If CInt(meViewType) <> 0 Then 'selected a tab
                ddTabs.SelectItem(meViewType.ToString, True)
            Else    'clicked on All in Firms Collections
                ddTabs.SelectItem(FirmViewType.All.ToString, True)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Forwards the tab control's checked change to TabChanged, which rereads the view from the
    ''' item.
    ''' </summary>
    Private Sub ddTabs_CheckedChanged(ByVal sender As Object, ByVal poDropDownItem As DropDownItem) Handles ddTabs.CheckedChanged
        TabChanged(poDropDownItem)
    End Sub

    Private Sub TabChanged(ByVal poDropDownItem As DropDownItem)
        '****************************************************************
        'Purpose: Handler for when the tabs have changed.
        'Inputs: poDropDownItem - propagated value from the BetterDropDown2 control.
        '****************************************************************
        Try
            If poDropDownItem Is Nothing Then
                'BetterDropDown2 is now controlling this TabStrip - it doesn't ever pass Nothing
                Exit Sub
            End If

            ' Each tab's Tag is set to its FirmViewType in CreateTabs, so the view follows the
            ' clicked tab and SetView then applies its layout.
            meViewType = CType(poDropDownItem.Tag, FirmViewType)

            SetView()
        Catch Err As Exception
            Trace.WriteLine("FirmBoardGrid2::TabChanged Error: " & Err.ToString(), "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the seven tabs. Each Name is the enum name, which matches the layout names used by
    ''' InitGrid, SetView and LoadSettings, and each Tag holds the enum value that TabChanged reads
    ''' back. ParentListName groups the three P&amp;L tabs under "PL" and the two position tabs
    ''' under "Position"; All and Have Traded each form their own group. No tab is created for the
    ''' Search or Shared layouts.
    ''' </summary>
    Private Sub CreateTabs()
        ddTabs.Clear()
        Dim WideTabs As New List(Of DropDownItem)

        ''PL
        Dim oTab As DropDownItem
        oTab = New DropDownItem
        oTab.Name = FirmViewType.All.ToString
        oTab.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "All")
        oTab.TextChecked = ResourceManager.GetResourceString(Me.GetType(), "All")
        oTab.Width = 80
        oTab.Tag = FirmViewType.All
        oTab.ParentListName = FirmViewType.All.ToString
        oTab.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "All firms that I am permissioned to see")
        WideTabs.Add(oTab)

        oTab = New DropDownItem
        oTab.Name = FirmViewType.HasTraded.ToString
        oTab.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Have Traded")
        oTab.TextChecked = ResourceManager.GetResourceString(Me.GetType(), "Have Traded")
        oTab.Width = 80
        oTab.Tag = FirmViewType.HasTraded
        oTab.ParentListName = FirmViewType.HasTraded.ToString
        oTab.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Firms that have traded during the current trading period")
        WideTabs.Add(oTab)

        oTab = New DropDownItem
        oTab.Name = FirmViewType.NegPL.ToString
        oTab.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Neg P&L")
        oTab.TextChecked = ResourceManager.GetResourceString(Me.GetType(), "Neg P&L")
        oTab.Width = 80
        oTab.Tag = FirmViewType.NegPL
        oTab.ParentListName = "PL"
        oTab.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Firms with a negative P&L")
        WideTabs.Add(oTab)

        oTab = New DropDownItem
        oTab.Name = FirmViewType.NoPL.ToString
        oTab.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "No P&L")
        oTab.TextChecked = ResourceManager.GetResourceString(Me.GetType(), "No P&L")
        oTab.Width = 80
        oTab.Tag = FirmViewType.NoPL
        oTab.ParentListName = "PL"
        oTab.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Firms with zero P&L")
        WideTabs.Add(oTab)

        oTab = New DropDownItem
        oTab.Name = FirmViewType.PosPL.ToString
        oTab.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Pos P&L")
        oTab.TextChecked = ResourceManager.GetResourceString(Me.GetType(), "Pos P&L")
        oTab.Width = 80
        oTab.Tag = FirmViewType.PosPL
        oTab.ParentListName = "PL"
        oTab.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Firms with a positive P&L")
        WideTabs.Add(oTab)

        ''Position
        oTab = New DropDownItem
        oTab.Name = FirmViewType.OpenPosition.ToString
        oTab.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Open Position")
        oTab.TextChecked = ResourceManager.GetResourceString(Me.GetType(), "Open Position")
        oTab.Tag = FirmViewType.OpenPosition
        oTab.ParentListName = "Position"
        oTab.Width = 80
        oTab.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Firms with open positions")
        WideTabs.Add(oTab)

        oTab = New DropDownItem
        oTab.Name = FirmViewType.NoPosition.ToString
        oTab.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Flat Position")
        oTab.TextChecked = ResourceManager.GetResourceString(Me.GetType(), "Flat Position")
        oTab.Width = 80
        oTab.Tag = FirmViewType.NoPosition
        oTab.ParentListName = "Position"
        oTab.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Firms with flat positions")
        WideTabs.Add(oTab)

        ' The tabs are handed over in a single call, in the order they were added above.
        ddTabs.SetTabs(WideTabs)

    End Sub

    Private Sub SetView()
        '****************************************************************
        'Purpose: Applies the column layout for the current view.
        '****************************************************************
        Dim lblText As String

        ' BeginSort and EndSort bracket the layout switch; EndSort sits in Finally so a failed
        ' switch still ends the sort and resumes layout.
        Me.SuspendLayout()
        pgFirms.BeginSort()

        Try
            ' The shared layout, when enabled, overrides the per-view one, so every tab shows the
            ' "Shared" columns. Otherwise a view of NegPL selects the layout named "NegPL" built
            ' in InitGrid. Row filtering still follows meViewType either way.
            If Not moDisplayConfig Is Nothing AndAlso moDisplayConfig.SharedLayout Then
                pgFirms.SetColumnLayout("Shared")
            Else
                pgFirms.SetColumnLayout(meViewType.ToString)
            End If

            ' Price formats are set on the selected layout's columns, so they are reapplied after
            ' every switch.
            UpdatePriceFormat()

            Dim strTabName As String = ""
            If Not ddTabs.DropDownItem Is Nothing Then
                'Nothing selected can occur with Undos
                strTabName = ddTabs.DropDownItem.TextUnChecked
            End If

            ' For example, a checked Neg P&L tab gives "Neg P&L - Firms", built from the tab's
            ' unchecked text and the localized word.
            lblText = String.Format("{0} - {1}", strTabName, ResourceManager.GetResourceString(Me.GetType(), "Firms"))

            RaiseEvent ViewDescription(lblText)

        Finally
            pgFirms.EndSort()
            Me.ResumeLayout()
        End Try


    End Sub

    ''' <summary>
    ''' Keeps the header panel exactly as tall as the tabs whenever the tabs resize, for example
    ''' after a font change.
    ''' </summary>
    Private Sub ddTabs_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddTabs.SizeChanged
        If pnlHeader.Height <> ddTabs.Height Then
            pnlHeader.Height = ddTabs.Height
        End If
    End Sub

    ''' <summary>
    ''' An empty ID clears the selected market. Otherwise the market is looked up and stored unless
    ''' it is the same object already held. Unlike UpdateSelectedFirm, nothing is repainted.
    ''' </summary>
    Private Sub UpdateSelectedContract(ByVal pstrMarketID As String)
        Dim mktTmp As Market
        If pstrMarketID <> "" Then
            mktTmp = GlobalCore.Host.MarketData.Markets(pstrMarketID)
            If mktTmp Is moSelectedMarket Then Exit Sub    'No change, so don't do anything
            moSelectedMarket = mktTmp
        Else
            moSelectedMarket = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Looks the firm up by key and, only when the object differs from the current one, stores it
    ''' and refreshes pgFirms so that pgFirms_CustomRowStyle moves the gray highlight.
    ''' </summary>
    Private Sub UpdateSelectedFirm(ByVal pstrFirm As String)
        Dim firmTmp As Firm

        firmTmp = GlobalCore.FirmsUnsorted(pstrFirm)
        If firmTmp Is moSelectedFirm Then Exit Sub    'No change, so don't do anything

        moSelectedFirm = firmTmp
        pgFirms.Refresh()
    End Sub

    ''' <summary>
    ''' Expand and collapse apply to every firm row at once.
    ''' </summary>
    Private Sub mnuExpandAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuExpandAll.Click
        pgFirms.ExpandAll()
    End Sub
    Private Sub mnuCollapseAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCollapseAll.Click
        pgFirms.CollapseAll()
    End Sub
#End Region

#Region " LoadSaveSettings "
    ''' <summary>
    ''' Restores the saved settings for this grid.
    ''' </summary>
    Public Shadows Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing) Implements ISettings.LoadSettings
        Dim strFirm As String
        Dim strSearchString As String
        Dim strRowState As String
        Dim selected As Boolean
        Dim MyArray() As String
        Me.SuspendLayout()
        ' The display config is restored first because the font helper on the next line and
        ' SetView later read it.
        T4Grid.Configuration.ConfigUtil.RestoreConfigSettings(moDisplayConfig, poNode)
        pgFirms.SetLocalFontCompatabilityHelper(moDisplayConfig)
        ' The grid restores its own settings, which can leave a layout selected; the tab with the
        ' same name is then chosen below.
        pgFirms.LoadSettings(poNode)

        ' The tab selection runs under the host's read lock. ExitLock sits in Finally, so the lock
        ' is released even when selection throws.
        GlobalCore.Host.EnterReadLock("FirmBoardGrid2::LoadSettings")
        Try

            If Not ddTabs Is Nothing Then
                ' Without tabs nothing is selected; without a selected layout the All tab is
                ' chosen.
                If ddTabs.Count <> 0 Then
                    If Not pgFirms.SelectedGridLayout Is Nothing Then
                        ddTabs.SelectItem(pgFirms.SelectedGridLayout.Name, True)
                    Else
                        ddTabs.SelectItem(FirmViewType.All.ToString, True)
                    End If
                End If
            End If

        Catch Excep As Exception
            TraceException(TraceLevel.Error, Excep)

        Finally
            GlobalCore.Host.ExitLock("FirmBoardGrid2::LoadSettings")
        End Try

        ' The Firm attribute has the form "name,flag", as written by SaveSettings. For example,
        ' "ABC,-1" selects ABC checked, because SaveSettings writes CInt(True), which is -1, and
        ' CType("-1", Boolean) gives True. "ABC,0" selects it unchecked, and a value without a
        ' comma leaves selected False. The attribute is ignored while the firm list is empty.
        strFirm = GetAttribute(poNode, "Firm", "")
        If ddcbFirms.Count > 0 Then
            If strFirm <> "" Then
                MyArray = Split(strFirm, ",")
                mstrFirm = CType(MyArray(0), String)
                If MyArray.Length = 2 Then
                    selected = CType(MyArray(1), Boolean)
                End If
                ' A saved firm that is no longer in the list is ignored.
                Dim item As DropDownItem = ddcbFirms.Item(mstrFirm)
                If Not item Is Nothing Then
                    item.SelectItem(selected)
                End If
            End If

        End If

        ' The text is assigned only when it differs, so an unchanged search box raises no
        ' TextChanged and no extra refilter.
        strSearchString = Trim(GetAttribute(poNode, "SS", ""))
        If txtSearch.Text <> strSearchString Then txtSearch.Text = strSearchString

        ' Applies fonts, the tooltip theme and price formats as if the display settings had just
        ' changed.
        OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.Display)

        'Create the data adapter.
        moGridAdapter = New FirmBoardGridDataAdapter()
        pgFirms.SetDataAdapter(CType(moGridAdapter, StackedGrid.StackedGridDataAdapter))
        strRowState = GetAttribute(poNode, "RowState", "")
        ' RowState holds the grid's own serialized row state, as returned by GetRowStateSerialized
        ' in SaveSettings; a missing attribute passes "".
        pgFirms.SetRowStateSerialized(strRowState)

        SetView()
        Me.ResumeLayout(False)

        ' Initialize runs last, after ResumeLayout, once the adapter is attached and the row state
        ' and view are in place.
        moGridAdapter.Initialize()

    End Sub

    ''' <summary>
    ''' Saves the user settings for this grid.
    ''' </summary>
    Public Overloads Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
        Dim strSearchString As String
        Dim strFirm As String

        ' Grid and display settings are written first. The Firm, SS and RowState attributes follow
        ' only when they have something to hold, so LoadSettings falls back to "" for each missing
        ' one.
        pgFirms.SaveSettings(poNode)
        T4Grid.Configuration.ConfigUtil.SaveConfigSettings(moDisplayConfig, poNode)

        ' The firm choice is saved only when the dropdown has more than one firm, which is also
        ' when Init makes it visible. The flag is CInt of Checked, so it is written as -1 or 0.
        If ddcbFirms.Count > 1 Then
            If ddcbFirms.DropDownItem IsNot Nothing Then
                strFirm = ddcbFirms.DropDownItem.Name & "," & CStr(CType(ddcbFirms.Checked, Integer))
                SaveAttribute(poNode, "Firm", strFirm)

            End If
        End If

        If txtSearch.Text <> "" Then
            ' The stored search is trimmed, so "  abc " is saved as "abc".
            strSearchString = Trim(txtSearch.Text)
            SaveAttribute(poNode, "SS", strSearchString)
        End If

        Dim strSerialized As String = pgFirms.GetRowStateSerialized
        If Not String.IsNullOrWhiteSpace(strSerialized) Then
            SaveAttribute(poNode, "RowState", strSerialized)
        End If

    End Sub


#End Region

#Region " Update Display and Cell Text "

    Private Sub UpdatePriceFormat()
        '****************************************************************
        'Purpose: Updates the price format used by the stacked grid control.
        '****************************************************************
        Try
            ' Local helper that sets a column's format and ignores a Nothing column, so a layout
            ' lacking one of these columns is passed over rather than failing.
            Dim SetFormatString As Action(Of StackedPerfGridColumn, String) = _
                Sub(poCol As StackedPerfGridColumn, psFormatString As String)
                    If poCol Is Nothing Then
                        Return
                    End If

                    poCol.FormatString = psFormatString
                End Sub
            Dim GridLayout As StackedPerfGridLayout = pgFirms.SelectedGridLayout
            ' Nothing is done before a layout is selected. Only the selected layout is updated
            ' here, and SetView repeats this on each switch.
            If GlobalCore Is Nothing OrElse GridLayout Is Nothing Then
                Exit Sub
            End If
            ' The money columns at the firm level, then at the position level, all take the one
            ' shared PriceFormatString from the display settings.
            SetFormatString(GridLayout.GetColumn(GridLayoutIndex.Firm, FirmBoardGridDataAdapter.FirmDataIndex.FirmPL.ToString), Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
            SetFormatString(GridLayout.GetColumn(GridLayoutIndex.Firm, FirmBoardGridDataAdapter.FirmDataIndex.FirmCash.ToString), Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)

            SetFormatString(GridLayout.GetColumn(GridLayoutIndex.Firm, FirmBoardGridDataAdapter.FirmDataIndex.FirmMargin.ToString), Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
            SetFormatString(GridLayout.GetColumn(GridLayoutIndex.Firm, FirmBoardGridDataAdapter.FirmDataIndex.FirmAutoLiqAlertingMargin.ToString), Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
            SetFormatString(GridLayout.GetColumn(GridLayoutIndex.Firm, FirmBoardGridDataAdapter.FirmDataIndex.FirmFeesAndCommissions.ToString), Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)

            SetFormatString(GridLayout.GetColumn(GridLayoutIndex.Firm, FirmBoardGridDataAdapter.FirmDataIndex.FirmBalance.ToString), Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
            SetFormatString(GridLayout.GetColumn(GridLayoutIndex.Firm, FirmBoardGridDataAdapter.FirmDataIndex.FirmUPL.ToString), Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
            SetFormatString(GridLayout.GetColumn(GridLayoutIndex.Firm, FirmBoardGridDataAdapter.FirmDataIndex.FirmRPL.ToString), Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
            SetFormatString(GridLayout.GetColumn(GridLayoutIndex.Firm, FirmBoardGridDataAdapter.FirmDataIndex.FirmOvernightUPL.ToString), Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
            SetFormatString(GridLayout.GetColumn(GridLayoutIndex.Firm, FirmBoardGridDataAdapter.FirmDataIndex.FirmNetEquity.ToString), Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
            SetFormatString(GridLayout.GetColumn(GridLayoutIndex.Firm, FirmBoardGridDataAdapter.FirmDataIndex.FirmPremium.ToString), Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
            SetFormatString(GridLayout.GetColumn(GridLayoutIndex.Firm, FirmBoardGridDataAdapter.FirmDataIndex.FirmFeesAndCommissions.ToString), Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)

            SetFormatString(GridLayout.GetColumn(GridLayoutIndex.Positions, FirmBoardGridDataAdapter.PositionDataIndex.PositionPL.ToString), Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
            SetFormatString(GridLayout.GetColumn(GridLayoutIndex.Positions, FirmBoardGridDataAdapter.PositionDataIndex.PositionUPL.ToString), Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
            SetFormatString(GridLayout.GetColumn(GridLayoutIndex.Positions, FirmBoardGridDataAdapter.PositionDataIndex.PositionRPL.ToString), Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
            SetFormatString(GridLayout.GetColumn(GridLayoutIndex.Positions, FirmBoardGridDataAdapter.PositionDataIndex.PositionMargin.ToString), Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
            SetFormatString(GridLayout.GetColumn(GridLayoutIndex.Positions, FirmBoardGridDataAdapter.PositionDataIndex.PositionOvernightUPL.ToString), Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)
            SetFormatString(GridLayout.GetColumn(GridLayoutIndex.Positions, FirmBoardGridDataAdapter.PositionDataIndex.PositionFeesAndCommissions.ToString), Settings.SharedSettingsHost.Instance.DisplaySettings.PriceFormatString)

        Catch oErr As Exception
            TraceException(TraceLevel.Error, oErr)
        End Try

    End Sub

    Protected Overrides Sub OnCoreSettingsChanged(ByVal SettingType As Settings.DefaultSettings.SettingType)
        Dim blnChanged As Boolean


        ' SettingType is a flag set. With Display or Global present the grid is refreshed, and
        ' only Display also rebuilds the tab font, tooltip theme and price formats. For example,
        ' Display Or Global runs both blocks and refreshes once.
        If (SettingType And Settings.DefaultSettings.SettingType.Display) = Settings.DefaultSettings.SettingType.Display Then
            Dim font1 As Font
            ' Size and style come from the shared tab display settings; the family stays that of
            ' the current tab font.
            font1 = New Font(ddTabs.Font.FontFamily, Settings.SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontSize, Settings.SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontStyle)
            ' An equal font keeps the one in use: the tabs keep their font while it equals the new one.
            If font1.Equals(moTabFont) Then font1.Dispose() : font1 = moTabFont
            ddTabs.Font = font1
            pnlSearch.Font = font1
            bldlFirm.Font = font1
            ddcbFirms.Font = font1
            ' The old font is disposed only after every control has moved to the new one, and
            ' never when it is the very font kept above.
            If moTabFont IsNot Nothing AndAlso moTabFont IsNot font1 Then moTabFont.Dispose()
            moTabFont = font1

            ThemeController.ApplyThemeToTip(ttTips)

            UpdatePriceFormat()
            blnChanged = True
        End If


        If (SettingType And Settings.DefaultSettings.SettingType.Global) = Settings.DefaultSettings.SettingType.Global Then
            blnChanged = True
        End If

        If blnChanged Then pgFirms.Refresh()

    End Sub

    ''' <summary>
    ''' An account change only needs a repaint, which reruns the style and filter callbacks.
    ''' </summary>
    Protected Overrides Sub OnCoreAccountChanged()
        pgFirms.Refresh()
    End Sub

#End Region

#Region " Grid and Column Setup "

    Private Sub InitGrid()
        Dim oLayout As StackedPerfGridLayout
        Dim oLayoutSearch As StackedPerfGridLayout
        Dim oLayoutNegPL As StackedPerfGridLayout
        Dim oLayoutNoPL As StackedPerfGridLayout
        Dim oLayoutPosPL As StackedPerfGridLayout
        Dim oLayoutHasTraded As StackedPerfGridLayout
        Dim oLayoutHasPositions As StackedPerfGridLayout
        Dim oLayoutNoPositions As StackedPerfGridLayout
        Dim osharedLayout As StackedPerfGridLayout

        Try
            ' Grid behaviour is set once here, before any layout is added: cell focus that wraps
            ' across rows, editing always on, column selection, margins of 2 and best fit over at
            ' most 10 rows.
            With pgFirms
                .ColumnHeaderBorderColor = Color.DarkGray
                .FocusMode = T4Grid.FocusMode.Cell
                .AutoSizeOnFontChange = BestFitType.Public
                'Make the default margins larger
                .DefaultGridStyles.Grid.AllMargins = 2
                .BestFitMaxRows = 10
                .EditMode = EditMode.AlwaysOn
                .FocusMode = FocusMode.Cell
                .WrapRowFocus = True
                .SelectionMode = SelectionMode.Column
                .DefaultGridStyles.ColumnHeader.AllMargins = 2

                .UpdateStyle()
            End With
            'PL        

            oLayout = New StackedPerfGridLayout(FirmViewType.All.ToString)
            ' Nine layouts are added, one for each tab view plus Search and Shared. Each name is
            ' the FirmViewType name that SetView and LoadSettings look up, and each gets its own
            ' column objects from CreateColumns, so hiding a column in one layout leaves the
            ' others unchanged.
            CreateColumns(oLayout, FirmViewType.All)
            pgFirms.AddColumnLayout(oLayout)

            oLayoutSearch = New StackedPerfGridLayout(FirmViewType.Search.ToString)
            CreateColumns(oLayoutSearch, FirmViewType.Search)
            pgFirms.AddColumnLayout(oLayoutSearch)

            oLayoutNegPL = New StackedPerfGridLayout(FirmViewType.NegPL.ToString)
            CreateColumns(oLayoutNegPL, FirmViewType.NegPL)
            pgFirms.AddColumnLayout(oLayoutNegPL)

            oLayoutNoPL = New StackedPerfGridLayout(FirmViewType.NoPL.ToString)
            CreateColumns(oLayoutNoPL, FirmViewType.NoPL)
            pgFirms.AddColumnLayout(oLayoutNoPL)

            oLayoutPosPL = New StackedPerfGridLayout(FirmViewType.PosPL.ToString)
            CreateColumns(oLayoutPosPL, FirmViewType.PosPL)
            pgFirms.AddColumnLayout(oLayoutPosPL)

            'Position

            oLayoutHasTraded = New StackedPerfGridLayout(FirmViewType.HasTraded.ToString)
            CreateColumns(oLayoutHasTraded, FirmViewType.HasTraded)
            pgFirms.AddColumnLayout(oLayoutHasTraded)

            oLayoutHasPositions = New StackedPerfGridLayout(FirmViewType.OpenPosition.ToString)
            CreateColumns(oLayoutHasPositions, FirmViewType.OpenPosition)
            pgFirms.AddColumnLayout(oLayoutHasPositions)

            oLayoutNoPositions = New StackedPerfGridLayout(FirmViewType.NoPosition.ToString)
            CreateColumns(oLayoutNoPositions, FirmViewType.NoPosition)
            pgFirms.AddColumnLayout(oLayoutNoPositions)

            osharedLayout = New StackedPerfGridLayout(FirmViewType.Shared.ToString)
            CreateColumns(osharedLayout, FirmViewType.Shared)
            pgFirms.AddColumnLayout(osharedLayout)

            ' Applies the starting view, All unless View was set earlier, to the freshly added
            ' layouts.
            SetView()

            ' Both best-fit controllers hang off the firm context menu, one per grid level.
            moBestFitController = New MenuControllerBestFitColumns(pgFirms, Me.mnuFirmContext, GridLayoutIndex.Firm)
            moBestFitController2 = New MenuControllerBestFitColumns(pgFirms, Me.mnuFirmContext, GridLayoutIndex.Positions)

        Catch ErrObj As Exception
            TraceException(TraceLevel.Error, ErrObj)
        End Try

    End Sub

    ''' <summary>
    ''' Runs after InitGrid in the constructor: tool strip look, tabs, export menu, then the firm
    ''' list.
    ''' </summary>
    Private Sub Init()
        InitTools()

        CreateTabs()

        CreateToolList()

        PopulateFirmList(ddcbFirms)

        ' The firm dropdown and its label show only when there is a choice, that is with two or
        ' more firms; with one or none they stay hidden.
        If ddcbFirms.Count > 1 Then
            ddcbFirms.Sort()
            ddcbFirms.Visible = True
            bldlFirm.Visible = True
        Else
            ddcbFirms.Visible = False
            bldlFirm.Visible = False
        End If

        ' The grid fills the control, and the toolbar, firm controls and tab panel are brought
        ' above it in this order, so the tab panel ends on top.
        pgFirms.Dock = DockStyle.Fill
        tsTools.BringToFront()
        bldlFirm.BringToFront()
        ddcbFirms.BringToFront()
        pnlTabs.BringToFront()
        tsbProperties.ImageResource = APIPlus.PngResource.ft_properties
        tsbSearch.ImageResource = APIPlus.PngResource.search
        tsbSearch.DynamicImageMode = DynamicImageMode.Lighten
    End Sub

    Private Sub InitTools()
        Try
            ' The strip's own tooltips are turned off, while the properties button keeps its
            ' automatic tooltip.
            tsTools.ShowItemToolTips = False
            tsbProperties.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Properties")
            tsbProperties.AutoToolTip = True

            '****************************************************************
            'The correct renderer for this control is the standard one.
            tsTools.Renderer = StandardRenderer.DefaultRenderer
            tssbTools.DropDown.Renderer = StandardRenderer.DefaultRenderer

            tsbSearch.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Search for a firm")

            mnuFirmContext.Renderer = StandardRenderer.DefaultRenderer

            mnuPosContext.Renderer = StandardRenderer.DefaultRenderer

        Catch ErrObj As Exception
            TraceException(TraceLevel.Error, ErrObj)
        End Try

    End Sub

    Private Sub CreateToolList()
        Try
            tssbTools.DropDownItems.Clear()
            ''  Create Split button dropdown lists
            Dim oToolMI As ToolStripBetterMenuItem
            ' One 10-point font in the control's family is shared by all three menu items.
            Dim oFont As New Font(Me.Font.FontFamily, 10)

            ' Each item's Name (PDF, Copy, Excel) is the key that ToolClick dispatches on after
            ' copying it into tssbTools.Tag.
            oToolMI = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType(), "PDF"), PngResource.pdf, AddressOf ToolClick)

            oToolMI.Name = "PDF"
            oToolMI.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "PDF")
            oToolMI.AutoToolTip = True
            oToolMI.ImageScaling = ToolStripItemImageScaling.None
            oToolMI.Height = 20
            oToolMI.Font = oFont

            oToolMI = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType(), "Copy to clipboard"), PngResource.clipboard, AddressOf ToolClick)

            oToolMI.Name = "Copy"
            oToolMI.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Copy to the clipboard")
            oToolMI.AutoToolTip = True
            oToolMI.ImageScaling = ToolStripItemImageScaling.None
            oToolMI.Height = 20
            oToolMI.Font = oFont

            oToolMI = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType(), "Save to Excel"), PngResource.excel, AddressOf ToolClick)

            oToolMI.Name = "Excel"
            oToolMI.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Save an Excel spreadsheet file")
            oToolMI.AutoToolTip = True
            oToolMI.ImageScaling = ToolStripItemImageScaling.None
            oToolMI.Height = 20
            oToolMI.Font = oFont

            ' The split button starts as PDF; its Tag makes a click on the button face export to
            ' PDF until another item is picked.
            tssbTools.ImageResource = PngResource.pdf
            tssbTools.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "PDF")
            oToolMI.AutoToolTip = True
            ''  Store the key information in the tag (used to identify which menu item was clicked)
            tssbTools.Tag = "PDF"
            ''  Associate the event with the override
            AddHandler Me.tssbTools.ButtonClick, AddressOf ToolClick

        Catch ErrObj As Exception
            TraceException(TraceLevel.Error, ErrObj)
        End Try

    End Sub
#End Region

#Region " Configuration "

    ''' <summary>
    ''' Only the display config is offered as a configurable component; column visibility comes from
    ''' GetExConfig.
    ''' </summary>
    Protected Function GetConfigurables() As IEnumerable(Of IConfigurable)
        Return New IConfigurable() {moDisplayConfig}
    End Function

    Protected Function GetExConfig() As IEnumerable(Of ConfigParameter)
        Return GetColumnExConfig(pgFirms)
    End Function

    ''' <summary>
    ''' Reapplies the font choice after any configuration change. A local font sets the grid's size
    ''' from the config, and otherwise the grid's size override is cleared. A change to SharedLayout
    ''' also reruns SetView, which switches between the shared and per-view layouts.
    ''' </summary>
    Protected Sub ConfigChanged(ByVal e As PostConfigArgs, ByVal pbGridColumn As Boolean)
        Try
            If moDisplayConfig.LocalFont Then
                pgFirms.SetFontSize(moDisplayConfig.FontSize)
            Else
                pgFirms.ClearFontSize()
            End If

            If e.Parameter.ParamId = "SharedLayout" Then
                SetView()
            End If
        Catch Err As Exception
            TraceException(TraceLevel.Error, Err)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one visibility parameter for each non-hidden column of the selected layout, level by
    ''' level. Within a level, columns are ordered by ConfigOrdinal. iOrdinal keeps counting across
    ''' levels, so if none is hidden the 13 firm columns get 0 to 12 and the first position column
    ''' gets 13. Groups are numbered in the order their ConfigGroup is first met.
    ''' </summary>
    Public Function GetColumnExConfig(ByVal poGrid As StackedPerfGrid) As IEnumerable(Of ConfigParameter)
        Dim lstParams As New List(Of ConfigParameter)
        Dim iOrdinal As Integer = 0
        Dim oLayout As StackedPerfGridLayout = poGrid.SelectedGridLayout
        Dim dicGroups As New Dictionary(Of String, Integer)

        For iLevel As Integer = 0 To oLayout.LevelCount - 1
            Dim lstColumns As New List(Of StackedPerfGridColumn)(oLayout.GetColumns(iLevel))
            lstColumns.Sort(Function(oLeft As StackedPerfGridColumn, oRight As StackedPerfGridColumn) oLeft.ConfigOrdinal.CompareTo(oRight.ConfigOrdinal))

            ' Each column is cast to FirmBoardColumn, which is what CreateColumns builds for every
            ' column.
            For Each oColumn As FirmBoardColumn In lstColumns
                If Not oColumn.Hidden Then
                    'Use the column caption if a configcaption isn't specified
                    Dim strCaption As String = oColumn.ConfigCaption
                    ' A blank ConfigCaption falls back to the grid caption; Net Equity, for
                    ' example, sets none and shows its caption "Net Equity".
                    If String.IsNullOrWhiteSpace(strCaption) Then
                        strCaption = oColumn.Caption
                    End If

                    Dim oParam As New StackedPerfGridColumVisibilityParameter(iLevel, oColumn)
                    Dim oAttribute As New PropertyConfigAttribute(strCaption, oColumn.Tip, iOrdinal)

                    'Use the configgroup for group name on form
                    Dim iGroup As Integer
                    If Not dicGroups.TryGetValue(oColumn.ConfigGroup, iGroup) Then
                        iGroup = dicGroups.Count
                        dicGroups.Add(oColumn.ConfigGroup, iGroup)
                    End If

                    ' The same iOrdinal is passed for both ordinals, and the wrapped parameter
                    ' reads and sets the column's Visible directly.
                    Dim oConfigParam As New ConfigParameter(Me, oLayout, iGroup, oColumn.ConfigGroup, oColumn.Caption, iOrdinal, iOrdinal, oParam, oAttribute)
                    lstParams.Add(oConfigParam)
                    iOrdinal += 1
                End If
            Next
        Next

        Return lstParams
    End Function

#End Region

#Region " CreateColumns "
    Private Sub CreateColumns(ByVal poLayout As StackedPerfGridLayout, ByVal peViewType As FirmViewType)
        '****************************************************************
        'Purpose: Seperated the column creation into it's own procedure.
        '****************************************************************
        Try
            ' Device pixels per logical unit at the current DPI. Only the Firm column's width of
            ' 80 is scaled by it; the other widths are passed as written. At 200% scaling it
            ' returns 2, and the Firm column starts 160 wide.
            Dim iCharWidth As Integer = LogicalToDeviceUnits(1)
            Dim FirmColums As New List(Of FirmBoardColumn)

            Dim oColFirm As New FirmBoardColumn(FirmBoardGridDataAdapter.FirmDataIndex.Firm.ToString, FirmBoardGridDataAdapter.FirmDataIndex.Firm, ResourceManager.GetResourceString(Me.GetType(), "Firm"), TextAlignment.Left, FormatType.String, "", 80 * iCharWidth)
            FirmColums.Add(oColFirm)

            Dim oColPL As New FirmBoardColumn(FirmBoardGridDataAdapter.FirmDataIndex.FirmPL.ToString, FirmBoardGridDataAdapter.FirmDataIndex.FirmPL, ResourceManager.GetResourceString(Me.GetType(), "Total P&L"), TextAlignment.Right, FormatType.Rounding, "", 80)
            ' ConfigGroup, Tip and ConfigCaption feed the configuration form built by
            ' GetColumnExConfig, where ConfigCaption is the shorter name shown.
            oColPL.ConfigGroup = "Firm Columns"
            oColPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Profit and Loss")
            oColPL.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), "P&L")
            FirmColums.Add(oColPL)

            Dim oColUPL As New FirmBoardColumn(FirmBoardGridDataAdapter.FirmDataIndex.FirmUPL.ToString, FirmBoardGridDataAdapter.FirmDataIndex.FirmUPL, ResourceManager.GetResourceString(Me.GetType(), "Total UP&L"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oColUPL.ConfigGroup = "Firm Columns"
            oColUPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Unrealized Profit and Loss")
            oColUPL.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), "UP&L")
            FirmColums.Add(oColUPL)

            Dim oColRPL As New FirmBoardColumn(FirmBoardGridDataAdapter.FirmDataIndex.FirmRPL.ToString, FirmBoardGridDataAdapter.FirmDataIndex.FirmRPL, ResourceManager.GetResourceString(Me.GetType(), "Total RP&L"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oColRPL.ConfigGroup = "Firm Columns"
            oColRPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Realized Profit and Loss")
            oColRPL.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), "RP&L")
            FirmColums.Add(oColRPL)

            Dim oColOvernightUPL As New FirmBoardColumn(FirmBoardGridDataAdapter.FirmDataIndex.FirmOvernightUPL.ToString, FirmBoardGridDataAdapter.FirmDataIndex.FirmOvernightUPL, ResourceManager.GetResourceString(Me.GetType(), "Total Overnight UP&L"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oColOvernightUPL.ConfigGroup = "Firm Columns"
            oColOvernightUPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Overnight Unrealized Profit and Loss")
            oColOvernightUPL.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), "Overnight UP&L")
            FirmColums.Add(oColOvernightUPL)

            Dim oColCash As New FirmBoardColumn(FirmBoardGridDataAdapter.FirmDataIndex.FirmCash.ToString, FirmBoardGridDataAdapter.FirmDataIndex.FirmCash, ResourceManager.GetResourceString(Me.GetType(), "Total Cash"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oColCash.ConfigGroup = "Firm Columns"
            oColCash.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Cash")
            oColCash.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), "Cash")
            FirmColums.Add(oColCash)

            Dim oColNetEquity As New FirmBoardColumn(FirmBoardGridDataAdapter.FirmDataIndex.FirmNetEquity.ToString, FirmBoardGridDataAdapter.FirmDataIndex.FirmNetEquity, ResourceManager.GetResourceString(Me.GetType(), "Net Equity"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oColNetEquity.ConfigGroup = "Firm Columns"
            oColNetEquity.Tip = ResourceManager.GetResourceString(Me.GetType(), "Net Equity")
            FirmColums.Add(oColNetEquity)

            Dim oColTotalWorking As New FirmBoardColumn(FirmBoardGridDataAdapter.FirmDataIndex.FirmTotalWorking.ToString, FirmBoardGridDataAdapter.FirmDataIndex.FirmTotalWorking, ResourceManager.GetResourceString(Me.GetType(), "Total Working"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oColTotalWorking.ConfigGroup = "Firm Columns"
            oColTotalWorking.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Working")
            oColTotalWorking.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), "Working")
            FirmColums.Add(oColTotalWorking)

            Dim oColPremium As New FirmBoardColumn(FirmBoardGridDataAdapter.FirmDataIndex.FirmPremium.ToString, FirmBoardGridDataAdapter.FirmDataIndex.FirmPremium, ResourceManager.GetResourceString(Me.GetType(), "Total Premium"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oColPremium.ConfigGroup = "Firm Columns"
            oColPremium.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Premium")
            oColPremium.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), "Premium")
            FirmColums.Add(oColPremium)

            Dim oColFeesAndCommissions As New FirmBoardColumn(FirmBoardGridDataAdapter.FirmDataIndex.FirmFeesAndCommissions.ToString, FirmBoardGridDataAdapter.FirmDataIndex.FirmFeesAndCommissions, ResourceManager.GetResourceString(Me.GetType(), "Total Fees & Commission"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oColFeesAndCommissions.ConfigGroup = "Firm Columns"
            oColFeesAndCommissions.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Fees and Commission")
            oColFeesAndCommissions.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), "Fees and Commissions")
            FirmColums.Add(oColFeesAndCommissions)

            Dim oColMargin As New FirmBoardColumn(FirmBoardGridDataAdapter.FirmDataIndex.FirmMargin.ToString, FirmBoardGridDataAdapter.FirmDataIndex.FirmMargin, ResourceManager.GetResourceString(Me.GetType(), "Total Margin"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oColMargin.ConfigGroup = "Firm Columns"
            oColMargin.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Margin")
            oColMargin.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), "Margin")
            FirmColums.Add(oColMargin)

            Dim oColAlertingMargin As New FirmBoardColumn(FirmBoardGridDataAdapter.FirmDataIndex.FirmAutoLiqAlertingMargin.ToString, FirmBoardGridDataAdapter.FirmDataIndex.FirmAutoLiqAlertingMargin, ResourceManager.GetResourceString(Me.GetType(), "Alerting Margin"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oColAlertingMargin.ConfigGroup = "Firm Columns"
            oColAlertingMargin.Tip = ResourceManager.GetResourceString(Me.GetType(), "Alerting Margin")
            oColAlertingMargin.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), "Alerting Margin")
            FirmColums.Add(oColAlertingMargin)

            Dim oColBalance As New FirmBoardColumn(FirmBoardGridDataAdapter.FirmDataIndex.FirmBalance.ToString, FirmBoardGridDataAdapter.FirmDataIndex.FirmBalance, ResourceManager.GetResourceString(Me.GetType(), "Total Balance"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oColBalance.ConfigGroup = "Firm Columns"
            oColBalance.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Balance")
            oColBalance.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), "Balance")
            FirmColums.Add(oColBalance)

            'Set the ordinal based on the collection index.
            For Idx As Integer = 0 To (FirmColums.Count - 1)
                ' ConfigOrdinal follows the order the columns were added, which is the order
                ' GetColumnExConfig sorts them into.
                FirmColums(Idx).ConfigOrdinal = Idx
            Next


            'PosColumns
            Dim PositionColumns As New List(Of FirmBoardColumn)

            ' Position columns form the second grid level; their Name and DataIndex come from
            ' PositionDataIndex instead of FirmDataIndex.
            Dim oPosMarket As New FirmBoardColumn(FirmBoardGridDataAdapter.PositionDataIndex.PositionMarket.ToString, FirmBoardGridDataAdapter.PositionDataIndex.PositionMarket, ResourceManager.GetResourceString(Me.GetType(), "Market"), TextAlignment.Left, FormatType.String, "", 80)
            oPosMarket.ConfigGroup = "Position Columns"
            oPosMarket.Tip = ResourceManager.GetResourceString(Me.GetType(), "Market")
            PositionColumns.Add(oPosMarket)

            Dim oPosNet As New FirmBoardColumn(FirmBoardGridDataAdapter.PositionDataIndex.PositionNet.ToString, FirmBoardGridDataAdapter.PositionDataIndex.PositionNet, ResourceManager.GetResourceString(Me.GetType(), "Net"), TextAlignment.Right, FormatType.Rounding, "", 40)
            oPosNet.ConfigGroup = "Position Columns"
            oPosNet.Tip = ResourceManager.GetResourceString(Me.GetType(), "Net Position")
            PositionColumns.Add(oPosNet)

            Dim oPosPL As New FirmBoardColumn(FirmBoardGridDataAdapter.PositionDataIndex.PositionPL.ToString, FirmBoardGridDataAdapter.PositionDataIndex.PositionPL, ResourceManager.GetResourceString(Me.GetType(), "P&L"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oPosPL.ConfigGroup = "Position Columns"
            oPosPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Profit and Loss")
            PositionColumns.Add(oPosPL)

            Dim oPosUPL As New FirmBoardColumn(FirmBoardGridDataAdapter.PositionDataIndex.PositionUPL.ToString, FirmBoardGridDataAdapter.PositionDataIndex.PositionUPL, ResourceManager.GetResourceString(Me.GetType(), "UP&L"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oPosUPL.ConfigGroup = "Position Columns"
            oPosUPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Unrealized Profit and Loss")
            PositionColumns.Add(oPosUPL)

            Dim oPosRPL As New FirmBoardColumn(FirmBoardGridDataAdapter.PositionDataIndex.PositionRPL.ToString, FirmBoardGridDataAdapter.PositionDataIndex.PositionRPL, ResourceManager.GetResourceString(Me.GetType(), "RP&L"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oPosRPL.ConfigGroup = "Position Columns"
            oPosRPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Realized Profit and Loss")
            PositionColumns.Add(oPosRPL)

            Dim oPosOvernightUPL As New FirmBoardColumn(FirmBoardGridDataAdapter.PositionDataIndex.PositionOvernightUPL.ToString, FirmBoardGridDataAdapter.PositionDataIndex.PositionOvernightUPL, ResourceManager.GetResourceString(Me.GetType(), "Overnight UP&L"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oPosOvernightUPL.ConfigGroup = "Position Columns"
            oPosOvernightUPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Overnight Unrealized Profit and Loss")
            PositionColumns.Add(oPosOvernightUPL)

            Dim oPosMargin As New FirmBoardColumn(FirmBoardGridDataAdapter.PositionDataIndex.PositionMargin.ToString, FirmBoardGridDataAdapter.PositionDataIndex.PositionMargin, ResourceManager.GetResourceString(Me.GetType(), "Margin"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oPosMargin.ConfigGroup = "Position Columns"
            oPosMargin.Tip = ResourceManager.GetResourceString(Me.GetType(), "Margin")
            PositionColumns.Add(oPosMargin)

            Dim oPosBuys As New FirmBoardColumn(FirmBoardGridDataAdapter.PositionDataIndex.PositionBuys.ToString, FirmBoardGridDataAdapter.PositionDataIndex.PositionBuys, ResourceManager.GetResourceString(Me.GetType(), "Buys"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oPosBuys.ConfigGroup = "Position Columns"
            oPosBuys.Tip = ResourceManager.GetResourceString(Me.GetType(), "Buys")
            PositionColumns.Add(oPosBuys)

            Dim oPosSells As New FirmBoardColumn(FirmBoardGridDataAdapter.PositionDataIndex.PositionSells.ToString, FirmBoardGridDataAdapter.PositionDataIndex.PositionSells, ResourceManager.GetResourceString(Me.GetType(), "Sells"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oPosSells.ConfigGroup = "Position Columns"
            oPosSells.Tip = ResourceManager.GetResourceString(Me.GetType(), "Sells")
            PositionColumns.Add(oPosSells)

            Dim oPosWorkingBuys As New FirmBoardColumn(FirmBoardGridDataAdapter.PositionDataIndex.PositionWorkingBuys.ToString, FirmBoardGridDataAdapter.PositionDataIndex.PositionWorkingBuys, ResourceManager.GetResourceString(Me.GetType(), "Working Buys"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oPosWorkingBuys.ConfigGroup = "Position Columns"
            oPosWorkingBuys.Tip = ResourceManager.GetResourceString(Me.GetType(), "Working Buys")
            PositionColumns.Add(oPosWorkingBuys)

            Dim oPosWorkingSells As New FirmBoardColumn(FirmBoardGridDataAdapter.PositionDataIndex.PositionWorkingSells.ToString, FirmBoardGridDataAdapter.PositionDataIndex.PositionWorkingSells, ResourceManager.GetResourceString(Me.GetType(), "Working Sells"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oPosWorkingSells.ConfigGroup = "Position Columns"
            oPosWorkingSells.Tip = ResourceManager.GetResourceString(Me.GetType(), "Working Sells")
            PositionColumns.Add(oPosWorkingSells)

            ' Worst and Premium at the position level are left-aligned strings, unlike the rounded
            ' numbers around them.
            Dim oPosWorst As New FirmBoardColumn(FirmBoardGridDataAdapter.PositionDataIndex.PositionWorst.ToString, FirmBoardGridDataAdapter.PositionDataIndex.PositionWorst, ResourceManager.GetResourceString(Me.GetType(), "Worst"), TextAlignment.Left, FormatType.String, "", 80)
            oPosWorst.ConfigGroup = "Position Columns"
            oPosWorst.Tip = ResourceManager.GetResourceString(Me.GetType(), "Worst Case")
            PositionColumns.Add(oPosWorst)

            Dim oPosPremium As New FirmBoardColumn(FirmBoardGridDataAdapter.PositionDataIndex.PositionPremium.ToString, FirmBoardGridDataAdapter.PositionDataIndex.PositionPremium, ResourceManager.GetResourceString(Me.GetType(), "Premium"), TextAlignment.Left, FormatType.String, "", 80)
            oPosPremium.ConfigGroup = "Position Columns"
            oPosPremium.Tip = ResourceManager.GetResourceString(Me.GetType(), "Premium")
            PositionColumns.Add(oPosPremium)

            Dim oPosFeesAndCommissions As New FirmBoardColumn(FirmBoardGridDataAdapter.PositionDataIndex.PositionFeesAndCommissions.ToString, FirmBoardGridDataAdapter.PositionDataIndex.PositionFeesAndCommissions, ResourceManager.GetResourceString(Me.GetType(), "Fees & Commission"), TextAlignment.Right, FormatType.Rounding, "", 80)
            oPosFeesAndCommissions.ConfigGroup = "Position Columns"
            oPosFeesAndCommissions.Tip = ResourceManager.GetResourceString(Me.GetType(), "Fees and Commission")
            PositionColumns.Add(oPosFeesAndCommissions)

            'Set the ordinal based on the collection index.
            For Idx As Integer = 0 To (PositionColumns.Count - 1)
                PositionColumns(Idx).ConfigOrdinal = Idx
            Next


            ' Only these columns are set visible here, and firms are sorted by name and positions
            ' by market, both ascending; any other column keeps the visibility it was created
            ' with.
            oColFirm.Visible = True
            oColFirm.SortDirection = SortDirection.ASC
            oColPL.Visible = True
            oColCash.Visible = True
            oColNetEquity.Visible = True
            oColTotalWorking.Visible = True

            oPosMarket.Visible = True
            oPosMarket.SortDirection = SortDirection.ASC
            oPosNet.Visible = True
            oPosPL.Visible = True

            ' Firm columns go to the firm level and position columns to the position level of this
            ' layout.
            poLayout.SetColumns(GridLayoutIndex.Firm, FirmColums)
            poLayout.SetColumns(GridLayoutIndex.Positions, PositionColumns)

        Catch oErr As Exception
            TraceException(TraceLevel.Error, oErr)
        End Try
    End Sub

#End Region

#Region " Custom Draw Events "
    Private Sub pgFirms_CustomFilterRow(ByVal sender As Object, ByVal e As T4Grid.StackedGrid.StackedGridCustomFilterRowEventArgs) Handles pgFirms.CustomFilterRow
        Dim strFirm As String
        Dim strTmp As String
        Dim strSearch As String
        Dim dblPL As Double
        Dim dblPos As Double
        Dim aobjData As Object()

        Try
            ' Only top-level firm rows, those with a one-part RowAddress, are filtered; position
            ' rows are never hidden here. Setting e.Filtered to True hides the row. The view test
            ' runs first, then the firm dropdown test, then the search box, and the last two are
            ' skipped once the row is already hidden.
            If Not mblnDisposed AndAlso e.ViewRow.RowAddress.Length = 1 Then
                Select Case meViewType
                    ' All and HasTraded set nothing, so every firm row passes this step.
                    Case FirmViewType.All
                    ' The Search view matches against element 12 of the row data, and a blank
                    ' search box leaves the row visible. Otherwise the row is hidden unless the
                    ' text occurs in that value, case-sensitively when bcbCase is checked.
                    Case FirmViewType.Search
                        aobjData = CType(e.ViewRow.RowData, Object())
                        strTmp = aobjData(12).ToString
                        If Trim(txtSearch.Text) <> "" Then
                            e.Filtered = True
                            If bcbCase.Checked Then
                                If strTmp.IndexOf(txtSearch.Text) >= 0 Then    'Found it
                                    e.Filtered = False
                                End If
                            Else
                                If UCase(strTmp).IndexOf(UCase(txtSearch.Text)) >= 0 Then    'Found it
                                    e.Filtered = False
                                End If
                            End If
                        End If
                    ' The P&L views read FirmPL: NegPL hides 0 and above, NoPL hides anything but
                    ' 0, and PosPL hides 0 and below. A firm at exactly 0 therefore shows only
                    ' under No P&L, while -12.5 shows only under Neg P&L.
                    Case FirmViewType.NegPL
                        aobjData = CType(e.ViewRow.RowData, Object())
                        dblPL = CDbl(aobjData(FirmBoardGridDataAdapter.FirmDataIndex.FirmPL))
                        If dblPL >= 0 Then
                            e.Filtered = True
                        End If
                    Case FirmViewType.NoPL
                        aobjData = CType(e.ViewRow.RowData, Object())
                        dblPL = CDbl(aobjData(FirmBoardGridDataAdapter.FirmDataIndex.FirmPL))
                        If dblPL <> 0 Then
                            e.Filtered = True
                        End If
                    Case FirmViewType.PosPL
                        aobjData = CType(e.ViewRow.RowData, Object())
                        dblPL = CDbl(aobjData(FirmBoardGridDataAdapter.FirmDataIndex.FirmPL))
                        If dblPL <= 0 Then
                            e.Filtered = True
                        End If
                    ' The position views read FirmOpenPosition: OpenPosition hides 0 and
                    ' NoPosition hides every other value.
                    Case FirmViewType.OpenPosition
                        aobjData = CType(e.ViewRow.RowData, Object())
                        dblPos = CDbl(aobjData(FirmBoardGridDataAdapter.FirmDataIndex.FirmOpenPosition))
                        If dblPos = 0 Then
                            e.Filtered = True
                        End If
                    Case FirmViewType.NoPosition
                        aobjData = CType(e.ViewRow.RowData, Object())
                        dblPos = CDbl(aobjData(FirmBoardGridDataAdapter.FirmDataIndex.FirmOpenPosition))
                        If dblPos <> 0 Then
                            e.Filtered = True
                        End If
                    Case FirmViewType.HasTraded
                End Select
            End If

            If e.ViewRow.RowAddress.Length = 1 Then
                ' With the firm dropdown checked, a row whose Firm value differs from mstrFirm by
                ' String.CompareTo is hidden.
                If mblnFilterFirm AndAlso Not e.Filtered Then
                    aobjData = CType(e.ViewRow.RowData, Object())
                    strFirm = aobjData(FirmBoardGridDataAdapter.FirmDataIndex.Firm).ToString
                    If strFirm.CompareTo(mstrFirm) <> 0 Then     'wrong firm
                        e.Filtered = True
                    End If
                End If

                ' The search filter applies only while tsbSearch is checked and the box holds
                ' non-blank text, and it matches the Firm value. Without case matching, both sides
                ' are upper-cased, so "ab" finds "Cab Ltd" because "CAB LTD" contains "AB".
                If Not e.Filtered AndAlso tsbSearch.Checked Then
                    If Trim(txtSearch.Text) <> "" Then
                        aobjData = CType(e.ViewRow.RowData, Object())
                        strSearch = aobjData(FirmBoardGridDataAdapter.FirmDataIndex.Firm).ToString
                        e.Filtered = True
                        If bcbCase.Checked Then
                            If strSearch.IndexOf(txtSearch.Text) >= 0 Then    'Found it
                                e.Filtered = False
                            End If
                        Else
                            If UCase(strSearch).IndexOf(UCase(txtSearch.Text)) >= 0 Then    'Found it
                                e.Filtered = False
                            End If
                        End If
                    End If
                End If
            End If

            Return

        Catch Err As Exception
            TraceException(TraceLevel.Error, Err)
        End Try

    End Sub

    Private Sub pgFirms_CustomCellStyle(ByVal sender As Object, ByVal e As T4Grid.StackedGrid.StackedGridCustomCellStyleEventArgs) Handles pgFirms.CustomCellStyle
        Dim dblVal As Double
        Dim aobjData As Object()

        If mblnDisposed Then Exit Sub
        ' Firm rows (one-part address) color their money columns, and position rows (two-part
        ' address) their P&L, net, worst and premium columns, with GetPNZColor of the cell's
        ' value; every other cell keeps the grid style.
        If e.ViewRow.RowAddress.Length = 1 Then
            Select Case e.Column.DataIndex
                Case FirmBoardGridDataAdapter.FirmDataIndex.FirmPL, FirmBoardGridDataAdapter.FirmDataIndex.FirmUPL, _
                     FirmBoardGridDataAdapter.FirmDataIndex.FirmRPL, FirmBoardGridDataAdapter.FirmDataIndex.FirmOvernightUPL, _
                     FirmBoardGridDataAdapter.FirmDataIndex.FirmCash, FirmBoardGridDataAdapter.FirmDataIndex.FirmBalance, _
                     FirmBoardGridDataAdapter.FirmDataIndex.FirmNetEquity, FirmBoardGridDataAdapter.FirmDataIndex.FirmPremium
                    aobjData = CType(e.ViewRow.RowData, Object())
                    ' The column's DataIndex doubles as the index into the row's data array.
                    dblVal = CDbl(aobjData(e.Column.DataIndex))
                    e.Style.ForeColor = GetPNZColor(dblVal)
                Case Else
            End Select

        ElseIf e.ViewRow.RowAddress.Length = 2 Then
            Select Case e.Column.DataIndex
                Case FirmBoardGridDataAdapter.PositionDataIndex.PositionPL, FirmBoardGridDataAdapter.PositionDataIndex.PositionUPL, _
                     FirmBoardGridDataAdapter.PositionDataIndex.PositionRPL, FirmBoardGridDataAdapter.PositionDataIndex.PositionOvernightUPL, _
                     FirmBoardGridDataAdapter.PositionDataIndex.PositionNet, FirmBoardGridDataAdapter.PositionDataIndex.PositionWorst, _
                     FirmBoardGridDataAdapter.PositionDataIndex.PositionPremium
                    aobjData = CType(e.ViewRow.RowData, Object())
                    dblVal = CDbl(aobjData(e.Column.DataIndex))
                    e.Style.ForeColor = GetPNZColor(dblVal)
            End Select
        End If
    End Sub

    Private Sub pgFirms_MouseAction(ByVal sender As Object, ByVal e As StackedPerfGrid.MouseActionEventArgs) Handles pgFirms.MouseAction
        Try
            Dim aobjData As Object()
            ' Only cell hits on a real row count. A firm-level hit reads element 13 of the row
            ' data as the firm key, records the column and selects that firm. A position-level hit
            ' reads element 3 as the market ID and selects that market. pgAccounts_MouseAction
            ' handles the same event for context menus.
            If e.HitInfo.Hit = T4Grid.StackedGrid.StackedGridHitInfo.HitType.Cell AndAlso Not e.HitInfo.ViewRow Is Nothing Then
                If e.HitInfo.Level = 0 Then      'firm level
                    aobjData = CType(e.HitInfo.ViewRow.RowData, Object())
                    msMouseFirm = aobjData(13).ToString
                    msMouseMarketID = ""
                    msMouseColumn = e.HitInfo.Column.Name

                    UpdateSelectedFirm(msMouseFirm)

                ElseIf e.HitInfo.Level = 1 Then      'pos level
                    aobjData = CType(e.HitInfo.ViewRow.RowData, Object())
                    msMouseMarketID = aobjData(3).ToString
                    msMouseFirm = ""

                    UpdateSelectedContract(msMouseMarketID)
                End If
            End If

            Return
        Catch Err As Exception
            TraceException(TraceLevel.Error, Err)
        End Try
    End Sub

    Private Sub pgFirms_CustomRowStyle(ByVal sender As Object, ByVal e As T4Grid.StackedGrid.StackedGridCustomRowStyleEventArgs) Handles pgFirms.CustomRowStyle
        Dim frmTmp As Firm

        Try
            Dim aobjData As Object()
            If mblnDisposed Then Exit Sub
            ' Each guard leaves the row with its normal style: a disposed control, no GlobalCore,
            ' or no firm collection.
            If GlobalCore Is Nothing Then Exit Sub
            If GlobalCore.FirmsUnsorted Is Nothing Then Exit Sub

            aobjData = CType(e.ViewRow.RowData, Object())
            ' Element 13 of the row data is the key looked up in FirmsUnsorted, the same element
            ' pgFirms_MouseAction passes to UpdateSelectedFirm, so the clicked firm's row matches
            ' by reference and turns light gray.
            frmTmp = GlobalCore.FirmsUnsorted(aobjData(13).ToString)
            If frmTmp Is Nothing Then Exit Sub
            If frmTmp Is moSelectedFirm Then
                e.Style.BackColor = Color.LightGray
            End If
        Catch Err As Exception
            TraceException(TraceLevel.Error, Err)
        End Try

    End Sub

    Private Sub pgFirms_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pgFirms.MouseUp
        Dim hitinfo As T4Grid.StackedGrid.StackedGridHitInfo

        MyBase.OnMouseUp(e)

        ' A left click that lands outside any cell, such as on a header or empty space, clears the
        ' firm highlight, selection and focus.
        hitinfo = pgFirms.ComputeHitInfo(e.X, e.Y)
        If hitinfo.Hit <> T4Grid.StackedGrid.StackedGridHitInfo.HitType.Cell Then
            If e.Button = Windows.Forms.MouseButtons.Left Then
                ClearSelection()
            End If
        End If

    End Sub

#End Region

#Region " Mouse Events "

    Private Sub pgAccounts_MouseAction(ByVal sender As Object, ByVal e As StackedPerfGrid.MouseActionEventArgs) Handles pgFirms.MouseAction
        Try
            If e.HitInfo.Hit = T4Grid.StackedGrid.StackedGridHitInfo.HitType.Cell AndAlso Not e.HitInfo.ViewRow Is Nothing Then

                ' A right-button release on a firm row opens mnuFirmContext, and on a position row
                ' opens mnuPosContext, both at the hit point in grid coordinates. Other buttons
                ' and presses do nothing here.
                If e.HitInfo.Level = 0 Then 'firm level
                    If e.MouseUp Then

                        If e.MouseButton = MouseButtons.Right Then
                            mnuFirmContext.Show(pgFirms, e.HitInfo.HitPoint)
                        End If

                    End If


                ElseIf e.HitInfo.Level = 1 Then 'position level
                    If e.MouseUp Then

                        If e.MouseButton = MouseButtons.Right Then
                            mnuPosContext.Show(pgFirms, e.HitInfo.HitPoint)
                        End If

                    End If
                End If
            End If

            Return
        Catch Err As Exception
            TraceException(TraceLevel.Error, Err)
        End Try
    End Sub

#End Region

#Region " Combo Box Code "
    Private Sub ddcbFirms_CheckedChanged(ByVal poDropDownItem As DropDownItem) Handles ddcbFirms.CheckedChanged
        ' An item with the dropdown unchecked keeps its name but turns the firm filter off, and
        ' Nothing clears both. The grid is then asked to refilter so pgFirms_CustomFilterRow sees
        ' the new values, and focus returns to the grid.
        If poDropDownItem IsNot Nothing Then
            mblnFilterFirm = ddcbFirms.Checked
            mstrFirm = poDropDownItem.Name

        Else
            mblnFilterFirm = False
            mstrFirm = ""
        End If

        pgFirms.BeginUpdateFilterSort()

        pgFirms.Focus()
    End Sub
#End Region

#Region " Search/Filter Code "

    ''' <summary>
    ''' Each text change requests a refilter; the search affects rows only while tsbSearch is
    ''' checked.
    ''' </summary>
    Private Sub txtSearch_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSearch.TextChanged
        pgFirms.BeginUpdateFilterSort()
    End Sub

    ''' <summary>
    ''' Clearing the box removes the search test, since pgFirms_CustomFilterRow ignores blank text,
    ''' and focus goes back to the box for new input.
    ''' </summary>
    Private Sub bbClearSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbClearSearch.Click
        txtSearch.Text = ""

        pgFirms.BeginUpdateFilterSort()

        txtSearch.Focus()

    End Sub

    ''' <summary>
    ''' Properties are shown only when the control sits on a frmCore form, placed under the button
    ''' in screen coordinates.
    ''' </summary>
    Private Sub tsbProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbProperties.Click
        Dim oBase As frmCore
        oBase = TryCast(Me.ParentForm, frmCore)
        If oBase IsNot Nothing Then oBase.DisplayProperties(tsTools.PointToScreen(tsbProperties.Bounds.Location), tsbProperties.Bounds.Size, Me)
    End Sub

#End Region

#Region " Toolbar Code "
    ''' <summary>
    ''' Switching between Match Case and Ignore Case changes how the search compares, so the rows
    ''' are refiltered.
    ''' </summary>
    Private Sub bcbCase_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles bcbCase.CheckedChanged

        pgFirms.BeginUpdateFilterSort()

    End Sub

    ''' <summary>
    ''' Stretches every toolbar item to the strip's current height.
    ''' </summary>
    Private Sub tsTools_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsTools.SizeChanged
        Dim oItm As ToolStripItem

        For Each oItm In tsTools.Items
            If oItm.Height <> tsTools.Height Then
                oItm.Height = tsTools.Height
            End If
        Next

        Return
    End Sub

    ''' <summary>
    ''' Showing the search panel moves focus to the box, and hiding it returns focus to the grid.
    ''' Either way the grid refilters, because the search test in pgFirms_CustomFilterRow applies
    ''' only while this button is checked, even when text remains in the box.
    ''' </summary>
    Private Sub tsbSearch_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbSearch.CheckedChanged
        If tsbSearch.Checked Then
            pnlSearch.Visible = True
            txtSearch.Focus()
        Else
            pnlSearch.Visible = False
            pgFirms.Focus()
        End If

        pgFirms.BeginUpdateFilterSort()
    End Sub


#End Region

#Region " Menu Handlers "
    Private Sub ToolClick(ByVal sender As Object,
                          ByVal e As EventArgs)
        ''  This toolbar button gets reused for exporting to PDF or Excel and copying to the clipboard
        Try
            Dim oItem As APIPlus.ToolStripBetterMenuItem
            Dim strName As String

            ' Handles both the dropdown items and the split button face. A dropdown item copies
            ' its Name, tooltip and image onto the button, so the face then repeats the last
            ' chosen action; picking Save to Excel once makes later button clicks export to Excel.
            If Not TypeOf sender Is ToolStripSplitButton Then
                oItem = CType(sender, APIPlus.ToolStripBetterMenuItem)
                tssbTools.Tag = oItem.Name
                tssbTools.ToolTipText = oItem.ToolTipText
                tssbTools.AutoToolTip = True
                tssbTools.ImageResource = oItem.ImageResource
            End If

            strName = CType(tssbTools.Tag, String)

            ' The action comes from the button's Tag, which CreateToolList starts at "PDF".
            Select Case strName
                Case "PDF"
                    ' PDF and Excel need a selected tab, whose dropdown text (or "Search" for an
                    ' item named Search) is passed along; with no tab selected they do nothing.
                    Dim oItemSelected As DropDownItem = ddTabs.DropDownItem
                    If oItemSelected IsNot Nothing Then
                        Dim strReplaceIllegalChars As String = "Search"
                        If oItemSelected.Name <> "Search" Then
                            strReplaceIllegalChars = oItemSelected.TextDropdown
                        End If

                        GridToPDF(pgFirms, Me.ParentForm, strReplaceIllegalChars)
                    End If

                Case "Copy"
                    GridToClipboard()

                Case "Excel"
                    Dim oItemSelected As DropDownItem = ddTabs.DropDownItem
                    If oItemSelected IsNot Nothing Then
                        Dim strReplaceIllegalChars As String = "Search"
                        If oItemSelected.Name <> "Search" Then
                            strReplaceIllegalChars = oItemSelected.TextDropdown
                        End If

                        ' Excel export also passes the localized title "Firm Board".
                        OpenXMLUtil.GridToExcel(pgFirms, Me.ParentForm, ResourceManager.GetResourceString(Me.GetType(), "Firm Board"), strReplaceIllegalChars)
                    End If
            End Select

        Catch ErrObj As Exception
            TraceException(TraceLevel.Error, ErrObj)
        End Try
    End Sub

    Private Sub GridToClipboard()
        Try
            Dim oText As New System.Text.StringBuilder
            Dim oItemSelected As DropDownItem
            Dim strTmp As String
            Dim oRowList As List(Of StackedGrid.StackedGridViewRow)
            Dim strFirmViewName As String

            ' The first line names the board and the current view, and it is left out when no tab
            ' is selected.
            oItemSelected = ddTabs.DropDownItem
            If oItemSelected IsNot Nothing Then
                strFirmViewName = "Search"
                If oItemSelected.Name <> "Search" Then
                    strFirmViewName = oItemSelected.TextDropdown
                End If
                oText.AppendLine(ResourceManager.GetResourceString(Me.GetType(), "Account Board") & vbTab & ResourceManager.GetResourceString(Me.GetType(), "View", ResourceStringFormatType.Postfix) & " " & strFirmViewName)
            End If
            ' The header line lists the captions of the visible firm columns followed by the
            ' visible position columns, tab-separated, in the same order as the cells below.
            strTmp = ""
            For Each oColumn As StackedGrid.StackedGridColumn In pgFirms.GetColumns(GridLayoutIndex.Firm)
                If oColumn.Visible Then
                    If strTmp <> "" Then
                        strTmp = String.Format("{0}{1}{2}", strTmp, vbTab, oColumn.Caption)
                    Else
                        strTmp = oColumn.Caption
                    End If
                End If
            Next
            For Each oColumn As StackedGrid.StackedGridColumn In pgFirms.GetColumns(GridLayoutIndex.Positions)
                If oColumn.Visible Then
                    If strTmp <> "" Then
                        strTmp = String.Format("{0}{1}{2}", strTmp, vbTab, oColumn.Caption)
                    Else
                        strTmp = oColumn.Caption
                    End If
                End If
            Next
            oText.AppendLine(strTmp)

            'We will only copy selected rows in the grid (or the whole grid if nothing is selected).
            oRowList = pgFirms.GetSelectedRows()
            If oRowList.Count = 0 Then
                oRowList = pgFirms.GetDisplayedRows()
            End If

            If oRowList IsNot Nothing Then
                For Each oAcctRow As StackedGrid.StackedGridViewRow In oRowList
                    ' Hidden firm rows are skipped even when they are selected.
                    If oAcctRow.IsFiltered Then Continue For
                    Dim strHeader As String = ""
                    Dim strLine As String = ""
                    Dim strPosLine As String = ""

                    For Each oColumn As StackedGrid.StackedGridColumn In pgFirms.GetColumns(GridLayoutIndex.Firm)
                        ' A column is skipped when hidden, or when its DataIndex falls outside the
                        ' row's data array.
                        If Not oColumn.Visible OrElse CType(oAcctRow.RowData, Object()).GetLowerBound(0) > oColumn.DataIndex OrElse oColumn.DataIndex > CType(oAcctRow.RowData, Object()).GetUpperBound(0) Then Continue For
                        strLine &= strHeader & oAcctRow.GetFormattedCellText(oColumn)
                        ' strPosLine gathers one separator per firm cell except the first, and
                        ' strHeader ends as a tab; together they shift position cells past the
                        ' firm columns. With three firm cells the prefix is two tabs, the first
                        ' position cell adds a third, and it lands in the fourth column under the
                        ' first position caption.
                        strPosLine &= strHeader
                        strHeader = vbTab
                    Next

                    oText.AppendLine(strLine)

                    ' Position rows are copied only for expanded firms, and each starts again from
                    ' the same prefix and separator.
                    If oAcctRow.IsExpanded Then
                        Dim strPosPrefix As String = strPosLine
                        Dim strPosHeader As String = strHeader
                        For Each oPosRow As StackedGrid.StackedGridViewRow In oAcctRow.ChildRows
                            strPosLine = strPosPrefix
                            strHeader = strPosHeader
                            If Not oPosRow.IsFiltered Then
                                For Each oColumn As StackedGrid.StackedGridColumn In pgFirms.GetColumns(GridLayoutIndex.Positions)
                                    If Not oColumn.Visible OrElse CType(oPosRow.RowData, Object()).GetLowerBound(0) > oColumn.DataIndex OrElse oColumn.DataIndex > CType(oPosRow.RowData, Object()).GetUpperBound(0) Then Continue For
                                    strPosLine &= strHeader & oPosRow.GetFormattedCellText(oColumn)
                                    strHeader = vbTab
                                Next
                            End If
                            oText.AppendLine(strPosLine)
                        Next
                    End If
                Next
            End If

            ' The True argument keeps the text on the clipboard after the application exits.
            Clipboard.SetDataObject(oText.ToString, True)
        Catch ErrObj As Exception
            TraceException(TraceLevel.Error, ErrObj)
        End Try

    End Sub
#End Region

#Region "Initialize Screen Text"

    Protected Sub InitializeScreenText()

        '****************************************************************
        'Purpose: Initializes the spoken and displayed text for the screen.
        '****************************************************************
        ddcbFirms.UncheckItemText = ResourceManager.GetResourceString(Me.GetType(), "All", ResourceStringFormatType.BasicString)
        ' Label and tooltip texts come from the localized resources. Match Case and Ignore Case
        ' are the two states of bcbCase, which the search filter reads through Checked.
        bldlFirm.Text = ResourceManager.GetResourceString(Me.GetType(), "     Firm") & ":"
        bcbCase.Text = ResourceManager.GetResourceString(Me.GetType(), "Ignore Case")
        bcbCase.TextChecked = ResourceManager.GetResourceString(Me.GetType(), "Match Case")
        lblSearch.Text = ResourceManager.GetResourceString(Me.GetType(), "Enter the firm name") & ":"

        ttTips.SetToolTip(ddcbFirms, ResourceManager.GetResourceString(Me.GetType(), "All Firms vs. My Current Firm"))
        ttTips.SetToolTip(bcbCase, ResourceManager.GetResourceString(Me.GetType(), "Ignore Case"))
        ttTips.SetToolTip(txtSearch, ResourceManager.GetResourceString(Me.GetType(), "Value To Be Searched On"))
    End Sub

#End Region

#Region "Clear Selection Methods"

    Public Sub ClearSelection()

        Try
            If Not pgFirms Is Nothing Then
                ' Dropping moSelectedFirm before the refresh removes the gray firm highlight along
                ' with the grid's own selection and focus.
                moSelectedFirm = Nothing
                pgFirms.ClearSelection()
                pgFirms.ClearFocus()
                pgFirms.Refresh()
            End If
        Catch Err As Exception
            TraceException(TraceLevel.Error, Err)
        End Try

    End Sub

#End Region


#Region "Apply Parameters"

#Region "StackedPerfGridColumVisibilityParameter"


    ''' <summary>
    ''' Adapts one grid column's Visible flag to the IParameter shape used by the configuration
    ''' form, with one instance per column offered by GetColumnExConfig.
    ''' </summary>
    Private Class StackedPerfGridColumVisibilityParameter
        Implements IParameter

#Region "Members"

        Private moColumn As StackedPerfGridColumn
        Private ReadOnly msID As String

#End Region

#Region "Constructor"
        ''' <summary>
        ''' Creates a new StackedPerfGridColumVisibilityParameter
        ''' </summary>
        Public Sub New(piLevel As Integer, poCol As StackedPerfGridColumn)
            ' The Id joins level and column name; for a column named PositionPL on level 1 it is
            ' "1|PositionPL", so the same name on two levels stays distinct.
            msID = String.Format("{0}|{1}", piLevel, poCol.Name)
            moColumn = poCol
        End Sub

#End Region

#Region "IParameter Implementation"
        ''' <summary>
        ''' Id for the parameter that uniquely identifies it
        ''' </summary>
        Public ReadOnly Property Id As String Implements IParameter.Id
            Get
                Return msID
            End Get
        End Property

        ''' <summary>
        ''' Type of value expected by the IParameter
        ''' </summary>
        Public ReadOnly Property ParameterType As Type Implements IParameter.ParameterType
            Get
                Return GetType(Boolean)
            End Get
        End Property

        ''' <summary>
        ''' Getter for the wrapped value expected by the IParameter
        ''' </summary>
        Public Function GetValue() As Object Implements IParameter.GetValue
            ' Reports the column's current visibility as a Boolean, matching ParameterType.
            Return moColumn.Visible
        End Function

        ''' <summary>
        ''' Setter for the wrapped value expected by the IParameter
        ''' </summary>
        Public Function SetValue(value As Object) As Boolean Implements IParameter.SetValue
            ' Any visibility change, on or off, first moves the column to the last display
            ' position. The value must be a Boolean or DirectCast throws, and success is always
            ' reported.
            moColumn.DisplayIndex = Integer.MaxValue 'Move the column to the last index by default
            moColumn.Visible = DirectCast(value, Boolean)
            Return True
        End Function

        ''' <summary>
        ''' Returns the default value for the parameter or null if not available.
        ''' </summary>
        Public Function GetDefaultValue() As Object Implements IParameter.GetDefaultValue
            ' No default is offered for column visibility.
            Return Nothing
        End Function

#End Region

    End Class

#End Region

    ''' <summary>
    ''' Raised by RaiseConfigChanged with empty arguments.
    ''' </summary>
    Public Event ConfigurationChanged As EventHandler(Of ConfigChangedEventArgs) Implements IConfigHost.ConfigurationChanged

    Public Function GetConfigurationParameters() As IEnumerable(Of ConfigParameter) Implements IConfigHost.GetConfigurationParameters
        ' The builder is filled with the display config, then with one visibility parameter per
        ' non-hidden column, and is itself returned as the parameter list. If a step throws, the
        ' error is traced and the builder is returned with whatever was added.
        Dim configBuilder As New ConfigBuilder(Me, ConfigContext)
        Try
            For Each configurable As IConfigurable In GetConfigurables()
                configBuilder.AddComponent(configurable)
            Next
            configBuilder.AddParams(GetExConfig)
        Catch ex As Exception
            Tracing.ErrorTrace("PropertyConfigHost::GetConfigurationParameters(), Error: {0}", New Object() {ex})
        End Try
        Return configBuilder
    End Function

    ''' <summary>
    ''' moContext is built on the first access from this instance, and every later access from
    ''' this instance reuses it.
    ''' </summary>
    Private moContext As Configuration.ConfigContext
    Public ReadOnly Property ConfigContext As Configuration.ConfigContext Implements Configuration.IConfigHost.ConfigContext
        Get
            ' Registers named editors: order tags, WAV file picking under Audio_Path, two zero-off
            ' numeric editors, and a popup editor for StyleTitlebar values drawn by
            ' Theme.CustomRenderStyleProperty.
            If moContext Is Nothing Then
                moContext = New Configuration.ConfigContext
                moContext.RegisterEditor("OrderTagEditor", Function() New StringListEditor("Add Order Tags..."))
                moContext.RegisterEditor("SoundFileOpen", _
                                         Function() New Editors.FileOpenEditor("Wav (*.Wav)|*.Wav", "Wav", Audio_Path), _
                                         Function(oVal) oVal.ToString())
                moContext.RegisterEditor("Numeric2DecimalsZeroOff",
                                         Function() New Editors.NumericSpinEditor(),
                                         Function(oVal)
                                             ' Labels a decimal: 0 shows "Click to edit..." and
                                             ' 1234.5 shows "1,234.50". A value that is not a
                                             ' Decimal makes DirectCast throw, which is traced and
                                             ' leaves the default label.
                                             Dim LabelText As String = "Click to edit..."
                                             Try
                                                 Dim dblVal As Decimal = DirectCast(oVal, Decimal)
                                                 If Not dblVal = 0 Then
                                                     LabelText = dblVal.ToString("#,###,###,##0.00")
                                                 End If
                                             Catch ex As Exception
                                                 TraceException(TraceLevel.Error, ex)
                                             End Try
                                             Return LabelText
                                         End Function)
                moContext.RegisterEditor("NumericIntegerZeroOff",
                                         Function() New Editors.NumericSpinEditor(),
                                         Function(oVal)
                                             ' Same rule for integers: 0 keeps the prompt and 1500
                                             ' shows "1,500".
                                             Dim LabelText As String = "Click to edit..."
                                             Try
                                                 Dim iVal As Integer = DirectCast(oVal, Integer)
                                                 If Not iVal = 0 Then
                                                     LabelText = iVal.ToString("#,###,###,##0")
                                                 End If
                                             Catch ex As Exception
                                                 TraceException(TraceLevel.Error, ex)
                                             End Try
                                             Return LabelText
                                         End Function)
                ' The popup editor is given this host and the same context being built here.
                moContext.RegisterEditor(GetType(APIPlus.StyleTitlebar), _
                                         Function() New T4Grid.Configuration.GridEditors.ConfigurablePopupEditor(Me, moContext), _
                                         AddressOf Theme.CustomRenderStyleProperty)
            End If
            Return moContext
        End Get
    End Property

    Public Sub RaiseConfigChanged() Implements Configuration.IConfigHost.RaiseConfigChanged
        ' Listeners receive this control as sender and empty arguments.
        RaiseEvent ConfigurationChanged(Me, ConfigChangedEventArgs.Empty)
    End Sub

    Public Sub PostConfig(e As T4Grid.Configuration.PostConfigArgs) Implements T4Grid.Configuration.IConfigHost.PostConfig
        Try
            ' Column-visibility parameters are passed on flagged as grid column changes, and every
            ' other parameter goes with False. Both reach ConfigChanged, which reapplies the font
            ' and, for SharedLayout, the view.
            If TypeOf e.Parameter.Parameter Is StackedPerfGridColumVisibilityParameter Then
                ConfigChanged(e, True)
            Else
                ConfigChanged(e, False)
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("ctrlCoreBase.PostConfig(), Error: {0}", New Object() {ex})
        End Try
    End Sub


#End Region

End Class


End Namespace
