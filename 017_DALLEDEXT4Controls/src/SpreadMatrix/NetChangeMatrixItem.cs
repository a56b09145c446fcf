/*
 * Shows a market's net change, its percentage, or both in one cell, coloured by the trade's
 * net-change color. The constructor snapshots the current trade and subscribes to depth updates.
 * Each update re-reads the trade and raises Updated only when a displayed text has changed.
 * Dispose unsubscribes before the base disposal, and the style and paint hooks do nothing once
 * Market is null.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Web;
using System.Windows.Forms;

using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Util;
using DALLEDEX.T4Grid.Types.Extensions;
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
	internal sealed class NetChangeMatrixItem : MarketMatrixItem
	{
		private NetChangeType mDisplayType;
		private string mNetChgText = "";
		private string mPctNetChgText = "";
		private Color mNetChgColor = Color.Black;

		public NetChangeMatrixItem(IMatrixGridController owner, int row, int col, Market mkt, NetChangeType disp)
			: base(owner, row, col, mkt)
		{
			mDisplayType = disp;

			// If reading the trade or subscribing throws, the error is traced and the item keeps
			// empty texts and a black color.
			try
			{
				MarketTrade prices = Market.GetTrade();
				mNetChgText = prices.DisplayNetChange;
				mPctNetChgText = prices.DisplayNetChangePercent;
				mNetChgColor = prices.NetChangeColor;

				Market.MarketDepthUpdate += new Market.MarketDepthUpdateEventHandler(mMarket_MarketDepthUpdate);
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("NetChangeMatrixItem(), Error: {0}", ex);
			}
		}

		public override void Dispose()
		{
			if (Market != null)
			{
				Market.MarketDepthUpdate -= new Market.MarketDepthUpdateEventHandler(mMarket_MarketDepthUpdate);
			}

			base.Dispose();
		}

		private void mMarket_MarketDepthUpdate(Market poMarket, MarketDepth poDepth)
		{
			lock (SyncLock)
			{
				// double-check to see if we're not disposed
				//
				if (Market != null)
				{
					MarketTrade prices = Market.GetTrade();

					// The color is refreshed only together with a text change, so a change in
					// color alone is not picked up.
					if (mNetChgText != prices.DisplayNetChange || mPctNetChgText != prices.DisplayNetChangePercent)
					{
						mNetChgText = prices.DisplayNetChange;
						mPctNetChgText = prices.DisplayNetChangePercent;
						mNetChgColor = prices.NetChangeColor;

						OnUpdated();
					}
				}
			}
		}

		public override string Text
		{
			get
			{
				if (mDisplayType == NetChangeType.Both)
				{
					// Both mode needs both parts, giving for example "1.25 (0.5%)"; if either part
					// is empty the cell shows nothing.
					if (!string.IsNullOrEmpty(mNetChgText) && !string.IsNullOrEmpty(mPctNetChgText))
					{
						return string.Format("{0} ({1})", mNetChgText, mPctNetChgText);
					}
					else
					{
						return "";
					}
				}
				else if (mDisplayType == NetChangeType.NetChange)
				{
					return mNetChgText;
				}
				else if (mDisplayType == NetChangeType.PctNetChange)
				{
					return mPctNetChgText;
				}
				else
				{
					return "";
				}
			}
		}

		public override double? Value
		{
			get { return null; }
		}

		public override void OnCustomizeDisplayStyle(CustomCellStyleEventArgs e)
		{
			if (Market == null)
			{
				return;
			}

			base.OnCustomizeDisplayStyle(e);

			e.Style.TextAlignment = TextAlignment.Center | TextAlignment.Right;
			e.Style.ForeColor = mNetChgColor;
		}

		public override void OnCustomPaint(CustomDrawGridCellEventArgs e)
		{
			if (Market == null)
			{
				return;
			}

			// Buffered passes return without setting Handled, which leaves them to the grid's
			// default handling.
			if (e.IsBuffered)
			{
				return;
			}

			try
			{
				e.Graphics.PixelOffsetMode = PixelOffsetMode.HighSpeed;

				// fill rect full size of cell, we need this for highlighting
				//
				Rectangle fullRect = new Rectangle(e.BoundingRect.X, e.BoundingRect.Y,
					e.BoundingRect.Width * ColumnSpan,
					e.BoundingRect.Height * RowSpan);

				// The fill covers the whole merged area: bounds width times ColumnSpan and height
				// times RowSpan. For example, 60×20 with spans 2 and 1 gives 120×20. With an empty
				// back color nothing is filled.
				if (e.Style.BackColor != Color.Empty)
				{
					Brush b = e.GraphicsCache.GetBackgroundBrush(e.Style);
					e.Graphics.FillRectangle(b, fullRect);
				}

				Font f = e.GraphicsCache.GetFont(e.Style, Owner.Font);
				Brush foreBrush = e.GraphicsCache.GetForegroundBrush(e.Style);
				StringFormat fnt = GetDefaultStringFormat(e.GraphicsCache);
				e.Graphics.DrawString(Text, f, foreBrush, fullRect, fnt);

				PaintCellBorders(e.Graphics, e.GraphicsCache, fullRect);
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("NetChangeMatrixItem.OnCustomPaint(), Error: {0}", ex);
			}
			finally
			{
				// Set in finally, so the grid skips its own drawing even when painting failed.
				e.Handled = true;
			}
		}
	}
}
