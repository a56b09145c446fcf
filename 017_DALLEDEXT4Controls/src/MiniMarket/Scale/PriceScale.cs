/*
 * Extends a master MarketPriceScale to a market that may have a different tick size. It anchors on
 * the master's lowest price and reuses the master's pixel spacing. Positions come from a base
 * price, a base centre coordinate and a signed interval size. It has no range of its own, so
 * PriceRange and PlotRange are empty, IsOnScale accepts any position and no scale labels are
 * produced.
 */
using System;
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Controls.MiniMarket.Scale
{
    internal class PriceScale : IPriceScale
    {
        Price mBasePrice;
        float mBasePosition;
        float mIntervalSize;

        readonly Price.IMarketConversion mMarket;

        /// <summary>
        /// When tick size and decimals match the master, the slots line up one to one. Otherwise
        /// the base price is rounded into this market, and the interval is the master's distance
        /// between the base and one increment above it. That distance is negative on a reversed
        /// master, which also makes ReversedAxis true.
        /// </summary>
        public PriceScale(Market market, MarketPriceScale masterscale)
        {
            this.mMarket = market;

            if(masterscale.Market == null || 
                (market.MinPriceIncrement == masterscale.Market.MinPriceIncrement && market.Decimals == masterscale.Market.Decimals))
            {
                this.mIntervalSize = masterscale.IntervalSize;
                this.mBasePrice = masterscale.PriceRange.Start;
                var plotrng = masterscale.GetPricePlotRange(this.mBasePrice);
                this.mBasePosition = plotrng.Start + this.mIntervalSize / 2;
            }
            else
            {
                // we aren't compatible with the scale so we need to re-jig a bit.
                Price masterscaleprice = masterscale.PriceRange.Start;


                // convert the price to the market we are now using
                this.mBasePrice = masterscaleprice.RoundToNearest(this.mMarket);

                Price priceTick = this.mBasePrice.AddIncrements(this.mMarket, 1);
                
                var masterplotrange = masterscale.GetPricePlotRange(this.mBasePrice);
                var onetickplotrange = masterscale.GetPricePlotRange(priceTick);
                this.mIntervalSize = masterplotrange.Start - onetickplotrange.Start;
                
                this.mBasePosition = masterplotrange.Start + this.mIntervalSize / 2;

                                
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
                return DALLEDEX.T4Grid.Types.Range<Price>.Empty;
            }
        }

        public DALLEDEX.T4Grid.Types.Range<float> PlotRange
        {
            get
            {
                return DALLEDEX.T4Grid.Types.Range<float>.Empty;
            }
        }

        public bool ReversedAxis
        {
            get 
            { 
                return this.mIntervalSize < 0; 
            }
        }

        public float IntervalSize
        {
            get 
            {
                return this.mIntervalSize; 
            }
        }

        public DALLEDEX.T4Grid.Types.Range<float> GetPricePlotRange(Price price)
        {
            // Increments below the base give positive ticks, so higher prices move against the
            // sign of the interval. Example: interval 6, base centre 303 and a price two
            // increments above the base give centre 291 and slot 288..294.
            int ticks = (int)(this.mBasePrice.ToIncrements(this.Market) - price.ToIncrements(this.Market));
            float center = this.mBasePosition + (ticks * this.mIntervalSize);
            return new DALLEDEX.T4Grid.Types.Range<float>(center - this.mIntervalSize / 2, center + this.mIntervalSize / 2);
        }

        public Price GetPriceAtPosition(float position)
        {
            // Rounds to the nearest slot centre, with halves away from zero; for example, position
            // 290 gives 13/6 = 2.17, so two increments above the base.
            int intervals = (int)Math.Round((this.mBasePosition - position) / this.mIntervalSize, MidpointRounding.AwayFromZero);
            return this.mBasePrice.AddIncrements(this.Market, intervals);
        }

        public bool IsDefault
        {
            get { return false; }
        }

        public bool IsOnScale(float position)
        {
            return true;
        }

        public Price[] GetScalePrices(float fonth)
        {
            return new Price[0];
        }
    }
}
