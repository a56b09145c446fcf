Imports System.Xml
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.UserEdit.Editors
Imports DALLEDEX.T4Screen2.Settings

Namespace OrderBook
    ''' <summary>
    ''' The order book's grid: one row per order of the shown orderbook (an account's, the selected
    ''' account's or every account's), one layout per OrderViewType (each view keeps the orders its
    ''' status rules select), the filter bar's filters, the tools and the settings.
    ''' </summary>
    Partial Public Class OrderBookGrid

        ''' <summary>Separates the order text, user and firm kept in one order Tag.</summary>
        Private Const TAG_DELIMITER As Char = "|"c

#Region "Properties"

        ''' <summary>Only this account's orders (Nothing: the selected account or all accounts).</summary>
        Public Property AccountSpecific As Account
            Get
                Return moAccountSpecific
            End Get
            Set(ByVal value As Account)
                ' Setting the account re-picks the orderbook through UpdateOrderBook.
                ' PositionSpecific is left as it is.
                moAccountSpecific = value
                UpdateOrderBook()
            End Set
        End Property

        ''' <summary>Only the orders of this position (its account's orderbook, its market).</summary>
        Public Property PositionSpecific As Position
            Get
                Return moPositionSpecific
            End Get
            Set(ByVal value As Position)
                moPositionSpecific = value
                ' The position's account becomes the specific account, so UpdateOrderBook picks
                ' that account's orderbook and IsOrderInView narrows it to the position's market.
                ' Clearing the position leaves moAccountSpecific unchanged.
                If value IsNot Nothing Then moAccountSpecific = value.Account
                UpdateOrderBook()
            End Set
        End Property

        ''' <summary>Whether the "selected account only" check box is offered.</summary>
        Public Property ShowSelectedAccount As Boolean
            Get
                Return chkSelectedAccount.Visible
            End Get
            Set(ByVal value As Boolean)
                chkSelectedAccount.Visible = value
            End Set
        End Property

        Public Property GridCellBorder As Color
            Get
                Return CType(moGridCellBorder, Color)
            End Get
            Set(ByVal value As Color)
                moGridCellBorder = value
                ' The grid's gridlines take the color at once, as well as the stored value.
                pgOrders.GridlineColor = value
            End Set
        End Property

        ''' <summary>The view shown: its layout, its tab and the orders its rules select (Undefined, no view asked for, keeps it).</summary>
        Public Property OrderView As OrderViewType
            Get
                Return meOrderViewType
            End Get
            Set(ByVal value As OrderViewType)
                ' Setting the current view again, or Undefined, changes nothing.
                If meOrderViewType <> value AndAlso value <> OrderViewType.Undefined Then
                    ' The field is set before the tab is selected. If SelectItem raises
                    ' ddTabs.CheckedChanged, ddTabs_CheckedChanged sets OrderView to the same
                    ' value, and the test above returns instead of recursing.
                    meOrderViewType = value
                    ' ddTabs may be Nothing or hold no tabs before CreateTabs has run.
                    If ddTabs IsNot Nothing AndAlso ddTabs.Count > 0 Then ddTabs.SelectItem(value.ToString, True)
                    ' SetView switches the layout and column settings. RefreshGrid then rebuilds
                    ' the rows, because IsOrderInView's rules depend on the view.
                    SetView()
                    RefreshGrid()
                End If
            End Set
        End Property

        Private Property Orderbook As APIPlus.Orderbook
            Get
                Return moOrderbook
            End Get
            Set(ByVal value As APIPlus.Orderbook)
                ' moOrderbook is handled with Handles clauses, so it is WithEvents. Assigning it
                ' moves the OrderAdded, OrderRemoved, OrderUpdate and OrderFill handlers to the
                ' new orderbook.
                If moOrderbook IsNot value Then
                    moOrderbook = value
                    ' The grid rebuilds only on an actual change; assigning the same orderbook
                    ' does nothing. That is why LoadSettings calls RefreshGrid itself.
                    GUIInvoke(Me, New MethodInvoker(AddressOf RefreshGrid), Nothing, True)
                End If
            End Set
        End Property

#End Region

#Region "Set-up"

        Private Sub InitGrid()
            Try
                With pgOrders
                    .AsyncMode = AsyncMode.Off
                    .SelectionMode = T4Grid.SelectionMode.DataRowsOnly
                    .GroupSelectionMode = GroupSelectionMode.All
                    ' UniqueID is the grid's find key. RemoveRow takes the UniqueID, and
                    ' UpdateOrders relies on AddRow to update an order's existing row rather than
                    ' add another.
                    .SetFindDataIndex(OColDataIndex.UniqueID)
                    .AutoSizeOnFontChange = BestFitType.All
                    .DefaultGridStyles.Grid.AllMargins = 2
                    .GroupMode = T4Grid.GroupMode.ExpandoColHeaders
                    .EditMode = EditMode.CustomRectangleTab
                    ' Row focus is what TryGetFocusedOrder, the context menu and the ticket keys
                    ' work from.
                    .FocusMode = FocusMode.Row
                    .WrapRowFocus = True
                    .UpdateStyle()
                End With
                ' This controller puts the column best-fit items on the same context menu as the
                ' order commands.
                moBestFitController = New MenuControllerBestFitColumns(pgOrders, mnuContext)
                ' The tabs are created here, so OrderView and LoadSettings can select a tab only
                ' after InitGrid has run.
                CreateTabs()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>One tab per view; each tab's name is its OrderViewType's name.</summary>
        Private Sub CreateTabs()
            Dim loTabs As New List(Of DropDownItem)
            ' Only these eight views get tabs. The others, such as WorkingGTC or BackofficeFills,
            ' are reached through OrderView or a saved layout name in LoadSettings, and
            ' IsOrderInView has rules for them too.
            For Each leView As OrderViewType In New OrderViewType() {OrderViewType.All, OrderViewType.Working, OrderViewType.WorkingAndHeld, OrderViewType.Filled,
                                                                     OrderViewType.Canceled, OrderViewType.Rejected, OrderViewType.Held, OrderViewType.CurrentDayAll}
                ' The item's name is the view's enum name, which OrderView and LoadSettings pass
                ' to ddTabs.SelectItem. Its last argument, the enum value, is read back from Tag
                ' by ddTabs_CheckedChanged.
                loTabs.Add(New DropDownItem(leView.ToString, "OrderView", ResourceManager.GetResourceString(Me.GetType(), GetViewText(leView)), Nothing, Nothing, Nothing, 60, Nothing, leView))
            Next
            ddTabs.SetTabs(loTabs)
        End Sub

        Private Function GetViewText(ByVal peView As OrderViewType) As String
            ' This returns resource keys, not shown text; callers pass the result through
            ' ResourceManager.GetResourceString. Views not listed use their enum name as the key,
            ' so Working gives "Working".
            Select Case peView
                Case OrderViewType.WorkingAndHeld : Return "Working and Held"
                Case OrderViewType.CurrentDayAll : Return "Today"
                Case OrderViewType.WorkingGTC : Return "Working GTC"
                Case OrderViewType.WorkingNoGTC : Return "Working Day"
                Case OrderViewType.CurrentDayFills : Return "Today's Fills"
                Case OrderViewType.CurrentDayFillsNoPit : Return "Today's Fills (No Pit)"
                Case OrderViewType.RolloverAndBackofficeFills : Return "Rollover and Back Office"
                Case OrderViewType.BackofficeFills : Return "Back Office"
                Case OrderViewType.PitTrades : Return "Pit Trades"
                Case Else : Return peView.ToString
            End Select
        End Function

        Private Sub ddTabs_CheckedChanged(ByVal sender As Object, ByVal poDropDownItem As DropDownItem) Handles ddTabs.CheckedChanged
            ' Items whose Tag is not an OrderViewType are ignored.
            If poDropDownItem IsNot Nothing AndAlso TypeOf poDropDownItem.Tag Is OrderViewType Then OrderView = CType(poDropDownItem.Tag, OrderViewType)
        End Sub

        ''' <summary>A click on the tabs clears the grid's selection, so no command acts on rows picked in another view.</summary>
        Private Sub ddTabs_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles ddTabs.MouseUp
            ClearSelection()
        End Sub

        ''' <summary>The header is as tall as the tab strip (its tabs grow with their font).</summary>
        Private Sub ddTabs_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddTabs.SizeChanged
            ' The height is written only when it differs.
            If pnlHeader.Height <> ddTabs.Height Then pnlHeader.Height = ddTabs.Height
        End Sub

        Public Sub InitTools()
            Try
                tsTools.Renderer = StandardRenderer.DefaultRenderer()
                tssbTools.DropDown.Renderer = StandardRenderer.DefaultRenderer()
                ' The items are cleared first, so InitTools can run again without duplicating the
                ' tools.
                tssbTools.DropDownItems.Clear()
                AddTool("Print", "Print", PngResource.IMG_PRINT)
                AddTool("Copy", "Copy to clipboard", PngResource.IMG_COPY)
                AddTool("Excel", "Save to Excel", PngResource.IMG_EXCEL)
                AddTool("PDF", "Save as PDF", PngResource.pdf)
                AddTool("Reports", "Report", PngResource.Export)
                AddTool("OpenChecked", "Open checked orders", PngResource.IMG_PRINT)
                AddTool("SaveChecked", "Save checked orders", PngResource.Save)
                ' Print is the split button's tool until LoadSettings restores another. Tag holds
                ' the tool's Name, and SaveSettings writes it only when it is not Print.
                tssbTools.ImageResource = PngResource.IMG_PRINT
                tssbTools.Tag = "Print"
                tssbTools.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Print")
                ' The button part of the split button calls ToolClick too, as each item added by
                ' AddTool does.
                AddHandler tssbTools.ButtonClick, AddressOf ToolClick
                tsbFilter.Checked = GlobalCore.Settings.OrderbookSettings.ShowFilterBar
                PopulateFirmList(ddcbFirms)
                ' The firm filter and its label are shown only when ddcbFirms holds more than one
                ' item.
                ddcbFirms.Visible = ddcbFirms.Count > 1
                bldlFirm.Visible = ddcbFirms.Visible
                CreateChkList()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>The order check filter: checked 1, checked 2, both, or their unchecked forms.</summary>
        Private Sub CreateChkList()
            ' The list is cleared first, so a repeated call does not duplicate the items.
            ddcbChk.Clear()
            For Each lasItem As String() In New String()() {New String() {"C1", "Checked 1"}, New String() {"C2", "Checked 2"}, New String() {"B", "Both Checked"},
                                                             New String() {"UC1", "Unchecked 1"}, New String() {"UC2", "Unchecked 2"}, New String() {"UB", "Both Unchecked"}}
                ' The first string is the item's Name, which MatchesChkFilter switches on. The
                ' English second string serves both as the resource key for the item's text and as
                ' the last argument.
                ddcbChk.Add(New DropDownItem(lasItem(0), "Chk", ResourceManager.GetResourceString(Me.GetType(), "All Orders"), ResourceManager.GetResourceString(Me.GetType(), lasItem(1)), lasItem(1)))
            Next
        End Sub

        ''' <summary>Whether the order's check boxes match the check filter item psName.</summary>
        Private Shared Function MatchesChkFilter(ByVal poOrder As Order, ByVal psName As String) As Boolean
            ' Only CheckState.Checked counts, so an Indeterminate box is treated as unchecked.
            Dim lb1 As Boolean = poOrder.Checked1 = CheckState.Checked
            Dim lb2 As Boolean = poOrder.Checked2 = CheckState.Checked
            ' For example, Checked1 Checked with Checked2 Unchecked matches C1 and UC2, but not
            ' C2, B, UC1 or UB.
            Select Case psName
                Case "C1" : Return lb1
                Case "C2" : Return lb2
                Case "B" : Return lb1 AndAlso lb2
                Case "UC1" : Return Not lb1
                Case "UC2" : Return Not lb2
                Case "UB" : Return Not lb1 AndAlso Not lb2
                ' Any other name lets every order through.
                Case Else : Return True
            End Select
        End Function

        ''' <summary>The item's Name is the key ToolClick, LoadSettings and SaveSettings use.</summary>
        Private Sub AddTool(ByVal psName As String, ByVal psText As String, ByVal peImage As PngResource)
            Dim loItem As ToolStripBetterMenuItem = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType, psText), peImage, AddressOf ToolClick)
            ' The text and tooltip are localized, but the Name stays the untranslated key.
            loItem.Name = psName
            loItem.ToolTipText = ResourceManager.GetResourceString(Me.GetType, psText)
            loItem.AutoToolTip = True
        End Sub

        ''' <summary>The revise ticket starts closed; a row's Revise opens it.</summary>
        Private Sub InitTicket()
            ' Hiding the panel makes Enter in TicketOnKeyDown open a ticket again and stops
            ' TicketOnKeyPress redirecting digits. Clearing moOrderRevise makes the ticket's
            ' buttons and ReviseFromTicket return early.
            pnlTicket.Visible = False
            moOrderRevise = Nothing
        End Sub

        ''' <summary>The columns of one view, filed under the view's name.</summary>
        Private Sub CreateColumns(ByVal peView As OrderViewType)
            Try
                ' Each view's columns form a layout named by the view's enum name. SetView selects
                ' the layout by that name, and LoadSettings parses the saved layout's name back
                ' into the view.
                Dim lsLayout As String = peView.ToString
                ' One check-box editor instance serves both order check columns.
                Dim loCheckBoxEditor As New CheckBoxEditor
            ' Each column's key is its OColDataIndex name. SetView and tsbQuickSort_Click look up
            ' the Time column by that key.
            pgOrders.AddColumn(lsLayout, OColDataIndex.Market.ToString, OColDataIndex.Market, ResourceManager.GetResourceString(Me.GetType, "Market"), True, TextAlignment.MiddleLeft, FormatType.None, , 120)
            pgOrders.AddColumn(lsLayout, OColDataIndex.BuySell.ToString, OColDataIndex.BuySell, ResourceManager.GetResourceString(Me.GetType, "Buy/Sell"), True, TextAlignment.MiddleLeft, FormatType.None, , 50)
            pgOrders.AddColumn(lsLayout, OColDataIndex.CurrentVolume.ToString, OColDataIndex.CurrentVolume, ResourceManager.GetResourceString(Me.GetType, "Volume"), True, TextAlignment.MiddleRight, FormatType.Integer, , 60)
            pgOrders.AddColumn(lsLayout, OColDataIndex.Summary_OrderType.ToString, OColDataIndex.Summary_OrderType, ResourceManager.GetResourceString(Me.GetType, "Order Type"), True, TextAlignment.MiddleLeft, FormatType.None, , 90)
            pgOrders.AddColumn(lsLayout, OColDataIndex.CurrentLimitPrice.ToString, OColDataIndex.CurrentLimitPrice, ResourceManager.GetResourceString(Me.GetType, "Limit"), True, TextAlignment.MiddleRight, FormatType.None, , 70)
            pgOrders.AddColumn(lsLayout, OColDataIndex.CurrentStopPrice.ToString, OColDataIndex.CurrentStopPrice, ResourceManager.GetResourceString(Me.GetType, "Stop"), True, TextAlignment.MiddleRight, FormatType.None, , 70)
            pgOrders.AddColumn(lsLayout, OColDataIndex.Status.ToString, OColDataIndex.Status, ResourceManager.GetResourceString(Me.GetType, "Status"), True, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.WorkingVolume.ToString, OColDataIndex.WorkingVolume, ResourceManager.GetResourceString(Me.GetType, "Working"), True, TextAlignment.MiddleRight, FormatType.Integer, , 60)
            pgOrders.AddColumn(lsLayout, OColDataIndex.TotalFillVolume.ToString, OColDataIndex.TotalFillVolume, ResourceManager.GetResourceString(Me.GetType, "Filled"), True, TextAlignment.MiddleRight, FormatType.Integer, , 60)
            pgOrders.AddColumn(lsLayout, OColDataIndex.FillAvgPrice.ToString, OColDataIndex.FillAvgPrice, ResourceManager.GetResourceString(Me.GetType, "Avg Fill"), True, TextAlignment.MiddleRight, FormatType.None, , 70)
            pgOrders.AddColumn(lsLayout, OColDataIndex.Time.ToString, OColDataIndex.Time, ResourceManager.GetResourceString(Me.GetType, "Time"), True, TextAlignment.MiddleLeft, FormatType.None, , 100)
            pgOrders.AddColumn(lsLayout, OColDataIndex.Account.ToString, OColDataIndex.Account, ResourceManager.GetResourceString(Me.GetType, "Account"), True, TextAlignment.MiddleLeft, FormatType.None, , 90)
            pgOrders.AddColumn(lsLayout, OColDataIndex.AccountNumber.ToString, OColDataIndex.AccountNumber, ResourceManager.GetResourceString(Me.GetType, "Account Number"), False, TextAlignment.MiddleLeft, FormatType.None, , 90)
            pgOrders.AddColumn(lsLayout, OColDataIndex.AccountID.ToString, OColDataIndex.AccountID, ResourceManager.GetResourceString(Me.GetType, "Account ID"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.AccountCode.ToString, OColDataIndex.AccountCode, ResourceManager.GetResourceString(Me.GetType, "Account Code"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.Firm.ToString, OColDataIndex.Firm, ResourceManager.GetResourceString(Me.GetType, "Firm"), False, TextAlignment.MiddleLeft, FormatType.None, , 70)
            pgOrders.AddColumn(lsLayout, OColDataIndex.ExchangeID.ToString, OColDataIndex.ExchangeID, ResourceManager.GetResourceString(Me.GetType, "Exchange ID"), False, TextAlignment.MiddleLeft, FormatType.None, , 70)
            pgOrders.AddColumn(lsLayout, OColDataIndex.ContractID.ToString, OColDataIndex.ContractID, ResourceManager.GetResourceString(Me.GetType, "Contract ID"), False, TextAlignment.MiddleLeft, FormatType.None, , 70)
            pgOrders.AddColumn(lsLayout, OColDataIndex.TimeType.ToString, OColDataIndex.TimeType, ResourceManager.GetResourceString(Me.GetType, "Time Type"), False, TextAlignment.MiddleLeft, FormatType.None, , 60)
            pgOrders.AddColumn(lsLayout, OColDataIndex.PriceType.ToString, OColDataIndex.PriceType, ResourceManager.GetResourceString(Me.GetType, "Price Type"), False, TextAlignment.MiddleLeft, FormatType.None, , 60)
            pgOrders.AddColumn(lsLayout, OColDataIndex.StatusDetail.ToString, OColDataIndex.StatusDetail, ResourceManager.GetResourceString(Me.GetType, "Status Detail"), False, TextAlignment.MiddleLeft, FormatType.None, , 150)
            pgOrders.AddColumn(lsLayout, OColDataIndex.Change.ToString, OColDataIndex.Change, ResourceManager.GetResourceString(Me.GetType, "Change"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.ResponsePending.ToString, OColDataIndex.ResponsePending, ResourceManager.GetResourceString(Me.GetType, "Response Pending"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.SubmitTime.ToString, OColDataIndex.SubmitTime, ResourceManager.GetResourceString(Me.GetType, "Submit Time"), False, TextAlignment.MiddleLeft, FormatType.None, , 100)
            pgOrders.AddColumn(lsLayout, OColDataIndex.ExchangeTime.ToString, OColDataIndex.ExchangeTime, ResourceManager.GetResourceString(Me.GetType, "Exchange Time"), False, TextAlignment.MiddleLeft, FormatType.None, , 100)
            pgOrders.AddColumn(lsLayout, OColDataIndex.TradeDate.ToString, OColDataIndex.TradeDate, ResourceManager.GetResourceString(Me.GetType, "Trade Date"), False, TextAlignment.MiddleLeft, FormatType.[Date], , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.NewVolume.ToString, OColDataIndex.NewVolume, ResourceManager.GetResourceString(Me.GetType, "New Volume"), False, TextAlignment.MiddleRight, FormatType.Integer, , 60)
            pgOrders.AddColumn(lsLayout, OColDataIndex.NewLimitPrice.ToString, OColDataIndex.NewLimitPrice, ResourceManager.GetResourceString(Me.GetType, "New Limit"), False, TextAlignment.MiddleRight, FormatType.None, , 70)
            pgOrders.AddColumn(lsLayout, OColDataIndex.NewStopPrice.ToString, OColDataIndex.NewStopPrice, ResourceManager.GetResourceString(Me.GetType, "New Stop"), False, TextAlignment.MiddleRight, FormatType.None, , 70)
            pgOrders.AddColumn(lsLayout, OColDataIndex.CurrentMaxShow.ToString, OColDataIndex.CurrentMaxShow, ResourceManager.GetResourceString(Me.GetType, "Max Show"), False, TextAlignment.MiddleRight, FormatType.Integer, , 60)
            pgOrders.AddColumn(lsLayout, OColDataIndex.NewMaxShow.ToString, OColDataIndex.NewMaxShow, ResourceManager.GetResourceString(Me.GetType, "New Max Show"), False, TextAlignment.MiddleRight, FormatType.Integer, , 60)
            pgOrders.AddColumn(lsLayout, OColDataIndex.TrailPrice.ToString, OColDataIndex.TrailPrice, ResourceManager.GetResourceString(Me.GetType, "Trail Price"), False, TextAlignment.MiddleRight, FormatType.None, , 70)
            pgOrders.AddColumn(lsLayout, OColDataIndex.ActionPrice.ToString, OColDataIndex.ActionPrice, ResourceManager.GetResourceString(Me.GetType, "Action Price"), False, TextAlignment.MiddleRight, FormatType.None, , 70)
            pgOrders.AddColumn(lsLayout, OColDataIndex.Summary_Status.ToString, OColDataIndex.Summary_Status, ResourceManager.GetResourceString(Me.GetType, "Summary Status"), False, TextAlignment.MiddleLeft, FormatType.None, , 100)
            pgOrders.AddColumn(lsLayout, OColDataIndex.Summary_Volume.ToString, OColDataIndex.Summary_Volume, ResourceManager.GetResourceString(Me.GetType, "Summary Volume"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.Summary_Activation.ToString, OColDataIndex.Summary_Activation, ResourceManager.GetResourceString(Me.GetType, "Activation"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.Summary_ExchangeOrderRef.ToString, OColDataIndex.Summary_ExchangeOrderRef, ResourceManager.GetResourceString(Me.GetType, "Exchange Order Ref"), False, TextAlignment.MiddleLeft, FormatType.None, , 100)
            pgOrders.AddColumn(lsLayout, OColDataIndex.ExchangeOrderID.ToString, OColDataIndex.ExchangeOrderID, ResourceManager.GetResourceString(Me.GetType, "Exchange Order ID"), False, TextAlignment.MiddleLeft, FormatType.None, , 100)
            pgOrders.AddColumn(lsLayout, OColDataIndex.ExchangeLoginID.ToString, OColDataIndex.ExchangeLoginID, ResourceManager.GetResourceString(Me.GetType, "Exchange Login"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.ExecutingLoginID.ToString, OColDataIndex.ExecutingLoginID, ResourceManager.GetResourceString(Me.GetType, "Executing Login"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.Username.ToString, OColDataIndex.Username, ResourceManager.GetResourceString(Me.GetType, "User"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.UserAddress.ToString, OColDataIndex.UserAddress, ResourceManager.GetResourceString(Me.GetType, "User Address"), False, TextAlignment.MiddleLeft, FormatType.None, , 90)
            pgOrders.AddColumn(lsLayout, OColDataIndex.AppName.ToString, OColDataIndex.AppName, ResourceManager.GetResourceString(Me.GetType, "Application"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.OpenClose.ToString, OColDataIndex.OpenClose, ResourceManager.GetResourceString(Me.GetType, "Open/Close"), False, TextAlignment.MiddleLeft, FormatType.None, , 60)
            pgOrders.AddColumn(lsLayout, OColDataIndex.CTI.ToString, OColDataIndex.CTI, ResourceManager.GetResourceString(Me.GetType, "CTI"), False, TextAlignment.MiddleLeft, FormatType.None, , 40)
            pgOrders.AddColumn(lsLayout, OColDataIndex.Origin.ToString, OColDataIndex.Origin, ResourceManager.GetResourceString(Me.GetType, "Origin"), False, TextAlignment.MiddleLeft, FormatType.None, , 50)
            pgOrders.AddColumn(lsLayout, OColDataIndex.MemberAllocation.ToString, OColDataIndex.MemberAllocation, ResourceManager.GetResourceString(Me.GetType, "Member Allocation"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.TraderAllocation.ToString, OColDataIndex.TraderAllocation, ResourceManager.GetResourceString(Me.GetType, "Trader Allocation"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.CustomerReference.ToString, OColDataIndex.CustomerReference, ResourceManager.GetResourceString(Me.GetType, "Customer Reference"), False, TextAlignment.MiddleLeft, FormatType.None, , 90)
            pgOrders.AddColumn(lsLayout, OColDataIndex.BillingFee.ToString, OColDataIndex.BillingFee, ResourceManager.GetResourceString(Me.GetType, "Billing Fee"), False, TextAlignment.MiddleLeft, FormatType.None, , 60)
            pgOrders.AddColumn(lsLayout, OColDataIndex.OmnibusAccount.ToString, OColDataIndex.OmnibusAccount, ResourceManager.GetResourceString(Me.GetType, "Omnibus Account"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.OrderLink.ToString, OColDataIndex.OrderLink, ResourceManager.GetResourceString(Me.GetType, "Order Link"), False, TextAlignment.MiddleLeft, FormatType.None, , 70)
            pgOrders.AddColumn(lsLayout, OColDataIndex.OrdersLinked.ToString, OColDataIndex.OrdersLinked, ResourceManager.GetResourceString(Me.GetType, "Orders Linked"), False, TextAlignment.MiddleLeft, FormatType.None, , 70)
            pgOrders.AddColumn(lsLayout, OColDataIndex.Fills.ToString, OColDataIndex.Fills, ResourceManager.GetResourceString(Me.GetType, "Fills"), False, TextAlignment.MiddleLeft, FormatType.None, , 60)
            pgOrders.AddColumn(lsLayout, OColDataIndex.Speed.ToString, OColDataIndex.Speed, ResourceManager.GetResourceString(Me.GetType, "Speed"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.Tag.ToString, OColDataIndex.Tag, ResourceManager.GetResourceString(Me.GetType, "Order Tag"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.TagRelationID.ToString, OColDataIndex.TagRelationID, ResourceManager.GetResourceString(Me.GetType, "Tag Relation ID"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.LastTradingDate.ToString, OColDataIndex.LastTradingDate, ResourceManager.GetResourceString(Me.GetType, "Last Trading Date"), False, TextAlignment.MiddleLeft, FormatType.[Date], , 90)
            pgOrders.AddColumn(lsLayout, OColDataIndex.ExpiryDate.ToString, OColDataIndex.ExpiryDate, ResourceManager.GetResourceString(Me.GetType, "Expiry Date"), False, TextAlignment.MiddleLeft, FormatType.None, , 70)
            pgOrders.AddColumn(lsLayout, OColDataIndex.SMPID.ToString, OColDataIndex.SMPID, ResourceManager.GetResourceString(Me.GetType, "SMP ID"), False, TextAlignment.MiddleLeft, FormatType.None, , 60)
            pgOrders.AddColumn(lsLayout, OColDataIndex.ATSRegulatoryID.ToString, OColDataIndex.ATSRegulatoryID, ResourceManager.GetResourceString(Me.GetType, "ATS Regulatory ID"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.HostedAt.ToString, OColDataIndex.HostedAt, ResourceManager.GetResourceString(Me.GetType, "Hosted At"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.ControlledBy.ToString, OColDataIndex.ControlledBy, ResourceManager.GetResourceString(Me.GetType, "Controlled By"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.AuthorizedTraderID.ToString, OColDataIndex.AuthorizedTraderID, ResourceManager.GetResourceString(Me.GetType, "Authorized Trader ID"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.OrderSource.ToString, OColDataIndex.OrderSource, ResourceManager.GetResourceString(Me.GetType, "Order Source"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.OrderSourceMethod.ToString, OColDataIndex.OrderSourceMethod, ResourceManager.GetResourceString(Me.GetType, "Order Source Method"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.RiskAccount.ToString, OColDataIndex.RiskAccount, ResourceManager.GetResourceString(Me.GetType, "Risk Account"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.ExecutionAccount.ToString, OColDataIndex.ExecutionAccount, ResourceManager.GetResourceString(Me.GetType, "Execution Account"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.InstructionExtra.ToString, OColDataIndex.InstructionExtra, ResourceManager.GetResourceString(Me.GetType, "Instruction Extra"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.FirstFillTime.ToString, OColDataIndex.FirstFillTime, ResourceManager.GetResourceString(Me.GetType, "First Fill"), False, TextAlignment.MiddleLeft, FormatType.None, , 100)
            pgOrders.AddColumn(lsLayout, OColDataIndex.LastFillTime.ToString, OColDataIndex.LastFillTime, ResourceManager.GetResourceString(Me.GetType, "Last Fill"), False, TextAlignment.MiddleLeft, FormatType.None, , 100)
            pgOrders.AddColumn(lsLayout, OColDataIndex.PIQOrders.ToString, OColDataIndex.PIQOrders, ResourceManager.GetResourceString(Me.GetType, "Orders Ahead"), False, TextAlignment.MiddleRight, FormatType.None, , 60)
            pgOrders.AddColumn(lsLayout, OColDataIndex.PIQContracts.ToString, OColDataIndex.PIQContracts, ResourceManager.GetResourceString(Me.GetType, "Contracts Ahead"), False, TextAlignment.MiddleRight, FormatType.None, , 60)
            pgOrders.AddColumn(lsLayout, OColDataIndex.ImpliedOrderText.ToString, OColDataIndex.ImpliedOrderText, ResourceManager.GetResourceString(Me.GetType, "Order Text"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.ImpliedUser.ToString, OColDataIndex.ImpliedUser, ResourceManager.GetResourceString(Me.GetType, "Order User"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.ImpliedFirm.ToString, OColDataIndex.ImpliedFirm, ResourceManager.GetResourceString(Me.GetType, "Order Firm"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
            pgOrders.AddColumn(lsLayout, OColDataIndex.UniqueID.ToString, OColDataIndex.UniqueID, ResourceManager.GetResourceString(Me.GetType, "Unique ID"), False, TextAlignment.MiddleLeft, FormatType.None, , 80)
                pgOrders.AddColumn(lsLayout, OColDataIndex.Chk1.ToString, OColDataIndex.Chk1, ResourceManager.GetResourceString(Me.GetType, "Order Check 1"), False, TextAlignment.MiddleCenter, FormatType.None, , 40, , , , loCheckBoxEditor)
                pgOrders.AddColumn(lsLayout, OColDataIndex.Chk2.ToString, OColDataIndex.Chk2, ResourceManager.GetResourceString(Me.GetType, "Order Check 2"), False, TextAlignment.MiddleCenter, FormatType.None, , 40, , , , loCheckBoxEditor)
                ' The Order Tags column uses moOrderTagEditor and shows the order's Tag, which
                ' GetArrayFromOrder puts into TagList.
                pgOrders.AddColumn(lsLayout, OColDataIndex.TagList.ToString, OColDataIndex.TagList, ResourceManager.GetResourceString(Me.GetType, "Order Tags"), False, TextAlignment.MiddleLeft, FormatType.None, , 80, , , , moOrderTagEditor)
                ' HighlightTime's header is not localized. Its value is the highlight expiry
                ' written by GetArrayFromOrder.
                pgOrders.AddColumn(lsLayout, OColDataIndex.HighlightTime.ToString, OColDataIndex.HighlightTime, "HighlightTime", False, TextAlignment.MiddleLeft, FormatType.None, , 80, True)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>Shows the current view's layout, its column settings and its default sort.</summary>
        Private Sub SetView()
            Try
                ' BeginUpdate and EndUpdate bracket the layout change. EndUpdate sits in Finally,
                ' so the two stay paired even when an exception is traced.
                pgOrders.BeginUpdate()
                pgOrders.SetGridLayout(meOrderViewType.ToString)
                ' When no layout by that name exists, the column settings and sort are left alone.
                If pgOrders.SelectedGridLayout IsNot Nothing Then
                    moColumnConfig.SetLayoutColumns(pgOrders.SelectedGridLayout.Columns)
                    ' A layout with its own sort, saved or set by the user, keeps it. Only an
                    ' unsorted layout gets newest-first by Time.
                    If pgOrders.SelectedGridLayout.SortedColumns.Count = 0 Then
                        pgOrders.SortColumn(pgOrders.SelectedGridLayout.Columns(OColDataIndex.Time.ToString), T4Grid.SortDirection.Descending, False)
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            Finally
                pgOrders.EndUpdate()
            End Try
            ' This runs after the grid update has ended: the check filter display is refreshed and
            ' listeners get the title of the new view.
            UpdateChkListDisplay()
            RaiseEvent ViewDescription(GetViewDescription())
        End Sub

        ''' <summary>Picks the orderbook: the position's or account's, else the selected account's or every account's.</summary>
        Private Sub UpdateOrderBook()
            ' Without GlobalCore there is no account data to pick from, so the property setters
            ' that call this before then only store their value.
            If GlobalCore Is Nothing Then Return
            Try
                ' The priority is: a specific account (PositionSpecific also sets it), then the
                ' selected account when the check box is on and an account is selected, then the
                ' host's orderbook across accounts.
                If moAccountSpecific IsNot Nothing Then
                    ' The assignment goes through the Orderbook property, so the grid rebuilds
                    ' only when the orderbook actually differs.
                    Orderbook = moAccountSpecific.Orderbook
                ElseIf chkSelectedAccount.Checked AndAlso GlobalCore.Account IsNot Nothing Then
                    Orderbook = GlobalCore.Account.Orderbook
                Else
                    Orderbook = GlobalCore.Host.AccountData.Orderbook
                End If
                ' The description is raised even when the orderbook stays the same, because the
                ' account named in it may have changed.
                RaiseEvent ViewDescription(GetViewDescription())
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Function GetViewDescription() As String
            ' For example, with English resources the Today view on an account numbered A1 reads
            ' "Order Book - Today - A1".
            Dim lsText As String = ResourceManager.GetResourceString(Me.GetType, "Order Book") & " - " & ResourceManager.GetResourceString(Me.GetType(), GetViewText(meOrderViewType))
            If moPositionSpecific IsNot Nothing Then
                ' A position adds both its account number and its market's short description. It
                ' takes precedence over the account and check-box cases, as in UpdateOrderBook.
                lsText &= " - " & moPositionSpecific.Account.AccountNumber & " " & moPositionSpecific.Market.Display.ShortDescription(False)
            ElseIf moAccountSpecific IsNot Nothing Then
                lsText &= " - " & moAccountSpecific.AccountNumber
            ElseIf chkSelectedAccount.Checked AndAlso GlobalCore.Account IsNot Nothing Then
                lsText &= " - " & GlobalCore.Account.AccountNumber
            End If
            Return lsText
        End Function

        Private Sub chkSelectedAccount_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkSelectedAccount.CheckedChanged
            UpdateOrderBook()
        End Sub

        Protected Overrides Sub OnCoreAccountChanged()
            MyBase.OnCoreAccountChanged()
            ' Only a grid that follows the selected account needs a new orderbook when the
            ' selected account changes.
            If moAccountSpecific Is Nothing AndAlso chkSelectedAccount.Checked Then UpdateOrderBook()
        End Sub

#End Region

#Region "Rows"

        ''' <summary>Rebuilds every row from the orderbook.</summary>
        Private Sub RefreshGrid()
            Try
                pgOrders.BeginUpdate()
                ' The rows are cleared and committed before any are added back, so no row of the
                ' previous orderbook or view survives.
                pgOrders.Rows.Clear()
                pgOrders.CommitChanges()
                If moOrderbook IsNot Nothing Then
                    ' The host's read lock is held only while the orderbook is enumerated. It is
                    ' released in Finally, also when AddRow throws.
                    GlobalCore.Host.EnterReadLock("OrderBookGrid::RefreshGrid", -1)
                    Try
                        For Each loOrder As Order In moOrderbook
                            ' Highlight is False, so a rebuild highlights no row; only updates
                            ' from orderbook events do.
                            If IsOrderInView(loOrder) Then pgOrders.AddRow(GetArrayFromOrder(loOrder, False))
                        Next
                    Finally
                        GlobalCore.Host.ExitLock("OrderBookGrid::RefreshGrid")
                    End Try
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            Finally
                ' EndUpdate always runs, paired with the BeginUpdate above, even when the rebuild
                ' fails.
                pgOrders.EndUpdate()
            End Try
            MBOSubscriptionCheck()
        End Sub

        ''' <summary>Adds, updates or (when it leaves the view) removes the orders' rows; changes highlight.</summary>
        Private Sub UpdateOrders(ByVal poOrders As IEnumerable, ByVal pbHighlight As Boolean)
            If poOrders Is Nothing Then Return
            ' When called off the control's thread, BeginInvoke queues the same call onto that
            ' thread and returns without waiting. poOrders is therefore enumerated later, on the
            ' UI thread.
            If InvokeRequired Then
                BeginInvoke(New Action(Of IEnumerable, Boolean)(AddressOf UpdateOrders), poOrders, pbHighlight)
                Return
            End If
            Try
                For Each loOrder As Order In poOrders
                    ' An order that no longer fits the view loses its row. For example, in the
                    ' Working view an order that becomes Finished is removed instead of updated.
                    If IsOrderInView(loOrder) Then
                        pgOrders.AddRow(GetArrayFromOrder(loOrder, pbHighlight))
                    Else
                        pgOrders.RemoveRow(CObj(loOrder.UniqueID))
                    End If
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub RemoveOrders(ByVal poOrders As IEnumerable)
            If poOrders Is Nothing Then Return
            If InvokeRequired Then
                BeginInvoke(New Action(Of IEnumerable)(AddressOf RemoveOrders), poOrders)
                Return
            End If
            For Each loOrder As Order In poOrders
                pgOrders.RemoveRow(CObj(loOrder.UniqueID))
            Next
        End Sub

        Private Sub moOrderbook_OrderAdded(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moOrderbook.OrderAdded
            ' New orders are highlighted.
            UpdateOrders(ToOrders(poOrders), True)
        End Sub

        Private Sub moOrderbook_OrderRemoved(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moOrderbook.OrderRemoved
            RemoveOrders(ToOrders(poOrders))
        End Sub

        Private Sub moOrderbook_OrderUpdate(ByVal sender As Object, ByVal e As OrderUpdateEventArgs) Handles moOrderbook.OrderUpdate
            ' Silent updates change the row without highlighting it.
            UpdateOrders(ToOrders(e.UpdateList), Not e.Silent)
        End Sub

        ''' <summary>The update list's orders (an UpdateList enumerates but is no IEnumerable).</summary>
        Private Shared Function ToOrders(ByVal poOrders As OrderList.UpdateList) As List(Of Order)
            Dim loOrders As New List(Of Order)
            If poOrders IsNot Nothing Then
                ' The copy is a fixed list, which UpdateOrders and RemoveOrders can hand to
                ' BeginInvoke and enumerate later.
                For Each loOrder As Order In poOrders
                    loOrders.Add(loOrder)
                Next
            End If
            Return loOrders
        End Function

        Private Sub moOrderbook_OrderFill(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Trade) Handles moOrderbook.OrderFill
            ' A fill refreshes the filled order's row, highlighted, and can move it into or out of
            ' the view.
            UpdateOrders(New Order() {poOrder}, True)
        End Sub

        ''' <summary>Whether the order belongs in the current view (status and price-type rules, specific position).</summary>
        Private Function IsOrderInView(ByVal poOrder As Order) As Boolean
            If poOrder Is Nothing Then Return False
            ' Markets are compared by reference, so only orders on the position's own Market
            ' object pass.
            If moPositionSpecific IsNot Nothing AndAlso poOrder.Market IsNot moPositionSpecific.Market Then Return False
            ' Working counts both Working and WorkingAtExchange. Finished and Cancelled both count
            ' as finished below.
            Dim lbWorking As Boolean = poOrder.Status = OrderStatus.Working OrElse poOrder.Status = OrderStatus.WorkingAtExchange
            Dim lbHeld As Boolean = poOrder.Status = OrderStatus.Held
            Dim lbFinished As Boolean = poOrder.Status = OrderStatus.Finished OrElse poOrder.Status = OrderStatus.Cancelled
            Dim lbPit As Boolean = poOrder.PriceType = PriceType.Pit OrElse poOrder.PriceType = PriceType.PitTrade OrElse poOrder.PriceType = PriceType.PitPriceType
            Dim lbBackOffice As Boolean = poOrder.PriceType = PriceType.BackOfficePosition
            Select Case meOrderViewType
                Case OrderViewType.Working, OrderViewType.SpreaderWorking : Return lbWorking
                Case OrderViewType.WorkingGTC : Return lbWorking AndAlso poOrder.TimeType = TimeType.GoodTillCancel
                Case OrderViewType.WorkingNoGTC : Return lbWorking AndAlso poOrder.TimeType <> TimeType.GoodTillCancel
                Case OrderViewType.Held : Return lbHeld
                Case OrderViewType.WorkingAndHeld : Return lbWorking OrElse lbHeld
                ' Any fill counts, so a part-filled working order shows in Filled as well as in
                ' Working.
                Case OrderViewType.Filled, OrderViewType.SpreaderFilled : Return poOrder.TotalFillVolume > 0
                ' For example, a finished 10-lot with 4 filled shows here and in Filled, while one
                ' with all 10 filled shows only in Filled.
                Case OrderViewType.Canceled, OrderViewType.SpreaderCancelled : Return lbFinished AndAlso poOrder.TotalFillVolume < poOrder.CurrentVolume
                Case OrderViewType.Rejected : Return poOrder.Status = OrderStatus.Rejected
                Case OrderViewType.PitTrades : Return lbPit
                Case OrderViewType.CurrentDayAll : Return poOrder.IsCurrentDayOrder
                Case OrderViewType.CurrentDayFills : Return poOrder.IsCurrentDayOrder AndAlso poOrder.TotalFillVolume > 0
                Case OrderViewType.CurrentDayFillsNoPit : Return poOrder.IsCurrentDayOrder AndAlso poOrder.TotalFillVolume > 0 AndAlso Not lbPit
                ' Prior-day positions join the back-office entries only in this view.
                Case OrderViewType.RolloverAndBackofficeFills : Return lbBackOffice OrElse poOrder.PriceType = PriceType.PriorDayPosition
                Case OrderViewType.BackofficeFills : Return lbBackOffice
                ' All, and any view not listed, shows every order.
                Case Else : Return True
            End Select
        End Function

        ''' <summary>The order's row, laid out by OColDataIndex (display values from Order.Display).</summary>
        Private Function GetArrayFromOrder(ByVal poOrder As Order, Optional ByVal pbHighlight As Boolean = False) As Object()
            ' VB sizes the array from 0 to ImpliedFirmNew, so ImpliedFirmNew must remain the
            ' highest OColDataIndex set below. Indexes left unset stay Nothing.
            Dim laValues(OColDataIndex.ImpliedFirmNew) As Object
            ' An exception part-way through is traced, and the values set so far are returned, so
            ' the row shows only partly.
            Try
                Dim loDisplay As OrderDisplay = poOrder.Display
                laValues(OColDataIndex.UniqueID) = poOrder.UniqueID
                laValues(OColDataIndex.Account) = loDisplay.Account
                laValues(OColDataIndex.AccountCode) = loDisplay.AccountCode
                laValues(OColDataIndex.AccountID) = loDisplay.AccountID
                laValues(OColDataIndex.AccountNumber) = loDisplay.AccountNumber
                laValues(OColDataIndex.AccountSvr) = loDisplay.AccountSvr
                laValues(OColDataIndex.AppName) = loDisplay.AppName
                laValues(OColDataIndex.BillingFee) = loDisplay.BillingFee
                laValues(OColDataIndex.BuySell) = poOrder.BuySell.ToString
                laValues(OColDataIndex.Change) = loDisplay.ChangeDisplay
                laValues(OColDataIndex.ContractID) = loDisplay.ContractID
                laValues(OColDataIndex.CTI) = loDisplay.CTI
                laValues(OColDataIndex.CurrentLimitPrice) = New NumericSortString(poOrder.CurrentLimitPrice, poOrder.Market)
                laValues(OColDataIndex.CurrentStopPrice) = New NumericSortString(poOrder.CurrentStopPrice, poOrder.Market)
                laValues(OColDataIndex.CurrentVolume) = poOrder.CurrentVolume
                laValues(OColDataIndex.CustomerReference) = loDisplay.CustomerReference
                laValues(OColDataIndex.Date) = loDisplay.Date
                laValues(OColDataIndex.ExchangeID) = loDisplay.ExchangeID
                laValues(OColDataIndex.ExchangeLoginID) = loDisplay.ExchangeLoginID
                laValues(OColDataIndex.ExchangeOrderID) = loDisplay.ExchangeOrderID
                laValues(OColDataIndex.ExchangeSvr) = loDisplay.ExchangeSvr
                laValues(OColDataIndex.ExchangeTime) = loDisplay.ExchangeTime
                laValues(OColDataIndex.ExecutingLoginID) = loDisplay.ExecutingLoginID
                laValues(OColDataIndex.Fills) = loDisplay.Fills
                laValues(OColDataIndex.Firm) = loDisplay.Firm
                laValues(OColDataIndex.Market) = loDisplay.Market
                laValues(OColDataIndex.MemberAllocation) = loDisplay.MemberAllocation
                laValues(OColDataIndex.NewLimitPrice) = loDisplay.NewLimitPrice
                laValues(OColDataIndex.NewStopPrice) = loDisplay.NewStopPrice
                laValues(OColDataIndex.NewVolume) = poOrder.NewVolume
                laValues(OColDataIndex.OmnibusAccount) = loDisplay.OmnibusAccount
                laValues(OColDataIndex.OpenClose) = loDisplay.OpenClose
                laValues(OColDataIndex.OrderLink) = loDisplay.OrderLink
                laValues(OColDataIndex.OrdersLinked) = loDisplay.OrdersLinked
                laValues(OColDataIndex.Origin) = loDisplay.Origin
                laValues(OColDataIndex.PriceType) = loDisplay.PriceType
                laValues(OColDataIndex.ResponsePending) = loDisplay.ResponsePending
                laValues(OColDataIndex.Speed) = loDisplay.Summary_Speed
                laValues(OColDataIndex.Status) = loDisplay.StatusDisplay
                laValues(OColDataIndex.StatusDetail) = loDisplay.StatusDetail
                laValues(OColDataIndex.SubmitTime) = poOrder.SubmitTime
                laValues(OColDataIndex.Summary_Activation) = loDisplay.Summary_Activation
                laValues(OColDataIndex.Summary_OrderType) = loDisplay.Summary_OrderType
                laValues(OColDataIndex.Summary_Status) = loDisplay.Summary_Status
                laValues(OColDataIndex.Summary_Volume) = loDisplay.Summary_Volume
                laValues(OColDataIndex.Tag) = loDisplay.Tag
                ' Time is the column that SetView and the quick sort sort by.
                ' pgOrders_CustomFormatCellDisplayText formats it.
                laValues(OColDataIndex.Time) = poOrder.Time
                laValues(OColDataIndex.TimeType) = loDisplay.TimeType
                laValues(OColDataIndex.TotalFillVolume) = poOrder.TotalFillVolume
                laValues(OColDataIndex.TradeDate) = poOrder.TradeDate
                laValues(OColDataIndex.TraderAllocation) = loDisplay.TraderAllocation
                laValues(OColDataIndex.TrailPrice) = loDisplay.TrailPrice
                laValues(OColDataIndex.UserAddress) = loDisplay.UserAddress
                laValues(OColDataIndex.Username) = loDisplay.Username
                laValues(OColDataIndex.UserSvr) = loDisplay.UserSvr
                laValues(OColDataIndex.WorkingVolume) = poOrder.WorkingVolume
                laValues(OColDataIndex.Summary_ExchangeOrderRef) = loDisplay.Summary_ExchangeOrderRef
                ' A changed order stays highlighted for HIGHLIGHTSECONDS (CustomCellStyle reads this).
                laValues(OColDataIndex.HighlightTime) = If(pbHighlight, HighResolutionDateTime.Now.AddSeconds(HIGHLIGHTSECONDS), Date.MinValue)
                laValues(OColDataIndex.Chk1) = poOrder.Checked1
                laValues(OColDataIndex.Chk2) = poOrder.Checked2
                laValues(OColDataIndex.CurrentMaxShow) = poOrder.CurrentMaxShow
                laValues(OColDataIndex.NewMaxShow) = poOrder.NewMaxShow
                laValues(OColDataIndex.LastTradingDate) = poOrder.Market.LastTradingDate
                laValues(OColDataIndex.ExpiryDate) = poOrder.Market.ExpiryDate
                laValues(OColDataIndex.FillAvgPrice) = loDisplay.FillAvgPrice
                laValues(OColDataIndex.SMPID) = loDisplay.SMPID
                laValues(OColDataIndex.ATSRegulatoryID) = loDisplay.ATSRegulatoryID
                laValues(OColDataIndex.HostedAt) = loDisplay.OrderHostedAt
                laValues(OColDataIndex.ControlledBy) = loDisplay.OrderControlledBy
                laValues(OColDataIndex.TagRelationID) = poOrder.TagRelationID
                laValues(OColDataIndex.AuthorizedTraderID) = loDisplay.AuthorizedTraderID
                laValues(OColDataIndex.OrderSource) = poOrder.OrderSource.ToString
                laValues(OColDataIndex.OrderSourceMethod) = poOrder.OrderSourceMethod.ToString
                laValues(OColDataIndex.RiskAccount) = loDisplay.RiskAccount
                laValues(OColDataIndex.ExecutionAccount) = loDisplay.ExecutionAccount
                laValues(OColDataIndex.TagList) = loDisplay.Tag
                laValues(OColDataIndex.InstructionExtra) = loDisplay.InstructionExtra
                laValues(OColDataIndex.ActionPrice) = loDisplay.ActionPriceDisplay
                laValues(OColDataIndex.PIQOrders) = loDisplay.PIQOrders
                laValues(OColDataIndex.PIQContracts) = loDisplay.PIQContracts
                ' The raw tag goes to OrderText1 and OrderNote; its split parts follow.
                laValues(OColDataIndex.OrderText1) = poOrder.Tag
                laValues(OColDataIndex.OrderNote) = poOrder.Tag
                Dim lsText As String = "", lsUser As String = "", lsFirm As String = ""
                ' The return value is ignored, and the parts are used whatever count the split
                ' gave. For example, "abc" fills only the order text.
                TryParseDelimitedTag(poOrder.Tag, lsText, lsUser, lsFirm)
                laValues(OColDataIndex.ImpliedOrderText) = lsText
                laValues(OColDataIndex.ImpliedUser) = lsUser
                laValues(OColDataIndex.ImpliedFirm) = lsFirm
                ' The New columns get the same three parts.
                laValues(OColDataIndex.ImpliedOrderTextNew) = lsText
                laValues(OColDataIndex.ImpliedUserNew) = lsUser
                laValues(OColDataIndex.ImpliedFirmNew) = lsFirm
                Dim loTrades As New List(Of Date)
                ' An order with no trades leaves both fill-time cells Nothing. The formatter then
                ' leaves those cells to the grid's default text.
                For Each loTrade As Trade In poOrder.Trades.Trades
                    loTrades.Add(loTrade.Time)
                Next
                If loTrades.Count > 0 Then
                    ' For example, trades at 10:02 and 09:58 give a first fill of 09:58 and a last
                    ' fill of 10:02, whatever their order in the list.
                    laValues(OColDataIndex.FirstFillTime) = loTrades.Min()
                    laValues(OColDataIndex.LastFillTime) = loTrades.Max()
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return laValues
        End Function

        ''' <summary>
        ''' Times show the time of day, with the date when it is not today (no time: empty); the
        ''' expiry (yyyymmdd, day 00 for a month) shows as a date.
        ''' </summary>
        Private Sub pgOrders_CustomFormatCellDisplayText(ByVal sender As Object, ByVal e As CustomFormatTextEventArgs) Handles pgOrders.CustomFormatCellDisplayText
            Try
                Select Case e.Column.DataIndex
                    Case OColDataIndex.Time, OColDataIndex.SubmitTime, OColDataIndex.ExchangeTime, OColDataIndex.FirstFillTime, OColDataIndex.LastFillTime
                        ' Values that are not a Date are left to the grid's default text.
                        If Not TypeOf e.Value Is Date Then Return
                        Dim ldTime As Date = CDate(e.Value)
                        ' Date.MinValue, which GetArrayFromOrder also uses as "no highlight",
                        ' shows here as an empty cell.
                        If ldTime = Date.MinValue Then
                            e.FormattedValue = ""
                        Else
                            ' For example, 14:05:03.250 today shows as "2:05:03.250 PM" in an
                            ' English culture. Another day adds " - " with the day, the
                            ' abbreviated month and the year. The current culture decides the
                            ' AM/PM and month text.
                            e.FormattedValue = ldTime.ToString(If(ldTime.Date = Now.Date, "h:mm:ss.fff tt", "h:mm:ss.fff tt - dd MMM yyyy"))
                        End If
                    Case OColDataIndex.ExpiryDate
                        ' Values under 10000 are skipped because their year part would be 0, which
                        ' cannot form a Date.
                        If Not TypeOf e.Value Is Integer OrElse CInt(e.Value) < 10000 Then Return
                        Dim liExpiry As Integer = CInt(e.Value)
                        ' The integer divisions split yyyymmdd: \ 10000 gives the year, \ 100 Mod
                        ' 100 the month, and Mod 100 the day.
                        Dim ldMonth As New Date(liExpiry \ 10000, liExpiry \ 100 Mod 100, 1)
                        ' Day 0 shows only the month and year. Day n is the month's first day plus
                        ' n - 1 days, so day 15 is AddDays(14).
                        e.FormattedValue = If(liExpiry Mod 100 = 0, ldMonth.ToString("MMM yyyy"), ldMonth.AddDays(liExpiry Mod 100 - 1).ToString("d MMM yyyy"))
                End Select
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>Splits "text|user|firm"; a Tag without the delimiter is all order text.</summary>
        Private Shared Function TryParseDelimitedTag(ByVal psTag As String, ByRef psText As String, ByRef psUser As String, ByRef psFirm As String) As Boolean
            ' The outputs are reset first, so a Nothing or empty tag leaves all three empty and
            ' returns False.
            psText = "" : psUser = "" : psFirm = ""
            If String.IsNullOrEmpty(psTag) Then Return False
            ' For example, "note|u1" gives text "note", user "u1" and firm "", and returns False.
            ' "a|b|c" fills all three and returns True. A four-part tag fills the three from its
            ' first three parts and returns False.
            Dim lasParts As String() = psTag.Split(TAG_DELIMITER)
            psText = lasParts(0)
            If lasParts.Length > 1 Then psUser = lasParts(1)
            If lasParts.Length > 2 Then psFirm = lasParts(2)
            Return lasParts.Length = 3
        End Function

        Private Shared Function BuildDelimitedTag(ByVal psText As String, ByVal psUser As String, ByVal psFirm As String) As String
            ' This is the inverse of TryParseDelimitedTag. The round trip holds only when no part
            ' contains "|", because an extra delimiter would shift the parts.
            Return String.Join(TAG_DELIMITER, New String() {psText, psUser, psFirm})
        End Function

        ''' <summary>The filter bar: firm, exchanges or contracts, and the order check box.</summary>
        Private Sub pgOrders_CustomFilterRow(ByVal sender As Object, ByVal e As CustomFilterEventArgs) Handles pgOrders.CustomFilterRow
            Try
                ' Rows stay visible when there is no orderbook or when the row's order cannot be
                ' found.
                If moOrderbook Is Nothing Then Return
                Dim loOrder As Order = moOrderbook(CStr(e.Row(OColDataIndex.UniqueID)))
                If loOrder Is Nothing Then Return
                ' The filters are tried in order, and the first one that excludes the row hides
                ' it. Each applies only when its control is checked.
                If ddcbFirms.Checked AndAlso ddcbFirms.DropDownItem IsNot Nothing AndAlso loOrder.Account.Firm <> ddcbFirms.DropDownItem.Name Then
                    e.Filtered = True
                ElseIf bcbExchanges.Checked AndAlso moFilterExchanges.Count > 0 AndAlso Not moFilterExchanges.ContainsKey(loOrder.Market.Contract.ExchangeID) Then
                    e.Filtered = True
                ElseIf bcbContracts.Checked AndAlso moFilterContracts.Count > 0 AndAlso Not moFilterContracts.ContainsKey(String.Format("{0}:{1}", loOrder.Market.Contract.ExchangeID, loOrder.Market.Contract.ContractID)) Then
                    e.Filtered = True
                ElseIf ddcbChk.Checked AndAlso ddcbChk.DropDownItem IsNot Nothing AndAlso Not MatchesChkFilter(loOrder, ddcbChk.DropDownItem.Name) Then
                    e.Filtered = True
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

#Region "Selection and focus"

        Public Function TryGetFocusedOrder(ByRef order As Order) As Boolean
            Try
                Dim loRow As GridRow = pgOrders.FocusedRow
                If loRow IsNot Nothing AndAlso moOrderbook IsNot Nothing Then
                    ' The row's UniqueID cell leads back to the order. An order no longer in the
                    ' orderbook sets order to Nothing and gives False.
                    order = moOrderbook(CStr(loRow(OColDataIndex.UniqueID)))
                    Return order IsNot Nothing
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            ' When there is no focused row or no orderbook, order is left as it was passed in.
            Return False
        End Function

        ''' <summary>The selected rows' orders into orders (cleared first); False when none.</summary>
        Public Function TryGetSelectedOrders(ByRef orders As List(Of Order)) As Boolean
            Try
                ' A Nothing list or a missing orderbook returns False without clearing the list.
                If orders Is Nothing OrElse moOrderbook Is Nothing Then Return False
                orders.Clear()
                For Each loRow As GridRow In pgOrders.SelectedRows
                    Dim loOrder As Order = moOrderbook(CStr(loRow(OColDataIndex.UniqueID)))
                    If loOrder IsNot Nothing Then orders.Add(loOrder)
                Next
                ' When no selected row maps to an order, the focused row is used, so the selection
                ' commands still act on it.
                If orders.Count = 0 Then
                    Dim loOrder As Order = Nothing
                    If TryGetFocusedOrder(loOrder) Then orders.Add(loOrder)
                End If
                Return orders.Count > 0
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return False
        End Function

        ''' <summary>The revise ticket's field that has the keyboard (Nothing: the grid has it).</summary>
        Private moTicketField As NumPicker2

        Private Sub numVol_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles numVol.GotFocus
            ' The two fields and the grid each report focus here, so TicketOnKeyPress knows
            ' whether a ticket field already has the keyboard.
            moTicketField = numVol
        End Sub

        Private Sub numPrice_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles numPrice.GotFocus
            moTicketField = numPrice
        End Sub

        Private Sub pgOrders_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles pgOrders.GotFocus
            moTicketField = Nothing
        End Sub

        ''' <summary>The order book's focus goes on to the open revise ticket's volume, else to the grid.</summary>
        Private Sub OrderBookGrid_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles Me.GotFocus
            SetFocus()
        End Sub

        Public Sub SetFocus()
            Try
                ' The volume field gets the keyboard only while the ticket is both visible and
                ' enabled.
                If pnlTicket.Visible AndAlso pnlTicket.Enabled Then
                    numVol.Focus()
                Else
                    pgOrders.Focus()
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Keyboard ticket keys: Up/Down move the focused order, Enter revises it, Escape closes
        ''' the revise ticket, Delete pulls it. True lets the form handle the key too.
        ''' </summary>
        Friend Function TicketOnKeyDown(ByVal e As KeyEventArgs) As Boolean
            Try
                Select Case e.KeyCode
                    Case Keys.Up
                        ' Moving the focused row does not change the open ticket's order, so Enter
                        ' still revises the order the ticket was opened on.
                        pgOrders.FocusPreviousRow()
                        e.Handled = True
                    Case Keys.Down
                        pgOrders.FocusNextRow()
                        e.Handled = True
                    Case Keys.Enter
                        ' Enter opens the ticket on the focused working order the first time and
                        ' sends it the second time.
                        If pnlTicket.Visible Then
                            ReviseFromTicket()
                        Else
                            OpenReviseTicket()
                        End If
                        e.Handled = True
                    Case Keys.Escape
                        InitTicket()
                        e.Handled = True
                    Case Keys.Delete
                        ' Delete pulls the whole working selection, not just the ticket's order.
                        PullSelectedOrders()
                        e.Handled = True
                End Select
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            ' Only keys left unhandled return True.
            Return Not e.Handled
        End Function

        ''' <summary>Digits typed while the revise ticket is open go to its volume, unless one of its fields has the keyboard.</summary>
        Friend Function TicketOnKeyPress(ByVal e As KeyPressEventArgs) As Boolean
            ' Example: the ticket is open, the grid has the keyboard, and 5 then 0 are typed. The
            ' 5 focuses numVol, whose GotFocus sets moTicketField, and replaces its text with "5".
            ' The 0 is then not intercepted here and goes into the field, giving 50.
            If pnlTicket.Visible AndAlso Char.IsDigit(e.KeyChar) AndAlso moTicketField Is Nothing Then
                numVol.Focus()
                numVol.Text = e.KeyChar
                ' (the caret after it, so the digits typed next follow it)
                numVol.SelectNothing()
                e.Handled = True
            End If
            Return Not e.Handled
        End Function

#End Region

#Region "Settings"

        Public Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing) Implements ISettings.LoadSettings
            SuspendLayout()
            Try
                ' The display config and the grid's font helper are set before the grid loads its
                ' own settings, which include its layouts and the selected layout.
                ConfigUtil.RestoreConfigSettings(moDisplayConfig, poNode, False, ConfigContext.Default)
                pgOrders.SetLocalFontCompatabilityHelper(moDisplayConfig)
                pgOrders.LoadSettings(poNode)
                ' Missing attributes default to False. SaveSettings writes these only when True,
                ' so an absent attribute means unchecked.
                chkSelectedAccount.Checked = CBool(GetAttribute(poNode, "MyAct", CStr(False)))
                tscbLock.Checked = CBool(GetAttribute(poNode, "ScrLk", CStr(False)))
                Dim lsTool As String = GetAttribute(poNode, "Tool", "Print")
                ' A saved tool name with no matching item keeps the current tool.
                Dim loTool As ToolStripBetterMenuItem = TryCast(tssbTools.DropDownItems(lsTool), ToolStripBetterMenuItem)
                If loTool IsNot Nothing Then
                    tssbTools.ImageResource = loTool.ImageResource
                    tssbTools.Tag = loTool.Name
                    tssbTools.ToolTipText = loTool.ToolTipText
                End If
                ' The view is the saved layout's name.
                Dim leView As OrderViewType = OrderViewType.All
                ' A layout name that is not a view, or that names Undefined, keeps the current
                ' view.
                If Not [Enum].TryParse(pgOrders.SelectedGridLayoutName, leView) OrElse leView = OrderViewType.Undefined Then leView = meOrderViewType
                ' The field is set directly rather than through OrderView, whose same-value check
                ' would skip SetView. SetView, UpdateOrderBook and RefreshGrid are then called
                ' explicitly.
                meOrderViewType = leView
                If ddTabs.Count > 0 Then ddTabs.SelectItem(meOrderViewType.ToString, True)
                SetView()
                UpdateOrderBook()
                ' RefreshGrid is called explicitly because the Orderbook setter rebuilds only when
                ' the orderbook changes, while the view may have changed without it.
                RefreshGrid()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            ' ResumeLayout sits after the Try, so layout resumes even when loading fails.
            ResumeLayout()
        End Sub

        Public Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
            Try
                ' The grid saves its layouts, including the selected layout whose name
                ' LoadSettings reads back as the view. pblnMinimum is passed only to the grid.
                pgOrders.SaveSettings(poNode, pblnMinimum)
                ConfigUtil.SaveConfigSettings(moDisplayConfig, poNode)
                If chkSelectedAccount.Checked Then SaveAttribute(poNode, "MyAct", "True")
                If tscbLock.Checked Then SaveAttribute(poNode, "ScrLk", "True")
                ' Print is the default tool, so it is never written.
                If tssbTools.Tag IsNot Nothing AndAlso CStr(tssbTools.Tag) <> "Print" Then SaveAttribute(poNode, "Tool", CStr(tssbTools.Tag))
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

    End Class
End Namespace
