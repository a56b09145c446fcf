Imports System.Xml

''' <summary>
''' The main window: a menu of every window kind the front-end opens, the user settings (save,
''' load), properties, account groups, the Window Manager, support, print screen and exit, and the
''' status bar with the notifications. Closing it ends the program; the workspace is kept first.
''' </summary>
Partial Public Class frmMain
    Inherits frmCore

    Private ReadOnly mnuMain As New MenuStrip
    Private ReadOnly mnuFile As New ToolStripMenuItem
    Private ReadOnly mnuWindows As New ToolStripMenuItem
    Private ReadOnly mnuTools As New ToolStripMenuItem
    Private ReadOnly mctlStatusBar As ctlStatusBar
    ''' <summary>
    ''' Starts False, and New also sets EnableTools False, so the menus stay off until something
    ''' turns them on.
    ''' </summary>
    Private mblnEnableTools As Boolean = False

    Public Sub New()
        ' The main window is no window kind itself: it passes Undefined and a blank icon to the
        ' base.
        MyBase.New(New WindowStartupParams(T4ClientWindow.Undefined), T4ClientWindow.Undefined, IcoResource.Blank)

        SuspendLayout()
        ' Falls back to "T4" when there is no core or no host.
        Text = If(GlobalCore IsNot Nothing AndAlso GlobalCore.Host IsNot Nothing, GlobalCore.Host.Settings.BrandName, "T4")
        Name = "frmMain"
        ClientSize = New Size(760, 90)
        DefaultSize = New Size(776, 150)

        mnuFile.Text = GetResourceString(Me.GetType, "&File")
        ' Actions run inside AddItem's handler, so an exception from saving or loading is traced
        ' instead of reaching the message loop.
        AddItem(mnuFile, "&Save Settings...", Sub() GlobalCore.SaveUserSettings(Me))
        AddItem(mnuFile, "&Load Settings...", Sub() GlobalCore.LoadUserSettings(Me))
        mnuFile.DropDownItems.Add(New ToolStripSeparator)
        AddItem(mnuFile, "&Properties...", Sub() GlobalCore.Forms.DisplayMainProperties())
        AddItem(mnuFile, "&Account Groups...", AddressOf ShowAccountGroups)
        AddItem(mnuFile, "Print Sc&reen", AddressOf PrintScreen)
        mnuFile.DropDownItems.Add(New ToolStripSeparator)
        ' Close goes through OnFormClosing, where a cancel keeps the program running.
        AddItem(mnuFile, "E&xit", Sub() Close())

        mnuWindows.Text = GetResourceString(Me.GetType, "&Windows")
        ' The Windows menu in this order; WindowManagement and Support are not listed here but
        ' under Tools.
        For Each leWindow As T4ClientWindow In New T4ClientWindow() {
                T4ClientWindow.Contract, T4ClientWindow.ContractMatrix, T4ClientWindow.QuoteBoard, T4ClientWindow.Chart,
                T4ClientWindow.MarketProfile, T4ClientWindow.MarketHistory, T4ClientWindow.OrderBook, T4ClientWindow.FillBook,
                T4ClientWindow.AccountBoard, T4ClientWindow.FirmBoard, T4ClientWindow.AccountContract, T4ClientWindow.AccountActivity,
                T4ClientWindow.AccountReport, T4ClientWindow.News, T4ClientWindow.NewsIndicatorCalendar, T4ClientWindow.OptionBoard,
                T4ClientWindow.AdvOptionBoard, T4ClientWindow.OptionHistory, T4ClientWindow.OptionsSheet, T4ClientWindow.OptionStrategySolver,
                T4ClientWindow.OptionStrategySolver2, T4ClientWindow.OptionSavedStrategy, T4ClientWindow.PortfolioAnalyzer,
                T4ClientWindow.ModelManagement, T4ClientWindow.FastBoard, T4ClientWindow.SpreadMatrix, T4ClientWindow.ForwardCurves,
                T4ClientWindow.SpreaderManager, T4ClientWindow.AlertManager}
            ' Each lambda captures its own leWindow, as a VB For Each variable is fresh on each
            ' pass, so every item opens its own kind.
            Dim loItem As ToolStripMenuItem = AddItem(mnuWindows, GetEnumDescription(leWindow.ToString), Sub() OpenWindow(leWindow))
            ' Named "mnu" plus the enum name, e.g. mnuChart.
            loItem.Name = "mnu" & leWindow.ToString
            ' The core adds its own setup to the Chart and Market Profile items only when a host
            ' exists.
            If GlobalCore IsNot Nothing AndAlso GlobalCore.Host IsNot Nothing Then
                Select Case leWindow
                    Case T4ClientWindow.Chart : GlobalCore.SetupChartMenuitem(loItem)
                    Case T4ClientWindow.MarketProfile : GlobalCore.SetupMarketProfileMenuitem(loItem, "Market Profile")
                End Select
            End If
        Next

        mnuTools.Text = GetResourceString(Me.GetType, "&Tools")
        ' AddItem returns the item, so the Window Manager entry gets the same "mnu" plus kind
        ' naming as the Windows items.
        AddItem(mnuTools, "Window &Manager", Sub() OpenWindow(T4ClientWindow.WindowManagement)).Name = "mnuWindowManagement"
        AddItem(mnuTools, "&Support", Sub() OpenWindow(T4ClientWindow.Support))
        AddItem(mnuTools, "&Help", Sub() GlobalCore.ShowHelp())

        mnuMain.Items.AddRange(New ToolStripItem() {mnuFile, mnuWindows, mnuTools})
        mnuMain.Dock = DockStyle.Top
        ' Runs the setter now, disabling the Windows and Tools menus and every File item except
        ' Exit.
        EnableTools = False

        mctlStatusBar = New ctlStatusBar With {.Dock = DockStyle.Fill}
        Controls.Add(mctlStatusBar)
        ' Docking goes in reverse order of adding, so the menu added last takes the top strip
        ' first and the status bar fills what remains.
        Controls.Add(mnuMain)
        ' Makes this strip the form's main menu for keyboard access.
        MainMenuStrip = mnuMain
        ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Localizes the text, wraps the action so exceptions are traced and swallowed, and returns the
    ''' item so callers can name or set it up.
    ''' </summary>
    Private Function AddItem(ByVal poParent As ToolStripMenuItem, ByVal psText As String, ByVal poAction As Action) As ToolStripMenuItem
        Dim loItem As New ToolStripMenuItem(GetResourceString(Me.GetType, psText))
        AddHandler loItem.Click, Sub(sender As Object, e As EventArgs)
                                     Try
                                         poAction()
                                     Catch ex As Exception
                                         TraceException(TraceLevel.Error, ex)
                                     End Try
                                 End Sub
        poParent.DropDownItems.Add(loItem)
        Return loItem
    End Function

    ''' <summary>The menus work once the workspace is loaded.</summary>
    Public Property EnableTools As Boolean
        Get
            Return mblnEnableTools
        End Get
        Set(value As Boolean)
            mblnEnableTools = value
            mnuWindows.Enabled = value
            mnuTools.Enabled = value
            For Each loItem As ToolStripItem In mnuFile.DropDownItems
                ' Matched by text: the Exit item, "E&xit", stays enabled so the program can always
                ' be closed; separators have no text, so they are switched too.
                If Not loItem.Text.Contains("xit") Then loItem.Enabled = value
            Next
        End Set
    End Property

    ''' <summary>Position, size and state of the main window from the workspace's Main element.</summary>
    Public Sub LoadNewSettings(ByVal poNode As XmlNode)
        LoadSettings(poNode)
    End Sub

    ''' <summary>The DDE server (frmMain.DDE.vb, built with DDE.vb).</summary>
    Partial Private Sub StartDDE()
    End Sub

    Partial Private Sub StopDDE()
    End Sub

    ''' <summary>Opens a new window of the kind, asking for the contract where the kind needs one.</summary>
    Public Sub OpenWindow(ByVal peWindow As T4ClientWindow)
        Dim loContract As APIPlus.Contract
        ' E.g. for Chart the title is the localized "New {0} Window" with the kind's description
        ' put in.
        Dim lsTitle As String = String.Format(GetResourceString(Me.GetType, "New {0} Window"), GetEnumDescription(peWindow.ToString))
        Dim lsPrompt As String = GetResourceString(Me.GetType, "Please select the contract", ResourceStringFormatType.ucfirst)
        ' Base contract types for the option pickers: OptionBoard adds Combo, AdvOptionBoard uses
        ' them as they are, and the contract kinds below pass Nothing instead.
        Dim loOptionTypes As New List(Of ContractType) From {ContractType.Native, ContractType.MidCurve, ContractType.Option}
        ' Three groups: kinds opened for one picked contract, option kinds with their own picker
        ' rules, and kinds opened with no contract.
        Select Case peWindow
            Case T4ClientWindow.Contract, T4ClientWindow.Chart, T4ClientWindow.MarketProfile, T4ClientWindow.MarketHistory,
                 T4ClientWindow.SpreadMatrix, T4ClientWindow.ForwardCurves, T4ClientWindow.AccountContract, T4ClientWindow.ContractMatrix,
                 T4ClientWindow.OptionHistory, T4ClientWindow.FastBoard, T4ClientWindow.ModelManagement
                ' One picker serves every kind in this group; cancelling it (Nothing) opens no
                ' window.
                loContract = GlobalCore.Host.MarketData.ContractPicker(lsTitle, lsPrompt, Nothing, Nothing, Nothing)
                If loContract Is Nothing Then Exit Sub
                Select Case peWindow
                    Case T4ClientWindow.Contract : GlobalCore.NewContractWindow(Nothing, loContract, "", "", Nothing, "")
                    Case T4ClientWindow.Chart : GlobalCore.NewChartWindow(Nothing, loContract, "")
                    Case T4ClientWindow.MarketProfile : GlobalCore.NewMarketProfileWindow(Nothing, loContract, "")
                    Case T4ClientWindow.MarketHistory : GlobalCore.NewMarketHistoryWindow(Nothing, loContract, "")
                    Case T4ClientWindow.SpreadMatrix : GlobalCore.NewSpreadMatrixWindow(Nothing, loContract, "")
                    Case T4ClientWindow.ForwardCurves : GlobalCore.NewForwardCurvesWindow(Nothing, loContract, "")
                    ' Opens for the core's current account.
                    Case T4ClientWindow.AccountContract : GlobalCore.NewAccountContractWindow(Nothing, loContract, GlobalCore.Account)
                    Case T4ClientWindow.OptionHistory : GlobalCore.NewOptionHistoryWindow(Nothing, loContract, "")
                    Case T4ClientWindow.FastBoard : GlobalCore.NewFastBoardWindow(Nothing, loContract)
                    ' ModelManagement opens the model builder for the picked contract.
                    Case T4ClientWindow.ModelManagement : GlobalCore.NewModelBuilder(loContract, Nothing, ProfileUseType.ModelBuilder)
                    Case T4ClientWindow.ContractMatrix
                        GlobalCore.Forms.NewWindow(New WindowStartupParams(T4ClientWindow.ContractMatrix, loContract, Nothing))
                End Select
            Case T4ClientWindow.OptionBoard
                loOptionTypes.Add(ContractType.Combo)
                loContract = GlobalCore.Host.MarketData.ContractPicker(lsTitle, lsPrompt, Nothing, loOptionTypes, Nothing)
                If loContract IsNot Nothing Then GlobalCore.NewOptionBoardWindow(Nothing, loContract)
            Case T4ClientWindow.AdvOptionBoard
                loContract = GlobalCore.Host.MarketData.ContractPicker(lsTitle, lsPrompt, Nothing, loOptionTypes, Nothing)
                If loContract IsNot Nothing Then GlobalCore.NewAdvancedOptionBoardWindow(Nothing, loContract, "", "")
            Case T4ClientWindow.OptionsSheet
                Dim loList As List(Of APIPlus.ContractExpiry) = Nothing
                ' Opens only if the picker returns True with at least one expiry.
                If GlobalCore.Host.MarketData.ContractExpiryPicker(loList, lsTitle, GetResourceString(Me.GetType, "Please select the contract expiry months", ResourceStringFormatType.ucfirst), Nothing, Nothing) AndAlso loList IsNot Nothing AndAlso loList.Count > 0 Then
                    GlobalCore.NewOptionSheetWindow(Nothing, loList)
                End If
            Case T4ClientWindow.QuoteBoard : GlobalCore.NewQuoteBoardWindow(Nothing)
            Case T4ClientWindow.OrderBook : GlobalCore.NewOrderbookWindow(Nothing, "", OrderBook.OrderBookGrid.OrderViewType.Undefined)
            Case T4ClientWindow.FillBook : GlobalCore.NewFillbookWindow(Nothing, "")
            Case T4ClientWindow.AccountBoard : GlobalCore.NewAccountBoardWindow(Nothing, AccountBoard.Definitions.AccountViewType.Undefined)
            Case T4ClientWindow.FirmBoard : GlobalCore.NewFirmBoardWindow(Nothing, Definitions.FirmViewType.Undefined)
            ' Opens on the current account, showing all activity.
            Case T4ClientWindow.AccountActivity : GlobalCore.NewAccountActivityWindow(Nothing, GlobalCore.Account, AccountActivity.AccountActivityGrid.ActivityViewType.All)
            Case T4ClientWindow.AccountReport : GlobalCore.NewAccountReport(Nothing, GlobalCore.Account)
            Case T4ClientWindow.News : GlobalCore.NewNewsWindow(Nothing)
            Case T4ClientWindow.NewsIndicatorCalendar : GlobalCore.NewNewsIndicatorCalendarWindow(Nothing)
            ' The solver is shown through the core rather than created as a new window here.
            Case T4ClientWindow.OptionStrategySolver : GlobalCore.OptionStrategySolverShow(True)
            Case T4ClientWindow.OptionStrategySolver2 : GlobalCore.NewOptionStrategySolver2(Nothing)
            Case T4ClientWindow.OptionSavedStrategy : GlobalCore.NewOptionSavedStrategyWindow(Nothing)
            Case T4ClientWindow.PortfolioAnalyzer : GlobalCore.NewPortfolioAnalyzerWindow(Nothing, GlobalCore.Account)
            Case T4ClientWindow.AlertManager : GlobalCore.NewAlertManagerWindow(Nothing)
            ' These three open by kind alone through Forms.NewWindow; a kind with no case here,
            ' such as Undefined, opens nothing.
            Case T4ClientWindow.WindowManagement, T4ClientWindow.Support, T4ClientWindow.SpreaderManager
                GlobalCore.Forms.NewWindow(New WindowStartupParams(peWindow), True)
        End Select
    End Sub

    Private Sub ShowAccountGroups()
        Dim lfrm As New frmAccountGroupSetup2
        lfrm.Display()
    End Sub

    ''' <summary>Copies the whole screen to the clipboard.</summary>
    Private Sub PrintScreen()
        ' VirtualScreen spans all monitors, so a multi-monitor desktop is copied whole.
        HotKeyController.CopyScreenToClipboard(SystemInformation.VirtualScreen)
    End Sub

    ''' <summary>
    ''' The windows are owned by the main window already (frmCore.Show); owning them again here would
    ''' hide them under Mono.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' The saved theme was loaded before this window and its status bar existed.
        Theme.Instance.RaiseThemeChanged()
        ' DDE starts only when a core exists, after the base load.
        If GlobalCore IsNot Nothing Then StartDDE()
    End Sub


    ''' <summary>The workspace is kept while every window is still open.</summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        ' A cancel from the base leaves DDE running and the core untouched.
        If e.Cancel Then Exit Sub
        ' DDE stops before the core begins closing.
        StopDDE()
        If GlobalCore IsNot Nothing Then GlobalCore.BeginClosing()
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' Only the form registered as Forms.MainForm passes its minimize and restore on.
        If GlobalCore Is Nothing OrElse GlobalCore.Forms.MainForm IsNot Me Then Exit Sub
        ' Minimized tells Forms the owner is minimized; Normal and Maximized both count as
        ' restored.
        If WindowState = FormWindowState.Minimized Then
            GlobalCore.Forms.OwnerMinimized()
        Else
            GlobalCore.Forms.OwnerRestored()
        End If
    End Sub

    ''' <summary>The server ended the session: say why and close the program.</summary>
    Protected Overrides Sub OnCoreForceQuit(psText As String)
        ' An empty text closes without a message.
        If psText <> "" Then MsgBox(psText, MsgBoxStyle.Exclamation, Text)
        ' Close runs OnFormClosing, which stops DDE and begins closing the core unless cancelled.
        Close()
    End Sub
End Class
