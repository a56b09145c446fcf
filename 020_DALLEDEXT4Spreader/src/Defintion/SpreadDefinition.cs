/*
 * Describes one custom strategy: its identity, its legs, how its markets are generated and how its
 * price is quoted from the legs. It also owns a reverse strategy and pricing parameters as child
 * objects. The legs drive the derived parts. StrategyFormula is built from their operators, sides,
 * brackets and multipliers unless an override is set. StrategyOperations is a cached one-per-leg
 * list, rebuilt when its count drifts from the legs. ValidateSpread checks the legs, Copy clones
 * the whole tree under a new id, and ToXML renders it as a Spread element. Equals compares the
 * strategy id alone.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Text;
using System.Xml;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Spreader.Defintion
{
    /// <summary>
    /// A custom strategy: its legs, how its markets are generated from the leg contracts, how its
    /// price is quoted from the leg prices, and its reverse strategy. Saved as a Spread element
    /// with Leg children (see Spreader.SaveSpreaderSettings).
    /// </summary>
    [Configurable("Strategy Definition")]
    public class SpreadDefinition : IConfigurable
    {
        /// <summary>
        /// Fixed at construction and the only field Equals and GetHashCode use; Copy is how a
        /// definition gets a different id.
        /// </summary>
        private readonly string mSyntheticID;
        private string mDescription = string.Empty;
        private string mSpreadGroup = "SYN";
        private bool mEnabled = true;
        private StrategyTemplate mTemplate = StrategyTemplate.None;
        private StrategyCreation mCreation = StrategyCreation.New;
        private MarketGeneration mMarketGeneration = MarketGeneration.AdjacentExpiries;
        private QuotationMethod mQuotationMethod = QuotationMethod.Price;
        private QuotationPricing mQuotationPricing = QuotationPricing.Decimal;
        private TradeMatching mTradeMatching = TradeMatching.TimeAndQuantity;
        private bool mCreateTrades = true;
        private bool mPricingTrigger = false;
        private bool mEnabledAdvancedPricing = false;
        private string mStrategyFormula = string.Empty;
        private bool mStrategyFormulaOverride = false;
        /// <summary>
        /// Child objects owned by this definition; Copy copies both rather than sharing them.
        /// </summary>
        private QuotationPricingDefinition moQuotationPricingParameters = new QuotationPricingDefinition();
        private BackoutStrategyDefinition moBackoutStrategy = new BackoutStrategyDefinition();
        /// <summary>
        /// A read-only reference to a mutable list. Legs hands it out, and only AddLeg also sets a
        /// leg's owner.
        /// </summary>
        private readonly List<SpreadLegDefinition> mLegs = new List<SpreadLegDefinition>();
        /// <summary>
        /// Cached pricing operations; BuildSpreadDefinitionOperations replaces this list rather
        /// than editing it.
        /// </summary>
        private List<SpreadDefinitionOperation> mStrategyOperations = new List<SpreadDefinitionOperation>();
        /// <summary>
        /// Identity for the configuration grid only, new for each instance and separate from
        /// SyntheticID.
        /// </summary>
        private string mConfigID = Guid.NewGuid().ToString();

        public SpreadDefinition(string id)
        {
            mSyntheticID = id;
        }

        #region Identity

        /// <summary>The strategy id; also the contract id of its spreader contract.</summary>
        public string SyntheticID { get { return mSyntheticID; } }

        [PropertyConfig("Description", "Name of the strategy.")]
        [SpreadChange(SpreadChange.MarketDetails)]
        public string Description
        {
            get { return mDescription; }
            // Null is stored as empty, so ObjectName and ToXML never see null here.
            set { mDescription = value ?? string.Empty; }
        }

        /// <summary>The spreader exchange the strategy belongs to ("SYN" by default).</summary>
        public string SpreadGroup
        {
            get { return mSpreadGroup; }
            set { mSpreadGroup = value; }
        }

        /// <summary>False once deleted while it still has orders or positions.</summary>
        public bool Enabled
        {
            get { return mEnabled; }
            set { mEnabled = value; }
        }

        public StrategyTemplate Template
        {
            get { return mTemplate; }
            set { mTemplate = value; }
        }

        public StrategyCreation Creation
        {
            get { return mCreation; }
            set { mCreation = value; }
        }

        #endregion

        #region Markets and pricing

        [SpreadChange(SpreadChange.Markets, ApplyRecursively = true)]
        public List<SpreadLegDefinition> Legs { get { return mLegs; } }

        [SpreadChange(SpreadChange.Markets)]
        public MarketGeneration MarketGeneration
        {
            get { return mMarketGeneration; }
            set { mMarketGeneration = value; }
        }

        [PropertyConfig("Quotation Method", "How the strategy price is made from the leg prices: Price (sum of the leg prices by leg side), NetChange (sum of the leg net changes), Ratio or Product.")]
        [SpreadChange(SpreadChange.MarketDefinition)]
        public QuotationMethod QuotationMethod
        {
            get { return mQuotationMethod; }
            set { mQuotationMethod = value; }
        }

        [PropertyConfig("Quotation Pricing", "The units each leg price is converted to before the legs are combined: Cash, Decimal, Yield or ClearingDecimal.")]
        [SpreadChange(SpreadChange.MarketDefinition)]
        public QuotationPricing QuotationPricing
        {
            get { return mQuotationPricing; }
            set { mQuotationPricing = value; }
        }

        [SpreadChange(SpreadChange.MarketDefinition, ApplyRecursively = true)]
        public QuotationPricingDefinition QuotationPricingParameters
        {
            get { return moQuotationPricingParameters; }
            set { moQuotationPricingParameters = value; }
        }

        [PropertyConfig("Advanced Pricing", "Enables leg operators, leg brackets and the strategy formula.")]
        [SpreadChange(SpreadChange.MarketDefinition)]
        public bool EnabledAdvancedPricing
        {
            get { return mEnabledAdvancedPricing; }
            set { mEnabledAdvancedPricing = value; }
        }

        [PropertyConfig("Pricing Trigger", "Raises a pricing event when a working strategy order's price is reached.")]
        [SpreadChange(SpreadChange.Execution)]
        public bool PricingTrigger
        {
            get { return mPricingTrigger; }
            set { mPricingTrigger = value; }
        }

        [PropertyConfig("Trade Matching", "How leg trades are matched into implied strategy trades: by time and quantity, or by the most recent leg.")]
        [SpreadChange(SpreadChange.MarketDefinition)]
        public TradeMatching TradeMatching
        {
            get { return mTradeMatching; }
            set { mTradeMatching = value; }
        }

        [PropertyConfig("Create Trades", "Whether implied strategy trades are made from the leg trades.")]
        [SpreadChange(SpreadChange.MarketDefinition)]
        public bool CreateTrades
        {
            get { return mCreateTrades; }
            set { mCreateTrades = value; }
        }

        /// <summary>
        /// The arithmetic formula of the strategy. Built from the legs unless overridden.
        /// </summary>
        [SpreadChange(SpreadChange.MarketDefinition)]
        public string StrategyFormula
        {
            // The stored formula is used only when the override flag is on and the text is not
            // empty. Otherwise the formula is rebuilt from the legs on each read. Setting a
            // formula does not turn the override on.
            get { return mStrategyFormulaOverride && !string.IsNullOrEmpty(mStrategyFormula) ? mStrategyFormula : BuildStrategyFormula(); }
            set { mStrategyFormula = value ?? string.Empty; }
        }

        public bool StrategyFormulaOverride
        {
            get { return mStrategyFormulaOverride; }
            set { mStrategyFormulaOverride = value; }
        }

        /// <summary>The legs in pricing order, built by BuildSpreadDefinitionOperations.</summary>
        public List<SpreadDefinitionOperation> StrategyOperations
        {
            get
            {
                // Rebuilt only when the counts differ, as after AddLeg or on a fresh copy whose
                // list starts empty. A change to a leg that keeps the count keeps the cached list
                // until BuildSpreadDefinitionOperations is called.
                if (mStrategyOperations.Count != mLegs.Count)
                    BuildSpreadDefinitionOperations();
                return mStrategyOperations;
            }
        }

        [SpreadChange(SpreadChange.Execution, ApplyRecursively = true)]
        public BackoutStrategyDefinition BackoutStrategy
        {
            get { return moBackoutStrategy; }
            set { moBackoutStrategy = value; }
        }

        #endregion

        #region Legs and operations

        public void AddLeg(SpreadLegDefinition leg)
        {
            // The leg is tied to this definition before it joins the list.
            leg.OwnerStrategy = this;
            mLegs.Add(leg);
        }

        /// <summary>
        /// Builds the operation list the associative pricer walks: one operation per leg, in leg
        /// order, each with its leg index.
        /// </summary>
        public void BuildSpreadDefinitionOperations()
        {
            List<SpreadDefinitionOperation> operations = new List<SpreadDefinitionOperation>();
            for (int i = 0; i < mLegs.Count; i++)
                operations.Add(new SpreadDefinitionOperation(mLegs[i], i));
            // The new list replaces the old one, so a list a caller already holds is left
            // unchanged.
            mStrategyOperations = operations;
        }

        /// <summary>
        /// Builds text such as L1 - 2*L2 from the legs in order, naming each leg L plus its 1-based
        /// position.
        /// </summary>
        private string BuildStrategyFormula()
        {
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < mLegs.Count; i++)
            {
                SpreadLegDefinition leg = mLegs[i];
                string op;
                switch (leg.LegOperator)
                {
                    case PricingOperator.Multiplication:
                        op = "*";
                        break;
                    case PricingOperator.Division:
                        op = "/";
                        break;
                    // A leg without a multiply or divide operator takes the quotation method's
                    // operator: / for Ratio, * for Product. Otherwise it uses its side, - for a
                    // sell and + for anything else.
                    default:
                        if (mQuotationMethod == QuotationMethod.Ratio)
                            op = "/";
                        else if (mQuotationMethod == QuotationMethod.Product)
                            op = "*";
                        else
                            op = leg.LegSide == BuySell.Sell ? "-" : "+";
                        break;
                }
                // The first leg writes its operator only when it is -, with no spaces; later legs
                // write it with spaces. Example, Price method: buy L1 and sell L2 with multiplier
                // 2 give L1 - 2*L2. A sell first leg gives -L1 + L2. A first leg marked
                // Multiplication shows no operator.
                if (i > 0 || op == "-")
                    sb.Append(i > 0 ? " " + op + " " : op);
                if (leg.LegBracket == AssociativeOperator.Open)
                    sb.Append("(");
                // Printed with invariant culture and at most eight decimals, trailing zeros
                // dropped: 1.50 becomes 1.5*. A multiplier of exactly one prints nothing.
                if (leg.LegMultiplier != decimal.One)
                    sb.Append(leg.LegMultiplier.ToString("0.########", CultureInfo.InvariantCulture) + "*");
                sb.Append("L" + (i + 1).ToString());
                // Brackets wrap only their own leg's token, so Open on L2 and Close on L3 give L1
                // + (L2 - L3).
                if (leg.LegBracket == AssociativeOperator.Close)
                    sb.Append(")");
            }
            return sb.ToString();
        }

        #endregion

        #region Validation

        /// <summary>
        /// Empty when the definition is valid, else the reason it is not.
        /// </summary>
        public string Validate
        {
            get
            {
                // Only SequentialCalendars generation passes true, which relaxes the check on
                // repeated contracts without a market.
                SpreadDefinitionValidationResult result = ValidateSpread(this, mMarketGeneration == MarketGeneration.SequentialCalendars);
                if (result == SpreadDefinitionValidationResult.Success)
                    return "";
                // The failing result's text is the Description attribute on its enum member, found
                // by reflection; a member without one falls back to its name.
                FieldInfo fi = typeof(SpreadDefinitionValidationResult).GetField(result.ToString());
                DescriptionAttribute attr = fi == null ? null : (DescriptionAttribute)Attribute.GetCustomAttribute(fi, typeof(DescriptionAttribute));
                return attr != null ? attr.Description : result.ToString();
            }
        }

        /// <summary>
        /// Checks the legs of a definition. Sequential calendars pair the expiries of two legs of
        /// the same contract, so for them legs on one contract without a fixed market are valid.
        /// </summary>
        public static SpreadDefinitionValidationResult ValidateSpread(SpreadDefinition def, bool pbSequentialCalendars)
        {
            // Checks run in this order and the first failure is returned: no legs; then, for each
            // leg, a missing exchange or contract and clashes with earlier legs; then brackets;
            // then the market-details leg.
            if (def == null || def.Legs.Count == 0)
                return SpreadDefinitionValidationResult.NoLegs;

            int openBrackets = 0;
            int closeBrackets = 0;
            for (int i = 0; i < def.Legs.Count; i++)
            {
                SpreadLegDefinition leg = def.Legs[i];
                if (string.IsNullOrEmpty(leg.ExchangeID) || string.IsNullOrEmpty(leg.ContractID))
                    return SpreadDefinitionValidationResult.LegMarketMissing;

                for (int j = 0; j < i; j++)
                {
                    SpreadLegDefinition other = def.Legs[j];
                    // A leg with a market clashes with an earlier leg only on the same exchange,
                    // contract and market.
                    if (!string.IsNullOrEmpty(leg.MarketID))
                    {
                        if (leg.MarketID == other.MarketID && leg.ExchangeID == other.ExchangeID && leg.ContractID == other.ContractID)
                            return SpreadDefinitionValidationResult.LegsWithSameMarket;
                    }
                    else if (!pbSequentialCalendars && string.IsNullOrEmpty(other.MarketID) &&
                             leg.ExchangeID == other.ExchangeID && leg.ContractID == other.ContractID)
                    {
                        // Two legs without a market on the same exchange and contract fail under
                        // adjacent expiries but pass under sequential calendars. A market-less leg
                        // that follows a leg with a market is not compared with it here.
                        return SpreadDefinitionValidationResult.LegsWithSameMarketForContractId;
                    }
                }

                if (leg.LegBracket == AssociativeOperator.Open)
                    openBrackets++;
                else if (leg.LegBracket == AssociativeOperator.Close)
                    closeBrackets++;
            }

            // Brackets are checked only with advanced pricing, and only the numbers of opens and
            // closes are compared, not their order.
            if (def.EnabledAdvancedPricing && openBrackets != closeBrackets)
                return SpreadDefinitionValidationResult.LegBracketsUnbalanced;

            // A value equal to the leg count passes; only a larger one fails.
            if (def.QuotationPricingParameters.Leg > def.Legs.Count)
                return SpreadDefinitionValidationResult.InvalidMarketDetailsLeg;

            return SpreadDefinitionValidationResult.Success;
        }

        #endregion

        #region Copy and text

        /// <summary>A copy of the definition and its legs under another id.</summary>
        public SpreadDefinition Copy(string psNewSyntheticID)
        {
            // The new id goes through the constructor, and the config id is new from the field
            // initializer.
            SpreadDefinition def = new SpreadDefinition(psNewSyntheticID);
            def.mDescription = mDescription;
            def.mSpreadGroup = mSpreadGroup;
            def.mEnabled = mEnabled;
            // A copy is marked Cloned with no template, whatever the source had.
            def.mTemplate = StrategyTemplate.None;
            def.mCreation = StrategyCreation.Cloned;
            def.mMarketGeneration = mMarketGeneration;
            def.mQuotationMethod = mQuotationMethod;
            def.mQuotationPricing = mQuotationPricing;
            def.mTradeMatching = mTradeMatching;
            def.mCreateTrades = mCreateTrades;
            def.mPricingTrigger = mPricingTrigger;
            def.mEnabledAdvancedPricing = mEnabledAdvancedPricing;
            def.mStrategyFormula = mStrategyFormula;
            def.mStrategyFormulaOverride = mStrategyFormulaOverride;
            // Child objects and legs are copied, not shared, and each leg is copied with the new
            // definition passed in. Operations are not copied, so StrategyOperations rebuilds them
            // on first read whenever there are legs, since the copy's empty list differs in count.
            def.moQuotationPricingParameters = moQuotationPricingParameters.Copy();
            def.moBackoutStrategy = moBackoutStrategy.Copy();
            foreach (SpreadLegDefinition leg in mLegs)
                def.mLegs.Add(leg.Copy(def));
            return def;
        }

        /// <summary>
        /// The definition as a Spread element with its Leg, BackOut and AdvancedPricing children,
        /// for the logs.
        /// </summary>
        public string ToXML()
        {
            XmlDocument doc = new XmlDocument();
            XmlElement spread = doc.CreateElement("Spread");
            doc.AppendChild(spread);
            // Explicit attributes are set first; SetValueAttributes skips names already present,
            // so these win over the reflected values.
            spread.SetAttribute("id", mSyntheticID);
            spread.SetAttribute("Description", mDescription);
            spread.SetAttribute("SpreadGroup", mSpreadGroup);
            spread.SetAttribute("Template", mTemplate.ToString());
            spread.SetAttribute("MarketGeneration", mMarketGeneration.ToString());
            spread.SetAttribute("QuotationMethod", mQuotationMethod.ToString());
            spread.SetAttribute("QuotationPricing", mQuotationPricing.ToString());
            spread.SetAttribute("TradeMatching", mTradeMatching.ToString());
            spread.SetAttribute("CreateTrades", mCreateTrades.ToString());
            spread.SetAttribute("PricingTrigger", mPricingTrigger.ToString());
            spread.SetAttribute("EnabledAdvancedPricing", mEnabledAdvancedPricing.ToString());
            // Writes the effective formula from the getter, built or overridden, not the raw
            // stored text.
            spread.SetAttribute("StrategyFormula", StrategyFormula);
            spread.SetAttribute("StrategyFormulaOverride", mStrategyFormulaOverride.ToString());
            foreach (SpreadLegDefinition leg in mLegs)
            {
                XmlElement el = doc.CreateElement("Leg");
                el.SetAttribute("ExchangeID", leg.ExchangeID);
                el.SetAttribute("ContractID", leg.ContractID);
                // A leg without a market gets no MarketID attribute.
                if (!string.IsNullOrEmpty(leg.MarketID))
                    el.SetAttribute("MarketID", leg.MarketID);
                SetValueAttributes(leg, el);
                spread.AppendChild(el);
            }
            XmlElement backout = doc.CreateElement("BackOut");
            SetValueAttributes(moBackoutStrategy, backout);
            spread.AppendChild(backout);
            XmlElement pricing = doc.CreateElement("AdvancedPricing");
            SetValueAttributes(moQuotationPricingParameters, pricing);
            spread.AppendChild(pricing);
            // Returns the element's markup only, without an XML declaration.
            return spread.OuterXml;
        }

        private static void SetValueAttributes(object o, XmlElement el)
        {
            foreach (PropertyInfo pi in o.GetType().GetProperties())
            {
                // Skips indexers, read-only properties and names already written.
                if (pi.GetIndexParameters().Length != 0 || !pi.CanWrite || el.HasAttribute(pi.Name))
                    continue;
                object val = pi.GetValue(o, null);
                // Only value-type values such as numbers, bools and enums are written, formatted
                // with invariant culture. Strings and objects, null included, are left out.
                if (val != null && val.GetType().IsValueType)
                    el.SetAttribute(pi.Name, Convert.ToString(val, CultureInfo.InvariantCulture));
            }
        }

        /// <summary>
        /// Two definitions are the same strategy when their ids match, so an edited copy of a
        /// strategy still owns the same legs (see SpreadLegDefinition.OwnerStrategy).
        /// </summary>
        public override bool Equals(object obj)
        {
            SpreadDefinition def = obj as SpreadDefinition;
            // Only the ids are compared, so two definitions with null ids are equal.
            return def != null && string.Equals(def.mSyntheticID, mSyntheticID);
        }

        public override int GetHashCode()
        {
            // A null id hashes to 0, in line with Equals on ids.
            return mSyntheticID == null ? 0 : mSyntheticID.GetHashCode();
        }

        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            // One line: the description, the id in parentheses, the quotation method and pricing,
            // the generation mode, then each leg's own text after L1:, L2: and so on.
            sb.Append(mDescription + " (" + mSyntheticID + ") " + mQuotationMethod + "/" + mQuotationPricing + " " + mMarketGeneration);
            for (int i = 0; i < mLegs.Count; i++)
                sb.Append(" L" + (i + 1) + ": " + mLegs[i]);
            return sb.ToString();
        }

        #endregion

        #region IConfigurable

        /// <summary>
        /// An empty description shows as Strategy.
        /// </summary>
        public string ObjectName { get { return string.IsNullOrEmpty(mDescription) ? "Strategy" : mDescription; } }
        public string ObjectId { get { return mConfigID; } }
        public string Category { get { return "Strategy"; } }

        /// <summary>
        /// Returns false for every property name, as IsEnabled below returns true for every one.
        /// </summary>
        public bool FilterProperty(string propertyname)
        {
            return false;
        }

        public bool IsEnabled(string propertyname)
        {
            return true;
        }

        #endregion
    }
}
