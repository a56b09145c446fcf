/*
 * Records the screen rectangles last laid out for the control, so that mouse points can be mapped
 * back to regions: the header caption, the price scale and its toggle button, the market display,
 * and one MarketHitCache per column slot. Each IsIn method treats an empty rectangle as not hit,
 * so an unset region never matches. Column slots are filled by position and can hold nulls, which
 * the lookups skip.
 */
using System.Drawing;

namespace DALLEDEX.T4Controls.MiniMarket
{
	internal class HitCache
	{
		public HitCache()
		{
		}

		private Rectangle mMarketHeaderCaptionRect = Rectangle.Empty;
		private Rectangle mPriceScaleRect = Rectangle.Empty;
		private RectangleF mPriceScaleToggleButtonRect = Rectangle.Empty;
		private Rectangle mMarketDisplayRect = Rectangle.Empty;
		/// <summary>
		/// Indexed by column position; it starts with 8 slots and grows when a higher position is
		/// added.
		/// </summary>
		private MarketHitCache[] mMarketHitCaches = new MarketHitCache[8];

		/// <summary>
		/// Resets the price scale and market display rectangles and replaces the column array with
		/// an empty one of the same length.
		/// </summary>
		public void Clear()
		{
			mPriceScaleRect = Rectangle.Empty;
			mMarketDisplayRect = Rectangle.Empty;
			mMarketHitCaches = new MarketHitCache[mMarketHitCaches.Length];
		}

		public Rectangle MarketHeaderCaption
		{
			get {return (mMarketHeaderCaptionRect);}
			set{mMarketHeaderCaptionRect = value;}
		}
		public Rectangle PriceScaleRect
		{
			get {return (mPriceScaleRect);}
			set {mPriceScaleRect = value;}
		}

		public RectangleF PriceScaleToggleButton
		{
			get {return (mPriceScaleToggleButtonRect);}
			set{mPriceScaleToggleButtonRect = value;}
		}

		public Rectangle MarketDisplayRect
		{
			get {return (mMarketDisplayRect);}
			set {mMarketDisplayRect = value;}
		}

		/// <summary>
		/// Example: with 8 slots, pos 10 grows the array to 16, copies slots 0 to 7 and then stores
		/// the entry at 10. A pos below 0 or above 127 is traced and ignored.
		/// </summary>
		public void AddColumn(int pos, MarketHitCache mktcache)
		{
			if (pos<0 || pos>127)
				Tracing.ErrorTrace("HitCache.AddColumn(), Position {0}, is outside rational bounds.", pos);
			else
			{
				if (pos>=mMarketHitCaches.Length)
				{
					MarketHitCache[] tmp = mMarketHitCaches;
					mMarketHitCaches = new MarketHitCache[mMarketHitCaches.Length*2];
					// copy all the values from before.
					for(int i=0; i<tmp.Length; i++)
					{
						mMarketHitCaches[i] = tmp[i];
					}
				}
				mMarketHitCaches[pos] = mktcache;
			}
		}

		public void RemoveColumn(int pos)
		{
			if (pos<0 || pos>=mMarketHitCaches.Length)
				return;

			mMarketHitCaches[pos] = null;
		}

		public bool IsInMarketHeaderCaption(Point pt)
		{
			if (!mMarketHeaderCaptionRect.IsEmpty)
				return (mMarketHeaderCaptionRect.Contains(pt));
			return (false);
		}

		public bool IsInPriceHeader(Point pt)
		{
			if (!mPriceScaleRect.IsEmpty)
				return (mPriceScaleRect.Contains(pt));
			return (false);
		}

		public bool IsInPriceScaleToggleButton(Point pt)
		{
			if (!mPriceScaleToggleButtonRect.IsEmpty)
				return (mPriceScaleToggleButtonRect.Contains(pt));
			return (false);
		}
		/// <summary>
		/// Scans slots in index order and returns the first column containing the point, or null
		/// when none does.
		/// </summary>
		public MarketHitCache GetMarketHit(Point pt)
		{
			for(int i=0; i<mMarketHitCaches.Length; i++)
			{
				if (mMarketHitCaches[i] != null)
				{
					if (mMarketHitCaches[i].ContainsPoint(pt))
						return (mMarketHitCaches[i]);
				}
			}

			return (null);
		}

		/// <summary>
		/// Returns true when pt.X is within 2 pixels of a column's right edge, or of its left edge
		/// for columns after slot 0. For example, X=100 gives the range 98..102, which includes a
		/// right edge at 101.
		/// </summary>
		public bool SizingMarket(Point pt)
		{
			int left_pt = pt.X - 2;
			int right_pt = pt.X + 2;
			for(int i=0; i<mMarketHitCaches.Length; i++)
			{
				if (mMarketHitCaches[i] != null)
				{
					MarketHitCache check = mMarketHitCaches[i];
	
					if ((left_pt <= check.MarketRect.Right   && right_pt >= check.MarketRect.Right) ||
						(i > 0 && left_pt <= check.MarketRect.Left && right_pt >= check.MarketRect.Left))
						return (true);
				}
			}
			return (false);
		}
	}
}
