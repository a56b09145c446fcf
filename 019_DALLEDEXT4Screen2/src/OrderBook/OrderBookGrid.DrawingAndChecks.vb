' Paints and styles the order grid and writes grid edits back to orders. The Speed columns are
' drawn as four latency bars plus text, and each row is coloured by priority: change highlight,
' then selection, then finished shading, then the plain theme. Market and Exchange group headers
' are drawn with per-side volume totals. Highlighting relies on a one-shot 250 ms timer: the style
' handler starts it while any row's HighlightTime is still ahead of now, and each tick stops it
' and refreshes the grid. That refresh re-runs the style handler, so polling continues only until
' every highlight has expired.
Option Explicit On
Option Strict On

Imports DALLEDEX.T4Grid
Imports DALLEDEX.APIPlus
Imports T4.XPlatform
Imports System.Drawing.Drawing2D
Namespace OrderBook
Partial Public Class OrderBookGrid
    Inherits ctlCoreBase
    Implements APIPlus.ISettings

    ''' <summary>
    ''' Order source used by the tag-editing branches of EditValueCommitted, which look orders up by
    ''' the row's order ID. Declared WithEvents so the class can handle its events.
    ''' </summary>
    Private WithEvents moOrderbook As APIPlus.Orderbook

#Region "Controls"

#Region "Visuals"
#Region "Filter Bar Controls"

#Region "Filter Bar Display Customization"
    ''' <summary>
    ''' The format string keeps one digit for zero, so 0 shows as "0" and 1234567 as "1,234,567".
    ''' The count is of visible rows only, and every change also re-runs the MBO subscription check.
    ''' </summary>
    Private Sub pgOrders_RowCountChanged(sender As Object, e As T4Grid.RowCountChangedEventArgs) Handles pgOrders.RowCountChanged
        lblCount.Text = String.Format("{0:#,###,##0}", pgOrders.Rows.VisibleRows.Count)
        MBOSubscriptionCheck() 'Mbo subscriptions
    End Sub

#End Region
#End Region

#Region "Grid Settings"
    ''' <summary>
    ''' Handled is set and the background and border are drawn before parsing. So a Speed value
    ''' without exactly five pipe-separated fields leaves an empty cell. A non-numeric field makes
    ''' CInt throw, which is traced, and the cell keeps its background.
    ''' </summary>
    Private Sub pgOrders_CustomDrawGridCell(ByVal sender As Object, ByVal e As CustomDrawGridCellEventArgs) Handles pgOrders.CustomDrawGridCell
        Try
            If e.Column.Name = "Speed" OrElse e.Column.Name = "SpeedDetail" Then
                e.Handled = True
                e.DrawCellBackground()
                e.DrawCellBorder()

                ' Both Speed columns read the same Speed data field, laid out as
                ' text|exchange|action|user|API with the last four in milliseconds.
                Dim sSplit() = Split(CStr(e.Row(OColDataIndex.Speed)), "|")
                If sSplit.GetUpperBound(0) = 4 Then

                    Dim txt As String = sSplit(0)
                    Dim ex As Integer = CInt(sSplit(1))
                    Dim act As Integer = CInt(sSplit(2))
                    Dim usr As Integer = CInt(sSplit(3))
                    Dim api As Integer = CInt(sSplit(4))

                    If e.Column.Name = "SpeedDetail" Then
                        ' The detail column discards the leading text field and shows the four
                        ' timings with labels instead.
                        txt = "Ex: " & ex & "ms  Act: " & act & "ms  User: " & usr & "ms  API:" & api & "ms"
                    End If

                    ' Leaves 2 px of padding above and below the bars.
                    Dim maxHeight As Integer = e.BoundingRect.Height - 4

                    ' Scales 1000 ms to the full bar height and clamps the result to 1..maxHeight.
                    ' For a 20 px cell, maxHeight is 16: 250 ms gives 4 px, 1500 ms gives 24,
                    ' which is clamped to 16, and 0 or negative values give 1 px, so every bar
                    ' stays visible.
                    Dim exHeight As Integer = CInt(Math.Max(1, Math.Min(maxHeight, (maxHeight * ex / 1000))))
                    Dim actHeight As Integer = CInt(Math.Max(1, Math.Min(maxHeight, (maxHeight * act / 1000))))
                    Dim usrHeight As Integer = CInt(Math.Max(1, Math.Min(maxHeight, (maxHeight * usr / 1000))))
                    Dim apiHeight As Integer = CInt(Math.Max(1, Math.Min(maxHeight, (maxHeight * api / 1000))))

                    ' The y value is the common bottom line, and each bar is filled upward from y
                    ' minus its height.
                    Dim y As Integer = e.BoundingRect.Y + 2 + maxHeight

                    ' Bars are 5 px wide with 1 px gaps between them.
                    Dim width As Integer = 5

                    Dim x As Integer = e.BoundingRect.X + 2

                    'Draw Bars
                    e.Graphics.FillRectangle(System.Drawing.Brushes.LimeGreen, x, y - exHeight, Math.Min(width, e.BoundingRect.X + e.BoundingRect.Width - x), exHeight)
                    ' Each bar's width is capped at the space left before the cell's right edge,
                    ' so bars in a narrow column do not paint into the neighbouring cell.
                    x += (width + 1)

                    e.Graphics.FillRectangle(System.Drawing.Brushes.IndianRed, x, y - actHeight, Math.Min(width, e.BoundingRect.X + e.BoundingRect.Width - x), actHeight)
                    x += (width + 1)

                    e.Graphics.FillRectangle(System.Drawing.Brushes.DeepSkyBlue, x, y - usrHeight, Math.Min(width, e.BoundingRect.X + e.BoundingRect.Width - x), usrHeight)
                    x += (width + 1)

                    e.Graphics.FillRectangle(System.Drawing.Brushes.LightGray, x, y - apiHeight, Math.Min(width, e.BoundingRect.X + e.BoundingRect.Width - x), apiHeight)
                    ' A 2 px gap follows the last bar, so the text starts at BoundingRect.X + 27
                    ' (2 + 6 + 6 + 6 + 7).
                    x += (width + 2)

                    Dim fnt As Font = pgOrders.Font
                    ' Half of the spare height above the measured text centres it vertically.
                    Dim yAdj As Integer = CInt((e.BoundingRect.Height - e.Graphics.MeasureString(txt, fnt).Height) / 2)

                    ' Draw text to the right of the current X position.
                    Using textBrush As New SolidBrush(e.Style.ForeColor)
                        ' The text box runs from after the bars to the cell's right edge, so
                        ' longer text is cut at the cell boundary.
                        e.Graphics.DrawString(txt, fnt, textBrush, New RectangleF(x, e.BoundingRect.Y + yAdj, e.BoundingRect.X + e.BoundingRect.Width - x, e.BoundingRect.Height - yAdj))
                    End Using
                End If
            End If
        Catch ex As Exception
            ' Exceptions are traced and swallowed, so one bad cell does not stop the rest of the
            ' grid painting.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Colours are chosen in priority order: active highlight, then row selection, then
    ''' finished-order shading, then normal. An order that is neither Buy nor Sell keeps the grid's
    ''' default style in every case, and rows whose key is not found in the orderbook are left
    ''' untouched.
    ''' </summary>
    Private Sub pgOrders_CustomCellStyle(ByVal sender As Object, ByVal e As CustomCellStyleEventArgs) Handles pgOrders.CustomCellStyle
        Try
            Dim bHighlight As Boolean = False

            ' The first row item is the order key used for the orderbook lookup.
            Dim obOrder As APIPlus.Order = Me.Orderbook(CStr(e.Row.Item(0)))
            If Not obOrder Is Nothing Then
                If GlobalCore.Settings.OrderbookSettings.HighlightChanges Then
                    Dim dtHighlight As Date = CDate(e.Row.Item(OColDataIndex.HighlightTime))
                    ' A row counts as highlighted while its HighlightTime is later than the
                    ' current high-resolution time.
                    If dtHighlight.CompareTo(HighResolutionDateTime.Now) > 0 Then
                        bHighlight = True
                        ' The timer is armed only when it is not already running, so repeated cell
                        ' paints do not restart it. Once it ticks and refreshes, this check
                        ' re-arms it for any highlight that has not yet expired.
                        If Not tmrHighlight.Enabled Then
                            tmrHighlight.Interval = 250
                            GUIInvoke(Me, New MethodInvoker(AddressOf StartTimer), Nothing, False)
                        End If
                    End If
                End If

                If bHighlight Then
                    ' Highlighted rows invert the usual scheme: white text on the side's theme
                    ' colour as background.
                    If obOrder.BuySell = BuySell.Buy Then
                        e.Style.ForeColor = Color.White
                        e.Style.BackColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
                    ElseIf obOrder.BuySell = BuySell.Sell Then
                        e.Style.ForeColor = Color.White
                        e.Style.BackColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
                    End If
                Else

                    ' Selected rows keep the side colour for text and take the theme's
                    ' selected-row background.
                    If e.Row.IsSelected Then
                        'Change color scheme for selected.
                        If obOrder.BuySell = BuySell.Buy Then
                            e.Style.ForeColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
                            e.Style.BackColor = Theme.Instance.Styles.GridRowSelectedDisplay.BackColor
                        ElseIf obOrder.BuySell = BuySell.Sell Then
                            e.Style.ForeColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
                            e.Style.BackColor = Theme.Instance.Styles.GridRowSelectedDisplay.BackColor
                        End If
                    Else
                        ' With ShadeFinished on, cancelled and filled orders get the
                        ' finished-orders background. All other statuses, or the setting turned
                        ' off, get the normal grid background.
                        If GlobalCore.Settings.OrderbookSettings.ShadeFinished Then
                            If obOrder.Status = OrderStatus.Cancelled Or obOrder.Status = OrderStatus.Filled Then
                                If obOrder.BuySell = BuySell.Buy Then
                                    e.Style.ForeColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
                                    e.Style.BackColor = Theme.Instance.Styles.FinishedOrdersDisplay.BackColor
                                ElseIf obOrder.BuySell = BuySell.Sell Then
                                    e.Style.ForeColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
                                    e.Style.BackColor = Theme.Instance.Styles.FinishedOrdersDisplay.BackColor
                                End If
                            Else
                                If obOrder.BuySell = BuySell.Buy Then
                                    e.Style.ForeColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
                                    e.Style.BackColor = Theme.Instance.Styles.GridDisplay.BackColor
                                ElseIf obOrder.BuySell = BuySell.Sell Then
                                    e.Style.ForeColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
                                    e.Style.BackColor = Theme.Instance.Styles.GridDisplay.BackColor
                                End If
                            End If
                        Else
                            If obOrder.BuySell = BuySell.Buy Then
                                e.Style.ForeColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
                                e.Style.BackColor = Theme.Instance.Styles.GridDisplay.BackColor
                            ElseIf obOrder.BuySell = BuySell.Sell Then
                                e.Style.ForeColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
                                e.Style.BackColor = Theme.Instance.Styles.GridDisplay.BackColor
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Custom drawing applies only in the All and Filled layouts and only for Market or ExchangeID
    ''' grouping. Any other case leaves Handled unset, so the grid draws the header itself.
    ''' </summary>
    Private Sub pgOrders_CustomDrawGroupRow(ByVal sender As Object, ByVal e As CustomDrawGroupRowEventArgs) Handles pgOrders.CustomDrawGroupRow
        Try
            ' GroupedColumns is indexed by the header's nesting level to find which column this
            ' group row belongs to.
            Dim sKey As String = pgOrders.GroupedColumns()(e.GroupLevel).Name

            ' Grouping is either by Market or Exchange
            If pgOrders.SelectedGridLayout.LayoutName = OrderViewType.All.ToString OrElse pgOrders.SelectedGridLayout.LayoutName = OrderViewType.Filled.ToString Then
                If sKey = "Market" Then
                    DrawCustomMarketGroup(e)
                End If
                If sKey = "ExchangeID" Then
                    DrawCustomExchangeGroup(e)
                End If
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Draws a Market header as seven slots (market value, Buys and its volume, Sells and its
    ''' volume, Net and its value), each with a set width and 10 px between slots. The string format
    ''' and italic font are handed to e.GraphicsCache instead of being disposed here.
    ''' </summary>
    Private Sub DrawCustomMarketGroup(e As CustomDrawGroupRowEventArgs)
        Try
            Dim sf As New StringFormat()
            e.GraphicsCache.Add(sf)
            sf.LineAlignment = StringAlignment.Center
            sf.Trimming = StringTrimming.EllipsisCharacter
            Dim fontForPos As Font
            Dim groupFont As New Font(pgOrders.Font, FontStyle.Italic)
            e.GraphicsCache.Add(groupFont)
            ' Collapsed headers use the style's regular font and expanded ones the italic font.
            ' Slot widths are always measured with the italic font.
            If e.GroupCollapsed Then
                fontForPos = e.GraphicsCache.GetFont(e.Style, pgOrders.Font)
            Else
                fontForPos = groupFont
            End If

            ' This is the bounds that has been set aside for drawing. It's automatically indented if this is a child level
            ' We want to keep that indentation so just modify this to limit to the right.
            ' This is also the area that will be automatically drawn if we don't mark as handled.
            ' Since we mark as handled, it's drawn here only by default so this is the only area we have to draw.
            ' Drawing in the indentation areas is possible, but that's what hierarchy drawer is used for.

            'Draw background and borders
            e.DrawGroupRowBackgroundAndBorders()

            'Draw expand collapse glyph
            e.DrawExpandCollapseGlyph()

            Dim group As GridRow()
            Dim buyCt, sellCt As Integer
            ' Sums CurrentVolume per side over the group's rows. Rows whose BuySell text matches
            ' neither Buy nor Sell are skipped.
            group = e.GetGroupRows()
            For Each obRow As GridRow In group
                Select Case CStr(obRow.Item(OColDataIndex.BuySell))
                    Case BuySell.Buy.ToString
                        buyCt += CInt(obRow.Item(OColDataIndex.CurrentVolume))
                    Case BuySell.Sell.ToString
                        sellCt += CInt(obRow.Item(OColDataIndex.CurrentVolume))
                End Select
            Next

            'Draw Market
            Dim size As SizeF
            Dim rect As RectangleF

            ' Label slots are sized by "Buys" and number slots by seven 8s, i.e. room for a
            ' seven-digit figure. The market slot is sized by "Market:" plus the current width of
            ' the Market column.
            Dim iHeaderWidth As Integer = CInt(e.Graphics.MeasureString("Buys", groupFont).Width + 1)
            Dim iValueWidth As Integer = CInt(e.Graphics.MeasureString("8888888", groupFont).Width + 1)
            Dim iMarketWidth As Integer = CInt(e.Graphics.MeasureString("Market:", groupFont).Width + 1) + pgOrders.Columns("Market").Width

            Dim rowtext(6) As String
            Dim rowwidths(6) As Integer
            rowtext(0) = e.FormattedGroupRowValue
            rowwidths(0) = iMarketWidth
            rowtext(1) = "Buys"
            rowwidths(1) = iHeaderWidth
            rowtext(2) = buyCt.ToString
            rowwidths(2) = iValueWidth
            rowtext(3) = "Sells"
            rowwidths(3) = iHeaderWidth
            rowtext(4) = sellCt.ToString
            rowwidths(4) = iValueWidth
            rowtext(5) = "Net"
            rowwidths(5) = iHeaderWidth
            rowtext(6) = (buyCt - sellCt).ToString
            rowwidths(6) = iValueWidth

            ' Slots are placed left to right from the group text area. With widths of 120, 30 and
            ' 50, slot 0 starts at X, slot 1 at X+130 and slot 2 at X+170.
            Dim x As Integer = e.GroupTextRect.X
            ' The graphics state is saved before clipping, and the Finally block restores it so
            ' the clip does not affect later painting.
            Dim g1 As System.Drawing.Drawing2D.GraphicsState = e.Graphics.Save()

            Try
                ' Intersecting with the existing clip keeps drawing inside both the current clip
                ' and the group text area, so trailing slots are cut off in narrow headers.
                e.Graphics.SetClip(e.GroupTextRect, CombineMode.Intersect)
                For i = 0 To 6
                    ' Measure the string so that we can get the height for vertical centering
                    size = e.Graphics.MeasureString(rowtext(i), fontForPos)
                    rect = New RectangleF(x, e.GroupTextRect.Y, rowwidths(i), e.GroupTextRect.Height)

                    ' Only the three numbers are coloured by sign through GetPNZColor; labels are
                    ' black. Sells are negated, so any nonzero sell volume gets the sell colour.
                    ' Net uses its own sign: buys 5 and sells 8 give -3 in the sell colour, and
                    ' equal volumes give 0 in black.
                    Select Case i
                        Case 2
                            Using valueBrush As New SolidBrush(GetPNZColor(buyCt))
                                e.Graphics.DrawString(rowtext(i), fontForPos, valueBrush, rect, sf)
                            End Using
                        Case 6
                            Using valueBrush As New SolidBrush(GetPNZColor(buyCt - sellCt))
                                e.Graphics.DrawString(rowtext(i), fontForPos, valueBrush, rect, sf)
                            End Using
                        Case 4
                            Using valueBrush As New SolidBrush(GetPNZColor(sellCt * -1))
                                e.Graphics.DrawString(rowtext(i), fontForPos, valueBrush, rect, sf)
                            End Using
                        Case Else
                            e.Graphics.DrawString(rowtext(i), fontForPos, System.Drawing.Brushes.Black, rect, sf)
                    End Select
                    x += rowwidths(i) + 10
                Next

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            Finally
                ' restore the state of the graphics so future drawing is not affected.
                e.Graphics.Restore(g1)
            End Try

            ' Mark the event as handled so the default drawing is skipped.
            e.Handled = True
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Draws an Exchange header as nine slots: exchange value, Buys, Sells and Total volumes, and
    ''' the number of orders in the group. Only the buy and sell figures are coloured; all other
    ''' slots are black.
    ''' </summary>
    Private Sub DrawCustomExchangeGroup(e As CustomDrawGroupRowEventArgs)
        Try
            Dim sf As New StringFormat()
            e.GraphicsCache.Add(sf)
            sf.LineAlignment = StringAlignment.Center
            sf.Trimming = StringTrimming.EllipsisCharacter
            Dim fontForPos As Font
            Dim groupFont As New Font(pgOrders.Font, FontStyle.Italic)
            e.GraphicsCache.Add(groupFont)
            If e.GroupCollapsed Then
                fontForPos = e.GraphicsCache.GetFont(e.Style, pgOrders.Font)
            Else
                fontForPos = groupFont
            End If

            ' This is all of the rows at this level
            Dim fullGroup As GridRow() = e.GetGroupRows

            ' This is the bounds that has been set aside for drawing. It's automatically indented if this is a child level
            ' We want to keep that indentation so just modify this to limit to the right.
            ' This is also the area that will be automatically drawn if we don't mark as handled.
            ' Since we mark as handled, it's drawn here only by default so this is the only area we have to draw.
            ' Drawing in the indentation areas is possible, but that's what hierarchy drawer is used for.

            'Draw background and borders
            e.DrawGroupRowBackgroundAndBorders()

            'Draw expand collapse glyph
            e.DrawExpandCollapseGlyph()

            Dim group As GridRow()
            Dim buyCt, sellCt, totCt, ordCt As Integer
            group = e.GetGroupRows()
            For Each obRow As GridRow In group
                Select Case CStr(obRow.Item(OColDataIndex.BuySell))
                    Case BuySell.Buy.ToString
                        buyCt += CInt(obRow.Item(OColDataIndex.CurrentVolume))
                    Case BuySell.Sell.ToString
                        sellCt += CInt(obRow.Item(OColDataIndex.CurrentVolume))
                End Select
            Next
            ' The total is buy plus sell volume, while the order count is every row in the group,
            ' including rows of neither side. Three buys of 10, 5 and 2 plus one sell of 4 give
            ' buys 17, sells 4, total 21 and orders 4.
            totCt = buyCt + sellCt
            ordCt = group.Length

            'Draw Exchange
            Dim size As SizeF
            Dim rect As RectangleF

            ' Here the names differ from the Market header: label slots use the seven-8s width,
            ' number slots use the width of "Orders", and the first slot uses "Exchange ID:" plus
            ' the ExchangeID column width.
            Dim iOrderWidth As Integer = CInt(e.Graphics.MeasureString("Orders", groupFont).Width + 1)
            Dim iHeaderWidth As Integer = CInt(e.Graphics.MeasureString("8888888", groupFont).Width + 1)
            ' The ExchangeID column is looked up by the enum member's name, so the column key must
            ' match that name.
            Dim iValueWidth As Integer = CInt(e.Graphics.MeasureString("Exchange ID:", groupFont).Width + 1) + pgOrders.Columns(OColDataIndex.ExchangeID.ToString).Width

            Dim rowtext(8) As String
            Dim rowwidths(8) As Integer
            rowtext(0) = e.FormattedGroupRowValue
            rowwidths(0) = iValueWidth
            rowtext(1) = "Buys"
            rowwidths(1) = iHeaderWidth
            rowtext(2) = buyCt.ToString
            rowwidths(2) = iOrderWidth
            rowtext(3) = "Sells"
            rowwidths(3) = iHeaderWidth
            rowtext(4) = sellCt.ToString
            rowwidths(4) = iOrderWidth
            rowtext(5) = "Total"
            rowwidths(5) = iHeaderWidth
            rowtext(6) = totCt.ToString
            rowwidths(6) = iOrderWidth
            rowtext(7) = "Orders"
            rowwidths(7) = iHeaderWidth
            rowtext(8) = ordCt.ToString
            rowwidths(8) = iOrderWidth

            Dim x As Integer = e.GroupTextRect.X
            Dim g1 As System.Drawing.Drawing2D.GraphicsState = e.Graphics.Save()

            Try
                e.Graphics.SetClip(e.GroupTextRect, CombineMode.Intersect)
                For i = 0 To 8
                    ' Measure the string so that we can get the height for vertical centering
                    size = e.Graphics.MeasureString(rowtext(i), fontForPos)
                    rect = New RectangleF(x, e.GroupTextRect.Y, rowwidths(i), e.GroupTextRect.Height)

                    ' Slots 6 (total) and 8 (order count) fall to the default black brush, because
                    ' summed volume and a count have no side.
                    Select Case i
                        Case 2
                            Using valueBrush As New SolidBrush(GetPNZColor(buyCt))
                                e.Graphics.DrawString(rowtext(i), fontForPos, valueBrush, rect, sf)
                            End Using
                        Case 4
                            Using valueBrush As New SolidBrush(GetPNZColor(sellCt * -1))
                                e.Graphics.DrawString(rowtext(i), fontForPos, valueBrush, rect, sf)
                            End Using
                        Case Else
                            e.Graphics.DrawString(rowtext(i), fontForPos, System.Drawing.Brushes.Black, rect, sf)
                    End Select
                    x += rowwidths(i) + 10
                Next

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            Finally
                ' restore the state of the graphics so future drawing is not affected.
                e.Graphics.Restore(g1)
            End Try

            ' Mark the event as handled so the default drawing is skipped.
            e.Handled = True
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Maps a sign to a colour: positive gives the buy font colour, negative gives the sell font
    ''' colour, and zero gives black. If reading the theme throws, the error is traced and the
    ''' function returns the default Color value.
    ''' </summary>
    Private Function GetPNZColor(piValue As Integer) As Color
        Try
            If piValue > 0 Then
                Return Theme.Instance.Styles.BuyOrderDisplay.FontColor
            ElseIf piValue < 0 Then
                Return Theme.Instance.Styles.SellOrderDisplay.FontColor
            Else
                Return Color.Black
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Function

    ''' <summary>
    ''' Showing or hiding a check column rebuilds the check-filter controls. Showing or hiding a PIQ
    ''' column re-runs the MBO subscription check, because those columns depend on it.
    ''' </summary>
    Private Sub pgOrders_ColumnVisibleChanged(sender As Object, e As ColumnChangedEventArgs) Handles pgOrders.ColumnVisibleChanged
        Dim sKey As String = e.Column.Name
        If sKey = OColDataIndex.Chk1.ToString OrElse sKey = OColDataIndex.Chk2.ToString Then
            UpdateChkListDisplay()
        ElseIf sKey = OColDataIndex.PIQContracts.ToString OrElse sKey = OColDataIndex.PIQOrders.ToString Then
            MBOSubscriptionCheck()
        End If
    End Sub


#End Region

#Region "Group Tools"

    ''' <summary>
    ''' Collapse and expand buttons are shown only when at least one column is grouped, since they
    ''' act on groups.
    ''' </summary>
    Public Sub UpdateGroupTools()
        Try
            If pgOrders.GroupedColumns().Length > 0 Then
                tsbCollapse.Visible = True
                tsbExpand.Visible = True
            Else
                tsbCollapse.Visible = False
                tsbExpand.Visible = False
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub tsbCollapse_Click(sender As Object, e As EventArgs) Handles tsbCollapse.Click
        pgOrders.CollapseAllGroups()
    End Sub

    Private Sub tsbExpand_Click(sender As Object, e As EventArgs) Handles tsbExpand.Click
        pgOrders.ExpandAllGroups()
    End Sub

#End Region


#End Region

    ''' <summary>
    ''' Check columns write the new CheckState straight onto the order. Text columns change the
    ''' order's Tag only through an OrderRevise request, and only when the sanitised value differs
    ''' from the current Tag.
    ''' </summary>
    Private Sub pgOrders_EditValueCommitted(sender As Object, e As GridEditorEventArgs) Handles pgOrders.EditValueCommitted
        Select Case e.Column.DataIndex
            Case OColDataIndex.Chk1
                Dim obO As APIPlus.Order = Me.Orderbook(CStr(e.Row.Item(0)))
                ' DirectCast needs the editor to commit a boxed CheckState; any other type throws
                ' here.
                obO.Checked1 = DirectCast(e.NewValue, CheckState)
            Case OColDataIndex.Chk2
                Dim obO As APIPlus.Order = Me.Orderbook(CStr(e.Row.Item(0)))
                obO.Checked2 = DirectCast(e.NewValue, CheckState)
            ' OrderText1 and OrderNote both replace the whole Tag with the edited value.
            Case OColDataIndex.OrderText1, OColDataIndex.OrderNote
                Dim eOldValue As Object = e.OldValue
                Dim bModified As Boolean = False
                ' The order ID comes from RowData(0) through TryCast, so a non-string ID skips the
                ' edit silently.
                Dim orderID As String = TryCast(e.Row.RowData(0), String)
                If orderID IsNot Nothing Then
                    Dim obO As APIPlus.Order = Me.moOrderbook(orderID)
                    If Not obO Is Nothing Then
                        Dim newTagValue As String = TryCast(e.NewValue, String)
                        ' No revision is sent for an order whose Tag is Nothing, or when the
                        ' editor returns a non-string value.
                        If obO.Tag IsNot Nothing AndAlso newTagValue IsNot Nothing Then

                            ' The value is sanitised before the comparison, so the check against
                            ' the current Tag uses the stored form, and re-entering the same text
                            ' sends nothing.
                            newTagValue = GetSafeXMLAttributeValue(newTagValue)
                            If (Not newTagValue.Equals(obO.Tag)) Then
                                ' The revise sequence is: add the order to get its action, set the
                                ' new Tag on that action, then submit with Revise.
                                Dim obOrderRevise As OrderRevise = GlobalCore.Host.AccountData.OrderRevise
                                Dim obOrderReviseAction As OrderReviseAction = obOrderRevise.Add(obO)
                                obOrderReviseAction.Tag = newTagValue
                                obOrderRevise.Revise()
                                bModified = True
                            End If
                        End If
                    End If
                End If
            ' These columns each edit one field of a three-part Tag (text, user, firm). The
            ' current Tag is parsed, only the edited field is replaced, and the Tag is rebuilt so
            ' the other two fields keep their values.
            Case OColDataIndex.ImpliedOrderText, _
                OColDataIndex.ImpliedUser, _
                OColDataIndex.ImpliedFirm, _
                OColDataIndex.ImpliedOrderTextNew, _
                OColDataIndex.ImpliedUserNew, _
                OColDataIndex.ImpliedFirmNew
                Dim eOldValue As Object = e.OldValue
                Dim bModified As Boolean = False
                Dim orderID As String = TryCast(e.Row.RowData(0), String)
                If orderID IsNot Nothing Then
                    Dim obO As APIPlus.Order = Me.moOrderbook(orderID)
                    If Not obO Is Nothing Then
                        Dim newTagValue As String = TryCast(e.NewValue, String)
                        If obO.Tag IsNot Nothing AndAlso newTagValue IsNot Nothing Then

                            newTagValue = GetSafeXMLAttributeValue(newTagValue)
                            Dim sText1 As String = ""
                            Dim sUser As String = ""
                            Dim sFirm As String = ""
                            ' The three fields start empty and are filled from the existing Tag by
                            ' TryParseDelimitedTag; the parse result is not checked.
                            TryParseDelimitedTag(obO.Tag, sText1, sUser, sFirm)

                            ' The plain and "New" variants of each column write the same field.
                            Select Case e.Column.DataIndex
                                Case OColDataIndex.ImpliedOrderText, OColDataIndex.ImpliedOrderTextNew
                                    sText1 = newTagValue
                                Case OColDataIndex.ImpliedUser, OColDataIndex.ImpliedUserNew
                                    sUser = newTagValue
                                Case OColDataIndex.ImpliedFirm, OColDataIndex.ImpliedFirmNew
                                    sFirm = newTagValue
                            End Select
                            Dim sNewTag As String = BuildDelimitedTag(sText1, sUser, sFirm)

                            ' Comparing the rebuilt Tag against the current one avoids sending a
                            ' revision when the edit leaves the Tag unchanged.
                            If Not sNewTag.Equals(obO.Tag) Then
                                Dim obOrderRevise As OrderRevise = GlobalCore.Host.AccountData.OrderRevise
                                Dim obOrderReviseAction As OrderReviseAction = obOrderRevise.Add(obO)
                                obOrderReviseAction.Tag = sNewTag
                                obOrderRevise.Revise()
                                bModified = True
                            End If
                        End If
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' A column that does not exist counts as hidden. If either Chk1 or TradeChk1 is hidden, the
    ''' tools button is reset to Print. The check filter label and dropdown follow the Chk1 column's
    ''' visibility only.
    ''' </summary>
    Private Sub UpdateChkListDisplay()
        Try
            Dim bChk1 As Boolean
            If pgOrders.Columns.Contains("Chk1") Then
                bChk1 = pgOrders.Columns("Chk1").Visible
            Else
                bChk1 = False
            End If
            Dim bTradeChk1 As Boolean
            If pgOrders.Columns.Contains("TradeChk1") Then
                bTradeChk1 = pgOrders.Columns("TradeChk1").Visible
            Else
                bTradeChk1 = False
            End If
            If Not bChk1 OrElse Not bTradeChk1 Then
                tssbTools.ImageResource = PngResource.ico_Print_128x128_Png_HighColor
                tssbTools.Tag = "Print"
                tssbTools.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Print")
                tssbTools.AutoToolTip = True
            End If

            ddcbChk.Visible = bChk1
            bldlChk.Visible = bChk1

            ' Fixes the filter-bar control order on every call, from chkSelectedAccount at index
            ' 10 down to ddcbChk at index 0, so the check controls always end up in the same place
            ' relative to the other filters.
            pnlFilterBar.Controls.SetChildIndex(chkSelectedAccount, 10)
            pnlFilterBar.Controls.SetChildIndex(bldlFirm, 9)
            pnlFilterBar.Controls.SetChildIndex(ddcbFirms, 8)
            pnlFilterBar.Controls.SetChildIndex(bldlExchange, 7)
            pnlFilterBar.Controls.SetChildIndex(bcbExchanges, 6)
            pnlFilterBar.Controls.SetChildIndex(bbEditExchanges, 5)
            pnlFilterBar.Controls.SetChildIndex(bldlContract, 4)
            pnlFilterBar.Controls.SetChildIndex(bcbContracts, 3)
            pnlFilterBar.Controls.SetChildIndex(bbEditContracts, 2)
            pnlFilterBar.Controls.SetChildIndex(bldlChk, 1)
            pnlFilterBar.Controls.SetChildIndex(ddcbChk, 0)


        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
#Region "Open/Save checked"

    ''' <summary>
    ''' Loading and saving checked states is delegated to the orderbook, which is given this control
    ''' and the matching file dialog.
    ''' </summary>
    Private Sub OpenChecked()
        Orderbook.LoadChecked(Me, ofdFile)
    End Sub

    Private Sub SaveChecked()
        Orderbook.SaveChecked(Me, sfdSave)
    End Sub

#End Region

#Region "Highlight Orderbook Changes"
    ''' <summary>
    ''' Target of the GUIInvoke call made from the cell-style handler.
    ''' </summary>
    Private Sub StartTimer()
        tmrHighlight.Start()
    End Sub

    ''' <summary>
    ''' A one-shot tick: the timer stops, then the refresh repaints every row. The style handler
    ''' starts the timer again only if some highlight is still ahead of now, so polling stops once
    ''' all highlights have expired.
    ''' </summary>
    Private Sub tmrHighlight_Tick(sender As Object, e As EventArgs) Handles tmrHighlight.Tick
        tmrHighlight.Enabled = False
        pgOrders.Refresh()
    End Sub
#End Region

#End Region
End Class
End Namespace
