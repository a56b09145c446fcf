' Applies theme colours to the quote board's market grid and takes over drawing and text
' formatting for selected columns. SetGridStyles pushes the theme to the whole grid, stores
' highlight backgrounds in fields, and then overwrites colours column by column, looking each
' column up by the name of its MColDataIndex value. The CustomDrawGridCell handler paints two
' columns itself: History, as a strip of dots placed by price distance from the last trade and
' faded by age, and MarketMode, as an icon followed by the mode name. The
' CustomFormatCellDisplayText handler turns raw row values into display strings for each column,
' keyed by DataIndex. Both handlers catch their own exceptions and write them to the trace.
Namespace QuoteBoard
Partial Public Class QuoteBoardGrid
    Inherits ctlCoreBase
    Implements T4Grid.Configuration.IConfigHost, APIPlus.ISettings

#Region "Grid Config IConfig"

#Region " Styles "

    ''' <summary>
    ''' Does nothing while the grid has no columns, so neither the column styles nor the highlight
    ''' fields change until columns exist. Column lookups are by the string name of each
    ''' MColDataIndex value, so every named column must be present.
    ''' </summary>
    Private Sub SetGridStyles()
        If Me.pgMarkets.Columns.Count > 0 Then
            ' The size stays Nothing unless the display config asks for a local font, in which
            ' case FontSize is converted to Single.
            Dim lnFontSize As Nullable(Of Single)
            lnFontSize = Nothing
            If moDisplayConfig.LocalFont Then
                lnFontSize = CSng(moDisplayConfig.FontSize)
            End If
            ' The theme is applied first, so the per-column colours set below override whatever it
            ' gave those columns.
            APIPlus.ThemeController.ApplyThemeToGrid(Me.pgMarkets, lnFontSize)

            ' Highlight Colours
            moBidPriceHighlightBackground = T4Controls.Util.Drawing.GetHighlightBackColor(APIPlus.Theme.Instance.Styles.BidPriceDisplay.BackColor, 40)
            ' Each highlight background is derived from the matching theme back colour with the
            ' same argument 40, and is kept in a field for use outside this method.
            moBidVolumeHighlightBackground = T4Controls.Util.Drawing.GetHighlightBackColor(APIPlus.Theme.Instance.Styles.BidVolumeDisplay.BackColor, 40)
            moOfferPriceHighlightBackground = T4Controls.Util.Drawing.GetHighlightBackColor(APIPlus.Theme.Instance.Styles.OfferPriceDisplay.BackColor, 40)
            moOfferVolumeHighlightBackground = T4Controls.Util.Drawing.GetHighlightBackColor(APIPlus.Theme.Instance.Styles.OfferVolumeDisplay.BackColor, 40)
            moSettlementHighlightBackground = T4Controls.Util.Drawing.GetHighlightBackColor(APIPlus.Theme.Instance.Styles.SettlementDisplay.BackColor, 40)
            moTradeHighlightBackground = T4Controls.Util.Drawing.GetHighlightBackColor(APIPlus.Theme.Instance.Styles.TradeDisplay.BackColor, 40)

            ' cells
            With Me.pgMarkets.Columns(MColDataIndex.BestBidPrice.ToString).Style
                .BackColor = APIPlus.Theme.Instance.Styles.BidPriceDisplay.BackColor
                .ForeColor = APIPlus.Theme.Instance.Styles.BidPriceDisplay.FontColor
            End With
            With Me.pgMarkets.Columns(MColDataIndex.BestBidVolume.ToString).Style
                .BackColor = APIPlus.Theme.Instance.Styles.BidVolumeDisplay.BackColor
                .ForeColor = APIPlus.Theme.Instance.Styles.BidVolumeDisplay.FontColor
            End With
            With Me.pgMarkets.Columns(MColDataIndex.BestOfferPrice.ToString).Style
                .BackColor = APIPlus.Theme.Instance.Styles.OfferPriceDisplay.BackColor
                .ForeColor = APIPlus.Theme.Instance.Styles.OfferPriceDisplay.FontColor
            End With
            With Me.pgMarkets.Columns(MColDataIndex.BestOfferVolume.ToString).Style
                .BackColor = APIPlus.Theme.Instance.Styles.OfferVolumeDisplay.BackColor
                .ForeColor = APIPlus.Theme.Instance.Styles.OfferVolumeDisplay.FontColor
            End With
            ' Last trade price, last trade volume and total traded volume all share the trade
            ' display colours.
            With Me.pgMarkets.Columns(MColDataIndex.LastTradePrice.ToString).Style
                .BackColor = APIPlus.Theme.Instance.Styles.TradeDisplay.BackColor
                .ForeColor = APIPlus.Theme.Instance.Styles.TradeDisplay.FontColor
            End With
            With Me.pgMarkets.Columns(MColDataIndex.LastTradeVolume.ToString).Style
                .BackColor = APIPlus.Theme.Instance.Styles.TradeDisplay.BackColor
                .ForeColor = APIPlus.Theme.Instance.Styles.TradeDisplay.FontColor
            End With
            With Me.pgMarkets.Columns(MColDataIndex.TotalTradedVolume.ToString).Style
                .BackColor = APIPlus.Theme.Instance.Styles.TradeDisplay.BackColor
                .ForeColor = APIPlus.Theme.Instance.Styles.TradeDisplay.FontColor
            End With

            ' Every settlement variant (last, held, session, and their ticks and decimal forms)
            ' shares the settlement display colours.
            With Me.pgMarkets.Columns(MColDataIndex.LastSettlement.ToString).Style
                .BackColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.BackColor
                .ForeColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.FontColor
            End With
            With Me.pgMarkets.Columns(MColDataIndex.LastSettlementDecimal.ToString).Style
                .BackColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.BackColor
                .ForeColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.FontColor
            End With
            With Me.pgMarkets.Columns(MColDataIndex.LastSettlementTicks.ToString).Style
                .BackColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.BackColor
                .ForeColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.FontColor
            End With
            With Me.pgMarkets.Columns(MColDataIndex.HeldSettlementTicks.ToString).Style
                .BackColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.BackColor
                .ForeColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.FontColor
            End With
            With Me.pgMarkets.Columns(MColDataIndex.HeldSettlementDecimal.ToString).Style
                .BackColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.BackColor
                .ForeColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.FontColor
            End With
            With Me.pgMarkets.Columns(MColDataIndex.SessionSettlementTicks.ToString).Style
                .BackColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.BackColor
                .ForeColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.FontColor
            End With
            With Me.pgMarkets.Columns(MColDataIndex.SessionSettlementDecimal.ToString).Style
                .BackColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.BackColor
                .ForeColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.FontColor
            End With


            With Me.pgMarkets.Columns(MColDataIndex.HeldSettlement.ToString).Style
                .BackColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.BackColor
                .ForeColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.FontColor
            End With
            With Me.pgMarkets.Columns(MColDataIndex.SessionSettlement.ToString).Style
                .BackColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.BackColor
                .ForeColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.FontColor
            End With

            ' High and Low only get a fore colour, so their background stays whatever the theme
            ' applied.
            With Me.pgMarkets.Columns(MColDataIndex.High.ToString).Style
                .ForeColor = APIPlus.Theme.Instance.Styles.HighDisplay.FontColor
            End With
            With Me.pgMarkets.Columns(MColDataIndex.Low.ToString).Style
                .ForeColor = APIPlus.Theme.Instance.Styles.LowDisplay.FontColor
            End With

        End If
    End Sub

#End Region

#Region " Custom Drawing "

    ''' <summary>
    ''' lbSuccess starts False and is set True only for the History and MarketMode columns, so every
    ''' other column leaves e.Handled False. Any exception while drawing also sets it back to False.
    ''' </summary>
    Private Sub pgMarkets_CustomDrawGridCell(ByVal sender As Object, ByVal e As T4Grid.CustomDrawGridCellEventArgs) Handles pgMarkets.CustomDrawGridCell
        Dim lbSuccess As Boolean

        ' Columns are matched by Name against the enum value's string, unlike the format handler,
        ' which matches on DataIndex.
        Select Case e.Column.Name
            Case Is = MColDataIndex.History.ToString
                ' Draw History dots
                lbSuccess = True

                ' Background and border are drawn before the graphics state is saved, so the dots
                ' land on top of them and the clip set later does not affect them.
                e.DrawCellBackground()
                e.DrawCellBorder()

                ' Restored in the Finally block, which undoes the SetClip calls made for each dot.
                Dim loGraphicsState As System.Drawing.Drawing2D.GraphicsState = e.Graphics.Save
                Try
                    ' The object at index 2 of e.Row is treated as the MarketGridRow. If the row,
                    ' its market or its trade history is missing, the cell keeps only its
                    ' background and border.
                    Dim loGridRow As MarketGridRow = e.Row(2)
                    If (Not loGridRow Is Nothing) AndAlso (Not loGridRow.Market Is Nothing) AndAlso (Not loGridRow.TradeHistory Is Nothing) Then
                        Dim loMarket As APIPlus.Market = loGridRow.Market
                        Dim loDepth As APIPlus.MarketDepth = loMarket.GetDepth
                        Dim loTrades As APIPlus.MarketTrade = loMarket.GetTrade
                        ' Dots are drawn when there is a last trade price and the mode is Open or
                        ' Limited, or in PreOpen or Idle even without a price. In that case
                        ' GetValueOrDefault supplies the reference price below.
                        Dim loLastTradePrice As Price? = loTrades.LastTrade.Price

                        ' make sure we have a current price and that we are in a tradable state before drawing the dots
                        If (
                            loLastTradePrice.HasValue AndAlso (
                                (loDepth.Mode = MarketMode.Open) OrElse (loDepth.Mode = MarketMode.Limited)
                            )
                        ) OrElse (loDepth.Mode = MarketMode.PreOpen OrElse loDepth.Mode = MarketMode.Idle) Then

                            ' Vertical middle of the cell; CInt rounds half to even, so Top 20 and
                            ' Height 17 give 20 + CInt(8.5) = 20 + 8 = 28.
                            Dim liCenter As Integer = e.BoundingRect.Top + CInt(e.BoundingRect.Height / 2)
                            ' The loop stops once liCount exceeds this value, so at most
                            ' Min(miMaxHistory, Count) distinct dots are drawn. For example,
                            ' miMaxHistory 10 and 25 history items give 9, and the loop exits
                            ' after the 10th dot.
                            Dim liMaxCount As Integer = Math.Min(miMaxHistory, loGridRow.TradeHistory.Count) - 1
                            Dim liWidth As Integer = miHistoryDotWidth
                            Dim liHeight As Integer = miHistoryDotHeight

                            ' draw the history
                            Dim loLastPrice As Price? = Nothing
                            Dim liLoop As Integer
                            Dim liCount As Integer = 0
                            ' Walks the history by index. Horizontal position uses liLoop rather
                            ' than liCount, so a skipped duplicate still takes up its slot and
                            ' leaves a gap.
                            For liLoop = 0 To loGridRow.TradeHistory.Count - 1

                                Dim loTradeItem As APIPlus.MarketTradeHistoryItem = loGridRow.TradeHistory.GetByIndex(liLoop)

                                ' only show if it wasn't a duplicate
                                If loTradeItem.Price.Equals(loLastPrice) = False Then
                                    ' Each item is compared with the last drawn price, so only
                                    ' runs of consecutive equal prices collapse to one dot. A
                                    ' price that comes back after a different one is drawn again.
                                    loLastPrice = loTradeItem.Price
                                    liCount += 1

                                    Dim liX As Integer
                                    ' Left to right, X 100 and dot width 4 put item 2 at 100 + 8 =
                                    ' 108. Otherwise the slot is counted back from the right edge:
                                    ' with Width 60 that gives 100 + 60 - 8 - 4 = 148.
                                    If mbHistoryLeftToRight = True Then
                                        ' y = left to right
                                        liX = e.BoundingRect.X + (liWidth * liLoop)
                                    Else
                                        ' y = down the list
                                        liX = e.BoundingRect.X + e.BoundingRect.Width - liWidth * liLoop - liWidth
                                    End If
                                    ' The dot is offset by the trade's distance from the last
                                    ' trade price, in increments times dot height, so higher
                                    ' prices sit higher. With last 100, trade 102, height 3 and
                                    ' centre 28, the top is 28 + (-2 * 3) = 22.
                                    Dim liY As Integer = liCenter + CInt((loLastTradePrice.GetValueOrDefault.ToIncrements(loGridRow.Market) - loTradeItem.Price.ToIncrements(loGridRow.Market)) * liHeight)

                                    Dim lcBackColor As Color
                                    ' Fading applies only when miTotalFadeMinutes is positive,
                                    ' which also keeps the division below away from zero.
                                    If miTotalFadeMinutes > 0 Then

                                        Try
                                            Dim loTime As Date
                                            Dim liMinutesBack As Integer

                                            loTime = loTradeItem.Time
                                            ' Age in whole minutes (CInt rounds) is capped at
                                            ' miTotalFadeMinutes, so anything older shows the
                                            ' fully faded colour.
                                            liMinutesBack = Math.Min(CInt(HighResolutionDateTime.Now.Subtract(loTime).TotalMinutes), miTotalFadeMinutes)

                                            ' Each channel moves linearly from AlternateBackColor
                                            ' at age 0 to BackColor at the fade limit, clamped to
                                            ' 0..255. For example, alternate R 200, back R 40,
                                            ' limit 10 and age 5 give 200 + CInt(-160 * 0.5) =
                                            ' 120.
                                            Dim liAlpha As Integer = Math.Max(0, Math.Min(255, APIPlus.Theme.Instance.Styles.TradeDisplay.AlternateBackColor.A + CInt((APIPlus.Theme.Instance.Styles.TradeDisplay.BackColor.A - APIPlus.Theme.Instance.Styles.TradeDisplay.AlternateBackColor.A) * (liMinutesBack / miTotalFadeMinutes))))
                                            Dim liRed As Integer = Math.Max(0, Math.Min(255, APIPlus.Theme.Instance.Styles.TradeDisplay.AlternateBackColor.R + CInt((APIPlus.Theme.Instance.Styles.TradeDisplay.BackColor.R - APIPlus.Theme.Instance.Styles.TradeDisplay.AlternateBackColor.R) * (liMinutesBack / miTotalFadeMinutes))))
                                            Dim liGreen As Integer = Math.Max(0, Math.Min(255, APIPlus.Theme.Instance.Styles.TradeDisplay.AlternateBackColor.G + CInt((APIPlus.Theme.Instance.Styles.TradeDisplay.BackColor.G - APIPlus.Theme.Instance.Styles.TradeDisplay.AlternateBackColor.G) * (liMinutesBack / miTotalFadeMinutes))))
                                            Dim liBlue As Integer = Math.Max(0, Math.Min(255, APIPlus.Theme.Instance.Styles.TradeDisplay.AlternateBackColor.B + CInt((APIPlus.Theme.Instance.Styles.TradeDisplay.BackColor.B - APIPlus.Theme.Instance.Styles.TradeDisplay.AlternateBackColor.B) * (liMinutesBack / miTotalFadeMinutes))))

                                            lcBackColor = Color.FromArgb(liAlpha, liRed, liGreen, liBlue)

                                        Catch ex As Exception
                                            ' Any failure while computing the fade falls back to
                                            ' the unfaded alternate colour.
                                            lcBackColor = APIPlus.Theme.Instance.Styles.TradeDisplay.AlternateBackColor
                                        End Try
                                    Else
                                        lcBackColor = APIPlus.Theme.Instance.Styles.TradeDisplay.AlternateBackColor
                                    End If

                                    ' The dot's top edge sits at liY, so a trade at the last price
                                    ' is drawn just below the centre line.
                                    Dim toBounds As New System.Drawing.Rectangle(liX, liY, liWidth, liHeight)

                                    ' Clipping to the cell cuts off dots whose price distance
                                    ' pushes them past the cell edges. Intersecting with the same
                                    ' rectangle on each pass leaves the clip unchanged after the
                                    ' first.
                                    e.Graphics.SetClip(e.BoundingRect, Drawing2D.CombineMode.Intersect)
                                    Using loBrush As New SolidBrush(lcBackColor)
                                        e.Graphics.FillRectangle(loBrush, toBounds)
                                    End Using

                                End If

                                ' Checked after every item, duplicate or not, but liCount only
                                ' grows when a dot is drawn.
                                If liCount > liMaxCount Then
                                    Exit For
                                End If

                            Next

                        End If
                    End If
                Catch ex As Exception
                    ' Clearing lbSuccess leaves e.Handled False for a cell whose drawing failed.
                    lbSuccess = False
                    ' we have already trapped an exception at the cell at this point so we do not call handle exception here to prevent a recursive call to show the exception
                    TraceException(TraceLevel.Error, ex, "", "")
                Finally
                    e.Graphics.Restore(loGraphicsState)
                End Try
            ' Same save, draw, restore pattern as History, but it only needs a row with a market.
            Case Is = MColDataIndex.MarketMode.ToString
                ' draw the market mode
                lbSuccess = True

                e.DrawCellBackground()
                e.DrawCellBorder()

                Dim loGraphicsState As System.Drawing.Drawing2D.GraphicsState = e.Graphics.Save
                Try
                    Dim loGridRow As MarketGridRow = e.Row(2)
                    If (Not loGridRow Is Nothing) AndAlso (Not loGridRow.Market Is Nothing) Then
                        Dim loDepth As APIPlus.MarketDepth = loGridRow.Market.GetDepth

                        ' The image may be Nothing. In that case no icon is drawn and the text
                        ' starts 4 pixels from the cell's left edge.
                        Dim loImage As Image = GetMarketModeImage(loDepth.Mode)

                        ' draw the icon
                        Dim liImageWidth As Integer = 0
                        If (Not loImage Is Nothing) Then
                            ' The top offset is floored and kept at zero or more. A 20 pixel cell
                            ' with a 16 pixel image gives 2, plus the 1 pixel margin below.
                            Dim t As Integer = Math.Max(CInt(Int((e.BoundingRect.Height - loImage.Height) / 2)), 0)                                 ' dont want to go above the top of the cell in case the icon is bigger than the cell
                            Dim h As Integer = Math.Min(System.Convert.ToInt32(e.BoundingRect.Height - 2), loImage.Height)
                            Dim w As Integer = Math.Min(System.Convert.ToInt32(e.BoundingRect.Width - 2), loImage.Width)
                            ' The image is drawn as a square sized to the smaller of its own
                            ' height and width and the cell's inner height and width, inside a 1
                            ' pixel margin.
                            Dim liSquare As Integer = Math.Min(h, w)
                            Dim toBounds As New System.Drawing.Rectangle(e.BoundingRect.X + 1, e.BoundingRect.Y + t + 1, liSquare, liSquare)
                            e.Graphics.DrawImage(loImage, toBounds)
                            ' The text offset uses the image's natural width, not the drawn
                            ' square, so a shrunken icon still pushes the text by its full width.
                            liImageWidth = loImage.Width
                        End If

                        ' draw the text
                        Dim lsText As String = loDepth.Mode.ToString
                        ' Text is the mode's enum name, placed 4 pixels after the image width and
                        ' drawn in the depth's MarketModeColor.
                        Dim toTextBounds As New RectangleF(e.BoundingRect.X + liImageWidth + 4, e.BoundingRect.Y, CInt(e.BoundingRect.Width - (liImageWidth + 4)), CInt(e.BoundingRect.Height))
                        e.Graphics.SetClip(e.BoundingRect, Drawing2D.CombineMode.Intersect)
                        Using loBrush As New SolidBrush(loDepth.MarketModeColor)
                            ' Font and string format come from the grid's GraphicsCache for this
                            ' cell style, so the text follows the column's alignment and font.
                            e.Graphics.DrawString(lsText, e.GraphicsCache.GetFont(e.Style, pgMarkets.Font), loBrush, toTextBounds, e.GraphicsCache.GetStringFormat(e.Style, lsText))
                        End Using
                    End If
                Catch ex As Exception
                    lbSuccess = False
                    ' we have already trapped an exception at the cell at this point so we do not call handle exception here to prevent a recursive call to show the exception
                    TraceException(TraceLevel.Error, ex, "", "")
                Finally
                    e.Graphics.Restore(loGraphicsState)
                End Try

        End Select

        ' True only when a custom-drawn column finished without an exception.
        e.Handled = lbSuccess

    End Sub

#End Region

#Region " Custom Format Text "

    ''' <summary>
    ''' Cases match on DataIndex. Most cases set FormattedValue only when the value has the expected
    ''' type, and otherwise leave the grid's own text in place.
    ''' </summary>
    Private Sub pgMarkets_CustomFormatCellDisplayText(ByVal sender As Object, ByVal e As T4Grid.CustomFormatTextEventArgs) Handles pgMarkets.CustomFormatCellDisplayText
        Select Case e.Column.DataIndex
            Case Is = MColDataIndex.ProductExpiryDate
                ' format as either Sep 2010 or 10 Sep 2010, if the last two digits are 00 then we just do month year otherwise we do it with the day included
                Dim liYearMonth As Integer = CInt(e.Value)

                ' 99999999 formats as an empty cell; every other value is read as a yyyymmdd-style
                ' number.
                If liYearMonth <> 99999999 Then
                    ' Year is the value divided by 10000, floored, and month is the next two
                    ' digits; the day starts at 1. For example, 20100915 gives 2010, 9, 1.
                    Dim loFormattedDate As New Date(CInt(Int(liYearMonth / 10000)), CInt(Int((liYearMonth - (Int(liYearMonth / 10000) * 10000)) / 100)), 1)

                    ' A trailing 00 means no day, so 20100900 shows as "Sep 2010".
                    If liYearMonth.ToString.EndsWith("00") Then
                        e.FormattedValue = String.Format("{0:MMM yyyy}", loFormattedDate)
                    Else
                        Dim liDay As Integer = liYearMonth Mod 100
                        ' The remaining two digits become the day by adding days to the 1st, so
                        ' 20100915 adds 14 and shows "15 Sep 2010".
                        If liDay > 1 Then loFormattedDate = loFormattedDate.AddDays(liDay - 1)
                        e.FormattedValue = String.Format("{0:d MMM yyyy}", loFormattedDate)
                    End If
                Else
                    e.FormattedValue = ""
                End If

            ' Bid and offer prices are rendered with Price.ToDisplay against the row's market. A
            ' missing row or a failed conversion is traced and the grid's text is kept.
            Case Is = MColDataIndex.BestBidPrice
                Try
                    Dim loGridRow As MarketGridRow = e.Row(2)
                    If (Not loGridRow.Market Is Nothing) Then
                        If TypeOf e.Value Is Nullable(Of Price) Then
                            Dim loPrice As Price? = CType(e.Value, Price?)
                            e.FormattedValue = Price.ToDisplay(loGridRow.Market, loPrice)
                        End If
                    End If
                Catch ex As Exception
                    ' we have already trapped an exception at the cell at this point so we do not call handle exception here to prevent a recursive call to show the exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try

            ' Same as the bid price case, for the offer side.
            Case Is = MColDataIndex.BestOfferPrice
                Try
                    Dim loGridRow As MarketGridRow = e.Row(2)
                    If (Not loGridRow.Market Is Nothing) Then
                        If TypeOf e.Value Is Nullable(Of Price) Then
                            Dim loPrice As Price? = CType(e.Value, Price?)
                            e.FormattedValue = Price.ToDisplay(loGridRow.Market, loPrice)
                        End If
                    End If
                Catch ex As Exception
                    ' we have already trapped an exception at the cell at this point so we do not call handle exception here to prevent a recursive call to show the exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try

            ' The cell value is the whole MarketTrade object, and its own display string is used.
            Case Is = MColDataIndex.LastTradePrice
                If TypeOf e.Value Is APIPlus.MarketTrade Then
                    Dim loValue As APIPlus.MarketTrade = CType(e.Value, APIPlus.MarketTrade)
                    e.FormattedValue = loValue.DisplayLastTradePriceString
                End If

            ' The settlement object supplies its own display text; the VWAP case below reads a
            ' different property of the same type.
            Case Is = MColDataIndex.LastSettlement
                If TypeOf e.Value Is APIPlus.MarketSettlement Then
                    Dim loValue As APIPlus.MarketSettlement = CType(e.Value, APIPlus.MarketSettlement)
                    e.FormattedValue = loValue.DisplayLastSettlement
                End If

            ' High, Open, Low and Range all receive the same MarketHighLow object and each picks a
            ' different display property.
            Case Is = MColDataIndex.High
                If TypeOf e.Value Is APIPlus.MarketHighLow Then
                    Dim loValue As APIPlus.MarketHighLow = CType(e.Value, APIPlus.MarketHighLow)
                    e.FormattedValue = loValue.DisplayHigh
                End If

            Case Is = MColDataIndex.Open
                If TypeOf e.Value Is APIPlus.MarketHighLow Then
                    Dim loValue As APIPlus.MarketHighLow = CType(e.Value, APIPlus.MarketHighLow)
                    e.FormattedValue = loValue.DisplayOpen
                End If


            Case Is = MColDataIndex.Low
                If TypeOf e.Value Is APIPlus.MarketHighLow Then
                    Dim loValue As APIPlus.MarketHighLow = CType(e.Value, APIPlus.MarketHighLow)
                    e.FormattedValue = loValue.DisplayLow
                End If

            Case Is = MColDataIndex.Range
                If TypeOf e.Value Is APIPlus.MarketHighLow Then
                    Dim loValue As APIPlus.MarketHighLow = CType(e.Value, APIPlus.MarketHighLow)
                    e.FormattedValue = loValue.DisplayRange
                End If

            ' VWAP is carried on the MarketSettlement object rather than as a plain number.
            Case Is = MColDataIndex.VWAP
                If TypeOf e.Value Is APIPlus.MarketSettlement Then
                    Dim loValue As APIPlus.MarketSettlement = CType(e.Value, APIPlus.MarketSettlement)
                    e.FormattedValue = loValue.DisplayVWAP
                End If

            ' All four net change columns share one path. A missing or wrongly typed value shows
            ' as empty, but only when the row has a market; with no market nothing is set.
            Case Is = MColDataIndex.LastSettlementNetChange,
                      MColDataIndex.BestBidNetChange,
                      MColDataIndex.BestOfferNetChange,
                      MColDataIndex.LastTradeNetChange
                Try
                    Dim loGridRow As MarketGridRow = e.Row(2)
                    If (Not loGridRow.Market Is Nothing) Then
                        If ((Not e.Value Is Nothing) AndAlso (TypeOf e.Value Is NetChangeGridValue)) Then
                            Dim loValue As NetChangeGridValue = CType(e.Value, NetChangeGridValue)
                            e.FormattedValue = Price.ToDisplay(loGridRow.Market, loValue.NetChange, PriceDisplayOption.StandardFormat)
                        Else
                            e.FormattedValue = ""
                        End If
                    End If
                Catch ex As Exception
                    ' we have already trapped an exception at the cell at this point so we do not call handle exception here to prevent a recursive call to show the exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try

            ' The percent is shown only when the matching net change cell holds a
            ' NetChangeGridValue whose NetChange has a value. Positive values get a leading "+"
            ' and two decimals: 1.257 shows "+1.26%", -0.5 shows "-0.50%" and 0 shows "0.00%".
            Case Is = MColDataIndex.LastSettlementNetChangePercent
                Try
                    If (Not e.Value Is Nothing) AndAlso (TypeOf e.Value Is Decimal) AndAlso (TypeOf e.Row.RowData(MColDataIndex.LastSettlementNetChange) Is NetChangeGridValue) Then
                        Dim loNetChange As NetChangeGridValue = CType(e.Row.RowData(MColDataIndex.LastSettlementNetChange), NetChangeGridValue)
                        If loNetChange.NetChange.HasValue = False Then
                            e.FormattedValue = ""
                        Else
                            Dim ldaValue As Decimal = CType(e.Value, Decimal)
                            If ldaValue > 0 Then
                                e.FormattedValue = String.Format("+{0:F2}%", ldaValue)
                            Else
                                e.FormattedValue = String.Format("{0:F2}%", ldaValue)
                            End If
                        End If
                    Else
                        e.FormattedValue = ""
                    End If
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try

            ' Same rules as the settlement percent, checked against the best bid net change cell.
            Case Is = MColDataIndex.BestBidNetChangePercent
                Try
                    If (Not e.Value Is Nothing) AndAlso (TypeOf e.Value Is Decimal) AndAlso (TypeOf e.Row.RowData(MColDataIndex.BestBidNetChange) Is NetChangeGridValue) Then
                        Dim loNetChange As NetChangeGridValue = CType(e.Row.RowData(MColDataIndex.BestBidNetChange), NetChangeGridValue)
                        If loNetChange.NetChange.HasValue = False Then
                            e.FormattedValue = ""
                        Else
                            Dim ldaValue As Decimal = CType(e.Value, Decimal)
                            If ldaValue > 0 Then
                                e.FormattedValue = String.Format("+{0:F2}%", ldaValue)
                            Else
                                e.FormattedValue = String.Format("{0:F2}%", ldaValue)
                            End If
                        End If
                    Else
                        e.FormattedValue = ""
                    End If
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try

            ' Same rules, checked against the best offer net change cell.
            Case Is = MColDataIndex.BestOfferNetChangePercent
                Try
                    If (Not e.Value Is Nothing) AndAlso (TypeOf e.Value Is Decimal) AndAlso (TypeOf e.Row.RowData(MColDataIndex.BestOfferNetChange) Is NetChangeGridValue) Then
                        Dim loNetChange As NetChangeGridValue = CType(e.Row.RowData(MColDataIndex.BestOfferNetChange), NetChangeGridValue)
                        If loNetChange.NetChange.HasValue = False Then
                            e.FormattedValue = ""
                        Else
                            Dim ldaValue As Decimal = CType(e.Value, Decimal)
                            If ldaValue > 0 Then
                                e.FormattedValue = String.Format("+{0:F2}%", ldaValue)
                            Else
                                e.FormattedValue = String.Format("{0:F2}%", ldaValue)
                            End If
                        End If
                    Else
                        e.FormattedValue = ""
                    End If
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try

            ' Same rules, checked against the last trade net change cell.
            Case Is = MColDataIndex.LastTradeNetChangePercent
                Try
                    If (Not e.Value Is Nothing) AndAlso (TypeOf e.Value Is Decimal) AndAlso (TypeOf e.Row.RowData(MColDataIndex.LastTradeNetChange) Is NetChangeGridValue) Then
                        Dim loNetChange As NetChangeGridValue = CType(e.Row.RowData(MColDataIndex.LastTradeNetChange), NetChangeGridValue)
                        If loNetChange.NetChange.HasValue = False Then
                            e.FormattedValue = ""
                        Else
                            Dim ldaValue As Decimal = CType(e.Value, Decimal)
                            If ldaValue > 0 Then
                                e.FormattedValue = String.Format("+{0:F2}%", ldaValue)
                            Else
                                e.FormattedValue = String.Format("{0:F2}%", ldaValue)
                            End If
                        End If
                    Else
                        e.FormattedValue = ""
                    End If
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try

            ' TryCast leaves the cell untouched when the row object is not a MarketGridRow or has
            ' no position.
            Case Is = MColDataIndex.NetPosition
                Dim loGridRow As MarketGridRow = TryCast(e.Row(2), MarketGridRow)
                If (Not loGridRow Is Nothing) AndAlso (Not loGridRow.Position Is Nothing) Then e.FormattedValue = loGridRow.Position.Display.NetFormatted

            ' Uses the object at index 6 of e.Row as a MarketItem. The cell shows the settlement
            ' price in decimal, real, clearing, cash and display forms, followed by the lower-case
            ' price display mode name.
            Case Is = MColDataIndex.LastSettlementTicks
                Try
                    Dim loGridRow As MarketItem = TryCast(e.Row(6), MarketItem)
                    If Not loGridRow Is Nothing Then

                        Dim loMarketSettlement As APIPlus.MarketSettlement = loGridRow.Market.GetSettlement
                        Dim loMarket As APIPlus.Market = loGridRow.Market

                        If loMarketSettlement.Price.HasValue Then
                            Dim loPrice As Price = loMarketSettlement.Price.Value
                            ' The custom "0.###…" format prints each decimal with no trailing
                            ' zeros, so 1.50 shows as 1.5.
                            e.FormattedValue = String.Format("decimal= {0:0.#############################}  real= {1:0.#############################}  clearing= {2:0.#############################}  cash= {3:0.#############################}  display= {4}  ({5})",
                                                             loPrice.DecimalValue,
                                                             loPrice.ToRealDecimal(loMarket),
                                                             loPrice.ToClearingDecimal(loMarket),
                                                             loPrice.ToCash(loMarket),
                                                             loPrice.ToDisplay(loMarket),
                                                             APIPlus.Util.GetEnumAttributeDescription(Price.PriceDisplay).ToLower)
                        Else
                            ' No settlement price gives an empty cell. Exceptions, such as a row
                            ' with no market, are only traced.
                            e.FormattedValue = ""
                        End If


                    End If
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try

        End Select

    End Sub

#End Region

#End Region

End Class
End Namespace
