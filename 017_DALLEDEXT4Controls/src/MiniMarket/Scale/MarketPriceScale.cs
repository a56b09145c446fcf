/*
 * Maps prices to pixel slots along one axis and back, holding prices as whole increments of the
 * market's tick size. A master scale pads the requested price range above and below and keeps two
 * trigger bands. UpdateScale recomputes the range only when the market changes or the new range's
 * ends leave those bands, so the axis stays put while prices move a little. A scale built from a
 * master takes its direction, range and plot range when built and refuses UpdateScale. Each price
 * gets an equal slot of IntervalSize, and GetPricePlotRange and GetPriceAtPosition are inverses
 * over those slots.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Controls.MiniMarket.Scale
{
    internal class MarketPriceScale : IPriceScale
    {
        private DALLEDEX.T4Grid.Types.Range<float> mPlotRange;
        /// <summary>
        /// Conversion used for every price-to-increment step; it is never null after construction.
        /// </summary>
        private Price.IMarketConversion mMarket;

        /// <summary>
        /// Optional clamps in increments, set only by the second constructor; the int cast drops
        /// any fraction toward zero.
        /// </summary>
        private decimal? mHardMinPriceIncrements = null;
        private decimal? mHardMaxPriceIncrements = null;

        /// <summary>
        /// Current scale range in increments, padded from the requested range by
        /// SetDefaultScaleRange.
        /// </summary>
        private DALLEDEX.T4Grid.Types.Range<decimal> mScalePriceIncrementRange = DALLEDEX.T4Grid.Types.Range<decimal>.Empty;
        /// <summary>
        /// Bands that the requested top and bottom must stay inside for UpdateScale to keep the
        /// current range.
        /// </summary>
        private DALLEDEX.T4Grid.Types.Range<decimal> mTopTrigger = DALLEDEX.T4Grid.Types.Range<decimal>.Empty;
        private DALLEDEX.T4Grid.Types.Range<decimal> mBottomTrigger = DALLEDEX.T4Grid.Types.Range<decimal>.Empty;

        private MarketPriceScale MasterScale = null;
        private bool mIsDefault = false;
        private bool mReverseAxis = false;
        private bool mTightScale = false;

        /// <summary>
        /// When no market is given, a Price.Market built from a price of one is used, so increment
        /// conversions still have a market to work with.
        /// </summary>
        public MarketPriceScale(DALLEDEX.T4Grid.Types.Range<Price> pricerange, Price.IMarketConversion market, DALLEDEX.T4Grid.Types.Range<float> plotrange, bool reversescale, bool tightscale)
        {
            this.mMarket = market;
            if (this.mMarket == null)
            {
                this.mMarket = new Price.Market("", "", new Price(decimal.One), 0, 1, "", null);
            }

            this.mPlotRange = plotrange;
            this.mReverseAxis = reversescale;
            this.mTightScale = tightscale;
            DALLEDEX.T4Grid.Types.Range<decimal> itrange = new DALLEDEX.T4Grid.Types.Range<decimal>(pricerange.Start.ToIncrements(this.mMarket), pricerange.End.ToIncrements(this.mMarket));
            this.SetDefaultScaleRange(itrange);
        }

        public MarketPriceScale(DALLEDEX.T4Grid.Types.Range<Price> pricerange, Price.IMarketConversion market, DALLEDEX.T4Grid.Types.Range<float> plotrange, bool reversescale, Price? hardminprice, Price? hardmaxprice)
        {
            this.mMarket = market;
            if (this.mMarket == null)
            {
                this.mMarket = new Price.Market("", "", new Price(decimal.One), 0, 1, "", null);
            }

            this.mPlotRange = plotrange;
            this.mReverseAxis = reversescale;
            this.mHardMinPriceIncrements = hardminprice.HasValue ? (decimal?)((int)hardminprice.Value.ToIncrements(this.mMarket)) : null;
            this.mHardMaxPriceIncrements = hardmaxprice.HasValue ? (decimal?)((int)hardmaxprice.Value.ToIncrements(this.mMarket)) : null;
            DALLEDEX.T4Grid.Types.Range<decimal> itrange = new DALLEDEX.T4Grid.Types.Range<decimal>(pricerange.Start.ToIncrements(this.mMarket), pricerange.End.ToIncrements(this.mMarket));
            this.SetDefaultScaleRange(itrange);
        }

        /// <summary>
        /// Follower scale: it takes direction, increment range and plot range from the master when
        /// built, has no tight mode or hard limits, and throws on UpdateScale.
        /// </summary>
        public MarketPriceScale(Price.IMarketConversion market, MarketPriceScale masterscale)
        {
            if (masterscale == null)
            {
                throw new System.ArgumentException("Master scale must not be null.", "masterscale");
            }
            else if (market == null)
            {
                throw new System.ArgumentException("Market must not be null.", "market");
            }
            else
            {
                this.mMarket = market;
                this.MasterScale = masterscale;
                this.mReverseAxis = masterscale.ReversedAxis;
                this.mScalePriceIncrementRange = MasterScale.mScalePriceIncrementRange;
                this.mPlotRange = MasterScale.PlotRange;
            }
        }

        public Price.IMarketConversion Market
        {
            get 
            {
                return this.mMarket;
            }
        }

        public DALLEDEX.T4Grid.Types.Range<Price> PriceRange
        {
            get
            {
                return new DALLEDEX.T4Grid.Types.Range<Price>(Price.FromIncrements(this.mMarket, mScalePriceIncrementRange.Start), Price.FromIncrements(this.mMarket, mScalePriceIncrementRange.End));
            }
        }

        public DALLEDEX.T4Grid.Types.Range<float> PlotRange
        {
            get
            {
                return this.mPlotRange;
            }
        }

        public bool ReversedAxis
        {
            get
            {
                return this.mReverseAxis;
            }
        }

        /// <summary>
        /// PricePoints + 1 slots share the plot span; for example, a plot Diff of 306 with an
        /// increment Diff of 50 gives 6 per price.
        /// </summary>
        public float IntervalSize
        {
            get
            {
                return (float)DALLEDEX.T4Grid.Types.Range.Diff(this.mPlotRange) / ((float)((float)this.PricePoints + 1f));
            }
        }

        private decimal PricePoints
        {
            get
            {
                return DALLEDEX.T4Grid.Types.Range.Diff(this.mScalePriceIncrementRange);
            }
        }

        /// <summary>
        /// Recomputes the scale from scratch when the tick size or VPT changes or the current range
        /// has a Diff of 0. Otherwise it recomputes only when the requested end falls outside the
        /// top trigger or the requested start falls outside the bottom trigger. It returns true
        /// whenever it recomputed, even if the result matches the old range, and it always replaces
        /// the plot range.
        /// </summary>
        public bool UpdateScale(DALLEDEX.T4Grid.Types.Range<Price> pricerange, Price.IMarketConversion market, DALLEDEX.T4Grid.Types.Range<float> plotrange)
        {
            if (MasterScale != null)
            {
                throw new System.ApplicationException("Attempted to update a scale that is not a master scale.");
            }

            this.mPlotRange = plotrange;
            bool result = false;
            DALLEDEX.T4Grid.Types.Range<decimal> priceRange = new DALLEDEX.T4Grid.Types.Range<decimal>(pricerange.Start.ToIncrements(this.mMarket), pricerange.End.ToIncrements(this.mMarket));
            if (market.MinPriceIncrement != this.mMarket.MinPriceIncrement || market.VPT != this.mMarket.VPT || DALLEDEX.T4Grid.Types.Range.Diff(mScalePriceIncrementRange) == 0M)
            {
                // The market is swapped before converting again, so the increments are measured in
                // the new tick size.
                this.mMarket = market;
                priceRange = new DALLEDEX.T4Grid.Types.Range<decimal>(pricerange.Start.ToIncrements(this.mMarket), pricerange.End.ToIncrements(this.mMarket));
                this.SetDefaultScaleRange(priceRange);
                result = true;
            }
            else if (!this.mTopTrigger.Contains(priceRange.End) || !this.mBottomTrigger.Contains(priceRange.Start))
            {
                this.SetDefaultScaleRange(priceRange);
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Has three modes. Tight uses the requested range as it is. Spans under 60 increments get
        /// 15 increments of padding on each side and one shared trigger band 10 wider on each side.
        /// Wider spans are padded by a third of the span, at least 20. Hard limits clamp only the
        /// scale range, not the triggers. Example: 100..120 gives scale 85..135 and triggers
        /// 90..130. The return value says whether Start or End moved.
        /// </summary>
        private bool SetDefaultScaleRange(DALLEDEX.T4Grid.Types.Range<decimal> priceIncrementRange)
        {
            decimal topOld = this.mScalePriceIncrementRange.End;
            decimal bottomOld = this.mScalePriceIncrementRange.Start;
            decimal top = priceIncrementRange.End;
            decimal bottom = priceIncrementRange.Start;
            if (mTightScale)
            {
                decimal tightMin = priceIncrementRange.Start;
                decimal tightMax = priceIncrementRange.End;

                if (mHardMinPriceIncrements != null)
                {
                    tightMin = Math.Max(mHardMinPriceIncrements.Value, tightMin);
                }
                if (mHardMaxPriceIncrements != null)
                {
                    tightMax = Math.Min(mHardMaxPriceIncrements.Value, tightMax);
                }

                this.mScalePriceIncrementRange = new DALLEDEX.T4Grid.Types.Range<decimal>(tightMin, tightMax);
                this.mTopTrigger = DALLEDEX.T4Grid.Types.Range<decimal>.Empty;
                this.mBottomTrigger = DALLEDEX.T4Grid.Types.Range<decimal>.Empty;
            }
            else if ((top - bottom) < 60m)
            {
                decimal newBottom = bottom - 15m;
                decimal newTop = top + 15m;
                if (mHardMinPriceIncrements != null)
                {
                    newBottom = Math.Max(mHardMinPriceIncrements.Value, newBottom);
                }
                if (mHardMaxPriceIncrements != null)
                {
                    newTop = Math.Min(mHardMaxPriceIncrements.Value, newTop);
                }
                this.mScalePriceIncrementRange = new DALLEDEX.T4Grid.Types.Range<decimal>(newBottom, newTop);
                decimal innerBottom = bottom - 10m;
                decimal innerTop = top + 10m;
                this.mTopTrigger = new DALLEDEX.T4Grid.Types.Range<decimal>(innerBottom, innerTop);
                this.mBottomTrigger = this.mTopTrigger;
            }
            else
            {
                // Example: 100..190 has span 90, offset 30 and inner offset 15, giving scale
                // 70..220, top trigger 175..205 and bottom trigger 85..115. Each end may drift 15
                // increments before a rescale.
                decimal offset = Math.Ceiling((top - bottom) / 3m);
                offset = Math.Max(offset, 20m);
                decimal innerOffset = offset / 2m;
                decimal newBottom = bottom - Math.Floor(offset);
                decimal newTop = top + Math.Ceiling(offset);
                if (mHardMinPriceIncrements != null)
                {
                    newBottom = Math.Max(mHardMinPriceIncrements.Value, newBottom);
                }
                if (mHardMaxPriceIncrements != null)
                {
                    newTop = Math.Min(mHardMaxPriceIncrements.Value, newTop);
                }
                this.mScalePriceIncrementRange = new DALLEDEX.T4Grid.Types.Range<decimal>(newBottom, newTop);
                decimal innerBottom = top + innerOffset;
                decimal innerTop = top - innerOffset;
                this.mTopTrigger = new DALLEDEX.T4Grid.Types.Range<decimal>(Math.Ceiling(innerTop), Math.Floor(innerBottom));
                innerBottom = bottom + innerOffset;
                innerTop = bottom - innerOffset;
                this.mBottomTrigger = new DALLEDEX.T4Grid.Types.Range<decimal>(Math.Ceiling(innerTop), Math.Floor(innerBottom));
            }
            return (this.mScalePriceIncrementRange.End != topOld || this.mScalePriceIncrementRange.Start != bottomOld);
        }

        /// <summary>
        /// Slots are counted down from End. On a normal axis End occupies the slot at
        /// PlotRange.Start, so higher prices sit at lower coordinates; on a reversed axis End takes
        /// the last slot, ending at PlotRange.End. Example on a normal axis: End 135, interval 6,
        /// plot start 0 and price 130 give 30..36. With a zero-point range, every price maps to the
        /// first slot.
        /// </summary>
        public DALLEDEX.T4Grid.Types.Range<float> GetPricePlotRange(Price price)
        {
            decimal incs = price.ToIncrements(this.mMarket);
            if (!this.mReverseAxis)
            {
                float bottom = (this.PricePoints == 0m) ? this.mPlotRange.Start : (this.mPlotRange.Start + ((float)(this.mScalePriceIncrementRange.End - incs) * (float)this.IntervalSize));
                return new DALLEDEX.T4Grid.Types.Range<float>(bottom, bottom + this.IntervalSize);
            }
            else
            {
                float top = (this.PricePoints == 0m) ? this.mPlotRange.End : ((this.mPlotRange.End - ((float)(this.mScalePriceIncrementRange.End - incs) * (float)this.IntervalSize)) - this.IntervalSize);
                return new DALLEDEX.T4Grid.Types.Range<float>(top, top + this.IntervalSize);
            }
        }

        /// <summary>
        /// Labels start at a midpoint of End minus half the points and step by ceil(fonth /
        /// IntervalSize) increments, so consecutive labels are at least fonth apart. Example: fonth
        /// 13 over interval 6 gives a step of 3; with 85..135 the midpoint is 110, then 113 up to
        /// 134 upward and 107 down to 86 downward. The result is in that order, not sorted.
        /// </summary>
        public Price[] GetScalePrices(float fonth)
        {
            if (this.IntervalSize == 0f)
            {
                return new Price[0];
            }
            List<Price> prices = new List<Price>();
            decimal top = this.mScalePriceIncrementRange.End;
            decimal bottom = this.mScalePriceIncrementRange.Start;
            decimal increment = 1m;
            decimal totalviewableticks = (decimal)Math.Ceiling((double)(fonth / this.IntervalSize));
            decimal midpoint = top - Math.Round((decimal)(this.PricePoints / 2), MidpointRounding.ToEven);
            prices.Add(Price.FromIncrements(this.mMarket, midpoint));
            decimal start = midpoint + ((totalviewableticks * increment));
            while (start <= top)
            {
                prices.Add(Price.FromIncrements(this.mMarket, start));
                start += (totalviewableticks * increment);
            }
            start = midpoint - (totalviewableticks * increment);
            while (start >= bottom)
            {
                prices.Add(Price.FromIncrements(this.mMarket, start));
                start -= (totalviewableticks * increment);
            }
            return prices.ToArray();
        }

        public bool IsOnScale(float position)
        {
            return this.mPlotRange.Contains(position);
        }

        /// <summary>
        /// Inverse of GetPricePlotRange, measured from PlotRange.Start. For example, position 33
        /// with interval 6 is slot 5, so End minus 5, which is 130 for End 135. On a reversed axis
        /// the slot is counted up from Start instead.
        /// </summary>
        public Price GetPriceAtPosition(float position)
        {
            if (!this.mReverseAxis)
            {
                decimal incs = this.mScalePriceIncrementRange.End - (decimal)Math.Floor((double)((position - this.mPlotRange.Start) / this.IntervalSize));
                return Price.FromIncrements(this.mMarket, incs);
            }
            else
            {
                decimal incs = this.mScalePriceIncrementRange.Start + (decimal)Math.Floor((double)((position - this.mPlotRange.Start) / this.IntervalSize));
                return Price.FromIncrements(this.mMarket, incs);
            }
        }

        public bool IsDefault
        {
            get
            {
                return this.mIsDefault;
            }
            set
            {
                this.mIsDefault = value;
            }
        }
    }
}
