Imports System.Windows.Forms
Imports DALLEDEX
Imports DALLEDEX.APIPlus
Imports DALLEDEX.Automation.Alerts
Imports DALLEDEX.T4Screen2
Imports Xunit
Imports VBTests.FrontEndSession

''' <summary>
''' 019 (the front-end): market alerts set where the program places them, the contract window's ladder with
''' its pad's Alert on and the chart in its alert mode (T), through the market alert form to the stand-in and
''' into the Alert Manager.
''' </summary>
Public Class FrontEndAlertTests

    Private Const ES As String = "XCME_Eq ES (M27)"
    Private Const Hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance

    ''' <summary>The Alert Manager, and the window the call opens on ES, as the main window opens them.</summary>
    Private Shared Function OpenWithTheManager(ByVal psClassName As String, ByVal poOpen As Action(Of Core, Market), ByRef poManager As Form, ByRef poMarket As Market) As Form
        Dim loCore As Core = FrontEndSession.Core
        Dim loMarket As Market = GetES(loCore)
        poMarket = loMarket
        poManager = OpenWindow("frmAlertManagement", Sub() loCore.NewAlertManagerWindow(Nothing))
        Return OpenWindow(psClassName, Sub() poOpen(loCore, loMarket))
    End Function

    ''' <summary>The open market alert form's submission (the form the click opened).</summary>
    Private Shared Function AlertForm(ByRef poArgs As Automation.SubmitMarketAlertEventArgs) As Form
        Dim loForm As Form = Nothing
        Assert.True(WaitFor(Function()
                                loForm = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "frmMarketAlert" AndAlso f.Visible)
                                Return loForm IsNot Nothing
                            End Function), "no market alert form")
        poArgs = CType(Member(loForm, "moArgs"), Automation.SubmitMarketAlertEventArgs)
        Return loForm
    End Function

    ''' <summary>Closes the windows and any alert form left open.</summary>
    Private Shared Sub CloseWindows(ByVal ParamArray paWindows() As Form)
        OnUi(Sub()
                 For Each loForm As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "frmMarketAlert").Concat(paWindows).ToList()
                     loForm.Close()
                 Next
             End Sub)
    End Sub

    ''' <summary>Submits the form and waits for the Alert Manager's Active view to list the alert; returns its status there.</summary>
    Private Shared Function SubmitAndWaitForTheManager(ByVal poForm As Form, ByVal poManager As Form, ByVal psDescription As String) As Func(Of String)
        Dim loGrid As DALLEDEX.T4Grid.T4Grid = Find(Of DALLEDEX.T4Grid.T4Grid)(poManager, "pgTasks")
        Dim Status = Function() loGrid.Rows.VisibleRows.Cast(Of DALLEDEX.T4Grid.GridRow).Where(Function(r) CStr(r(5)).EndsWith(psDescription)).Select(Function(r) CStr(r(4))).FirstOrDefault()
        OnUi(Sub() GetType(Control).GetMethod("OnClick", Hidden).Invoke(poForm.Controls.Find("btnSubmit", True)(0), {EventArgs.Empty}))
        Assert.True(WaitFor(Function() poForm.IsDisposed AndAlso Status() IsNot Nothing), "not listed: " & psDescription)
        Return Function() OnUi(Status)
    End Function

    ''' <summary>
    ''' With the pad's Alert on (its alert bar shown below the switches, not over them), a click in the ladder's offer
    ''' column above the market sends no order: it opens the market alert form for the best offer rising above that
    ''' price, whose price editor hands the grid a price; without a target the form refuses with its own message and
    ''' stays open; submitted (to fall below the price), the alert shows in the Alert Manager and flashes once the
    ''' stand-in triggers it; the manager's Properties show the alert settings.
    ''' </summary>
    <Fact>
    Public Sub ContractWindow_WithThePadsAlertOnALadderClickSetsAMarketAlert()
        Dim loManager As Form = Nothing, loMarket As Market = Nothing
        Dim loWindow As ContractWindow.frmContract = CType(OpenWithTheManager("frmContract", Sub(c, m) c.NewContractWindow(Nothing, m.Contract, ES, "00000000-0000-0000-0000-000000001002"), loManager, loMarket), ContractWindow.frmContract)
        Dim loAccount As Account = FrontEndSession.Core.Host.AccountData.Accounts("00000000-0000-0000-0000-000000001002")
        Dim liOrders As Integer = 0
        Dim loOnAdded = Sub(a As Account, p As Position, o As OrderList.UpdateList) liOrders += o.Count
        AddHandler loAccount.OrderAdded, loOnAdded
        Dim loPad As VolumeButtons = CType(Member(loWindow, "vbPad"), VolumeButtons)
        Dim loLadder As T4Controls.MarketLadder.LadderDisplay = CType(Member(loWindow, "ladMarket"), T4Controls.MarketLadder.LadderDisplay)
        Try
            Assert.True(WaitFor(Function() loWindow.Market IsNot Nothing AndAlso loMarket.GetDepth().Offers.Count > 0 AndAlso loPad.PriceType = PriceType.Market), "no market, book or pad")
            OnUi(Sub() CType(Member(loPad, "bcbAlert"), CheckBox).Checked = True)
            Assert.True(WaitFor(Function() CType(Member(loPad, "pnlOrderSwitches"), Control).Bottom <= CType(Member(loPad, "pnlAlert"), Control).Top), "the alert bar covers the pad's switches")

            ' The offer column's top row (the ladder centres on the inside market).
            Dim loHit As T4Controls.MarketLadder.HitInfo = OnUi(Function() (From y In Enumerable.Range(0, loLadder.Height) From x In Enumerable.Range(0, loLadder.Width) Select loLadder.ComputeHitInfo(x, y)).
                First(Function(h) h.InLadder AndAlso h.HitPrice.HasValue AndAlso h.ColumnType = T4Controls.MarketLadder.ColumnType.Offer))
            Assert.True(loHit.HitPrice.Value > loMarket.GetDepth().Offers.GetByIndex(0).Price.Value, "the top row is not above the offer")
            OnUi(Sub() GetType(T4Controls.MarketLadder.LadderDisplay).GetMethod("RaiseOrderRequest", Hidden).Invoke(loLadder, {New MouseEventArgs(MouseButtons.Left, 1, loHit.Point.X, loHit.Point.Y, 0), loHit}))
            Dim loArgs As Automation.SubmitMarketAlertEventArgs = Nothing
            Dim loForm As Form = AlertForm(loArgs)
            Assert.Equal(MarketAlertConfig.MarketValue.BestOfferPrice, loArgs.Config.AlertOn)
            Assert.Equal(MarketAlertConfig.PriceCompare.RisesAbove, loArgs.Config.PriceComparison)
            Assert.Equal(loHit.HitPrice, loArgs.Config.TargetPrice)

            Dim loEditor As DALLEDEX.T4Grid.UserEdit.IGridEditor = OnUi(Function() CType(GetType(DALLEDEX.T4Grid.Configuration.ConfigContext).GetMethod("CreateEditor", Hidden, Nothing, {GetType(Type)}, Nothing).
                Invoke(CType(loForm, DALLEDEX.T4Grid.Configuration.IConfigHost).ConfigContext, {GetType(Price?)}), DALLEDEX.T4Grid.UserEdit.IGridEditor))
            OnUi(Sub() loEditor.SetEditorValue(loHit.HitPrice.Value))
            Assert.Equal(CObj(loHit.HitPrice.Value), OnUi(Function() loEditor.GetEditorValue()))

            loArgs.Config.TargetPrice = Nothing
            OnUi(Sub() loForm.BeginInvoke(New Action(Sub() GetType(Control).GetMethod("OnClick", Hidden).Invoke(loForm.Controls.Find("btnSubmit", True)(0), {EventArgs.Empty}))))
            Dim loMessage As Form = Nothing
            Assert.True(WaitFor(Function()
                                    loMessage = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal AndAlso f.Visible)
                                    Return loMessage IsNot Nothing
                                End Function), "no message")
            Assert.Equal("TargetPrice is Required", OnUi(Function() CStr(Member(loMessage, "msgbox_text"))))
            OnUi(Sub() loMessage.Close())
            Assert.False(OnUi(Function() loForm.IsDisposed), "the form closed")

            ' When: Falls Below (the offer is below the target): the stand-in triggers it at its book's next move.
            loArgs.Config.TargetPrice = loHit.HitPrice
            loArgs.Config.PriceComparison = MarketAlertConfig.PriceCompare.FallsBelow
            Dim Status As Func(Of String) = SubmitAndWaitForTheManager(loForm, loManager, "Best Offer Price Falls Below " & Price.ToDisplay(loMarket, loHit.HitPrice.Value))
            Dim loFlash As Timers.Timer = CType(Member(Member(loManager, "TaskListGrid1"), "moFlashTimer"), Timers.Timer)
            Assert.True(WaitFor(Function() Status().StartsWith("Triggered at") AndAlso loFlash.Enabled), "not triggered: " & Status())
            Assert.Equal(0, liOrders)

            OnUi(Sub() CType(Member(Member(loManager, "TaskListGrid1"), "tsbProperties"), ToolStripItem).PerformClick())
            Dim loProperties As Form = Nothing
            Assert.True(WaitFor(Function()
                                    loProperties = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "frmGeneralProperties" AndAlso f.Visible)
                                    Return loProperties IsNot Nothing
                                End Function), "no alert properties")
            OnUi(Sub() loProperties.Close())
        Finally
            RemoveHandler loAccount.OrderAdded, loOnAdded
            CloseWindows(loWindow, loManager)
        End Try
    End Sub

    ''' <summary>
    ''' With the chart's trading (R) and alert mode (T) on, a click in its order margin sends no order: it opens the
    ''' market alert form for the last trade rising above the clicked price, which lands in the Alert Manager.
    ''' </summary>
    <Fact>
    Public Sub Chart_InAlertModeAClickOnAPriceSetsALastTradeAlert()
        Dim loManager As Form = Nothing, loMarket As Market = Nothing
        Dim loWindow As Form = OpenWithTheManager("frmChart", Sub(c, m) c.NewChartWindow(Nothing, m.Contract, ES), loManager, loMarket)
        Try
            Dim loChart As ChartControls.Chart = CType(Member(loWindow, "Chart"), ChartControls.Chart)
            Assert.True(WaitFor(Function() loChart.ChartControl.PrimaryMarket IsNot Nothing AndAlso loMarket.GetTrade().DisplayLastTradePrice.HasValue), "no chart market or trade")
            OnUi(Sub()
                     Dim loOnKey As Reflection.MethodInfo = loWindow.GetType().GetMethod("OnKey", Hidden)
                     loOnKey.Invoke(loWindow, {Keys.R})
                     loOnKey.Invoke(loWindow, {Keys.T})
                 End Sub)
            Assert.True(loChart.AlertSubmit)
            Dim loPrice As Price = loMarket.GetTrade().DisplayLastTradePrice.Value.AddIncrements(loMarket, 20)
            OnUi(Sub() GetType(T4Chart.TradeChart).GetMethod("SubmitOrder", Hidden).Invoke(loChart.ChartControl, {BuySell.Buy, CDbl(loPrice.Value), New Drawing.RectangleF(0, 0, 14, 100), 50}))
            Dim loArgs As Automation.SubmitMarketAlertEventArgs = Nothing
            Dim loForm As Form = AlertForm(loArgs)
            Assert.Equal(MarketAlertConfig.MarketValue.LastTradePrice, loArgs.Config.AlertOn)
            Assert.Equal(MarketAlertConfig.PriceCompare.RisesAbove, loArgs.Config.PriceComparison)
            Assert.Equal(CType(loPrice, Price?), loArgs.Config.TargetPrice)
            Dim Status As Func(Of String) = SubmitAndWaitForTheManager(loForm, loManager, "Last Trade Price Rises Above " & Price.ToDisplay(loMarket, loPrice))
            Assert.True(WaitFor(Function() Status() = "Running"), "not running: " & Status())
        Finally
            CloseWindows(loWindow, loManager)
        End Try
    End Sub

    ''' <summary>
    ''' A market alert the stand-in has triggered flashes in the Alert Manager; dismissed (the message its dismiss
    ''' button sends), it stops flashing there and the manager's flash timer stops.
    ''' </summary>
    <Fact>
    Public Sub AlertManager_ADismissedAlertStopsTheFlashTimer()
        Dim loCore As Core = FrontEndSession.Core
        Dim loManager As Form = Nothing, loMarket As Market = Nothing
        Dim loWindow As Form = OpenWithTheManager("frmContract", Sub(c, m) c.NewContractWindow(Nothing, m.Contract, ES, "00000000-0000-0000-0000-000000001002"), loManager, loMarket)
        Try
            Assert.True(WaitFor(Function() loMarket.GetDepth().Offers.Count > 0), "no book")
            Dim loPrice As Price = loMarket.GetDepth().Offers.GetByIndex(0).Price.Value.AddIncrements(loMarket, 20)
            Dim loArgs As New Automation.SubmitMarketAlertEventArgs(loMarket, loPrice, T4Controls.MarketLadder.ColumnType.Offer, MouseButtons.Left)
            loArgs.Config.PriceComparison = MarketAlertConfig.PriceCompare.FallsBelow
            Dim loForm As Form = OnUi(Function()
                                          Dim loAlertForm As New Automation.frmMarketAlert(loArgs)
                                          loAlertForm.Show()
                                          Return CType(loAlertForm, Form)
                                      End Function)
            Dim lsDescription As String = "Best Offer Price Falls Below " & Price.ToDisplay(loMarket, loPrice)
            Dim Status As Func(Of String) = SubmitAndWaitForTheManager(loForm, loManager, lsDescription)
            Dim loFlash As Timers.Timer = CType(Member(Member(loManager, "TaskListGrid1"), "moFlashTimer"), Timers.Timer)
            Assert.True(WaitFor(Function() Status().StartsWith("Triggered at") AndAlso loFlash.Enabled), "not triggered: " & Status())

            Dim loTask = loCore.Host.AlertData.AlertTasks.Last(Function(t) t.Flash AndAlso t.Description.EndsWith(lsDescription))
            Dim loControl As New DALLEDEX.Messages.MsgAutomationControl()
            loControl.AutomationID = loTask.AutomationID
            loControl.UserID = loTask.UserID
            loControl.Time = loCore.Host.RemoteTime()
            loControl.Control = DALLEDEX.Messages.AutomationControl.Dismiss
            loCore.Host.SendMessage(loControl, False)
            Assert.True(WaitFor(Function() Not loCore.Host.AlertData.AlertTasks.Any(Function(t) t.AutomationID = loTask.AutomationID AndAlso t.Flash)), "not dismissed")
            Assert.True(WaitFor(Function() Not loFlash.Enabled, 3000), "the flash timer still runs")
        Finally
            CloseWindows(loWindow, loManager)
        End Try
    End Sub

End Class
