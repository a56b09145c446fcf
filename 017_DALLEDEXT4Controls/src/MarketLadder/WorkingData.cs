/*
 * Holds the user's working order volume per price for bids and offers, plus the set of prices
 * changed since the last ClearUpdates. Instances built from PriceUpdates are marked Update, and
 * those built from a full PositionWorkingOrders set are marked Refresh. A long-lived instance
 * merges them through Update, which keeps only positive volumes and records every price it adds,
 * changes or removes. BidUpdated and OfferUpdated report those changes until ClearUpdates empties
 * them.
 */
#region Using directives
using System.Collections.Generic;

using DALLEDEX.APIPlus;
#endregion

namespace DALLEDEX.T4Controls.MarketLadder
{
    #region class WorkingData

    internal class WorkingData
    {
        private Dictionary<Price, PriceDepth> mWorkingBids = new Dictionary<Price, PriceDepth>();
        private Dictionary<Price, PriceDepth> mWorkingOffers = new Dictionary<Price, PriceDepth>();
        /// <summary>
        /// Used as sets: key and value are the same price.
        /// </summary>
        private Dictionary<Price, Price> mWorkingBidUpdates = new Dictionary<Price, Price>();
        private Dictionary<Price, Price> mWorkingOfferUpdates = new Dictionary<Price, Price>();
        private WorkingUpdateType mUpdateType;

        public WorkingData()
        {
            mUpdateType = WorkingUpdateType.None;
        }

        public WorkingData(WorkingUpdateType updatetype)
        {
            mUpdateType = updatetype;
        }

        /// <summary>
        /// Every level yields both a bid and an offer entry, even when one side's volume is 0;
        /// Update later reads a zero volume as a removal.
        /// </summary>
        public WorkingData(PositionWorkingOrders.PriceUpdates prices)
        {
            if (prices != null)
            {
                foreach (PriceOrders level in prices)
                {
                    mWorkingBids[level.Price] = new PriceDepth(DepthType.MyBid, level.Price, level.BuyVolume);
                    mWorkingOffers[level.Price] = new PriceDepth(DepthType.MyOffer, level.Price, level.SellVolume);
                }
            }
            mUpdateType = WorkingUpdateType.Update;
        }

        public WorkingData(PositionWorkingOrders pos)
        {
            if (pos != null)
            {
                foreach (PriceOrders level in pos)
                {
                    mWorkingBids[level.Price] = new PriceDepth(DepthType.MyBid, level.Price, level.BuyVolume);
                    mWorkingOffers[level.Price] = new PriceDepth(DepthType.MyOffer, level.Price, level.SellVolume);
                }
            }
            mUpdateType = WorkingUpdateType.Refresh;
        }

        /// <summary>
        /// These expose the live stored levels rather than copies, and DepthPriceScale flags every
        /// level they return.
        /// </summary>
        public IEnumerable<PriceDepth> Bids {get {return mWorkingBids.Values;}}

        public IEnumerable<PriceDepth> Offers {get { return mWorkingOffers.Values;}}

        public void Update(WorkingData update)
        {
            // A refresh first marks every held price as changed and empties both sides, so prices
            // absent from the snapshot are dropped yet still reported. For example, when holding
            // bids at 100 and 101, a refresh listing only 101 leaves 101 and reports both prices.
            if (update.mUpdateType == WorkingUpdateType.Refresh)
            {
                foreach(var key in mWorkingBids.Keys)
                {
                    mWorkingBidUpdates[key] = key;
                }

                foreach (var key in mWorkingOffers.Keys)
                {
                    mWorkingOfferUpdates[key] = key;
                }

                mWorkingBids.Clear();
                mWorkingOffers.Clear();
            }

            foreach (var level in update.mWorkingBids.Values)
            {
                // Zero or negative volume removes the level, and marks the price only if a level
                // was actually held there.
                if (level.Volume > 0)
                {
                    mWorkingBids[level.Price.Value] = level;
                    mWorkingBidUpdates[level.Price.Value] = level.Price.Value;
                }
                else
                {
                    if (mWorkingBids.ContainsKey(level.Price.Value))
                    {
                        mWorkingBids.Remove(level.Price.Value);
                        mWorkingBidUpdates[level.Price.Value] = level.Price.Value;
                    }
                }
            }
            foreach (var level in update.mWorkingOffers.Values)
            {
                if (level.Volume > 0)
                {
                    mWorkingOffers[level.Price.Value] = level;
                    mWorkingOfferUpdates[level.Price.Value] = level.Price.Value;
                }
                else
                {
                    if (mWorkingOffers.ContainsKey(level.Price.Value))
                    {
                        mWorkingOffers.Remove(level.Price.Value);
                        mWorkingOfferUpdates[level.Price.Value] = level.Price.Value;
                    }
                }
            }
        }

        public void ClearUpdates()
        {
            mWorkingBidUpdates.Clear();
            mWorkingOfferUpdates.Clear();
        }

        public bool BidUpdated(Price price)  {return mWorkingBidUpdates.ContainsKey(price);}

        public bool OfferUpdated(Price price) {return mWorkingOfferUpdates.ContainsKey(price);}

        /// <summary>
        /// Returns null when no working bid is held at that price; GetWorkingOffers does the same
        /// for offers.
        /// </summary>
        public PriceDepth GetWorkingBids(Price price)
        {
            if (mWorkingBids.TryGetValue(price, out var depth))
            {
                return depth;
            }
            return null;
        }

        public PriceDepth GetWorkingOffers(Price price)
        {
            if (mWorkingOffers.TryGetValue(price, out var depth))
            {
                return depth;
            }
            return null;
        }

        /// <summary>
        /// Traces the update type, every held level, and the pending changed prices marked with
        /// '*'.
        /// </summary>
        public void Dump()
        {
            Tracing.InfoTrace("WorkingData.Dump():  {0}", mUpdateType);

            foreach (var wo in mWorkingBids.Values)
            {
                Tracing.InfoTrace("     {0}", wo);
            }
            foreach (var wo in mWorkingOffers.Values)
            {
                Tracing.InfoTrace("     {0}", wo);
            }

            foreach (var p in mWorkingBidUpdates.Values)
            {
                Tracing.InfoTrace("     * {0} (bid)", p);
            }

            foreach (var p in mWorkingOfferUpdates.Values)
            {
                Tracing.InfoTrace("     * {0} (offer)", p);
            }
        }
    }
    #endregion
}
