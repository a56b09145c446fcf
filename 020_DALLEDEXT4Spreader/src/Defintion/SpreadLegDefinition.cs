/*
 * Holds one leg of a spread: which exchange and contract it trades, an optional fixed market, its
 * side, ratio and price multiplier, its pricing operator and bracket, and the execution tuning
 * used when its orders are sent (slop, payup, order types, snipe volume, full-volume waiting and
 * expired-order iterations). Each setting is a plain field behind a property, and attributes on
 * those properties describe it to a configuration editor. FilterProperty ties the operator and
 * bracket settings to the owning spread's advanced pricing flag. Copy, Equals, GetHashCode and
 * ToString each walk the same set of settings, so a new field has to be added to all four to keep
 * copies equal to their source.
 */
using System;
using System.ComponentModel;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Spreader.Configuration.Editors;

namespace DALLEDEX.T4Spreader.Defintion
{
    /// <summary>
    /// Equality is by settings rather than identity: two legs with the same contract, market and
    /// tuning compare equal even when they belong to different spreads or carry different config
    /// IDs.
    /// </summary>
    [Configurable("Leg Definition")]
    public class SpreadLegDefinition : IConfigurable
    {
        /// <summary>
        /// Exchange and contract are readonly and set only by the constructors, so a leg can never
        /// be moved to another contract; a new instance is needed for that.
        /// </summary>
        private readonly string mExchangeID;
        private readonly string mContractID;
        /// <summary>
        /// Empty string when a constructor without a market id is used. It can later be replaced
        /// only through the MarketPickerValue setter, and ToString picks its format on whether it
        /// is null or empty.
        /// </summary>
        private string mMarketID;
        /// <summary>
        /// Defaults give a plain buy leg of one unit at full price weight, with the operator taken
        /// from the side and no bracket.
        /// </summary>
        private BuySell             mLegSide                = BuySell.Buy;
        private int                 mTradeRatio             = 1;
        private decimal             mLegMultiplier          = decimal.One;
        private PricingOperator     mLegOperator            = PricingOperator.LegSide;
        private AssociativeOperator mLegBracket             = AssociativeOperator.None;

        /// <summary>
        /// Both tick counts start at zero, so a new leg adds no price adjustment until configured.
        /// </summary>
        private int                 mSlopTicks              = 0;
        private int                 mPayupTicks             = 0;

        /// <summary>
        /// Starts at 1, which is also the lowest value the editor metadata allows.
        /// </summary>
        private double              mSnipeVolumeMultiplier  = 1;
        private int                 mSlopTicksBackOut       = 0;
        private StrategyOrderType   mStrategyOrderType      = StrategyOrderType.LimitIC;
        private StrategyOrderType   mStrategyOrderTypePayup = StrategyOrderType.LimitIC;

        private bool                mWaitForFullVolume      = false;
        private bool                mExpiredOrderIteration  = false;

        /// <summary>
        /// Null for legs built with the first two constructors. While it stays null, FilterProperty
        /// never reports a property as filtered.
        /// </summary>
        private SpreadDefinition    moOwnerStrategy         = null;
        /// <summary>
        /// A fresh GUID per instance, copies included. It serves only as ObjectId and is left out
        /// of Equals and GetHashCode, so equal legs still have distinct IDs.
        /// </summary>
        private string              mConfigID               = Guid.NewGuid().ToString();



        /// <summary>
        /// Ownerless leg with no fixed market; the owner can be attached later through
        /// OwnerStrategy.
        /// </summary>
        public SpreadLegDefinition(string exchid, string contractid)
        {
            mExchangeID = exchid;
            mContractID = contractid;
            mMarketID = string.Empty;
        }

        /// <summary>
        /// Ownerless leg pinned to a given market id.
        /// </summary>
        public SpreadLegDefinition(string exchid, string contractid, string marketid)
        {
            mExchangeID = exchid;
            mContractID = contractid;
            mMarketID = marketid;
        }

        /// <summary>
        /// Owned leg with no fixed market (market id set to empty string).
        /// </summary>
        public SpreadLegDefinition(SpreadDefinition poOwnerStrategy, string exchid, string contractid)
        {
            moOwnerStrategy = poOwnerStrategy;
            mExchangeID = exchid;
            mContractID = contractid;
            mMarketID = string.Empty;
        }

        /// <summary>
        /// Fullest constructor; Copy goes through it so that owner, exchange, contract and market
        /// all carry over in one step.
        /// </summary>
        public SpreadLegDefinition(SpreadDefinition poOwnerStrategy, string exchid, string contractid, string marketid)
        {
            moOwnerStrategy = poOwnerStrategy;
            mExchangeID = exchid;
            mContractID = contractid;
            mMarketID = marketid;
        }

        /// <summary>
        /// Builds an independent leg with every setting duplicated and a new config ID. Passing
        /// null keeps the current owner, so a copy cannot be detached this way; passing another
        /// spread re-parents the copy, for example when a whole spread is duplicated. The result
        /// compares equal to the source because Equals ignores owner and ID.
        /// </summary>
        public SpreadLegDefinition Copy(SpreadDefinition poOwnerStrategy = null)
        {
            SpreadLegDefinition    leg = new SpreadLegDefinition(poOwnerStrategy == null ? this.moOwnerStrategy: poOwnerStrategy, this.mExchangeID, this.mContractID, this.mMarketID);
            // These assignments must list every tunable field; a field missed here would reset to
            // its default in the copy and make the copy unequal to its source.
            leg.mLegSide = this.mLegSide;
            leg.mTradeRatio = this.mTradeRatio;
            leg.mLegMultiplier = this.mLegMultiplier;
            leg.mSlopTicks = this.mSlopTicks;
            leg.mPayupTicks = this.mPayupTicks;
            leg.mStrategyOrderType = this.mStrategyOrderType;
            leg.mStrategyOrderTypePayup = this.mStrategyOrderTypePayup;
            leg.mSnipeVolumeMultiplier = this.mSnipeVolumeMultiplier;
            leg.mSlopTicksBackOut = this.mSlopTicksBackOut;
            leg.mWaitForFullVolume = this.mWaitForFullVolume;
            leg.mExpiredOrderIteration = this.mExpiredOrderIteration;
            leg.mLegOperator = this.mLegOperator;
            leg.mLegBracket = this.mLegBracket;
            return leg;
        }

        /// <summary>
        /// Read-only, as the field is fixed at construction.
        /// </summary>
        [SpreadChange(SpreadChange.Markets)]
        public string ExchangeID
        {
            get
            {
                return mExchangeID;
            }
        }

        [SpreadChange(SpreadChange.Markets)]
        public string ContractID
        {
            get
            {
                return mContractID;
            }
        }

        /// <summary>
        /// No setter here; the market id changes only through MarketPickerValue.
        /// </summary>
        [SpreadChange(SpreadChange.Markets)]
        public string MarketID
        {
            get
            {
                return mMarketID;
            }
        }

        /// <summary>
        /// Settable after construction, so a leg can be attached to a spread after being built; the
        /// value decides what FilterProperty reports.
        /// </summary>
        [SpreadChange(SpreadChange.Markets)]
        public SpreadDefinition OwnerStrategy
        {
            get
            {
                return moOwnerStrategy;
            }
            set
            {
                moOwnerStrategy = value;
            }
        }

        [PropertyConfig("Fixed Market (optional)", "Optional fixed market for this leg. This is useful when creating specialized spreads.")]
        public MarketPickerEditor.MarketPickerValue MarketPickerValue
        {
            // A new picker value is built on each read from the current exchange, contract and
            // market.
            get
            {
                return new MarketPickerEditor.MarketPickerValue(mExchangeID, mContractID, mMarketID);
            }
            // Only the market id is taken from the picked value; its exchange and contract are
            // ignored, so the leg keeps the contract it was built with whatever the picker holds.
            set
            {
                this.mMarketID = value.MarketID;
            }
        }

        [PropertyConfig("Leg Side", "Whether this leg is bought or sold relative to the spread (for Price and NetChange quotation methods). For Ratio strategies, LegSide selects bid/offer leg matching for the strategy quote computation.")]
        [SpreadChange(SpreadChange.MarketDefinition)]
        public BuySell LegSide
        {
            get
            {
                return mLegSide;
            }
            set
            {
                mLegSide = value;
            }
        }

        /// <summary>
        /// The 1 to 100000 range lives only in the editor metadata; the setter stores any int, so
        /// code that assigns directly is not bounded by it.
        /// </summary>
        [PropertyConfig("Trade Ratio", "How many units of this leg should be bought/sold for a single spread trade.", MinValue = 1, MaxValue = 100000)]
        [SpreadChange(SpreadChange.MarketDefinition)]
        public int TradeRatio
        {
            get
            {
                return mTradeRatio;
            }
            set
            {
                mTradeRatio = value;
            }
        }

        /// <summary>
        /// Decimal keeps exact values for multipliers with up to the eight displayed decimals; the
        /// metadata sets a lower bound of zero and no upper bound.
        /// </summary>
        [PropertyConfig("Leg Price Multiplier", "Multiplier to apply to this leg's price when computing the spread quotation.", MinValue = 0, DisplayDecimals = 8)]
        [SpreadChange(SpreadChange.MarketDefinition)]
        public decimal LegMultiplier
        {
            get
            {
                return mLegMultiplier;
            }
            set
            {
                mLegMultiplier = value;
            }
        }

        /// <summary>
        /// Unlike payup and back-out slop, this one may be negative down to -10000 per its
        /// metadata.
        /// </summary>
        [PropertyConfig("Leg Slop", "Number of ticks to trade through to improve chances of getting a fill on the leg.", MinValue = -10000, MaxValue = 10000)]
        [SpreadChange(SpreadChange.MarketDefinition)]
        [UserRole("Strategy")]
        public int SlopTicks
        {
            get
            {
                return mSlopTicks;
            }
            set
            {
                mSlopTicks = value;
            }
        }

        /// <summary>
        /// Editor metadata limits this to zero or more.
        /// </summary>
        [PropertyConfig("Leg Payup", "Number of ticks to trade up on a leaning leg in order to improve chances of filling it.", MinValue = 0, MaxValue = 10000)]
        [SpreadChange(SpreadChange.MarketDefinition)]
        [UserRole("Strategy")]
        [UserLevel(ConfigUserLevel.Developer)]
        public int PayupTicks
        {
            get
            {
                return mPayupTicks;
            }
            set
            {
                mPayupTicks = value;
            }
        }

        [PropertyConfig("Leg Order Type",
@"The order type used for this leg orders when submitting to the market.<p></p>
<u><b>LimitIC</b></u>: Submits this leg order as a <u>Limit</u> order and a <u>ImmediateAndCancel</u> (IC) time type. (Default. Recommended.)<p></p>
<u><b>Limit</b></u>: Submits this leg order as a <u>Limit</u> order and a <u>Normal</u> time type. If the leg market moves, this limit leg order may not be filled promptly and may even work the market indefinitely. In such case, the strategy order will remain working even if the strategy order is displayed as having met the market. Other legs of the strategy could also be filled leading to an unbalanced strategy.<p></p>
<u><b>Market</b></u>: Submits this leg order as a <u>Market</u> order and a <u>Normal</u> time type. A strategy with a Market order type in any of its legs is effectively a Strategy Market order even if other legs use a LimitIC (or Limit) order type. Having a LimitIC (or Limit) on a leg, just fixes the submit price of that specific leg but *not* the submit price of legs with a market order type. Per a leg market order type, strategy fills may not meet the submit limit price of the strategy order. The Market order type can be used to enter a leg market that is not transacted promptly with the LimitIC or Limit order types.")]
        [SpreadChange(SpreadChange.MarketDefinition)]
        [UserRole("Strategy")]
        public StrategyOrderType OrderType
        {
            get
            {
                return mStrategyOrderType;
            }
            set
            {
                mStrategyOrderType = value;
            }
        }

        [PropertyConfig("Leg Order Type Payup",
@"The order type used for this leg orders when submitting to the market under a payup condition.<p></p>
<u><b>LimitIC</b></u>: Submits this leg order as a <u>Limit</u> order and a <u>ImmediateAndCancel</u> (IC) time type. (Default. Recommended.)<p></p>
<u><b>Limit</b></u>: Submits this leg order as a <u>Limit</u> order and a <u>Normal</u> time type. If the leg market moves, this limit leg order may not be filled promptly and may even work the market indefinitely. In such case, the strategy order will remain working even if the strategy order is displayed as having met the market. Other legs of the strategy could also be filled leading to an unbalanced strategy.<p></p>
<u><b>Market</b></u>: Submits this leg order as a <u>Market</u> order and a <u>Normal</u> time type. A strategy with a Market order type in any of its legs is effectively a Strategy Market order even if other legs use a LimitIC (or Limit) order type. Having a LimitIC (or Limit) on a leg, just fixes the submit price of that specific leg but *not* the submit price of legs with a market order type. Per a leg market order type, strategy fills may not meet the submit limit price of the strategy order. The Market order type can be used to enter a leg market that is not transacted promptly with the LimitIC or Limit order types.")]
        [SpreadChange(SpreadChange.MarketDefinition)]
        [UserRole("Strategy")]
        [UserLevel(ConfigUserLevel.Developer)]
        public StrategyOrderType OrderTypePayup
        {
            get
            {
                return mStrategyOrderTypePayup;
            }
            set
            {
                mStrategyOrderTypePayup = value;
            }
        }

        /// <summary>
        /// Stored as double, so Equals and GetHashCode compare it with double semantics rather than
        /// decimal.
        /// </summary>
        [PropertyConfig("Snipe Volume Multiplier", "Adjusts the volume margin that must be available in this leg before the initial snipe is attempted on the order.", MinValue = 1, MaxValue = 1000, DisplayDecimals = 1)]
        [SpreadChange(SpreadChange.MarketDefinition)]
        [UserRole("Strategy")]
        public double SnipeVolumeMultiplier
        {
            get
            {
                return mSnipeVolumeMultiplier;
            }
            set
            {
                mSnipeVolumeMultiplier = value;
            }
        }

        /// <summary>
        /// Separate from SlopTicks and bounded at zero or above per its metadata.
        /// </summary>
        [PropertyConfig("Reverse Strategy Leg Slop", "Number of ticks to trade through to improve chances of getting a fill on a reverse strategy leg order.", MinValue = 0, MaxValue = 10000)]
        [SpreadChange(SpreadChange.MarketDefinition)]
        [UserRole("Strategy")]
        public int SlopTicksBackOut
        {
            get
            {
                return mSlopTicksBackOut;
            }
            set
            {
                mSlopTicksBackOut = value;
            }
        }

        [PropertyConfig("Wait For Full Volume",
@"Whether the leg volume must be available before attempting a snipe.<p>The strategy order will <u>remain working (waiting for full volume)</u> until the market avails the full volume required for all legs (marked for full volume). Upon depth updating, the Custom Strategies submits the strategy's leg orders only when the full volume condition is met. If full volume is not achieved while the strategy order is working, the order will need to be cancelled manually. Snipe Volume Multiplier is not active when this parameter is set.")]
        [SpreadChange(SpreadChange.MarketDefinition)]
        [UserRole("Strategy")]
        public bool WaitForFullVolume
        {
            get
            {
                return mWaitForFullVolume;
            }
            set
            {
                mWaitForFullVolume = value;
            }
        }

        [PropertyConfig("Expired Order Iterations",
@"Whether iterations are activated when an expired order is encountered in this leg resulting in an unbalanced strategy.<p>Expired Order Iterations attempt to balance a strategy when a leg order is expired (e.g. per the exchange not meeting immediate time type). <p>The strategy order will <u>remain working</u> while iterations are performed. Upon depth updating of all legs, the strategy market will be tracked to find conditions when the expired leg order could be re-submitted. If Expired Order Iterations do not achieve balancing conditions (with a minimum of 3 unsuccessful attempts), the strategy order will need to be cancelled manually.<p>Expired leg orders may remain unfilled and may result in an unbalanced strategy. The chances of getting filled (in an expired order leg) can best be improved by setting a 'Market' Leg Order Type or a Leg Slop.")]
        [SpreadChange(SpreadChange.MarketDefinition)]
        [UserRole("Strategy")]
        public bool ExpiredOrderIteration
        {
            get
            {
                return mExpiredOrderIteration;
            }
            set
            {
                mExpiredOrderIteration = value;
            }
        }

        /// <summary>
        /// Together with LegBracket this is reported as filtered by FilterProperty when the owning
        /// spread has advanced pricing switched off.
        /// </summary>
        [PropertyConfig("Leg Operator",
@"Arithmetic Operator to be applied by this leg.</p>
<u>LegSide</u>: Operator for this leg is determined by the LegSide parameter (Default). For spreading (Price and NetChange strategies), LegSide=Buy: Adds this leg price. LegSide=Sell: Substracts this leg price. For Product and Ratio strategies, it defaults to its corresponding operator (i.e. Multiplication or Division)</p>
<u>Multiplication</u>: Multiplies by the price of this leg.</p>
<u>Division</u>: Divides by the price of this leg.")]
        [SpreadChange(SpreadChange.MarketDefinition)]
        public PricingOperator LegOperator
        {
            get
            {
                return mLegOperator;
            }
            set
            {
                mLegOperator = value;
            }
        }

        [PropertyConfig("Leg Bracket", "Symbol used to group arithmetic calculations of leg operator (i.e. LegSide, Multiplication and Division).</p>" +
        "<u>Open</u>: Opens bracket on this leg </p>" +
        "<u>Close</u>: Closes bracket on this leg.</p>" +
        "<u>None</u>: No bracket (Default)")]
        [SpreadChange(SpreadChange.MarketDefinition)]
        public AssociativeOperator LegBracket
        {
            get
            {
                return mLegBracket;
            }
            set
            {
                mLegBracket = value;
            }
        }

        #region IConfigurable

        /// <summary>
        /// Looks the contract up in the host's market data on every read, so the name follows
        /// whatever the host currently knows; when no contract is found the generic text "Leg" is
        /// returned.
        /// </summary>
        public string ObjectName
        {
            get
            {
                var contract = Spreader.Host.MarketData.GetContract(mExchangeID, mContractID);
                // The cast to object forces a reference null check, bypassing any equality
                // operator the contract type may overload.
                if ((object)contract != null)
                    return contract.Display.Description(true);
                else
                    return "Leg";
            }
        }
        /// <summary>
        /// Stable for the life of the instance but different for each copy, as it comes from the
        /// GUID set at creation.
        /// </summary>
        public string ObjectId
        {
            get { return mConfigID; }
        }

        /// <summary>
        /// Constant for every leg, grouping all legs under one category.
        /// </summary>
        public string Category
        {
            get { return "Legs"; }
        }

        /// <summary>
        /// Returns true only for the LegOperator and LegBracket names, and only when an owner is
        /// set and its EnabledAdvancedPricing is false. For example, an ownerless leg returns false
        /// for LegOperator, as does an owned leg whose spread has advanced pricing on; any other
        /// property name always returns false.
        /// </summary>
        public bool FilterProperty(string propertyname)
        {
            if (propertyname == "LegOperator" || propertyname == "LegBracket")
            {
                if (moOwnerStrategy != null)
                {
                    if (moOwnerStrategy.EnabledAdvancedPricing == false)
                        return true;
                }
            }

            return false;
        }
        
        /// <summary>
        /// Every property is reported as enabled regardless of state.
        /// </summary>
        public bool IsEnabled(string propertyname)
        {
            return true;
        }
        #endregion
        /// <summary>
        /// Compares every tunable field plus exchange, contract and market, but not owner or config
        /// ID. Any type other than SpreadLegDefinition, and null, give false.
        /// </summary>
        public override bool Equals(object obj)
        {
            SpreadLegDefinition eq = obj as SpreadLegDefinition;
            if (eq == null)
                return false;

            // The non-short-circuit &= evaluates every comparison even after a mismatch; the
            // result is true only if all of them hold.
            bool      r = true;
            r &= mExchangeID.Equals(eq.mExchangeID);
            r &= mContractID.Equals(eq.mContractID);
            r &= mMarketID.Equals(eq.mMarketID);
            r &= mLegSide.Equals(eq.mLegSide);
            r &= mTradeRatio.Equals(eq.mTradeRatio);
            r &= mLegMultiplier.Equals(eq.mLegMultiplier);
            r &= mSlopTicks.Equals(eq.mSlopTicks);
            r &= mPayupTicks.Equals(eq.mPayupTicks);
            r &= mStrategyOrderType.Equals(eq.mStrategyOrderType);
            r &= mStrategyOrderTypePayup.Equals(eq.mStrategyOrderTypePayup);
            r &= mSnipeVolumeMultiplier.Equals(eq.mSnipeVolumeMultiplier);
            r &= mSlopTicksBackOut.Equals(eq.mSlopTicksBackOut);
            r &= mWaitForFullVolume.Equals(eq.mWaitForFullVolume);
            r &= mExpiredOrderIteration.Equals(eq.mExpiredOrderIteration);
            r &= mLegOperator.Equals(eq.mLegOperator);
            r &= mLegBracket.Equals(eq.mLegBracket);
            return r;
        }

        /// <summary>
        /// Combines the same fields as Equals, starting at 17 and multiplying by 23 at each step;
        /// the int arithmetic wraps silently in the default unchecked context. Since every setter
        /// changes a hashed field, a leg used as a dictionary key or set member must not be
        /// modified while stored.
        /// </summary>
        public override int GetHashCode()
        {
            int h = 17;
            h = h * 23 + mExchangeID.GetHashCode();
            h = h * 23 + mContractID.GetHashCode();
            h = h * 23 + mMarketID.GetHashCode();
            h = h * 23 + mLegSide.GetHashCode();
            h = h * 23 + mTradeRatio.GetHashCode();
            h = h * 23 + mLegMultiplier.GetHashCode();
            h = h * 23 + mSlopTicks.GetHashCode();
            h = h * 23 + mPayupTicks.GetHashCode();
            h = h * 23 + mStrategyOrderType.GetHashCode();
            h = h * 23 + mStrategyOrderTypePayup.GetHashCode();
            h = h * 23 + mSnipeVolumeMultiplier.GetHashCode();
            h = h * 23 + mSlopTicksBackOut.GetHashCode();
            h = h * 23 + mWaitForFullVolume.GetHashCode();
            h = h * 23 + mExpiredOrderIteration.GetHashCode();
            h = h * 23 + mLegOperator.GetHashCode();
            h = h * 23 + mLegBracket.GetHashCode();
            return h;
        }

        /// <summary>
        /// Produces a compact one-line summary of all settings. For exchange X, contract C, no
        /// market and default settings it gives "[E: X, C: C] Buy 1@x1 LegSide-None 1+0 2+0
        /// -LimitIC -LimitIC *1 0 False False", where 1+ is slop, 2+ is payup, the two minus fields
        /// are the order types and * is the snipe multiplier.
        /// </summary>
        public override string ToString()
        {
            // A null or empty market id selects the shorter format without the M: part; otherwise
            // every later placeholder index shifts up by one.
            if (string.IsNullOrEmpty(mMarketID))
                return string.Format(
                    "[E: {0}, C: {1}] {2} {3}@x{4} {5}-{6} 1+{7} 2+{8} -{9} -{10} *{11} {12} {13} {14}",
                    mExchangeID, 
                    mContractID, 
                    mLegSide, 
                    mTradeRatio, 
                    mLegMultiplier,
                    mLegOperator, 
                    mLegBracket,
                    mSlopTicks, 
                    mPayupTicks,
                    mStrategyOrderType,
                    mStrategyOrderTypePayup,
                    mSnipeVolumeMultiplier,
                    mSlopTicksBackOut,
                    mWaitForFullVolume,
                    mExpiredOrderIteration);
            else
                return string.Format(
                    "[E: {0}, C: {1}, M: {2}] {3} {4}@x{5} {6}-{7} 1+{8} 2+{9} -{10} -{11} *{12} {13} {14} {15}",
                    mExchangeID, 
                    mContractID, 
                    mMarketID,  
                    mLegSide, 
                    mTradeRatio, 
                    mLegMultiplier,
                    mLegOperator,
                    mLegBracket,  
                    mSlopTicks, 
                    mPayupTicks,
                    mStrategyOrderType,
                    mStrategyOrderTypePayup,
                    mSnipeVolumeMultiplier,
                    mSlopTicksBackOut,
                    mWaitForFullVolume,
                    mExpiredOrderIteration);
        }
    }
}
