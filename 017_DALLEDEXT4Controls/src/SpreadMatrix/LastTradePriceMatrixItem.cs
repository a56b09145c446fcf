/*
 * Shows a market's last trade price, and optionally its total traded volume, in one spread-matrix
 * cell. The constructor seeds a cached price and volume from the market's current trade and
 * subscribes to depth-update and trade events. Both handlers compare fresh trade data with the
 * cache under SyncLock: they raise OnItemContentsChanged when the price moves between present and
 * absent, and OnUpdated when price or volume differs. Text, Value and painting read only the
 * cache, and the owner's LastTradeDisplay setting chooses between a split price/volume cell and a
 * price-only cell. Dispose detaches both handlers before the base clears the market.
 */
using System;
using System.Drawing;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
    /// <summary>
    /// Last trade price matrix item.
    /// </summary>
    internal sealed class LastTradePriceMatrixItem : MarketMatrixItem
    {
        /// <summary>
        /// Null when no last trade is known; Text is then empty and Value is null.
        /// </summary>
        Price? mLastTrade;
        /// <summary>
        /// Cached so that a change in volume alone still raises OnUpdated, even when the price is
        /// unchanged.
        /// </summary>
        Int32 mTotalTradedVolume;

        /// <summary>
        /// LastTradePriceMatrixItem object initializer.
        /// </summary>
        /// <param name="owner"></param>
        /// <param name="row"></param>
        /// <param name="col"></param>
        /// <param name="mkt"></param>
        public LastTradePriceMatrixItem(IMatrixGridController owner, Int32 row, Int32 col, Market mkt)
            : base(owner, row, col, mkt)
        {
            // A failure here is only traced; if GetTrade throws, the cache keeps its defaults and
            // neither handler is attached, so the item never updates.
            try
            {
                // Seeding from the current trade gives the cell content before the first market
                // event arrives.
                var marketTrade = Market.GetTrade();
                mLastTrade = marketTrade.DisplayLastTradePrice;
                mTotalTradedVolume = marketTrade.TotalTradedVolume;

                Market.MarketDepthUpdate += new Market.MarketDepthUpdateEventHandler(mMarket_MarketDepthUpdate);
                Market.MarketDepthTrade += new Market.MarketDepthTradeEventHandler(mMarket_MarketDepthTrade);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("LastTradePriceMatrixItem(), Error: {0}", ex);
            }
        }
        /// <summary>
        /// Dispose.
        /// </summary>
        public override void Dispose()
        {
            // Market is null after base.Dispose, so a second Dispose skips this block; removal
            // works because a new delegate for the same method and target compares equal to the
            // one added.
            if (Market != null)
            {
                Market.MarketDepthUpdate -= new Market.MarketDepthUpdateEventHandler(mMarket_MarketDepthUpdate);
                Market.MarketDepthTrade -= new Market.MarketDepthTradeEventHandler(mMarket_MarketDepthTrade);
            }
            // Runs after the unsubscribe because it clears Market, which the removal lines above
            // need.
            base.Dispose();
        }

        #region Market event handler.
        /// <summary>
        /// Uses the trade carried by the event, unlike the depth handler, which reads the trade
        /// from the market itself.
        /// </summary>
        private void mMarket_MarketDepthTrade(Market poMarket, MarketTrade poTrade)
        {
            lock (SyncLock)
            {
                // After Dispose the base has cleared Market, so a late event changes nothing.
                if (Market == null)
                    return;

                // A price appearing or disappearing is signalled apart from a value change,
                // because it decides whether the cell has content at all; e.g. cache null and new
                // price 101.5 raises this and then OnUpdated.
                if (((!mLastTrade.HasValue && poTrade.DisplayLastTradePrice.HasValue) ||
                    (mLastTrade.HasValue && !poTrade.DisplayLastTradePrice.HasValue)))
                {
                    OnItemContentsChanged();
                }

                // The first clause holds whenever the cache is null, so a null cache counts as
                // changed even when the new price is also null; with cache 101.5 and new 101.5,
                // only a volume difference gets through.
                if (!(mLastTrade.HasValue && mLastTrade.Equals(poTrade.DisplayLastTradePrice))
                    || !mTotalTradedVolume.Equals(poTrade.TotalTradedVolume))
                {
                    mLastTrade = poTrade.DisplayLastTradePrice;
                    mTotalTradedVolume = poTrade.TotalTradedVolume;

                    OnUpdated();
                }
            }
        }
        /// <summary>
        /// Ignores the depth argument and pulls the current trade from the market, then applies the
        /// same presence and change checks as the trade handler.
        /// </summary>
        private void mMarket_MarketDepthUpdate(Market poMarket, MarketDepth poDepth)
        {
            lock (SyncLock)
            {
                if (Market == null)
                    return;

                var mkt = poMarket.GetTrade();

                if (((!mLastTrade.HasValue && mkt.DisplayLastTradePrice.HasValue) ||
                    (mLastTrade.HasValue && !mkt.DisplayLastTradePrice.HasValue)))
                {
                    OnItemContentsChanged();
                }

                if (!(mLastTrade.HasValue && mLastTrade.Equals(mkt.DisplayLastTradePrice))
                    || !mTotalTradedVolume.Equals(mkt.TotalTradedVolume))
                {
                    mLastTrade = mkt.DisplayLastTradePrice;
                    mTotalTradedVolume = mkt.TotalTradedVolume;
                    OnUpdated();
                }
            }
        }
        #endregion

        #region Data and appearance.
        /// <summary>
        /// Display text.
        /// </summary>
        public override String Text
        {
            // Empty when no price is cached; otherwise Price.ToDisplay formats the price for this
            // market.
            get
            {
                if (mLastTrade.HasValue && mLastTrade.HasValue)
                {
                    return Price.ToDisplay(Market, mLastTrade);
                }
                return String.Empty;
            }
        }
        /// <summary>
        /// Value (ie: sort key).
        /// </summary>
        public override Double? Value
        {
            // The sort key is the cached price converted through Decimal to Double, e.g. 101.25
            // sorts as 101.25; a missing price gives null.
            get
            {
                if (mLastTrade.HasValue && mLastTrade.HasValue)
                {
                    return Convert.ToDouble((Decimal)mLastTrade.Value);
                }
                return null;
            }
        }
        /// <summary>
        /// Customize display style.
        /// </summary>
        /// <param name="e"></param>
        public override void OnCustomizeDisplayStyle(CustomCellStyleEventArgs e)
        {
            // Once disposed, neither the base styling nor the trade colours are applied.
            if (Market == null)
                return;

            // Base styling runs first, so the alignment and colours set below override it, while a
            // bold font set by the base for a highlighted market is kept.
            base.OnCustomizeDisplayStyle(e);

            e.Style.TextAlignment = TextAlignment.MiddleCenter;
            e.Style.BackColor = Theme.Instance.Styles.TradeDisplay.BackColor;
            e.Style.ForeColor = Theme.Instance.Styles.TradeDisplay.FontColor;
        }
        #endregion

        #region Custom paint
        /// <summary>
        /// Perform custom paint into the grid cell.
        /// </summary>
        /// <param name="e"></param>
        public override void OnCustomPaint(CustomDrawGridCellEventArgs e)
        {
            if (Market == null)
                return;

            // Buffered paints return before anything is drawn, and Handled is left unset.
            if (e.IsBuffered)
                return;

            if (Owner.Settings.LastTradeDisplay == MarketDisplay.PriceAndVolume)
                PaintPriceAndVolume(e);
            else
                PaintPriceOnly(e);
        }

        private void PaintPriceAndVolume(CustomDrawGridCellEventArgs e)
        {
            try
            {
                e.Graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighSpeed;

                // The background covers every merged column and row; e.g. a 60x18 cell with
                // ColumnSpan 2 and RowSpan 1 fills 120x18.
                Rectangle cellDims = new Rectangle(e.BoundingRect.X, e.BoundingRect.Y,
                    e.BoundingRect.Width * ColumnSpan, e.BoundingRect.Height * RowSpan);

                // The two halves split only the first cell's width, and Ceiling gives the odd
                // pixel to the price; e.g. width 61 yields a price half of 31 and a volume half of
                // 30 starting at X+31.
                Rectangle priceRect = new Rectangle(e.BoundingRect.X, e.BoundingRect.Y,
                    (Int32)Math.Ceiling(e.BoundingRect.Width / 2.0), e.BoundingRect.Height);

                Rectangle volumeRect = new Rectangle(priceRect.Right, e.BoundingRect.Y,
                    (Int32)Math.Floor(e.BoundingRect.Width / 2.0), e.BoundingRect.Height);

                // The hit regions are registered again on each paint, so their rectangles follow
                // the current cell size.
                RegisterHitRegion(new HitRegion(priceRect, MatrixHitType.BestBidPrice));
                RegisterHitRegion(new HitRegion(volumeRect, MatrixHitType.BestBidVolume));

                // The background is filled only when the style carries a colour.
                if (e.Style.BackColor != Color.Empty)
                {
                    var backBrush = e.GraphicsCache.GetBackgroundBrush(e.Style);
                    e.Graphics.FillRectangle(backBrush, cellDims);
                }

                var textFont = e.GraphicsCache.GetFont(e.Style, Owner.Font);
                var foreBrush = e.GraphicsCache.GetForegroundBrush(e.Style);
                var strFormat = GetDefaultStringFormat(e.GraphicsCache);

                e.Graphics.DrawString(LastTradePriceDisplay, textFont, foreBrush, priceRect, strFormat);
                e.Graphics.DrawString(LastTradeVolumeDisplay, textFont, foreBrush, volumeRect, strFormat);
                // A dark grey divider runs between the halves, and a second line runs across the
                // top edge of the first cell.
                e.Graphics.DrawLine(Pens.DarkGray, priceRect.Right, priceRect.Top, priceRect.Right, priceRect.Bottom);
                e.Graphics.DrawLine(Pens.DarkGray, e.BoundingRect.Left, e.BoundingRect.Top, e.BoundingRect.Right, e.BoundingRect.Top);

                PaintCellBorders(e.Graphics, e.GraphicsCache, e.BoundingRect);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("LastTradePriceMatrixItem.PaintPriceAndVolume(), Error: {0}", ex);
            }
            finally
            {
                // Set in finally, so the cell is marked handled even when drawing throws and the
                // error is only traced.
                e.Handled = true;
            }
        }
        private void PaintPriceOnly(CustomDrawGridCellEventArgs e)
        {
            try
            {
                e.Graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighSpeed;

                Rectangle cellDims = new Rectangle(e.BoundingRect.X, e.BoundingRect.Y,
                    e.BoundingRect.Width * ColumnSpan, e.BoundingRect.Height * RowSpan);

                if (e.Style.BackColor != Color.Empty)
                {
                    var backBrush = e.GraphicsCache.GetBackgroundBrush(e.Style);
                    e.Graphics.FillRectangle(backBrush, cellDims);
                }

                var textFont = e.GraphicsCache.GetFont(e.Style, Owner.Font);
                var foreBrush = e.GraphicsCache.GetForegroundBrush(e.Style);
                var strFormat = GetDefaultStringFormat(e.GraphicsCache);

                // In price-only mode the text is laid out across the whole spanned area instead of
                // one half.
                e.Graphics.DrawString(LastTradePriceDisplay, textFont, foreBrush, cellDims, strFormat);

                // Borders follow the spanned rectangle here, while the split layout passes only
                // the first cell's rectangle.
                PaintCellBorders(e.Graphics, e.GraphicsCache, cellDims);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("LastTradePriceMatrixItem.PaintPriceOnly(), Error: {0}", ex);
            }
            finally
            {
                e.Handled = true;
            }
        }

        private String LastTradePriceDisplay => Text;

        /// <summary>
        /// Plain integer formatting, so zero volume shows as 0 rather than blank.
        /// </summary>
        private String LastTradeVolumeDisplay => mTotalTradedVolume.ToString();
        #endregion
    }
}
