/*
 * Paints one price level of working orders onto the chart's plot area and records the clickable
 * regions it draws as order handles in the paint arguments. Paint takes a PriceDetail for a side
 * and price, draws a filled circle near the plot's right edge and a horizontal price line, and can
 * add a summary box with a cancel button. When a drag moves the order to another price, the
 * original marks are drawn faded and a second circle and line are drawn at the revise price.
 * Graphics state is saved first and restored in finally, so the clip it sets never leaks to later
 * painting.
 */
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using DALLEDEX;
using DALLEDEX.T4Chart.Orders;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Orders
{
	class WorkingOrderPainter
	{
		private const float INDICATOR_SIZE = 2;
		/// <summary>
		/// Shared text layout for order summaries: no wrapping or trimming, left aligned and
		/// vertically centred in the box.
		/// </summary>
		private static readonly StringFormat DefaultFormat;

		static WorkingOrderPainter()
		{
			DefaultFormat = new StringFormat(StringFormat.GenericTypographic);
			DefaultFormat.Trimming = StringTrimming.None;
			DefaultFormat.Alignment = StringAlignment.Near;
			DefaultFormat.LineAlignment = StringAlignment.Center;
			DefaultFormat.FormatFlags |= StringFormatFlags.NoWrap;
		}

		/// <summary>
		/// Errors while painting are traced and swallowed, so one bad order level does not abort
		/// the caller's paint pass.
		/// </summary>
		public void Paint(OrderPaintArgs p, OrderDisplayOptions options, PriceDetail orderPriceDetail, double? revisePrice, OrderHandle.HandleType highlight)
		{
			var savedState = p.Graphics.Save();
			try
			{
				p.Graphics.SetClip(p.PlotRect);
				using (DisposableCollection disposables = new DisposableCollection())
				{

					// A revise price equal to the current tick price counts as no drag.
					bool hasRevisePrice = revisePrice.HasValue && revisePrice.Value != orderPriceDetail.TickPrice;

					// Buy uses the bid colour and sell the offer colour. Any other side stays
					// black. The lighter variant is the same colour at alpha 100.
					Color sc = Color.Black;
					Color sclt = Color.Black;
					if (orderPriceDetail.Side == BuySell.Buy)
					{
						sc = p.DisplayProperties.BidColor;
						sclt = Color.FromArgb(100, p.DisplayProperties.BidColor);
					}
					else if (orderPriceDetail.Side == BuySell.Sell)
					{
						sc = p.DisplayProperties.OfferColor;
						sclt = Color.FromArgb(100, p.DisplayProperties.OfferColor);
					}
					Pen linepen = !hasRevisePrice ? p.GC.GetPen(sc, 1) : p.GC.GetPen(sclt, 1);
					Brush dotbrush = !hasRevisePrice ? p.GC.GetBrush(sc) : p.GC.GetBrush(sclt);


					float fIndicatorSize = 5;
					float f = 2 * fIndicatorSize;
					float baseValue = p.ValueScale.ValuePosition(orderPriceDetail.TickPrice);
					// With the right edge at 500, ai is 485, so the handle circle spans x 480 to
					// 490.
					float ai = p.PlotRect.Right - fIndicatorSize - f;	// position for handles on right
					// Drawing is skipped unless the 10-pixel band around the price overlaps the
					// plot's vertical extent.
					if (new Range<float>(p.PlotRect.Top, p.PlotRect.Bottom).Intersects(new Range<float>(baseValue - fIndicatorSize, baseValue + fIndicatorSize)))
					{

						//
						// Draw a revise ticket handle.
						//
						RectangleF rect = new RectangleF(ai - fIndicatorSize, baseValue - fIndicatorSize, 2 * fIndicatorSize, 2 * fIndicatorSize);
						p.Graphics.FillEllipse(dotbrush, rect);
						// The circle becomes a ReviseHandle hit region.
						p.OrderHandles.Add(new OrderHandle(new RectFRegion<PriceDetail>(rect, 0, orderPriceDetail), OrderHandle.HandleType.ReviseHandle));

						// draw price tracks for current price and revise price (if needed)
						//
						using (GraphicsPath gp = new GraphicsPath())
						{
							disposables.Add(gp);
							// Both line segments stop at the circle's edges, leaving the circle
							// clear. Each segment is also registered as a Details hit region.
							if (options.DisplayOrderPriceAcrossChart)
							{
								gp.AddLine(p.PlotRect.Left, baseValue, ai - fIndicatorSize, baseValue);
								p.OrderHandles.Add(new OrderHandle(new LineFRegion<PriceDetail>(p.PlotRect.Left, baseValue, ai - fIndicatorSize, baseValue, 1, orderPriceDetail), OrderHandle.HandleType.Details));
								gp.AddLine(ai + fIndicatorSize, baseValue, p.PlotRect.Right, baseValue);
								p.OrderHandles.Add(new OrderHandle(new LineFRegion<PriceDetail>(ai + fIndicatorSize, baseValue, p.PlotRect.Right, baseValue, 1, orderPriceDetail), OrderHandle.HandleType.Details));
							}
							else
							{
								gp.AddLine(ai + fIndicatorSize, baseValue, p.PlotRect.Right, baseValue);
								p.OrderHandles.Add(new OrderHandle(new LineFRegion<PriceDetail>(ai + fIndicatorSize, baseValue, p.PlotRect.Right, baseValue, 1, orderPriceDetail), OrderHandle.HandleType.Details));
							}
							p.Graphics.DrawPath(linepen, gp);

							//
							// Draw order details, if options are turned on.
							//
							if (options.OrderDetailDisplay == OrderDisplayOptions.OrderDetailDisplayType.Always ||
								(options.OrderDetailDisplay == OrderDisplayOptions.OrderDetailDisplayType.OnMouseOver &&
								 (highlight == OrderHandle.HandleType.ReviseHandle || highlight == OrderHandle.HandleType.Details || highlight == OrderHandle.HandleType.PullHandle)))
							{
								SizeF strSizeF = p.Graphics.MeasureString(orderPriceDetail.OrderTypeSummary, p.Font);
								Size strSize = strSizeF.ToSize();
								int rightEdge = (int)(ai - fIndicatorSize);

								//
								//	prepare to draw order details.
								//
								int bubbleToEdge = 30;
								int textPad = 6;
								int vertPad = 2;
								// With trading enabled and a 14-pixel font, the cancel button is
								// 16 pixels; without trading, it adds no width.
								int cancelButtonSize = options.TradingEnabled ? System.Math.Max(12, p.Font.Height + 2) : 0;
								int cancelButtonPad = options.TradingEnabled ? 4 : 0;
								int cancelVertPad = options.TradingEnabled ? 2 : 0;
								// For a 60x14 text with a 16-pixel button, the box is 60+6+16+4 =
								// 86 wide and max(18, 20) = 20 high.
								strSize = new Size(strSize.Width + textPad + cancelButtonSize + cancelButtonPad, System.Math.Max(strSize.Height + 2 * vertPad, cancelButtonSize + 2 * cancelVertPad));
								// The box's right edge sits 36 pixels left of the circle. With
								// rightEdge 480 and width 86, its left edge is 358.
								Rectangle black = new Rectangle(rightEdge - bubbleToEdge - strSize.Width - textPad, (int)baseValue - 10, strSize.Width, strSize.Height);

								// draw a line out to the order detail box if it's not in the way of other handles
								if (!options.DisplayOrderPriceAcrossChart)
								{
									// A connector from the box to the circle is drawn only when no
									// full-width line already covers that span. Its hit region is
									// 3 pixels wide.
									p.Graphics.DrawLine(linepen, black.Left, baseValue, ai - fIndicatorSize, baseValue);
									p.OrderHandles.Add(new OrderHandle(new LineFRegion<PriceDetail>(black.Left, baseValue, ai - fIndicatorSize, baseValue, 3, orderPriceDetail), OrderHandle.HandleType.Details));
								}

								//
								// Draw a border around the order summary.
								//
								p.Graphics.FillRectangle(Brushes.White, black);
								p.Graphics.DrawRectangle(linepen, black);
								p.OrderHandles.Add(new OrderHandle(new RectFRegion<PriceDetail>(black, 0, orderPriceDetail), OrderHandle.HandleType.Details));

								//
								// Draw order details
								//
								Rectangle txtRect = new Rectangle(black.X + textPad, black.Y, black.Width, black.Height);
								p.Graphics.DrawString(orderPriceDetail.OrderTypeSummary, p.Font, dotbrush, txtRect, DefaultFormat);

								//
								//	Show a cancel button if trading is enabled.
								//
								if (options.TradingEnabled)
								{
									// The cancel hit region spans the box's full height at its
									// right end. It is shaded when it is the highlighted handle.
									Rectangle cancelz = new Rectangle(black.Right - cancelButtonSize - 4, black.Top, cancelButtonSize + 4, black.Height);
									if (highlight == OrderHandle.HandleType.PullHandle)
										p.Graphics.FillRectangle(p.GC.GetBrush(DALLEDEX.T4Grid.ButtonColors.Properties.BackColorOver), cancelz);

									Point cancelOrderButtonStart = new Point(black.Right - cancelButtonSize - 2, black.Top + 3);
									Point cancelOrderButtonEnd = Point.Add(cancelOrderButtonStart, new Size(cancelButtonSize, cancelButtonSize));
									float annulusSize = 1f / 6;
									DALLEDEX.T4Chart.Util.DrawingUtil.DrawAnnulus(p.Graphics, cancelOrderButtonStart, cancelOrderButtonEnd, annulusSize, Color.Red, Color.FromArgb(100, Color.Black));
									p.OrderHandles.Add(new OrderHandle(new RectFRegion<PriceDetail>(cancelz, 0, orderPriceDetail), OrderHandle.HandleType.PullHandle));

									// This is the inset of the cross inside the ring. For a
									// 16-pixel button it is floor(16/6*1.9) = 5.
									float cancelLineSize = (float)System.Math.Floor(cancelButtonSize * annulusSize * 1.90);
									PointF lineStart = new PointF(cancelOrderButtonStart.X + cancelLineSize, cancelOrderButtonStart.Y + cancelLineSize);
									PointF lineEnd = new PointF(cancelOrderButtonEnd.X - cancelLineSize, cancelOrderButtonEnd.Y - cancelLineSize);
									p.Graphics.DrawLine(p.GC.GetPen(Color.Black, 2), lineStart, lineEnd);
									p.Graphics.DrawLine(p.GC.GetPen(Color.Black, 2), new PointF(lineEnd.X, lineStart.Y), new PointF(lineStart.X, lineEnd.Y));
								}
							}

							//
							// change price tracks if in drag mode
							//
							if (hasRevisePrice)
							{
								// From here on, baseValue is the dragged price's position, and the
								// new circle and line are drawn there.
								baseValue = p.ValueScale.ValuePosition(revisePrice.Value);
								p.Graphics.FillEllipse(dotbrush, ai - fIndicatorSize, baseValue - fIndicatorSize, 2 * fIndicatorSize, 2 * fIndicatorSize);
								GraphicsPath gp2 = new GraphicsPath();
								// gp2 has no using block and is disposed only through the
								// disposables collection.
								disposables.Add(gp2);
								if (options.DisplayOrderPriceAcrossChart)
									gp2.AddLine(p.PlotRect.Left, baseValue, p.PlotRect.Right, baseValue);
								else
									gp2.AddLine(ai, baseValue, p.PlotRect.Right, baseValue);
								p.Graphics.DrawPath(linepen, gp2);

								// The price scale label uses the full-strength side colour, not
								// the faded one.
								p.Panel.PaintPriceScaleTrackLabel(p.Graphics, revisePrice.Value, sc, p.Font);
							}
						}
					}
				}
			}
			catch (System.Exception er)
			{
				Tracing.ErrorTrace("WorkingOrderPainter.Paint(), Render error: {0}", er);
			}
			finally
			{
				p.Graphics.Restore(savedState);
			}
		}
	}
}
