using System;
using System.Collections.Generic;

using DALLEDEX.APIPlus;
using DALLEDEX.T4Controls.ForwardCurves.Chart;

namespace DALLEDEX.T4Controls.ForwardCurves {

    public class CurveLink {

        public event EventHandler HighlightChanged;
        #region Chart Links ----------------------------------------------------------------
        public ForwardCurvesSettings Settings { get; }
        public ChartLink OutrightChartLink { get; } = new ChartLink();
        public ChartLink SpreadChartLink { get; } = new ChartLink();
        #endregion
        #region Constructor ----------------------------------------------------------------
        /// <summary>
        /// This holds the expiry dates of the hovered market's legs, or its own expiry for an
        /// outright. It is empty when nothing is hovered.
        /// </summary>
        HashSet<int> mHighlightExpiries = new HashSet<int>();
        public CurveLink(ForwardCurvesSettings settings) {
            Settings = settings;
        }
        #endregion
        #region Contract Settings ----------------------------------------------------------
        public int GridPanelHeight { get; set; }
        public int OutrightCategoryaxisHeight { get; set; }
        public int SpreadCategoryAxisHeight { get; set; }
        #endregion
        #region Methods --------------------------------------------------------------------
        /// <summary>
        /// Asks whether or not the given market is "associated" with any of the highlighted expiries.
        /// </summary>
        /// <note>
        /// The association method fundamentally calls anything in the highlight period between legs in the spread name as a member of the set.
        /// </note>
        /// <param name="market"></param>
        /// <returns></returns>
        public bool IsMarketHighlighted(Market market) {
            var data = new HashSet<int>();
            // An outright contributes its own expiry. A strategy contributes the distinct expiries
            // of its legs, so duplicate leg months collapse into one.
            if(market.StrategyType == StrategyType.None)
                data.Add(market.ExpiryDate);
            else {
                for(var i = 0; i < market.Legs.Count; i++) {
                    var l = market.Legs[i];
                    data.Add(l.Market.ExpiryDate);
                }
            }
            // set equality means the leg(s) of the market need to have all of their expiry dates set to the highlight period.
            return data.SetEquals(mHighlightExpiries);
        }
        #endregion
        #region Point Highlights (Biggest / Most) -------------------------------------------
        public MarketPrice HighlightPrice { get; private set; }
        public MarketPrice HighlightNetChange { get; private set; }
        public decimal HighlightVolume { get; private set; }

        internal void UpdateHighlight(HitInfo hit) {
            bool updated = false;
            // A null hit clears the highlight, and the event fires only if something was actually
            // highlighted.
            if(hit == null) {
                if(mHighlightExpiries.Count > 0) {
                    mHighlightExpiries.Clear();
                    updated = true;
                }
            }
            else {
                // A hit without a market leaves the highlighted expiries unchanged rather than
                // clearing them.
                if(hit.Market != null) {
                    var data = new HashSet<int>();
                    if(hit.Market.StrategyType == StrategyType.None)
                        data.Add(hit.Market.ExpiryDate);
                    else {
                        for(int i = 0; i < hit.Market.Legs.Count; i++) {
                            var l = hit.Market.Legs[i];
                            data.Add(l.Market.ExpiryDate);
                        }
                    }
                    // if we have a different selection, update the collection and cause a highlight event
                    if(!data.SetEquals(mHighlightExpiries)) {
                        mHighlightExpiries.Clear();
                        mHighlightExpiries.UnionWith(data);
                        updated = true;
                    }
                }
                // Updates the point, which at some point will allow for a tighter UI update.
                if(hit.Market != null && hit.Price.HasValue && (HighlightPrice == null || HighlightPrice.Market != hit.Market || HighlightPrice.Price != hit.Price)) {
                    HighlightPrice = new MarketPrice(hit.Market, hit.Price.Value);
                    updated = true;
                }
            }
            // A single event is raised even when both the expiries and the price changed.
            if(updated)
                HighlightChanged?.Invoke(this, EventArgs.Empty);
        }

        public class MarketPrice {
            public Price.IMarketConversion Market { get; }
            public Price Price { get; }
            public MarketPrice(Price.IMarketConversion market, Price price) {
                Market = market;
                Price = price;
            }
        }
        #endregion
    }


}
