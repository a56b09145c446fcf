/*
 * Turns an Excel RTD topic whose tokens name a market and a field into a validated subscription,
 * then formats live market data into cell values for it. Init checks the token array once,
 * normalises short field aliases, and stores the exchange, contract, market, field, price-volume
 * kind and depth level. After that, each TryRaiseNewValue overload takes one kind of update
 * (details, depth, trade, settlement, high/low). It maps the stored field to a value and pushes it
 * through RaiseNewValue, or returns false when that field is not served by that update. The "--"
 * placeholder stands in wherever a price or volume cannot be produced.
 */
using System;
using DALLEDEX;

namespace T4RTDExcelDNA
{
  /// <summary>
  /// Class TopicMarket
  /// 
  /// Topic Formats:
  /// Category.ExchangeID.ContractID.MarketID.MarketMode
  /// Category.ExchangeID.ContractID.MarketID.ExchangeDescription
  /// Category.ExchangeID.ContractID.MarketID.ContractDescription
  /// Category.ExchangeID.ContractID.MarketID.MarketDescription
  /// Category.ExchangeID.ContractID.MarketID.ShortDescription
  /// Category.ExchangeID.ContractID.MarketID.ExpiryYear
  /// Category.ExchangeID.ContractID.MarketID.ExpiryMonth
  /// Category.ExchangeID.ContractID.MarketID.ExchangeID
  /// Category.ExchangeID.ContractID.MarketID.ContractID
  /// Category.ExchangeID.ContractID.MarketID.MarketID
  /// Category.ExchangeID.ContractID.MarketID.Currency
  /// 
  /// Category.ExchangeID.ContractID.MarketID.Bid.[PriceVolumeType].BuffLevels
  /// Category.ExchangeID.ContractID.MarketID.Offer.[PriceVolumeType].BuffLevels
  /// Category.ExchangeID.ContractID.MarketID.BidDisplay.[PriceVolumeType].BuffLevels
  /// Category.ExchangeID.ContractID.MarketID.OfferDisplay.[PriceVolumeType].BuffLevels
  /// Category.ExchangeID.ContractID.MarketID.BestBid.[PriceVolumeType].BuffLevels
  /// Category.ExchangeID.ContractID.MarketID.BestOffer.[PriceVolumeType].BuffLevels
  /// Category.ExchangeID.ContractID.MarketID.BestBidDisplay.[PriceVolumeType].BuffLevels
  /// Category.ExchangeID.ContractID.MarketID.BestOfferDisplay.[PriceVolumeType].BuffLevels
  /// Category.ExchangeID.ContractID.MarketID.LastTrade.[PriceVolumeType].BuffLevels
  /// Category.ExchangeID.ContractID.MarketID.TotalTradedVolume  .BuffLevels
  /// Category.ExchangeID.ContractID.MarketID.Settlement.[PriceVolumeType].BuffLevels
  /// Category.ExchangeID.ContractID.MarketID.SettlementHeld.[PriceVolumeType].BuffLevels
  /// Category.ExchangeID.ContractID.MarketID.NetChange.[PriceVolumeType].BuffLevels
  /// Category.ExchangeID.ContractID.MarketID.High.[PriceVolumeType].BuffLevels
  /// Category.ExchangeID.ContractID.MarketID.Low.[PriceVolumeType].BuffLevels
  /// 
  /// PriceVolumeType:
  /// Decimal		(Real and Intended)
  /// RealDecimal
  /// ClearingDecimal
  /// PriceFormatAndDecimal
  /// PriceFormatAndRealDecimal
  /// PriceFormatAndClearingDecimal
  /// Volume (NetChange, BestBid, BestOffer, LastTrade, BestBidDisplay and BestOfferDisplay)
  /// 
  /// BuffLevels:
  /// '0' to '9' - Index of the depth level, '0' being the best
  /// 
  /// </summary>
  internal class TopicMarket : Topic
  {
    #region Constants

    /// <summary>
    /// Placeholder pushed to the cell when a requested price or volume is missing or cannot be
    /// formatted.
    /// </summary>
    private const string EMPTYVALUE = "--";

    #endregion Constants
    #region Private Members

    /// <summary>
    /// Built in Init from category, market, normalised field, price-volume kind and level, so the
    /// exchange and contract tokens never take part in it.
    /// </summary>
    private string mstrUniqueID;

    private string mstrExchangeID;
    private string mstrContractID;
    private string mstrMarketID;
    private string mstrPriceVolume;
    private int miLevel;
    /// <summary>
    /// Stays Best unless Init finds a depth-buffered field with a level above zero, which switches
    /// it to Ten.
    /// </summary>
    private DepthLevels meDepthLevels = DepthLevels.Best;
    /// <summary>
    /// None for descriptive fields; DefaultPricePreferenceChanged for every price, volume and depth
    /// field Init accepts.
    /// </summary>
    private DepthBuffer meDepthBuffer = DepthBuffer.None;

    #endregion Private Members
    #region Public Properties

    /// <summary>
    /// A unique id for this topic
    /// </summary>
    public override string UniqueID { get { return mstrUniqueID; } }

    public DepthLevels DepthLevels { get { return meDepthLevels; } }

    public DepthBuffer DepthBuffer { get { return meDepthBuffer; } }

    public string ExchangeID { get { return mstrExchangeID; } }

    public string ContractID { get { return mstrContractID; } }

    public string MarketID { get { return mstrMarketID; } }

    public string PriceVolume { get { return mstrPriceVolume; } }

    public int Level { get { return miLevel; } }

    public string Category { get { return mstrCatagory; } }

    public string Field { get { return mstrField; } }

    #endregion Public Properties
    #region Constructor

    /// <summary>
    /// Protected, so instances come only from TryCreateTopic, which discards any topic whose Init
    /// fails.
    /// </summary>
    protected TopicMarket(ExcelDna.Integration.Rtd.ExcelRtdServer.Topic excelTopic)
      : base(excelTopic)
    {
    }

    #endregion Constructor
    #region Public Methods

    /// <summary>
    /// Returns true only for a "Market" topic of at least five tokens with non-blank exchange,
    /// contract and market ids and a recognised field. Work is done in locals and copied to the
    /// fields only on success, so a rejected topic keeps its defaults.
    /// </summary>
    protected internal override bool Init(System.Array strings)
    {
      bool lbValid = false;

      // SetStrings has to succeed first, because later token reads go through this.Strings rather
      // than the array that was passed in.
      if (this.SetStrings(strings))
      {
        string lstrCategory = strings.GetValue(0).ToString();
        if (lstrCategory == "Market")
        {
          //Default the values to something that makes the topic valid
          DepthBuffer leDepthBuffer = DepthBuffer.None;
          string lstrExchangeID = String.Empty;
          string lstrContractID = String.Empty;
          string lstrMarketID = String.Empty;
          string lstrField = String.Empty;
          string lstrPriceVolume = String.Empty;
          int liLevel = 0;

          // Starts true and is cleared by each failed check, so one bad token rejects the whole
          // topic.
          bool lbProcessed = true;

          //'Category
          //'Category.Exchange.Contract.Market.Field   ---  5 Strings 
          //'Category.Exchange.Contract.Market.Field.PriceVolume	---   6 Strings 
          //'Category.Exchange.Contract.Market.Field.PriceVolume.BuffLevels	---   7 Strings 

          //Validate the minimum requirements
          if (strings.Length >= 5)
          {
            lstrExchangeID = this.Strings.GetValue(1).ToString();
            lstrContractID = this.Strings.GetValue(2).ToString();
            lstrMarketID = this.Strings.GetValue(3).ToString();
            // Blank or whitespace ids reject the topic even when the field is valid.
            if (string.IsNullOrWhiteSpace(lstrExchangeID) || string.IsNullOrWhiteSpace(lstrContractID) || (string.IsNullOrWhiteSpace(lstrMarketID)))
            {
              lbProcessed = false;
            }

            if (lbProcessed)
            {
              //Validate the correct number of strings
              if (strings.Length == 5)
              {
                // Exactly five tokens: only fields that need no price-volume kind are accepted
                // here. For example Market.X.Y.Z.Mode normalises to MarketMode.
                lstrField = this.Strings.GetValue(4).ToString();

                switch (lstrField)
                {
                  //Just the Field
                  case "TTV":
                  // The TTV alias is rewritten so both spellings are stored, and matched later, as
                  // TotalTradedVolume.
                  case "TotalTradedVolume":
                    lstrField = "TotalTradedVolume";
                    leDepthBuffer = DepthBuffer.DefaultPricePreferenceChanged;
                    break;

                  // A bare Description is treated as MarketDescription.
                  case "Description":
                    lstrField = "MarketDescription";
                    leDepthBuffer = DepthBuffer.None;
                    break;

                  case "ExchangeDescription":
                  case "ContractDescription":
                  case "MarketDescription":
                  case "ShortDescription":
                  case "ExpiryYear":
                  case "ExpiryMonth":
                  case "ExchangeID":
                  case "ContractID":
                  case "MarketID":
                  case "Currency":
                    leDepthBuffer = DepthBuffer.None;
                    break;

                  case "MarketMode":
                  case "Mode":
                    lstrField = "MarketMode";
                    leDepthBuffer = DepthBuffer.None;
                    break;

                  // Price fields such as Bid fall here when no price-volume token follows them,
                  // and the topic is rejected.
                  default:
                    lbProcessed = false;
                    break;
                }
              }
              //Field and PriceVolume
              else if (strings.Length >= 6)
              {
                // Six or more tokens: the fifth names the field and the sixth the price-volume
                // kind.
                lstrField = this.Strings.GetValue(4).ToString();
                lstrPriceVolume = this.Strings.GetValue(5).ToString();

                // Short aliases (B, O, BB, BO, LT, TTV) become their full names, so the update
                // methods only need to match full names.
                switch (lstrField)
                {
                  case "B":
                  case "Bid":
                    lstrField = "Bid";
                    leDepthBuffer = DepthBuffer.DefaultPricePreferenceChanged;
                    // For quote and last-trade fields, the sixth token must be one of the kinds
                    // ValidPriceVolume lists, or the topic is rejected.
                    lbProcessed = ValidPriceVolume(lstrPriceVolume);
                    break;
                  case "O":
                  case "Offer":
                    lstrField = "Offer";
                    leDepthBuffer = DepthBuffer.DefaultPricePreferenceChanged;
                    lbProcessed = ValidPriceVolume(lstrPriceVolume);
                    break;
                  case "BidDisplay":
                    lstrField = "BidDisplay";
                    leDepthBuffer = DepthBuffer.DefaultPricePreferenceChanged;
                    lbProcessed = ValidPriceVolume(lstrPriceVolume);
                    break;
                  case "OfferDisplay":
                    lstrField = "OfferDisplay";
                    leDepthBuffer = DepthBuffer.DefaultPricePreferenceChanged;
                    lbProcessed = ValidPriceVolume(lstrPriceVolume);
                    break;
                  case "BB":
                  case "BestBid":
                    lstrField = "BestBid";
                    leDepthBuffer = DepthBuffer.DefaultPricePreferenceChanged;
                    lbProcessed = ValidPriceVolume(lstrPriceVolume);
                    break;
                  case "BO":
                  case "BestOffer":
                    lstrField = "BestOffer";
                    leDepthBuffer = DepthBuffer.DefaultPricePreferenceChanged;
                    lbProcessed = ValidPriceVolume(lstrPriceVolume);
                    break;
                  case "BestBidDisplay":
                    lstrField = "BestBidDisplay";
                    leDepthBuffer = DepthBuffer.DefaultPricePreferenceChanged;
                    lbProcessed = ValidPriceVolume(lstrPriceVolume);
                    break;
                  case "BestOfferDisplay":
                    lstrField = "BestOfferDisplay";
                    leDepthBuffer = DepthBuffer.DefaultPricePreferenceChanged;
                    lbProcessed = ValidPriceVolume(lstrPriceVolume);
                    break;
                  case "LT":
                  case "LastTrade":
                    lstrField = "LastTrade";
                    leDepthBuffer = DepthBuffer.DefaultPricePreferenceChanged;
                    lbProcessed = ValidPriceVolume(lstrPriceVolume);
                    break;
                  // Total traded volume takes the sixth token without checking it; the trade
                  // update ignores it.
                  case "TTV":
                  case "TotalTradedVolume":    //Dupplicated here just for completeness
                    lstrField = "TotalTradedVolume";
                    leDepthBuffer = DepthBuffer.DefaultPricePreferenceChanged;
                    break;
                  // These fields keep the sixth token as given without checking it here; it is
                  // passed on when the price is formatted.
                  case "High":
                  case "Low":
                  case "Settlement":
                  case "SettlementHeld":
                  case "NetChange":
                    leDepthBuffer = DepthBuffer.DefaultPricePreferenceChanged;
                    break;
                  default:
                    lbProcessed = false;
                    break;
                }
              }

              //Field and PriceVolume and Levels
              if ((lbProcessed) && (strings.Length == 7))
              {
                // A seventh token must parse as an integer from 0 to 9. For example "3" gives
                // level 3, while "10" or "-1" rejects the topic. Topics with fewer tokens keep
                // level 0.
                int liTempLevel = 0;
                if (Int32.TryParse(this.Strings.GetValue(6).ToString(), out liTempLevel) && (liTempLevel >= 0) && (liTempLevel <= 9))
                {
                  liLevel = liTempLevel;
                }
                else
                {
                  lbProcessed = false;
                }
              }
            }
          }
          else
          {
            lbProcessed = false;
          }

          //Set the unique ID
          mstrUniqueID = lstrCategory + "." + lstrMarketID + "." + lstrField + "." + lstrPriceVolume + "." + liLevel.ToString();

          // The id just built is set whether or not validation passed. For example
          // Market.E.C.M.B.Decimal.3 and Market.E.C.M.Bid.Decimal.3 both give
          // "Market.M.Bid.Decimal.3". A five-token Mode topic gives "Market.M.MarketMode..0", with
          // the empty price-volume kind between two dots.
          if (lbProcessed)
          {
            //Set the values
            this.mstrExchangeID = lstrExchangeID;
            this.mstrContractID = lstrContractID;
            this.mstrMarketID = lstrMarketID;
            this.mstrCatagory = lstrCategory;
            this.mstrPriceVolume = lstrPriceVolume;
            this.miLevel = liLevel;
            this.mstrField = lstrField;
            // Example: Bid.Decimal.0 keeps Best, and Bid.Decimal.3 asks for Ten levels.
            // Descriptive fields stay at Best because their buffer is None.
            if ((leDepthBuffer == DepthBuffer.DefaultPricePreferenceChanged) && (liLevel > 0))
            {
              this.meDepthLevels = DepthLevels.Ten;
            }
            else
            {
              this.meDepthLevels = DepthLevels.Best;
            }

            this.meDepthBuffer = leDepthBuffer;


            lbValid = true;
          }
        }
      }

      return lbValid;
    }

    /// <summary>
    /// Lists every sixth-token value accepted for quote and last-trade fields; any other spelling
    /// rejects the topic.
    /// </summary>
    private bool ValidPriceVolume(string value)
    {
      switch (value)
      {
        case "Decimal":
        case "RealDecimal":
        case "ClearingDecimal":
        case "PriceFormatAndDecimal":
        case "PriceFormatAndRealDecimal":
        case "PriceFormatAndClearingDecimal":
        case "Volume":
          return true;
        default:
          return false;
      }
    }

    /// <summary>
    /// Creates a price or volume topic. 
    /// </summary>
    /// <param name="strings">The strings values passed as the topic identifier from excel</param>
    /// <returns>A valid topic if one could be created, or null if not</returns>
    new public static bool TryCreateTopic(ExcelDna.Integration.Rtd.ExcelRtdServer.Topic excelTopic, System.Array strings, out Topic topic)
    {
      // Builds the topic and lets Init decide. On failure the instance is dropped and the out
      // value is null.
      TopicMarket ltopic = new TopicMarket(excelTopic);

      if (ltopic.Init(strings))
      {
        topic = ltopic;
        return true;
      }
      else
      {
        topic = null;
        return false;
      }
    }

    public void RaiseEmptyValue()
    {
      // Pushes the placeholder regardless of the field, so the cell shows "--" instead of an old
      // value.
      this.RaiseNewValue(new UpdateData(this.TopicID, EMPTYVALUE));
    }

    /// <summary>
    /// Try to update the content from the market object
    /// </summary>
    public bool TryRaiseNewValue(Market market)
    {
      // Pushes a value only when the market-details switch produced one. A false result leaves the
      // cell as it is.
      UpdateData lupdatedata;
      if (this.TryGetTopicUpdate(market, out lupdatedata))
      {
        this.RaiseNewValue(lupdatedata);
        return true;
      }
      else
      {
        return false;
      }
    }

    /// <summary>
    /// Answers only descriptive fields, and only after the market reports ProcessedDetails.
    /// MarketMode and every price field fall through and give false.
    /// </summary>
    private bool TryGetTopicUpdate(Market market, out UpdateData updatedata)
    {
      bool lbUpdated = false;
      updatedata = null;
      if (market != null)
      {
        //Check that Status has been set otherwise will get -- in place of the market status attribute
        if (market.ProcessedDetails)
        {
          switch (this.Field)
          {
            case "ExchangeID":
              updatedata = new UpdateData(this.TopicID, market.ExchangeID);
              lbUpdated = true;
              break;
            case "ContractID":
              updatedata = new UpdateData(this.TopicID, market.ContractID);
              lbUpdated = true;
              break;
            case "MarketID":
              updatedata = new UpdateData(this.TopicID, market.MarketID);
              lbUpdated = true;
              break;
            case "ExchangeDescription":
              updatedata = new UpdateData(this.TopicID, market.ExchangeDescription);
              lbUpdated = true;
              break;
            case "ContractDescription":
              updatedata = new UpdateData(this.TopicID, market.ContractDescription);
              lbUpdated = true;
              break;
            case "MarketDescription":
              updatedata = new UpdateData(this.TopicID, market.MarketDescription);
              lbUpdated = true;
              break;
            case "ShortDescription":
              updatedata = new UpdateData(this.TopicID, market.MarketShortDescription);
              lbUpdated = true;
              break;
            case "ExpiryYear":
              // ExpiryDate is held as one integer of year, month and day digits. Integer division
              // by 10000 drops the last four digits and keeps the year.
              int liYear = market.ExpiryDate / 10000;
              updatedata = new UpdateData(this.TopicID, liYear);
              lbUpdated = true;
              break;
            case "ExpiryMonth":
              // Dividing by 100 drops the day digits, and modulo 100 then keeps the two month
              // digits.
              int liMonth = (market.ExpiryDate / 100) % 100;
              updatedata = new UpdateData(this.TopicID, liMonth);
              lbUpdated = true;
              break;
            case "Currency":
              updatedata = new UpdateData(this.TopicID, market.Currency);
              lbUpdated = true;
              break;
          }
        }
      }

      return lbUpdated;
    }

    /// <summary>
    /// Try to update the content from the market depth object
    /// </summary>
    public bool TryRaiseNewValue(MarketDepth depth)
    {
      // Same pattern as the market overload, but fed by depth data, which serves MarketMode and
      // the quote fields.
      UpdateData lupdatedata;
      if (this.TryGetTopicUpdate(depth, out lupdatedata))
      {
        this.RaiseNewValue(lupdatedata);
        return true;
      }
      else
      {
        return false;
      }
    }

    /// <summary>
    /// Answers MarketMode and the eight quote fields. When no quote exists it still reports true,
    /// with "--", so the cell is cleared and not left stale.
    /// </summary>
    private bool TryGetTopicUpdate(MarketDepth depth, out UpdateData updatedata)
    {
      bool lbUpdated = false;
      updatedata = null;

      if (depth != null)
      {
        switch (Field)
        {
          case "MarketMode":
            {
              updatedata = new UpdateData(this.TopicID, depth.Mode.ToString());
              lbUpdated = true;
              break;
            }
          case "BestBid":
          case "BestOffer":
          case "BestBidDisplay":
          case "BestOfferDisplay":
          case "Bid":
          case "Offer":
          case "BidDisplay":
          case "OfferDisplay":
            {
              // Starts from a fresh PriceVolume so a level beyond the book's depth still has an
              // object whose IsEmpty governs the reads below.
              PriceVolume lpv = new PriceVolume();
              bool lbDisplay = false;
              bool lbPasses = true;
              switch (Field)
              {
                case "BestBid":
                  {
                    // BestBid and BestBidDisplay both read DisplayBestBid; only the volume
                    // formatting below sets them apart.
                    lpv = depth.DisplayBestBid;
                    break;
                  }
                case "BestOffer":
                  {
                    lpv = depth.DisplayBestOffer;
                    break;
                  }
                case "BestBidDisplay":
                  {
                    lpv = depth.DisplayBestBid;
                    lbDisplay = true;
                    break;
                  }
                case "BestOfferDisplay":
                  {
                    lpv = depth.DisplayBestOffer;
                    lbDisplay = true;
                    break;
                  }
                case "Bid":
                  {
                    // Level is zero-based: with 3 bids, levels 0 to 2 are read, and level 3 leaves
                    // the fresh PriceVolume in place.
                    if ((depth.Bids.Count - 1) >= Level) { lpv = depth.Bids.GetByIndex(Level); }
                    break;
                  }
                case "Offer":
                  {
                    if ((depth.Offers.Count - 1) >= Level) { lpv = depth.Offers.GetByIndex(Level); }
                    break;
                  }
                case "BidDisplay":
                  {
                    if ((depth.Bids.Count - 1) >= Level)
                    {
                      lpv = depth.Bids.GetByIndex(Level);
                      lbDisplay = true;
                    }
                    break;
                  }
                case "OfferDisplay":
                  {
                    if ((depth.Offers.Count - 1) >= Level)
                    {
                      lpv = depth.Offers.GetByIndex(Level);
                      lbDisplay = true;
                    }
                    break;
                  }
                default:
                  {
                    lbPasses = false;
                    break;
                  }
              }

              if (lbPasses)
              {
                int? liVol = null;
                DALLEDEX.Price? lprice = null;
                // Price and volume stay null when the entry is empty, which leads to "--" for
                // volume or a null price passed to TryGetPrice.
                if ((lpv != null) && (!lpv.IsEmpty))
                {
                  lprice = lpv.Price;
                  liVol = lpv.Volume;
                }

                // The price-volume kind chosen in Init selects either a raw or decorated volume,
                // or a formatted price.
                switch (this.PriceVolume)
                {
                  case "Volume":
                  case "Quantity":
                    {
                      //Valid price volume request
                      if (liVol != null)
                      {
                        if (lbDisplay)
                        {
                          string lstrFormat;
                          // Display fields mark implied quotes in the text. A volume of 5 shows as
                          // "*(5)" when implied from an ask, "(5)" when implied from a bid, and
                          // "5" otherwise.
                          switch (lpv.ImpliedPriceType)
                          {
                            case DALLEDEX.ImpliedPriceType.FromImpliedAsk:
                              {
                                lstrFormat = "*({0})";
                                break;
                              }
                            case DALLEDEX.ImpliedPriceType.FromImpliedBid:
                              {
                                lstrFormat = "({0})";
                                break;
                              }
                            default:
                              {
                                lstrFormat = "{0}";
                                break;
                              }
                          }
                          updatedata = new UpdateData(this.TopicID, string.Format(lstrFormat, lpv.Volume));
                        }
                        else
                        {
                          // Non-display fields send the volume as a number, so the cell can take
                          // part in arithmetic.
                          updatedata = new UpdateData(this.TopicID, lpv.Volume);
                        }
                        lbUpdated = true;
                      }
                      else
                      {
                        updatedata = new UpdateData(this.TopicID, EMPTYVALUE);
                        lbUpdated = true;
                      }
                      break;
                    }
                  default:
                    {
                      //Expect a price related field, validate the field and get the formatted price
                      object lobjFormatted = null;
                      // All price kinds go through RtdServer.TryGetPrice with this depth's market.
                      // When it returns false the cell gets "--".
                      if (RtdServer.TryGetPrice(lprice, depth.Market, this.PriceVolume, out lobjFormatted))
                      {
                        updatedata = new UpdateData(this.TopicID, lobjFormatted);
                        lbUpdated = true;
                      }
                      else
                      {
                        updatedata = new UpdateData(this.TopicID, EMPTYVALUE);
                        lbUpdated = true;
                      }
                      break;
                    }
                }
              }
              break;
            }
        }
      }

      return lbUpdated;
    }

    /// <summary>
    /// Try to update the content from the market trade object
    /// </summary>
    public bool TryRaiseNewValue(MarketTrade trade)
    {
      // Trade updates serve LastTrade, TotalTradedVolume and NetChange. Other fields give false
      // and nothing is raised.
      UpdateData lupdatedata;
      if (this.TryGetTopicUpdate(trade, out lupdatedata))
      {
        this.RaiseNewValue(lupdatedata);
        return true;
      }
      else
      {
        return false;
      }
    }

    /// <summary>
    /// An empty or missing last trade yields "--" and not false, so the cell is cleared.
    /// </summary>
    private bool TryGetTopicUpdate(MarketTrade trade, out UpdateData updatedata)
    {
      bool lbUpdated = false;
      updatedata = null;

      if (trade != null)
      {
        switch (Field)
        {
          case "LastTrade":
            {
              // The sixth token chooses between the raw volume and a price formatted by
              // TryGetPrice for this trade's market.
              PriceVolume lpv = trade.LastTrade;
              if ((lpv != null) && (!lpv.IsEmpty))
              {
                switch (this.PriceVolume)
                {
                  case "Volume":
                  case "Quantity":
                    {
                      updatedata = new UpdateData(this.TopicID, lpv.Volume);
                      lbUpdated = true;
                      break;
                    }
                  default:
                    {
                      //Validate the field and get the formatted price
                      object lobjFormatted = null;
                      if (RtdServer.TryGetPrice(lpv.Price, trade.Market, this.PriceVolume, out lobjFormatted))
                      {
                        updatedata = new UpdateData(this.TopicID, lobjFormatted);
                        lbUpdated = true;
                      }
                      else
                      {
                        updatedata = new UpdateData(this.TopicID, EMPTYVALUE);
                        lbUpdated = true;
                      }
                      break;
                    }
                }
              }
              else
              {
                updatedata = new UpdateData(this.TopicID, EMPTYVALUE);
                lbUpdated = true;
              }
              break;
            }
          // Total traded volume is sent as the trade reports it, whatever the sixth token is.
          case "TotalTradedVolume": updatedata = new UpdateData(this.TopicID, trade.TotalTradedVolume); lbUpdated = true; break;

          // Net change uses the trade's display value directly and does not go through
          // TryGetPrice.
          case "NetChange": updatedata = new UpdateData(this.TopicID, trade.DisplayNetChange); lbUpdated = true; break;
        }
      }
      return lbUpdated;
    }

    /// <summary>
    /// Try to update the content from the market settlement object
    /// </summary>
    public bool TryRaiseNewValue(Settlement settlement)
    {
      // Settlement updates serve only Settlement and SettlementHeld topics.
      UpdateData lupdatedata;
      if (this.TryGetTopicUpdate(settlement, out lupdatedata))
      {
        this.RaiseNewValue(lupdatedata);
        return true;
      }
      else
      {
        return false;
      }
    }

    /// <summary>
    /// Each settlement field is formatted with the stored price-volume kind; a formatting failure
    /// still counts as an update and sends "--".
    /// </summary>
    private bool TryGetTopicUpdate(Settlement settlement, out UpdateData updatedata)
    {
      bool lbUpdated = false;
      updatedata = null;
      if (settlement != null)
      {
        switch (Field)
        {
          case "Settlement":
            {
              object lobjFormatted = null;
              if (RtdServer.TryGetPrice(settlement.SettlementPrice, settlement.Market, this.PriceVolume, out lobjFormatted))
              {
                updatedata = new UpdateData(this.TopicID, lobjFormatted);
                lbUpdated = true;
              }
              else
              {
                updatedata = new UpdateData(this.TopicID, EMPTYVALUE);
                lbUpdated = true;
              }
              break;
            }
          case "SettlementHeld":
            {
              object lobjFormatted = null;
              if (RtdServer.TryGetPrice(settlement.SettlementHeldPrice, settlement.Market, this.PriceVolume, out lobjFormatted))
              {
                updatedata = new UpdateData(this.TopicID, lobjFormatted);
                lbUpdated = true;
              }
              else
              {
                updatedata = new UpdateData(this.TopicID, EMPTYVALUE);
                lbUpdated = true;
              }
              break;
            }
        }
      }
      return lbUpdated;
    }

    /// <summary>
    /// Try to update the content from the market high low object
    /// </summary>
    public bool TryRaiseNewValue(HighLow highlow)
    {
      // High/low updates serve only High and Low topics.
      UpdateData lupdatedata;
      if (this.TryGetTopicUpdate(highlow, out lupdatedata))
      {
        this.RaiseNewValue(lupdatedata);
        return true;
      }
      else
      {
        return false;
      }
    }

    /// <summary>
    /// Mirrors the settlement method: the chosen price is formatted for the update's market, and a
    /// failed format sends "--" and still returns true.
    /// </summary>
    private bool TryGetTopicUpdate(HighLow highlow, out UpdateData updatedata)
    {
      bool lbUpdated = false;
      updatedata = null;
      if (highlow != null)
      {
        switch (Field)
        {
          case "High":
            {
              object lobjFormatted = null;
              if (RtdServer.TryGetPrice(highlow.HighPrice, highlow.Market, this.PriceVolume, out lobjFormatted))
              {
                updatedata = new UpdateData(this.TopicID, lobjFormatted);
                lbUpdated = true;
              }
              else
              {
                updatedata = new UpdateData(this.TopicID, EMPTYVALUE);
                lbUpdated = true;
              }
              break;
            }
          case "Low":
            {
              object lobjFormatted = null;
              if (RtdServer.TryGetPrice(highlow.LowPrice, highlow.Market, this.PriceVolume, out lobjFormatted))
              {
                updatedata = new UpdateData(this.TopicID, lobjFormatted);
                lbUpdated = true;
              }
              else
              {
                updatedata = new UpdateData(this.TopicID, EMPTYVALUE);
                lbUpdated = true;
              }
              break;
            }
        }
      }
      return lbUpdated;
    }
    #endregion Public Methods
  }
}
