Imports System.Windows.Forms
Imports DALLEDEX.T4Screen2
Imports Xunit

''' <summary>
''' 019 (the front-end): its start (login, main window, the workspace kept on exit and restored at the
''' next start), the "New window" button the grids and windows use to open other windows, hot keys.
''' </summary>
Public Class FrontEndTests

    ''' <summary>
    ''' The start as Client.Main runs it: a wrong password is refused with the server's answer, the right one
    ''' logs in; the workspace opens the main window, whose Tools menu opens the Window Manager; closing the
    ''' main window keeps the workspace, and the next start brings the Window Manager back, and the theme
    ''' chosen, on the main window as well.
    ''' </summary>
    <Fact>
    Public Sub Start_RefusesAWrongPassword_LogsIn_AndTheNextStartRestoresTheWorkspaceKeptOnExit()
        ' A start of its own: no other session's windows.
        FrontEndSession.Shutdown()
        Dim loMessages As New List(Of String)
        Dim loCore As Core = FrontEndSession.Login("trader", {"wrong", "trade123"}, loMessages)
        Assert.NotNull(loCore)
        Assert.Contains(loMessages, Function(m) m.Contains("BadLogin"))
        FrontEndSession.OnUi(Sub() loCore.LoadUserSettings(UserSettingsType.Undefined, "", Nothing))
        Dim loMain As Form = loCore.Forms.MainForm
        Assert.NotNull(loMain)
        ' A workspace kept by an earlier run may hold a Window Manager already.
        FrontEndSession.OnUi(Sub() FrontEndSession.OpenForms("frmWindowManagement").ForEach(Sub(f) f.Close()))
        Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OpenForms("frmWindowManagement").Count = 0))

        FrontEndSession.OnUi(Sub()
                                 loMain.Show()
                                 Dim loTools = loMain.MainMenuStrip.Items.OfType(Of ToolStripMenuItem).First(Function(i) i.Text.Contains("Tools"))
                                 loTools.DropDownItems("mnuWindowManagement").PerformClick()
                             End Sub)
        Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OpenForms("frmWindowManagement").Count = 1), "no Window Manager")

        ' The Dark theme (Properties > Display Themes' Apply), kept with the workspace.
        Dim loThemes As Type = GetType(Core).Assembly.GetType("DALLEDEX.T4Screen2.Settings.SharedSettingsHost")
        Dim SetTheme = Sub(psTheme As String) FrontEndSession.OnUi(Sub() loThemes.GetMethod("SetTheme").Invoke(loThemes.GetField("Instance").GetValue(Nothing), {psTheme}))
        SetTheme("Dark")
        ' Closing the main window, then what Client.Main does when its loop ends.
        FrontEndSession.OnUi(Sub() loMain.Close())
        FrontEndSession.OnUi(Sub() loCore.SaveAutoSharedUserSettings())
        FrontEndSession.Close(loCore)
        Assert.Empty(FrontEndSession.OpenForms("frmWindowManagement"))

        Dim loNext As Core = FrontEndSession.Login("trader", {"trade123"}, Nothing)
        Try
            FrontEndSession.OnUi(Sub() loNext.LoadUserSettings(UserSettingsType.Undefined, "", Nothing))
            Assert.NotNull(loNext.Forms.MainForm)
            ' Application.Run shows the main window.
            FrontEndSession.OnUi(Sub() loNext.Forms.MainForm.Show())
            Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OpenForms("frmWindowManagement").Any(Function(f) f.Visible)), "the Window Manager was not restored: " & FrontEndSession.OnUi(Function() String.Join(";", FrontEndSession.OpenForms("frmWindowManagement").Select(Function(f) f.Visible & " " & f.WindowState.ToString & " " & f.Bounds.ToString & " owner " & (f.Owner IsNot Nothing) & " created " & f.IsHandleCreated))))
            ' The main window, made after the theme loaded, wears it too (its status bar fills it).
            Assert.Equal("Dark", DALLEDEX.APIPlus.Theme.Instance.Config.ThemeName)
            Dim loBar As Control = CType(FrontEndSession.Member(loNext.Forms.MainForm, "mctlStatusBar"), Control)
            Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OnUi(Function() loBar.BackColor) = DALLEDEX.APIPlus.Theme.Instance.Styles.FormDisplay.BackColor), "status bar " & loBar.BackColor.ToString())
        Finally
            SetTheme("")
            FrontEndSession.OnUi(Sub() loNext.SaveAutoSharedUserSettings())
            FrontEndSession.Close(loNext)
        End Try
    End Sub

    ''' <summary>
    ''' A start whose saved workspace holds the order ticket's settings (an exit after a Revise keeps them) loads
    ''' them into the ticket and ends with the main window's menus enabled.
    ''' </summary>
    <Fact>
    Public Sub Start_AWorkspaceHoldingTheOrderTicketsSettingsEndsWithTheMenusEnabled()
        FrontEndSession.Shutdown()
        Dim loCore As Core = FrontEndSession.Login("trader", {"trade123"}, Nothing)
        Dim lsFile As String = IO.Path.Combine(loCore.Host.GetDataPath().Replace("\"c, "/"c), "UserSettings", "trader_" & Core.cstrUSERSETTINGS & ".xml")
        Dim lsKept As String = If(IO.File.Exists(lsFile), IO.File.ReadAllText(lsFile), Nothing)
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(lsFile))
            IO.File.WriteAllText(lsFile, String.Format("<{0}><{1} W=""700"" H=""210"" /></{0}>", Core.cstrUSERSETTINGS, Core.cstrORDERTICKET))
            FrontEndSession.OnUi(Sub() loCore.LoadUserSettings(UserSettingsType.Undefined, "", Nothing))
            Assert.True(FrontEndSession.OnUi(Function() loCore.Forms.MainForm.EnableTools), "the menus stay greyed")
            Assert.Equal(1, loCore.OrderTicketControler.Count)
        Finally
            If lsKept Is Nothing Then IO.File.Delete(lsFile) Else IO.File.WriteAllText(lsFile, lsKept)
            FrontEndSession.Close(loCore)
        End Try
    End Sub

    ''' <summary>
    ''' Properties' "Connection Logs (restart required)": the next start with it on writes its connection's log in
    ''' the data path's Trace folder (the login with its password hidden, the account snapshot); a start with it
    ''' off writes none.
    ''' </summary>
    <Fact>
    Public Sub ConnectionLogs_AStartWithTheSwitchOnLogsItsConnectionInTheDataPathsTrace_AndWithItOffNone()
        Dim SetSwitch = Sub(pbOn As Boolean) FrontEndSession.OnUi(Sub() Client.GlobalCore.Settings.GlobalSettings.ConnectionLogsEnabled = pbOn)
        ' The log file of the Core's connection, by the connection's session id in its name.
        Dim LogFiles = Function(poCore As Core) As String()
                           Dim loConnection As Object = FrontEndSession.Member(FrontEndSession.Member(poCore.Host, "moConMain"), "moConnection")
                           Dim lsTrace As String = IO.Path.Combine(poCore.Host.GetDataPath().Replace("\"c, "/"c), "Trace")
                           Return If(IO.Directory.Exists(lsTrace), IO.Directory.GetFiles(lsTrace, "*" & CStr(FrontEndSession.Member(loConnection, "SessionID")) & ".T4ConnectionLog*"), New String() {})
                       End Function
        ' Switched on in the session's Core; read at the next start (a start of its own).
        Dim loCore As Core = FrontEndSession.Core
        SetSwitch(True)
        FrontEndSession.Shutdown()
        ' (each start gets the front-end's DataPath, under which the connection log goes: FrontEndSession.Login)
        loCore = FrontEndSession.Login("trader", {"trade123"}, Nothing)
        Try
            Dim loRecords As List(Of DALLEDEX.Connections.ConnectionLogRecord) = Nothing
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    Dim lsFiles() As String = LogFiles(loCore)
                                                    If lsFiles.Length <> 1 Then Return False
                                                    loRecords = DALLEDEX.Connections.ConnectionLogRecord.ReadFile(lsFiles(0))
                                                    Return loRecords.Any(Function(r) r.MessageType = DALLEDEX.Messages.MessageType.AccountSnapshot)
                                                End Function), "no connection log with the account snapshot")
            Dim loLogin As DALLEDEX.Messages.Message = loRecords.First(Function(r) r.MessageType = DALLEDEX.Messages.MessageType.Login).GetMessage()
            Assert.Contains("Password=""***""", loLogin.ToXML())
        Finally
            SetSwitch(False)
            FrontEndSession.Close(loCore)
        End Try

        loCore = FrontEndSession.Login("trader", {"trade123"}, Nothing)
        Try
            Assert.True(FrontEndSession.WaitFor(Function() loCore.Host.AccountData.Accounts.Count > 0))
            Assert.Empty(LogFiles(loCore))
        Finally
            FrontEndSession.Close(loCore)
        End Try
    End Sub

    ''' <summary>
    ''' File > Print Screen leaves the screen's picture on the clipboard, and Print Screen in a window that window's:
    ''' asked for the clipboard's image, the X server gets it from the front-end as another program's paste does
    ''' (Mono reads the picture only then; a disposed one failed there and ended the front-end).
    ''' </summary>
    <Fact>
    Public Sub PrintScreen_LeavesThePictureOnTheClipboardForAPaste()
        Dim loMain As Form = FrontEndSession.Core.Forms.MainForm
        FrontEndSession.OnUi(Sub()
                                 Clipboard.Clear()
                                 CType(loMain.MainMenuStrip.Items(0), ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem).
                                     First(Function(i) i.Text.Replace("&", "") = "Print Screen").PerformClick()
                             End Sub)
        Assert.True(FrontEndSession.OnUi(Function() Clipboard.ContainsImage()))

        FrontEndSession.OnUi(Sub()
                                 Clipboard.Clear()
                                 Using loForm As New Form
                                     Assert.True(New HotKeyController(loForm).ProcessCmdKey(Keys.PrintScreen))
                                 End Using
                             End Sub)
        Assert.True(FrontEndSession.OnUi(Function() Clipboard.ContainsImage()))
    End Sub

    ''' <summary>Every window the main window opens is saved under an element the restore reads back.</summary>
    <Fact>
    Public Sub Workspace_EveryWindowKindIsSavedUnderAnElementTheRestoreReads()
        ' The element names ProcessUserSettings restores (Core.vb's Select Case).
        Dim loRestored As New HashSet(Of String) From {
            Core.cstrCONTRACT, Core.cstrORDERBOOK, Core.cstrALERTMANAGER, Core.cstrFILLBOOK, Core.cstrACCOUNTBOARD2,
            Core.cstrFIRMBOARD2, Core.cstrMARKETHISTORY, Core.cstrOPTIONHISTORY, Core.cstrQUOTEBOARD, Core.cstrOPTIONBOARD,
            Core.cstrOPTIONBOARDCALLPUT, Core.cstrOPTIONSHEET, Core.cstrOPTIONSTRATEGYSOLVER, Core.cstrOPTIONSAVEDSTRATEGY,
            Core.cstrOPTIONSTRATEGYSOLVER2, Core.cstrACCOUNTCONTRACT, Core.cstrACCOUNTACTIVITY, Core.cstrCHART,
            Core.cstrMARKETPROFILE, Core.cstrNews, Core.cstrNewsIndicatorCalendar, Core.cstrWindowManagement,
            Core.cstrSPREADERMANAGER, Core.cstrSPREADMATRIX, Core.cstrFORWARDCURVES, Core.cstrACCOUNTREPORT,
            Core.cstrOPTIONSANALYZER, Core.cstrFASTBOARD, Core.cstrMODELBUILDER}
        For Each leWindow As T4ClientWindow In New T4ClientWindow() {
                T4ClientWindow.Contract, T4ClientWindow.Chart, T4ClientWindow.AccountBoard, T4ClientWindow.QuoteBoard,
                T4ClientWindow.OrderBook, T4ClientWindow.MarketHistory, T4ClientWindow.News, T4ClientWindow.AccountContract,
                T4ClientWindow.AccountActivity, T4ClientWindow.AccountReport, T4ClientWindow.WindowManagement,
                T4ClientWindow.MarketProfile, T4ClientWindow.FirmBoard, T4ClientWindow.OptionBoard, T4ClientWindow.AdvOptionBoard,
                T4ClientWindow.SpreaderManager, T4ClientWindow.OptionHistory, T4ClientWindow.SpreadMatrix,
                T4ClientWindow.OptionsSheet, T4ClientWindow.OptionStrategySolver, T4ClientWindow.OptionSavedStrategy,
                T4ClientWindow.PortfolioAnalyzer, T4ClientWindow.ModelManagement, T4ClientWindow.FastBoard,
                T4ClientWindow.FillBook, T4ClientWindow.ForwardCurves, T4ClientWindow.AlertManager,
                T4ClientWindow.NewsIndicatorCalendar, T4ClientWindow.OptionStrategySolver2}
            Assert.Contains(Core.GetSettingsNodeName(leWindow), loRestored)
        Next
        ' The main window and the support window are not part of the saved windows.
        Assert.Equal("", Core.GetSettingsNodeName(T4ClientWindow.Undefined))
        Assert.Equal("", Core.GetSettingsNodeName(T4ClientWindow.Support))
    End Sub

    ''' <summary>The "New window" button lists single window kinds and opens the one last picked.</summary>
    <Fact>
    Public Sub NewWindowButton_ListsTheKindsOfTheFlagsAndOpensTheDefault()
        ' On the session's UI thread, as the program makes its controls: a second thread measuring text beside it can corrupt libgdiplus's heap.
        FrontEndSession.OnUi(Sub()
                                 Dim loButton As New WindowSplitButton2
                                 ' Menu-only flags (Minichart, keyNews) are not window kinds.
                                 loButton.ShowWindowMenus(T4ClientWindow.Chart Or T4ClientWindow.Minichart Or T4ClientWindow.keyNews Or T4ClientWindow.MarketHistory)
                                 Assert.Equal(New String() {"Chart", "MarketHistory"}, loButton.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Name).ToArray())

                                 ' A set of kinds lists its members, not itself.
                                 loButton.ShowWindowMenus(T4ClientWindow.StartPageSheetTradingWindows)
                                 Dim loNames = loButton.DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Name).ToList()
                                 Assert.Contains("Contract", loNames)
                                 Assert.Contains("OptionBoard", loNames)
                                 Assert.DoesNotContain("StartPageSheetTradingWindows", loNames)

                                 ' Picking a kind opens it and makes it the button's default.
                                 Dim leOpened As T4ClientWindow = T4ClientWindow.Undefined
                                 AddHandler loButton.WindowClick, Sub(s, e) leOpened = e.Window
                                 loButton.DropDownItems("OptionBoard").PerformClick()
                                 Assert.Equal(T4ClientWindow.OptionBoard, leOpened)
                                 Assert.Equal(T4ClientWindow.OptionBoard, loButton.DefaultWindowMenu)
                                 leOpened = T4ClientWindow.Undefined
                                 loButton.PerformButtonClick()
                                 Assert.Equal(T4ClientWindow.OptionBoard, leOpened)

                                 ' The default survives the window's settings.
                                 Dim loDoc As New Xml.XmlDocument
                                 loDoc.AppendChild(loDoc.CreateElement("Window"))
                                 loButton.SaveSettings(loDoc.DocumentElement)
                                 Dim loRestored As New WindowSplitButton2
                                 loRestored.LoadSettings(loDoc.DocumentElement)
                                 Assert.Equal(T4ClientWindow.OptionBoard, loRestored.DefaultWindowMenu)
                             End Sub)
    End Sub

    ''' <summary>Window hot keys: Ctrl and Alt keys reach the window; plain keys do, but not while a text field has the focus.</summary>
    <Fact>
    Public Sub HotKeys_ModifiedKeysGoToTheWindowAndPlainKeysSkipTextFields()
        ' On the session's UI thread: a second thread measuring text beside it can corrupt libgdiplus's heap.
        FrontEndSession.OnUi(Sub()
                                 Using loForm As New Form
                                     Dim loBox As New TextBox
                                     Dim loButton As New Button
                                     loForm.Controls.Add(loBox)
                                     loForm.Controls.Add(loButton)
                                     Dim loHits As New List(Of String)
                                     Dim loKeys As New HotKeyController(loForm)
                                     loKeys.OnKey = Function(k)
                                                                    loHits.Add("key " & k.ToString)
                                                                    Return True
                                                                End Function
                                     loKeys.OnControlAndKey = Function(k)
                                                                    loHits.Add("ctrl " & k.ToString)
                                                                    Return True
                                                                End Function
                                     loKeys.OnAltAndKey = Function(k)
                                                                    loHits.Add("alt " & k.ToString)
                                                                    Return True
                                                                End Function

                                     loForm.ActiveControl = loButton
                                     Assert.True(loKeys.ProcessCmdKey(Keys.Control Or Keys.X))
                                     Assert.True(loKeys.ProcessCmdKey(Keys.Alt Or Keys.T))
                                     ' The modifier key alone and a shifted key are no hot keys.
                                     Assert.False(loKeys.ProcessCmdKey(Keys.ControlKey Or Keys.Control))
                                     Assert.False(loKeys.ProcessCmdKey(Keys.Shift Or Keys.A))
                                     Assert.True(loKeys.ProcessKeyDown(Keys.R, Keys.None))
                                     Assert.False(loKeys.ProcessKeyDown(Keys.R, Keys.Shift))

                                     loForm.ActiveControl = loBox
                                     Assert.False(loKeys.ProcessKeyDown(Keys.R, Keys.None))
                                     Assert.True(loKeys.ProcessCmdKey(Keys.Control Or Keys.S))

                                     Assert.Equal(New String() {"ctrl X", "alt T", "key R", "ctrl S"}, loHits.ToArray())
                                 End Using
                             End Sub)
    End Sub

    ''' <summary>
    ''' The Window Manager's Add Window, on its Saved tab: the open window picked in the picker and described
    ''' there is kept as a saved template, listed, written with the workspace, and Open New opens one of its kind (a
    ''' saved portfolio analyzer's too).
    ''' </summary>
    <Fact>
    Public Sub WindowManager_AddWindowKeepsThePickedWindowAsASavedTemplateThatOpensAgain()
        Dim loCore As Core = FrontEndSession.Core
        Dim loBoard As Form = FrontEndSession.OpenWindow("frmQuoteBoard", Sub() loCore.NewQuoteBoardWindow(Nothing))
        Dim loManager As Form = FrontEndSession.OpenWindow("frmWindowManagement",
            Sub()
                Dim loTools = loCore.Forms.MainForm.MainMenuStrip.Items.OfType(Of ToolStripMenuItem).First(Function(i) i.Text.Contains("Tools"))
                loTools.DropDownItems("mnuWindowManagement").PerformClick()
            End Sub)
        Dim loGrid As Object = FrontEndSession.Member(loManager, "DW")
        Dim loWindows = CType(FrontEndSession.Member(loGrid, "pgWindows"), DALLEDEX.T4Grid.T4Grid)
        Dim loSaved As SavedWindow = Nothing
        Dim loAnalyzerSaved As SavedWindow = Nothing
        Try
            FrontEndSession.OnUi(Sub()
                                     FrontEndSession.Member(loGrid, "ddTabs").SelectItem("Saved", True)
                                     ' The picker is modal: pick the board and describe it once it shows.
                                     Dim loTimer As New Timer With {.Interval = 200}
                                     AddHandler loTimer.Tick, Sub()
                                                                  Dim loPicker As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "frmFormPicker" AndAlso f.Visible)
                                                                  If loPicker Is Nothing Then Exit Sub
                                                                  loTimer.Stop()
                                                                  Dim loTree = CType(loPicker.Controls.Find("tvForms", True)(0), TreeView)
                                                                  loTree.SelectedNode = loTree.Nodes.Cast(Of TreeNode).SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)).First(Function(n) n.Tag Is loBoard)
                                                                  loPicker.Controls.Find("txtName", True)(0).Text = "ES Board"
                                                                  FrontEndSession.Raise(loPicker.Controls.Find("bbOk", True)(0), "OnClick", EventArgs.Empty)
                                                              End Sub
                                     loTimer.Start()
                                     FrontEndSession.Raise(FrontEndSession.Member(loGrid, "bbAdd"), "OnClick", EventArgs.Empty)
                                 End Sub)
            loSaved = FrontEndSession.OnUi(Function() loCore.Settings.SavedWindows.FirstOrDefault(Function(w) w.Text = "ES Board"))
            Assert.NotNull(loSaved)
            Assert.Equal(T4ClientWindow.QuoteBoard, loSaved.Window)
            Assert.Equal(SavedWindowStateType.Saved, loSaved.SavedWindowState)
            Dim loRow As DALLEDEX.T4Grid.GridRow = FrontEndSession.OnUi(Function() loWindows.Rows.Cast(Of DALLEDEX.T4Grid.GridRow).FirstOrDefault(Function(r) r.Item(5) Is loSaved))
            Assert.NotNull(loRow)
            ' The workspace keeps it.
            Dim loDoc As New Xml.XmlDocument
            loDoc.AppendChild(loDoc.CreateElement("Global"))
            FrontEndSession.OnUi(Sub() loCore.Settings.SaveSettings(loDoc.DocumentElement))
            Assert.NotNull(loDoc.SelectSingleNode("Global/SavedWindows/SW[@Text='ES Board']"))
            ' Open New opens a quote board from it.
            Dim liBoards As Integer = FrontEndSession.OpenForms("frmQuoteBoard").Count
            FrontEndSession.OnUi(Sub() CType(FrontEndSession.Member(loGrid, "pgWindows_MouseAction"), Reflection.MethodInfo).Invoke(loGrid, {loRow, loWindows.Columns("New"), True, MouseButtons.Left, Nothing}))
            Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OpenForms("frmQuoteBoard").Count = liBoards + 1), "Open New opened no quote board")
            ' A saved portfolio analyzer (its row's New cell shows the analyzer's icon) opens one too.
            Dim loAnalyzer As Form = FrontEndSession.OpenWindow("frmOptionsAnalyzer", Sub() loCore.NewPortfolioAnalyzerWindow(Nothing, loCore.Account))
            loAnalyzerSaved = FrontEndSession.OnUi(Function()
                                                       loCore.Settings.SavedWindows.AddSaved(CType(loAnalyzer, frmCore), "ES Analyzer", Nothing)
                                                       Return loCore.Settings.SavedWindows.First(Function(w) w.Text = "ES Analyzer")
                                                   End Function)
            Dim liAnalyzers As Integer = FrontEndSession.OpenForms("frmOptionsAnalyzer").Count
            Dim loAnalyzerRow As DALLEDEX.T4Grid.GridRow = FrontEndSession.OnUi(Function() loWindows.Rows.Cast(Of DALLEDEX.T4Grid.GridRow).First(Function(r) r.Item(5) Is loAnalyzerSaved))
            FrontEndSession.OnUi(Sub() CType(FrontEndSession.Member(loGrid, "pgWindows_MouseAction"), Reflection.MethodInfo).Invoke(loGrid, {loAnalyzerRow, loWindows.Columns("New"), True, MouseButtons.Left, Nothing}))
            Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OpenForms("frmOptionsAnalyzer").Count = liAnalyzers + 1), "Open New opened no portfolio analyzer")
        Finally
            If loSaved IsNot Nothing Then FrontEndSession.OnUi(Sub() loCore.Settings.SavedWindows.Remove(loSaved.UniqueID))
            If loAnalyzerSaved IsNot Nothing Then FrontEndSession.OnUi(Sub() loCore.Settings.SavedWindows.Remove(loAnalyzerSaved.UniqueID))
            FrontEndSession.OnUi(Sub()
                                     loManager.Close()
                                     FrontEndSession.OpenForms("frmQuoteBoard").ForEach(Sub(f) f.Close())
                                     FrontEndSession.OpenForms("frmOptionsAnalyzer").ForEach(Sub(f) f.Close())
                                 End Sub)
        End Try
    End Sub

End Class
