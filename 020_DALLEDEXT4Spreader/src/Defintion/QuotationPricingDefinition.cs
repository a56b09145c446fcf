/*
 * Holds the settings that control how a spread strategy's quotes are priced and built, exposed to
 * a configuration grid through IConfigurable and PropertyConfig attributes. Each setting is a
 * plain get/set property over a private field, and every one is tagged with
 * SpreadChange.MarketDefinition. FilterProperty hides the three override properties unless the
 * method is Override, while IsEnabled leaves every property enabled. Copy, Equals and GetHashCode
 * all cover the same thirteen setting fields and leave out the configuration ID. As a result, a
 * copy compares equal to its source but reports a different ObjectId. ToString writes all thirteen
 * values into one line for display or logging.
 */
using System;
using System.Text;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Spreader.Configuration.Editors;

namespace DALLEDEX.T4Spreader.Defintion
{
    /// <summary>
    /// Quotation Pricing Definition class.
    /// </summary>
    [Configurable("Quotation Pricing Definition")]
    public class QuotationPricingDefinition : IConfigurable
    {
        #region Constructor

        /// <summary>
        /// Default constructor.
        /// </summary>
        public QuotationPricingDefinition() { }

        #endregion

        #region Private members

        /// <summary>
        /// Leg number, counted from 1, so the default of 1 selects the first leg. The MinValue of 1
        /// on the Leg property is declared only in the attribute; nothing in this class rejects 0
        /// or negative values.
        /// </summary>
        private int mPricingParametersLeg = 1;
        /// <summary>
        /// Auto is the default, so FilterProperty hides the three override properties until this is
        /// switched to Override.
        /// </summary>
        private PricingParametersMethod mPricingParametersMethod = PricingParametersMethod.Auto;
        /// <summary>
        /// The three override fields start as null, which the property descriptions treat as
        /// "blank" (use the leg's own value).
        /// </summary>
        private decimal? mTickValueOverride = null;
        private decimal? mMinPriceIncrementOverride = null;
        private decimal? mDecimalsOverrideOverride = null;
        private bool mPriceCodeDisabled = false;
        private bool mIncludeLegImpliedPrices = true;
        /// <summary>
        /// Default 0, which the Sampling Rate description calls asynchronous; the 0 to 20 range is
        /// declared only on the attribute.
        /// </summary>
        private int miSamplingRate = 0;

        private SubscriptionRateMethod menSubscriptionRate = SubscriptionRateMethod.Fast;
        /// <summary>
        /// Default of 50 ms, matching the value the property description recommends.
        /// </summary>
        private int miTradeMatchingInterval = 50;

        /// <summary>
        /// Set from a new GUID when each instance is created and never assigned again. Copy does
        /// not carry it over, and Equals and GetHashCode ignore it, so equal settings can still
        /// have different IDs.
        /// </summary>
        private string mConfigID = Guid.NewGuid().ToString();
        private bool mbEnableDueToSpreadMatching = false;
        /// <summary>
        /// Default of 1.0, so the quotation scale starts out with no change unless the user edits
        /// it.
        /// </summary>
        private double miQuotationScaleFactor = 1.0;
        private bool mbImpliedPriceInversion = false;
        #endregion

        #region IConfigurable Members

        /// <summary>
        /// Gets the name of the configurable object.
        /// </summary>
        public string ObjectName { get { return "Quotation Pricing"; } }

        /// <summary>
        /// Gets the ID of the configurable object settings.
        /// </summary>
        public string ObjectId { get { return mConfigID; } }
        #endregion

        #region Configurable Properties
        /// <summary>
        /// Gets the category name of the configurable object.
        /// </summary>
        public string Category
        {
            // Constant for every instance; the grid groups this object under this category name.
            get { return "Advanced Pricing"; }
        }

        /// <summary>
        /// Handle filtering of properties to show
        /// </summary>
        /// <param name="propertyname">property to filter</param>
        /// <returns>true - filter out (hide) property, false - show</returns>
        public bool FilterProperty(string propertyname)
        {
            // Returns true (hide) only when the method is not Override and the name is one of the
            // three override properties. For example, with Auto and "TickValueOverride" it returns
            // true; with Override it returns false for every name. Any other property name returns
            // false whatever the method. The names are matched as literal strings, so renaming one
            // of those properties requires updating this list.
            return (mPricingParametersMethod != PricingParametersMethod.Override &&
                        (propertyname == "TickValueOverride" ||
                        propertyname == "MinPriceIncrementOverride" ||
                        propertyname == "DecimalsOverride")); // Hide if price parameter method isn't overridden

        }

        /// <summary>
        /// Implement to allow toggling of properties in the settings grid as enabled/disabled.
        /// </summary>
        /// <param name="propertyname">Property name which toggle state to return.</param>
        /// <returns>True - property is enabled, False - property is disabled</returns>
        public bool IsEnabled(string propertyname)
        {
            // No property is ever disabled; only visibility changes, through FilterProperty.
            return true;
        }

        /// <summary>
        /// Pricing Parameters Leg
        /// </summary>
        [PropertyConfig("Price Parameters Leg", "Leg to use for the strategy's Price Parameters (i.e. TickValue, Numerator, Denominator). " +
            "</p><p>By default, the strategy automatically uses the price parameters of the first defined leg (i.e. Leg 1).",
            MinValue = 1)]
        [SpreadChangeAttribute(SpreadChange.MarketDefinition)]
        public int Leg
        {
            get { return mPricingParametersLeg; }
            // Stores any int as given, so values below the attribute's MinValue of 1 are kept if
            // set in code.
            set { mPricingParametersLeg = value; }
        }

        /// <summary>
        /// Pricing Parameters Method
        /// </summary>
        [PropertyConfig("Price Parameters Method",
            "The method to use to set up Price Parameters (i.e. TickValue, Numerator, Denominator) for the spread market. " +
            "</p><p>The <u>Auto</u> method indicates that the price parameters will be automatically selected from the defined Price Parameters Leg. " +
            "</p><p>The <u>Override</u> method allows the manual override of price parameters. The override price parameters are defaulted to -1. " +
            "If any override price parameter is not modified from -1, the corresponding price parameter from the selected Price Parameters Leg will be used.")]
        [SpreadChangeAttribute(SpreadChange.MarketDefinition)]
        public PricingParametersMethod PricingParametersMethod
        {
            get { return mPricingParametersMethod; }
            // Changing this value also changes what FilterProperty returns for the three override
            // properties.
            set { mPricingParametersMethod = value; }
        }

        /// <summary>
        /// Tick Value Override
        /// </summary>
        [PropertyConfig("Tick Value Override",
            "Override the spread market TickValue from the selected Price Parameter Leg." +
            "</p>A blank value indicates that the TickValue of the Price Parameters Leg will be used.",
            MinValue = 0, CustomEditor = "NullNumSpin", ValueIncrement = 1.000, DisplayDecimals=9)]
        [SpreadChangeAttribute(SpreadChange.MarketDefinition)]
        public decimal? TickValueOverride
        {
            get { return mTickValueOverride; }
            // Null is stored as is and means no override; the setter does not check the
            // attribute's MinValue of 0.
            set { mTickValueOverride = value; }
        }

        /// <summary>
        /// Minimum Price Increment Override
        /// </summary>
        [PropertyConfig("Minimum Price Increment Override",
            "Override the spread market Numerator from the selected Price Parameter Leg." +
            "</p>A blank value indicates that the Numerator of the Price Parameters Leg will be used.",
            MinValue = 0, CustomEditor = "NullNumSpin", ValueIncrement = 1.000, DisplayDecimals = 9)]
        [SpreadChangeAttribute(SpreadChange.MarketDefinition)]
        public decimal? MinPriceIncrementOverride
        {
            get { return mMinPriceIncrementOverride; }
            // Same null-means-no-override rule as TickValueOverride; ToString labels this value
            // "NumeratorOverride".
            set { mMinPriceIncrementOverride = value; }
        }

        /// <summary>
        /// Decimals Override
        /// </summary>
        [PropertyConfig("Decimals Override",
            "Override the number of decimal places are shown the spread market." +
            "</p>A blank value indicates that the Denominator of the Price Parameters Leg will be used.",
            MinValue = 0, MaxValue = 9, CustomEditor = "NullNumSpin", ValueIncrement = 1.000)]
        [SpreadChangeAttribute(SpreadChange.MarketDefinition)]
        public decimal? DecimalsOverride
        {
            get { return mDecimalsOverrideOverride; }
            // Stored in the field named mDecimalsOverrideOverride; ToString labels it
            // "DenominatorOverride". The attribute's 0 to 9 range is not checked here.
            set { mDecimalsOverrideOverride = value; }
        }

        /// <summary>
        /// PriceCode Disabled
        /// </summary>
        [PropertyConfig("PriceCode Disabled",
            "Enables/Disables Price Code conversions for formatting display prices." +
            "</p>By default, PriceCode is enabled to display prices in traditional form. When disabled for special cases " +
            "(e.g. yield calculations), the Numerator and Denominator overrides are used to control the price display.")]
        [SpreadChangeAttribute(SpreadChange.MarketDefinition)]
        public bool PriceCodeDisabled
        {
            get { return mPriceCodeDisabled; }
            set { mPriceCodeDisabled = value; }
        }

        /// <summary>
        /// Include Leg Implied Prices
        /// </summary>
        [PropertyConfig("Include Leg Implied Prices",
            "Whether to include implied prices from leg spreads into the leg outright bid and offer books. " +
            "Implied prices from an underlying leg market are only included if such leg supports trading implieds.")]
        [SpreadChangeAttribute(SpreadChange.MarketDefinition)]
        public bool IncludeLegImpliedPrices
        {
            get { return mIncludeLegImpliedPrices; }
            set { mIncludeLegImpliedPrices = value; }
        }

        /// <summary>
        /// Sampling Rate
        /// </summary>
        [PropertyConfig("Sampling Rate", 
            "The rate (in milliseconds) at which strategy quotes are built from the quotes of the underlying leg markets. " +
            "Minimum value = 0 ms. Maximum value = 20 ms. Default value = 0 ms (asynchronous).", MinValue = 0, MaxValue = 20, DisplayDecimals = 1)]
        [SpreadChangeAttribute(SpreadChange.MarketDefinition)]
        public int SamplingRate
        {
            get { return miSamplingRate; }
            // Accepts any int; the 0 to 20 ms limits live only in the PropertyConfig attribute.
            set { miSamplingRate = value; }
        }

        /// <summary>
        /// Subscription Rate
        /// </summary>
        [PropertyConfig("Subscription Rate",
            "Subscription rate of depth/trade updates for the strategy legs: " +
            "</p><p>Values allowed: " +
            "</p><u>Fast</u> (DepthBuffer.FastTrade) " +
            "</p><u>Normal</u> (DepthBuffer.SmartTrade)." +
            "</p><u>Slow</> (DepthBuffer.SlowTrade)." +
            "</p><p>Please note that FastTrade can lead to significant CPU requirements under fast markets.")]
        [SpreadChangeAttribute(SpreadChange.MarketDefinition)]
        public SubscriptionRateMethod SubscriptionRate
        {
            get { return menSubscriptionRate; }
            // Default Fast, set by the field initializer.
            set { menSubscriptionRate = value; }
        }

        /// <summary>
        /// Maximum time interval between adjacent leg trades, in ms
        /// </summary>
        [PropertyConfig("TradeMatching Interval",
            "Maximum time interval (in milliseconds) between adjacent leg trades in order to match a strategy trade. " +
            "Default and Recommended: 50 milliseconds. Minimum=1." +
            "</p><p>Please note a higher value will result in increased trade matching and more demanding cpu requirements.", MinValue = 1)]
        [SpreadChangeAttribute(SpreadChange.MarketDefinition)]
        public int TradeMatchingInterval
        {
            get { return miTradeMatchingInterval; }
            // The attribute's minimum of 1 is not enforced by this setter.
            set { miTradeMatchingInterval = value; }
        }


        /// <summary>
        /// Enable asynchronous trade matching (for charts) wth underlying trades from spreads
        /// </summary>
        [PropertyConfig("DueToSpread Matching",
            "When enabled, strategy trade matching (for charts and asynchronous trades) also includes implied leg trades from spreads. " +
            "Note that exchange-provided implied leg trade prices may be off market. " +
            "This may generate noise in charts. Default = Disabled.")]
        [SpreadChangeAttribute(SpreadChange.MarketDefinition)]
        public bool EnableDueToSpreadMatching
        {
            get { return mbEnableDueToSpreadMatching; }
            set { mbEnableDueToSpreadMatching = value; }
        }

        /// <summary>
        /// Factor to scale the implied prices by
        /// </summary>
        [PropertyConfig("Quotation Scale Factor",
            "Scale factor to be applied to the total implied price (from all legs). " +
            "This value affects the interval between adjacent display prices in the contract window. " +
            "It is equivalent to applying a leg multiplier to the strategy's first leg.",
            DisplayDecimals = 10)]
        [SpreadChangeAttribute(SpreadChange.MarketDefinition)]
        public double QuotationScaleFactor
        {
            get
            {
                return miQuotationScaleFactor;
            }
            set
            {
                // Stored without validation, so zero or negative factors are kept if assigned.
                miQuotationScaleFactor = value;
            }
        }

        /// <summary>
        /// Invert the quotations to be bid at offer prices and vice-versa
        /// </summary>
        [PropertyConfig("Implied Price Inversion",
            "When enabled, the total implied price (from all legs) is inverted. " +
            "This results in the inversion of the strategy Bid and Offer depth books. " +
            "Default = Disabled.")]
        [SpreadChangeAttribute(SpreadChange.MarketDefinition)]
        public bool ImpliedPriceInversion
        {
            get
            {
                return mbImpliedPriceInversion;
            }
            set
            {
                // Plain flag, default false from the field initializer.
                mbImpliedPriceInversion = value;
            }
        }

        #endregion

        #region Public methods

        /// <summary>
        /// Copies this instance.
        /// </summary>
        public QuotationPricingDefinition Copy()
        {
            // The new instance gets its own fresh GUID from the field initializer, and only the
            // thirteen setting fields are copied over. All of them are value types or nullable
            // value types, so later changes to either object do not affect the other.
            QuotationPricingDefinition instance = new QuotationPricingDefinition();
            instance.mPricingParametersLeg = mPricingParametersLeg;
            instance.mPricingParametersMethod = mPricingParametersMethod;
            instance.mTickValueOverride = mTickValueOverride;
            instance.mMinPriceIncrementOverride = mMinPriceIncrementOverride;
            instance.mDecimalsOverrideOverride = mDecimalsOverrideOverride;
            instance.mPriceCodeDisabled = mPriceCodeDisabled;
            instance.mIncludeLegImpliedPrices = mIncludeLegImpliedPrices;
            instance.miSamplingRate = miSamplingRate;
            instance.menSubscriptionRate = menSubscriptionRate;
            instance.miTradeMatchingInterval = miTradeMatchingInterval;
            instance.mbEnableDueToSpreadMatching = mbEnableDueToSpreadMatching;
            instance.miQuotationScaleFactor = miQuotationScaleFactor;
            instance.mbImpliedPriceInversion = mbImpliedPriceInversion;
            return instance;
        }

        /// <summary>
        /// Determines whether the specified <see cref="System.Object" /> is equal to this instance.
        /// </summary>
        /// <param name="obj">The <see cref="System.Object" /> to compare with this instance.</param>
        /// <returns>
        ///   <c>true</c> if the specified <see cref="System.Object" /> is equal to this instance; otherwise, <c>false</c>.
        /// </returns>
        public override bool Equals(object obj)
        {
            // The as-cast yields null for both a null argument and an object of another type, so
            // both cases return false.
            QuotationPricingDefinition instance = obj as QuotationPricingDefinition;
            if (instance == null)
            {
                return false;
            }

            // Each comparison is combined with &=, so all thirteen are evaluated, and the result
            // stays true only if every field matches. The fields compared here must stay in step
            // with those in Copy and GetHashCode, or copies would stop comparing equal.
            bool bEquals = true;
            bEquals &= mPricingParametersLeg.Equals(instance.mPricingParametersLeg);
            bEquals &= mPricingParametersMethod.Equals(instance.mPricingParametersMethod);
            // Nullable Equals treats two nulls as equal and null against any value as unequal; the
            // same holds for the other two override fields.
            bEquals &= mTickValueOverride.Equals(instance.mTickValueOverride);
            bEquals &= mMinPriceIncrementOverride.Equals(instance.mMinPriceIncrementOverride);
            bEquals &= mDecimalsOverrideOverride.Equals(instance.mDecimalsOverrideOverride);
            bEquals &= mPriceCodeDisabled.Equals(instance.mPriceCodeDisabled);
            bEquals &= mIncludeLegImpliedPrices.Equals(instance.mIncludeLegImpliedPrices);
            bEquals &= miSamplingRate.Equals(instance.miSamplingRate);
            bEquals &= menSubscriptionRate.Equals(instance.menSubscriptionRate);
            bEquals &= miTradeMatchingInterval.Equals(instance.miTradeMatchingInterval);
            bEquals &= mbEnableDueToSpreadMatching.Equals(instance.mbEnableDueToSpreadMatching);
            // Double.Equals treats NaN as equal to NaN, unlike ==, so two NaN scale factors still
            // compare equal here.
            bEquals &= miQuotationScaleFactor.Equals(instance.miQuotationScaleFactor);
            bEquals &= mbImpliedPriceInversion.Equals(instance.mbImpliedPriceInversion);

            return bEquals;
        }

        /// <summary>
        /// Returns a hash code for this instance.
        /// </summary>
        /// <returns>
        /// A hash code for this instance, suitable for use in hashing algorithms and data structures like a hash table. 
        /// </returns>
        public override int GetHashCode()
        {
            // Multiply-add over the same thirteen fields as Equals, so equal instances always get
            // equal hash codes. Arithmetic runs unchecked by default, so large intermediate values
            // wrap around rather than throw. Worked start: with Leg = 1, the first step gives 17 *
            // 23 + 1 = 392.
            int iHashCode = 17;
            iHashCode = iHashCode * 23 + mPricingParametersLeg.GetHashCode();
            iHashCode = iHashCode * 23 + mPricingParametersMethod.GetHashCode();
            // A null nullable decimal returns 0 from GetHashCode, so unset overrides still
            // contribute a defined value.
            iHashCode = iHashCode * 23 + mTickValueOverride.GetHashCode();
            iHashCode = iHashCode * 23 + mMinPriceIncrementOverride.GetHashCode();
            iHashCode = iHashCode * 23 + mDecimalsOverrideOverride.GetHashCode();
            iHashCode = iHashCode * 23 + mPriceCodeDisabled.GetHashCode();
            iHashCode = iHashCode * 23 + mIncludeLegImpliedPrices.GetHashCode();
            iHashCode = iHashCode * 23 + miSamplingRate.GetHashCode();
            iHashCode = iHashCode * 23 + menSubscriptionRate.GetHashCode();
            iHashCode = iHashCode * 23 + miTradeMatchingInterval.GetHashCode();
            iHashCode = iHashCode * 23 + mbEnableDueToSpreadMatching.GetHashCode();
            // Mixes in the double's bit-based hash, so scale factors that differ only slightly
            // still usually hash differently.
            iHashCode = iHashCode * 23 + miQuotationScaleFactor.GetHashCode();
            iHashCode = iHashCode * 23 + mbImpliedPriceInversion.GetHashCode();
            return iHashCode;
        }

        /// <summary>
        /// Returns a <see cref="System.String" /> that represents this instance.
        /// </summary>
        /// <returns>
        /// A <see cref="System.String" /> that represents this instance.
        /// </returns>
        public override string ToString()
        {
            // Builds one line of " Label (value)" pairs through the public properties, in the same
            // order as the fields. For defaults it begins " PricingParametersLeg (1)
            // PricingParametersMethod (Auto) TickValueOverride ()".
            StringBuilder stringbuilder = new StringBuilder();
            stringbuilder.Append(" PricingParametersLeg (");
            stringbuilder.Append(Leg.ToString());
            stringbuilder.Append(")");
            stringbuilder.Append(" PricingParametersMethod (");
            stringbuilder.Append(PricingParametersMethod.ToString());
            stringbuilder.Append(")");
            stringbuilder.Append(" TickValueOverride (");
            // A null nullable decimal converts to an empty string, so an unset override shows as
            // empty parentheses.
            stringbuilder.Append(TickValueOverride.ToString());
            stringbuilder.Append(")");
            stringbuilder.Append(" NumeratorOverride (");
            // Written under the label "NumeratorOverride" rather than the property name.
            stringbuilder.Append(MinPriceIncrementOverride.ToString());
            stringbuilder.Append(")");
            stringbuilder.Append(" DenominatorOverride (");
            // Written under the label "DenominatorOverride" rather than the property name.
            stringbuilder.Append(DecimalsOverride.ToString());
            stringbuilder.Append(")");
            stringbuilder.Append(" PriceCodeDisabled (");
            stringbuilder.Append(PriceCodeDisabled.ToString());
            stringbuilder.Append(")");
            stringbuilder.Append(" IncludeLegImpliedPrices (");
            stringbuilder.Append(IncludeLegImpliedPrices.ToString());
            stringbuilder.Append(")");
            stringbuilder.Append(" SamplingRate (");
            stringbuilder.Append(SamplingRate.ToString());
            stringbuilder.Append(")");
            // From this label on there is no space before the opening parenthesis, which anything
            // that parses this text must allow for.
            stringbuilder.Append(" SubscriptionRate(");
            stringbuilder.Append(SubscriptionRate.ToString());
            stringbuilder.Append(")");
            stringbuilder.Append(" TradeMatchingInterval(");
            stringbuilder.Append(TradeMatchingInterval.ToString());
            stringbuilder.Append(")");
            stringbuilder.Append(" EnableDueToSpreadMatching(");
            stringbuilder.Append(EnableDueToSpreadMatching.ToString());
            stringbuilder.Append(")");
            stringbuilder.Append(" QuotationScaleFactor(");
            // Double.ToString uses the current culture, so the decimal separator in this text can
            // vary between machines.
            stringbuilder.Append(QuotationScaleFactor.ToString());
            stringbuilder.Append(")");
            stringbuilder.Append(" ImpliedPriceInversion(");
            stringbuilder.Append(ImpliedPriceInversion.ToString());
            stringbuilder.Append(")");
            return stringbuilder.ToString();
        }

        #endregion

    }
}
