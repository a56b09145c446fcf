using System;
using System.Drawing;
using System.Windows.Forms;

using DALLEDEX.T4Grid;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Controls.MiniMarket;
using DALLEDEX.T4Controls.Util;
using DALLEDEX.T4Chart.Util;
using DisposableCollection = DALLEDEX.T4Chart.DisposableCollection;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
	// The Min/Max Bid/Offer items are different because they are not dependent on scroll locations

	#region Best Bid

	/// <summary>
	///	Represents an item representing top bid
	/// </summary>
	internal sealed class BestBidMatrixItem : MarketMatrixItem
	{
		private PriceVolume mBestBid;
		private Price? mLastTrade;
		private MarketSettlement mSettlement;

		/// <summary>
		///	Create a new MatrixItem and initializes it from the specified row and
		///	column in the specified SpreadMatrix
		/// </summary>
		public BestBidMatrixItem(IMatrixGridController owner, int row, int col, Market mkt)
			: base(owner, row, col, mkt)
		{
			// Any failure here is only traced, so the item can exist with null fields and no
			// market subscriptions; every reader below checks mBestBid for null first.
			try
			{
				MarketTrade oTrade = this.Market.GetTrade();
				MarketDepth oDepth = this.Market.GetDepth();
				MarketSettlement oSettlement = this.Market.GetSettlement();
				this.mBestBid = oDepth.DisplayBestBid;
				this.mLastTrade = oTrade.DisplayLastTradePrice;
				this.mSettlement = this.Market.GetSettlement();

				// Each subscription added here is removed in Dispose; any handler added here must
				// also be removed there, or the market keeps this item alive after it leaves the
				// grid.
				this.Market.MarketDepthUpdate += this.mMarket_MarketDepthUpdate;
				this.Market.MarketDepthTrade += this.mMarket_MarketDepthTrade;
				this.Market.MarketSettlement += this.Market_MarketSettlement;
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("BestBidMatrixItem(), Error: {0}", e);
			}
		}

		/// <summary>
		///	Clean up
		/// </summary>
		public override void Dispose()
		{
			if (this.Market != null)
			{
				this.Market.MarketDepthUpdate -= this.mMarket_MarketDepthUpdate;
				this.Market.MarketDepthTrade -= this.mMarket_MarketDepthTrade;
				this.Market.MarketSettlement -= this.Market_MarketSettlement;

				this.mBestBid = null;
				this.mLastTrade = null;
			}

			base.Dispose();
		}

		#region Market event handlers

		private void mMarket_MarketDepthTrade(Market poMarket, MarketTrade poTrade)
		{
			lock (this.SyncLock)
			{
				if (this.Market != null)
				{
					// Updates and repaints only when the last trade price actually changes, so
					// repeated trades at the same price cause no redraw.
					if (!this.mLastTrade.HasValue || !this.mLastTrade.Equals(poTrade.DisplayLastTradePrice))
					{
						this.mLastTrade = poTrade.DisplayLastTradePrice;
						this.OnUpdated();
					}
				}
			}
		}

		private void mMarket_MarketDepthUpdate(Market poMarket, MarketDepth poDepth)
		{
			lock (this.SyncLock)
			{
				if (this.Market != null)
				{
					// Fires only when the cell goes from empty to holding a bid or back again. A
					// null cached bid counts as empty, so the first non-empty depth after
					// construction also fires.
					if ((this.mBestBid == null || this.mBestBid.IsEmpty) ^ poDepth.DisplayBestBid.IsEmpty)
					{
						this.OnItemContentsChanged();
					}

					// Equals runs on the cached bid, which is why the null check must come first.
					if (this.mBestBid == null || !this.mBestBid.Equals(poDepth.DisplayBestBid))
					{
						this.mBestBid = poDepth.DisplayBestBid;
						this.OnUpdated();
					}
				}
			}
		}

		#endregion

		/// <summary>
		/// Called when the market's settlement price is updated
		/// </summary>
		/// <param name="poMarket"></param>
		/// <param name="poSettlement"></param>
		private void Market_MarketSettlement(Market poMarket, MarketSettlement poSettlement)
		{
			lock (this.SyncLock)
			{
				if (this.Market != null)
				{
					// Reads the settlement again from the market rather than using the argument,
					// so the cached value matches what GetSettlement returns.
					this.mSettlement = this.Market.GetSettlement();
					this.OnUpdated();
				}
			}
		}

		#region Painting

		/// <summary>
		///	Returns the string representation of this MatrixItem
		/// </summary>
		public override string Text
		{
			get
			{
				// An empty or missing bid shows as a blank cell whatever the display mode.
				if (this.mBestBid != null && !this.mBestBid.IsEmpty)
				{
					if (this.Owner.Settings.BidOfferDisplay == MarketDisplay.PriceAndVolume)
					{
						return String.Format("{0}@{1}", this.GetBidDisplayVolume(), this.GetBidDisplayPrice());
					}
					else
					{
						return this.GetBidDisplayPrice();
					}

				}
				else
				{
					return "";
				}
			}
		}

		/// <summary>
		///	Gets the display price of this market.
		/// </summary>
		/// <returns></returns>
		internal string GetBidDisplayPrice()
		{
			if (this.mBestBid != null && !this.mBestBid.IsEmpty)
			{
				// Net change applies to spreads or outrights only when that kind's own setting
				// asks for it. If it does and no settlement is known, the code falls through to an
				// empty string rather than showing the raw price.
				if (this.Market.StrategyType != StrategyType.Outright && this.Owner.Settings.SpreadPriceDisplayMode == PriceDisplayMode.NetChange
						|| this.Market.StrategyType == StrategyType.Outright && this.Owner.Settings.OutrightPriceDisplayMode == PriceDisplayMode.NetChange)
				{
					Price? prevSettle = this.mSettlement.DisplaySettlement;
					if (prevSettle.HasValue)
					{
						// For example, a bid of 101.25 against a settlement of 100.75 gives a net
						// of 0.50, which is displayed with its sign.
						Price net = (Price)this.mBestBid.Price - prevSettle.Value;
						return Price.ToDisplay(this.Market, net, T4APIPlusConstants.PriceDisplayOption.SIGN);
					}
				}
				else
				{
					return Price.ToDisplay(this.Market, this.mBestBid.Price);
				}

			}
			return "";
		}

		/// <summary>
		///	Gets the display volume of this market.
		/// </summary>
		/// <returns></returns>
		internal string GetBidDisplayVolume()
		{
			string impliedDisplay = "";
			// The star is added only for markets that do not support indicative orders. It goes
			// before the bracketed implied volume, so a non-indicative implied bid of 12 reads
			// "*(12)".
			impliedDisplay = this.Market.IsOrderTypeSupported(OrderType.Indicative) ? "" : "*"; // note: spread implied (*) needs to be drawn behind the volume value

			if (this.mBestBid != null && !this.mBestBid.IsEmpty)
			{
				if (this.mBestBid.Implied)
				{
					return String.Format("{0}({1})", impliedDisplay, this.mBestBid.Volume);
				}
				else
				{
					// A non-implied volume is shown as the bare number.
					int volume = this.mBestBid.Volume;
					return volume.ToString();
				}
			}

			return "";
		}

		/// <summary>
		/// Returns the underlying value for this MatrixItem
		/// </summary>
		public override double? Value
		{
			get
			{
				// Value is based on the price alone, so it stays set even when the bid is empty,
				// as long as it has a price.
				if (this.mBestBid != null && this.mBestBid.Price != null)
					return Convert.ToDouble((decimal)this.mBestBid.Price);
				else
					return null;
			}
		}

		public override void OnCustomizeDisplayStyle(CustomCellStyleEventArgs e)
		{
			if (this.Market == null)
			{
				// Don't paint this cell because it could be very large
				e.Style.BackColor = this.Owner.Grid.BackColor;
			}
			else
			{
				base.OnCustomizeDisplayStyle(e);
				e.Style.TextAlignment = TextAlignment.TopRight;
				e.Style.BackColor = DisplayProperties.Instance.BidBackgroundColor;
				e.Style.ForeColor = Color.Black;
			}
		}

		/// <summary>
		///	Renders this MatrixItem
		/// </summary>
		public override void OnCustomPaint(CustomDrawGridCellEventArgs e)
		{
			// Buffered paint passes are skipped without setting Handled.
			if (e.IsBuffered)
				return;

			// Hit regions are rebuilt on every paint so they follow the current layout; a cell
			// with no market keeps none.
			this.ClearHitRegions();
			if (this.Market == null)
			{
				return;
			}

			if (this.Owner.Settings.BidOfferDisplay == MarketDisplay.PriceAndVolume)
			{
				this.PaintPriceAndVolume(e);
			}
			else
			{
				this.PaintPriceOnly(e);
			}
		}

		private void PaintPriceAndVolume(CustomDrawGridCellEventArgs e)
		{
			try
			{
				e.Graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighSpeed;

				// The price half takes the extra pixel on odd widths: a width of 75 gives price 38
				// and volume 37, so the two halves always add up to the full cell.
				Rectangle priceSection = new Rectangle(e.BoundingRect.X, e.BoundingRect.Y, (int)Math.Ceiling((e.BoundingRect.Width / 2.0)), e.BoundingRect.Height);
				Rectangle volumeSection = new Rectangle(priceSection.Right, e.BoundingRect.Y, (int)Math.Floor((e.BoundingRect.Width / 2.0d)), e.BoundingRect.Height);

				// Add the hit regions
				this.RegisterHitRegion(new HitRegion(priceSection, MatrixHitType.BestBidPrice));
				this.RegisterHitRegion(new HitRegion(volumeSection, MatrixHitType.BestBidVolume));

				// first paint the background
				e.DrawCellBackground();

				// If this is a bid paint a background to indicate where the last price is
				if (this.Owner.Settings.HighlightSpreadMarketslastTrade && this.mLastTrade.HasValue
					&& !this.mBestBid.IsEmpty && this.mLastTrade.Value == this.mBestBid.Price)
				{
					Brush brush = e.GraphicsCache.GetBrush(Theme.Instance.Styles.TradeDisplay.AlternateBackColor);
					e.Graphics.FillRectangle(brush, priceSection);
				}

				// then paint the text of the cell
				Font oFont = e.GraphicsCache.GetFont(e.Style, this.Owner.Font);
				Brush oBrush = e.GraphicsCache.GetForegroundBrush(e.Style);

				StringFormat oFormat = this.GetDefaultStringFormat(e.GraphicsCache);
				e.Graphics.DrawString(this.GetBidDisplayPrice(), oFont, oBrush, priceSection, oFormat);
				e.Graphics.DrawString(this.GetBidDisplayVolume(), oFont, oBrush, volumeSection, oFormat);

				// Paint this item's cell border
				e.Graphics.DrawLine(Pens.DarkGray, priceSection.Right, priceSection.Top, priceSection.Right, priceSection.Bottom);
				e.Graphics.DrawLine(Pens.DarkGray, e.BoundingRect.Left, e.BoundingRect.Top, e.BoundingRect.Right, e.BoundingRect.Top); // Top line always

				this.PaintCellBorders(e.Graphics, e.GraphicsCache, e.BoundingRect);
			}
			catch (Exception oEx)
			{
				Tracing.ErrorTrace("BestBidMatrixItem.PaintPriceAndVolume(), Error: {0}", oEx);
			}
			finally
			{
				// Handled is set even after an error, so the grid never falls back to its default
				// drawing of this cell.
				e.Handled = true;
			}
		}

		private void PaintPriceOnly(CustomDrawGridCellEventArgs e)
		{
			try
			{
				e.Graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighSpeed;

				Rectangle priceSection = e.BoundingRect;

				// Add the hit regions
				this.RegisterHitRegion(new HitRegion(priceSection, MatrixHitType.BestBidPrice));

				// first paint the background
				e.DrawCellBackground();

				// If this is a bid paint a background to indicate where the last price is
				if (this.Owner.Settings.HighlightSpreadMarketslastTrade && this.mLastTrade.HasValue
					&& !this.mBestBid.IsEmpty && this.mLastTrade.Value == this.mBestBid.Price)
				{
					Brush brush = e.GraphicsCache.GetBrush(Theme.Instance.Styles.TradeDisplay.AlternateBackColor);
					e.Graphics.FillRectangle(brush, priceSection);
				}

				// then paint the text of the cell
				Font oFont = e.GraphicsCache.GetFont(e.Style, this.Owner.Font);
				Brush oBrush = e.GraphicsCache.GetForegroundBrush(e.Style);

				StringFormat oFormat = this.GetDefaultStringFormat(e.GraphicsCache);
				e.Graphics.DrawString(this.GetBidDisplayPrice(), oFont, oBrush, priceSection, oFormat);
				this.PaintCellBorders(e.Graphics, e.GraphicsCache, e.BoundingRect);
			}
			catch (Exception oEx)
			{
				Tracing.ErrorTrace("BestBidMatrixItem.PaintPriceOnly(), Error: {0}", oEx);
			}
			finally
			{
				e.Handled = true;
			}
		}

		#endregion
	}

	#endregion

	#region Best Offer

	/// <summary>
	///	Represents an item representing top offer
	/// </summary>
	internal sealed class BestOfferMatrixItem : MarketMatrixItem
	{
		private PriceVolume mBestOffer;
		private Price? mLastTrade;
		private MarketSettlement mSettlement;

		/// <summary>
		///	Create a new MatrixItem and initializes it from the specified row and
		///	column in the specified SpreadMatrix
		/// </summary>
		public BestOfferMatrixItem(IMatrixGridController owner, int row, int col, Market mkt)
			: base(owner, row, col, mkt)
		{
			try
			{
				MarketTrade oTrade = this.Market.GetTrade();
				MarketDepth oDepth = this.Market.GetDepth();
				this.mBestOffer = oDepth.DisplayBestOffer;
				this.mLastTrade = oTrade.DisplayLastTradePrice;
				this.mSettlement = this.Market.GetSettlement();

				this.Market.MarketDepthUpdate += this.mMarket_MarketDepthUpdate;
				this.Market.MarketDepthTrade += this.mMarket_MarketDepthTrade;
				this.Market.MarketSettlement += this.Market_MarketSettlement;
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("BestOfferMatrixItem(), Error: {0}", e);
			}
		}

		/// <summary>
		///	Clean up
		/// </summary>
		public override void Dispose()
		{
			if (this.Market != null)
			{
				this.Market.MarketDepthUpdate -= this.mMarket_MarketDepthUpdate;
				this.Market.MarketDepthTrade -= this.mMarket_MarketDepthTrade;
				this.Market.MarketSettlement -= this.Market_MarketSettlement;

				this.mBestOffer = null;
				this.mLastTrade = null;
			}

			base.Dispose();
		}

		#region Market event handlers

		private void mMarket_MarketDepthTrade(Market poMarket, MarketTrade poTrade)
		{
			lock (this.SyncLock)
			{
				if (this.Market != null)
				{
					if (!this.mLastTrade.HasValue || !this.mLastTrade.Equals(poTrade.DisplayLastTradePrice))
					{
						this.mLastTrade = poTrade.DisplayLastTradePrice;
						this.OnUpdated();
					}
				}
			}
		}

		private void mMarket_MarketDepthUpdate(Market poMarket, MarketDepth poDepth)
		{
			lock (this.SyncLock)
			{
				if (this.Market != null)
				{
					if ((this.mBestOffer == null || this.mBestOffer.IsEmpty) ^ poDepth.DisplayBestOffer.IsEmpty)
					{
						this.OnItemContentsChanged();
					}

					if (this.mBestOffer == null || !this.mBestOffer.Equals(poDepth.DisplayBestOffer))
					{
						this.mBestOffer = poDepth.DisplayBestOffer;
						this.OnUpdated();
					}
				}
			}
		}

		/// <summary>
		/// Called when the market's settlement price is updated
		/// </summary>
		/// <param name="poMarket"></param>
		/// <param name="poSettlement"></param>
		private void Market_MarketSettlement(Market poMarket, MarketSettlement poSettlement)
		{
			lock (this.SyncLock)
			{
				if (this.Market != null)
				{
					this.mSettlement = this.Market.GetSettlement();
					this.OnUpdated();
				}
			}
		}

		#endregion

		#region Painting

		/// <summary>
		///	Returns the string representation of this MatrixItem
		/// </summary>
		public override string Text
		{
			get
			{
				// The "OO" prefix marks a market whose depth mode differs from the grid's top
				// market mode. It is added even when the offer is empty, so the mode still shows.
				string topMarketModePrefix = "";
				MarketDepth depth = this.Market != null ? this.Market.GetDepth() : null;
				if (depth != null && depth.Mode != this.Owner.TopMarketMode) topMarketModePrefix = "OO";

				if (this.mBestOffer != null && !this.mBestOffer.IsEmpty)
				{
					if (this.Owner.Settings.BidOfferDisplay == MarketDisplay.PriceAndVolume)
					{
						return String.Format(topMarketModePrefix + "{0}@{1}", this.GetOfferDisplayVolume(), this.GetOfferDisplayPrice());
					}
					else
					{
						return topMarketModePrefix + this.GetOfferDisplayPrice();
					}

				}
				else
				{
					return topMarketModePrefix;
				}
			}
		}

		/// <summary>
		///	Gets the display price of this market.
		/// </summary>
		/// <returns></returns>
		internal string GetOfferDisplayPrice()
		{
			if (this.mBestOffer != null && !this.mBestOffer.IsEmpty)
			{
				if (this.Market.StrategyType != StrategyType.Outright && this.Owner.Settings.SpreadPriceDisplayMode == PriceDisplayMode.NetChange
					|| this.Market.StrategyType == StrategyType.Outright && this.Owner.Settings.OutrightPriceDisplayMode == PriceDisplayMode.NetChange)
				{
					Price? prevSettle = this.mSettlement.DisplaySettlement;
					// This checks the same thing twice. It works the same as a single HasValue
					// check, as in the bid's version.
					if (prevSettle.HasValue && prevSettle.HasValue)
					{
						Price net = (Price)this.mBestOffer.Price - prevSettle.Value;
						return Price.ToDisplay(this.Market, net, T4APIPlusConstants.PriceDisplayOption.SIGN);
					}
				}
				else
				{
					return Price.ToDisplay(this.Market, this.mBestOffer.Price);
				}
			}

			return "";
		}

		/// <summary>
		///	Gets the display volume of this market.
		/// </summary>
		/// <returns></returns>
		internal string GetOfferDisplayVolume()
		{
			string impliedDisplay = "";
			impliedDisplay = this.Market.IsOrderTypeSupported(OrderType.Indicative) ? "" : "*"; // Note: spread implied (*) needs to be drawn behind the volume value

			if (this.mBestOffer != null && !this.mBestOffer.IsEmpty)
			{
				if (this.mBestOffer.Implied)
				{
					return String.Format("{0}({1})", impliedDisplay, this.mBestOffer.Volume);
				}
				else
				{
					int volume = this.mBestOffer.Volume;
					return volume.ToString();
				}
			}

			return "";
		}

		/// <summary>
		/// Returns the underlying value for this MatrixItem
		/// </summary>
		public override double? Value
		{
			get
			{
				if (this.mBestOffer != null && this.mBestOffer.Price != null)
					return Convert.ToDouble((decimal)this.mBestOffer.Price);
				else
					return null;
			}
		}

		public override void OnCustomizeDisplayStyle(CustomCellStyleEventArgs e)
		{
			if (this.Market == null)
			{
				// don't paint this cell because it could be very large
				e.Style.BackColor = this.Owner.Grid.BackColor;
			}
			else
			{
				base.OnCustomizeDisplayStyle(e);
				e.Style.TextAlignment = TextAlignment.TopRight;
				e.Style.BackColor = DisplayProperties.Instance.OfferBackgroundColor;
				e.Style.ForeColor = Color.Black;
			}
		}

		/// <summary>
		///	Renders this MatrixItem
		/// </summary>
		public override void OnCustomPaint(CustomDrawGridCellEventArgs e)
		{
			if (e.IsBuffered)
				return;

			this.ClearHitRegions();
			if (this.Market == null)
			{
				return;
			}

			if (this.Owner.Settings.BidOfferDisplay == MarketDisplay.PriceAndVolume)
			{
				this.PaintPriceAndVolume(e);
			}
			else
			{
				this.PaintPriceOnly(e);
			}
		}

		private void PaintPriceAndVolume(CustomDrawGridCellEventArgs e)
		{
			try
			{
				e.Graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighSpeed;

				Rectangle priceSection = new Rectangle(e.BoundingRect.X, e.BoundingRect.Y, (int)Math.Ceiling((e.BoundingRect.Width / 2.0)), e.BoundingRect.Height);
				Rectangle volumeSection = new Rectangle(priceSection.Right, e.BoundingRect.Y, (int)Math.Floor((e.BoundingRect.Width / 2.0d)), e.BoundingRect.Height);

				// Add the hit regions
				this.RegisterHitRegion(new HitRegion(priceSection, MatrixHitType.BestOfferPrice));
				this.RegisterHitRegion(new HitRegion(volumeSection, MatrixHitType.BestOfferVolume));

				// first paint the background
				e.DrawCellBackground();

				// If this is an offer paint a background to indicate where the last price is
				if (this.Owner.Settings.HighlightSpreadMarketslastTrade && this.mLastTrade.HasValue
					&& !this.mBestOffer.IsEmpty && this.mLastTrade.Value == this.mBestOffer.Price)
				{
					Brush brush = e.GraphicsCache.GetBrush(Theme.Instance.Styles.TradeDisplay.AlternateBackColor);
					e.Graphics.FillRectangle(brush, priceSection);
				}

				// then paint the text of the cell
				Font oFont = e.GraphicsCache.GetFont(e.Style, this.Owner.Font);

				StringFormat oFormat = this.GetDefaultStringFormat(e.GraphicsCache);
				Brush oBrush = e.GraphicsCache.GetForegroundBrush(e.Style);

				e.Graphics.DrawString(this.GetOfferDisplayPrice(), oFont, oBrush, priceSection, oFormat);
				e.Graphics.DrawString(this.GetOfferDisplayVolume(), oFont, oBrush, volumeSection, oFormat);

				// Paint this item's cell border
				e.Graphics.DrawLine(Pens.DarkGray, priceSection.Right, priceSection.Top, priceSection.Right, priceSection.Bottom);
				e.Graphics.DrawLine(Pens.DarkGray, e.BoundingRect.Left, e.BoundingRect.Top, e.BoundingRect.Right, e.BoundingRect.Top); // Top line always

				// Draw the market mode indicator where applicable
				MarketDepth depth = this.Market.GetDepth();
				if (depth.Mode != this.Owner.TopMarketMode)
				{
					// The marker square is a third of the font height plus one; a 15-pixel font
					// gives a 6-pixel square, placed 2 pixels in from the top-left of the price
					// area.
					int size = (this.Owner.Font.Height / 3) + 1;
					Rectangle priceArea = new Rectangle(priceSection.Left + 2, priceSection.Top + 2, size, size);
					DrawingUtil.DrawMarketModeIndicator(e.Graphics, priceArea, depth.MarketModeColor, Theme.Instance.IsClassicTheme());
				}

				this.PaintCellBorders(e.Graphics, e.GraphicsCache, e.BoundingRect);
			}
			catch (Exception oEx)
			{
				Tracing.ErrorTrace("BestOfferMatrixItem.PaintPriceAndVolume(), Error: {0}", oEx);
			}
			finally
			{
				e.Handled = true;
			}
		}

		private void PaintPriceOnly(CustomDrawGridCellEventArgs e)
		{
			try
			{
				// The highlight brush made here is new, not taken from the graphics cache, so it
				// is added to resources to be disposed when the block ends.
				using (DisposableCollection resources = new DisposableCollection())
				{
					e.Graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighSpeed;

					Rectangle priceSection = e.BoundingRect;

					// Add the hit region
					this.RegisterHitRegion(new HitRegion(priceSection, MatrixHitType.BestOfferPrice));

					// first paint the background.
					e.DrawCellBackground();

					// If this is an offer paint a background to indicate where the last price is
					if (this.Owner.Settings.HighlightSpreadMarketslastTrade && this.mLastTrade.HasValue
						&& !this.mBestOffer.IsEmpty && this.mLastTrade.Value == this.mBestOffer.Price)
					{
						Brush brush = new SolidBrush(Theme.Instance.Styles.TradeDisplay.AlternateBackColor);
						resources.Add(brush);
						e.Graphics.FillRectangle(brush, priceSection);
					}

					// then paint the text of the cell
					Font oFont = e.GraphicsCache.GetFont(e.Style, this.Owner.Font);
					Brush oBrush = e.GraphicsCache.GetForegroundBrush(e.Style);

					StringFormat oFormat = this.GetDefaultStringFormat(e.GraphicsCache);
					e.Graphics.DrawString(this.GetOfferDisplayPrice(), oFont, oBrush, priceSection, oFormat);

					// Draw the market mode indicator where applicable
					MarketDepth depth = this.Market.GetDepth();
					if (depth.Mode != this.Owner.TopMarketMode)
					{
						int size = (this.Owner.Font.Height / 3) + 1;
						Rectangle priceArea = new Rectangle(priceSection.Left + 2, priceSection.Top + 2, size, size);
						DrawingUtil.DrawMarketModeIndicator(e.Graphics, priceArea, depth.MarketModeColor, Theme.Instance.IsClassicTheme());
					}

					this.PaintCellBorders(e.Graphics, e.GraphicsCache, e.BoundingRect);
				}
			}
			catch (Exception oEx)
			{
				Tracing.ErrorTrace("BestOfferMatrixItem.PaintPriceOnly(), Error: {0}", oEx);
			}
			finally
			{
				e.Handled = true;
			}
		}

		#endregion
	}

	#endregion
}
