' Defines the fills grid's columns for each view type, colours each row by side, selection and
' recent change, and runs the small toolbar, label and click handlers around the grid.
' CreateColumns registers each column under the view type's name with a numeric index into the row
' data; CustomRowStyle later reads row values by those same indices (4 for the side, 9 for the
' highlight time), so the two must agree. Highlighting is driven by a one-shot timer: styling a
' row whose highlight time is still in the future starts a 250 ms timer, and its tick refreshes
' the grid, which restyles every row. This keeps repainting until no row is inside its highlight
' window.
Imports DALLEDEX.T4Grid
Imports System.Xml
Imports System.Threading
Imports DALLEDEX.T4Screen2.Misc
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.UserEdit.Editors
Imports DALLEDEX.T4Screen2.CustomControls
Imports DALLEDEX.T4Screen2.CustomControls.Styles
Imports T4.T4OptionsMath

Namespace FillBook

    Partial Public Class FillBookGrid
        Inherits ctlCoreBase
        Implements DALLEDEX.APIPlus.ISettings

#Region "New Creates"

        ''' <summary>
        ''' Builds the column set for one view type by calling pgFills.AddColumn once per column.
        ''' Each call passes the view type's name as the key, the field name, an index into the row
        ''' data, a localised caption, a Boolean that is True for the leading block of columns and
        ''' False for the rest, and optional alignment, format type, format string and numeric
        ''' settings. Three layouts exist, and each is chosen by the Select below.
        ''' </summary>
        Private Sub CreateColumns(ByVal peFillViewType As FillViewType)
            Try
                ' One CheckBoxEditor instance is created per call and shared by all four check
                ' columns of the chosen layout.
                Dim loCheckBoxEditor As New CheckBoxEditor

                ' Totals and Detail share the first layout and Timesale and TimesaleDetail share
                ' the second. Every other view type falls to Case Else, which has the widest
                ' column set.
                Select Case peFillViewType
                    Case FillBookGrid.FillViewType.Totals, FillBookGrid.FillViewType.Detail

                        ' The third argument is the row-data index, not the display position. For
                        ' example, BuySell uses 4 and HighlightTime uses 9, and CustomRowStyle
                        ' reads those two indices directly, so changing either number here breaks
                        ' row colouring.
                        pgFills.AddColumn(peFillViewType.ToString, "AccountNumber", 3, ResourceManager.GetResourceString(Me.GetType, "Account"), True, , , , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "BuySell", 4, ResourceManager.GetResourceString(Me.GetType, "Buy/Sell"), True, , , , 50)
                        pgFills.AddColumn(peFillViewType.ToString, "TotalFillVolume", 10, ResourceManager.GetResourceString(Me.GetType, "Fill Volume"), True, TextAlignment.MiddleRight, FormatType.Number, , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "Market", 8, ResourceManager.GetResourceString(Me.GetType, "Market"), True, , , , 120)
                        pgFills.AddColumn(peFillViewType.ToString, "Price", 26, ResourceManager.GetResourceString(Me.GetType, "Price"), True, TextAlignment.MiddleRight, FormatType.Price, , 80)
                        ' The format "{0:h:mm:ss.fff tt}" shows a 12-hour time with milliseconds
                        ' and no leading zero on the hour, for example 2:05:07.123 PM.
                        pgFills.AddColumn(peFillViewType.ToString, "FirstFillTime", 12, ResourceManager.GetResourceString(Me.GetType, "First Fill"), True, , FormatType.DateTime, "{0:h:mm:ss.fff tt}", 100)
                        pgFills.AddColumn(peFillViewType.ToString, "LastFillTime", 13, ResourceManager.GetResourceString(Me.GetType, "Last Fill"), True, , FormatType.DateTime, "{0:h:mm:ss.fff tt}", 100)
                        pgFills.AddColumn(peFillViewType.ToString, "Fills", 21, ResourceManager.GetResourceString(Me.GetType, "Fills"), True, , , , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "Account", 1, ResourceManager.GetResourceString(Me.GetType, "Account Name"), False, , , , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "Firm", 7, ResourceManager.GetResourceString(Me.GetType, "Firm"), False, , , , 60)
                        pgFills.AddColumn(peFillViewType.ToString, "ContractID", 5, ResourceManager.GetResourceString(Me.GetType, "Contract ID"), False, , , , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "ExchangeID", 6, ResourceManager.GetResourceString(Me.GetType, "Exchange ID"), False, , , , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "AccountID", 2, ResourceManager.GetResourceString(Me.GetType, "Account ID"), False, , , , 80, True)
                        ' HighlightTime has a literal, unlocalised caption. Its value at index 9
                        ' is compared with the current time in CustomRowStyle to decide whether
                        ' the row is highlighted.
                        pgFills.AddColumn(peFillViewType.ToString, "HighlightTime", 9, "HighlightTime", False, , , , 600, True)
                        pgFills.AddColumn(peFillViewType.ToString, "UniqueID", 0, ResourceManager.GetResourceString(Me.GetType, "Unique ID"), False, , , , 80, True)
                        pgFills.AddColumn(peFillViewType.ToString, "GroupObject", 11, ResourceManager.GetResourceString(Me.GetType, "Group Object"), False, , , , 80, True)
                        ' Each of the four check columns is given the shared loCheckBoxEditor as
                        ' its editor argument.
                        pgFills.AddColumn(peFillViewType.ToString, "Chk1", 16, ResourceManager.GetResourceString(Me.GetType, "Order Check 1"), False, , , , 60, , , , loCheckBoxEditor)
                        pgFills.AddColumn(peFillViewType.ToString, "Chk2", 17, ResourceManager.GetResourceString(Me.GetType, "Order Check 2"), False, , , , 60, , , , loCheckBoxEditor)
                        pgFills.AddColumn(peFillViewType.ToString, "TradeChk1", 18, ResourceManager.GetResourceString(Me.GetType, "Fill Check 1"), False, , , , 60, , , , loCheckBoxEditor)
                        pgFills.AddColumn(peFillViewType.ToString, "TradeChk2", 19, ResourceManager.GetResourceString(Me.GetType, "Fill Check 2"), False, , , , 60, , , , loCheckBoxEditor)

                    ' This layout drops FirstFillTime and shows SubmitTime instead. It also adds
                    ' SubmitTimeFull, OrderUniqueID and TradeDate to the optional columns.
                    Case FillBookGrid.FillViewType.Timesale, FillBookGrid.FillViewType.TimesaleDetail

                        pgFills.AddColumn(peFillViewType.ToString, "AccountNumber", 3, ResourceManager.GetResourceString(Me.GetType, "Account"), True, , , , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "BuySell", 4, ResourceManager.GetResourceString(Me.GetType, "Buy/Sell"), True, , , , 50)
                        pgFills.AddColumn(peFillViewType.ToString, "TotalFillVolume", 10, ResourceManager.GetResourceString(Me.GetType, "Fill Volume"), True, TextAlignment.MiddleRight, FormatType.Number, , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "Market", 8, ResourceManager.GetResourceString(Me.GetType, "Market"), True, , , , 120)
                        pgFills.AddColumn(peFillViewType.ToString, "Price", 26, ResourceManager.GetResourceString(Me.GetType, "Price"), True, TextAlignment.MiddleRight, FormatType.Price, , 80)
                        ' SubmitTime and SubmitTimeFull both read index 22, so one value appears
                        ' twice: as a time only here, and with day, month and year in the full
                        ' column.
                        pgFills.AddColumn(peFillViewType.ToString, "SubmitTime", 22, ResourceManager.GetResourceString(Me.GetType, "Submit Time"), True, , FormatType.DateTime, "{0:h:mm:ss.fff tt}", 72)
                        pgFills.AddColumn(peFillViewType.ToString, "LastFillTime", 13, ResourceManager.GetResourceString(Me.GetType, "Last Fill"), True, , FormatType.DateTime, "{0:h:mm:ss.fff tt}", 100)
                        pgFills.AddColumn(peFillViewType.ToString, "Fills", 21, ResourceManager.GetResourceString(Me.GetType, "Fills"), True, , , , 80)
                        ' The full format appends the day, abbreviated month name and four-digit
                        ' year after the time.
                        pgFills.AddColumn(peFillViewType.ToString, "SubmitTimeFull", 22, ResourceManager.GetResourceString(Me.GetType, "Submit Time Full"), False, , FormatType.DateTime, "{0:h:mm:ss.fff tt dd MMM yyyy}", 100, , False)
                        pgFills.AddColumn(peFillViewType.ToString, "Firm", 7, ResourceManager.GetResourceString(Me.GetType, "Firm"), False, , , , 60)
                        pgFills.AddColumn(peFillViewType.ToString, "Account", 1, ResourceManager.GetResourceString(Me.GetType, "Account Name"), False, , , , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "ContractID", 5, ResourceManager.GetResourceString(Me.GetType, "Contract ID"), False, , , , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "ExchangeID", 6, ResourceManager.GetResourceString(Me.GetType, "Exchange ID"), False, , , , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "AccountID", 2, ResourceManager.GetResourceString(Me.GetType, "Account ID"), False, , , , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "HighlightTime", 9, "HighlightTime", False, , , , 600, True)
                        pgFills.AddColumn(peFillViewType.ToString, "OrderUniqueID", 15, ResourceManager.GetResourceString(Me.GetType, "Order Unique ID"), False, , , , 80, True)
                        pgFills.AddColumn(peFillViewType.ToString, "UniqueID", 0, ResourceManager.GetResourceString(Me.GetType, "Unique ID"), False, , , , 80, True)
                        pgFills.AddColumn(peFillViewType.ToString, "GroupObject", 11, ResourceManager.GetResourceString(Me.GetType, "Group Object"), False, , , , 80, True)
                        ' The Trade Date caption is passed through
                        ' Settings.AddCaptionTimeZoneSuffix before use, so the header carries a
                        ' time-zone suffix while other captions do not.
                        pgFills.AddColumn(peFillViewType.ToString, "TradeDate", 14, DALLEDEX.APIPlus.Settings.AddCaptionTimeZoneSuffix(ResourceManager.GetResourceString(Me.GetType, "Trade Date")), False, , FormatType.DateTime, "{0:dd MMM yyyy}", 60)
                        pgFills.AddColumn(peFillViewType.ToString, "Chk1", 16, ResourceManager.GetResourceString(Me.GetType, "Order Check 1"), False, , , , 60, , , , loCheckBoxEditor)
                        pgFills.AddColumn(peFillViewType.ToString, "Chk2", 17, ResourceManager.GetResourceString(Me.GetType, "Order Check 2"), False, , , , 60, , , , loCheckBoxEditor)
                        pgFills.AddColumn(peFillViewType.ToString, "TradeChk1", 18, ResourceManager.GetResourceString(Me.GetType, "Fill Check 1"), False, , , , 60, , , , loCheckBoxEditor)
                        pgFills.AddColumn(peFillViewType.ToString, "TradeChk2", 19, ResourceManager.GetResourceString(Me.GetType, "Fill Check 2"), False, , , , 60, , , , loCheckBoxEditor)
                    ' This default layout shows SubmitTime, FirstFillTime and LastFillTime
                    ' together. It also adds PriceType, TagRelationID and OrderTag at indices 23,
                    ' 24 and 25.
                    Case Else

                        pgFills.AddColumn(peFillViewType.ToString, "AccountNumber", 3, ResourceManager.GetResourceString(Me.GetType, "Account"), True, , , , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "BuySell", 4, ResourceManager.GetResourceString(Me.GetType, "Buy/Sell"), True, , , , 50)
                        pgFills.AddColumn(peFillViewType.ToString, "TotalFillVolume", 10, ResourceManager.GetResourceString(Me.GetType, "Fill Volume"), True, TextAlignment.MiddleRight, FormatType.Number, , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "Market", 8, ResourceManager.GetResourceString(Me.GetType, "Market"), True, , , , 120)
                        pgFills.AddColumn(peFillViewType.ToString, "Price", 26, ResourceManager.GetResourceString(Me.GetType, "Price"), True, TextAlignment.MiddleRight, FormatType.Price, , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "SubmitTime", 22, ResourceManager.GetResourceString(Me.GetType, "Submit Time"), True, , FormatType.DateTime, "{0:h:mm:ss.fff tt}", 72)
                        pgFills.AddColumn(peFillViewType.ToString, "FirstFillTime", 12, ResourceManager.GetResourceString(Me.GetType, "First Fill"), True, , FormatType.DateTime, "{0:h:mm:ss.fff tt}", 100)
                        pgFills.AddColumn(peFillViewType.ToString, "LastFillTime", 13, ResourceManager.GetResourceString(Me.GetType, "Last Fill"), True, , FormatType.DateTime, "{0:h:mm:ss.fff tt}", 100)
                        pgFills.AddColumn(peFillViewType.ToString, "Fills", 21, ResourceManager.GetResourceString(Me.GetType, "Fills"), True, , , , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "SubmitTimeFull", 22, ResourceManager.GetResourceString(Me.GetType, "Submit Time Full"), False, , FormatType.DateTime, "{0:h:mm:ss.fff tt dd MMM yyyy}", 100, , False)
                        pgFills.AddColumn(peFillViewType.ToString, "Firm", 7, ResourceManager.GetResourceString(Me.GetType, "Firm"), False, , , , 60)
                        pgFills.AddColumn(peFillViewType.ToString, "Account", 1, ResourceManager.GetResourceString(Me.GetType, "Account Name"), False, , , , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "ContractID", 5, ResourceManager.GetResourceString(Me.GetType, "Contract ID"), False, , , , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "ExchangeID", 6, ResourceManager.GetResourceString(Me.GetType, "Exchange ID"), False, , , , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "AccountID", 2, ResourceManager.GetResourceString(Me.GetType, "Account ID"), False, , , , 80)
                        pgFills.AddColumn(peFillViewType.ToString, "HighlightTime", 9, "HighlightTime", False, , , , 600, True)
                        pgFills.AddColumn(peFillViewType.ToString, "OrderUniqueID", 15, ResourceManager.GetResourceString(Me.GetType, "Order Unique ID"), False, , , , 80, True)
                        pgFills.AddColumn(peFillViewType.ToString, "UniqueID", 0, ResourceManager.GetResourceString(Me.GetType, "Unique ID"), False, , , , 80, True)
                        pgFills.AddColumn(peFillViewType.ToString, "PriceType", 23, ResourceManager.GetResourceString(Me.GetType, "Price Type"), False, , , , 80, True)
                        pgFills.AddColumn(peFillViewType.ToString, "TagRelationID", 24, ResourceManager.GetResourceString(Me.GetType, "Tag Relation ID"), False, , , , 80, True)
                        pgFills.AddColumn(peFillViewType.ToString, "TotalFillVolume", 10, ResourceManager.GetResourceString(Me.GetType, "Fill Volume"), False, TextAlignment.MiddleRight, FormatType.Number, , 80, True)
                        pgFills.AddColumn(peFillViewType.ToString, "GroupObject", 11, ResourceManager.GetResourceString(Me.GetType, "Group Object"), False, , , , 80, True)
                        pgFills.AddColumn(peFillViewType.ToString, "OrderTag", 25, ResourceManager.GetResourceString(Me.GetType, "Order Tag"), False, , , , 80, True)
                        pgFills.AddColumn(peFillViewType.ToString, "TradeDate", 14, DALLEDEX.APIPlus.Settings.AddCaptionTimeZoneSuffix(ResourceManager.GetResourceString(Me.GetType, "Trade Date")), False, , FormatType.DateTime, "{0:dd MMM yyyy}", 60)
                        pgFills.AddColumn(peFillViewType.ToString, "Chk1", 16, ResourceManager.GetResourceString(Me.GetType, "Order Check 1"), False, , , , 60, , , , loCheckBoxEditor)
                        pgFills.AddColumn(peFillViewType.ToString, "Chk2", 17, ResourceManager.GetResourceString(Me.GetType, "Order Check 2"), False, , , , 60, , , , loCheckBoxEditor)
                        pgFills.AddColumn(peFillViewType.ToString, "TradeChk1", 18, ResourceManager.GetResourceString(Me.GetType, "Fill Check 1"), False, , , , 60, , , , loCheckBoxEditor)
                        pgFills.AddColumn(peFillViewType.ToString, "TradeChk2", 19, ResourceManager.GetResourceString(Me.GetType, "Fill Check 2"), False, , , , 60, , , , loCheckBoxEditor)
                End Select

            Catch ex As Exception
                ' Exceptions are traced, not rethrown. If one AddColumn fails, the columns added
                ' before it stay and the rest of that layout is skipped.
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

#End Region

#Region " pgIndicators Events/Members "

        ''' <summary>
        ''' Recounts the rows each time the grid's row count changes and shows the result in
        ''' lblCount. Only visible rows whose StartsGroup is zero are counted. For example, 3
        ''' visible rows with a non-zero StartsGroup plus 10 with zero display as 10.
        ''' </summary>
        Private Sub pgFills_RowCountChanged(ByVal sender As Object, ByVal e As RowCountChangedEventArgs) Handles pgFills.RowCountChanged

            ' Starts at zero by default and is never reset elsewhere, because it is local to each
            ' event.
            Dim liIndex As Integer

            For Each loRow As GridRow In pgFills.Rows.VisibleRows

                If loRow.StartsGroup = 0 Then
                    liIndex += 1
                End If

            Next

            ' The pattern groups thousands and always prints at least one digit. For example, 1234
            ' shows as "1,234" and 0 shows as "0", not an empty string.
            lblCount.Text = String.Format("{0:#,###,##0}", liIndex)

        End Sub

        ''' <summary>
        ''' Sets colours for each row as it is painted. The order of precedence is a recent-change
        ''' highlight first, then the selected state, then the plain state. Within each case the
        ''' colours depend on the side read from the row. Rows whose side is neither Buy nor Sell
        ''' keep whatever style the grid supplied.
        ''' </summary>
        Private Sub pgFills_CustomRowStyle(ByVal sender As Object, ByVal e As CustomRowStyleEventArgs) Handles pgFills.CustomRowStyle

            Try
                Dim lbIsHighlight As Boolean

                ' Index 4 is the BuySell column registered in CreateColumns. The cell value is
                ' converted implicitly to the BuySell enum.
                Dim leSide As BuySell = e.Row(4)

                'check if changes are beign highlighted
                If GlobalCore.Settings.FillsSettings.HighlightChanges Then

                    'check if the row is within the highlight time
                    If CDate(e.Row(9)).CompareTo(HighResolutionDateTime.Now) > 0 Then

                        'we are highlighting
                        lbIsHighlight = True

                        'start the timer to refresh
                        If Not tmrHighlight.Enabled Then

                            ' The timer runs for 250 ms and is only armed when it is not already
                            ' running. With many highlighted rows, one tick therefore serves all
                            ' of them.
                            tmrHighlight.Interval = 250
                            ' StartTimer is run through GUIInvoke rather than calling
                            ' tmrHighlight.Start directly. The timer's Enabled flag is what the
                            ' check above tests.
                            GUIInvoke(Me, New MethodInvoker(AddressOf StartTimer), Nothing, False)

                        End If

                    End If

                End If

                ' lbIsHighlight stays False when highlighting is turned off in settings or the
                ' row's highlight time has passed. In that case the selected and plain styles
                ' below apply.
                If lbIsHighlight Then

                    'highlight the row

                    If leSide = BuySell.Buy Then

                        ' A highlighted buy row inverts the normal look: white text on a
                        ' background of the buy display font colour.
                        e.Style.ForeColor = Color.White
                        e.Style.BackColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor

                    ElseIf leSide = BuySell.Sell Then

                        ' A highlighted sell row is white text on the sell display font colour, so
                        ' recent changes stand out by side.
                        e.Style.ForeColor = Color.White
                        e.Style.BackColor = Theme.Instance.Styles.SellOrderDisplay.FontColor

                    End If

                Else

                    ' A selected row that is not highlighted keeps its side colour for the text
                    ' and uses a light gray background to mark the selection.
                    If e.Row.IsSelected Then 'we are selected

                        If leSide = BuySell.Buy Then

                            e.Style.ForeColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
                            e.Style.BackColor = Color.LightGray

                        ElseIf leSide = BuySell.Sell Then

                            e.Style.ForeColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
                            e.Style.BackColor = Color.LightGray

                        End If

                    Else

                        ' A plain row uses its side's font colour on the theme's grid background,
                        ' so buys and sells differ only by text colour.
                        If leSide = BuySell.Buy Then

                            e.Style.ForeColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
                            e.Style.BackColor = Theme.Instance.Styles.GridDisplay.BackColor

                        ElseIf leSide = BuySell.Sell Then

                            e.Style.ForeColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
                            e.Style.BackColor = Theme.Instance.Styles.GridDisplay.BackColor

                        End If

                    End If

                End If


            Catch ex As Exception
                ' Errors while styling, such as a cell at index 9 that cannot be converted to a
                ' date, are traced. The row is then painted with whatever style was set before the
                ' failure.
                TraceException(TraceLevel.Error, ex)
            End Try

        End Sub

        ''' <summary>
        ''' Maps the sign of a value to a colour: positive gives the buy font colour, negative gives
        ''' the sell font colour, and zero gives black. For example, 5 gives the buy colour and -3
        ''' gives the sell colour. If reading the theme throws, the function falls through after
        ''' tracing and returns the default Color value.
        ''' </summary>
        Private Overloads Function GetPNZColor(ByVal piValue As Integer) As Color

            Try

                If piValue > 0 Then
                    Return Theme.Instance.Styles.BuyOrderDisplay.FontColor
                ElseIf piValue < 0 Then
                    Return Theme.Instance.Styles.SellOrderDisplay.FontColor
                Else
                    Return Color.Black
                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try

        End Function

        ''' <summary>
        ''' Shows the collapse and expand toolbar buttons only while at least one column is grouped,
        ''' and hides both when nothing is grouped. Because the method is Public, it is called from
        ''' outside whenever grouping may have changed.
        ''' </summary>
        Public Sub UpdateGroupTools()

            Try

                If pgFills.GroupedColumns.Length > 0 Then
                    tsbCollapse.Visible = True
                    tsbExpand.Visible = True
                Else
                    tsbCollapse.Visible = False
                    tsbExpand.Visible = False
                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try

        End Sub

        Private Sub tsbCollapse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbCollapse.Click
            ' Collapses every group at once. The button is only visible when grouping exists.
            pgFills.CollapseAllGroups()
        End Sub

        Private Sub tsbExpand_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbExpand.Click
            pgFills.ExpandAllGroups()
        End Sub

        ''' <summary>
        ''' Wraps tmrHighlight.Start in a parameterless Sub so it can be passed as a MethodInvoker
        ''' to GUIInvoke.
        ''' </summary>
        Private Sub StartTimer()
            tmrHighlight.Start()
        End Sub

        ''' <summary>
        ''' Makes the highlight timer one-shot: it is disabled first, then the grid is refreshed.
        ''' The refresh reruns CustomRowStyle for each row, which starts the timer again if any row
        ''' is still inside its highlight window. A highlight therefore clears within about 250 ms
        ''' after its time passes.
        ''' </summary>
        Private Sub tmrHighlight_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrHighlight.Tick

            tmrHighlight.Enabled = False
            pgFills.Refresh()

        End Sub

#End Region

#Region " "

        ''' <summary>
        ''' Loads every localised caption, label and tooltip for the screen's menus, filters and
        ''' toolbar from ResourceManager, keyed by this control's type.
        ''' </summary>
        Protected Sub InitializeScreenText()

            mnuShowOrders.Text = ResourceManager.GetResourceString(Me.GetType, "Show Orders")
            mnuShowFills.Text = ResourceManager.GetResourceString(Me.GetType, "Show Fills")
            mnuAccountReport.Text = ResourceManager.GetResourceString(Me.GetType, "Show Account Report")
            mnuAcctActivity.Text = ResourceManager.GetResourceString(Me.GetType, "Show Account Activity")
            mnuAccountContract.Text = ResourceManager.GetResourceString(Me.GetType, "Show Account Contract")
            mnuQuoteBoardFromAccount.Text = ResourceManager.GetResourceString(Me.GetType, "Show Quote Board For Orders")
            mnuDetails.Text = ResourceManager.GetResourceString(Me.GetType, "Order Details")
            mnuContract.Text = ResourceManager.GetResourceString(Me.GetType, "Trade Contract")
            mnuSwitchAccount.Text = ResourceManager.GetResourceString(Me.GetType, "Switch Account To")
            mnuQuoteBoardFromFills.Text = ResourceManager.GetResourceString(Me.GetType, "Show Quote Board For Fills")
            mnuQuoteBoardFromAccount.Text = ResourceManager.GetResourceString(Me.GetType, "Show Quote Board For Account")
            ' The check box has separate texts for its two states: "All Acts" while unchecked and
            ' "My Act" while checked.
            chkSelectedAccount.Text = ResourceManager.GetResourceString(Me.GetType, "All Acts")
            chkSelectedAccount.TextChecked = ResourceManager.GetResourceString(Me.GetType, "My Act")
            ' Both drop-down filters use the same "(All)" text for the state in which no item is
            ' checked.
            ddcbFirms.UncheckItemText = ResourceManager.GetResourceString(Me.GetType, "(All)")
            ddcbExchanges.UncheckItemText = ResourceManager.GetResourceString(Me.GetType, "(All)")

            ' Labels ask for the ShortString form of the resource, while the menu texts above use
            ' the default form.
            ddcbExchanges.Label = ResourceManager.GetResourceString(Me.GetType, "Ex", ResourceStringFormatType.ShortString)
            ddcbFirms.Label = ResourceManager.GetResourceString(Me.GetType, "Firm", ResourceStringFormatType.ShortString)
            ddcbChk.Label = ResourceManager.GetResourceString(Me.GetType, "Orders", ResourceStringFormatType.ShortString)
            ddcbTradeChk.Label = ResourceManager.GetResourceString(Me.GetType, "Fills", ResourceStringFormatType.ShortString)

            ' The count tooltip describes the figure shown in lblCount, which
            ' pgFills_RowCountChanged keeps up to date.
            ttTips.SetToolTip(lblCount, ResourceManager.GetResourceString(Me.GetType, "Number of Orders Displayed In This View"))
            ttTips.SetToolTip(chkSelectedAccount, ResourceManager.GetResourceString(Me.GetType, "All Accounts vs. My Current Account"))
            ttTips.SetToolTip(ddcbFirms, ResourceManager.GetResourceString(Me.GetType, "Firm Filter"))
            ttTips.SetToolTip(ddcbExchanges, ResourceManager.GetResourceString(Me.GetType, "Exchange Filter"))

            ' AutoToolTip is enabled before ToolTipText is set, so the lock button shows the
            ' localised "Scrollbar Lock" hint.
            tscbLock.AutoToolTip = True
            tscbLock.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Scrollbar Lock")

        End Sub

#End Region

#Region "Clear Selection"

        ''' <summary>
        ''' Clears the grid selection when the left button is released over a spot that has no
        ''' column or no row, such as empty space below the last row. Nothing happens when the
        ''' keyboard ticket setting is on or when hit testing returns Nothing.
        ''' </summary>
        Private Sub pgFillsMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles pgFills.MouseUp

            If Not GlobalCore.Settings.OrderTicketSettings.KeyboardTicket Then

                ' Hit testing uses the mouse-up position in the grid's own coordinates, as
                ' supplied by the event.
                Dim loInfo As HitInfo = pgFills.ComputeHitInfo(e.X, e.Y)

                If loInfo IsNot Nothing Then

                    ' Clicks on a real cell, which have both a column and a row, keep the current
                    ' selection. Only a click that misses a cell clears it.
                    If loInfo.Column Is Nothing OrElse loInfo.Row Is Nothing Then
                        If e.Button = System.Windows.Forms.MouseButtons.Left Then
                            Me.ClearSelection()
                        End If
                    End If

                End If

            End If

        End Sub

        ''' <summary>
        ''' Removes the grid's selection and focus and then refreshes it. The refresh makes
        ''' CustomRowStyle repaint formerly selected rows in their plain colours instead of light
        ''' gray. Because it is Public, it is also callable from outside this class, and it does
        ''' nothing when pgFills is Nothing.
        ''' </summary>
        Public Sub ClearSelection()

            Try

                If Not pgFills Is Nothing Then
                    pgFills.ClearSelection()
                    pgFills.ClearFocus()
                    pgFills.Refresh()
                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

    End Class

End Namespace
