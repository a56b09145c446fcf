Imports System.Windows.Forms
Imports DALLEDEX
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.StackedGrid
Imports DALLEDEX.T4Screen2
Imports Xunit
Imports VBTests.FrontEndSession

''' <summary>
''' 019 (the front-end), account windows and tools: account board, firm board, account contract,
''' account activity, account report, alert manager, support, properties, user settings and account
''' groups, opened as the main window opens them, against the stand-in (user trader, accounts SI-1001
''' and SI-1002).
''' </summary>
Public Class FrontEndAccountTests

    Private Const ES As String = "XCME_Eq ES (M27)"


    ''' <summary>Buys one ES Jun27 at the market in the account (the stand-in fills it from its book) and waits for the fill.</summary>
    Private Shared Function BuyOneES(ByVal poCore As Core, ByVal psAccountID As String) As Market
        Dim loMarket As Market = GetES(poCore)
        Dim loAccount As Account = poCore.Host.AccountData.Accounts(psAccountID)
        Dim liBuys As Integer = FrontEndSession.OnUi(Function() If(loAccount.Positions(loMarket) Is Nothing, 0, loAccount.Positions(loMarket).Buys))
        FrontEndSession.OnUi(Sub()
                                 Dim loSubmit As OrderSubmit = poCore.Host.AccountData.OrderSubmit(OrderSource.Unknown)
                                 loSubmit.Add(loAccount, loMarket, BuySell.Buy, PriceType.Market, TimeType.Normal, 1)
                                 Assert.Equal(OrderSendResult.Success, loSubmit.Submit())
                             End Sub)
        Assert.True(FrontEndSession.WaitFor(Function() loAccount.Positions(loMarket) IsNot Nothing AndAlso loAccount.Positions(loMarket).Buys > liBuys), "no fill")
        Return loMarket
    End Function


    ''' <summary>The rows of a stacked grid, every level, by row ID.</summary>
    Private Shared Function Rows(ByVal poGrid As StackedGridView) As Dictionary(Of String, StackedGridViewRow)
        Dim loRows As New Dictionary(Of String, StackedGridViewRow)
        Dim loAdd As Action(Of IEnumerable(Of StackedGridViewRow)) = Nothing
        loAdd = Sub(poRows)
                    For Each loRow As StackedGridViewRow In poRows
                        loRows(CStr(loRow.RowID)) = loRow
                        If loRow.ChildRows IsNot Nothing Then loAdd(loRow.ChildRows)
                    Next
                End Sub
        FrontEndSession.OnUi(Sub() loAdd(poGrid.GetRowSnapshot(False)))
        Return loRows
    End Function

    ''' <summary>
    ''' The account board lists the user's accounts with their balance; a fill in SI-1001 adds the
    ''' position under the account with its net and the buys.
    ''' </summary>
    <Fact>
    Public Sub AccountBoard_ListsTheAccountsAndTheirPositions()
        Dim loCore As Core = FrontEndSession.Core
        Dim loForm As Form = OpenWindow("frmAccountBoard2", Sub() loCore.NewAccountBoardWindow(Nothing, AccountBoard.Definitions.AccountViewType.All))
        Dim loGrid As StackedGridView = Find(Of StackedGridView)(loForm, "pgAccounts")
        Assert.True(FrontEndSession.WaitFor(Function() Rows(loGrid).ContainsKey("00000000-0000-0000-0000-000000001001") AndAlso Rows(loGrid).ContainsKey("00000000-0000-0000-0000-000000001002")), "accounts not listed")
        Dim loRow As StackedGridViewRow = Rows(loGrid)("00000000-0000-0000-0000-000000001001")
        Assert.Equal("SI-1001", loRow.RowData(AccountBoardGridDataAdapter.AccountDataIndex.AccountNumber))

        Dim loMarket As Market = BuyOneES(loCore, "00000000-0000-0000-0000-000000001001")
        Dim lsPosition As String = "00000000-0000-0000-0000-000000001001|" & loMarket.MarketID
        Dim loPosition As Position = loCore.Host.AccountData.Accounts("00000000-0000-0000-0000-000000001001").Positions(loMarket)
        Assert.True(FrontEndSession.WaitFor(Function() Rows(loGrid).ContainsKey(lsPosition) AndAlso
                                                CInt(Rows(loGrid)(lsPosition).RowData(AccountBoardGridDataAdapter.PositionDataIndex.PositionBuys)) = loPosition.Buys), "position not shown: " & String.Join(",", Rows(loGrid).Keys) & " " & loPosition.Buys)
        Assert.Equal(loPosition.Net, CInt(Rows(loGrid)(lsPosition).RowData(AccountBoardGridDataAdapter.PositionDataIndex.PositionNet)))
        FrontEndSession.OnUi(Sub() loForm.Close())
    End Sub

    ''' <summary>
    ''' The firm board lists the firm STANDIN; a fill in SI-1001 shows under the firm as the position
    ''' of the firm's group account in that market, with its buys and net.
    ''' </summary>
    <Fact>
    Public Sub FirmBoard_ListsTheFirmAndItsPositions()
        Dim loCore As Core = FrontEndSession.Core
        Dim loForm As Form = OpenWindow("frmFirmBoard2", Sub() loCore.NewFirmBoardWindow(Nothing, Definitions.FirmViewType.All))
        Dim loGrid As StackedGridView = Find(Of StackedGridView)(loForm, "pgFirms")
        Assert.True(FrontEndSession.WaitFor(Function() Rows(loGrid).ContainsKey("STANDIN")), "firm not listed")

        Dim loMarket As Market = BuyOneES(loCore, "00000000-0000-0000-0000-000000001001")
        Dim loGroup As Account = loCore.FirmsUnsorted("STANDIN").Group
        Dim lsPosition As String = loGroup.AccountID & "|" & loMarket.MarketID
        Dim loPosition As Position = loGroup.Positions(loMarket)
        Assert.True(FrontEndSession.WaitFor(Function() loPosition.Buys > 0 AndAlso Rows(loGrid).ContainsKey(lsPosition) AndAlso
                                                CInt(Rows(loGrid)(lsPosition).RowData(FirmBoardGridDataAdapter.PositionDataIndex.PositionBuys)) = loPosition.Buys), "position not shown: " & String.Join(",", Rows(loGrid).Keys))
        Assert.Equal(loPosition.Net, CInt(Rows(loGrid)(lsPosition).RowData(FirmBoardGridDataAdapter.PositionDataIndex.PositionNet)))
        FrontEndSession.OnUi(Sub() loForm.Close())
    End Sub

    ''' <summary>
    ''' The account contract window sums the account's positions in one contract by expiry: a fill
    ''' in ES Jun27 (arriving on the API's thread) updates the M27 row and the total.
    ''' </summary>
    <Fact>
    Public Sub AccountContract_SumsThePositionsOfTheContractByExpiry()
        Dim loCore As Core = FrontEndSession.Core
        Dim loMarket As Market = GetES(loCore)
        Dim loAccount As Account = loCore.Host.AccountData.Accounts("00000000-0000-0000-0000-000000001001")
        Dim loForm As Form = OpenWindow("frmAccountContract", Sub() loCore.NewAccountContractWindow(Nothing, loMarket.Contract, loAccount))
        Dim loGrid As DALLEDEX.T4Grid.T4Grid = Find(Of DALLEDEX.T4Grid.T4Grid)(loForm, "pgAC")
        Dim lfBuys As Func(Of String, Integer) = Function(psMonth) FrontEndSession.OnUi(Function() loGrid.Rows.Cast(Of DALLEDEX.T4Grid.GridRow).
                                                       Where(Function(r) CStr(r(AccountContract.AccountContract.ACColDataIndex.Month)) = psMonth).
                                                       Select(Function(r) CInt(r(AccountContract.AccountContract.ACColDataIndex.Buys))).DefaultIfEmpty(-1).First())
        BuyOneES(loCore, "00000000-0000-0000-0000-000000001001")
        Dim liBuys As Integer = loAccount.Positions(loMarket).Buys
        Assert.True(FrontEndSession.WaitFor(Function() lfBuys("M27") = liBuys AndAlso lfBuys("Total") = liBuys), "M27 " & lfBuys("M27") & " total " & lfBuys("Total") & " buys " & liBuys)
        FrontEndSession.OnUi(Sub() loForm.Close())
    End Sub

    ''' <summary>
    ''' A key typed into a new account contract window, whose grid has the keyboard before any cell is
    ''' clicked, edits nothing and leaves the window open (it ended the front-end); once a cell is
    ''' focused, typing goes by the grid's edit mode (its columns have no editor).
    ''' </summary>
    <Fact>
    Public Sub AccountContract_TypingBeforeACellIsFocusedEditsNothing()
        Dim loCore As Core = FrontEndSession.Core
        Dim loMarket As Market = GetES(loCore)
        Dim loForm As Form = OpenWindow("frmAccountContract", Sub() loCore.NewAccountContractWindow(Nothing, loMarket.Contract, Nothing))
        Dim loGrid As DALLEDEX.T4Grid.T4Grid = Find(Of DALLEDEX.T4Grid.T4Grid)(loForm, "pgAC")
        Dim TypeFive = Sub() Raise(loGrid, "OnKeyPress", New KeyPressEventArgs("5"c))
        FrontEndSession.OnUi(TypeFive)
        Assert.False(FrontEndSession.OnUi(Function() loGrid.IsEditing))
        FrontEndSession.OnUi(Sub()
                                 loGrid.FocusCell(loGrid.Rows(0), loGrid.Columns("Buys"))
                                 TypeFive()
                             End Sub)
        Assert.False(FrontEndSession.OnUi(Function() loGrid.IsEditing))
        Assert.False(FrontEndSession.OnUi(Function() loForm.IsDisposed))
        FrontEndSession.OnUi(Sub() loForm.Close())
    End Sub

    ''' <summary>The account activity window lists an order of the account and its fill as they happen.</summary>
    <Fact>
    Public Sub AccountActivity_ListsTheOrderAndItsFill()
        Dim loCore As Core = FrontEndSession.Core
        Dim loAccount As Account = loCore.Host.AccountData.Accounts("00000000-0000-0000-0000-000000001001")
        Dim loForm As Form = OpenWindow("frmAccountActivity", Sub() loCore.NewAccountActivityWindow(Nothing, loAccount, AccountActivity.AccountActivityGrid.ActivityViewType.All))
        Dim loGrid As DALLEDEX.T4Grid.T4Grid = Find(Of DALLEDEX.T4Grid.T4Grid)(loForm, "pgActivity")
        Dim liBefore As Integer = FrontEndSession.OnUi(Function() loGrid.RowCount)
        BuyOneES(loCore, "00000000-0000-0000-0000-000000001001")
        ' Status and activity text are the grid's slots 2 and 3.
        Dim lfRows As Func(Of List(Of String)) = Function() FrontEndSession.OnUi(Function() loGrid.Rows.Cast(Of DALLEDEX.T4Grid.GridRow).Select(Function(r) CStr(r(2)) & "|" & CStr(r(3))).ToList())
        Assert.True(FrontEndSession.WaitFor(Function() lfRows().Any(Function(r) r.StartsWith("Fill|") AndAlso r.Contains("Buy"))), String.Join(vbLf, lfRows()))
        Assert.True(FrontEndSession.OnUi(Function() loGrid.RowCount) > liBefore)
        FrontEndSession.OnUi(Sub() loForm.Close())
    End Sub

    ''' <summary>
    ''' The account activity window opens on the day so far (an order filled before it opened, and its
    ''' fill), and lists each order once, in its latest state: a new resting order shows as working,
    ''' with its details, in one row.
    ''' </summary>
    <Fact>
    Public Sub AccountActivity_OpensOnTheDaysOrders_EachOrderOnceWithItsDetails()
        Dim loCore As Core = FrontEndSession.Core
        Dim loAccount As Account = loCore.Host.AccountData.Accounts("00000000-0000-0000-0000-000000001001")
        Dim loMarket As Market = BuyOneES(loCore, loAccount.AccountID)
        Dim loForm As Form = OpenWindow("frmAccountActivity", Sub() loCore.NewAccountActivityWindow(Nothing, loAccount, AccountActivity.AccountActivityGrid.ActivityViewType.All))
        Dim loGrid As DALLEDEX.T4Grid.T4Grid = Find(Of DALLEDEX.T4Grid.T4Grid)(loForm, "pgActivity")
        ' Each row: its status, its text, and the order's ID for an order row.
        Dim lfRows As Func(Of List(Of String())) = Function() FrontEndSession.OnUi(Function() loGrid.Rows.Cast(Of DALLEDEX.T4Grid.GridRow).Select(Function(r)
                                                                                                                                     Dim loItem As AccountActivity.AccountActivity.AccountActivityItem = CType(r(1), AccountActivity.AccountActivity.AccountActivityItem)
                                                                                                                                     Return {CStr(r(2)), CStr(r(3)), If(loItem.Order IsNot Nothing AndAlso loItem.ActivityType = AccountActivity.AccountActivityType.Order, loItem.Order.UniqueID, "")}
                                                                                                                                 End Function).ToList())
        Try
            Assert.Contains(lfRows(), Function(r) r(0) = "Fill")
            Assert.Contains(lfRows(), Function(r) r(2) <> "" AndAlso r(1).Contains("Fills:"))
            FrontEndSession.OnUi(Sub()
                                     Dim loSubmit As OrderSubmit = loCore.Host.AccountData.OrderSubmit(OrderSource.Unknown)
                                     loSubmit.Add(loAccount, loMarket, BuySell.Buy, PriceType.Limit, TimeType.Normal, 2, New Price(4000D))
                                     Assert.Equal(OrderSendResult.Success, loSubmit.Submit())
                                 End Sub)
            Assert.True(FrontEndSession.WaitFor(Function() lfRows().Any(Function(r) r(0).StartsWith("Working") AndAlso r(1).Contains("L:4000.00"))), String.Join(vbLf, lfRows().Select(Function(r) String.Join("|", r))))
            ' One row for the order (its first, empty state is replaced), none without its details.
            Dim lsID As String = lfRows().First(Function(r) r(1).Contains("L:4000.00"))(2)
            Assert.Single(lfRows(), Function(r) r(2) = lsID)
            Assert.DoesNotContain(lfRows(), Function(r) r(1).Contains("Vol:0/0"))
        Finally
            Dim loOrders As List(Of Order) = FrontEndSession.OrdersOf(loAccount, loMarket)
            FrontEndSession.OnUi(Sub()
                                     loForm.Close()
                                     Dim loRevise As OrderRevise = loCore.Host.AccountData.OrderRevise()
                                     For Each loOrder As Order In loOrders.Where(Function(o) o.IsWorking)
                                         loRevise.Add(loOrder)
                                     Next
                                     If loRevise.Count > 0 Then loRevise.Pull()
                                 End Sub)
        End Try
    End Sub

    ''' <summary>
    ''' The account report's position report has a row for each market the account traded; a round
    ''' trip (a buy, then a sell) in ES counts as a trade there, with its average loss or win.
    ''' </summary>
    <Fact>
    Public Sub AccountReport_ReportsTheTradesOfEachMarket()
        Dim loCore As Core = FrontEndSession.Core
        Dim loAccount As Account = loCore.Host.AccountData.Accounts("00000000-0000-0000-0000-000000001002")
        Dim loMarket As Market = BuyOneES(loCore, "00000000-0000-0000-0000-000000001002")
        FrontEndSession.OnUi(Sub()
                                 Dim loSubmit As OrderSubmit = loCore.Host.AccountData.OrderSubmit(OrderSource.Unknown)
                                 loSubmit.Add(loAccount, loMarket, BuySell.Sell, PriceType.Market, TimeType.Normal, 1)
                                 Assert.Equal(OrderSendResult.Success, loSubmit.Submit())
                             End Sub)
        Dim loForm As Form = OpenWindow("frmAccountReport", Sub() loCore.NewAccountReport(Nothing, loAccount))
        Dim loGrid As DALLEDEX.T4Grid.T4Grid = Find(Of DALLEDEX.T4Grid.T4Grid)(loForm, "pgAccountReport")
        Dim lfTrades As Func(Of Integer) = Function() FrontEndSession.OnUi(Function() loGrid.Rows.Cast(Of DALLEDEX.T4Grid.GridRow).
                                               Where(Function(r) CStr(r(T4Screen2.AccountReport.AccountReportGrid.PRColDataIndex.Account)) = loAccount.AccountNumber).
                                               Select(Function(r) CInt(r(T4Screen2.AccountReport.AccountReportGrid.PRColDataIndex.TotalTrades))).DefaultIfEmpty(-1).Max())
        Assert.True(FrontEndSession.WaitFor(Function() lfTrades() > 0), "trades: " & lfTrades())
        FrontEndSession.OnUi(Sub() loForm.Close())
    End Sub

    ''' <summary>Runs the work once on the first open window of the class that a modal call shows (from a timer on the UI thread).</summary>
    Private Shared Function OnDialog(ByVal psClassName As String, ByVal poWork As Action(Of Form)) As Timer
        Dim loTimer As New Timer With {.Interval = 200}
        AddHandler loTimer.Tick, Sub()
                                     Dim loForm As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = psClassName AndAlso f.Visible)
                                     If loForm Is Nothing Then Exit Sub
                                     loTimer.Stop()
                                     poWork(loForm)
                                 End Sub
        loTimer.Start()
        Return loTimer
    End Function

    ''' <summary>
    ''' Save Settings keeps the workspace under the slot picked in its dialog (Secondary) on the
    ''' server; Load Settings of that slot closes the windows and opens the saved ones again.
    ''' </summary>
    <Fact>
    Public Sub UserSettings_SaveToSecondaryAndLoadItBack()
        Dim loCore As Core = FrontEndSession.Core
        OpenWindow("frmAccountBoard2", Sub() loCore.NewAccountBoardWindow(Nothing, AccountBoard.Definitions.AccountViewType.All))
        FrontEndSession.OnUi(Sub()
                                 OnDialog("frmUserSettings", Sub(f)
                                                                 CType(f.Controls.Find("brbSecondary", True)(0), RadioButton).Checked = True
                                                                 Raise(f.Controls.Find("bbOK", True)(0), "OnClick", EventArgs.Empty)
                                                             End Sub)
                                 loCore.SaveUserSettings(loCore.Forms.MainForm)
                             End Sub)
        Assert.Equal(UserSettingsType.Secondary, loCore.UserSettingsMode)

        For Each loOld As Form In FrontEndSession.OpenForms("frmAccountBoard2")
            FrontEndSession.OnUi(Sub() loOld.Close())
        Next
        FrontEndSession.OnUi(Sub()
                                 ' Picking a slot in the load dialog closes it.
                                 OnDialog("frmUserSettings", Sub(f) CType(f.Controls.Find("brbSecondary", True)(0), RadioButton).Checked = True)
                                 loCore.LoadUserSettings(loCore.Forms.MainForm)
                             End Sub)
        Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OpenForms("frmAccountBoard2").Count = 1), "account board not restored")
        FrontEndSession.OnUi(Sub() FrontEndSession.OpenForms("frmAccountBoard2")(0).Close())
    End Sub

    ''' <summary>
    ''' The support window shows the contact details and the program's version (the About text)
    ''' whatever the culture, and the market subscription counts as the market data has them.
    ''' </summary>
    <Fact>
    Public Sub Support_ShowsTheVersionAndTheSubscriptionCounts()
        Dim loCore As Core = FrontEndSession.Core
        Dim loForm As Form = OpenWindow("frmSupport", Sub() loCore.Forms.NewWindow(New WindowStartupParams(T4ClientWindow.Support), True))
        Dim lsAbout As String = FrontEndSession.OnUi(Function() Find(Of Control)(loForm, "mkupLabel").Text)
        Assert.Contains("version: " & loCore.Host.Settings.Version, lsAbout)
        Dim lsCounts As String = FrontEndSession.OnUi(Function() Find(Of Control)(loForm, "lblSubscriptionCount").Text)
        Assert.StartsWith(String.Format("Market Subscriptions: Depth: [{0:#,##0}/{1:#,##0}]", loCore.Host.MarketData.MarketDepthSubscriptionCount, loCore.Host.MarketData.MarketMaxDepthSubscriptionCount), lsCounts)
        FrontEndSession.OnUi(Sub() loForm.Close())
    End Sub

    ''' <summary>
    ''' Gather is on again after the picked action fails (here Explorer, which opens the RTD
    ''' folder, can't be started), so the user can gather again.
    ''' </summary>
    <Fact>
    Public Sub Support_GatherIsOnAgainAfterAFailedAction()
        Dim loCore As Core = FrontEndSession.Core
        Dim loForm As Form = OpenWindow("frmSupport", Sub() loCore.Forms.NewWindow(New WindowStartupParams(T4ClientWindow.Support), True))
        Dim loGather As Control = Find(Of Control)(loForm, "bbGather")
        FrontEndSession.OnUi(Sub()
                                 Find(Of ComboBox)(loForm, "cboSupport").SelectedItem = "Open RTD Folder"
                                 Raise(loGather, "OnClick", EventArgs.Empty)
                             End Sub)
        Assert.True(FrontEndSession.OnUi(Function() loGather.Enabled), "Gather off")
        FrontEndSession.OnUi(Sub() loForm.Close())
    End Sub

    ''' <summary>
    ''' With a server slot picked, clearing the local file name leaves OK on: only the local save
    ''' choice needs a name.
    ''' </summary>
    <Fact>
    Public Sub UserSettings_AClearedFileNameLeavesOKOnForAServerSlot()
        Dim loCore As Core = FrontEndSession.Core
        Dim lbOK As Boolean = False
        FrontEndSession.OnUi(Sub()
                                 OnDialog("frmUserSettings", Sub(f)
                                                                 CType(f.Controls.Find("brbPrimary", True)(0), RadioButton).Checked = True
                                                                 f.Controls.Find("txtLocalFile", True)(0).Text = "Desk"
                                                                 f.Controls.Find("txtLocalFile", True)(0).Text = ""
                                                                 lbOK = f.Controls.Find("bbOK", True)(0).Enabled
                                                                 Raise(f.Controls.Find("bbCancel", True)(0), "OnClick", EventArgs.Empty)
                                                             End Sub)
                                 loCore.SaveUserSettings(loCore.Forms.MainForm)
                             End Sub)
        Assert.True(lbOK, "OK off for Primary")
    End Sub

    ''' <summary>File > Properties opens the main properties with the groups of the program's settings.</summary>
    <Fact>
    Public Sub Properties_ListsTheGroupsOfTheSettings()
        Dim loCore As Core = FrontEndSession.Core
        ' As the main window's File menu opens it.
        Dim loForm As Form = OpenWindow("frmProperties2", Sub() CType(loCore.Forms.MainForm.MainMenuStrip.Items(0), ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem).
                                                                 First(Function(i) i.Text = "&Properties...").PerformClick())
        Dim loTree As DALLEDEX.T4Grid.Configuration.ConfigEditorTree = Find(Of DALLEDEX.T4Grid.Configuration.ConfigEditorTree)(loForm, "configEditorTree")
        Dim loGroups As List(Of String) = FrontEndSession.OnUi(Function() loTree.TreeViewControl.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToList())
        Assert.Contains("General", loGroups)
        Assert.Contains("Order Entry", loGroups)
        Assert.Contains("Windows", loGroups)
        FrontEndSession.OnUi(Sub() loForm.Close())
    End Sub

    ''' <summary>
    ''' The alert manager lists a market alert submitted from the alert editor, running (not flashing),
    ''' and flashes it once the stand-in's book meets the target (a bid above 1), not before (above 1,000,000).
    ''' </summary>
    <Fact>
    Public Sub AlertManager_ListsASubmittedMarketAlertAndFlashesItWhenTriggered()
        Dim loCore As Core = FrontEndSession.Core
        Dim loMarket As Market = GetES(loCore)
        Dim loForm As Form = OpenWindow("frmAlertManagement", Sub() loCore.NewAlertManagerWindow(Nothing))
        Dim loGrid As DALLEDEX.T4Grid.T4Grid = Find(Of DALLEDEX.T4Grid.T4Grid)(loForm, "pgTasks")
        Dim Submit = Function(pdTarget As Decimal) As String
                         Dim liBefore As Integer = loCore.Host.AlertData.AlertTasks.Count
                         FrontEndSession.OnUi(Sub()
                                                  Dim loArgs As New Automation.SubmitMarketAlertEventArgs(loMarket, DALLEDEX.Automation.Alerts.MarketAlertConfig.MarketValue.BestBidPrice)
                                                  loArgs.Config.PriceComparison = DALLEDEX.Automation.Alerts.MarketAlertConfig.PriceCompare.RisesAbove
                                                  loArgs.Config.TargetPrice = New Price(pdTarget)
                                                  Dim loEditor As New Automation.frmMarketAlert(loArgs)
                                                  loEditor.Show()
                                                  Raise(loEditor.Controls.Find("btnSubmit", True)(0), "OnClick", EventArgs.Empty)
                                              End Sub)
                         Assert.True(FrontEndSession.WaitFor(Function() loCore.Host.AlertData.AlertTasks.Count > liBefore), "no task")
                         Return loCore.Host.AlertData.AlertTasks.OrderBy(Function(t) t.SubmitTime).Last().AutomationID
                     End Function
        Dim Task = Function(psID As String) loCore.Host.AlertData.AlertTasks.First(Function(t) t.AutomationID = psID)
        Try
            Dim lsFar As String = Submit(1000000D)
            ' The grid lists it; its description (slot 5) names the market.
            Assert.True(FrontEndSession.WaitFor(Function() FrontEndSession.OnUi(Function() loGrid.Rows.Cast(Of DALLEDEX.T4Grid.GridRow).Any(Function(r) CStr(r(0)) = lsFar AndAlso CStr(r(5)).StartsWith(loMarket.Display.Description(True))))), "not listed")
            Assert.False(Task(lsFar).Flash, "a submitted alert flashes")
            Dim lsNear As String = Submit(1D)
            Assert.True(FrontEndSession.WaitFor(Function() Task(lsNear).Flash), "not triggered: " & Task(lsNear).UpdateMessage.StatusDetail)
            Assert.StartsWith("Triggered", Task(lsNear).UpdateMessage.StatusDetail)
            Assert.False(Task(lsFar).Flash)
        Finally
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' Account Groups (File menu) adds a group of the user's accounts: the new group, with a
    ''' member for each account added with "+", is one of the program's accounts.
    ''' </summary>
    <Fact>
    Public Sub AccountGroups_AddsAGroupOfTheUsersAccounts()
        Dim loCore As Core = FrontEndSession.Core
        Dim lsName As String = "G" & Guid.NewGuid().ToString("N").Substring(0, 8)
        FrontEndSession.OnUi(Sub()
                                 ' The editor's grid takes rows on its own timer: each step waits for the rows of the one before.
                                 Dim liStep As Integer = 0
                                 Dim loTimer As New Timer With {.Interval = 100}
                                 AddHandler loTimer.Tick, Sub()
                                                              Dim loSetup As frmAccountGroupSetup2 = Application.OpenForms.OfType(Of frmAccountGroupSetup2).FirstOrDefault(Function(f) f.Visible)
                                                              If loSetup Is Nothing Then Exit Sub
                                                              Dim loRows As List(Of String) = CType(loSetup.Controls.Find("grdAccounts", True)(0), DALLEDEX.T4Grid.T4Grid).Rows.VisibleRows.Cast(Of DALLEDEX.T4Grid.GridRow).Select(Function(r) CStr(r(0))).ToList()
                                                              Select Case liStep
                                                                  Case 0
                                                                      Raise(loSetup.Controls.Find("bbAdd", True)(0), "OnClick", EventArgs.Empty)
                                                                      loSetup.Controls.Find("txtGroupName", True)(0).Text = lsName
                                                                      liStep = 1
                                                                  Case 1, 2
                                                                      ' The "+" row (ID "") adds the next free account.
                                                                      If loRows.Count = liStep AndAlso loRows.Contains("") Then
                                                                          loSetup.AddButtonClick("")
                                                                          liStep += 1
                                                                      End If
                                                                  Case 3
                                                                      If loRows.Where(Function(r) r <> "").Count() = 2 Then
                                                                          loTimer.Stop()
                                                                          Raise(loSetup.Controls.Find("bbApply", True)(0), "OnClick", EventArgs.Empty)
                                                                      End If
                                                              End Select
                                                          End Sub
                                 loTimer.Start()
                                 CType(loCore.Forms.MainForm.MainMenuStrip.Items(0), ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem).
                                     First(Function(i) i.Text = "&Account Groups...").PerformClick()
                             End Sub)
        Dim loGroup As AccountGroup = FrontEndSession.OnUi(Function() loCore.Accounts.Cast(Of Account).OfType(Of AccountGroup).FirstOrDefault(Function(g) g.AccountNumber = lsName))
        Assert.NotNull(loGroup)
        Try
            Assert.Equal(2, loGroup.GroupMembers.Count)
            Assert.True(loGroup.GroupMembers.Contains("00000000-0000-0000-0000-000000001001") AndAlso loGroup.GroupMembers.Contains("00000000-0000-0000-0000-000000001002"))
        Finally
            FrontEndSession.OnUi(Sub() loGroup.SetDeleted(True))
        End Try
    End Sub

End Class
