/*
 * Shows a market's settlement price in one cell using the settlement theme colors. The constructor
 * reads the current settlement and subscribes to settlement events. Each event marks contents
 * changed when a price appears or disappears. When the held price is missing or differs, the event
 * stores the new price and raises Updated. Text formats the price for the market and Value
 * converts it to a double, and both are empty when there is no price.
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
	internal sealed class SettlementPriceMatrixItem : MarketMatrixItem
	{
		private Price? mSettlementPrice;

		public SettlementPriceMatrixItem(IMatrixGridController owner, int row, int col, Market mkt)
			: base(owner, row, col, mkt)
		{
			// If this throws, the price stays null and the cell shows nothing until an event
			// supplies one.
			try
			{
				MarketSettlement settle = Market.GetSettlement();
				mSettlementPrice = settle.DisplaySettlement;

				Market.MarketSettlement += new Market.MarketSettlementEventHandler(Market_MarketSettlement);
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("SettlementPriceMatrixItem(), Error: {0}", ex);
			}
		}

		public override void Dispose()
		{
			if (Market != null)
			{
				Market.MarketSettlement -= new Market.MarketSettlementEventHandler(Market_MarketSettlement);
			}

			base.Dispose();
		}

		private void Market_MarketSettlement(Market poMarket, MarketSettlement poSettlement)
		{
			lock (SyncLock)
			{
				// double-check to see if we're not disposed
				//
				if (Market != null)
				{
					// True when exactly one of the held and incoming prices is missing, meaning a
					// price has appeared or gone away.
					if ((!mSettlementPrice.HasValue || !mSettlementPrice.HasValue) ^ !poSettlement.DisplaySettlement.HasValue)
					{
						OnItemContentsChanged();
					}

					// With no held price every event is taken, even one that also carries none, so
					// Updated can fire on each event while the price is absent.
					if (!mSettlementPrice.HasValue || !mSettlementPrice.Equals(poSettlement.DisplaySettlement))
					{
						mSettlementPrice = poSettlement.DisplaySettlement;
						OnUpdated();
					}
				}
			}
		}

		public override string Text
		{
			get
			{
				if (mSettlementPrice.HasValue && mSettlementPrice.HasValue)
				{
					return Price.ToDisplay(Market, mSettlementPrice);
				}
				else
				{
					return "";
				}
			}
		}

		public override double? Value
		{
			get
			{
				if (mSettlementPrice.HasValue && mSettlementPrice.HasValue)
				{
					// The price is cast to decimal and then converted to double for numeric use.
					return Convert.ToDouble((decimal)mSettlementPrice.Value);
				}
				else
				{
					return null;
				}
			}
		}

		public override void OnCustomizeDisplayStyle(CustomCellStyleEventArgs e)
		{
			if (Market == null)
			{
				return;
			}

			base.OnCustomizeDisplayStyle(e);

			e.Style.TextAlignment = TextAlignment.Center | TextAlignment.Right;
			// These overwrite the grid background set by the base, giving settlement cells their
			// own theme colors.
			e.Style.BackColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.BackColor;
			e.Style.ForeColor = APIPlus.Theme.Instance.Styles.SettlementDisplay.FontColor;
		}

		public override void OnCustomPaint(CustomDrawGridCellEventArgs e)
		{
			if (Market == null)
			{
				return;
			}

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
				Tracing.ErrorTrace("SettlementPriceMatrixItem.OnCustomPaint(), Error: {0}", ex);
			}
			finally
			{
				e.Handled = true;
			}
		}
	}
}
