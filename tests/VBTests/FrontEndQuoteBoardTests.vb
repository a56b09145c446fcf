Imports System.Windows.Forms
Imports DALLEDEX
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2
Imports Xunit
Imports VBTests.FrontEndSession

''' <summary>
''' 019 (the front-end), the quote board's own events: its market subscriptions, its row menu, the
''' styles and clicks of its rows and groups, its tab menu and its keyboard ticket, against the stand-in.
''' </summary>
Public Class FrontEndQuoteBoardTests

    Private Const ES As String = "XCME_Eq ES (M27)"
    Private Const NQ As String = "XCME_Eq NQ (M27)"
    Private Const ESCall As String = "XCME_EqOp ES (M27) C 5250"

    ''' <summary>Runs the check on a quote board open on the markets (a priced row each), closed after.</summary>
    Private Shared Sub WithBoard(ByVal psMarketIDs As String(), ByVal poCheck As Action(Of Form, Control, DALLEDEX.T4Grid.T4Grid))
        Dim loCore As Core = FrontEndSession.Core
        Dim loMarkets As New List(Of Market)
        For Each lsID As String In psMarketIDs
            Dim loLoader As MarketLoader = OnUi(Function() loCore.Host.MarketData.GetMarket(lsID.Split(" "c)(0).Substring(1), lsID.Split(" "c)(1), lsID, False))
            Assert.True(WaitFor(Function() loLoader.Complete AndAlso loLoader.Market IsNot Nothing), lsID & " not loaded")
            loMarkets.Add(loLoader.Market)
        Next
        Dim loForm As Form = OpenWindow("frmQuoteBoard", Sub() loCore.NewQuoteBoardWindow(loMarkets, Nothing))
        Try
            OnUi(Sub() loForm.Size = New System.Drawing.Size(900, 400))
            Dim loBoard As Control = Find(Of Control)(loForm, "qbGrid")
            Dim loGrid As DALLEDEX.T4Grid.T4Grid = CType(Member(loBoard, "pgMarkets"), DALLEDEX.T4Grid.T4Grid)
            Assert.True(WaitFor(Function() loGrid.Rows.Count = psMarketIDs.Length AndAlso loGrid.Rows.Cast(Of GridRow).All(Function(r) Not String.IsNullOrEmpty(r.GetCellDisplayValue("BestBidPrice")))), "rows without prices")
            poCheck(loForm, loBoard, loGrid)
        Finally
            OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>The grid row of the market.</summary>
    Private Shared Function RowOf(ByVal poGrid As DALLEDEX.T4Grid.T4Grid, ByVal psMarketID As String) As GridRow
        Return OnUi(Function() poGrid.Rows.Cast(Of GridRow).First(Function(r) CStr(r(39)) = psMarketID))
    End Function

    ''' <summary>A press and release of the button on the cell, as the grid gets them from the mouse (the pointer put there first).</summary>
    Private Shared Sub ClickCell(ByVal poGrid As DALLEDEX.T4Grid.T4Grid, ByVal poRow As GridRow, ByVal psColumn As String, ByVal peButton As MouseButtons)
        OnUi(Sub()
                 Dim loRect As System.Drawing.Rectangle = poGrid.GetCellRect(poRow, poGrid.Columns(psColumn))
                 Click(poGrid, New System.Drawing.Point(loRect.X + loRect.Width \ 2, loRect.Y + loRect.Height \ 2), peButton)
             End Sub)
    End Sub

    Private Shared Sub Click(ByVal poGrid As DALLEDEX.T4Grid.T4Grid, ByVal poAt As System.Drawing.Point, ByVal peButton As MouseButtons)
        Cursor.Position = poGrid.PointToScreen(poAt)
        Dim loArgs As New MouseEventArgs(peButton, 1, poAt.X, poAt.Y, 0)
        Raise(poGrid, "OnMouseDown", loArgs)
        Raise(poGrid, "OnMouseUp", loArgs)
    End Sub

    ''' <summary>A second tab, checked (the first tab's rows hide).</summary>
    Private Shared Sub AddTab(ByVal poBoard As Control)
        OnUi(Sub() CType(Member(poBoard, "CreateTab"), Reflection.MethodInfo).Invoke(poBoard, {"second", "Tab 2", True}))
    End Sub

    ''' <summary>
    ''' The board holds the depth of the markets its rows show: a row hidden on another tab lets its
    ''' market go, and takes it again when its tab shows.
    ''' </summary>
    <Fact>
    Public Sub QuoteBoard_SubscribesOnlyTheMarketsOfTheRowsItShows()
        WithBoard({NQ}, Sub(poForm, poBoard, poGrid)
                            Dim loMarket As Market = OnUi(Function() CType(RowOf(poGrid, NQ)(2), QuoteBoard.MarketGridRow).Market)
                            Assert.True(WaitFor(Function() loMarket.DepthBuffer <> DepthBuffer.None), "not subscribed")
                            Dim loFirstTab As ToolStripButton = OnUi(Function() CType(CType(Member(poBoard, "tsTabs"), ToolStrip).Items(0), ToolStripButton))
                            AddTab(poBoard)
                            Assert.True(WaitFor(Function() loMarket.DepthBuffer = DepthBuffer.None), "hidden row still subscribed")
                            OnUi(Sub() loFirstTab.Checked = True)
                            Assert.True(WaitFor(Function() loMarket.DepthBuffer <> DepthBuffer.None), "shown row not subscribed again")
                        End Sub)
    End Sub

    ''' <summary>
    ''' A right click on a row opens the row menu; its items act on that row: Trade Contract opens the
    ''' row's market, Option Board the call/put board of the future's options (its strikes listed) and of
    ''' an option's own contract, Remove takes the row off the board (and no later price brings it back).
    ''' </summary>
    <Fact>
    Public Sub QuoteBoard_RightClickOpensTheRowMenuWhoseItemsActOnThatRow()
        WithBoard({ES, NQ, ESCall}, Sub(poForm, poBoard, poGrid)
                                Dim loMenu As ContextMenuStrip = OnUi(Function() CType(Member(poBoard, "mnuContext"), ContextMenuStrip))
                                For Each lsRow As String In {ES, ESCall}
                                    ClickCell(poGrid, RowOf(poGrid, lsRow), "Contract", MouseButtons.Right)
                                    Assert.True(WaitFor(Function() loMenu.Visible), "no row menu")
                                    Dim loItem As ToolStripItem = OnUi(Function() CType(Member(poBoard, "mnuOptionBoard2"), ToolStripItem))
                                    Assert.True(OnUi(Function() loItem.Available), "no Option Board on " & lsRow)
                                    Dim loOptions As Form = OpenWindow("frmOptionBoardCallPut", Sub() loItem.PerformClick())
                                    Dim loStrikes As DALLEDEX.T4Grid.T4Grid = Find(Of DALLEDEX.T4Grid.T4Grid)(loOptions, "pgMarkets")
                                    Assert.True(WaitFor(Function() loStrikes.Rows.Count = 3), "no strikes on the board from " & lsRow)
                                    Assert.Contains("Options", OnUi(Function() loOptions.Text))
                                    OnUi(Sub()
                                             loOptions.Close()
                                             loMenu.Close()
                                         End Sub)
                                Next

                                ClickCell(poGrid, RowOf(poGrid, NQ), "Contract", MouseButtons.Right)
                                Assert.True(WaitFor(Function() loMenu.Visible), "no row menu")
                                Dim loContract As Form = OpenWindow("frmContract", Sub() CType(Member(poBoard, "mnuTradeMarket"), ToolStripItem).PerformClick())
                                Assert.Contains("Nasdaq", OnUi(Function() loContract.Text))
                                OnUi(Sub()
                                         loContract.Close()
                                         loMenu.Close()
                                     End Sub)

                                ClickCell(poGrid, RowOf(poGrid, NQ), "Contract", MouseButtons.Right)
                                Assert.True(WaitFor(Function() loMenu.Visible), "no row menu")
                                OnUi(Sub() CType(Member(poBoard, "mnuRemove"), ToolStripItem).PerformClick())
                                Assert.True(WaitFor(Function() poGrid.Rows.Count = 2), "row not removed")
                                Dim lsTrades As String = OnUi(Function() RowOf(poGrid, ES).GetCellDisplayValue("TotalTradedVolume"))
                                Assert.True(WaitFor(Function() RowOf(poGrid, ES).GetCellDisplayValue("TotalTradedVolume") <> lsTrades), "no trade")
                                Assert.Equal({ES, ESCall}, OnUi(Function() poGrid.Rows.Cast(Of GridRow).Select(Function(r) CStr(r(39))).OrderBy(Function(m) m, StringComparer.Ordinal).ToArray()))
                            End Sub)
    End Sub

    ''' <summary>
    ''' A selected row keeps its bid colour, highlighted, where the grid's selected-row style would
    ''' cover it; the net change shows in the trade's net-change colour.
    ''' </summary>
    <Fact>
    Public Sub QuoteBoard_SelectedRowKeepsItsPriceColoursAndNetChangeItsColour()
        WithBoard({NQ}, Sub(poForm, poBoard, poGrid)
                            ClickCell(poGrid, RowOf(poGrid, NQ), "Contract", MouseButtons.Left)
                            Assert.True(WaitFor(Function() RowOf(poGrid, NQ).IsSelected), "not selected")
                            OnUi(Sub()
                                     Dim loRow As GridRow = RowOf(poGrid, NQ)
                                     Assert.Equal(CType(Member(poBoard, "moBidPriceHighlightBackground"), System.Drawing.Color), loRow.GetCellDisplayStyle("BestBidPrice").BackColor)
                                     Dim loMarket As Market = CType(loRow(2), QuoteBoard.MarketGridRow).Market
                                     Assert.Equal(loMarket.GetTrade.NetChangeColor, loRow.GetCellDisplayStyle("NetChange").ForeColor)
                                 End Sub)
                        End Sub)
    End Sub

    ''' <summary>
    ''' Grouped by contract, a group header is drawn in its group's colour; a click on it collapses the
    ''' group, the workspace keeps it collapsed, and a second click expands it. After Clear Groups, a
    ''' group for one row holds that row alone.
    ''' </summary>
    <Fact>
    Public Sub QuoteBoard_GroupHeaderShowsItsColourAndAClickCollapsesIt()
        WithBoard({ES, NQ}, Sub(poForm, poBoard, poGrid)
                                OnUi(Sub() CType(Member(poBoard, "mnuGroupContract"), ToolStripItem).PerformClick())
                                Assert.True(WaitFor(Function() poGrid.Groups.Count() = 2), "not grouped")
                                ' The header above NQ's row, past its glyph and text.
                                Dim loHeader As System.Drawing.Point = OnUi(Function()
                                                                                Dim loRect As System.Drawing.Rectangle = poGrid.GetCellRect(RowOf(poGrid, NQ), poGrid.Columns("BestBidPrice"))
                                                                                Return New System.Drawing.Point(loRect.X + 5, loRect.Y - poGrid.GroupRowHeight \ 2)
                                                                            End Function)
                                OnUi(Sub()
                                         CType(Member(poBoard, "moGroupDefinitions"), Dictionary(Of Integer, RowGroup))(CInt(RowOf(poGrid, NQ)(42))).Color = System.Drawing.Color.Gold
                                         Assert.True(poGrid.ComputeHitInfo(loHeader).InGroupHeader)
                                         Using loBmp As New System.Drawing.Bitmap(poGrid.Width, poGrid.Height)
                                             poGrid.DrawToBitmap(loBmp, New System.Drawing.Rectangle(0, 0, poGrid.Width, poGrid.Height))
                                             Assert.Equal(System.Drawing.Color.Gold.ToArgb(), loBmp.GetPixel(loHeader.X, loHeader.Y).ToArgb())
                                         End Using
                                         Click(poGrid, loHeader, MouseButtons.Left)
                                     End Sub)
                                Dim loNQGroup As Func(Of Group) = Function() poGrid.Groups.First(Function(g) CStr(g.GroupRow(39)) = NQ)
                                Assert.True(WaitFor(Function() loNQGroup().GroupState = GroupState.Collapsed), "not collapsed")
                                Dim loDoc As New Xml.XmlDocument
                                Dim loNode As Xml.XmlNode = loDoc.AppendChild(loDoc.CreateElement("QuoteBoard"))
                                OnUi(Sub() CType(poForm, frmCore).SaveSettings(loNode))
                                Assert.NotNull(loNode.SelectSingleNode("Tab/Groups/Group[@collapsed='True']"))
                                OnUi(Sub() Click(poGrid, loHeader, MouseButtons.Left))
                                Assert.True(WaitFor(Function() loNQGroup().GroupState = GroupState.Expanded), "not expanded")

                                Dim loMenu As ContextMenuStrip = OnUi(Function() CType(Member(poBoard, "mnuContext"), ContextMenuStrip))
                                For Each lsItem As String In {"mnuRemoveGroups", "mnuGroupThisRow"}
                                    ClickCell(poGrid, RowOf(poGrid, NQ), "Contract", MouseButtons.Right)
                                    Assert.True(WaitFor(Function() loMenu.Visible), "no row menu")
                                    OnUi(Sub()
                                             CType(Member(poBoard, lsItem), ToolStripItem).PerformClick()
                                             loMenu.Close()
                                         End Sub)
                                    Assert.True(WaitFor(Function() If(lsItem = "mnuRemoveGroups", poGrid.GroupedColumns().Length = 0, poGrid.Groups.Count() = 2)), lsItem & " left " & OnUi(Function() poGrid.Groups.Count()) & " groups")
                                Next
                                Assert.Equal(1, OnUi(Function() loNQGroup().Rows.Count()))
                            End Sub)
    End Sub

    ''' <summary>
    ''' The tab menu acts on the tab under the mouse (it is checked; Remove is offered while another
    ''' tab remains) and stays closed off the tabs; the share button shows only while sharing is on.
    ''' </summary>
    <Fact>
    Public Sub QuoteBoard_TabMenuActsOnTheTabUnderTheMouseAndShareButtonFollowsSharing()
        WithBoard({NQ}, Sub(poForm, poBoard, poGrid)
                            Dim loShare As ToolStripItem = OnUi(Function() CType(Member(poBoard, "tsbWindowInfoShare"), ToolStripItem))
                            Assert.False(OnUi(Function() loShare.Available))
                            OnUi(Sub() CType(Member(poBoard, "moWindowInfoShareConfig"), WindowInfoShare.WindowInfoShareConfig).Enabled = True)
                            Assert.True(OnUi(Function() loShare.Available))

                            Dim loTabs As ToolStrip = OnUi(Function() CType(Member(poBoard, "tsTabs"), ToolStrip))
                            Dim loMenu As ContextMenuStrip = OnUi(Function() CType(Member(poBoard, "cmsTabs"), ContextMenuStrip))
                            AddTab(poBoard)
                            Dim loFirst As ToolStripButton = OnUi(Function() CType(loTabs.Items(0), ToolStripButton))
                            Assert.False(OnUi(Function() loFirst.Checked))
                            For Each loItem As ToolStripItem In {loFirst, OnUi(Function() loTabs.Items(loTabs.Items.Count - 1))}
                                OnUi(Sub()
                                         Dim loAt As New System.Drawing.Point(loItem.Bounds.X + loItem.Bounds.Width \ 2, loItem.Bounds.Y + loItem.Bounds.Height \ 2)
                                         Cursor.Position = loTabs.PointToScreen(loAt)
                                         loMenu.Show(loTabs, loAt)
                                     End Sub)
                                If loItem Is loFirst Then
                                    Assert.True(OnUi(Function() loMenu.Visible AndAlso loFirst.Checked AndAlso CType(Member(poBoard, "mnuRemoveTab"), ToolStripItem).Enabled))
                                    OnUi(Sub() loMenu.Close())
                                Else
                                    Assert.False(OnUi(Function() loMenu.Visible), "menu on the Add button")
                                End If
                            Next
                        End Sub)
    End Sub

    ''' <summary>
    ''' With the keyboard ticket on, the board always has a focused row: the first as the rows come,
    ''' and again when the board takes the focus; a price click fills the ticket, whose GTC and Queued
    ''' buttons make its order good till cancelled and queued, and whose account box shows the
    ''' alternate account picked on the board (SI-1002), the account its Submit sends the order to, clearing the ticket.
    ''' </summary>
    <Fact>
    Public Sub QuoteBoard_KeyboardTicketKeepsARowFocusedAndTakesGTCAndQueued()
        Dim loSettings As DALLEDEX.T4Screen2.Settings.Config.OrderTicketSettings = OnUi(Function() FrontEndSession.Core.Settings.OrderTicketSettings)
        Dim lbKeyboardTicket As Boolean = OnUi(Function() loSettings.KeyboardTicket)
        OnUi(Sub() loSettings.KeyboardTicket = True)
        Try
            WithBoard({ES, NQ}, Sub(poForm, poBoard, poGrid)
                                    Assert.True(WaitFor(Function() poGrid.FocusedRow IsNot Nothing), "no row focused as the rows came")
                                    OnUi(Sub()
                                             poGrid.ClearFocus()
                                             CType(poBoard, ContainerControl).ActiveControl = Nothing
                                             GetType(Control).GetMethod("OnGotFocus", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(poBoard, {EventArgs.Empty})
                                         End Sub)
                                    Assert.True(WaitFor(Function() poGrid.Focused AndAlso poGrid.FocusedRow IsNot Nothing), "no row focused with the board")
                                    Dim loAlternate As Account = OnUi(Function() FrontEndSession.Core.Host.AccountData.Accounts("00000000-0000-0000-0000-000000001002"))
                                    OnUi(Sub()
                                             CType(Member(poBoard, "moQuoteboardConfig"), QuoteBoard.Config.AccountsConfig).AlternateAccount = True
                                             CType(poBoard, QuoteBoard.QuoteBoardGrid).ApplyAccountsConfig()
                                             CType(Member(poBoard, "aaAltAccountPicker"), AltAccount).SelectAccount(loAlternate)
                                         End Sub)
                                    Assert.True(WaitFor(Function() CType(RowOf(poGrid, NQ)(2), QuoteBoard.MarketGridRow).Account Is loAlternate), "rows not on the alternate account")

                                    ClickCell(poGrid, RowOf(poGrid, NQ), "BestBidPrice", MouseButtons.Left)
                                    Dim loSubmit As OrderSubmit = Nothing
                                    Assert.True(WaitFor(Function()
                                                            loSubmit = CType(Member(poBoard, "moOrderTicketSubmit"), OrderSubmit)
                                                            Return loSubmit IsNot Nothing
                                                        End Function), "ticket not filled")
                                    Assert.StartsWith("SI-1002", OnUi(Function() CType(Member(poBoard, "cboAccount"), Control).Text))
                                    Assert.Same(loAlternate, OnUi(Function() CType(Member(poBoard, "GetTicketAccount"), Reflection.MethodInfo).Invoke(poBoard, Nothing)))
                                    OnUi(Sub()
                                             CType(Member(poBoard, "bcbGTC"), CheckBox).Checked = True
                                             CType(Member(poBoard, "bcbQueued"), CheckBox).Checked = True
                                             Assert.Equal(TimeType.GoodTillCancel, loSubmit(0).TimeType)
                                             Assert.Equal(ActivationType.Queue, loSubmit(0).Activation.Type)
                                         End Sub)
                                    ' Submit sends it on the alternate account and clears the ticket (it stayed filled for a second send).
                                    Dim loMarket As Market = loSubmit(0).Market
                                    Dim lfOrders = Function() OrdersOf(loAlternate, loMarket)
                                    Dim liBefore As Integer = lfOrders().Count
                                    Raise(Member(poBoard, "bbSubmit"), "OnClick", EventArgs.Empty)
                                    Assert.True(WaitFor(Function() lfOrders().Count > liBefore), "no order on SI-1002")
                                    Assert.Null(OnUi(Function() Member(poBoard, "moOrderTicketSubmit")))
                                    OnUi(Sub()
                                             Dim loRevise As OrderRevise = FrontEndSession.Core.Host.AccountData.OrderRevise()
                                             lfOrders().Where(Function(o) o.IsWorking OrElse o.Status = OrderStatus.Inactive).ToList().ForEach(Sub(o) loRevise.Add(o))
                                             If loRevise.Count > 0 Then loRevise.Pull()
                                         End Sub)
                                End Sub)
        Finally
            OnUi(Sub() loSettings.KeyboardTicket = lbKeyboardTicket)
        End Try
    End Sub

End Class
