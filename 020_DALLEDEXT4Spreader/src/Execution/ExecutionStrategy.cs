using DALLEDEX.T4Spreader.API;
using DALLEDEX.T4Spreader.Execution.Report;
using DALLEDEX.T4Spreader.Position;

namespace DALLEDEX.T4Spreader.Execution
{
    /// <summary>
    /// Strategy used to derive quotes to update on a spread market.
    /// </summary>
    internal abstract class ExecutionStrategy
    {        
        private SpreaderMarket  mMarket;
        private string  mOrderID;
        private BuySell mOrderSide;
        private Price?  mOrderPrice;
        private int     mOrderQty;
        private FillCalc    mLegFills;

        /// <summary>
        /// Creates instance.
        /// </summary>
        public ExecutionStrategy(SpreaderMarket market, BuySell orderside, Price? orderprice, int orderqty, FillCalc fills)
        {
            mMarket = market;            
            // Placeholder used when no spreader order backs this strategy, so OrderID is never
            // null.
            mOrderID = "n/a";
            mOrderSide = orderside;
            mOrderPrice = orderprice;
            mOrderQty = orderqty;
            mLegFills = fills;
        }

        /// <summary>
        /// Creates instance.
        /// </summary>
        public ExecutionStrategy(SpreaderMarket market, SpreaderOrder order, FillCalc fills)
        {
            mMarket = market;
            mOrderID = order.UniqueID;
            mOrderSide = order.BuySell;
            // Working price and volume are copied now; later changes to the order are not seen by
            // this strategy.
            mOrderPrice = order.WorkingPrice;
            mOrderQty = order.WorkingVolume;
            mLegFills = fills;
        }
        
        /// <summary>
        /// Gets the spread market
        /// </summary>
        protected SpreaderMarket Market
        {
            get { return mMarket; }
        }

        /// <summary>
        /// Gets the order ID
        /// </summary>
        protected string OrderID
        {
            get { return mOrderID; }
        }


        /// <summary>
        /// Gets the order side
        /// </summary>
        protected BuySell OrderSide
        {
            get { return mOrderSide; }
        }


        /// <summary>
        /// Gets the order price
        /// </summary>
        protected Price? OrderPrice
        {
            get { return mOrderPrice; }
        }


        /// <summary>
        /// Gets the order quantity
        /// </summary>
        protected int OrderQty
        {
            get { return mOrderQty; }
        }

        /// <summary>
        /// Get the leg fills
        /// </summary>
        protected FillCalc Fills
        {
            get { return mLegFills; }
        }        

        /// <summary>
        /// Returns true if the hit price will trigger a quote with the given order price and side.  This is false if prices are not comparabale (1 null and 1 not null).
        /// </summary>
        protected bool IsTriggerPrice(BuySell orderside, Price? orderprice, Price? hitprice)
        {
            // A market order or a missing hit price never triggers, so a null on either side
            // returns false instead of comparing.
            if (!orderprice.HasValue || !hitprice.HasValue)
            {
                return false;
            }

            // A buy triggers at or below its limit, for example hit 99 against order 100 is true
            // and hit 101 is false.
            if (orderside == BuySell.Buy && hitprice.Value <= orderprice.Value)
            {
                return true;                
            }
            else if (orderside == BuySell.Sell && hitprice.Value >= orderprice.Value)
            {
                return true;                
            }            

            // Any side other than Buy or Sell falls through to false.
            return false;
        }

        /// <summary>
        /// Gets the quote plan for given execution logic
        /// </summary>        
        public abstract PriceQuotes[] GetExecutionPlan(ExecutionPlanLog log = null);            
    }
}
