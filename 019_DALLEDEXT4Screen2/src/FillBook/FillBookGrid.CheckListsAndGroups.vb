' Wires the fills grid's toolbar, menus and grid events to the orders, trades and legs behind each
' row. The tools split button copies the Name, tooltip and image of the last menu item picked into
' its own Tag, then runs the action named by that Tag. Group header rows are coloured and labelled
' in one of two ways: per order, through a string key in row item 15 looked up in Orderbook, or,
' in the two position-grouped fill views, per market using items 8 and 27–30. Check-column edits
' and the Check/Uncheck All commands write CheckState values onto the objects in each row's
' TradeAggregate (item 20). Changes in check-column visibility and in the filter dropdowns update
' the shared filter fields and the button state.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid

Namespace FillBook
Partial Public Class FillBookGrid
    Inherits ctlCoreBase
    Implements DALLEDEX.APIPlus.ISettings
    'Accessible Properties

#Region " Objects "
#End Region

#Region " Menu Tools "

    ''' <summary>
    ''' The split button's face click passes the button itself as sender, so only a menu-item click
    ''' changes the remembered action. A face click then repeats whatever the Tag names. The Case
    ''' strings must match the menu items' Name values, because an unmatched Tag does nothing.
    ''' </summary>
    Private Sub ToolClick(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Any sender other than the split button is cast with CType, so a sender that is not a
            ' ToolStripBetterMenuItem throws InvalidCastException, which the Catch below logs.
            If Not TypeOf (sender) Is ToolStripSplitButton Then
                Dim lmnu As ToolStripBetterMenuItem = CType(sender, ToolStripBetterMenuItem)
                tssbTools.Tag = lmnu.Name
                tssbTools.ToolTipText = lmnu.ToolTipText
                tssbTools.ImageResource = lmnu.ImageResource
            End If
            Select Case CType(tssbTools.Tag, String)
                Case "Print"
                    ' The dialog is anchored at the button's left edge and bottom edge, converted
                    ' through this control's PointToScreen. For example, button bounds of X 10, Y
                    ' 0, height 25 give the client point (10, 25).
                    pgFills.PrintDialog(ParentForm, PointToScreen(New System.Drawing.Point(tssbTools.Bounds.X, tssbTools.Bounds.Y + tssbTools.Bounds.Height)))
                Case "Copy"
                    Dim loTab As DropDownItem = ddTabs.DropDownItem
                    ' Copy, Reports and Excel do nothing when ddTabs has no selected item, because
                    ' the tab text is passed to the export as its subtitle.
                    If loTab IsNot Nothing Then GridToClipboard(pgFills, ParentForm, ResourceManager.GetResourceString(Me.GetType, "Fills"), loTab.TextDropdown)
                Case "Reports"
                    Dim loTab As DropDownItem = ddTabs.DropDownItem
                    If loTab IsNot Nothing Then
                        ' Only the Email and HTML viewer settings produce a report; any other
                        ' ReportViewer value leaves this case doing nothing. The final False
                        ' argument is where this differs from mnuEmailGroup_Click, which passes
                        ' True.
                        If GlobalCore.Settings.ReportSettings.ReportViewer = ReportViewerType.Email Then
                            GridToEmailReport(pgFills, ParentForm, ResourceManager.GetResourceString(Me.GetType, "Fills"), loTab.TextDropdown, GlobalCore.Settings.ReportSettings, False)
                        ElseIf GlobalCore.Settings.ReportSettings.ReportViewer = ReportViewerType.HTML Then
                            GridToHTMLReport(pgFills, ParentForm, ResourceManager.GetResourceString(Me.GetType, "Fills"), loTab.TextDropdown, GlobalCore.Settings.ReportSettings, False)
                        End If
                    End If
                Case "Excel"
                    Dim loTab As DropDownItem = Me.ddTabs.DropDownItem
                    ' Excel takes the tab's TextUnChecked, while Copy and Reports take
                    ' TextDropdown.
                    If loTab IsNot Nothing Then OpenXMLUtil.GridToExcel(pgFills, ParentForm, ResourceManager.GetResourceString(Me.GetType, "Fills"), loTab.TextUnChecked)
                Case "PDF"
                    ' PDF export is the only export here that runs with no selected tab.
                    GridToPDF(pgFills, ParentForm, ResourceManager.GetResourceString(Me.GetType, "Fills"))
                Case "OpenChecked"
                    OpenChecked()
                Case "SaveChecked"
                    SaveChecked()
            End Select
        Catch ex As Exception
            ' Failures in any action are logged and swallowed, so the button stays usable.
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub
#End Region

#Region " Menu Quoteboard "
    ''' <summary>
    ''' Opens one quote board holding the distinct markets of the selected orders, in first-seen
    ''' order. Markets are deduplicated by MarketID, and the first order's Market object is kept for
    ''' each ID. For example, orders on markets A, B, A give the list [A, B].
    ''' </summary>
    Private Sub mnuQuoteBoardFromFills_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuQuoteBoardFromFills.Click
        Try
            Dim lort_selOrders As List(Of Order) = New List(Of Order)()
            ' Exit Try skips to the end when no orders are selected.
            If TryGetSelectedOrders(lort_selOrders) = False Then Exit Try
            Dim lcol_madeMapping As HashSet(Of String) = New HashSet(Of String)()
            Dim lcol_mktboard As List(Of Market) = New List(Of Market)()

            For Each loOrder As Order In lort_selOrders
                If lcol_madeMapping.Contains(loOrder.Market.MarketID) = False Then
                    lcol_madeMapping.Add(loOrder.Market.MarketID)
                    lcol_mktboard.Add(loOrder.Market)
                End If
            Next

            ' No window is opened when the list is empty.
            If lcol_mktboard.Count > 0 Then GlobalCore.NewQuoteBoardWindow(lcol_mktboard, Nothing)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub
#End Region

#Region " Events For At Price Grid "
    ''' <summary>
    ''' In order-grouped views, the group header text takes the buy or sell font colour of the order
    ''' found by the string key in item 15. The two position-grouped views skip this because their
    ''' group rows are not keyed by order. A missing order, or a side that is neither Buy nor Sell,
    ''' leaves the style unchanged.
    ''' </summary>
    Private Sub pgFills_CustomGroupRowStyle(ByVal sender As System.Object, ByVal e As CustomGroupRowStyleEventArgs) Handles pgFills.CustomGroupRowStyle
        Try
            If Not e.GroupRow Is Nothing Then
                If meFillViewType <> FillViewType.FillsByPriceGrpByPosition AndAlso meFillViewType <> FillViewType.FillsAndLegFillsByPriceGrpByPosition Then
                    Dim loOrder As Order = Orderbook(CType(e.GroupRow.Item(15), String))
                    If loOrder IsNot Nothing Then
                        If loOrder.BuySell = BuySell.Buy Then
                            e.Style.ForeColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
                        ElseIf loOrder.BuySell = BuySell.Sell Then
                            e.Style.ForeColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the group header label in one of two forms, chosen by meFillViewType, with the same
    ''' view split as the row-style handler above.
    ''' </summary>
    Private Sub pgFills_CustomFormatGroupRowText(ByVal sender As System.Object, ByVal e As CustomFormatGroupRowTextEventArgs) Handles pgFills.CustomFormatGroupRowText
        Try
            If Not e.GroupRow Is Nothing Then
                If meFillViewType <> FillViewType.FillsByPriceGrpByPosition AndAlso meFillViewType <> FillViewType.FillsAndLegFillsByPriceGrpByPosition Then
                    Dim loOrder As Order = Orderbook(CType(e.GroupRow.Item(15), String))
                    If loOrder IsNot Nothing Then
                        Dim lstrStatus As String = ""
                        ' Both Working and WorkingAtExchange count as "Working"; every other
                        ' status shows as "Completed". The chosen English word is then used as a
                        ' resource key, so the resources need both keys.
                        If loOrder.Status = DALLEDEX.OrderStatus.Working OrElse loOrder.Status = DALLEDEX.OrderStatus.WorkingAtExchange Then
                            lstrStatus = "Working"
                        Else
                            lstrStatus = "Completed"
                        End If
                        Dim lstrFilter() As Char = New Char() {CChar(System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator), "0"c}
                        Dim lstrAvgPrice As String = Price.ToDisplay(loOrder.Market, loOrder.Trades.AverageFillPrice, GlobalCore.Settings.FillsSettings.AveragePricePrecision)
                        lstrStatus = ResourceManager.GetResourceString(Me.GetType(), lstrStatus)
                        ' For example, 3 filled of 5 on a buy order gives "<market>    Buy    3/5
                        ' @ <avg>    Working    <order type>". Fields are separated by four
                        ' spaces.
                        e.FormattedValue = String.Format("{0}    {1}    {2}/{3} @ {4}    {5}    {6}", loOrder.Market.Display.Description(True), loOrder.BuySell.ToString(), loOrder.TotalFillVolume, loOrder.CurrentVolume, lstrAvgPrice, lstrStatus, loOrder.Display.Summary_OrderType)
                    End If
                Else
                    ' Position-grouped views label the group by the Market in item 8 and skip the
                    ' label entirely when that cell is not a Market.
                    Dim loMarket As Market = TryCast(e.GroupRow.Item(8), Market)
                    If loMarket IsNot Nothing Then
                        Dim llongNet As Long?
                        llongNet = Nothing
                        Dim lobjNet As Object = e.GroupRow.Item(27)
                        ' Net is set only when item 27 passes IsNumeric; its absence is what later
                        ' switches the label to the bare market description.
                        If IsNumeric(lobjNet) Then llongNet = CType(lobjNet, Integer)
                        Dim loAvgPrice As Price = Nothing, lstrAvgPrice As String = "0"
                        Dim lobjAvgPrice As Object = e.GroupRow.Item(28)
                        ' Each of the three averages (items 28, 29 and 30) falls back to the text
                        ' "0" when its cell is not a Price. So net 4 with an empty average cell
                        ' shows "Net : 4    Price : 0".
                        If TypeOf lobjAvgPrice Is Price Then
                            loAvgPrice = Nothing
                            loAvgPrice = CType(lobjAvgPrice, Price)
                            lstrAvgPrice = Price.ToDisplay(loMarket, loAvgPrice, GlobalCore.Settings.FillsSettings.AveragePricePrecision)
                        End If
                        Dim loAvgBuyPrice As Price = Nothing, lstrAvgBuyPrice As String = "0"
                        Dim lobjAvgBuyPrice As Object = e.GroupRow.Item(29)
                        If TypeOf lobjAvgBuyPrice Is Price Then
                            loAvgBuyPrice = Nothing
                            loAvgBuyPrice = CType(lobjAvgBuyPrice, Price)
                            lstrAvgBuyPrice = Price.ToDisplay(loMarket, loAvgBuyPrice, GlobalCore.Settings.FillsSettings.AveragePricePrecision)
                        End If
                        Dim loAvgSellPrice As Price = Nothing, lstrAvgSellPrice As String = "0"
                        Dim lobjAvgSellPrice As Object = e.GroupRow.Item(30)
                        If TypeOf lobjAvgSellPrice Is Price Then
                            loAvgSellPrice = Nothing
                            loAvgSellPrice = CType(lobjAvgSellPrice, Price)
                            lstrAvgSellPrice = Price.ToDisplay(loMarket, loAvgSellPrice, GlobalCore.Settings.FillsSettings.AveragePricePrecision)
                        End If

                        ' Whether the averages appear is decided only by the net value, not by
                        ' whether any average price is present.
                        If llongNet.HasValue Then
                            e.FormattedValue = String.Format("{0}    Avg ( Net : {1}    Price : {2}    Long : {3}    Short: {4} )", loMarket.Display.Description(True), llongNet.Value, lstrAvgPrice, lstrAvgBuyPrice, lstrAvgSellPrice)
                        Else
                            e.FormattedValue = loMarket.Display.Description(True)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Keeps every tool strip item as tall as the strip itself after each resize.
    ''' </summary>
    Private Sub tsTools_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsTools.SizeChanged
        For Each loItem As ToolStripItem In tsTools.Items
            If loItem.Height <> tsTools.Height Then
                loItem.Height = tsTools.Height
            End If
        Next
    End Sub

    ''' <summary>
    ''' Data indexes 13 and 12 are date-times. They show only the time when the value falls on the
    ''' same local calendar day as Now, and otherwise have " - dd MMM yyyy" appended. Unlike the
    ''' other handlers, this one has no Try, so a conversion failure propagates to the grid.
    ''' </summary>
    Private Sub pgFills_CustomFormatCellDisplayText(ByVal sender As System.Object, ByVal e As CustomFormatTextEventArgs) Handles pgFills.CustomFormatCellDisplayText
        If e.Column.DataIndex = 13 Then
            Dim loNow As DateTime = Now
            Dim loActionTime As DateTime = CDate(e.Row.Item(13))
            ' Comparing day, month and year together amounts to comparing the calendar dates; any
            ' one difference adds the date.
            If loActionTime.Day <> loNow.Day OrElse loActionTime.Month <> loNow.Month OrElse loActionTime.Year <> loNow.Year Then
                e.FormattedValue = loActionTime.ToString("h:mm:ss.fff tt - dd MMM yyyy")
            Else
                e.FormattedValue = loActionTime.ToString("h:mm:ss.fff tt")
            End If
        ElseIf e.Column.DataIndex = 12 Then
            Dim loNow As DateTime = Now
            Dim loTime As DateTime = CDate(e.Row.Item(12))
            If loTime.Day <> loNow.Day OrElse loTime.Month <> loNow.Month OrElse loTime.Year <> loNow.Year Then
                e.FormattedValue = loTime.ToString("h:mm:ss.fff tt - dd MMM yyyy")
            Else
                e.FormattedValue = loTime.ToString("h:mm:ss.fff tt")
            End If
        ElseIf meFillViewType = FillViewType.FillsAndLegFillsByPriceGrpByPosition AndAlso e.Column.Name = "VolAtPrice" Then
            e.FormattedValue = String.Format("{0}{1}{2}", e.Row.RowData(10), DALLEDEX.APIPlus.Settings.PaddedAmpersand, e.Row.RowData(26))
        ElseIf e.Column.DataIndex = 26 Then
            ' The cell is cast with CType, while the market uses TryCast. When item 8 is not a
            ' Market, the grid's default text is kept.
            Dim loPrice As Price = CType(e.Row.RowData(26), Price)
            Dim loMarket As Market = TryCast(e.Row.RowData(8), Market)
            If loMarket IsNot Nothing Then
                e.FormattedValue = loPrice.ToDisplay(loMarket)
            End If
        End If
    End Sub

#Region " Email/ HTML Report"
    ''' <summary>
    ''' Handles mnuCreateReport and mirrors the Reports tool action, except that it passes True as
    ''' the last report argument.
    ''' </summary>
    Private Sub mnuEmailGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles mnuCreateReport.Click
        Try
            Dim loTab As DropDownItem = Me.ddTabs.DropDownItem
            If loTab IsNot Nothing Then
                If GlobalCore.Settings.ReportSettings.ReportViewer = ReportViewerType.Email Then
                    GridToEmailReport(pgFills, ParentForm, ResourceManager.GetResourceString(Me.GetType, "Fills"), loTab.TextDropdown, GlobalCore.Settings.ReportSettings, True)
                ElseIf GlobalCore.Settings.ReportSettings.ReportViewer = ReportViewerType.HTML Then
                    GridToHTMLReport(pgFills, ParentForm, ResourceManager.GetResourceString(Me.GetType, "Fills"), loTab.TextDropdown, GlobalCore.Settings.ReportSettings, True)
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub
#End Region

#Region " Checked Totals "
    ''' <summary>
    ''' Pushes a committed checkbox edit down to the objects in the row's TradeAggregate. Chk1 and
    ''' Chk2 set every order, while TradeChk1 and TradeChk2 set every trade and every trade leg.
    ''' Edits in other columns, and rows without an aggregate, are ignored.
    ''' </summary>
    Private Sub pgFills_EditValueCommitted(ByVal sender As System.Object, ByVal e As GridEditorEventArgs) Handles pgFills.EditValueCommitted
        Dim lstrColumnName As String = e.Column.Name
        Select Case lstrColumnName
            Case "Chk1"
                Dim loTradeAggregate As TradeAggregate = TryCast(e.Row(20), TradeAggregate)
                If loTradeAggregate IsNot Nothing Then
                    ' NewValue is converted to CheckState, so the indeterminate state is carried
                    ' through as well as checked and unchecked.
                    Dim loCheckState As System.Windows.Forms.CheckState = CType(e.NewValue, System.Windows.Forms.CheckState)
                    For Each loOrder As Order In loTradeAggregate.OrderList.Values
                        loOrder.Checked1 = loCheckState
                    Next
                End If
            Case "Chk2"
                Dim loTradeAggregate As TradeAggregate = TryCast(e.Row(20), TradeAggregate)
                If loTradeAggregate IsNot Nothing Then
                    Dim loCheckState As System.Windows.Forms.CheckState = CType(e.NewValue, System.Windows.Forms.CheckState)
                    For Each loOrder As Order In loTradeAggregate.OrderList.Values
                        loOrder.Checked2 = loCheckState
                    Next
                End If
            Case "TradeChk1"
                Dim loTradeAggregate As TradeAggregate = TryCast(e.Row(20), TradeAggregate)
                If loTradeAggregate IsNot Nothing Then
                    Dim loCheckState As System.Windows.Forms.CheckState = CType(e.NewValue, System.Windows.Forms.CheckState)
                    For Each loTrade As Trade In loTradeAggregate.TradeList.Values
                        loTrade.Checked1 = loCheckState
                    Next
                    For Each loTradeLeg As TradeLeg In loTradeAggregate.TradeLegList.Values
                        loTradeLeg.Checked1 = loCheckState
                    Next
                End If
            Case "TradeChk2"
                Dim loTradeAggregate As TradeAggregate = TryCast(e.Row(20), TradeAggregate)
                If loTradeAggregate IsNot Nothing Then
                    Dim loCheckState As System.Windows.Forms.CheckState = CType(e.NewValue, System.Windows.Forms.CheckState)
                    For Each loTrade As Trade In loTradeAggregate.TradeList.Values
                        loTrade.Checked2 = loCheckState
                    Next
                    For Each loTradeLeg As TradeLeg In loTradeAggregate.TradeLegList.Values
                        loTradeLeg.Checked2 = loCheckState
                    Next
                End If
        End Select
    End Sub
#End Region

#Region " Shared Settings for both forms "
    ''' <summary>
    ''' The filter dropdowns are shown only when Chk1 or TradeChk1 is visible; Chk2 and TradeChk2
    ''' are not consulted here. If both columns are hidden, the split button falls back to Print,
    ''' even when the last action was not a check-list action.
    ''' </summary>
    Private Sub UpdateChkListDisplay()
        Try
            Dim lblnHasFirstChkList As Boolean
            If pgFills.Columns.Contains("Chk1") AndAlso pgFills.Columns("Chk1").Visible Then
                lblnHasFirstChkList = True
            Else
                lblnHasFirstChkList = False
            End If

            Dim lblnHasSecondChkList As Boolean
            If pgFills.Columns.Contains("TradeChk1") AndAlso pgFills.Columns("TradeChk1").Visible Then
                lblnHasSecondChkList = True
            Else
                lblnHasSecondChkList = False
            End If
            If lblnHasFirstChkList = False AndAlso lblnHasSecondChkList = False Then
                ' Puts the button face back to the Print action. The Tag must stay "Print" to
                ' match the ToolClick case, so a face click then prints.
                tssbTools.ImageResource = CType(1200, PngResource)
                tssbTools.Tag = "Print"
                tssbTools.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Print")
                tssbTools.AutoToolTip = True
            End If
            ' The filter dropdowns follow the visibility of Chk1 and TradeChk1, whether or not the
            ' fallback above ran.
            ddcbChk.Visible = lblnHasFirstChkList
            ddcbTradeChk.Visible = lblnHasSecondChkList
            ' SetChildIndexes runs after both dropdown visibilities are set, so it sees their
            ' final state.
            SetChildIndexes()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub
#End Region

#Region " Open/ Save Check List "
    ''' <summary>
    ''' Loading and saving check states are handed to Orderbook, together with this control and the
    ''' matching open or save file dialog.
    ''' </summary>
    Private Sub OpenChecked()
        Me.Orderbook.LoadChecked(Me, ofdFile)
    End Sub
    Private Sub SaveChecked()
        Me.Orderbook.SaveChecked(Me, sfdSave)
    End Sub

#End Region

#Region " Column Changed "
    ''' <summary>
    ''' The four empty Case lines let only the check columns reach UpdateChkListDisplay; every other
    ''' column exits early.
    ''' </summary>
    Private Sub pgFills_ColumnVisibleChanged(ByVal sender As System.Object, ByVal e As ColumnChangedEventArgs) Handles pgFills.ColumnVisibleChanged
        Select Case e.Column.Name
            Case "Chk1"
            Case "Chk2"
            Case "TradeChk1"
            Case "TradeChk2"
            Case Else
                Exit Sub
        End Select
        UpdateChkListDisplay()
    End Sub

#End Region

#Region " Drop Down Opening "
    ''' <summary>
    ''' Open/Save Checked are enabled when any of the four check columns is visible, which is
    ''' broader than the Chk1/TradeChk1 test in UpdateChkListDisplay. If an item key is missing, the
    ''' indexer returns Nothing and the failure is logged.
    ''' </summary>
    Private Sub tssbTools_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles tssbTools.DropDownOpening
        Try
            Dim lblnHasFirstChkList As Boolean
            If pgFills.Columns.Contains("Chk1") AndAlso pgFills.Columns("Chk1").Visible Then
                lblnHasFirstChkList = True
            ElseIf pgFills.Columns.Contains("Chk2") AndAlso pgFills.Columns("Chk2").Visible Then
                lblnHasFirstChkList = True
            ElseIf pgFills.Columns.Contains("TradeChk1") AndAlso pgFills.Columns("TradeChk1").Visible Then
                lblnHasFirstChkList = True
            ElseIf pgFills.Columns.Contains("TradeChk2") AndAlso pgFills.Columns("TradeChk2").Visible Then
                lblnHasFirstChkList = True
            Else
                lblnHasFirstChkList = False
            End If
            tssbTools.DropDownItems("SaveChecked").Enabled = lblnHasFirstChkList
            tssbTools.DropDownItems("OpenChecked").Enabled = lblnHasFirstChkList
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

#End Region

#Region " Drop Down Events "
    ''' <summary>
    ''' Records whether the order-check filter is on and which item was picked; a Nothing item
    ''' clears both. The fields are set before SetRowFilter runs, and focus then returns to the
    ''' grid.
    ''' </summary>
    Private Sub ddcbChk_CheckedChanged(ByVal poDropDownItem As DropDownItem) Handles ddcbChk.CheckedChanged
        If poDropDownItem IsNot Nothing Then
            mblnOrderFilterChecked = ddcbChk.Checked
            mstrOrderChecked = poDropDownItem.Name
        Else
            mblnOrderFilterChecked = False
            mstrOrderChecked = ""
        End If
        pgFills.SetRowFilter(Nothing)
        pgFills.Focus()
    End Sub
    ''' <summary>
    ''' Trade-level counterpart of the order-check filter handler, using its own pair of fields.
    ''' </summary>
    Private Sub ddcbTradeChk_CheckedChanged(ByVal poDropDownItem As DropDownItem) Handles ddcbTradeChk.CheckedChanged
        If poDropDownItem IsNot Nothing Then
            mblnTradeFilterChecked = ddcbTradeChk.Checked
            mstrTradeChecked = poDropDownItem.Name
        Else
            mblnTradeFilterChecked = False
            mstrTradeChecked = ""
        End If
        pgFills.SetRowFilter(Nothing)
        pgFills.Focus()
    End Sub
#End Region

#Region " Orders Menu Commands "
    ''' <summary>
    ''' Acts only on visible rows, so rows hidden by a filter keep their check state. Item 20 is
    ''' cast with CType, so a cell that is not a TradeAggregate stops the loop, and rows already
    ''' processed stay checked.
    ''' </summary>
    Private Sub mnuCheck1All_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCheck1All.Click
        Try
            For Each loRow As GridRow In pgFills.Rows.VisibleRows
                Dim loTradeAggregate As TradeAggregate = CType(loRow.RowData.Item(20), TradeAggregate)
                If loTradeAggregate IsNot Nothing Then
                    For Each loOrder As Order In loTradeAggregate.OrderList.Values
                        loOrder.Checked1 = CheckState.Checked
                    Next
                End If
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same visible-row walk, setting Checked2 on every order.
    ''' </summary>
    Private Sub mnuCheck2All_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCheck2All.Click
        Try
            For Each loRow As GridRow In pgFills.Rows.VisibleRows
                Dim loTradeAggregate As TradeAggregate = CType(loRow.RowData.Item(20), TradeAggregate)
                If loTradeAggregate IsNot Nothing Then
                    For Each loOrder As Order In loTradeAggregate.OrderList.Values
                        loOrder.Checked2 = CheckState.Checked
                    Next
                End If
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same visible-row walk, clearing Checked1 on every order.
    ''' </summary>
    Private Sub mnuUncheck1All_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUncheck1All.Click
        Try
            For Each loRow As GridRow In pgFills.Rows.VisibleRows
                Dim loTradeAggregate As TradeAggregate = CType(loRow.RowData.Item(20), TradeAggregate)
                If loTradeAggregate IsNot Nothing Then
                    For Each loOrder As Order In loTradeAggregate.OrderList.Values
                        loOrder.Checked1 = CheckState.Unchecked
                    Next
                End If
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same walk clearing Checked2, except that Nothing entries in OrderList are skipped.
    ''' </summary>
    Private Sub mnuUncheck2All_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuUncheck2All.Click
        Try
            For Each loRow As GridRow In pgFills.Rows.VisibleRows
                Dim loTradeAggregate As TradeAggregate = CType(loRow.RowData.Item(20), TradeAggregate)
                If loTradeAggregate IsNot Nothing Then
                    For Each loOrder As Order In loTradeAggregate.OrderList.Values
                        If loOrder IsNot Nothing Then loOrder.Checked2 = CheckState.Unchecked
                    Next
                End If
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

#End Region

#Region " Trades Menu Commands "
    ''' <summary>
    ''' Checks trades through each order's own Trades collection, covering its trades and trade
    ''' legs, rather than through the aggregate's TradeList and TradeLegList used by the TradeChk1
    ''' edit.
    ''' </summary>
    Private Sub mnuTradesCheck1All_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTradesCheck1ALL.Click
        Try
            For Each loRow As GridRow In pgFills.Rows.VisibleRows
                Dim loTradeAggregate As TradeAggregate = CType(loRow.RowData.Item(20), TradeAggregate)
                If loTradeAggregate IsNot Nothing Then
                    For Each loOrder As Order In loTradeAggregate.OrderList.Values
                        For Each lTrade As Trade In loOrder.Trades.Trades
                            lTrade.Checked1 = CheckState.Checked
                        Next
                        For Each lTradeLeg As TradeLeg In loOrder.Trades.TradeLegs
                            lTradeLeg.Checked1 = CheckState.Checked
                        Next
                    Next
                End If
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub
#End Region

End Class
End Namespace
