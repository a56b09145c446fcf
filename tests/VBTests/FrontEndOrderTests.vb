Imports System.Windows.Forms
Imports DALLEDEX
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2
Imports Xunit
Imports VBTests.FrontEndSession

''' <summary>
''' 019 (the front-end), order windows: order book, fill book, order ticket, OCO ticket, queued
''' order ticket, order details, price confirm and order templates, opened as the program opens
''' them, against the stand-in (user trader, accounts SI-1001 and SI-1002, ES Jun27).
''' </summary>
Public Class FrontEndOrderTests

    Private Const ES As String = "XCME_Eq ES (M27)"
    Private Const Hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance

    ''' <summary>The ES Jun27 market (or the ES market named), loaded, with a book on both sides.</summary>
    Private Shared Function GetES(ByVal poCore As Core, Optional ByVal psMarketID As String = ES) As Market
        Dim loLoader As MarketLoader = FrontEndSession.OnUi(Function() poCore.Host.MarketData.GetMarket("CME_Eq", "ES", psMarketID, False))
        Assert.True(FrontEndSession.WaitFor(Function() loLoader.Complete AndAlso loLoader.Market IsNot Nothing), "ES not loaded")
        Dim loMarket As Market = loLoader.Market
        ' Held as the program's windows hold a book: each later re-check of the subscription keeps it.
        FrontEndSession.OnUi(Sub()
                                 RemoveHandler loMarket.MarketCheckSubscription, AddressOf KeepBook
                                 AddHandler loMarket.MarketCheckSubscription, AddressOf KeepBook
                                 loMarket.DepthSubscribe(DepthBuffer.Book_Trades, DepthLevels.All)
                             End Sub)
        Assert.True(FrontEndSession.WaitFor(Function()
                                                Dim loDepth As MarketDepth = loMarket.GetDepth()
                                                Return loDepth IsNot Nothing AndAlso loDepth.Bids.Count > 0 AndAlso loDepth.Offers.Count > 0
                                            End Function), "no ES book")
        Return loMarket
    End Function

    Private Shared Sub KeepBook(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)
        penDepthBuffer = poMarket.DepthSubscribeAtLeast(DepthBuffer.Book_Trades, penDepthBuffer)
        penDepthLevels = poMarket.DepthSubscribeAtLeast(DepthLevels.All, penDepthLevels)
    End Sub

    ''' <summary>A price the given ticks from the best bid (the best offer when the bid side is empty: other front-ends trade the same book).</summary>
    Private Shared Function NearMarket(ByVal poMarket As Market, ByVal piTicks As Integer) As Price
        Dim loPrice As Price = Nothing
        Assert.True(FrontEndSession.WaitFor(Function()
                                                Dim loDepth As MarketDepth = poMarket.GetDepth()
                                                If loDepth Is Nothing Then Return False
                                                If loDepth.Bids.Count > 0 Then
                                                    loPrice = loDepth.Bids.GetByIndex(0).Price.Value
                                                ElseIf loDepth.Offers.Count > 0 Then
                                                    loPrice = loDepth.Offers.GetByIndex(0).Price.Value
                                                Else
                                                    Return False
                                                End If
                                                Return True
                                            End Function), "no ES price " & FrontEndSession.OnUi(Function() If(poMarket.GetDepth() Is Nothing, "no depth", poMarket.GetDepth().Bids.Count & "/" & poMarket.GetDepth().Offers.Count)))
        Return loPrice.AddIncrements(poMarket, piTicks)
    End Function

    Private Shared Function GetAccount(ByVal poCore As Core, ByVal psAccountID As String) As Account
        Assert.True(FrontEndSession.WaitFor(Function() poCore.Host.AccountData.Accounts(psAccountID) IsNot Nothing), "no " & psAccountID)
        Return poCore.Host.AccountData.Accounts(psAccountID)
    End Function

    ''' <summary>A limit buy of ES the given ticks under the best bid (stays working), or at the market (piTicks Nothing: fills).</summary>
    Private Shared Function SendES(ByVal poCore As Core, ByVal poAccount As Account, ByVal poMarket As Market, ByVal piVolume As Integer, ByVal piTicksUnder As Integer?) As Order
        Dim loPrice As Price = If(piTicksUnder.HasValue, NearMarket(poMarket, -piTicksUnder.Value), Nothing)
        Dim loOrder As Order = FrontEndSession.OnUi(Function()
                                                        Dim loSubmit As OrderSubmit = poCore.Host.AccountData.OrderSubmit(OrderSource.Unknown)
                                                        If piTicksUnder.HasValue Then
                                                            loSubmit.Add(poAccount, poMarket, BuySell.Buy, PriceType.Limit, TimeType.Normal, piVolume, loPrice)
                                                        Else
                                                            loSubmit.Add(poAccount, poMarket, BuySell.Buy, PriceType.Market, TimeType.Normal, piVolume)
                                                        End If
                                                        Dim leResult As OrderSendResult = loSubmit.Submit()
                                                        Assert.True(leResult = OrderSendResult.Success, leResult.ToString & ": " & loSubmit.FirstMessageText)
                                                        Return loSubmit.SubmittedOrders(0)
                                                    End Function)
        If piTicksUnder.HasValue Then
            Assert.True(FrontEndSession.WaitFor(Function() loOrder.Status = OrderStatus.Working), "order not working")
        Else
            Assert.True(FrontEndSession.WaitFor(Function() loOrder.TotalFillVolume = piVolume), "order not filled")
        End If
        Return loOrder
    End Function


    Private Shared Sub Invoke(ByVal poObject As Object, ByVal psMethod As String, ParamArray paArgs() As Object)
        FrontEndSession.OnUi(Sub() poObject.GetType().GetMethod(psMethod, Hidden).Invoke(poObject, paArgs))
    End Sub

    Private Shared Sub PullIfWorking(ByVal poCore As Core, ByVal poOrder As Order)
        If poOrder Is Nothing OrElse Not poOrder.IsWorking Then Return
        FrontEndSession.OnUi(Sub()
                                 Dim loRevise As OrderRevise = poCore.Host.AccountData.OrderRevise()
                                 loRevise.Add(poOrder)
                                 loRevise.Pull()
                             End Sub)
    End Sub

    Private Shared Sub Click(ByVal poControl As Object)
        FrontEndSession.OnUi(Sub()
                                 If TypeOf poControl Is ToolStripItem Then
                                     CType(poControl, ToolStripItem).PerformClick()
                                 Else
                                     GetType(Control).GetMethod("OnClick", Hidden).Invoke(poControl, New Object() {EventArgs.Empty})
                                 End If
                             End Sub)
    End Sub

    ''' <summary>
    ''' The order book, opened as the main window's menu opens it (no view asked for: the All view),
    ''' lists the working ES order SI-1001 has; its context menu offers details, revise and pull; its
    ''' revise ticket, opened on the focused row, revises the volume and to the price typed (its
    ''' picker takes the decimal separator, and the minus sign of a spread priced below zero); in the Working view, Pull on
    ''' the toolbar pulls what the view shows and the order leaves the view.
    ''' </summary>
    <Fact>
    Public Sub OrderBook_ListsWorkingOrders_ReviseTicketRevises_PullPulls()
        Dim loCore As Core = FrontEndSession.Core
        Dim loAccount As Account = GetAccount(loCore, "00000000-0000-0000-0000-000000001001")
        Dim loMarket As Market = GetES(loCore)
        Dim loOrder As Order = SendES(loCore, loAccount, loMarket, 3, 30)
        Dim loSpreadOrder As Order = Nothing
        Dim loForm As Form = OpenWindow("frmOrderBook", Sub() loCore.NewOrderbookWindow(Nothing, "", T4Screen2.OrderBook.OrderBookGrid.OrderViewType.Undefined))
        Dim loGrid As Object = Member(loForm, "obOrderBookGrid")
        Dim loRows As T4Grid.T4Grid = CType(Member(loGrid, "pgOrders"), T4Grid.T4Grid)
        Assert.Equal(T4Screen2.OrderBook.OrderBookGrid.OrderViewType.All, CType(Member(loGrid, "OrderView"), T4Screen2.OrderBook.OrderBookGrid.OrderViewType))
        Try
            Assert.True(FrontEndSession.WaitFor(Function() loRows.FindRow(loOrder.UniqueID) IsNot Nothing), "working order not listed")

            FrontEndSession.OnUi(Sub() loRows.FocusRow(loRows.FindRow(loOrder.UniqueID)))
            ' The context menu on a working order offers its details, revise and pull.
            Invoke(loGrid, "mnuContext_Opening", Nothing, New System.ComponentModel.CancelEventArgs())
            Assert.True(FrontEndSession.OnUi(Function() {"mnuDetails", "mnuRevise", "mnuPull"}.All(Function(n) CType(Member(loGrid, n), ToolStripItem).Available)), "the context menu hides the order's commands")
            Invoke(loGrid, "OpenReviseTicket")
            Assert.True(FrontEndSession.OnUi(Function() CType(Member(loGrid, "pnlTicket"), Control).Visible), "revise ticket not open")
            FrontEndSession.OnUi(Sub() CType(Member(loGrid, "numVol"), NumPicker2).Value = 5)
            ' A price typed with its decimal separator is the price sent.
            Dim loTyped As Price = loOrder.CurrentLimitPrice.Value.AddIncrements(loMarket, -1)
            FrontEndSession.TypeInto(CType(Member(Member(loGrid, "numPrice"), "txtValue"), TextBoxBase), loTyped.Value.ToString("F" & loMarket.Decimals))
            Invoke(loGrid, "ReviseFromTicket")
            Assert.True(FrontEndSession.WaitFor(Function() loOrder.CurrentVolume = 5), "volume not revised")
            Assert.Equal(CType(loTyped, Price?), loOrder.CurrentLimitPrice)

            ' The ES Jun27-Sep27 spread is priced below zero (near - far): a price typed with its minus sign is the price sent.
            Dim loSpread As Market = GetES(loCore, "XCME_Eq ES (M27-U27)")
            loSpreadOrder = SendES(loCore, loAccount, loSpread, 1, 30)
            Assert.True(FrontEndSession.WaitFor(Function() loRows.FindRow(loSpreadOrder.UniqueID) IsNot Nothing), "working spread order not listed")
            FrontEndSession.OnUi(Sub() loRows.FocusRow(loRows.FindRow(loSpreadOrder.UniqueID)))
            Invoke(loGrid, "OpenReviseTicket")
            Dim loBelowZero As Price = loSpreadOrder.CurrentLimitPrice.Value.AddIncrements(loSpread, -1)
            Assert.True(loBelowZero.Value < 0, "the spread is not priced below zero: " & loBelowZero.ToString())
            FrontEndSession.TypeInto(CType(Member(Member(loGrid, "numPrice"), "txtValue"), TextBoxBase), loBelowZero.Value.ToString("F" & loSpread.Decimals))
            Invoke(loGrid, "ReviseFromTicket")
            Assert.True(FrontEndSession.WaitFor(Function() loSpreadOrder.CurrentLimitPrice.Equals(CType(loBelowZero, Price?))), "spread order not revised to the typed price: " & loSpreadOrder.CurrentLimitPrice.ToString())

            FrontEndSession.OnUi(Sub() loGrid.GetType().GetProperty("OrderView").SetValue(loGrid, T4Screen2.OrderBook.OrderBookGrid.OrderViewType.Working))
            Assert.True(FrontEndSession.WaitFor(Function() loRows.FindRow(loOrder.UniqueID) IsNot Nothing), "working order not in the Working view")
            Click(Member(loGrid, "tsbPull"))
            Assert.True(FrontEndSession.WaitFor(Function() loOrder.Status <> OrderStatus.Working), "order not pulled")
            Assert.True(FrontEndSession.WaitFor(Function() loRows.FindRow(loOrder.UniqueID) Is Nothing), "pulled order still in the Working view")
        Finally
            PullIfWorking(loCore, loOrder)
            PullIfWorking(loCore, loSpreadOrder)
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>The rows of a grid as their values (every row, groups aside).</summary>
    Private Shared Function RowValues(ByVal poGrid As T4Grid.T4Grid, ByVal piIndex As Integer) As List(Of Object)
        Return FrontEndSession.OnUi(Function()
                                        Dim loValues As New List(Of Object)
                                        For liRow As Integer = 0 To poGrid.Rows.Count - 1
                                            loValues.Add(poGrid.Rows(liRow)(piIndex))
                                        Next
                                        Return loValues
                                    End Function)
    End Function

    ''' <summary>
    ''' The order book's views keep the orders their rules select: a filled order shows in Filled
    ''' and not in Canceled, a pulled order without fills in Canceled and not in Filled, and neither
    ''' in Working.
    ''' </summary>
    <Fact>
    Public Sub OrderBook_ViewsSelectFilledCanceledAndWorkingOrders()
        Dim loCore As Core = FrontEndSession.Core
        Dim loAccount As Account = GetAccount(loCore, "00000000-0000-0000-0000-000000001002")
        Dim loMarket As Market = GetES(loCore)
        Dim loFilled As Order = SendES(loCore, loAccount, loMarket, 1, Nothing)
        Dim loPulled As Order = SendES(loCore, loAccount, loMarket, 2, 40)
        PullIfWorking(loCore, loPulled)
        Assert.True(FrontEndSession.WaitFor(Function() Not loPulled.IsWorking), "order not pulled")
        Dim loForm As Form = OpenWindow("frmOrderBook", Sub() loCore.NewOrderbookWindow(Nothing, "00000000-0000-0000-0000-000000001002", T4Screen2.OrderBook.OrderBookGrid.OrderViewType.Filled))
        Dim loGrid As Object = Member(loForm, "obOrderBookGrid")
        Dim loRows As T4Grid.T4Grid = CType(Member(loGrid, "pgOrders"), T4Grid.T4Grid)
        Dim loShows = Function(peView As T4Screen2.OrderBook.OrderBookGrid.OrderViewType, poOrder As Order) FrontEndSession.OnUi(Function()
                                                                                                                                      loGrid.GetType().GetProperty("OrderView").SetValue(loGrid, peView)
                                                                                                                                      Return loRows.FindRow(poOrder.UniqueID) IsNot Nothing
                                                                                                                                  End Function)
        Try
            Assert.True(loShows(T4Screen2.OrderBook.OrderBookGrid.OrderViewType.Filled, loFilled), "filled order not in Filled")
            Assert.False(loShows(T4Screen2.OrderBook.OrderBookGrid.OrderViewType.Filled, loPulled), "pulled order in Filled")
            Assert.True(loShows(T4Screen2.OrderBook.OrderBookGrid.OrderViewType.Canceled, loPulled), "pulled order not in Canceled")
            Assert.False(loShows(T4Screen2.OrderBook.OrderBookGrid.OrderViewType.Canceled, loFilled), "filled order in Canceled")
            Assert.False(loShows(T4Screen2.OrderBook.OrderBookGrid.OrderViewType.Working, loPulled) OrElse loShows(T4Screen2.OrderBook.OrderBookGrid.OrderViewType.Working, loFilled), "done order in Working")
        Finally
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' Runs the check on the order book of SI-1002 (All view: its grid control and the grid) with a
    ''' working ES buy of the volume, pulled when the check is done, and closes the order book.
    ''' </summary>
    Private Shared Sub OnOrderBook(ByVal piVolume As Integer, ByVal poCheck As Action(Of Core, Order, Object, T4Grid.T4Grid))
        Dim loCore As Core = FrontEndSession.Core
        Dim loOrder As Order = SendES(loCore, GetAccount(loCore, "00000000-0000-0000-0000-000000001002"), GetES(loCore), piVolume, 30)
        Dim loForm As Form = OpenWindow("frmOrderBook", Sub() loCore.NewOrderbookWindow(Nothing, "00000000-0000-0000-0000-000000001002", T4Screen2.OrderBook.OrderBookGrid.OrderViewType.All))
        Dim loGrid As Object = Member(loForm, "obOrderBookGrid")
        Try
            poCheck(loCore, loOrder, loGrid, CType(Member(loGrid, "pgOrders"), T4Grid.T4Grid))
        Finally
            PullIfWorking(loCore, loOrder)
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>Focuses the order's row once it is listed and lets the context menu set its items for it.</summary>
    Private Shared Sub MenuOn(ByVal poGrid As Object, ByVal poRows As T4Grid.T4Grid, ByVal poOrder As Order)
        Assert.True(FrontEndSession.WaitFor(Function() poRows.FindRow(poOrder.UniqueID) IsNot Nothing), "order not listed")
        FrontEndSession.OnUi(Sub() poRows.FocusRow(poRows.FindRow(poOrder.UniqueID)))
        Invoke(poGrid, "mnuContext_Opening", Nothing, New System.ComponentModel.CancelEventArgs())
    End Sub

    Private Shared Function Offered(ByVal poGrid As Object, ByVal psItem As String) As Boolean
        Return FrontEndSession.OnUi(Function() CType(Member(poGrid, psItem), ToolStripItem).Available)
    End Function

    ''' <summary>Answered by the stand-in (no response pending) and queued there: held out of the market by a Queue activation.</summary>
    Private Shared Function Queued(ByVal poOrder As Order) As Boolean
        Return poOrder.ResponsePending = Messages.ResponsePending.None AndAlso poOrder.Status = OrderStatus.Inactive AndAlso poOrder.Activation.Type = ActivationType.Queue
    End Function

    ''' <summary>
    ''' The order book's queued-order commands against the stand-in's queue: Working to Queued takes
    ''' a partly filled order out of the market (Inactive, a Queue activation, its fill kept); on it
    ''' Manage Queued Order lists it in the queued order ticket and Bust Filled Queued hands it to the
    ''' ticket's Bust, which ends it; a working order queued and activated is working again.
    ''' </summary>
    <Fact>
    Public Sub OrderBook_QueuedOrderCommands_QueueManageBustAndActivate()
        OnOrderBook(1, Sub(poCore, poOrder, poGrid, poRows)
                           Dim loAccount As Account = GetAccount(poCore, "00000000-0000-0000-0000-000000001002")
                           Dim loMarket As Market = GetES(poCore)
                           Dim loFilled As Order = Nothing
                           ' A buy of 60 at the best offer (a level holds 50 at most) is partly filled and the rest
                           ' works until the book comes down to it: it is queued at once, again when the book was quicker.
                           For liTry As Integer = 1 To 8
                               Dim loOffer As Price = FrontEndSession.OnUi(Function() loMarket.GetDepth().Offers.GetByIndex(0).Price.Value)
                               Dim loTry As Order = FrontEndSession.OnUi(Function()
                                                                             Dim loSubmit As OrderSubmit = poCore.Host.AccountData.OrderSubmit(OrderSource.Unknown)
                                                                             loSubmit.Add(loAccount, loMarket, BuySell.Buy, PriceType.Limit, TimeType.Normal, 60, loOffer)
                                                                             loSubmit.Submit()
                                                                             Return loSubmit.SubmittedOrders(0)
                                                                         End Function)
                               FrontEndSession.WaitFor(Function() loTry.TotalFillVolume > 0 AndAlso poRows.FindRow(loTry.UniqueID) IsNot Nothing, 3000)
                               If loTry.IsWorking AndAlso loTry.TotalFillVolume > 0 Then
                                   MenuOn(poGrid, poRows, loTry)
                                   Click(Member(poGrid, "mnuWorkingToQueued"))
                                   FrontEndSession.WaitFor(Function() loTry.ResponsePending = Messages.ResponsePending.None AndAlso Not loTry.IsWorking, 5000)
                                   If Queued(loTry) Then loFilled = loTry : Exit For
                               End If
                               PullIfWorking(poCore, loTry)
                           Next
                           Assert.True(loFilled IsNot Nothing, "no partly filled order queued")
                           Assert.Equal(0, loFilled.WorkingVolume)
                           Assert.True(loFilled.TotalFillVolume > 0, "the queued order's fill is gone")

                           MenuOn(poGrid, poRows, loFilled)
                           Assert.True({"mnuActivateQueuedOrder", "mnuManageQueuedOrder", "mnuBustFilledQueued"}.All(Function(n) Offered(poGrid, n)), "queued commands not offered")
                           Assert.False(Offered(poGrid, "mnuWorkingToQueued"), "Working to Queued offered on a queued order")
                           Click(Member(poGrid, "mnuManageQueuedOrder"))
                           Dim loTicket As Form = CType(Member(poGrid, "mfrmQueuedOrderTicket"), Form)
                           Dim loBody As Object = Member(loTicket, "qotTicket")
                           Dim loListed = Function() FrontEndSession.OnUi(Function() loTicket.Visible AndAlso CType(Member(loBody, "lvOrders"), ListView).Items.Count = 1)
                           Dim loRelease = Function() FrontEndSession.OnUi(Function() CType(Member(loBody, "btnRelease"), Control).Visible)
                           Assert.True(loListed() AndAlso loRelease(), "queued order not in the ticket to release")
                           Click(Member(loBody, "btnClose"))
                           Click(Member(poGrid, "mnuBustFilledQueued"))
                           Assert.True(loListed() AndAlso Not loRelease(), "filled queued order not in the ticket to bust")
                           Click(Member(loBody, "btnPull"))
                           Assert.True(FrontEndSession.WaitFor(Function() loFilled.Status = OrderStatus.Finished), "busted order not ended")

                           MenuOn(poGrid, poRows, poOrder)
                           Assert.False(Offered(poGrid, "mnuActivateQueuedOrder") OrElse Offered(poGrid, "mnuBustFilledQueued"), "queued commands offered on a working order")
                           Click(Member(poGrid, "mnuWorkingToQueued"))
                           Assert.True(FrontEndSession.WaitFor(Function() Queued(poOrder)), "order not queued")
                           MenuOn(poGrid, poRows, poOrder)
                           Assert.False(Offered(poGrid, "mnuBustFilledQueued"), "Bust offered on a queued order without fills")
                           Click(Member(poGrid, "mnuActivateQueuedOrder"))
                           Assert.True(FrontEndSession.WaitFor(Function() poOrder.IsWorking AndAlso poOrder.WorkingVolume = 1), "queued order not activated")
                       End Sub)
    End Sub

    ''' <summary>
    ''' The keyboard in the order book follows the focus: with the revise ticket open, a digit typed
    ''' while its price has the focus stays there, one typed while the grid has it goes to the
    ''' ticket's volume (the next one after it); the focus given to the order book goes on to that volume.
    ''' </summary>
    <Fact>
    Public Sub OrderBook_KeyboardFollowsTheFocus()
        OnOrderBook(2, Sub(poCore, poOrder, poGrid, poRows)
                           Dim loVol As NumPicker2 = CType(Member(poGrid, "numVol"), NumPicker2)
                           ' (the form passes each key typed to the grid's TicketOnKeyPress: True lets the key go on)
                           Dim loKey = Function(pcKey As Char) FrontEndSession.OnUi(Function() CBool(poGrid.GetType().GetMethod("TicketOnKeyPress", Hidden).Invoke(poGrid, {New KeyPressEventArgs(pcKey)})))
                           MenuOn(poGrid, poRows, poOrder)
                           Invoke(poGrid, "OpenReviseTicket")
                           Assert.Equal(2D, FrontEndSession.OnUi(Function() loVol.Value))
                           FrontEndSession.OnUi(Sub()
                                                    poRows.Focus()
                                                    CType(Member(poGrid, "numPrice"), Control).Focus()
                                                End Sub)
                           Assert.True(loKey("7"c), "a digit typed in the price was taken from it")
                           Assert.Equal(2D, FrontEndSession.OnUi(Function() loVol.Value))
                           FrontEndSession.OnUi(Sub() poRows.Focus())
                           Assert.False(loKey("7"c), "a digit typed in the grid did not go to the ticket")
                           Assert.Equal(7D, FrontEndSession.OnUi(Function() loVol.Value))
                           Assert.Equal(1, FrontEndSession.OnUi(Function() CType(Member(loVol, "txtValue"), TextBox).SelectionStart))
                           Assert.True(loKey("5"c), "the next digit did not go on into the volume")
                           Assert.Equal(7D, FrontEndSession.OnUi(Function() loVol.Value))
                           ' (the grid has the focus, then the order book control itself is given it)
                           FrontEndSession.OnUi(Sub()
                                                    poRows.Focus()
                                                    GetType(Control).GetMethod("OnGotFocus", Hidden).Invoke(poGrid, {EventArgs.Empty})
                                                End Sub)
                           Assert.True(FrontEndSession.OnUi(Function() loVol.ContainsFocus), "the order book's focus not on the ticket's volume")
                       End Sub)
    End Sub

    ''' <summary>
    ''' The order book's tabs and cells: a click on the tabs clears the grid's selection, the header
    ''' grows with the tabs' font; the time shows the time of day (no fill yet: no first-fill time)
    ''' and the expiry a date.
    ''' </summary>
    <Fact>
    Public Sub OrderBook_TabsClearTheSelectionAndSizeTheHeader_CellsFormatTimesAndExpiry()
        OnOrderBook(1, Sub(poCore, poOrder, poGrid, poRows)
                           Dim loTabs As Control = CType(Member(poGrid, "ddTabs"), Control)
                           Dim loHeader As Control = CType(Member(poGrid, "pnlHeader"), Control)
                           Dim loText = Function(peColumn As T4Screen2.OrderBook.OrderBookGrid.OColDataIndex) FrontEndSession.OnUi(Function()
                                                                                                                                       Dim loData As Object = GetType(T4Grid.GridRow).GetProperty("DataRow", Hidden).GetValue(poRows.FindRow(poOrder.UniqueID))
                                                                                                                                       Return CStr(GetType(T4Grid.T4Grid).GetMethod("FormattedCellValue", Hidden).Invoke(poRows, {loData, poRows.Columns(peColumn.ToString)}))
                                                                                                                                   End Function)
                           Assert.True(FrontEndSession.WaitFor(Function() poRows.FindRow(poOrder.UniqueID) IsNot Nothing), "order not listed")
                           FrontEndSession.OnUi(Sub() poRows.SelectRows(poRows.FindRow(poOrder.UniqueID)))
                           Assert.Single(FrontEndSession.OnUi(Function() poRows.SelectedRows()))
                           ' (the mouse let go over a tab's button: the strip raises its MouseUp)
                           FrontEndSession.OnUi(Sub()
                                                    Dim loTab As Control = CType(Member(loTabs, "pnlContainer"), Control).Controls.Cast(Of Control).First(Function(c) c.GetType().Name = "DropDownTab")
                                                    GetType(Control).GetMethod("OnMouseUp", Hidden).Invoke(Member(loTab, "brbRadio"), {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
                                                End Sub)
                           Assert.Empty(FrontEndSession.OnUi(Function() poRows.SelectedRows()))
                           FrontEndSession.OnUi(Sub() loTabs.Font = New Drawing.Font(loTabs.Font.FontFamily, 18))
                           Assert.True(FrontEndSession.WaitFor(Function() loTabs.Height > 20 AndAlso loHeader.Height = loTabs.Height), "header " & loHeader.Height & " for tabs " & loTabs.Height)

                           Assert.Equal(poOrder.Time.ToString("h:mm:ss.fff tt"), loText(T4Screen2.OrderBook.OrderBookGrid.OColDataIndex.Time))
                           Assert.Equal("", loText(T4Screen2.OrderBook.OrderBookGrid.OColDataIndex.FirstFillTime))
                           Assert.Equal("18 Jun 2027", loText(T4Screen2.OrderBook.OrderBookGrid.OColDataIndex.ExpiryDate))
                       End Sub)
    End Sub

    ''' <summary>
    ''' The fill book of SI-1002 lists a market order's fill (one row per order and fill price, with
    ''' the filled volume); Details on the focused fill opens the order details with its trade.
    ''' </summary>
    <Fact>
    Public Sub FillBook_ListsTheFill_DetailsShowItsTrade()
        Dim loCore As Core = FrontEndSession.Core
        Dim loAccount As Account = GetAccount(loCore, "00000000-0000-0000-0000-000000001002")
        Dim loMarket As Market = GetES(loCore)
        Dim loForm As Form = OpenWindow("frmFillBook", Sub() loCore.NewFillbookWindow(Nothing, "00000000-0000-0000-0000-000000001002"))
        Dim loGrid As Object = Member(loForm, "obFillBookGrid")
        Dim loRows As T4Grid.T4Grid = CType(Member(loGrid, "pgFills"), T4Grid.T4Grid)
        Dim loOrder As Order = SendES(loCore, loAccount, loMarket, 2, Nothing)
        For Each loOld As Form In FrontEndSession.OpenForms("frmOrderDetails")
            FrontEndSession.OnUi(Sub() loOld.Close())
        Next
        Try
            Assert.True(FrontEndSession.WaitFor(Function() RowValues(loRows, 15).Contains(loOrder.UniqueID)), "fill not listed")
            ' (the two lots can fill at two prices, one row each)
            Dim liFilled As Integer
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    liFilled = FrontEndSession.OnUi(Function() Enumerable.Range(0, loRows.Rows.Count).Where(Function(i) Equals(loRows.Rows(i)(15), loOrder.UniqueID)).Sum(Function(i) CInt(loRows.Rows(i)(10))))
                                                    Return liFilled = 2
                                                End Function), "filled volume listed: " & liFilled)
            ' The order's first row on screen once all its fills are in, found where it is at each use (a later fill's row,
            ' of this order or another, moves the rows; Rows holds them in the order they were added, VisibleRows as shown).
            Dim lfFirstRow As Func(Of T4Grid.GridRow) = Function() loRows.Rows.VisibleRows.Cast(Of T4Grid.GridRow).First(Function(r) Equals(r(15), loOrder.UniqueID))
            ' The order's fills are grouped under its group row, and the count shows the groups.
            Assert.True(FrontEndSession.WaitFor(Function() lfFirstRow().StartsGroup = 0), "the order's first row starts no group")
            Assert.True(FrontEndSession.WaitFor(Function() CStr(FrontEndSession.OnUi(Function() CType(Member(loGrid, "lblCount"), Control).Text)) <> "0"), "count reads 0")

            FrontEndSession.OnUi(Sub() loRows.FocusRow(lfFirstRow()))
            Click(Member(loGrid, "mnuDetails"))
            Dim loDetails As Form = Nothing
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    loDetails = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "frmOrderDetails" AndAlso f.Visible)
                                                    Return loDetails IsNot Nothing
                                                End Function), "order details not open")
            Dim loTrades As T4Grid.T4Grid = CType(Member(loDetails, "pgTrades"), T4Grid.T4Grid)
            Assert.True(FrontEndSession.WaitFor(Function() loTrades.Rows.Count > 0), "order details without the trade")
            Dim loHistory As T4Grid.T4Grid = CType(Member(loDetails, "pgHistory"), T4Grid.T4Grid)
            Assert.True(FrontEndSession.WaitFor(Function() loHistory.Rows.Count > 0), "order details without the order's history")
            FrontEndSession.OnUi(Sub() loDetails.Close())
        Finally
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>The visible order ticket (frmOrderTicket) once the call has put its orders in it and it shows.</summary>
    Private Shared Function WaitForTicket(ByVal psMode As String) As Form
        Dim loTicket As Form = Nothing
        Assert.True(FrontEndSession.WaitFor(Function()
                                                loTicket = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "frmOrderTicket" AndAlso f.Visible AndAlso f.Text.StartsWith(psMode))
                                                Return loTicket IsNot Nothing AndAlso CType(Member(Member(loTicket, "otTicket"), "lvOrders"), ListView).Items.Count > 0
                                            End Function), "no " & psMode & " ticket with the order")
        Assert.True(FrontEndSession.WaitFor(Function() IsViewable(loTicket)), psMode & " ticket visible but not on the screen")
        Return loTicket
    End Function

    ''' <summary>
    ''' The fill book's day filter: a fill of today stays under Current and leaves under Previous;
    ''' unchecking the filter shows every day again.
    ''' </summary>
    <Fact>
    Public Sub FillBook_DayFilterKeepsTodaysFillsUnderCurrentOnly()
        Dim loCore As Core = FrontEndSession.Core
        Dim loAccount As Account = GetAccount(loCore, "00000000-0000-0000-0000-000000001002")
        Dim loMarket As Market = GetES(loCore)
        Dim loOrder As Order = SendES(loCore, loAccount, loMarket, 1, Nothing)
        Dim loForm As Form = OpenWindow("frmFillBook", Sub() loCore.NewFillbookWindow(Nothing, "00000000-0000-0000-0000-000000001002"))
        Dim loGrid As Object = Member(loForm, "obFillBookGrid")
        Dim loRows As T4Grid.T4Grid = CType(Member(loGrid, "pgFills"), T4Grid.T4Grid)
        Dim loDay As DropDownLabelCheckBox = CType(Member(loGrid, "ddcbDay"), DropDownLabelCheckBox)
        Dim loListed = Function() RowValues(loRows, 15).Contains(loOrder.UniqueID)
        Try
            Assert.True(FrontEndSession.WaitFor(loListed), "fill not listed")
            FrontEndSession.OnUi(Sub() loDay.SelectItem("Previous", True))
            Assert.True(FrontEndSession.WaitFor(Function() Not loListed()), "today's fill listed under Previous")
            FrontEndSession.OnUi(Sub() loDay.SelectItem("Current", True))
            Assert.True(FrontEndSession.WaitFor(loListed), "today's fill not listed under Current")
            FrontEndSession.OnUi(Sub() loDay.Checked = False)
            Assert.True(FrontEndSession.WaitFor(loListed), "fill not listed with the filter off")
        Finally
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' The fill book's Save to Excel writes the fills it shows into the workbook the save dialog
    ''' names (the header row, then each order's group row and its fill row). Saved under German
    ''' settings (comma decimals), as a user there saves.
    ''' </summary>
    <Fact>
    Public Sub FillBook_SaveToExcelWritesTheFills()
        Dim loCore As Core = FrontEndSession.Core
        Dim loAccount As Account = GetAccount(loCore, "00000000-0000-0000-0000-000000001002")
        Dim loMarket As Market = GetES(loCore)
        Dim loOrder As Order = SendES(loCore, loAccount, loMarket, 1, Nothing)
        Dim loForm As Form = OpenWindow("frmFillBook", Sub() loCore.NewFillbookWindow(Nothing, "00000000-0000-0000-0000-000000001002"))
        Dim loGrid As Object = Member(loForm, "obFillBookGrid")
        Dim loRows As T4Grid.T4Grid = CType(Member(loGrid, "pgFills"), T4Grid.T4Grid)
        Dim lsFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "FrontEndOrderTests_" & Guid.NewGuid().ToString("N") & ".xlsx")
        Dim loCulture As Globalization.CultureInfo = FrontEndSession.OnUi(Function() Threading.Thread.CurrentThread.CurrentCulture)
        Try
            Assert.True(FrontEndSession.WaitFor(Function() RowValues(loRows, 15).Contains(loOrder.UniqueID)), "fill not listed")
            Dim loTools As ToolStripItem = CType(Member(loGrid, "tssbTools"), ToolStripItem)
            FrontEndSession.OnUi(Sub()
                                     loTools.Tag = "Excel"
                                     Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
                                     ' The save dialog is modal: started after this call returns.
                                     loForm.BeginInvoke(New Action(Sub() loGrid.GetType().GetMethod("ToolClick", Hidden).Invoke(loGrid, New Object() {loTools, EventArgs.Empty})))
                                 End Sub)
            Dim loDialog As Form = Nothing
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    loDialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso f.Modal AndAlso f IsNot loForm)
                                                    Return loDialog IsNot Nothing
                                                End Function), "no save dialog")
            ' Mono's dialog lists its folder on a thread of its own, which then hands the list to the dialog's window: Save
            ' pressed before that closes the window, and the hand-over, with no window left, ends the test run. Saved, as a
            ' user saves, once the folder is listed.
            Dim loView As Control = FrontEndSession.OnUi(Function() AllControls(loDialog).First(Function(c) c.GetType().Name = "MWFFileView"))
            Assert.True(CType(Member(Member(loView, "vfs"), "worker"), Threading.Thread).Join(20000), "the save dialog did not list its folder")
            FrontEndSession.OnUi(Sub()
                                     Dim loName As Control = AllControls(loDialog).First(Function(c) TypeOf c Is ComboBox AndAlso c.Text.StartsWith("Fills"))
                                     loName.Text = lsFile
                                     Dim loSave As Button = AllControls(loDialog).OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = "Save")
                                     loSave.PerformClick()
                                 End Sub)
            Assert.True(FrontEndSession.WaitFor(Function() IO.File.Exists(lsFile) AndAlso Application.OpenForms.Cast(Of Form).All(Function(f) f IsNot loDialog OrElse Not f.Visible)), "no workbook written")
            Using loZip As New IO.Compression.ZipArchive(IO.File.OpenRead(lsFile))
                Using loReader As New IO.StreamReader(loZip.GetEntry("xl/worksheets/sheet1.xml").Open())
                    Dim lsSheet As String = loReader.ReadToEnd()
                    Assert.Contains(">Fill Volume<", lsSheet)
                    Assert.Contains(">SI-1002<", lsSheet)
                    ' The fills' cells in the right-aligned Fill Volume column are right-aligned in the workbook too.
                    Dim loNs As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
                    Dim loSheetRows = XDocument.Parse(lsSheet).Descendants(loNs + "row").Select(Function(r) r.Elements(loNs + "c").ToList()).ToList()
                    Dim liColumn As Integer = loSheetRows(0).FindIndex(Function(c) c.Value = "Fill Volume")
                    Using loStyles As New IO.StreamReader(loZip.GetEntry("xl/styles.xml").Open())
                        Dim loFormats = XDocument.Parse(loStyles.ReadToEnd()).Descendants(loNs + "cellXfs").Elements(loNs + "xf").ToList()
                        Dim loCells = loSheetRows.Skip(1).Where(Function(r) r.Count = loSheetRows(0).Count AndAlso r(liColumn).Value <> "").Select(Function(r) r(liColumn)).ToList()
                        Assert.NotEmpty(loCells)
                        Assert.All(loCells, Sub(c) Assert.Equal("right", CStr(loFormats(CInt(c.Attribute("s"))).Element(loNs + "alignment").Attribute("horizontal"))))
                    End Using
                    ' The prices, shown with a decimal comma, are numbers in the file's own form (a decimal point).
                    Dim liPrice As Integer = loSheetRows(0).FindIndex(Function(c) c.Value = "Price")
                    Dim loPricedRows = loSheetRows.Skip(1).Where(Function(r) r.Count = loSheetRows(0).Count AndAlso r(liPrice).Value <> "").ToList()
                    Dim loPrices = loPricedRows.Select(Function(r) r(liPrice)).ToList()
                    Assert.NotEmpty(loPrices)
                    Assert.All(loPrices, Sub(c)
                                             Assert.Equal("n", CStr(c.Attribute("t")))
                                             Assert.Matches("^[0-9]+(\.[0-9]+)?$", c.Value)
                                         End Sub)
                    ' The fill times are text and keep the point before their milliseconds (the German group separator).
                    Dim liTime As Integer = loSheetRows(0).FindIndex(Function(c) c.Value = "First Fill")
                    Assert.All(loPricedRows, Sub(r) Assert.Matches("^[0-9]{1,2}:[0-9]{2}:[0-9]{2}\.[0-9]{3}", r(liTime).Value))
                End Using
            End Using
        Finally
            FrontEndSession.OnUi(Sub() Threading.Thread.CurrentThread.CurrentCulture = loCulture)
            FrontEndSession.OnUi(Sub() loForm.Close())
            If IO.File.Exists(lsFile) Then IO.File.Delete(lsFile)
        End Try
    End Sub

    Friend Shared Function AllControls(ByVal poParent As Control) As IEnumerable(Of Control)
        Return poParent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>
    ''' The order ticket: a new order handed to it (Core.NewOrderDialog, as the boards do) is shown,
    ''' a volume typed into its box and Submit sends it; the working order handed back for revision
    ''' (Core.ReviseOrderDialog, as the order book's Revise does) shows the same ticket again on the
    ''' screen, and is revised by Submit to the volume typed there too.
    ''' </summary>
    <Fact>
    Public Sub OrderTicket_SubmitsTheNewOrderAndRevisesIt()
        Dim loCore As Core = FrontEndSession.Core
        Dim loAccount As Account = GetAccount(loCore, "00000000-0000-0000-0000-000000001001")
        Dim loMarket As Market = GetES(loCore)
        Dim loOrder As Order = Nothing
        ' The tickets open through the main window's thread, once it is shown (Application.Run).
        FrontEndSession.OnUi(Sub() loCore.Forms.MainForm.Show())
        Dim loPrice As Price = NearMarket(loMarket, -25)
        Try
            FrontEndSession.OnUi(Sub()
                                     Dim loSubmit As OrderSubmit = loCore.Host.AccountData.OrderSubmit(OrderSource.Screen)
                                     loSubmit.Add(loAccount, loMarket, BuySell.Buy, PriceType.Limit, TimeType.Normal, 1, loPrice)
                                     loCore.NewOrderDialog(loSubmit)
                                 End Sub)
            Dim loTicket As Form = WaitForTicket("New Orders")
            Dim loBody As Object = Member(loTicket, "otTicket")
            TypeVolume(loBody, "4")
            Dim loBefore As HashSet(Of String) = New HashSet(Of String)(FrontEndSession.OrdersOf(loAccount, loMarket).Select(Function(o) o.UniqueID))
            Click(Member(loBody, "btnSubmit"))
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    loOrder = FrontEndSession.OrdersOf(loAccount, loMarket).FirstOrDefault(Function(o) Not loBefore.Contains(o.UniqueID) AndAlso o.IsWorking AndAlso o.CurrentVolume = 4)
                                                    Return loOrder IsNot Nothing
                                                End Function), "ticket's order not working")
            Assert.False(FrontEndSession.OnUi(Function() loTicket.Visible), "ticket still open after Submit")

            FrontEndSession.OnUi(Sub()
                                     Dim loRevise As OrderRevise = loCore.Host.AccountData.OrderRevise()
                                     loRevise.Add(loOrder)
                                     loCore.ReviseOrderDialog(loRevise)
                                 End Sub)
            loTicket = WaitForTicket("Revise Orders")
            loBody = Member(loTicket, "otTicket")
            ' The limit's up arrow moves it one tick.
            TypeVolume(loBody, "6")
            FrontEndSession.OnUi(Sub() CType(Member(loBody, "numLimit"), NumericUpDown).UpButton())
            Click(Member(loBody, "btnSubmit"))
            Assert.True(FrontEndSession.WaitFor(Function() loOrder.CurrentVolume = 6), "order not revised")
            Assert.Equal(CType(loPrice.AddIncrements(loMarket, 1), Price?), loOrder.CurrentLimitPrice)
        Finally
            PullIfWorking(loCore, loOrder)
        End Try
    End Sub

    ''' <summary>Types the volume into the order ticket's volume box, then leaves the box (as a click on Submit does).</summary>
    Private Shared Sub TypeVolume(ByVal poBody As Object, ByVal psVolume As String)
        Dim loBox As TextBoxBase = FrontEndSession.OnUi(Function() CType(Member(poBody, "numVolume"), NumericUpDown).Controls.OfType(Of TextBoxBase).Single())
        FrontEndSession.TypeInto(loBox, psVolume)
        FrontEndSession.Raise(loBox, "OnLostFocus", EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The OCO ticket (the one the workspace load makes): an OCO from a clicked buy becomes a buy
    ''' limit under the market and a buy stop over it, sent as one OCO by Submit; the limit's fill
    ''' cancels the stop.
    ''' </summary>
    <Fact>
    Public Sub OCOTicket_SubmitsTheLimitAndStopAsOneOCO()
        Dim loCore As Core = FrontEndSession.Core
        Dim loAccount As Account = GetAccount(loCore, "00000000-0000-0000-0000-000000001001")
        Dim loMarket As Market = GetES(loCore)
        FrontEndSession.OnUi(Sub() loCore.Forms.MainForm.Show())
        Dim loForm As frmOCOOrderTicket = CType(Member(loCore, "moOCOOrderTicket"), frmOCOOrderTicket)
        Assert.NotNull(loForm)
        Dim loBody As Object = Member(loForm, "lotTicket")
        Dim loLimit As Price = Nothing, loStop As Price = Nothing
        Dim loBefore As HashSet(Of String) = New HashSet(Of String)(FrontEndSession.OrdersOf(loAccount, loMarket).Select(Function(o) o.UniqueID))
        loLimit = NearMarket(loMarket, -20)
        loStop = NearMarket(loMarket, 40)
        FrontEndSession.OnUi(Sub()
                                 Dim loSubmit As OrderSubmit = loCore.Host.AccountData.OrderSubmit(OrderSource.Screen)
                                 loSubmit.Add(loAccount, loMarket, BuySell.Buy, PriceType.Limit, TimeType.Normal, 1, loLimit)
                                 loForm.NewOCO(loSubmit)
                             End Sub)
        Dim loNew As List(Of Order) = Nothing
        Try
            Assert.True(FrontEndSession.OnUi(Function() loForm.Visible), "OCO ticket not shown")
            FrontEndSession.OnUi(Sub()
                                     CType(Member(loBody, "numLimitPrice"), NumPicker2).Value = loLimit.Value
                                     CType(Member(loBody, "numStopStopPrice"), NumPicker2).Value = loStop.Value
                                 End Sub)
            Assert.True(FrontEndSession.OnUi(Function() CType(Member(loBody, "btnSubmit"), Control).Enabled), "OCO not valid: " & FrontEndSession.OnUi(Function() CType(Member(loBody, "lblStopSummary"), Control).Text))
            Assert.Equal(OrderLink.OCO, CType(Member(loBody, "moSubmit"), OrderSubmit).OrderLink)
            Click(Member(loBody, "btnSubmit"))
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    loNew = FrontEndSession.OrdersOf(loAccount, loMarket).Where(Function(o) Not loBefore.Contains(o.UniqueID) AndAlso o.IsWorking).ToList()
                                                    Return loNew.Count = 2
                                                End Function), "the OCO pair not working")
            Dim loLimitOrder As Order = loNew.Single(Function(o) o.PriceType = PriceType.Limit)
            Dim loStopOrder As Order = loNew.Single(Function(o) o.PriceType = PriceType.StopMarket)
            Assert.Equal(CType(loLimit, Price?), loLimitOrder.CurrentLimitPrice)
            Assert.Equal(CType(loStop, Price?), loStopOrder.CurrentStopPrice)
            Assert.True(FrontEndSession.WaitFor(Function() Not loForm.Visible), "OCO ticket still shown after Submit")
            ' A fill of one cancels the other: the limit revised up to the best offer fills.
            Dim loOffer As Price = FrontEndSession.OnUi(Function() loMarket.GetDepth().Offers.GetByIndex(0).Price.Value)
            FrontEndSession.OnUi(Sub()
                                     Dim loRevise As OrderRevise = loCore.Host.AccountData.OrderRevise()
                                     loRevise.Add(loLimitOrder, 1, loOffer, Nothing, Nothing, Nothing, 0, 0)
                                     loRevise.Revise()
                                 End Sub)
            Assert.True(FrontEndSession.WaitFor(Function() Not loLimitOrder.IsWorking AndAlso Not loStopOrder.IsWorking), "the stop still working after the limit filled")
        Finally
            If loNew IsNot Nothing Then loNew.ForEach(Sub(o) PullIfWorking(loCore, o))
            FrontEndSession.OnUi(Sub() loForm.Hide())
        End Try
    End Sub

    ''' <summary>
    ''' The OCO ticket the workspace load makes (the main window shown) and its body, with a clicked
    ''' order to start from: a buy of one ES lot for SI-1001, 20 ticks under the market.
    ''' </summary>
    Private Shared Function OCOTicket(ByRef poBody As Object, ByRef poClicked As OrderSubmit) As frmOCOOrderTicket
        Dim loCore As Core = FrontEndSession.Core
        Dim loAccount As Account = GetAccount(loCore, "00000000-0000-0000-0000-000000001001")
        Dim loMarket As Market = GetES(loCore)
        Dim loPrice As Price = NearMarket(loMarket, -20)
        poClicked = FrontEndSession.OnUi(Function()
                                             Dim loSubmit As OrderSubmit = loCore.Host.AccountData.OrderSubmit(OrderSource.Screen)
                                             loSubmit.Add(loAccount, loMarket, BuySell.Buy, PriceType.Limit, TimeType.Day, 1, loPrice)
                                             loCore.Forms.MainForm.Show()
                                             Return loSubmit
                                         End Function)
        Dim loForm As frmOCOOrderTicket = CType(Member(loCore, "moOCOOrderTicket"), frmOCOOrderTicket)
        poBody = Member(loForm, "lotTicket")
        Return loForm
    End Function

    ''' <summary>The orders of the OCO ticket's new OCO or AutoOCO.</summary>
    Private Shared Function TicketOrders(ByVal poBody As Object) As OrderSubmitAction()
        Return FrontEndSession.OnUi(Function() CType(Member(poBody, "moSubmit"), OrderSubmit).Cast(Of OrderSubmitAction).ToArray())
    End Function

    ''' <summary>
    ''' The OCO ticket's fields go into its orders as they change: a volume typed into its box (no
    ''' Enter, the box not left) sets every order's volume, a price stepped in a price box its
    ''' order's price; on an AutoOCO the trigger's price goes into the trigger order, and the held
    ''' orders keep no volume of their own.
    ''' </summary>
    <Fact>
    Public Sub OCOTicket_TypedVolumeAndPricesGoIntoItsOrders()
        Dim loBody As Object = Nothing, loClicked As OrderSubmit = Nothing
        Dim loForm As frmOCOOrderTicket = OCOTicket(loBody, loClicked)
        Dim loMarket As Market = loClicked(0).Market
        Dim loPrice As Price = loClicked(0).LimitPrice.Value
        Dim loVolume As TextBoxBase = CType(Member(Member(loBody, "numVolume"), "txtValue"), TextBoxBase)
        Try
            FrontEndSession.OnUi(Sub() loForm.NewOCO(loClicked))
            FrontEndSession.TypeInto(loVolume, "3")
            FrontEndSession.OnUi(Sub()
                                     CType(Member(loBody, "numLimitPrice"), NumPicker2).ValueAsPrice = loPrice.AddIncrements(loMarket, -2)
                                     CType(Member(loBody, "numStopStopPrice"), NumPicker2).ValueAsPrice = loPrice.AddIncrements(loMarket, 30)
                                 End Sub)
            Dim laOCO As OrderSubmitAction() = TicketOrders(loBody)
            Assert.True(laOCO.All(Function(a) a.Volume = 3), "typed volume not in the orders")
            Assert.Equal(CType(loPrice.AddIncrements(loMarket, -2), Price?), laOCO.Single(Function(a) a.PriceType = PriceType.Limit).LimitPrice)
            Assert.Equal(CType(loPrice.AddIncrements(loMarket, 30), Price?), laOCO.Single(Function(a) a.PriceType = PriceType.StopMarket).StopPrice)

            FrontEndSession.OnUi(Sub() loForm.NewAutoOCO(loClicked))
            FrontEndSession.TypeInto(loVolume, "2")
            FrontEndSession.OnUi(Sub() CType(Member(loBody, "numTriggerLimitPrice"), NumPicker2).ValueAsPrice = loPrice.AddIncrements(loMarket, -4))
            Dim laAuto As OrderSubmitAction() = TicketOrders(loBody)
            Dim loTrigger As OrderSubmitAction = laAuto.Single(Function(a) a.Activation.Type <> ActivationType.Hold)
            Assert.Equal(2, loTrigger.Volume)
            Assert.Equal(CType(loPrice.AddIncrements(loMarket, -4), Price?), loTrigger.LimitPrice)
            Assert.True(laAuto.Where(Function(a) a IsNot loTrigger).All(Function(a) a.Volume = 0), "held orders took the volume")
        Finally
            FrontEndSession.OnUi(Sub() loForm.Hide())
        End Try
    End Sub

    ''' <summary>
    ''' The OCO ticket's choices change its orders: side and open / close go into every order, the
    ''' stop type makes the stop a stop limit; on an AutoOCO the trigger's type changes the trigger,
    ''' and a side change puts the held orders on the other side.
    ''' </summary>
    <Fact>
    Public Sub OCOTicket_SideOpenCloseAndPriceTypesChangeItsOrders()
        Dim loBody As Object = Nothing, loClicked As OrderSubmit = Nothing
        Dim loForm As frmOCOOrderTicket = OCOTicket(loBody, loClicked)
        Try
            FrontEndSession.OnUi(Sub()
                                     loForm.NewOCO(loClicked)
                                     CType(Member(loBody, "c1cBuySell"), ComboBox).SelectedItem = BuySell.Sell
                                     CType(Member(loBody, "c1cOpenClose"), ComboBox).SelectedItem = OpenClose.IsNotApplicable
                                     CType(Member(loBody, "ddStopPriceType"), DropDownTabStrip2).SelectItem("Stop Limit")
                                 End Sub)
            Dim laOCO As OrderSubmitAction() = TicketOrders(loBody)
            Assert.True(laOCO.All(Function(a) a.BuySell = BuySell.Sell AndAlso a.OpenClose = OpenClose.IsNotApplicable), "side or open / close not in the orders")
            Assert.Equal(PriceType.StopLimit, laOCO.Single(Function(a) a.IsStop).PriceType)

            FrontEndSession.OnUi(Sub()
                                     loForm.NewAutoOCO(loClicked)
                                     CType(Member(loBody, "ddTriggerPriceType"), DropDownTabStrip2).SelectItem("Stop")
                                     CType(Member(loBody, "c1cBuySell"), ComboBox).SelectedItem = BuySell.Sell
                                 End Sub)
            Dim laAuto As OrderSubmitAction() = TicketOrders(loBody)
            Dim loTrigger As OrderSubmitAction = laAuto.Single(Function(a) a.Activation.Type <> ActivationType.Hold)
            Assert.Equal(PriceType.StopMarket, loTrigger.PriceType)
            Assert.Equal(BuySell.Sell, loTrigger.BuySell)
            Assert.True(laAuto.Where(Function(a) a IsNot loTrigger).All(Function(a) a.BuySell = BuySell.Buy), "held orders not on the other side")
        Finally
            FrontEndSession.OnUi(Sub() loForm.Hide())
        End Try
    End Sub

    ''' <summary>
    ''' A revise of an order of an OCO (Core.ReviseOrderDialog, as the order book's Revise does)
    ''' opens the OCO ticket on it and the order linked with it, sized to show both price rows above
    ''' its buttons; a volume typed there and Submit revise both.
    ''' </summary>
    <Fact>
    Public Sub OCOTicket_OpensOnTheReviseOfAnOCOOrderAndRevisesBothOrders()
        Dim loBody As Object = Nothing, loClicked As OrderSubmit = Nothing
        Dim loForm As frmOCOOrderTicket = OCOTicket(loBody, loClicked)
        Dim loCore As Core = FrontEndSession.Core
        Dim loMarket As Market = loClicked(0).Market
        Dim loStop As Price = NearMarket(loMarket, 40)
        Dim loOrders As List(Of Order) = FrontEndSession.OnUi(Function()
                                                                  Dim loSubmit As OrderSubmit = loCore.Host.AccountData.OrderSubmit(OrderSource.Screen)
                                                                  loSubmit.OrderLink = OrderLink.OCO
                                                                  loSubmit.Add(loClicked(0).Account, loMarket, BuySell.Buy, PriceType.Limit, TimeType.Day, 1, loClicked(0).LimitPrice)
                                                                  loSubmit.Add(loClicked(0).Account, loMarket, BuySell.Buy, PriceType.StopMarket, TimeType.Day, 1, Nothing, loStop)
                                                                  Assert.Equal(OrderSendResult.Success, loSubmit.Submit())
                                                                  Return loSubmit.SubmittedOrders.Cast(Of Order).ToList()
                                                              End Function)
        Try
            Assert.True(FrontEndSession.WaitFor(Function() loOrders.All(Function(o) o.IsWorking AndAlso o.OrderLink = OrderLink.OCO)), "the OCO pair not working")
            ' Begun, not waited for: a revise the ticket refuses tells so in a modal message.
            FrontEndSession.OnUi(Sub()
                                     Dim loRevise As OrderRevise = loCore.Host.AccountData.OrderRevise()
                                     loRevise.Add(loOrders(0))
                                     loCore.Forms.MainForm.BeginInvoke(New Action(Sub() loCore.ReviseOrderDialog(loRevise)))
                                 End Sub)
            Assert.True(FrontEndSession.WaitFor(Function() loForm.Visible AndAlso loForm.Mode = OrderTicketMode.ReviseOrders), "OCO ticket not shown")
            Assert.Equal(CType(loStop, Price?), FrontEndSession.OnUi(Function() CType(Member(loBody, "numStopStopPrice"), NumPicker2).ValueAsPrice))
            For Each lsPrice As String In {"numLimitPrice", "numStopStopPrice"}
                Dim loPrice As Control = CType(Member(loBody, lsPrice), Control)
                Dim loButtons As Control = CType(Member(loBody, "pnlButtons"), Control)
                Assert.True(FrontEndSession.OnUi(Function() loPrice.RectangleToScreen(loPrice.ClientRectangle).Bottom <= loButtons.RectangleToScreen(loButtons.ClientRectangle).Top), lsPrice & " under the buttons: form " & FrontEndSession.OnUi(Function() loForm.Size.ToString()))
            Next
            FrontEndSession.TypeInto(CType(Member(Member(loBody, "numVolume"), "txtValue"), TextBoxBase), "2")
            Click(Member(loBody, "btnSubmit"))
            Assert.True(FrontEndSession.WaitFor(Function() loOrders.All(Function(o) o.CurrentVolume = 2)), "the OCO pair not revised")
        Finally
            loOrders.ForEach(Sub(o) PullIfWorking(loCore, o))
            FrontEndSession.OnUi(Sub() loForm.Hide())
        End Try
    End Sub

    ''' <summary>
    ''' The queued order ticket lists the orders handed to it, each ticked, and Pull pulls the
    ''' ticked ones and hides the ticket (Release, which sends queued orders to the market, is not
    ''' clicked here: the order handed to it is a working one).
    ''' </summary>
    <Fact>
    Public Sub QueuedOrderTicket_ListsTheOrdersAndPullPullsThem()
        Dim loCore As Core = FrontEndSession.Core
        Dim loAccount As Account = GetAccount(loCore, "00000000-0000-0000-0000-000000001002")
        Dim loMarket As Market = GetES(loCore)
        Dim loOrder As Order = SendES(loCore, loAccount, loMarket, 1, 35)
        Dim loForm As frmQueuedOrderTicket = Nothing
        Try
            FrontEndSession.OnUi(Sub()
                                     loForm = New frmQueuedOrderTicket(New WindowStartupParams(T4ClientWindow.Undefined, Nothing))
                                     loForm.Reset(loCore.Forms.MainForm)
                                     Dim loRevise As OrderRevise = loCore.Host.AccountData.OrderRevise()
                                     loRevise.Add(loOrder)
                                     loForm.ReviseOrder(loRevise)
                                 End Sub)
            Dim loBody As Object = Member(loForm, "qotTicket")
            Dim loList As ListView = CType(Member(loBody, "lvOrders"), ListView)
            Assert.True(FrontEndSession.OnUi(Function() loForm.Visible AndAlso loList.Items.Count = 1 AndAlso loList.Items(0).Checked), "order not listed")
            Click(Member(loBody, "btnPull"))
            Assert.True(FrontEndSession.WaitFor(Function() Not loOrder.IsWorking), "order not pulled")
            Assert.False(FrontEndSession.OnUi(Function() loForm.Visible), "ticket still shown after Pull")
        Finally
            PullIfWorking(loCore, loOrder)
            If loForm IsNot Nothing Then FrontEndSession.OnUi(Sub() loForm.Dispose())
        End Try
    End Sub

    ''' <summary>
    ''' The price confirmation (Dialogs.PriceConfirm, as the option sheet's click with confirm on
    ''' calls it) shows a ladder of prices around the clicked one; clicking a row sends the order
    ''' at that row's price with the ladder's volume and closes the ladder.
    ''' </summary>
    <Fact>
    Public Sub PriceConfirm_ClickedRowSendsTheOrderAtItsPrice()
        Dim loCore As Core = FrontEndSession.Core
        Dim loAccount As Account = GetAccount(loCore, "00000000-0000-0000-0000-000000001002")
        Dim loMarket As Market = GetES(loCore)
        FrontEndSession.OnUi(Sub() loCore.Forms.MainForm.Show())
        Dim loPrice As Price = NearMarket(loMarket, -30)
        Dim loSubmit As OrderSubmit = Nothing
        FrontEndSession.OnUi(Sub()
                                 loSubmit = loCore.Host.AccountData.OrderSubmit(OrderSource.Screen)
                                 loSubmit.Add(loAccount, loMarket, BuySell.Buy, PriceType.Limit, TimeType.Day, 1, loPrice)
                                 ' Modal: started after this call returns.
                                 loCore.Forms.MainForm.BeginInvoke(New Action(Sub() T4Screen2.Dialogs.PriceConfirm(loCore.Forms.MainForm, loMarket, loPrice, New Drawing.Rectangle(300, 300, 60, 18), loSubmit, 3, Nothing, False, True)))
                             End Sub)
        Dim loForm As Form = Nothing
        Dim loOrder As Order = Nothing
        Try
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    loForm = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "frmPriceConfirm" AndAlso f.Visible)
                                                    Return loForm IsNot Nothing
                                                End Function), "price ladder not shown")
            Dim loTarget As Price = loPrice.AddIncrements(loMarket, -1)
            Dim loRow As ToolStripItem = FrontEndSession.OnUi(Function() CType(Member(loForm, "tsPrices"), ToolStrip).Items.Cast(Of ToolStripItem).FirstOrDefault(Function(i) TypeOf i.Tag Is Price AndAlso CType(i.Tag, Price) = loTarget))
            Assert.True(loRow IsNot Nothing, "no ladder row one tick under the clicked price")
            FrontEndSession.OnUi(Sub() CType(Member(loForm, "numVolume"), NumPicker2).Value = 3)
            Invoke(loForm, "PriceMouseDown", loRow, EventArgs.Empty)
            Invoke(loForm, "PriceMouseUp", loRow, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
            Assert.True(FrontEndSession.WaitFor(Function() loSubmit.SubmittedOrders.Count = 1 AndAlso loSubmit.SubmittedOrders(0).IsWorking), "order not sent from the ladder")
            loOrder = loSubmit.SubmittedOrders(0)
            Assert.Equal(CType(loTarget, Price?), loOrder.CurrentLimitPrice)
            Assert.Equal(3, loOrder.CurrentVolume)
            Assert.True(FrontEndSession.WaitFor(Function() Not loForm.Visible), "ladder still shown")
        Finally
            PullIfWorking(loCore, loOrder)
            If loForm IsNot Nothing AndAlso FrontEndSession.OnUi(Function() loForm.Visible) Then FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' The order template builder (the volume pad's Edit Template): New with the batch kind adds a
    ''' batch template to the list, named after its kind; with its legs entered, Ok keeps it in the
    ''' template manager and hands its ID back to the pad.
    ''' </summary>
    <Fact>
    Public Sub TemplateBuilder_NewTemplateIsKeptAndHandedBack()
        Dim loCore As Core = FrontEndSession.Core
        Dim loMarket As Market = GetES(loCore)
        Dim lsSelected As String = Nothing
        Dim loOwner As Form = Nothing
        Dim loBuilder As Form = Nothing
        Dim loTemplate As APIPlus.OrderTemplates.Templates.OrderSubmissionTemplateBase = Nothing
        Try
            loBuilder = FrontEndSession.OnUi(Function()
                                                 loOwner = New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Drawing.Point(100, 100)}
                                                 Dim loButton As New BetterButton2
                                                 loOwner.Controls.Add(loButton)
                                                 loOwner.Show()
                                                 Return CType(OrderTemplateManagement.frmTemplateBuilder.Display(loButton, loMarket, "", Sub(id) lsSelected = id), Form)
                                             End Function)
            Assert.True(FrontEndSession.OnUi(Function() loBuilder IsNot Nothing AndAlso loBuilder.Visible), "template builder not shown")
            Dim loCombo As ComboBox = CType(Member(loBuilder, "cboTemplate"), ComboBox)
            Dim liBefore As Integer = FrontEndSession.OnUi(Function() loCombo.Items.Count)

            FrontEndSession.OnUi(Sub() loBuilder.BeginInvoke(New Action(Sub() Click(Member(loBuilder, "bbNew")))))
            Dim loAdd As Form = Nothing
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    loAdd = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "frmAddTemplate" AndAlso f.Visible)
                                                    Return loAdd IsNot Nothing
                                                End Function), "template kinds not offered")
            ' The batch (multi-item) kind.
            FrontEndSession.OnUi(Sub() CType(Member(loAdd, "cboBatchType"), ComboBox).SelectedIndex = 1)
            FrontEndSession.OnUi(Sub() loAdd.BeginInvoke(New Action(Sub() Click(Member(loAdd, "bbApply")))))
            Assert.True(FrontEndSession.WaitFor(Function() loCombo.Items.Count = liBefore + 1), "no new template listed")
            loTemplate = FrontEndSession.OnUi(Function() CType(loCombo.SelectedItem, APIPlus.OrderTemplates.Templates.OrderSubmissionTemplateBase))
            Assert.NotNull(loTemplate)
            Assert.Equal(OrderTemplateType.Batch, loTemplate.TemplateType)
            Assert.StartsWith("Batch (", loTemplate.Name)
            ' Its legs, as the price-level grid enters them: 2 bought at the clicked price, 1 two levels under.
            FrontEndSession.OnUi(Sub()
                                     loTemplate.Update(2, BuySell.Buy, 0, 0, PriceType.Limit, TimeType.Day)
                                     loTemplate.Update(1, BuySell.Buy, -2, 0, PriceType.Limit, TimeType.Day)
                                 End Sub)

            Click(Member(loBuilder, "bbApply"))
            Assert.True(FrontEndSession.WaitFor(Function() lsSelected = loTemplate.UniqueID), "template not handed back: " & FrontEndSession.OnUi(Function() loTemplate.Name))
            Dim loKept As APIPlus.OrderTemplates.Templates.OrderSubmissionTemplateBase = Nothing
            Assert.True(APIPlus.OrderTemplates.OrderTemplateManager.Instance.Templates.TryGetValue(loTemplate.UniqueID, loKept))
            Assert.False(FrontEndSession.OnUi(Function() loBuilder.Visible), "builder still shown after Ok")
        Finally
            If loTemplate IsNot Nothing Then FrontEndSession.OnUi(Sub() APIPlus.OrderTemplates.OrderTemplateManager.Instance.Templates.Remove(loTemplate))
            If loBuilder IsNot Nothing Then FrontEndSession.OnUi(Sub() loBuilder.Close())
            If loOwner IsNot Nothing Then FrontEndSession.OnUi(Sub() loOwner.Dispose())
        End Try
    End Sub

    ''' <summary>
    ''' The contract window on ES for the account, with its Trading settings' "Trading Enabled" and
    ''' "Contract Ticket" on and its Ticket settings' third volume 4 (as the workspace keeps them), and
    ''' the ticket it shows, once its pickers track the best bid and offer of the book.
    ''' </summary>
    Private Shared Function HostTicket(ByVal poMarket As Market, ByVal psAccountID As String) As ContractTicket
        Dim loNode As Xml.XmlElement = New Xml.XmlDocument().CreateElement("Contract")
        loNode.SetAttribute("TradingEnabled", "True")
        loNode.SetAttribute("ContractTicketEnabled", "True")
        loNode.SetAttribute("TradeVolume3", "4")
        Dim loForm As Form = FrontEndSession.OpenWindow("frmContract", Sub() FrontEndSession.Core.NewContractWindow(loNode, poMarket.Contract, ES, psAccountID))
        Dim loTicket As ContractTicket = Nothing
        Assert.True(FrontEndSession.WaitFor(Function()
                                                loTicket = CType(Member(loForm, "ctTicket"), ContractTicket)
                                                Dim loDepth As MarketDepth = poMarket.GetDepth()
                                                Return loTicket IsNot Nothing AndAlso loTicket.Parent Is loForm AndAlso loDepth IsNot Nothing AndAlso
                                                       Not loDepth.BestBid.IsEmpty AndAlso Not loDepth.BestOffer.IsEmpty AndAlso
                                                       CType(Member(loTicket, "npBuyPrice"), NumPicker2).ValueAsPrice.Equals(loDepth.BestBid.Price) AndAlso
                                                       CType(Member(loTicket, "npSellPrice"), NumPicker2).ValueAsPrice.Equals(loDepth.BestOffer.Price)
                                            End Function), "the window shows no ticket, or its pickers do not track the best bid and offer")
        Return loTicket
    End Function

    ''' <summary>A press (Down) or release (Up) of the mouse button on the control, at the point.</summary>
    Private Shared Sub Mouse(ByVal poControl As Object, ByVal psUpDown As String, ByVal peButton As MouseButtons, Optional ByVal poAt As Drawing.Point = Nothing)
        FrontEndSession.Raise(poControl, "OnMouse" & psUpDown, New MouseEventArgs(peButton, 1, poAt.X, poAt.Y, 0))
    End Sub

    ''' <summary>
    ''' The contract window's ticket: its pickers track the best bid and offer as the book moves, and a
    ''' price put in a picker is told as the bid / offer price. Its trade buttons act as they come up,
    ''' or as they go down with mouse-down trading on, once a press either way, and the window sends
    ''' what they ask: a limit at the picker's price for the button's volume (the third as the Ticket
    ''' settings have it), a pull of the side's working orders, and for Buy, which gives no volume,
    ''' the pad's volume (none for a volume of 0). With "Trading Enabled" off the ticket is gone.
    ''' </summary>
    <Fact>
    Public Sub ContractTicket_PickersTrackTheBook_TheWindowSendsWhatItsButtonsAsk()
        Dim loCore As Core = FrontEndSession.Core
        Dim loAccount As Account = GetAccount(loCore, "00000000-0000-0000-0000-000000001002")
        Dim loMarket As Market = GetES(loCore)
        Dim loOrders As New List(Of Order)
        Dim loOnAdded = Sub(a As Account, p As Position, o As OrderList.UpdateList)
                            SyncLock loOrders
                                For Each loOrder As Order In o
                                    If loOrder.Market Is loMarket Then loOrders.Add(loOrder)
                                Next
                            End SyncLock
                        End Sub
        ' The orders sent so far (they are added on the API's thread).
        Dim Sent = Function() As String()
                       SyncLock loOrders
                           Return loOrders.Select(Function(o) o.BuySell.ToString() & " " & o.PriceType.ToString() & " " & o.CurrentVolume & " " & o.CurrentLimitPrice.ToString()).ToArray()
                       End SyncLock
                   End Function
        Dim loTicket As ContractTicket = HostTicket(loMarket, loAccount.AccountID)
        Dim loForm As Form = FrontEndSession.OnUi(Function() loTicket.FindForm())
        Dim loPad As VolumeButtons = CType(Member(loForm, "vbPad"), VolumeButtons)
        Dim loAsked As New List(Of String)
        Dim loTold As New List(Of String)
        AddHandler loTicket.SubmitOrder, Sub(s As BuySell, p As Price?, b As MouseButtons, v As Integer) loAsked.Add(s.ToString() & " " & p.ToString() & " " & b.ToString() & " " & v)
        AddHandler loTicket.PullAllOrders, Sub(s As BuySell, b As MouseButtons) loAsked.Add("Pull " & s.ToString() & " " & b.ToString())
        AddHandler loTicket.BidPriceChanged, Sub(p As Price?) loTold.Add("Bid " & p.ToString())
        AddHandler loTicket.OfferPriceChanged, Sub(p As Price?) loTold.Add("Offer " & p.ToString())
        AddHandler loAccount.OrderAdded, loOnAdded
        Dim lbMouseDownTrading As Boolean = APIPlus.Settings.MouseDownTrading
        Try
            ' Tracking follows the book: the buy picker takes the next best bid, and tells it.
            Dim loFirst As Price? = FrontEndSession.OnUi(Function() CType(Member(loTicket, "npBuyPrice"), NumPicker2).ValueAsPrice)
            Dim loNext As Price? = Nothing
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    loNext = loMarket.GetDepth().BestBid.Price
                                                    Return Not loNext.Equals(loFirst) AndAlso CType(Member(loTicket, "npBuyPrice"), NumPicker2).ValueAsPrice.Equals(loNext)
                                                End Function), "the buy picker does not follow the best bid")
            Assert.True(FrontEndSession.OnUi(Function() loTold.Contains("Bid " & loNext.ToString())), "the followed bid is not told")

            ' Prices away from the book: the orders stay working.
            Dim loBid As Price = NearMarket(loMarket, -20)
            Dim loOffer As Price = loBid.AddIncrements(loMarket, 50)
            FrontEndSession.OnUi(Sub()
                                     CType(Member(loTicket, "bcbBuyTrack"), BetterCheckboxButton2).Checked = False
                                     CType(Member(loTicket, "bcbSellTrack"), BetterCheckboxButton2).Checked = False
                                     loTold.Clear()
                                     CType(Member(loTicket, "npBuyPrice"), NumPicker2).ValueAsPrice = loBid
                                     CType(Member(loTicket, "npSellPrice"), NumPicker2).ValueAsPrice = loOffer
                                 End Sub)
            Assert.Equal({"Bid " & loBid.ToString(), "Offer " & loOffer.ToString()}, loTold)

            APIPlus.Settings.MouseDownTrading = False
            Mouse(Member(loTicket, "bbBuy3"), "Down", MouseButtons.Left)
            Assert.Empty(loAsked)
            Mouse(Member(loTicket, "bbBuy3"), "Up", MouseButtons.Left)
            Assert.Equal({"Buy " & loBid.ToString() & " Left 4"}, loAsked)
            Assert.True(FrontEndSession.WaitFor(Function() Sent().Length = 1 AndAlso loOrders(0).Status = OrderStatus.Working), "Buy 3 sent no working order")
            Assert.Equal({"Buy Limit 4 " & loBid.ToString()}, Sent())

            APIPlus.Settings.MouseDownTrading = True
            loAsked.Clear()
            Mouse(Member(loTicket, "bbSellPull2"), "Down", MouseButtons.Right)
            Mouse(Member(loTicket, "bbSell6"), "Down", MouseButtons.Left)
            Assert.Equal({"Pull Sell Right", "Sell " & loOffer.ToString() & " Left 20"}, loAsked)
            Mouse(Member(loTicket, "bbSellPull2"), "Up", MouseButtons.Right)
            Mouse(Member(loTicket, "bbSell6"), "Up", MouseButtons.Left)
            Assert.Equal(2, loAsked.Count)
            Assert.True(FrontEndSession.WaitFor(Function() Sent().Length = 2 AndAlso loOrders(1).Status = OrderStatus.Working), "Sell 6 sent no working order")
            Assert.Equal("Sell Limit 20 " & loOffer.ToString(), Sent()(1))

            ' The side's Pull pulls the sell; the buy stays.
            Mouse(Member(loTicket, "bbSellPull"), "Down", MouseButtons.Left)
            Assert.True(FrontEndSession.WaitFor(Function() loOrders(1).Status <> OrderStatus.Working), "Pull left the sell working")
            Assert.Equal(OrderStatus.Working, loOrders(0).Status)

            ' Buy gives no volume: the pad's left volume, none at 0, 3 at 3 (and nothing was sent before it).
            FrontEndSession.OnUi(Sub() loPad.LeftVolume = 0)
            Mouse(Member(loTicket, "bbBuy"), "Down", MouseButtons.Left)
            FrontEndSession.OnUi(Sub() loPad.LeftVolume = 3)
            Mouse(Member(loTicket, "bbBuy"), "Down", MouseButtons.Left)
            Assert.True(FrontEndSession.WaitFor(Function() Sent().Length >= 3 AndAlso loOrders(2).Status = OrderStatus.Working), "Buy sent no working order")
            Assert.Equal({"Buy Limit 3 " & loBid.ToString()}, Sent().Skip(2))

            ' Trading off clears the ticket's switch: the ticket is gone.
            FrontEndSession.OnUi(Sub()
                                     CType(Member(loForm, "moTradingConfig"), ContractWindow.Config.TradingConfig).TradingEnabled = False
                                     CType(Member(loForm, "ApplyTradingConfig"), Reflection.MethodInfo).Invoke(loForm, New Object() {True})
                                 End Sub)
            Assert.True(FrontEndSession.OnUi(Function() Member(loForm, "ctTicket") Is Nothing AndAlso loTicket.IsDisposed AndAlso Not loForm.Controls.OfType(Of ContractTicket).Any()), "the ticket stays with trading off")
        Finally
            APIPlus.Settings.MouseDownTrading = lbMouseDownTrading
            RemoveHandler loAccount.OrderAdded, loOnAdded
            For Each loOrder As Order In loOrders.ToArray()
                PullIfWorking(loCore, loOrder)
            Next
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' The contract window's ticket lists the position's working orders in its grids, buys in the buy
    ''' colour; a click on an order's row starts its revise (Revise in Buy's place) and Revise sends it
    ''' at the picker's price; X leaves a revise and tracks the best bid again; a click below the
    ''' orders opens them in the revise ticket; a right click on the order pulls it. Each click goes
    ''' on as the ticket's MouseUp.
    ''' </summary>
    <Fact>
    Public Sub ContractTicket_WorkingGridsListTheOrders_ClickRevisesOrPulls()
        Dim loCore As Core = FrontEndSession.Core
        Dim loAccount As Account = GetAccount(loCore, "00000000-0000-0000-0000-000000001002")
        Dim loMarket As Market = GetES(loCore)
        Dim loTicket As ContractTicket = HostTicket(loMarket, loAccount.AccountID)
        Dim loOrder As Order = SendES(loCore, loAccount, loMarket, 2, 30)
        Dim loBuys As T4Grid.T4Grid = CType(Member(loTicket, "flxBuyWorking"), T4Grid.T4Grid)
        Dim loAsked As New List(Of String)
        AddHandler loTicket.WorkingOrder, Sub(id As String, b As MouseButtons, r As Drawing.Rectangle) loAsked.Add(id & " " & b.ToString() & " " & r.IsEmpty)
        AddHandler loTicket.MouseUp, Sub(sender As Object, e As MouseEventArgs) loAsked.Add("MouseUp " & CType(sender, Control).Name)
        Try
            Assert.True(FrontEndSession.WaitFor(Function() loBuys.FindRow(loOrder.UniqueID) IsNot Nothing), "working order not listed")
            ' Its row is drawn in the buy colour (once the grid has taken it in).
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    Using loBmp As New Drawing.Bitmap(loBuys.Width, loBuys.Height)
                                                        loBuys.DrawToBitmap(loBmp, New Drawing.Rectangle(0, 0, loBuys.Width, loBuys.Height))
                                                        Return Enumerable.Range(0, loBmp.Width * loBmp.Height).Any(Function(i)
                                                                                                                       Dim loPixel As Drawing.Color = loBmp.GetPixel(i Mod loBmp.Width, i \ loBmp.Width)
                                                                                                                       Return loPixel.B > 160 AndAlso loPixel.R < 90 AndAlso loPixel.G < 90
                                                                                                                   End Function)
                                                    End Using
                                                End Function), "the working buy is not drawn in the buy colour")

            Dim loCentre As Drawing.Point = FrontEndSession.OnUi(Function()
                                                                     Dim loCell As Drawing.Rectangle = loBuys.GetCellRect(loBuys.FindRow(loOrder.UniqueID), loBuys.Columns("Price"))
                                                                     Return New Drawing.Point(loCell.X + loCell.Width \ 2, loCell.Y + loCell.Height \ 2)
                                                                 End Function)
            Mouse(loBuys, "Down", MouseButtons.Left, loCentre)
            Mouse(loBuys, "Up", MouseButtons.Left, loCentre)
            Assert.Equal({loOrder.UniqueID & " Left False", "MouseUp flxBuyWorking"}, loAsked)
            Assert.True(FrontEndSession.OnUi(Function() CType(Member(loTicket, "bbBuyRevise"), Control).Visible AndAlso Not CType(Member(loTicket, "bbBuy"), Control).Visible), "no revise in Buy's place for the clicked order")

            Dim loRevised As Price = loOrder.CurrentLimitPrice.Value.AddIncrements(loMarket, -1)
            FrontEndSession.OnUi(Sub() CType(Member(loTicket, "npBuyPrice"), NumPicker2).ValueAsPrice = loRevised)
            Mouse(Member(loTicket, "bbBuyRevise"), "Up", MouseButtons.Left)
            Assert.True(FrontEndSession.WaitFor(Function() loOrder.CurrentLimitPrice.Equals(CType(loRevised, Price?))), "order not revised to the picker's price")
            Assert.False(FrontEndSession.OnUi(Function() CType(Member(loTicket, "bbBuyRevise"), Control).Visible OrElse Not CType(Member(loTicket, "bbBuy"), Control).Visible), "revise still offered once sent")

            FrontEndSession.OnUi(Sub() loTicket.BeginRevise(loOrder))
            Mouse(Member(loTicket, "bbBuyReviseCancel"), "Up", MouseButtons.Left)
            Assert.False(FrontEndSession.OnUi(Function() CType(Member(loTicket, "bbBuyRevise"), Control).Visible), "revise still offered after X")
            Assert.True(FrontEndSession.OnUi(Function() CType(Member(loTicket, "bcbBuyTrack"), BetterCheckboxButton2).Checked), "X does not track the best bid again")

            ' A click below the orders opens the side's working orders in the revise ticket (through the main window's thread).
            FrontEndSession.OnUi(Sub() loCore.Forms.MainForm.Show())
            Dim loBelow As New Drawing.Point(5, FrontEndSession.OnUi(Function() loBuys.Height) - 3)
            Mouse(loBuys, "Down", MouseButtons.Left, loBelow)
            Mouse(loBuys, "Up", MouseButtons.Left, loBelow)
            Dim loReviseTicket As Form = WaitForTicket("Revise Orders")
            Assert.Equal(1, FrontEndSession.OnUi(Function() CType(Member(Member(loReviseTicket, "otTicket"), "lvOrders"), ListView).Items.Count))
            Click(Member(Member(loReviseTicket, "otTicket"), "btnCancel"))

            loAsked.Clear()
            Mouse(loBuys, "Down", MouseButtons.Right, loCentre)
            Mouse(loBuys, "Up", MouseButtons.Right, loCentre)
            Assert.Equal({loOrder.UniqueID & " Right False", "MouseUp flxBuyWorking"}, loAsked)
            Assert.True(FrontEndSession.WaitFor(Function() loOrder.Status <> OrderStatus.Working), "a right click left the order working")
        Finally
            PullIfWorking(loCore, loOrder)
            FrontEndSession.OnUi(Sub() loTicket.FindForm().Close())
        End Try
    End Sub

End Class
