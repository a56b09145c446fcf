' Supplies the event logic for an option board grid: theme colouring of the call and put columns,
' custom painting of the strike, market-mode and header cells, and turning mouse clicks into new
' orders or a context menu. Every drawing, styling and click handler reads the row's
' OptionGridRow2 object from cell index 1 of the grid row, and GetMarketFromCell maps a column to
' that object's call or put market. MouseDown records the pressed row and MouseUp acts only when
' the release lands on that same row. Init stores the contract and builds on the contract's market
' list once it is complete. AddOptionGridRow and RemoveOptionGridRow pair the MarketUpdate
' subscription with a row's lifetime.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4OptionsMath
Imports DALLEDEX.T4OptionsMath.SyntheticModels

Namespace OptionBoard2
Partial Public Class OptionBoardGrid2
	Inherits ctlCoreBase
	Implements ISettings

#Region "Member Variables"

    'Hosted Control Members

	'Core data

#End Region

#Region "Event Handlers"

	''' <summary>
	''' Looks up each column by its ColumnDataIndex enum name, so grid column names must match those
	''' names exactly. Call and put columns get the same colour scheme: bid, offer and trade columns
	''' share one font colour, while settlement, high and low use their own theme font colours.
	''' </summary>
	Private Sub SetGridStyles()

		' Columns are addressed by name, so nothing is styled until the grid has columns; calling
		' this earlier is a silent no-op.
		If pgMarkets.Columns.Count > 0
			With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.CallBestBidPrice.ToString).Style
				.BackColor = Theme.Instance.Styles.BidPriceDisplay.BackColor
				.ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
			End With
			With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.CallBestBidVolume.ToString).Style
				.BackColor = Theme.Instance.Styles.BidDisplay.BackColor
				.ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
			End With
			With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.CallBestOfferPrice.ToString).Style
				.BackColor = Theme.Instance.Styles.OfferPriceDisplay.BackColor
				.ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
			End With
			With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.CallBestOfferVolume.ToString).Style
				.BackColor = Theme.Instance.Styles.OfferDisplay.BackColor
				.ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
			End With
			With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.CallLastTradePrice.ToString).Style
				.BackColor = Theme.Instance.Styles.TradeDisplay.BackColor
				.ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
			End With
			With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.CallLastTradeVolume.ToString).Style
				.BackColor = Theme.Instance.Styles.TradeDisplay.BackColor
				.ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
			End With
            With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.CallTotalTradedVolume.ToString).Style
                .BackColor = Theme.Instance.Styles.TradeDisplay.BackColor
                .ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
            End With
            ' Settlement, high and low take both colours from their own theme entries rather than
            ' the shared bid/offer font colour.
            With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.CallLastSettlement.ToString).Style
                .BackColor = Theme.Instance.Styles.SettlementDisplay.BackColor
                .ForeColor = Theme.Instance.Styles.SettlementDisplay.FontColor
            End With
            With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.CallHigh.ToString).Style
				.BackColor = Theme.Instance.Styles.HighDisplay.BackColor
				.ForeColor = Theme.Instance.Styles.HighDisplay.FontColor
			End With
			With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.CallLow.ToString).Style
				.BackColor = Theme.Instance.Styles.LowDisplay.BackColor
				.ForeColor = Theme.Instance.Styles.LowDisplay.FontColor
			End With


            'Put
			With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.PutBestBidPrice.ToString).Style
				.BackColor = Theme.Instance.Styles.BidPriceDisplay.BackColor
				.ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
			End With
			With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.PutBestBidVolume.ToString).Style
				.BackColor = Theme.Instance.Styles.BidDisplay.BackColor
				.ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
			End With
			With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.PutBestOfferPrice.ToString).Style
				.BackColor = Theme.Instance.Styles.OfferPriceDisplay.BackColor
				.ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
			End With
			With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.PutBestOfferVolume.ToString).Style
				.BackColor = Theme.Instance.Styles.OfferDisplay.BackColor
				.ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
			End With
			With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.PutLastTradePrice.ToString).Style
				.BackColor = Theme.Instance.Styles.TradeDisplay.BackColor
				.ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
			End With
			With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.PutLastTradeVolume.ToString).Style
				.BackColor = Theme.Instance.Styles.TradeDisplay.BackColor
                .ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
            End With
            With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.PutTotalTradedVolume.ToString).Style
                .BackColor = Theme.Instance.Styles.TradeDisplay.BackColor
                .ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
            End With
            With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.PutLastSettlement.ToString).Style
                .BackColor = Theme.Instance.Styles.SettlementDisplay.BackColor
                .ForeColor = Theme.Instance.Styles.SettlementDisplay.FontColor
            End With
            With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.PutHigh.ToString).Style
                .BackColor = Theme.Instance.Styles.HighDisplay.BackColor
                .ForeColor = Theme.Instance.Styles.HighDisplay.FontColor
            End With
            With pgMarkets.Columns(OptionGridRow2.ColumnDataIndex.PutLow.ToString).Style
				.BackColor = Theme.Instance.Styles.LowDisplay.BackColor
				.ForeColor = Theme.Instance.Styles.LowDisplay.FontColor
			End With
			' This default only covers cells that CustomCellStyle leaves alone; that handler
			' overrides the colours of selected price, volume and other columns.
			With pgMarkets.DefaultGridStyles.SelectedRow
				.BackColor = Color.LightGray
				.ForeColor = Color.Black
			End With
		End If
	End Sub

	''' <summary>
	''' Custom-paints only the strike and the two market-mode columns. For every other column
	''' lbReturn stays False, so e.Handled is False and the grid draws the cell itself.
	''' </summary>
	Private Sub pgMarkets_CustomDrawGridCell(ByVal sender As Object, ByVal e As CustomDrawGridCellEventArgs) Handles pgMarkets.CustomDrawGridCell
		Dim lbReturn As Boolean

		Dim loGraphicsState As GraphicsState
		Select Case e.Column.Name
			Case OptionGridRow2.ColumnDataIndex.StrikeValue.ToString
				' The state is saved so that the clip set below is undone in Finally, even when
				' drawing throws.
				loGraphicsState = e.Graphics.Save
				Try
					Dim loOGR As OptionGridRow2
					' If the row object is Nothing, lbReturn stays False and the grid falls back
					' to its default painting for the strike cell.
					loOGR = CType(e.Row(1), OptionGridRow2)
					If loOGR IsNot Nothing Then
						lbReturn = True

						' The StringFormat uses NoClip, so this clip is what keeps the centred
						' strike text from spilling into neighbouring cells.
						e.Graphics.SetClip(e.BoundingRect, CombineMode.Intersect)
                        e.DrawCellBackground()
                        e.DrawCellBorder()

                        Using loSF As New StringFormat(System.Drawing.StringFormatFlags.FitBlackBox Or System.Drawing.StringFormatFlags.NoWrap Or System.Drawing.StringFormatFlags.NoClip)
                            Using loText As New SolidBrush(e.Style.ForeColor)
                                loSF.Trimming = StringTrimming.None
                                loSF.LineAlignment = StringAlignment.Center
                                loSF.Alignment = StringAlignment.Center

                                ' Draws the row's StrikeDisplay text, centred both ways, in the
                                ' cell's own fore colour.
                                e.Graphics.DrawString(loOGR.StrikeDisplay, e.GraphicsCache.GetFont(e.Style, pgMarkets.Font), loText, e.BoundingRect, loSF)
                            End Using
                        End Using

                    End If
				Catch ex As Exception
					' Returning False on error lets the grid repaint the cell normally instead of
					' leaving it half drawn.
					lbReturn = False
					TraceException(TraceLevel.Error, ex, "", "")
				Finally
					e.Graphics.Restore(loGraphicsState)
				End Try

			Case OptionGridRow2.ColumnDataIndex.CallMarketMode.ToString, OptionGridRow2.ColumnDataIndex.PutMarketMode.ToString
				loGraphicsState = e.Graphics.Save
				Try
					' Handled is set before the market is known, so a row with no call or put
					' market shows only background and border, with no default text.
					lbReturn = True
					e.Graphics.SetClip(e.BoundingRect, CombineMode.Intersect)
                    e.DrawCellBackground()
                    e.DrawCellBorder()
                    Dim loMarket As Market
					loMarket = Nothing
					Dim loOGR As OptionGridRow2
					loOGR = CType(e.Row(1), OptionGridRow2)
					If loOGR IsNot Nothing Then
						' The column name decides whether the call or the put market of the row is
						' shown.
						If e.Column.Name = OptionGridRow2.ColumnDataIndex.CallMarketMode.ToString Then
							loMarket = loOGR.CallMarket
						Else
							loMarket = loOGR.PutMarket
						End If
					End If
					If loMarket IsNot Nothing Then
						Dim loDepth As DALLEDEX.APIPlus.MarketDepth = loMarket.GetDepth
						Dim liSpacerWidth As Integer

						'Draw Indicator
						Dim loImage As Image = GetMarketModeImage(loDepth.Mode)
						If loImage IsNot Nothing Then
							' Centres the image vertically. For example, cell height 20 and image
							' height 16 give (20-16)/2 = 2; an image taller than the cell gives a
							' negative value, which is clamped to 0.
							Dim iTop As Integer = Math.Max(CType(Int((e.BoundingRect.Height - loImage.Height) / 2), Integer), 0)
							Dim iDefaultSize As Integer = Math.Min(e.BoundingRect.Height - 2, loImage.Height)
							' The icon is drawn as a square no larger than the image and at least
							' 2 px inside the cell. For a 20x60 cell and a 16x16 image, min(18,16)
							' = 16 and min(16, min(58,16)) = 16, so the icon is 16x16.
							Dim iSize As Integer = Math.Min(iDefaultSize, Math.Min(e.BoundingRect.Width - 2, loImage.Width))
							Dim loRect As New Rectangle(e.BoundingRect.X + 1, e.BoundingRect.Y + iTop + 1, iSize, iSize)
							e.Graphics.DrawImage(loImage, loRect)
							' The spacer uses the image's full width even when the icon is drawn
							' smaller. With no image it stays 0 and the text starts 4 px in.
							liSpacerWidth = loImage.Width
						End If

						Dim lsText As String = loDepth.Mode.ToString
						' The text box starts after the icon plus a 4 px gap. With X = 100 and a
						' 16 px image it starts at 120 and is Width - 20 wide.
						Dim loTextRect As New RectangleF(e.BoundingRect.X + liSpacerWidth + 4, e.BoundingRect.Y, e.BoundingRect.Width - (liSpacerWidth + 4), e.BoundingRect.Height)
						' The mode name is painted in the colour the depth reports for that mode,
						' not in the cell's style colour.
						Using loModeBrush As New SolidBrush(loDepth.MarketModeColor)
							e.Graphics.DrawString(lsText, e.GraphicsCache.GetFont(e.Style, pgMarkets.Font), loModeBrush, loTextRect, e.GraphicsCache.GetStringFormat(e.Style, lsText))
						End Using
					End If
				Catch ex As Exception
					lbReturn = False
					TraceException(TraceLevel.Error, ex, "", "")
				Finally
					e.Graphics.Restore(loGraphicsState)
				End Try

		End Select

		e.Handled = lbReturn
    End Sub

	''' <summary>
	''' Restyles cells per paint. Selected rows keep a darkened version of each price/volume
	''' column's own colour, so bid, offer and trade areas stay distinguishable, while other columns
	''' take the theme's selected-row colours. Net-change columns then get their fore colour from
	''' the market's last trade.
	''' </summary>
	Private Sub pgMarkets_CustomCellStyle(ByVal sender As Object, ByVal e As CustomCellStyleEventArgs) Handles pgMarkets.CustomCellStyle
		Try

			If e.Row.IsSelected Then
				Select Case e.Column.Name
					Case OptionGridRow2.ColumnDataIndex.CallBestBidPrice.ToString _
							, OptionGridRow2.ColumnDataIndex.CallBestBidVolume.ToString _
							, OptionGridRow2.ColumnDataIndex.CallBestOfferPrice.ToString _
							, OptionGridRow2.ColumnDataIndex.CallBestOfferVolume.ToString _
							, OptionGridRow2.ColumnDataIndex.CallLastTradePrice.ToString _
							, OptionGridRow2.ColumnDataIndex.CallLastTradeVolume.ToString _
							, OptionGridRow2.ColumnDataIndex.CallTotalTradedVolume.ToString _
							, OptionGridRow2.ColumnDataIndex.CallLastSettlement.ToString _
							, OptionGridRow2.ColumnDataIndex.PutBestBidPrice.ToString _
							, OptionGridRow2.ColumnDataIndex.PutBestBidVolume.ToString _
							, OptionGridRow2.ColumnDataIndex.PutBestOfferPrice.ToString _
							, OptionGridRow2.ColumnDataIndex.PutBestOfferVolume.ToString _
							, OptionGridRow2.ColumnDataIndex.PutLastTradePrice.ToString _
							, OptionGridRow2.ColumnDataIndex.PutLastTradeVolume.ToString _
							, OptionGridRow2.ColumnDataIndex.PutTotalTradedVolume.ToString _
                            , OptionGridRow2.ColumnDataIndex.PutLastSettlement.ToString

                        ' Subtracts 20 from each channel of the column colour and clamps at 0. For
                        ' example, (200,230,10) becomes (180,210,0). FromArgb with three values
                        ' gives an opaque colour.
                        e.Style.BackColor = Color.FromArgb(Math.Max(e.Column.Style.BackColor.R - 20, 0), Math.Max(e.Column.Style.BackColor.G - 20, 0), Math.Max(e.Column.Style.BackColor.B - 20, 0))

                    Case Else
						e.Style.BackColor = Theme.Instance.Styles.GridRowSelectedDisplay.BackColor
						e.Style.ForeColor = Theme.Instance.Styles.GridRowSelectedDisplay.FontColor

                End Select
			End If

			' This runs after the selection block and regardless of selection, so on a selected
			' row the net-change colour replaces the theme's selected fore colour.
			Select Case e.Column.Name
				Case OptionGridRow2.ColumnDataIndex.CallNetChange.ToString _
						, OptionGridRow2.ColumnDataIndex.CallNetChangePercent.ToString _
						, OptionGridRow2.ColumnDataIndex.PutNetChange.ToString _
						, OptionGridRow2.ColumnDataIndex.PutNetChangePercent.ToString

                    ' The market is chosen by whether the column name contains "Call" or "Put"; if
                    ' no market is found, the fore colour is left unchanged.
                    Dim mk As Market = GetMarketFromCell(e.Row, e.Column)
                    If mk IsNot Nothing Then
                        Dim mt As MarketTrade = mk.GetTrade
                        e.Style.ForeColor = mt.NetChangeColor
                    End If

            End Select
		Catch ex As Exception
			TraceException(TraceLevel.Error, ex, "", "")
		End Try
	End Sub

	''' <summary>
	''' Splits each header into two halves: a "Call" or "Put" prefix on top and the column caption
	''' below. The prefix is chosen by a case-insensitive check of the column name's start; other
	''' columns get an empty top half. Call headers are lightened and put headers darkened by 30 so
	''' the two sides read apart.
	''' </summary>
	Private Sub pgMarkets_CustomDrawColumnHeaderCell(ByVal sender As Object, ByVal e As CustomDrawHeaderCellEventArgs) Handles pgMarkets.CustomDrawColumnHeaderCell
		Dim lbReturn As Boolean
		Dim prefix As String = ""
		If e.Column.Name.ToUpper.StartsWith("CALL") Then
			prefix = "Call"
			' The style is changed before DrawCellBackground is called below.
			e.Style.BackColor = T4Chart.Util.DrawingUtil.Lighten(e.Style.BackColor, 30)
		ElseIf e.Column.Name.ToUpper.StartsWith("PUT") Then
            prefix = "Put"
			e.Style.BackColor = T4Chart.Util.DrawingUtil.Darken(e.Style.BackColor, 30)
		End If

		Dim loGraphicsState As GraphicsState
		loGraphicsState = e.Graphics.Save
		Try
			lbReturn = True

			e.Graphics.SetClip(e.BoundingRect, CombineMode.Intersect)
			e.DrawCellBackground()
			e.DrawCellBorder()
			' The sort glyph is drawn before the text, so the caption paints over it if they
			' overlap.
			e.DrawSortGylph()

            Using loSF As New StringFormat(System.Drawing.StringFormatFlags.FitBlackBox Or System.Drawing.StringFormatFlags.NoWrap Or System.Drawing.StringFormatFlags.NoClip)

                Using loText As New SolidBrush(e.Style.ForeColor)
                    loSF.Trimming = StringTrimming.None
                    loSF.LineAlignment = StringAlignment.Center
                    loSF.Alignment = StringAlignment.Center

                    ' The top half uses integer division of the height. For a 41 px header,
                    ' Int(20.5) = 20, so the prefix box is 20 tall, the caption box covers pixels
                    ' 20 to 39, and the last pixel row gets no text.
                    Dim preBounds As Rectangle = New Rectangle(e.BoundingRect.Location, New Size(e.BoundingRect.Width, CInt(Int(e.BoundingRect.Height / 2))))
                    Dim postBounds As Rectangle = New Rectangle(New Point(e.BoundingRect.X, preBounds.Bottom), preBounds.Size)

                    e.Graphics.DrawString(prefix, e.GraphicsCache.GetFont(e.Style, pgMarkets.Font), loText, preBounds, loSF)
                    e.Graphics.DrawString(e.Column.Caption, e.GraphicsCache.GetFont(e.Style, pgMarkets.Font), loText, postBounds, loSF)
                End Using
            End Using
		Catch ex As Exception
			lbReturn = False
			TraceException(TraceLevel.Error, ex, "", "")
		Finally
			e.Graphics.Restore(loGraphicsState)
		End Try

		' Always True unless drawing threw, so the grid never paints its own header text over this
		' one.
		e.Handled = lbReturn

	End Sub

	''' <summary>
	''' Picks the market behind a cell. Columns whose name contains "Call" map to the call market
	''' and those containing "Put" map to the put market; the check is case-sensitive and "Call" is
	''' tested first. StrikeValue prefers the call market and falls back to the put. Any other
	''' column, a Nothing row object or an exception gives Nothing.
	''' </summary>
	Private Function GetMarketFromCell(ByVal poRow As GridRow, ByVal poCol As GridColumn) As Market
		Dim loReturn As Market
		loReturn = Nothing
		Try
			If poRow IsNot Nothing AndAlso poCol IsNot Nothing Then
				Dim loOGR As OptionGridRow2 = CType(poRow(1), OptionGridRow2)
				If loOGR IsNot Nothing Then
					If poCol.Name.Contains("Call") Then
						loReturn = loOGR.CallMarket
					ElseIf poCol.Name.Contains("Put") Then
						loReturn = loOGR.PutMarket
					Else
						If poCol.Name = "StrikeValue" Then
							If loOGR.CallMarket IsNot Nothing Then
								loReturn = loOGR.CallMarket
							ElseIf loOGR.PutMarket IsNot Nothing Then
								loReturn = loOGR.PutMarket
							End If
						End If
                    End If
                End If
			End If
        Catch ex As Exception
            ' Errors such as a failed cast of cell 1 are logged, and Nothing is returned so
            ' callers simply skip the cell.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
		Return loReturn
	End Function

	''' <summary>
	''' Acts only when the button is released on the same row it was pressed on. A left click on a
	''' bid or offer price or volume cell prepares an order for that market. A right click shows the
	''' context menu carrying the market. A release outside any cell clears the selection unless
	''' keyboard ticketing is on.
	''' </summary>
	Private Sub pgMarkets_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pgMarkets.MouseUp

        Try
            Dim loHitInfo As HitInfo
            loHitInfo = pgMarkets.ComputeHitInfo(e.X, e.Y)

            If loHitInfo IsNot Nothing Then
                If loHitInfo.Row IsNot Nothing AndAlso loHitInfo.Column IsNot Nothing Then
                    ' The last row and column under the mouse are kept on every release with a
                    ' hit, even when no action follows.
                    moMouseRow = loHitInfo.Row
                    moMouseCol = loHitInfo.Column
                    ' Without a recorded press (for example, a press that landed outside the
                    ' rows), the release does nothing further.
                    If moMouseDownRow IsNot Nothing Then
                        If e.Button = MouseButtons.Left Then
                            If loHitInfo.Row.Equals(moMouseDownRow) Then
                                Select Case loHitInfo.Column.Name
                                    Case OptionGridRow2.ColumnDataIndex.CallBestBidPrice.ToString _
                                            , OptionGridRow2.ColumnDataIndex.CallBestBidVolume.ToString _
                                            , OptionGridRow2.ColumnDataIndex.CallBestOfferPrice.ToString _
                                            , OptionGridRow2.ColumnDataIndex.CallBestOfferVolume.ToString _
                                            , OptionGridRow2.ColumnDataIndex.PutBestBidPrice.ToString _
                                            , OptionGridRow2.ColumnDataIndex.PutBestBidVolume.ToString _
                                            , OptionGridRow2.ColumnDataIndex.PutBestOfferPrice.ToString _
                                            , OptionGridRow2.ColumnDataIndex.PutBestOfferVolume.ToString

                                        Dim mk As APIPlus.Market = GetMarketFromCell(loHitInfo.Row, loHitInfo.Column)
                                        If mk IsNot Nothing Then
                                            ' One OrderSubmit collects the order; it is handed to
                                            ' the ticket panel or the order dialog in Finally.
                                            Dim oOrders As OrderSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.OptionBoard, OrderSourceMethod.Unknown)
                                            Dim oDepth As MarketDepth = mk.GetDepth()

                                            Try
                                                Dim Side As BuySell
                                                Dim Price As Price?
                                                Price = Nothing

                                                ' Clicking the bid price buys at the best bid, and
                                                ' the bid volume sells into it. Clicking the offer
                                                ' price sells at the best offer, and the offer
                                                ' volume buys from it. Prices come from the depth
                                                ' including implied prices.
                                                Select Case loHitInfo.Column.Name
                                                    Case OptionGridRow2.ColumnDataIndex.CallBestBidPrice.ToString, OptionGridRow2.ColumnDataIndex.PutBestBidPrice.ToString
                                                        Side = BuySell.Buy
                                                        Price = oDepth.BestBidWithImplied.Price

                                                    Case OptionGridRow2.ColumnDataIndex.CallBestBidVolume.ToString, OptionGridRow2.ColumnDataIndex.PutBestBidVolume.ToString
                                                        Side = BuySell.Sell
                                                        Price = oDepth.BestBidWithImplied.Price

                                                    Case OptionGridRow2.ColumnDataIndex.CallBestOfferPrice.ToString, OptionGridRow2.ColumnDataIndex.PutBestOfferPrice.ToString
                                                        Side = BuySell.Sell
                                                        Price = oDepth.BestOfferWithImplied.Price

                                                    Case OptionGridRow2.ColumnDataIndex.CallBestOfferVolume.ToString, OptionGridRow2.ColumnDataIndex.PutBestOfferVolume.ToString
                                                        Side = BuySell.Buy
                                                        Price = oDepth.BestOfferWithImplied.Price

                                                End Select

                                                If Side <> Nothing Then
                                                    oOrders.Add(GlobalCore.Account, mk, Side, PriceType.Limit, TimeType.Normal, LeftVolume, Price, Nothing, OpenClose.Unspecified, "", Nothing, Nothing, GlobalCore.IsPrimaryUser, 0, "", 0)
                                                End If

                                            Catch ex2 As Exception
                                                Trace.WriteLine("OptionBoardGrid2::flxMarkets_MouseUp New Order Error: " & ex2.ToString, "Error")
                                            Finally
                                                ' Runs after Add whether or not Add threw. With the
                                                ' ticket panel visible, the first order fills the
                                                ' inline ticket; otherwise the full new-order dialog
                                                ' opens.
                                                If pnlTicket.Visible Then
                                                    SetupTicket(oOrders.Item(0))
                                                Else
                                                    GlobalCore.NewOrderDialog(oOrders, False)
                                                End If
                                            End Try

                                        End If

                                End Select
                            End If
                        ElseIf e.Button = MouseButtons.Right Then
                            If loHitInfo.Row.Equals(moMouseDownRow) Then
                                ' The Tag is cleared first so the menu can never carry the market
                                ' from an earlier click; the menu opens only when a market is
                                ' found.
                                mnuContext.Tag = Nothing
                                Dim mk As APIPlus.Market = GetMarketFromCell(loHitInfo.Row, loHitInfo.Column)
                                If mk IsNot Nothing Then
                                    mnuContext.Tag = mk
                                    mnuContext.Show(pgMarkets, loHitInfo.Point)
                                End If
                            End If
                        End If
                        ' The press is forgotten after any release that reaches here, whatever the
                        ' button, so a later release needs a fresh press.
                        moMouseDownRow = Nothing
                    End If
                Else
                    ' Reached when the release is not over a cell (row or column is Nothing).
                    If Not GlobalCore.Settings.OrderTicketSettings.KeyboardTicket Then
                        ClearSelection()
                    End If
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
	End Sub

	''' <summary>
	''' Records the row under any button press; a press outside the rows stores Nothing, which makes
	''' the matching MouseUp do nothing.
	''' </summary>
	Private Sub pgMarkets_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pgMarkets.MouseDown
		Dim loHitInfo As HitInfo = pgMarkets.ComputeHitInfo(e.X, e.Y)
		If loHitInfo IsNot Nothing Then
			moMouseDownRow = loHitInfo.Row
		End If

	End Sub

	''' <summary>
	''' Subscribes to the row's market updates before adding its cell values. RemoveOptionGridRow
	''' undoes the subscription, so the two must be used as a pair.
	''' </summary>
	Private Sub AddOptionGridRow(ByVal poOGR As OptionGridRow2)
		If poOGR IsNot Nothing Then
			AddHandler poOGR.MarketUpdate, AddressOf OnMarketUpdate
			pgMarkets.AddRow(poOGR.ToArray)
		End If
	End Sub

	''' <summary>
	''' Only unsubscribes and disposes the row object; it does not touch pgMarkets.
	''' </summary>
	Private Sub RemoveOptionGridRow(ByVal poOGR As OptionGridRow2)
		If poOGR IsNot Nothing Then
			RemoveHandler poOGR.MarketUpdate, AddressOf OnMarketUpdate
			poOGR.Dispose()
		End If
	End Sub

    ''' <summary>
    ''' Stores the contract and caches the underlying's outright markets, logging when there is no
    ''' underlying. Subscribing to MarketListComplete and also calling the handler when the list is
    ''' already complete means the handler runs whether the list finishes before or after Init.
    ''' </summary>
    Friend Shadows Sub Init(poContract As Contract)
		moContract = poContract
        If moContract.Underlying IsNot Nothing Then
            moContractMarketsUnderlying = moContract.Underlying.OutrightMarkets
        Else
			Trace.WriteLine(String.Format("OptionBoardGrid2::Init  No underlying contract found.  Exchange={0} Contract={1}", moContract.ExchangeID, moContract.ContractID), "Error")
		End If

		If moContract IsNot Nothing Then
			AddHandler moContract.Markets.MarketListComplete, AddressOf OnMarketListComplete
			If moContract.Markets.Complete Then
				' Called directly because a list that is already complete will not raise
				' MarketListComplete again for this subscriber.
				OnMarketListComplete(moContract.Markets)
			End If
		End If

	End Sub

	''' <summary>
	''' A non-numeric month makes TryParse store 0. The value is set before Init so it is already in
	''' place if OnMarketListComplete runs inside Init.
	''' </summary>
	Friend Shadows Sub Init(poContract As Contract, psExpiryMonth As String)
		Integer.TryParse(psExpiryMonth, miRestoreExpiry)
		Init(poContract)
	End Sub

	''' <summary>
	''' Limits the volume spinner to whole values from 0 to 99999, right-aligned.
	''' </summary>
	Private Sub OptionBoardGrid_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		With numLeftVolume
			.TextAlign = HorizontalAlignment.Right
			.Maximum = 99999
			.Minimum = 0
		End With
	End Sub

#End Region

End Class
End Namespace
