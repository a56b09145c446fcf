/*
 * A market cell that shows the market's total traded volume. The constructor seeds the count from
 * Market.GetTrade() and subscribes to depth-update and trade events. Each handler takes SyncLock,
 * compares the new total with the stored one and raises OnUpdated only when it changed. Dispose
 * unsubscribes both handlers before calling the base Dispose, and Text and Value both come from
 * the stored integer.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

using DALLEDEX.T4Chart.Util;

using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.APIPlus;
using System.Windows.Forms.VisualStyles;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
	internal sealed class TotalTradedVolumeMatrixItem: MarketMatrixItem
	{

		private int mTotalTradedVolume;

		public TotalTradedVolumeMatrixItem(IMatrixGridController owner, int row, int col, Market mkt):base(owner, row, col, mkt)
		{
			// If GetTrade throws, the error is traced, the count stays 0 and neither event handler
			// is attached.
			try
			{
				MarketTrade trade = Market.GetTrade();

				mTotalTradedVolume = trade.TotalTradedVolume;

				Market.MarketDepthUpdate += new Market.MarketDepthUpdateEventHandler(mMarket_MarketDepthUpdate);
				Market.MarketDepthTrade +=new Market.MarketDepthTradeEventHandler(mMarket_MarketDepthTrade);
			}
			catch (Exception e)
			{
				 Tracing.ErrorTrace("TotalTradedVolumeMatrixItem(), Error: {0}", e);
			}
		}

		public override void Dispose()
		{
			if (Market != null)
			{
				// A new delegate for the same target and method compares equal, so this removes
				// the handler added in the constructor.
				Market.MarketDepthUpdate -= new Market.MarketDepthUpdateEventHandler(mMarket_MarketDepthUpdate);
				Market.MarketDepthTrade -=new Market.MarketDepthTradeEventHandler(mMarket_MarketDepthTrade);
			}
			base.Dispose ();
		}

		void mMarket_MarketDepthTrade(Market poMarket, MarketTrade poTrade)
		{
			lock (SyncLock)
			{
				if (Market != null)
				{
					if (mTotalTradedVolume != poTrade.TotalTradedVolume)
					{
						mTotalTradedVolume = poTrade.TotalTradedVolume;
						OnUpdated();
					}
				}
			}
		}

		void mMarket_MarketDepthUpdate(Market poMarket, MarketDepth poDepth)
		{
			lock (SyncLock)
			{
				if (Market != null)
				{
					// A depth update does not carry the trade, so the total is read again from the
					// market on each update.
					MarketTrade trade = poMarket.GetTrade();

					if (mTotalTradedVolume != trade.TotalTradedVolume)
					{
						mTotalTradedVolume = trade.TotalTradedVolume;
						OnUpdated();
					}
				}
			}
		}

		public override string Text
		{
			get
			{
				return (mTotalTradedVolume.ToString());
			}
		}

		public override Double? Value
		{
			get
			{
				return ((double)mTotalTradedVolume);
			}
		}
		public override void OnCustomizeDisplayStyle(CustomCellStyleEventArgs e)
		{
			// Without a market, neither the base styling nor the trade theme colors are applied.
			if (Market==null)
				return;

			base.OnCustomizeDisplayStyle (e);

            e.Style.TextAlignment = TextAlignment.CenteredBoth;
			e.Style.BackColor = Theme.Instance.Styles.TradeDisplay.BackColor;
			e.Style.ForeColor = Theme.Instance.Styles.TradeDisplay.FontColor;
		}

		public override void OnCustomPaint(CustomDrawGridCellEventArgs e)
		{
			// Returns before Handled is set when there is no market or the pass is buffered.
			if (Market==null)
				return;

			if (e.IsBuffered)
				return;
			try 
			{
				e.Graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighSpeed;

				// Stretches the cell by its spans: a 50x20 cell with ColumnSpan 2 and RowSpan 1
				// paints over 100x20.
				Rectangle r = new Rectangle(e.BoundingRect.X, e.BoundingRect.Y, e.BoundingRect.Width * ColumnSpan, e.BoundingRect.Height*RowSpan);

				if (e.Style.BackColor != Color.Empty)
				{
					Brush bk_brush = e.GraphicsCache.GetBackgroundBrush(e.Style);
					e.Graphics.FillRectangle(bk_brush, r);
				}

				Font font = e.GraphicsCache.GetFont(e.Style, Owner.Font);
				Brush text_brush = e.GraphicsCache.GetForegroundBrush (e.Style);;
				StringFormat format = GetDefaultStringFormat(e.GraphicsCache);
				e.Graphics.DrawString(Text, font, text_brush, r, format);

				PaintCellBorders(e.Graphics, e.GraphicsCache, r);
			}
			catch (Exception err)
			{
				Tracing.ErrorTrace("TotalTradedVolumeMatrixItem.PaintPriceOnly(), Error: {0}", err);
			}
			finally 
			{
				e.Handled = true;
			}
		}
	}
}
