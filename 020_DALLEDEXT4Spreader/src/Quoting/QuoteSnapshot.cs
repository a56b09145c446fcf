/*
 * Captures one moment of a spread's implied order book: implied bid and offer quotes, the leg
 * quotes paired with them by index, the pricing mode and method, and settings copied from a spread
 * definition. Every derived view is rebuilt from the stored lists on each read. Bids and Offers
 * give display strings, RawBids and RawOffers give decimals in the chosen pricing mode, and
 * UniqueBids and UniqueOffers group quotes into price levels of Depth entries keyed by parsed
 * display price. The level dictionaries are single fields that are cleared and refilled on every
 * read, so a caller holding an earlier result sees it replaced by the next read. Each Depth prices
 * every leg through the spread market's leg markets when it is built.
 */
namespace DALLEDEX.T4Spreader.Quoting
{
  using System;
  using System.Collections.Generic;
  using System.Linq;
  using DALLEDEX.T4Spreader.Defintion;

  public class QuoteSnapshot
  {
    #region constructors
    /// <summary>
    /// Builds an empty snapshot with cash pricing, the price method, empty quote and leg lists and
    /// no spread market, so every derived view reads as empty.
    /// </summary>
    public QuoteSnapshot()
    {
      moQuotationPricing = QuotationPricing.Cash;
      moQuotationMethod = QuotationMethod.Price;
      mlImpliedBids = new List<PriceQuote>();
      mlImpliedOffers = new List<PriceQuote>();
      mlLegBids = new List<DepthCalc2.LegQuotes>();
      mlLegOffers = new List<DepthCalc2.LegQuotes>();
      mSnapShotTime = HighResolutionDateTime.Now;
      mdSortedUniqueImpliedBids = new SortedDictionary<double, List<Depth>>();
      mdSortedUniqueImpliedOffers = new SortedDictionary<double, List<Depth>>();
    }

    /// <summary>
    /// Stores the caller's quote lists as given rather than copying them, so later changes to those
    /// lists show in every derived view. The leg lists start empty, so each Depth gets a null leg
    /// quote. With no spread market, Price.ToDisplay receives a null market.
    /// </summary>
    public QuoteSnapshot(QuotationPricing poQuotationPricing, QuotationMethod poQuotationMethod, List<PriceQuote> plImpliedBids, List<PriceQuote> plImpliedOffers)
    {
      moQuotationPricing = poQuotationPricing;
      moQuotationMethod = poQuotationMethod;
      mlImpliedBids = plImpliedBids;
      mlImpliedOffers = plImpliedOffers;
      mlLegBids = new List<DepthCalc2.LegQuotes>();
      mlLegOffers = new List<DepthCalc2.LegQuotes>();
      mSnapShotTime = HighResolutionDateTime.Now;
      mdSortedUniqueImpliedBids = new SortedDictionary<double, List<Depth>>();
      mdSortedUniqueImpliedOffers = new SortedDictionary<double, List<Depth>>();
    }

    /// <summary>
    /// Also keeps the leg bid and offer lists, which UniqueBids and UniqueOffers pair with implied
    /// quotes by index. It also keeps the spread market, which is used both for display prices and
    /// for pricing each leg in Depth.
    /// </summary>
    public QuoteSnapshot(QuotationPricing poQuotationPricing, QuotationMethod poQuotationMethod, List<PriceQuote> plImpliedBids, List<PriceQuote> plImpliedOffers, List<DepthCalc2.LegQuotes> plLegBids, List<DepthCalc2.LegQuotes> plLegOffers, API.SpreaderMarket poSpreadMarket)
    {
      moQuotationPricing = poQuotationPricing;
      moQuotationMethod = poQuotationMethod;
      mlImpliedBids = plImpliedBids;
      mlImpliedOffers = plImpliedOffers;
      mlLegBids = plLegBids;
      mlLegOffers = plLegOffers;
      moSpreadMarket = poSpreadMarket;
      mSnapShotTime = HighResolutionDateTime.Now;
      mdSortedUniqueImpliedBids = new SortedDictionary<double, List<Depth>>();
      mdSortedUniqueImpliedOffers = new SortedDictionary<double, List<Depth>>();
    }

    /// <summary>
    /// Also copies the quotation pricing parameters out of the spread definition. A null definition
    /// leaves every such field at its initializer default and leaves PriceParameterLeg and
    /// LegMultipliers null.
    /// </summary>
    public QuoteSnapshot(QuotationPricing poQuotationPricing, QuotationMethod poQuotationMethod, List<PriceQuote> plImpliedBids, List<PriceQuote> plImpliedOffers, List<DepthCalc2.LegQuotes> plLegBids, List<DepthCalc2.LegQuotes> plLegOffers, API.SpreaderMarket poSpreadMarket, SpreadDefinition poSpreadDefinition)
    {
      moQuotationPricing = poQuotationPricing;
      moQuotationMethod = poQuotationMethod;
      mlImpliedBids = plImpliedBids;
      mlImpliedOffers = plImpliedOffers;
      mlLegBids = plLegBids;
      mlLegOffers = plLegOffers;
      moSpreadMarket = poSpreadMarket;
      mSnapShotTime = HighResolutionDateTime.Now;
      mdSortedUniqueImpliedBids = new SortedDictionary<double, List<Depth>>();
      mdSortedUniqueImpliedOffers = new SortedDictionary<double, List<Depth>>();

      if (poSpreadDefinition != null)
      {
        moSpreadDefinition = poSpreadDefinition;
        // The definition stores a disabled flag, so the value is inverted here: PriceCodeDisabled
        // true gives PriceCodeEnabled false.
        mbPriceCodeEnabled = !poSpreadDefinition.QuotationPricingParameters.PriceCodeDisabled;
        mbIncludeLegImpliedPrices = poSpreadDefinition.QuotationPricingParameters.IncludeLegImpliedPrices;
        miSamplingRate = poSpreadDefinition.QuotationPricingParameters.SamplingRate;
        mLegSubscriptionRate = poSpreadDefinition.QuotationPricingParameters.SubscriptionRate;
        miTradeMatchingInterval = poSpreadDefinition.QuotationPricingParameters.TradeMatchingInterval;
        mbEnableDueToSpreadMatching = poSpreadDefinition.QuotationPricingParameters.EnableDueToSpreadMatching;
        mdecQuotationScaleFactor = (decimal) poSpreadDefinition.QuotationPricingParameters.QuotationScaleFactor;
        mbImpliedPriceInversion = poSpreadDefinition.QuotationPricingParameters.ImpliedPriceInversion;

        // The Leg parameter is 1-based, so Leg 2 selects Legs[1].
        SpreadLegDefinition oLeg = (SpreadLegDefinition) poSpreadDefinition.Legs[poSpreadDefinition.QuotationPricingParameters.Leg - 1];
        // Builds the leg label. A leg whose ObjectName is the plain "Leg" is shown by its
        // ContractID instead, and a non-empty MarketID is appended. For Leg 2 with ContractID X
        // and MarketID M, the label is "(2) [X - M]".
        string sLeg = oLeg.ObjectName;
        if (sLeg == "Leg")
          sLeg = oLeg.ContractID;
        if (oLeg.MarketID != null && oLeg.MarketID != "")
          sLeg += " - " + oLeg.MarketID;
        msPriceParameterLeg = "(" + poSpreadDefinition.QuotationPricingParameters.Leg.ToString() + ") [" + sLeg + "]";

        // Appends each leg's multiplier followed by a space, then trims once at the end.
        // msLegMultipliers starts null, which string concatenation treats as empty, so multipliers
        // 1 and -2 give "1 -2".
        for (int i = 0; i < poSpreadDefinition.Legs.Count; i++)
          msLegMultipliers += poSpreadDefinition.Legs[i].LegMultiplier.ToString() + " ";
        msLegMultipliers = msLegMultipliers.Trim();
      }
    }

    #endregion

    #region private variables
    /// <summary>
    /// Construction time of the snapshot, taken from HighResolutionDateTime.Now and exposed through
    /// Time.
    /// </summary>
    private DateTime mSnapShotTime;
    private string msPriceParameterLeg;
    private string msLegMultipliers;
    private SpreadDefinition moSpreadDefinition;
    private QuotationPricing moQuotationPricing = QuotationPricing.Cash;
    private QuotationMethod moQuotationMethod = QuotationMethod.Price;
    /// <summary>
    /// Buffers reused by UniqueBids and UniqueOffers, keyed by display price parsed to double.
    /// SortedDictionary keeps the keys in ascending order.
    /// </summary>
    private SortedDictionary<double, List<Depth>> mdSortedUniqueImpliedBids = null;
    private SortedDictionary<double, List<Depth>> mdSortedUniqueImpliedOffers = null;
    private List<PriceQuote> mlImpliedBids = null;
    private List<PriceQuote> mlImpliedOffers = null;
    private List<DepthCalc2.LegQuotes> mlLegBids = null;
    private List<DepthCalc2.LegQuotes> mlLegOffers = null;
    private API.SpreaderMarket moSpreadMarket = null;
    /// <summary>
    /// Working value of DisplayPriceIncrement. Its getter recomputes and overwrites this field on
    /// every read.
    /// </summary>
    private double mdblDisplayPriceIncrement = 0;
    private bool mbPriceCodeEnabled = true;
    private bool mbIncludeLegImpliedPrices = true;
    private int miSamplingRate = 0;
    private SubscriptionRateMethod mLegSubscriptionRate = SubscriptionRateMethod.Fast;
    private int miTradeMatchingInterval = 50;
    private bool mbEnableDueToSpreadMatching = false;
    private decimal mdecQuotationScaleFactor = 1M;
    private bool mbImpliedPriceInversion = false;
    /// <summary>
    /// No constructor sets this, so level collapsing stays on unless a caller turns it off through
    /// CollapseLevelToOneDepth.
    /// </summary>
    private bool mbCollapseLevelToOneDepth = true;
    #endregion

    #region Depth : Nested Class

    /// <summary>
    /// One quote within a price level: its raw price in the snapshot's pricing mode, its volume and
    /// its paired leg quotes. The longest constructor also stores each leg's price in that same
    /// mode.
    /// </summary>
    public class Depth
    {
      public Depth(decimal pdecPrice, int piVolume)
      {
        mdecPrice = pdecPrice;
        miVolume = piVolume;
      }

      public Depth(decimal pdecPrice, int piVolume, DepthCalc2.LegQuotes poLegQuotes)
      {
        mdecPrice = pdecPrice;
        miVolume = piVolume;
        moLegQuotes = poLegQuotes;
      }

      public Depth(decimal pdecPrice, int piVolume, DepthCalc2.LegQuotes poLegQuotes, QuotationPricing poQuotationPricing, QuotationMethod poQuotationMethod, API.SpreaderMarket poSpreadMarket)
      {
        mdecPrice = pdecPrice;
        miVolume = piVolume;
        moLegQuotes = poLegQuotes;
        // Leg prices are computed once here. Later changes made through LegQuotes do not refresh
        // PricedLegQuotes.
        mdecPricedLegQuotes = ComputePricedLegQuotes(poLegQuotes, poQuotationPricing, poQuotationMethod, poSpreadMarket);
      }

      public decimal Price
      {
        get { return mdecPrice; }
        set { mdecPrice = value; }
      }
      private decimal mdecPrice;

      public int Volume
      {
        get { return miVolume; }
        set { miVolume = value; }
      }
      private int miVolume;

      public DepthCalc2.LegQuotes LegQuotes
      {
        get { return moLegQuotes; }
        set { moLegQuotes = value; }
      }
      private DepthCalc2.LegQuotes moLegQuotes = null;

      public decimal[] PricedLegQuotes
      {
        get { return mdecPricedLegQuotes; }
        set { mdecPricedLegQuotes = value; }
      }
      private decimal[] mdecPricedLegQuotes;


      /// <summary>
      /// Returns one decimal per leg of the spread market, in leg order, and converts each
      /// underlying leg quote with that leg's own Market. NetChange subtracts the leg's display
      /// settlement converted the same way, while Price subtracts nothing. A missing price or
      /// settlement becomes the default Price through GetValueOrDefault. A pricing mode not listed
      /// leaves 0 for that leg.
      /// </summary>
      private decimal[] ComputePricedLegQuotes(DepthCalc2.LegQuotes poLegQuotes, QuotationPricing poQuotationPricing, QuotationMethod poQuotationMethod, API.SpreaderMarket poSpreadMarket)
      {
        // Without a spread market there are no legs to price, so an empty array is returned
        // instead of null.
        if (poSpreadMarket == null)
          return new decimal[0];
      
        // The array is sized by Legs.Count, while the loop reads LegMarkets[i] and
        // UnderlyingQuotes[i], so both must hold at least that many entries.
        decimal[] ldecPricedLegQuotes = new decimal[poSpreadMarket.Legs.Count];
        try
        {
          for (int i = 0; i < poSpreadMarket.Legs.Count; i++)
          {
            DALLEDEX.APIPlus.Market oMarket = poSpreadMarket.LegMarkets[i].Market;
            DALLEDEX.APIPlus.MarketSettlement oMarketSettlement = oMarket.GetSettlement();

            switch (poQuotationPricing)
            {
              case QuotationPricing.Cash:
                ldecPricedLegQuotes[i] = poQuotationMethod == QuotationMethod.NetChange ?
                  poLegQuotes.UnderlyingQuotes[i].Price.GetValueOrDefault().ToCash(oMarket) - oMarketSettlement.DisplaySettlement.GetValueOrDefault().ToCash(oMarket) :
                  poLegQuotes.UnderlyingQuotes[i].Price.GetValueOrDefault().ToCash(oMarket);
                break;

              // Decimal mode subtracts the Price values first and casts the result once, with no
              // market conversion.
              case QuotationPricing.Decimal:
                ldecPricedLegQuotes[i] = (decimal)(poQuotationMethod == QuotationMethod.NetChange ?
                  poLegQuotes.UnderlyingQuotes[i].Price.GetValueOrDefault() - oMarketSettlement.DisplaySettlement.GetValueOrDefault() :
                  poLegQuotes.UnderlyingQuotes[i].Price.GetValueOrDefault());
                break;

              case QuotationPricing.ClearingDecimal:
                ldecPricedLegQuotes[i] = poQuotationMethod == QuotationMethod.NetChange ?
                  poLegQuotes.UnderlyingQuotes[i].Price.GetValueOrDefault().ToClearingDecimal(oMarket) - oMarketSettlement.DisplaySettlement.GetValueOrDefault().ToClearingDecimal(oMarket) :
                  poLegQuotes.UnderlyingQuotes[i].Price.GetValueOrDefault().ToClearingDecimal(oMarket);
                break;

              case QuotationPricing.Yield:
                ldecPricedLegQuotes[i] = poQuotationMethod == QuotationMethod.NetChange ?
                  poLegQuotes.UnderlyingQuotes[i].Price.GetValueOrDefault().ToYield(oMarket) - oMarketSettlement.DisplaySettlement.GetValueOrDefault().ToYield(oMarket) :
                  poLegQuotes.UnderlyingQuotes[i].Price.GetValueOrDefault().ToYield(oMarket);
                break;
            }
          }
        }
        catch (Exception oException)
        {
          // Any failure is traced and returns an empty array rather than partial results. This
          // includes a null poLegQuotes, which UniqueBids passes when the spread has legs but the
          // leg list has run out. A zero-length result therefore means no usable leg prices.
          Tracing.InfoTrace("QuoteSnapshot.ComputePricedLegQuotes(), Exception: {0}", oException);
          return new decimal[0];
        }
        return ldecPricedLegQuotes;
      }
    }
    #endregion


    public API.SpreaderMarket SpreadMarket
    {
      get { return moSpreadMarket; }
      set { moSpreadMarket = value; }
    }

    public SpreadDefinition SpreadDefinition
    {
      get { return moSpreadDefinition; }
      set { moSpreadDefinition = value; }
    }

    public DateTime Time
    {
      get { return mSnapShotTime; }
      set { mSnapShotTime = value; }
    }

    /// <summary>
    /// Finds the smallest nonzero gap between neighbours in the sequence of all bid display prices
    /// followed by all offer display prices, compared by absolute value. As a result, the last bid
    /// is also compared with the first offer. For example, bids 100.5 and 100.25 with offer 100.75
    /// give gaps of 0.25 and 0.5, so the result is 0.25.
    /// </summary>
    public double DisplayPriceIncrement
    {
      get
      {
        try
        {
          // Determine the minimum display price increment for the market depth price codes.
          List<double> ldblDepth = new List<double>();

          // Add bids and offers together into a single collection so we 
          // can iterate the prices looking for the minimum increment.
          foreach (string sPrice in this.Bids)
            ldblDepth.Add(Convert.ToDouble(sPrice));
          foreach (string sPrice in this.Offers)
            ldblDepth.Add(Convert.ToDouble(sPrice));

          // MaxValue marks that no nonzero gap has been found yet. The return maps it back to 0,
          // so fewer than two prices or all-equal prices give 0.
          mdblDisplayPriceIncrement = double.MaxValue;
          if (ldblDepth.Count > 1)
          {
            // Compare each successive price difference and find the minimum.
            for (int i = 0; i < ldblDepth.Count - 1; i++)
            {
              double dblDepth1 = Math.Abs(ldblDepth[i]);
              double dblDepth2 = Math.Abs(ldblDepth[i + 1]);
              double dblDepthDelta = Math.Abs(dblDepth1 - dblDepth2);

              // Equal neighbours, such as two quotes at one level, are skipped so they cannot pull
              // the increment down to zero.
              if (dblDepthDelta == 0)
                continue;

                mdblDisplayPriceIncrement = Math.Min(dblDepthDelta, mdblDisplayPriceIncrement);
            }
          }
          return (mdblDisplayPriceIncrement == double.MaxValue ? 0 : mdblDisplayPriceIncrement);
        }
        catch (Exception)
        {
          return 0;
        }
      }
      set { mdblDisplayPriceIncrement = value; }
    }

    public string PriceParameterLeg
    {
      get { return msPriceParameterLeg; }
      set { msPriceParameterLeg = value; }
    }

    public bool PriceCodeEnabled
    {
      get { return mbPriceCodeEnabled; }
      set { mbPriceCodeEnabled = value; }
    }

    public bool IncludeLegImpliedPrices
    {
      get { return mbIncludeLegImpliedPrices; }
      set { mbIncludeLegImpliedPrices = value; }
    }

    public int SamplingRate
    {
      get { return miSamplingRate; }
      set { miSamplingRate = value; }
    }

    public SubscriptionRateMethod SubscriptionRate
    {
      get { return mLegSubscriptionRate; }
      set { mLegSubscriptionRate = value; }
    }

    public int TradeMatchingInterval
    {
      get { return miTradeMatchingInterval; }
      set { miTradeMatchingInterval = value; }
    }

    public bool EnableDueToSpreadMatching
    {
      get { return mbEnableDueToSpreadMatching; }
      set { mbEnableDueToSpreadMatching = value; }
    }

    public decimal QuotationScaleFactor
    {
      get { return mdecQuotationScaleFactor; }
      set { mdecQuotationScaleFactor = value; }
    }

    public bool ImpliedPriceInversion
    {
      get { return mbImpliedPriceInversion; }
      set { mbImpliedPriceInversion = value; }
    }

    public bool CollapseLevelToOneDepth
    {
      get { return mbCollapseLevelToOneDepth; }
      set { mbCollapseLevelToOneDepth = value; }
    }

    public string LegMultipliers
    {
      get { return msLegMultipliers; }
      set { msLegMultipliers = value; }
    }

    public QuotationPricing QuotationPricing
    {
      get { return moQuotationPricing; }
      set { moQuotationPricing = value; }
    }

    public QuotationMethod QuotationMethod
    {
      get { return moQuotationMethod; }
      set { moQuotationMethod = value; }
    }

    /// <summary>
    /// class property - read-write.
    /// </summary>
    public List<PriceQuote> BidQuotes
    {
      get { return mlImpliedBids; }
      set { mlImpliedBids = value; }
    }

    /// <summary>
    /// class property - read-write.
    /// </summary>
    public List<PriceQuote> OfferQuotes
    {
      get { return mlImpliedOffers; }
      set { mlImpliedOffers = value; }
    }

    /// <summary>
    /// class property - read-write.
    /// </summary>
    public List<DepthCalc2.LegQuotes> LegBidQuotes
    {
      get { return mlLegBids; }
      set { mlLegBids = value; }
    }

    /// <summary>
    /// class property - read-write.
    /// </summary>
    public List<DepthCalc2.LegQuotes> LegOfferQuotes
    {
      get { return mlLegOffers; }
      set { mlLegOffers = value; }
    }

    /// <summary>
    /// Formats with the snapshot's spread market rather than the quote's own Market. Unique levels
    /// therefore follow the strategy's display rules, while Bids and Offers use each quote's own
    /// market.
    /// </summary>
    public string GetStrategyDisplayPrice(Price? poPrice, bool pbComputeFromPriceConversion = false)
    {
      return Price.ToDisplay(moSpreadMarket, poPrice);
    }

    /// <summary>
    /// Rebuilds the bid levels from scratch on each read. Each quote is keyed by its display price
    /// parsed to double, and quotes with a null display string are skipped. For example, bids
    /// displaying 99.5, 99.5 and 99.25 give key 99.25 with one Depth and key 99.5 with two.
    /// </summary>
    public SortedDictionary<double, List<Depth>> UniqueBids
    {
      get
      {
          mdSortedUniqueImpliedBids.Clear();
          for (int i = 0; i < mlImpliedBids.Count; i++)
          {
            string sBid = GetStrategyDisplayPrice(mlImpliedBids[i].Price);

            if (sBid != null)
            {
              double dblPrice = Convert.ToDouble(sBid);
              if (!mdSortedUniqueImpliedBids.ContainsKey(dblPrice))
                mdSortedUniqueImpliedBids[dblPrice] = new List<Depth>();

              // RawBids builds the whole raw array on each access. Index i reads the raw price and
              // volume of the same quote that produced the key, paired with leg bid quote i when
              // one exists.
              Depth oDepth = new Depth(RawBids[i], mlImpliedBids[i].Volume, (i < mlLegBids.Count) ? mlLegBids[i] : null, moQuotationPricing, moQuotationMethod, moSpreadMarket);
              mdSortedUniqueImpliedBids[dblPrice].Add(oDepth);
            }
          }

          // Collapsing runs after all levels are filled, with pbMinimumVolume false, so in the
          // example above the 99.5 level keeps only its second Depth.
          if (CollapseLevelToOneDepth)
            CollapseToOneDepthLevel(BookType.Bid);

          return mdSortedUniqueImpliedBids;
      }
    }

    /// <summary>
    /// Mirrors UniqueBids for offers. Each implied offer is paired with leg offer quote i and the
    /// raw offer price at the same index, using the same key parsing and collapse rules.
    /// </summary>
    public SortedDictionary<double, List<Depth>> UniqueOffers
    {
      get
      {
          mdSortedUniqueImpliedOffers.Clear();
          for (int i = 0; i < mlImpliedOffers.Count; i++)
          {
            string sOffer = GetStrategyDisplayPrice(mlImpliedOffers[i].Price);

            if (sOffer != null)
            {
              double dblPrice = Convert.ToDouble(sOffer);
              if (!mdSortedUniqueImpliedOffers.ContainsKey(dblPrice))
                mdSortedUniqueImpliedOffers[dblPrice] = new List<Depth>();

              Depth oDepth = new Depth(RawOffers[i], mlImpliedOffers[i].Volume, (i < mlLegOffers.Count) ? mlLegOffers[i] : null, moQuotationPricing, moQuotationMethod, moSpreadMarket);
              mdSortedUniqueImpliedOffers[dblPrice].Add(oDepth);
            }
          }

          if (this.mbCollapseLevelToOneDepth)
            CollapseToOneDepthLevel(BookType.Offer);

          return mdSortedUniqueImpliedOffers;
      }
    }

    /// <summary>
    /// Cuts each price level holding more than one Depth down to a single entry and leaves
    /// single-entry levels unchanged. When pbMinimumVolume is false, every pass overwrites the
    /// pick, so the last Depth is kept whatever its volume. When it is true, the first Depth with
    /// the smallest volume is kept. For volumes 5, 2, 2, that is index 2 by default and index 1
    /// under the minimum rule.
    /// </summary>
    private void CollapseToOneDepthLevel(BookType poBookType, bool pbMinimumVolume = false)
    {
        // Works on the shared field chosen by book type, so the collapse lands directly in the
        // dictionary that UniqueBids or UniqueOffers returns.
        SortedDictionary<double, List<Depth>> lUniqueBidsOrOffers = poBookType == BookType.Bid ? mdSortedUniqueImpliedBids : mdSortedUniqueImpliedOffers;

        Dictionary<double, List<Depth>> dValuesToUpdate = new Dictionary<double, List<Depth>>();

        foreach (KeyValuePair<double, List<Depth>> item in lUniqueBidsOrOffers)
        {
          if (item.Value.Count > 1)
          {
            int iCurrentHighestVolume = int.MaxValue;
            int iHighestVolumeDepthLocation = -1;

            for (int i = 0; i < item.Value.Count; i++)
            {
              if (pbMinimumVolume == true)
              {
                if (item.Value[i].Volume < iCurrentHighestVolume)
                {
                  iCurrentHighestVolume = item.Value[i].Volume;
                  iHighestVolumeDepthLocation = i;
                }
              }
              else
              {
                iCurrentHighestVolume = item.Value[i].Volume;
                iHighestVolumeDepthLocation = i;
              }
            }

            // This stays -1 only in minimum mode when every volume equals int.MaxValue, because
            // the strict comparison never passes. That level is then left whole.
            if (iHighestVolumeDepthLocation != -1)
            {
              List<Depth> lDepthPairToCommit = new List<Depth>();

              // Copies the single chosen Depth into a new one-element list, which replaces the
              // level's list.
              for (int n = 0; n < item.Value.Count; n++)
              {
                if (n == iHighestVolumeDepthLocation)
                {
                  lDepthPairToCommit.Add(item.Value[n]);
                  break;
                }
              }

              if (lDepthPairToCommit.Count == 1)
              {
                // temp store it for now ... the collection must not be modified while it is being enumerated
                dValuesToUpdate[item.Key] = lDepthPairToCommit;
              }
            }
          }
        }

        // Values are replaced only under keys already present, so no level is added or removed,
        // only shortened.
        foreach (KeyValuePair<double, List<Depth>> item in dValuesToUpdate)
        {
          if (lUniqueBidsOrOffers.ContainsKey(item.Key))
            lUniqueBidsOrOffers[item.Key] = item.Value;
        }
    }

    /// <summary>
    /// Unlike UniqueBids, this keeps every quote in list order with no grouping or sorting, and it
    /// formats each price with the quote's own Market.
    /// </summary>
    public List<string> Bids
    {
      get
      {
        List<string> lsBids = new List<string>();

        for (int i = 0; i < mlImpliedBids.Count; i++)
          lsBids.Add(Price.ToDisplay(mlImpliedBids[i].Market, mlImpliedBids[i].Price));

        return lsBids;
      }
    }

    /// <summary>
    /// Offer counterpart of Bids. DisplayPriceIncrement reads both lists on every call.
    /// </summary>
    public List<string> Offers
    {
      get
      {
        List<string> lsOffers = new List<string>();

        for (int i = 0; i < mlImpliedOffers.Count; i++)
          lsOffers.Add(Price.ToDisplay(mlImpliedOffers[i].Market, mlImpliedOffers[i].Price));

        return lsOffers;
      }
    }

    /// <summary>
    /// Converts each implied bid into the snapshot's pricing mode using the quote's own Market.
    /// Unlike the leg prices in Depth, NetChange is never applied, so these values are not relative
    /// to settlement. A pricing mode not listed leaves 0 at that index, and a missing price becomes
    /// the default Price.
    /// </summary>
    public decimal[] RawBids
    {
      get
      {
        decimal[] ldecBids = new decimal[mlImpliedBids.Count];

        for (int i = 0; i < mlImpliedBids.Count; i++)
        {
          switch (moQuotationPricing)
          {
            case QuotationPricing.Cash:
              ldecBids[i] = mlImpliedBids[i].Price.GetValueOrDefault().ToCash(mlImpliedBids[i].Market);
              break;
            case QuotationPricing.ClearingDecimal:
              ldecBids[i] = mlImpliedBids[i].Price.GetValueOrDefault().ToClearingDecimal(mlImpliedBids[i].Market);
              break;
            case QuotationPricing.Decimal:
              ldecBids[i] = (decimal)mlImpliedBids[i].Price.GetValueOrDefault();
              break;
            case QuotationPricing.Yield:
              ldecBids[i] = mlImpliedBids[i].Price.GetValueOrDefault().ToYield(mlImpliedBids[i].Market);
              break;
          }
        }
        return ldecBids;
      }
    }

    /// <summary>
    /// Offer counterpart of RawBids, with the same conversion rules. Its indexes match the implied
    /// offer list, which UniqueOffers relies on when reading by position.
    /// </summary>
    public decimal[] RawOffers
    {
      get
      {
        decimal[] ldecOffers = new decimal[mlImpliedOffers.Count];

        for (int i = 0; i < mlImpliedOffers.Count; i++)
        {
          switch (moQuotationPricing)
          {
            case QuotationPricing.Cash:
              ldecOffers[i] = mlImpliedOffers[i].Price.GetValueOrDefault().ToCash(mlImpliedOffers[i].Market);
              break;
            case QuotationPricing.ClearingDecimal:
              ldecOffers[i] = mlImpliedOffers[i].Price.GetValueOrDefault().ToClearingDecimal(mlImpliedOffers[i].Market);
              break;
            case QuotationPricing.Decimal:
              ldecOffers[i] = (decimal)mlImpliedOffers[i].Price.GetValueOrDefault();
              break;
            case QuotationPricing.Yield:
              ldecOffers[i] = mlImpliedOffers[i].Price.GetValueOrDefault().ToYield(mlImpliedOffers[i].Market);
              break;
          }
        }
        return ldecOffers;
      }
    }
  }
}
