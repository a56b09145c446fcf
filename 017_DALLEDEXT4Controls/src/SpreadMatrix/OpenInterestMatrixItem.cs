/*
 * Shows a market's open interest as text in one cell. The constructor takes the current value from
 * the settlement snapshot and subscribes to settlement events. Each event compares the new display
 * text: it marks contents changed when the text switches between empty and non-empty, and raises
 * Updated when the text differs. Dispose unsubscribes before the base disposal.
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
	internal sealed class OpenInterestMatrixItem : MarketMatrixItem
	{
		private string mOpenInterest;

		public OpenInterestMatrixItem(IMatrixGridController owner, int row, int col, Market mkt)
			: base(owner, row, col, mkt)
		{
			// On failure the error is traced and mOpenInterest stays null, so Text returns null
			// until a settlement event arrives.
			try
			{
				MarketSettlement settle = Market.GetSettlement();
				mOpenInterest = settle.DisplayOpenInterest;

				Market.MarketSettlement += new Market.MarketSettlementEventHandler(Market_MarketSettlement);
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("OpenInterestMatrixItem(), Error: {0}", ex);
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
					// XOR of the two emptiness tests, true only when one side is empty and the
					// other isn't, for example null to "1500" or the reverse.
					if (string.IsNullOrEmpty(mOpenInterest) ^ string.IsNullOrEmpty(poSettlement.DisplayOpenInterest))
					{
						OnItemContentsChanged();
					}

					if (mOpenInterest != poSettlement.DisplayOpenInterest)
					{
						mOpenInterest = poSettlement.DisplayOpenInterest;
						OnUpdated();
					}
				}
			}
		}

		public override string Text
		{
			get { return mOpenInterest; }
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
			// These overwrite whatever the item's merged style set, so open interest always uses
			// the grid theme colors.
			e.Style.BackColor = APIPlus.Theme.Instance.Styles.GridDisplay.BackColor;
			e.Style.ForeColor = APIPlus.Theme.Instance.Styles.GridDisplay.FontColor;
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
				Tracing.ErrorTrace("OpenInterestMatrixItem.OnCustomPaint(), Error: {0}", ex);
			}
			finally
			{
				// Handled is set in finally, so default drawing is skipped even after a paint
				// error.
				e.Handled = true;
			}
		}
	}
}
