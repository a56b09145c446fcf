using System;
using System.Linq;

namespace DALLEDEX.T4Controls.MarketLadder.Scale {
    #region PriceScale -----------------------------------------------------------------

    /// <summary>
    /// Provide the official implementation of a price scale that the chart will use.
    /// </summary>
    internal abstract class PriceScale {
        /// <summary>
        /// Create a price scale for the market.
        /// </summary>
        /// <param name="market"></param>
        /// <param name="plotrange">The pixel range of the plot area.</param>
        /// <param name="intvlsz">The interval size in pixels.</param>
        /// <param name="autoTrack">The type of autotrack that this controller uses.</param>
        /// <returns></returns>
        public static PriceScale CreatePriceScale(Price.IMarketConversion market, T4Grid.Types.Range<int> plotrange, int intvlsz, AutoTrackMode autoTrack) {
            // An empty plot range is replaced by a single interval starting at zero, so the scale
            // always has a non-empty range to map pixels against.
            if(plotrange.IsEmpty)
                plotrange = new T4Grid.Types.Range<int>(0, intvlsz);
            // With no market, a placeholder market is built so callers still get a usable ladder
            // scale instead of null.
            if(market == null) {
                // Create fake market.
                var m = new Price.Market("", "", new Price(decimal.One), 0, 1.0, "", null);
                return new LadderPriceScale(m, plotrange, intvlsz);
            }
            // Depth mode is the only mode that gets a DepthPriceScale; every other mode falls
            // through to the ladder scale.
            if(autoTrack == AutoTrackMode.Depth)
                return new DepthPriceScale(market, plotrange, intvlsz);
            else
                return new LadderPriceScale(market, plotrange, intvlsz);
        }
        /// <summary>
        /// Ensure that the given scale matches the market and the autotrack mode.
        /// </summary>
        /// <param name="scale"></param>
        /// <param name="market"></param>
        /// <param name="plotrange"></param>
        /// <param name="intvlsz"></param>
        /// <param name="autoTrack"></param>
        /// <returns>False if the scale was recreated, true if the scale is already correct.</returns>
        public static bool CheckPriceScale(ref PriceScale scale, Price.IMarketConversion market, T4Grid.Types.Range<int> plotrange, int intvlsz, AutoTrackMode autoTrack) {
            // The scale is rebuilt when the market changes or when the scale type no longer
            // matches the depth/non-depth mode. Rebuilding discards the current centre and scroll
            // offset.
            if(scale.Market.MarketID != market.MarketID ||
                autoTrack == AutoTrackMode.Depth && !(scale is DepthPriceScale) ||
                autoTrack != AutoTrackMode.Depth && scale is DepthPriceScale) {
                scale = PriceScale.CreatePriceScale(market, plotrange, intvlsz, autoTrack);
                return false;
            }
            return true;
        }

        #region Fields ---------------------------------------------------------------------
        /// <summary>
        /// The market that this scale is for.
        /// </summary>
        public readonly DALLEDEX.Price.IMarketConversion Market;
        int mScaleCenter = 0;
        int mScrollOffset = 0;
        /// <summary>
        /// The pixel range within this scale's plot area.
        /// </summary>
        T4Grid.Types.Range<int> mPlotRange = T4Grid.Types.Range<int>.Empty;
        int mIntervalSize = 18;  // default value, should be overwritten immediately.

        #endregion

        #region Construction ---------------------------------------------------------------
        /// <param name="market"></param>
        /// <param name="plotrange"></param>
        /// <param name="intvlsz"></param>
        public PriceScale(Price.IMarketConversion market, T4Grid.Types.Range<int> plotrange, int intvlsz) {
            Market = market;
            mPlotRange = plotrange;
            mIntervalSize = intvlsz;
        }
        #endregion
        #region Properties -----------------------------------------------------------------
        /// <summary>
        /// A size multiplier that can optionally be applied to each interval of the scale.
        /// </summary>
        public int IntervalSize {
            get { return mIntervalSize; }
            set {
                if(mIntervalSize != value) {
                    mIntervalSize = value;
                }
            }
        }
        /// <summary>
        /// The range in the chart display to draw market information.
        /// Excludes outside Y axis, margins.
        /// </summary>
        public T4Grid.Types.Range<int> PlotRange {
            get { return mPlotRange; }
            set { mPlotRange = value; }
        }
        /// <summary>
        /// The scale index (not price) that is in the center of the plot.
        /// </summary>
        public int ScaleCenter {
            get { return mScaleCenter; }
            protected set {
                mScaleCenter = value;
            }
        }
        /// <summary>
        /// The # of pixels to offset the visible area from the ScaleCenter.
        /// When ScrollOffset is zero, VisCenter and ScaleCenter will represent the same location.
        /// </summary>
        public int ScrollOffset {
            get { return mScrollOffset; }
            protected set {
                mScrollOffset = value;
            }
        }
        /// <summary>
        /// The scale index that should be drawn in the center of the scale.
        /// 
        /// While the chart is responsible for maintaining scroll position and automatic tracking, 
        /// it will not set this property directly. Instead it should set the ScrollOffset property
        /// and this property will be calculated whenever necessary.
        /// </summary>
        public int VisCenter { // ScaleCenter modified by ScrollOffset
            get {
                // Whole intervals are counted on the absolute offset and the sign is reapplied, so
                // truncation goes toward zero in both directions. With an offset of -40 and an
                // interval of 18, this gives -2 rather than -3.
                double ex = System.Math.Floor((double)System.Math.Abs(mScrollOffset) / mIntervalSize) * (mScrollOffset < 0 ? -1 : 1);
                return System.Convert.ToInt32(System.Math.Round(ScaleCenter + ex, 0, MidpointRounding.AwayFromZero));
            }
        }
        /// <summary>
        /// This is the pixel remainder left after whole intervals. C# % keeps the sign of the
        /// dividend, so -40 % 18 is -4.
        /// </summary>
        public int VisOffset {
            get { return mScrollOffset % mIntervalSize; }
        }

        #endregion
        #region Methods --------------------------------------------------------------------
        /// <summary>
        /// Centers the scale on the given value.
        /// </summary>
        /// <param name="price"></param>
        /// <remarks>If the price is not found, the scale will be reset to zero.</remarks>
        public virtual void CenterOnPrice(Price price) {
            var i = GetPriceIndex(price);
            if(i.HasValue) {
                mScaleCenter = i.Value;
                mScrollOffset = 0;
            }
            else {
                mScaleCenter = 0;
                mScrollOffset = 0;
            }
        }
        /// <summary>
        /// Centers the scale upon the given scale index.
        /// </summary>
        /// <param name="scaleIndex"></param>
        /// <returns>The pixel offset to move vertically.</returns>
        public int CenterScale(int scaleIndex) {
            if(scaleIndex == mScaleCenter && mScrollOffset == 0) return 0; //center already matches vals, no scroll
            // Example: with centre 10, target 7, interval 18 and offset 5, pos = -((10-7)*18+5) =
            // -59.
            int pos = (-1) *   //We need a negative scroll to capture +ve (upward) movement.
                        (   //pixel shift = dist*ruleheight - existing offset
                            (mScaleCenter - scaleIndex) * mIntervalSize + mScrollOffset
                        );
            // After re-centring, the centre and offset are both reset, so VisCenter equals the new
            // centre.
            mScaleCenter = scaleIndex;
            mScrollOffset = 0;
            return pos;
        }
        /// <summary>
        /// Scroll the viewport upwards or downwards
        /// </summary>
        /// <param name="unit">The unit type of the amount parameter.</param>
        /// <param name="amount">The amount to scroll in the given unit.</param>
        public void ScrollScale(ScrollUnit unit, int amount) {
            switch(unit) {
                case ScrollUnit.Pixels:
                mScrollOffset += amount;
                break;
                case ScrollUnit.Rows:
                mScrollOffset += amount * mIntervalSize;
                break;
                case ScrollUnit.Pages:
                // A page is the pixel length of the plot range, so a page scroll depends on the
                // current PlotRange.
                mScrollOffset += amount * T4Grid.Types.Range.Diff(mPlotRange);
                break;
            }
        }
        /// <summary>
        /// The method finds the scale range.
        /// The scale range consists of where the plot range starts and ends.
        /// </summary>
        /// <returns></returns>
        /// <note>
        /// Generally the Start and End of the valrange will be reversed.
        /// </note>
        public T4Grid.Types.Range<int> GetVisibleScaleRange() {
            int start = GetPositionValue(mPlotRange.Start);
            int end = GetPositionValue(mPlotRange.End);
            // Pixel rows grow downward while scale indices grow upward, so start and end are
            // swapped and then normalized.
            return new T4Grid.Types.Range<int>(end, start).Normalized();
        }
        public T4Grid.Types.Range<int> GetScaleRange(T4Grid.Types.Range<int> plotrange) {
            int start = GetPositionValue(plotrange.Start);
            int end = GetPositionValue(plotrange.End);
            return new T4Grid.Types.Range<int>(end, start).Normalized();
        }
        /// <summary>
        /// This method finds the offset, in pixels, at a scale value from the scale center. 
        /// </summary>
        /// <param name="val"></param>
        /// <returns>
        ///     Will return an empty value if the val doesn't exist in the scale.
        /// </returns>
        /// <remarks>
        ///     This method finds the offset, in pixels, at a scale value from the scale center.
        /// </remarks>
        public int? ValueOffset(Price val) {
            int? indx = GetPriceIndex(val);
            if(indx == null) return null;
            int sgn = -1;
            // The lifted int? arithmetic keeps null through to the result, but the early return
            // already ensures an index is present here.
            int? diff = ScaleCenter - indx;
            int? dist = diff * mIntervalSize;
            int adj = mScrollOffset;
            dist += adj;
            return sgn * dist;
        }
        /// <summary>
        /// Get the pixel position in the plot range of the given point.
        /// </summary>
        /// <param name="val"></param>
        /// <returns></returns>
        public int? GetValuePosition(Price val) {
            if(mPlotRange.IsEmpty) {
                Tracing.ErrorTrace("PriceScale.GetValuePosition(), Plot range not set.");
                // An unset plot range yields 0, not null, so callers cannot tell this case apart
                // from a real position at pixel 0.
                return 0; // out of bounds
            }
            else
                return GetIndexPosition(GetPriceIndex(val));
        }
        /// <summary>
        /// Get the pixel position in the plot range of the given scale index.
        /// </summary>
        /// <param name="scaleIndex"></param>
        /// <returns></returns>
        public int? GetIndexPosition(Nullable<int> scaleIndex) {
            if(mPlotRange.IsEmpty) {
                Tracing.ErrorTrace("PriceScale.GetValuePosition(), Plot range not set.");
                return 0; // out of bounds
            }
            else if(scaleIndex != null) {
                // Find the midpoint of our plotting area
                int mpoint = (int)Math.Ceiling((mPlotRange.Start + mPlotRange.End) / 2f);
                // A higher index sits higher on screen, so each step above the centre subtracts
                // one interval. With a midpoint of 100, an interval of 18 and an index two above
                // the centre, the position is 64.
                int pos = mpoint - (scaleIndex.Value - mScaleCenter) * mIntervalSize;
                return pos;
            }
            else
                return null;
        }
        /// <summary>
        /// Return the pixel range, in the chart window, for the given value.
        /// </summary>
        /// <param name="val"></param>
        /// <returns></returns>
        public T4Grid.Types.Range<int> GetValuePositionRange(Price val) {
            if(mPlotRange.IsEmpty) {
                Tracing.ErrorTrace("PriceScale.GetValuePositionRange(), Plot range not set.");
                return T4Grid.Types.Range<int>.Empty; // out of bounds
            }
            else { // Yes, this could be shortened, but is long for profiling
                int? pos = GetValuePosition(val);
                if(pos != null) {
                    // A row spans half an interval on each side of its position. For even sizes
                    // the lower edge is pulled in by one so the row covers exactly mIntervalSize
                    // pixels. Size 18 from pos 100 gives 91..108; size 17 gives 92..108.
                    int half = (int)Math.Floor(mIntervalSize / 2f);
                    // second pos needs inverse half because it is a zero start and value end.
                    var range = new T4Grid.Types.Range<int>(pos.Value - half, pos.Value - ((mIntervalSize + 1) % 2) + half);
                    return range;
                }
                else
                    return T4Grid.Types.Range<int>.Empty;
            }
        }
        public T4Grid.Types.Range<int> GetValuePositionRange(int scaleIndex) {
            if(mPlotRange.IsEmpty) {
                Tracing.ErrorTrace("PriceScale.GetValuePositionRange(), Plot range not set.");
                return T4Grid.Types.Range<int>.Empty; // out of bounds
            }
            else { // Yes, this could be shortened, but is long for profiling
                int? pos = GetIndexPosition(scaleIndex);
                if(pos != null) {
                    int half = (int)Math.Floor(mIntervalSize / 2f);
                    var range = new T4Grid.Types.Range<int>(pos.Value - half, pos.Value - ((mIntervalSize + 1) % 2) + half);
                    return range;
                }
                else
                    return T4Grid.Types.Range<int>.Empty;
            }
        }
        /// <summary>
        /// Return the pixel range, in the chart window, for the given range.
        /// </summary>
        /// <param name="valrng"></param>
        /// <returns></returns>
        public T4Grid.Types.Range<int> GetValuePositionRange(T4Grid.Types.Range<Price> valrng) {
            if(mPlotRange.IsEmpty) {
                Tracing.ErrorTrace("PriceScale.GetValuePositionRange(), Plot range not set.");
                return T4Grid.Types.Range<int>.Empty; // out of bounds
            }
            else {
                // The price range end maps to the upper rows, so it is taken first and expanded
                // with the start row to cover both.
                var s = GetValuePositionRange(valrng.End);
                var e = GetValuePositionRange(valrng.Start);
                var len = s.Expanded(e);
                return len;
            }
        }
        /// <summary>
        /// Get the scale index of the side of the scale at that point.
        /// </summary>
        /// <param name="pos">Must be the relative position. i.e. zero based</param>
        /// <returns></returns>
        public int GetPositionValue(int pos) {
            if(mPlotRange.IsEmpty) {
                Tracing.ErrorTrace("PriceScale.GetPositionValue(), Plot range not set.");
                return 0;
            }
            else {
                // find the midpoint of our plotting area
                int mpoint = (int)Math.Ceiling((mPlotRange.Start + mPlotRange.End) / 2f);

                // Subtract half a rule height because we want the center of the rule to be returned.
                int val = mScaleCenter + Convert.ToInt32(Math.Ceiling((mpoint - pos - Math.Floor(mIntervalSize / 2f))/mIntervalSize));

                return val;
            }
        }
        #endregion
        #region Scale Management -----------------------------------------------------------
        /// <summary>
        /// Get the price for the given scale index.
        /// </summary>
        /// <param name="scaleIndex"></param>
        /// <returns></returns>
        public abstract Price? GetIndexPrice(int scaleIndex);
        /// <summary>
        /// Get the price index for the given price.
        /// </summary>
        /// <param name="price"></param>
        /// <returns></returns>
        public abstract int? GetPriceIndex(Price price);
        #endregion
        #region Centering ------------------------------------------------------------------
        public void CommitScrollPosition() {
            int sgn = (mScrollOffset < 0) ? -1 : 1;
            // This truncates toward zero like VisCenter, so committing leaves the visible index
            // unchanged.
            int cnt = mScaleCenter + Convert.ToInt32(Math.Floor((double)Math.Abs(mScrollOffset) /
                mIntervalSize)) * sgn;
            ScaleCenter = cnt;
            // Only the sub-interval remainder is kept, which keeps the same sign as the original
            // offset.
            mScrollOffset %= mIntervalSize;
        }
        #endregion
    }
    #endregion
}
