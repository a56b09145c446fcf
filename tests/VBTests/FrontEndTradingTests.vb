Imports System.Windows.Forms
Imports DALLEDEX
Imports DALLEDEX.T4Screen2
Imports Xunit

''' <summary>
''' 019 (the front-end), trading windows: the order parameters a trading window's toolbar shares.
''' </summary>
Public Class FrontEndTradingTests

    ''' <summary>
    ''' Each change tells the toolbar at once; a batch between BeginUpdates and EndUpdates tells it
    ''' once, when RaiseConfigChanged ends the batch.
    ''' </summary>
    <Fact>
    Public Sub OrderParameters_ChangesAreToldAtOnceOrOncePerBatch()
        Dim loConfig As New OrderParameterConfig
        Dim liTold As Integer = 0
        AddHandler loConfig.ConfigurationChanged, Sub(s, e) liTold += 1

        loConfig.GTCChecked = True
        Assert.Equal(1, liTold)

        loConfig.BeginUpdates()
        loConfig.PriceTypeDisplayed = DALLEDEX.PriceType.StopMarket
        loConfig.PriceTypeChecked = True
        loConfig.OrderLinkDisplayed = DALLEDEX.OrderLink.AutoOCO
        loConfig.EndUpdates()
        Assert.Equal(1, liTold)
        loConfig.RaiseConfigChanged()
        Assert.Equal(2, liTold)

        Assert.True(loConfig.GTCChecked)
        Assert.Equal(DALLEDEX.PriceType.StopMarket, loConfig.PriceTypeDisplayed)
        Assert.Equal(DALLEDEX.OrderLink.AutoOCO, loConfig.OrderLinkDisplayed)
    End Sub

    ''' <summary>
    ''' The parameter buttons' rules: a checked alert leaves only the alert button; an order type
    ''' other than stop-limit takes no order link and no trailing; a market-on-close leaves the
    ''' activation button but no alert or GTC.
    ''' </summary>
    <Fact>
    Public Sub OrderParameters_ButtonsFollowAlertOrderTypeAndMarketOnClose()
        Dim loConfig As New OrderParameterConfig
        Assert.True(loConfig.IsOCOToolButtonEnabled() AndAlso loConfig.IsTrailingToolButtonEnabled() AndAlso loConfig.IsGTCToolButtonEnabled())

        loConfig.AlertsChecked = True
        Assert.True(loConfig.IsAlertsToolButtonEnabled())
        Assert.False(loConfig.IsOCOToolButtonEnabled() OrElse loConfig.IsOrderTypesToolButtonEnabled() OrElse loConfig.IsHeldToolButtonEnabled() OrElse loConfig.IsGTCToolButtonEnabled())

        loConfig.AlertsChecked = False
        loConfig.PriceTypeDisplayed = DALLEDEX.PriceType.MarketIfTouched
        loConfig.PriceTypeChecked = True
        Assert.False(loConfig.IsOCOToolButtonEnabled() OrElse loConfig.IsTrailingToolButtonEnabled())
        Assert.True(loConfig.IsGTCToolButtonEnabled())
        loConfig.PriceTypeDisplayed = DALLEDEX.PriceType.StopLimit
        Assert.True(loConfig.IsOCOToolButtonEnabled())

        loConfig.ActivationCatagory = ActivationCatagoryType.MarketOnClose
        loConfig.ActivationChecked = True
        Assert.True(loConfig.IsHeldToolButtonEnabled())
        Assert.False(loConfig.IsAlertsToolButtonEnabled() OrElse loConfig.IsGTCToolButtonEnabled() OrElse loConfig.IsOCOToolButtonEnabled())
    End Sub

    ''' <summary>The pad keeps its click volumes and max show in the contract window's workspace node.</summary>
    <Fact>
    Public Sub VolumePad_VolumesRoundTripThroughTheWorkspace()
        ' An in-memory XML document with a single "Contract" element plays the contract window's
        ' workspace node; nothing is written to disk.
        Dim loDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlNode = loDoc.AppendChild(loDoc.CreateElement("Contract"))
        ' VolumeButtons is a control, so both pads are created, used and disposed on the UI thread
        ' through OnUi.
        FrontEndSession.OnUi(Sub()
                                 Using loPad As New VolumeButtons, loRestored As New VolumeButtons
                                     ' Distinct values 3, 7 and 5 let the assertions catch a
                                     ' swapped left and right volume or a lost max show.
                                     loPad.LeftVolume = 3
                                     loPad.RightVolume = 7
                                     loPad.MaxShow = 5
                                     ' Both calls share loNode, so the second pad reads exactly
                                     ' what the first one wrote; the Using block disposes both
                                     ' pads when the check ends.
                                     loPad.SaveSettings(loNode)
                                     loRestored.LoadSettings(loNode)
                                     Assert.Equal(3, loRestored.LeftVolume)
                                     Assert.Equal(7, loRestored.RightVolume)
                                     Assert.Equal(5, loRestored.MaxShow)
                                 End Using
                             End Sub)
    End Sub

    ''' <summary>The visible contract window, once it has its market (waits for it).</summary>
    Private Shared Function WaitForContractWindow() As ContractWindow.frmContract
        ' Assigned inside the polled lambda, so the form found on the last successful poll is the
        ' one returned.
        Dim loForm As ContractWindow.frmContract = Nothing
        ' WaitFor re-evaluates the condition until it holds or gives up. The form is looked up
        ' again on each poll because the window may not exist yet, and a visible form whose market
        ' is still Nothing keeps the wait going.
        Assert.True(FrontEndSession.WaitFor(Function()
                                                ' Only visible frmContract instances count, so a
                                                ' hidden one is passed over; when several are
                                                ' visible, the first in Application.OpenForms wins.
                                                loForm = Application.OpenForms.OfType(Of ContractWindow.frmContract).FirstOrDefault(Function(f) f.Visible)
                                                Return loForm IsNot Nothing AndAlso loForm.Market IsNot Nothing
                                            End Function), "contract window without its market")
        Return loForm
    End Function

    ''' <summary>
    ''' The workspace keeps a contract window with its market: the window's element from the saved workspace
    ''' opens the window again on ES M27.
    ''' </summary>
    <Fact>
    Public Sub ContractWindow_TheWorkspaceBringsItBackOnItsMarket()
        ' The market ID the window is opened with, and the one the restored window must carry.
        Const ES As String = "XCME_Eq ES (M27)"
        Dim loCore As Core = FrontEndSession.Core
        ' Market data arrives asynchronously, so the test waits until the contract is known before
        ' opening a window on it.
        Assert.True(FrontEndSession.WaitFor(Function() loCore.Host.MarketData.GetContract("CME_Eq", "ES") IsNot Nothing), "no ES")
        ' Closing earlier contract windows leaves this test's window the only frmContract, so
        ' WaitForContractWindow and the later SelectSingleNode("Contract") both find this one.
        For Each loOld As Form In FrontEndSession.OpenForms("frmContract")
            FrontEndSession.OnUi(Sub() loOld.Close())
        Next
        ' The first argument is Nothing, so no saved node is given and the window is built from
        ' the contract and market ID.
        FrontEndSession.OnUi(Sub() loCore.NewContractWindow(Nothing, loCore.Host.MarketData.GetContract("CME_Eq", "ES"), ES))
        Dim loForm As ContractWindow.frmContract = WaitForContractWindow()
        ' CreateUserSettings builds the workspace XML from what is open, and the first Contract
        ' element under its root is taken as this window's node; it runs on the UI thread because
        ' it reads the forms.
        Dim loNode As Xml.XmlNode = FrontEndSession.OnUi(Function() loCore.CreateUserSettings().DocumentElement.SelectSingleNode("Contract"))
        ' The first window is closed before the reload, so the next visible frmContract that
        ' WaitForContractWindow finds can only be the restored one.
        FrontEndSession.OnUi(Sub() loForm.Close())

        ' This time only the saved node is passed and no contract, so the window has to take its
        ' market from the workspace element alone.
        FrontEndSession.OnUi(Sub() loCore.NewContractWindow(loNode, Nothing))
        loForm = WaitForContractWindow()
        Assert.Equal(ES, loForm.Market.MarketID)
        FrontEndSession.OnUi(Sub() loForm.Close())
    End Sub

    ''' <summary>
    ''' A contract window the X server makes narrower than its volume pad needs (as a user's drag of its edge does,
    ''' with no window manager holding it to its least size) widens back to the pad's width, and the pad fills it.
    ''' </summary>
    <Fact>
    Public Sub ContractWindow_MadeNarrowerThanItsPadWidensBackToIt()
        ' Flags wide enough to reach static and instance, public and non-public members of the
        ' internal X11 types of the Windows Forms assembly.
        Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic
        Dim loCore As Core = FrontEndSession.Core
        Assert.True(FrontEndSession.WaitFor(Function() loCore.Host.MarketData.GetContract("CME_Eq", "ES") IsNot Nothing), "no ES")
        ' OpenWindow runs the given action and returns the new frmContract; Member then reads the
        ' form's non-public vbPad member by name.
        Dim loForm As ContractWindow.frmContract = CType(FrontEndSession.OpenWindow("frmContract", Sub() loCore.NewContractWindow(Nothing, loCore.Host.MarketData.GetContract("CME_Eq", "ES"), "XCME_Eq ES (M27)")), ContractWindow.frmContract)
        Dim loPad As VolumeButtons = CType(FrontEndSession.Member(loForm, "vbPad"), VolumeButtons)
        ' The window as the X server holds it (Mono's outer window of the form).
        Dim loX11 As Type = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUIX11")
        ' DisplayHandle is a static field of XplatUIX11, hence GetValue(Nothing); it is the X
        ' display connection that the raw X calls below need.
        Dim loDisplay As Object = loX11.GetField("DisplayHandle", Flags).GetValue(Nothing)
        Dim loHwnd As Type = GetType(Form).Assembly.GetType("System.Windows.Forms.Hwnd")
        ' Hwnd.ObjectFromHandle maps the form's handle to its Hwnd object, whose whole_window is
        ' the outer X window that the server sizes; this runs on the UI thread because it reads
        ' the form's Handle.
        Dim loWindow As Object = FrontEndSession.OnUi(Function() loHwnd.GetField("whole_window", Flags).GetValue(loHwnd.GetMethod("ObjectFromHandle", Flags).Invoke(Nothing, {loForm.Handle})))
        ' Queries the X server itself for the window's width, rather than the form's own Size, so
        ' the check sees what the server actually applied.
        Dim XWidth = Function() As Integer
                         ' A fresh XWindowAttributes goes in the argument array's third slot;
                         ' XGetWindowAttributes fills it through a by-reference parameter, and
                         ' reflection leaves the filled value in laArgs(2), which is why the width
                         ' is read from there.
                         Dim laArgs() As Object = {loDisplay, loWindow, Activator.CreateInstance(GetType(Form).Assembly.GetType("System.Windows.Forms.XWindowAttributes"))}
                         loX11.GetMethod("XGetWindowAttributes", Flags).Invoke(Nothing, laArgs)
                         Return CInt(laArgs(2).GetType().GetField("width", Flags).GetValue(laArgs(2)))
                     End Function
        Try
            ' Waits until the pad is laid out at no less than its minimum width, so the shrink
            ' below starts from a settled window.
            Assert.True(FrontEndSession.WaitFor(Function() loForm.Market IsNot Nothing AndAlso loPad.Width >= loPad.MinWidth()), "contract window without its market")
            Dim liMinWidth As Integer = FrontEndSession.OnUi(Function() loPad.MinWidth())
            ' Asks the server for a width 40 pixels under the pad's minimum, at the current
            ' height. For example, a minimum of 300 requests 260. This bypasses the form's own
            ' size handling, as an edge drag does.
            FrontEndSession.OnUi(Sub() loX11.GetMethod("XResizeWindow", Flags).Invoke(Nothing, {loDisplay, loWindow, liMinWidth - 40, loForm.ClientSize.Height}))
            ' Passes only when all three hold together: the server width is back at or above the
            ' minimum, the pad spans the whole client width, and the pad is at least its minimum.
            ' A pad and window that kept resizing each other would not settle into all three.
            Assert.True(FrontEndSession.WaitFor(Function() XWidth() >= liMinWidth AndAlso loPad.Width = loForm.ClientSize.Width AndAlso loPad.Width >= liMinWidth),
                        "the window stayed narrower than its pad (the pad and the window resized against each other)")
        Finally
            ' The window is closed in Finally, so a failed wait does not leave it open for the
            ' tests that follow.
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' The contract window against the stand-in (account SI-1002, ES Jun27), its position panel
    ''' showing the Net and UPL rows: a left click on the ladder's bid side sends a limit buy for
    ''' the pad's left volume at the clicked price, a right
    ''' click on the offer side a sell for its right volume; with stop-limit picked the click price
    ''' is the stop and the limit lies the stop-limit bar's distance beyond it; the ladder shows the
    ''' working orders and keeps the whole book; the pad's Pull pulls the window's working orders.
    ''' </summary>
    <Fact>
    Public Sub ContractWindow_LadderClicksSendThePadsOrdersAndPullPullsThem()
        Const ES As String = "XCME_Eq ES (M27)"
        Dim loCore As Core = FrontEndSession.Core
        ' Both the account and the contract arrive asynchronously, and the test waits for both
        ' before using either.
        Assert.True(FrontEndSession.WaitFor(Function() loCore.Host.AccountData.Accounts("00000000-0000-0000-0000-000000001002") IsNot Nothing AndAlso loCore.Host.MarketData.GetContract("CME_Eq", "ES") IsNot Nothing), "no SI-1002 or ES")
        Dim loAccount As DALLEDEX.APIPlus.Account = loCore.Host.AccountData.Accounts("00000000-0000-0000-0000-000000001002")
        Dim loOrders As New List(Of DALLEDEX.APIPlus.Order)
        ' Handler for the account's OrderAdded event. It keeps only orders on this window's
        ' market, so other orders on the same account do not shift the indexes 0, 1 and 2 checked
        ' below.
        Dim loOnAdded = Sub(a As DALLEDEX.APIPlus.Account, p As DALLEDEX.APIPlus.Position, o As DALLEDEX.APIPlus.OrderList.UpdateList)
                            ' The event fires on the API's thread while the test reads the list
                            ' from its own, so both sides take this lock.
                            SyncLock loOrders
                                For Each loOrder As DALLEDEX.APIPlus.Order In o
                                    If loOrder.Market IsNot Nothing AndAlso loOrder.Market.MarketID = ES Then loOrders.Add(loOrder)
                                Next
                            End SyncLock
                        End Sub
        ' The orders added so far (they are added on the API's thread).
        Dim Taken = Function()
                        ' Returns a copy, so WaitFor's conditions can count and index it without
                        ' holding the lock.
                        SyncLock loOrders
                            Return loOrders.ToArray()
                        End SyncLock
                    End Function
        ' Subscribed before any click, so no order the window sends can be added before the
        ' handler is in place.
        AddHandler loAccount.OrderAdded, loOnAdded

        ' Earlier contract windows are closed, so the window opened next is the one
        ' WaitForContractWindow returns.
        For Each loOld As Form In FrontEndSession.OpenForms("frmContract")
            FrontEndSession.OnUi(Sub() loOld.Close())
        Next
        ' The account ID makes the window send its orders on that account, the one whose
        ' OrderAdded is being watched.
        FrontEndSession.OnUi(Sub() loCore.NewContractWindow(Nothing, loCore.Host.MarketData.GetContract("CME_Eq", "ES"), ES, "00000000-0000-0000-0000-000000001002"))
        Dim loForm As ContractWindow.frmContract = WaitForContractWindow()
        Const Hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim loPad As VolumeButtons = CType(GetType(ContractWindow.frmContract).GetProperty("vbPad", Hidden).GetValue(loForm), VolumeButtons)
        ' A new window's position panel shows its default rows, Net and UPL.
        Assert.Equal(2, FrontEndSession.OnUi(Function() CType(FrontEndSession.Member(FrontEndSession.Member(loForm, "apPosition"), "moAccountPositionItemList"), ICollection).Count))
        ' The ladder is kept so it can be passed as the sender of each simulated order request.
        Dim loLadder As Object = GetType(ContractWindow.frmContract).GetProperty("ladMarket", Hidden).GetValue(loForm)
        Dim loMarket As DALLEDEX.APIPlus.Market = loForm.Market
        ' Simulates a ladder click by calling the form's non-public order-request handler directly
        ' with a side, price and mouse button, instead of sending mouse input; the call runs on
        ' the UI thread.
        Dim loClick = Sub(peSide As BuySell, poPrice As Price, peButton As MouseButtons)
                          FrontEndSession.OnUi(Sub() GetType(ContractWindow.frmContract).GetMethod("ladMarket_OrderRequest", Hidden).Invoke(loForm,
                              New Object() {loLadder, New DALLEDEX.T4Controls.MarketLadder.LadderOrderRequestEventArgs(loMarket, peSide, poPrice, Nothing, peButton)}))
                      End Sub
        Try
            ' Set inside the polled lambda, so the prices below come from the last depth that met
            ' the condition.
            Dim loDepth As DALLEDEX.APIPlus.MarketDepth = Nothing
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    loDepth = loMarket.GetDepth()
                                                    ' Also waits for the pad to report Market as its
                                                    ' type, since a click made before the pad has loaded
                                                    ' could send some other order type.
                                                    Return loDepth IsNot Nothing AndAlso loDepth.Bids.Count > 0 AndAlso loDepth.Offers.Count > 0 AndAlso loPad.PriceType = DALLEDEX.PriceType.Market
                                                End Function), "no book, or the pad not loaded")
            ' Twenty ticks below the best bid and twenty above the best offer, so neither order
            ' crosses the book and both stay working instead of filling. For example, a best bid
            ' of 100.00 with a 0.25 tick puts the buy at 95.00.
            Dim loBid As Price = loDepth.Bids.GetByIndex(0).Price.Value.AddIncrements(loMarket, -20)
            Dim loOffer As Price = loDepth.Offers.GetByIndex(0).Price.Value.AddIncrements(loMarket, 20)
            FrontEndSession.OnUi(Sub()
                                     ' Different left and right volumes, 2 and 5, show which pad
                                     ' volume each mouse button uses.
                                     loPad.LeftVolume = 2
                                     loPad.RightVolume = 5
                                 End Sub)

            ' Left button on the buy side; the assertions below expect a limit buy for the left
            ' volume at the clicked price.
            loClick(BuySell.Buy, loBid, MouseButtons.Left)
            ' Waits for exactly one order on this market, and for that order to be working; any
            ' other count means the click sent nothing, or more than one order.
            Assert.True(FrontEndSession.WaitFor(Function() Taken().Length = 1 AndAlso Taken()(0).Status = OrderStatus.Working), "left click: no working order")
            Assert.Equal(DALLEDEX.PriceType.Limit, loOrders(0).PriceType)
            Assert.Equal(BuySell.Buy, loOrders(0).BuySell)
            Assert.Equal(2, loOrders(0).CurrentVolume)
            ' The expected price is cast to Price? because CurrentLimitPrice is nullable, so
            ' Assert.Equal compares two values of the same type.
            Assert.Equal(CType(loBid, Price?), loOrders(0).CurrentLimitPrice)
            ' The ladder's Buy column shows the new order at its price, and the order leaves the ladder its whole book.
            Dim loWorkingAt = Function(poPrice As Price) FrontEndSession.OnUi(Function()
                                                                                  ' Reads the ladder's non-public working-orders store
                                                                                  ' for the bid level at a price, through its
                                                                                  ' GetWorkingBids method. The result is that level's
                                                                                  ' Volume, or 0 when no working bid sits there.
                                                                                  Dim loLevel As Object = FrontEndSession.Member(FrontEndSession.Member(loLadder, "mWorking"), "GetWorkingBids").Invoke(FrontEndSession.Member(loLadder, "mWorking"), New Object() {poPrice})
                                                                                  Return If(loLevel Is Nothing, 0, CInt(loLevel.GetType().GetField("Volume").GetValue(loLevel)))
                                                                              End Function)
            ' The ladder must show 2 at the clicked bid, the left volume of the order just sent.
            Assert.True(FrontEndSession.WaitFor(Function() loWorkingAt(loBid) = 2), "the ladder does not show the working order")
            ' Sending the order must not narrow the market's depth subscription; it stays at all
            ' levels.
            Assert.Equal(DepthLevels.All, loMarket.DepthLevels)

            ' Right button on the sell side; the expected order is a sell for the right volume, 5.
            loClick(BuySell.Sell, loOffer, MouseButtons.Right)
            ' Index 1 is the second order added on this market, while the first one is still
            ' working.
            Assert.True(FrontEndSession.WaitFor(Function() Taken().Length = 2 AndAlso Taken()(1).Status = OrderStatus.Working), "right click: no working order")
            Assert.Equal(5, loOrders(1).CurrentVolume)
            Assert.Equal(BuySell.Sell, loOrders(1).BuySell)

            FrontEndSession.OnUi(Sub()
                                     ' Switches the pad to stop-limit with no order link, then
                                     ' sets the stop-limit bar's distance to four ticks through
                                     ' its non-public property; with a 0.25 tick that is 1.00.
                                     loPad.SetOrderType(DALLEDEX.PriceType.StopLimit, False, OrderLink.None, False, Nothing, False, Nothing, False)
                                     CType(GetType(VolumeButtons).GetProperty("StopLimitBar", Hidden).GetValue(loPad), StopLimitBar).LimitDistance = New Price(loMarket.MinPriceIncrement.Value * 4)
                                 End Sub)
            Assert.Equal(DALLEDEX.PriceType.StopLimit, loPad.PriceType)
            ' Eight ticks above the sell's price, itself above the offer, so a buy stop placed
            ' there stays working rather than triggering.
            Dim loStop As Price = loOffer.AddIncrements(loMarket, 8)
            loClick(BuySell.Buy, loStop, MouseButtons.Left)
            ' Also waits for a stop price, since a working order without one would not be the
            ' stop-limit order.
            Assert.True(FrontEndSession.WaitFor(Function() Taken().Length = 3 AndAlso Taken()(2).Status = OrderStatus.Working AndAlso Taken()(2).CurrentStopPrice.HasValue), "stop-limit click: no working order")
            Assert.Equal(DALLEDEX.PriceType.StopLimit, loOrders(2).PriceType)
            Assert.Equal(CType(loStop, Price?), loOrders(2).CurrentStopPrice)
            ' The click price becomes the stop, and the limit lies the bar's four ticks beyond it.
            ' A stop of 110.00 with a 0.25 tick gives a limit of 111.00.
            Assert.Equal(CType(loStop.AddIncrements(loMarket, 4), Price?), loOrders(2).CurrentLimitPrice)

            ' Invokes the Pull button's protected OnClick through reflection, the handler a real
            ' click raises, on the UI thread.
            FrontEndSession.OnUi(Sub() GetType(Control).GetMethod("OnClick", Hidden).Invoke(GetType(VolumeButtons).GetProperty("bbPull", Hidden).GetValue(loPad), New Object() {EventArgs.Empty}))
            ' Every order collected on this market must have left Working. All is also true of an
            ' empty list, but the earlier waits already proved three orders exist.
            Assert.True(FrontEndSession.WaitFor(Function() Taken().All(Function(o) o.Status <> OrderStatus.Working)), "orders still working after Pull")
        Finally
            ' The handler is removed in Finally, so it does not collect orders during later tests
            ' on the same account.
            RemoveHandler loAccount.OrderAdded, loOnAdded
            FrontEndSession.OnUi(Sub() loForm.Close())
        End Try
    End Sub

    ''' <summary>
    ''' The pads' activation switch opens the activation popup; the popup closed without an activation
    ''' (Cancel) leaves the switch unchecked: on the contract window's pad, and on the parameter-button
    ''' pad (VolumeButtons2), whose button stays checked while the popup is open.
    ''' </summary>
    <Fact>
    Public Sub VolumePads_TheActivationSwitchFollowsItsPopupsClosing()
        Const ES As String = "XCME_Eq ES (M27)"
        Const Hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim loCore As Core = FrontEndSession.Core
        Dim lsAccount As String = "00000000-0000-0000-0000-000000001002"
        Assert.True(FrontEndSession.WaitFor(Function() loCore.Host.AccountData.Accounts(lsAccount) IsNot Nothing AndAlso loCore.Host.MarketData.GetContract("CME_Eq", "ES") IsNot Nothing), "no SI-1002 or ES")
        ' Waits until the pad's activation popup, held in its non-public mfrmActivation field, is
        ' visible, then fires that popup's Cancel OnClick on the UI thread. The parameter is typed
        ' Object so both pad types can be passed.
        Dim Cancel = Sub(poPad As Object)
                         Dim loPopup As Form = Nothing
                         Assert.True(FrontEndSession.WaitFor(Function()
                                                                 loPopup = CType(FrontEndSession.Member(poPad, "mfrmActivation"), Form)
                                                                 Return loPopup IsNot Nothing AndAlso loPopup.Visible
                                                             End Function), "activation popup not open")
                         FrontEndSession.OnUi(Sub() GetType(Control).GetMethod("OnClick", Hidden).Invoke(FrontEndSession.Member(loPopup, "bbCancel"), New Object() {EventArgs.Empty}))
                     End Sub

        ' Earlier contract windows are closed, so WaitForContractWindow finds the one opened next.
        For Each loOld As Form In FrontEndSession.OpenForms("frmContract")
            FrontEndSession.OnUi(Sub() loOld.Close())
        Next
        FrontEndSession.OnUi(Sub() loCore.NewContractWindow(Nothing, loCore.Host.MarketData.GetContract("CME_Eq", "ES"), ES, lsAccount))
        Dim loForm As ContractWindow.frmContract = WaitForContractWindow()
        ' Declared outside Try, so Finally can dispose the host form if it was made, and skip it
        ' if the failure came first.
        Dim loHost As Form = Nothing
        Try
            Dim loPad As VolumeButtons = CType(GetType(ContractWindow.frmContract).GetProperty("vbPad", Hidden).GetValue(loForm), VolumeButtons)
            Dim loSwitch As DropDownCheckBox = CType(FrontEndSession.Member(loPad, "ddcbActivation"), DropDownCheckBox)
            ' Waits until the activation switch has entries, that is, until the pad has loaded its
            ' activation choices.
            Assert.True(FrontEndSession.WaitFor(Function() loSwitch.Count() > 0), "the pad has no activation switch")
            ' Checking the switch opens the popup; Cancel then closes it without an activation.
            FrontEndSession.OnUi(Sub() loSwitch.Checked = True)
            Cancel(loPad)
            ' After Cancel the switch must fall back to unchecked, since no activation was set.
            Assert.True(FrontEndSession.WaitFor(Function() Not loSwitch.Checked), "the pad's switch still checked after Cancel")

            Dim loPad2 As VolumeButtons2 = Nothing
            FrontEndSession.OnUi(Sub()
                                     ' A plain 500 by 300 form hosts the second pad, filling it,
                                     ' because that pad is not part of the contract window.
                                     loHost = New Form With {.Size = New Drawing.Size(500, 300)}
                                     loPad2 = New VolumeButtons2 With {.Dock = DockStyle.Fill}
                                     loHost.Controls.Add(loPad2)
                                     loHost.Show()
                                     Dim loPosition As New ContractPosition
                                     ' The pad gets the position before the position's Init is
                                     ' given the market IDs and account.
                                     loPad2.Init(loPosition)
                                     loPosition.Init("CME_Eq", "ES", ES, "", lsAccount, True, "")
                                 End Sub)
            Dim loConfig As OrderParameterConfig = loPad2.OrderParameters
            ' The second pad's config has its market only once the position has loaded, so the
            ' test waits for it.
            Assert.True(FrontEndSession.WaitFor(Function() loConfig.Market IsNot Nothing), "the second pad not loaded")
            FrontEndSession.OnUi(Sub()
                                     ' A time activation is checked through the config, which
                                     ' opens the second pad's popup.
                                     loConfig.ActivationCatagory = ActivationCatagoryType.Time
                                     loConfig.ActivationChecked = True
                                 End Sub)
            ' Read at once rather than waited for: the button must still be checked while its
            ' popup is open.
            Assert.True(FrontEndSession.OnUi(Function() loConfig.ActivationChecked), "the button dropped while its popup is open")
            Cancel(loPad2)
            ' After Cancel, the config's activation check must clear.
            Assert.True(FrontEndSession.WaitFor(Function() Not loConfig.ActivationChecked), "the second pad's button still checked after Cancel")
        Finally
            ' Closing and disposing happen on the UI thread; loHost is Nothing if the failure came
            ' before it was made.
            FrontEndSession.OnUi(Sub()
                                     loForm.Close()
                                     If loHost IsNot Nothing Then loHost.Dispose()
                                 End Sub)
        End Try
    End Sub

    ''' <summary>
    ''' The pad places its buttons by the contract settings of File > Properties, as the properties grid sets
    ''' them: with Reverse Position and Flatten Position ticked and GTC's not, an open contract window's pad
    ''' (ES) and a new one's (NQ) show Reverse and Flatten and no GTC switch; a Separate Order Type (Stop
    ''' Limit) gets its own tab beside the other order types.
    ''' </summary>
    <Fact>
    Public Sub VolumePad_FollowsTheOrderToolbarOfTheProperties()
        Const Hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim loCore As Core = FrontEndSession.Core
        ' Waits for the second contract, which a window is opened on later in the test.
        Assert.True(FrontEndSession.WaitFor(Function() loCore.Host.MarketData.GetContract("CME_Eq", "NQ") IsNot Nothing), "no NQ")
        Dim loSettings As Settings.Config.ContractSettings = loCore.Settings.ContractSettings
        ' Saves the toolbar and separate order type, so Finally can put them back for the tests
        ' that follow.
        Dim leToolbar As OrderToolbarType = loSettings.OrderToolbar
        Dim leSeparate As ScreenOrderType = loSettings.ScreenOrderType
        ' SharedSettingsHost's static Instance is read by reflection and typed Object, so the
        ' GetConfigurationParameters call below is late-bound.
        Dim loHost As Object = GetType(Core).Assembly.GetType("DALLEDEX.T4Screen2.Settings.SharedSettingsHost").GetField("Instance").GetValue(Nothing)
        ' Sets one named property-grid parameter of the contract settings through UpdateValue, the
        ' way the grid applies a tick, instead of setting the settings' properties directly. First
        ' throws if no parameter of that name belongs to these settings.
        Dim Tick = Sub(psName As String, pblnValue As Boolean)
                       FrontEndSession.OnUi(Sub() CType(loHost.GetConfigurationParameters(), IEnumerable(Of DALLEDEX.T4Grid.Configuration.ConfigParameter)).
                                                      First(Function(p) p.Owner Is loSettings AndAlso p.ParamName = psName).UpdateValue(pblnValue))
                   End Sub
        ' True once the pad shows Reverse and Flatten, hides its GTC switch, and has two
        ' order-type tabs, the separate Stop Limit beside the rest. WaitFor gives the pad time to
        ' lay itself out again after the change.
        Dim PadShows = Function(poForm As ContractWindow.frmContract) As Boolean
                           Dim loPad As VolumeButtons = CType(GetType(ContractWindow.frmContract).GetProperty("vbPad", Hidden).GetValue(poForm), VolumeButtons)
                           Return FrontEndSession.WaitFor(Function() CType(FrontEndSession.Member(loPad, "bbReverse"), Control).Visible AndAlso CType(FrontEndSession.Member(loPad, "bbFlatten"), Control).Visible AndAlso
                                                                     Not CType(FrontEndSession.Member(loPad, "bcbGTC"), Control).Visible AndAlso FrontEndSession.Member(loPad, "ddOrderTypes").Count() = 2)
                       End Function
        ' This window is opened before any setting changes, to show that an already open window
        ' follows them.
        Dim loOpen As Form = FrontEndSession.OpenWindow("frmContract", Sub() loCore.NewContractWindow(Nothing, loCore.Host.MarketData.GetContract("CME_Eq", "ES"), "XCME_Eq ES (M27)"))
        Dim loNew As Form = Nothing
        Try
            Assert.True(FrontEndSession.WaitFor(Function() CType(loOpen, ContractWindow.frmContract).Market IsNot Nothing), "ES window without its market")
            ' All four ticks are made before checking, so each pad must reflect their combined
            ' result.
            Tick("Reverse Position", True)
            Tick("Flatten Position", True)
            Tick("GTC's", False)
            Tick("Stop Limit", True)
            Assert.True(PadShows(CType(loOpen, ContractWindow.frmContract)), "the open window's pad does not follow the settings")

            ' This window is opened after the change, so its pad must take the settings when it is
            ' created.
            FrontEndSession.OnUi(Sub() loCore.NewContractWindow(Nothing, loCore.Host.MarketData.GetContract("CME_Eq", "NQ"), "XCME_Eq NQ (M27)"))
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    ' Matched by market ID, because the first window is
                                                    ' still open and visible too.
                                                    loNew = Application.OpenForms.OfType(Of ContractWindow.frmContract).FirstOrDefault(Function(f) f.Visible AndAlso f.Market IsNot Nothing AndAlso f.Market.MarketID = "XCME_Eq NQ (M27)")
                                                    Return loNew IsNot Nothing
                                                End Function), "NQ window without its market")
            Assert.True(PadShows(CType(loNew, ContractWindow.frmContract)), "a new window's pad does not take the settings")
        Finally
            ' Restores the saved values and raises a change of all settings, so the pads go back
            ' before the windows close.
            FrontEndSession.OnUi(Sub()
                                     loSettings.OrderToolbar = leToolbar
                                     loSettings.ScreenOrderType = leSeparate
                                     loCore.Settings.RaiseSettingsChanged(Settings.DefaultSettings.SettingType.All)
                                     loOpen.Close()
                                     If loNew IsNot Nothing Then loNew.Close()
                                 End Sub)
        End Try
    End Sub

    ''' <summary>
    ''' The pad's Auto OCO (SI-1001, ES Jun27): a ladder click sends the entry with its two exits of
    ''' the other side, held; once the entry fills they work for its volume, the limit the pad's
    ''' profit distance above the fill price, the stop its loss distance below it.
    ''' </summary>
    <Fact>
    Public Sub ContractWindow_AutoOCOExitsFollowTheEntrysFill()
        Const ES As String = "XCME_Eq ES (M27)"
        Const Hidden As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim loCore As Core = FrontEndSession.Core
        ' Waits for both the account and the contract to arrive before using either.
        Assert.True(FrontEndSession.WaitFor(Function() loCore.Host.AccountData.Accounts("00000000-0000-0000-0000-000000001001") IsNot Nothing AndAlso loCore.Host.MarketData.GetContract("CME_Eq", "ES") IsNot Nothing), "no SI-1001 or ES")
        Dim loAccount As DALLEDEX.APIPlus.Account = loCore.Host.AccountData.Accounts("00000000-0000-0000-0000-000000001001")
        ' Earlier contract windows are closed, so the window opened next is the one found.
        For Each loOld As Form In FrontEndSession.OpenForms("frmContract")
            FrontEndSession.OnUi(Sub() loOld.Close())
        Next
        FrontEndSession.OnUi(Sub() loCore.NewContractWindow(Nothing, loCore.Host.MarketData.GetContract("CME_Eq", "ES"), ES, "00000000-0000-0000-0000-000000001001"))
        Dim loForm As ContractWindow.frmContract = WaitForContractWindow()
        Dim loPad As VolumeButtons = CType(GetType(ContractWindow.frmContract).GetProperty("vbPad", Hidden).GetValue(loForm), VolumeButtons)
        Dim loMarket As DALLEDEX.APIPlus.Market = loForm.Market
        ' One tick of the market, the unit of both exit distances.
        Dim loTick As Price = loMarket.MinPriceIncrement
        Dim loNew As New List(Of DALLEDEX.APIPlus.Order)
        Try
            ' Waits for offers, since the entry is priced off the best offer, and for the pad to
            ' have loaded with Market as its type.
            Assert.True(FrontEndSession.WaitFor(Function() loMarket.GetDepth() IsNot Nothing AndAlso loMarket.GetDepth().Offers.Count > 0 AndAlso loPad.PriceType = DALLEDEX.PriceType.Market), "no book, or the pad not loaded")
            FrontEndSession.OnUi(Sub()
                                     loPad.LeftVolume = 1
                                     ' A market entry of one contract on the left button, linked
                                     ' Auto OCO. The profit distance is four ticks and the loss
                                     ' distance six, that is 1.00 and 1.50 with a 0.25 tick.
                                     loPad.SetOrderType(DALLEDEX.PriceType.Market, False, OrderLink.AutoOCO, False, Nothing, False, Nothing, False)
                                     Dim loBar As AutoOCOBar = CType(GetType(VolumeButtons).GetProperty("AutoOCOBar", Hidden).GetValue(loPad), AutoOCOBar)
                                     loBar.LimitDistance = loTick * 4D
                                     loBar.StopDistance = loTick * 6D
                                 End Sub)
            ' IDs of the orders already on the account and market, so only orders from this click
            ' are counted.
            Dim loBefore As HashSet(Of String) = New HashSet(Of String)(FrontEndSession.OrdersOf(loAccount, loMarket).Select(Function(o) o.UniqueID))
            ' A buy two ticks over the best offer fills at once.
            FrontEndSession.OnUi(Sub() GetType(ContractWindow.frmContract).GetMethod("ladMarket_OrderRequest", Hidden).Invoke(loForm, New Object() {FrontEndSession.Member(loForm, "ladMarket"),
                                     New DALLEDEX.T4Controls.MarketLadder.LadderOrderRequestEventArgs(loMarket, BuySell.Buy, loMarket.GetDepth().Offers.GetByIndex(0).Price.Value.AddIncrements(loMarket, 2), Nothing, MouseButtons.Left)}))
            ' Waits for three new orders, the entry and its two exits, with both sells working.
            Assert.True(FrontEndSession.WaitFor(Function()
                                                    loNew = FrontEndSession.OrdersOf(loAccount, loMarket).Where(Function(o) Not loBefore.Contains(o.UniqueID)).ToList()
                                                    Return loNew.Count = 3 AndAlso loNew.Where(Function(o) o.BuySell = BuySell.Sell AndAlso o.Status = OrderStatus.Working).Count() = 2
                                                End Function), "no entry with its two exits working: " & loNew.Count & " orders")
            ' The entry's average fill price is the base of both exits. A fill at 100.00 with a
            ' 0.25 tick puts the limit at 101.00 and the stop at 98.50.
            Dim loFill As Price = loNew.Single(Function(o) o.BuySell = BuySell.Buy).Trades.AverageFillPrice.Value
            ' The limit exit is the sell limit, and the stop exit is the single stop-market order
            ' among the new ones.
            Dim loLimit As DALLEDEX.APIPlus.Order = loNew.Single(Function(o) o.PriceType = DALLEDEX.PriceType.Limit AndAlso o.BuySell = BuySell.Sell)
            Dim loStop As DALLEDEX.APIPlus.Order = loNew.Single(Function(o) o.PriceType = DALLEDEX.PriceType.StopMarket)
            Assert.Equal(CType(loFill + loTick * 4D, Price?), loLimit.CurrentLimitPrice)
            Assert.Equal(CType(loFill - loTick * 6D, Price?), loStop.CurrentStopPrice)
            ' Both exits work for the entry's volume of one.
            Assert.True(loLimit.CurrentVolume = 1 AndAlso loStop.CurrentVolume = 1, "exit volumes " & loLimit.CurrentVolume & ", " & loStop.CurrentVolume)
        Finally
            ' Pulls every new order still working in a single revise, so the exits do not remain
            ' on the account for later tests; Pull is only called when there is something to pull.
            FrontEndSession.OnUi(Sub()
                                     Dim loRevise As DALLEDEX.APIPlus.OrderRevise = loCore.Host.AccountData.OrderRevise()
                                     loNew.Where(Function(o) o.IsWorking).ToList().ForEach(Sub(o) loRevise.Add(o))
                                     If loRevise.Count > 0 Then loRevise.Pull()
                                     loForm.Close()
                                 End Sub)
        End Try
    End Sub

    ''' <summary>
    ''' A tool the properties tick off stays off when they tick it off again: Reverse Position and the
    ''' separate Stop Limit, ticked on, off and off once more, end off.
    ''' </summary>
    <Fact>
    Public Sub ContractSettings_AToolTickedOffTwiceStaysOff()
        Dim loCore As Core = FrontEndSession.Core
        Dim loSettings As Settings.Config.ContractSettings = loCore.Settings.ContractSettings
        ' Saves the toolbar and separate order type, so Finally can restore them.
        Dim leToolbar As OrderToolbarType = loSettings.OrderToolbar
        Dim leSeparate As ScreenOrderType = loSettings.ScreenOrderType
        ' The shared settings host, reached by reflection and called late-bound as in the test
        ' above.
        Dim loHost As Object = GetType(Core).Assembly.GetType("DALLEDEX.T4Screen2.Settings.SharedSettingsHost").GetField("Instance").GetValue(Nothing)
        ' Applies a named grid parameter through UpdateValue, as the property grid does on a tick.
        Dim Tick = Sub(psName As String, pblnValue As Boolean)
                       FrontEndSession.OnUi(Sub() CType(loHost.GetConfigurationParameters(), IEnumerable(Of DALLEDEX.T4Grid.Configuration.ConfigParameter)).
                                                      First(Function(p) p.Owner Is loSettings AndAlso p.ParamName = psName).UpdateValue(pblnValue))
                   End Sub
        Try
            ' Each tool goes on, off, and off once more; the repeated off must not flip it back
            ' on.
            For Each lsName As String In {"Reverse Position", "Stop Limit"}
                Tick(lsName, True)
                Tick(lsName, False)
                Tick(lsName, False)
            Next
            ' The settings' own flags are read right after the grid updates.
            Assert.False(loSettings.ShowReverse, "Reverse Position on after ticked off twice")
            Assert.False(loSettings.SeparateStopLimit, "Stop Limit on after ticked off twice")
        Finally
            FrontEndSession.OnUi(Sub()
                                     ' Restores the saved values and raises a change of all
                                     ' settings, so later tests start from them.
                                     loSettings.OrderToolbar = leToolbar
                                     loSettings.ScreenOrderType = leSeparate
                                     loCore.Settings.RaiseSettingsChanged(Settings.DefaultSettings.SettingType.All)
                                 End Sub)
        End Try
    End Sub

    ''' <summary>
    ''' The activation popup on a trade-price activation being edited: switched to the bid trigger and
    ''' back to the trade trigger, it has no direction picked, so OK stays off until one is picked.
    ''' </summary>
    <Fact>
    Public Sub ActivationPopup_TriggerSwitchedAwayAndBackWaitsForADirection()
        Dim loCore As Core = FrontEndSession.Core
        ' GetES supplies the market the activation is built on.
        Dim loMarket As DALLEDEX.APIPlus.Market = FrontEndSession.GetES(loCore)
        Dim loPopup As frmActivation = Nothing
        ' Check sets a named radio button of the popup; Checked and OKEnabled read its state. All
        ' three go through OnUi because the popup is a UI form.
        Dim Check = Sub(psButton As String) FrontEndSession.OnUi(Sub() CType(FrontEndSession.Member(loPopup, psButton), RadioButton).Checked = True)
        Dim Checked = Function(psButton As String) FrontEndSession.OnUi(Function() CType(FrontEndSession.Member(loPopup, psButton), RadioButton).Checked)
        Dim OKEnabled = Function() FrontEndSession.OnUi(Function() CType(FrontEndSession.Member(loPopup, "bbOK"), Control).Enabled)
        ' The main form is shown first, because it is passed as the popup's owner.
        FrontEndSession.OnUi(Sub() loCore.Forms.MainForm.Show())
        Try
            FrontEndSession.OnUi(Sub()
                                     ' An existing trade-at-or-above activation with a price is
                                     ' handed to Display, so the popup opens on it, with the trade
                                     ' trigger and At/Above picked.
                                     Dim loActivation As New DALLEDEX.APIPlus.Activation(loMarket, ActivationType.TradeAtAbove)
                                     loActivation.Price = New Price(5300D)
                                     loPopup = New frmActivation
                                     loPopup.Display(loCore.Forms.MainForm, New Drawing.Point(300, 300), loMarket, loActivation)
                                 End Sub)
            ' The activation being edited is complete, so OK starts enabled.
            Assert.True(Checked("brbAtAbove") AndAlso OKEnabled(), "the activation being edited not shown with its direction and OK")
            ' Switching to the bid trigger must turn OK off.
            Check("brbBidPrice")
            Assert.False(OKEnabled(), "OK on after the switch to the bid trigger")
            ' Back on the trade trigger, the earlier direction must not come back by itself, and
            ' OK stays off.
            Check("brbTradePrice")
            Assert.False(Checked("brbAtAbove") OrElse Checked("brbAtBelow"), "a direction still picked")
            Assert.False(OKEnabled(), "OK on with no direction picked")
            ' Picking a direction completes the activation again, so OK comes back on.
            Check("brbAtBelow")
            Assert.True(OKEnabled(), "OK off with a direction picked")
        Finally
            ' The popup is closed only if it was made.
            If loPopup IsNot Nothing Then FrontEndSession.OnUi(Sub() loPopup.Close())
        End Try
    End Sub

End Class
