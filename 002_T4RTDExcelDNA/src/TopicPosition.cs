/*
 * Represents one Excel RTD subscription to a single field of a trading position, identified by
 * account, exchange, contract and market. TryCreateTopic builds the topic and runs Init, which
 * parses the formula arguments and keeps the topic only if they are valid. When a Position
 * arrives, TryRaiseNewValue picks the requested field in TryGetTopicUpdate. A TryCreateUpdateData
 * overload matching the field's type then decides whether an update is due, and only then is
 * RaiseNewValue called on the base Topic. mdecLastValue and mstrLastValue hold what was last sent
 * and are shared across the overloads, so each instance serves just one field.
 */
using System;
using System.Collections.Generic;
using T4RTDExcelDNA;
using RTD = ExcelDna.Integration.Rtd;

namespace T4RTDExcelDNA;

internal class TopicPosition : Topic
{

    /// <summary>
    /// Shown in the cell when there is no value, both by RaiseEmptyValue and on the first null
    /// value an overload sees.
    /// </summary>
    const string EMPTYVALUE = "--";
    /// <summary>
    /// Price-format argument, the seventh formula string, handed to RtdServer.TryGetPrice; it stays
    /// empty when only six strings are given.
    /// </summary>
    string mstrPriceVolume;
    /// <summary>
    /// Built in Init even when parsing fails, but only inside the "Position" branch, so it stays
    /// null if the first string is anything else.
    /// </summary>
    string mstrUniqueID;
    /// <summary>
    /// False for the Description field, which Init still accepts, and false when fewer than six
    /// strings arrive; exposed through Subscribe.
    /// </summary>
    bool mbSubscribed;
    string msAccountNumber = "";
    string msExchangeID = "";
    string msContractID = "";
    string msMarketID = "";
    /// <summary>
    /// Last numeric value pushed, used to suppress repeats; dates are stored here as their Ticks
    /// count rather than as a DateTime.
    /// </summary>
    decimal? mdecLastValue = null;
    /// <summary>
    /// Last string pushed; while it is empty, a null value makes an overload send "--" and store it
    /// here, so later nulls produce no update.
    /// </summary>
    string mstrLastValue = "";


    /// <summary>
    /// Protected so instances come only through TryCreateTopic, which runs Init before handing one
    /// out.
    /// </summary>
    protected TopicPosition(RTD.ExcelRtdServer.Topic excelTopic) : base(excelTopic)
    {


    }


    /// <summary>
    /// Parses the RTD formula arguments: index 0 is the topic kind, 1 to 4 are account, exchange,
    /// contract and market, 5 is the field and the optional 6 is the price format. Returns true
    /// only when SetStrings accepts the array, the kind is "Position" and none of the five required
    /// parts is blank.
    /// </summary>
    protected internal override bool Init(Array strings)
    {
        bool success = false;
        // SetStrings belongs to the base Topic; when it fails nothing here is parsed and UniqueID
        // stays unset.
        if (this.SetStrings(strings))
        {
            var enumName = strings.GetValue(0).ToString();
            // Parse
            if (enumName == "Position")
            {
                var accountNumber = "";
                var exchangeId = "";
                var contractId = "";
                var marketId = "";
                var field = "";
                var volume = "";
                bool valid = true;

                // Fewer than six strings reject the request, which still gets an ID of
                // "Position.....".
                if (strings.Length >= 6)
                {
                    accountNumber = strings.GetValue(1).ToString();
                    exchangeId = strings.GetValue(2).ToString();
                    contractId = strings.GetValue(3).ToString();
                    marketId = strings.GetValue(4).ToString();
                    field = strings.GetValue(5).ToString();

                    // With eight or more strings the length is not 7, so the price format is then
                    // left empty rather than read from index 6.
                    if (strings.Length == 7)
                    {
                        volume = strings.GetValue(6).ToString();
                    }

                    mbSubscribed = true;
                    // Subscribe is decided before the blank check, so it is set even for a request
                    // that turns out invalid.
                    if (field == "Description")
                    {
                        mbSubscribed = false;
                    }

                    // Whitespace-only parts count as missing; for example an exchange of " "
                    // rejects the topic.
                    if ((string.IsNullOrWhiteSpace(accountNumber) || string.IsNullOrWhiteSpace(exchangeId) || string.IsNullOrWhiteSpace(contractId) || string.IsNullOrWhiteSpace(marketId)) || string.IsNullOrWhiteSpace(field))
                    {
                        valid = false;
                    }
                }
                else
                {
                    valid = false;
                }

                // Example: strings Position, A1, EX, C1, M1, Net give "Position.A1.EX.C1.M1.Net";
                // the price format is not part of the key.
                mstrUniqueID = $"{enumName}.{accountNumber}.{exchangeId}.{contractId}.{marketId}.{field}";

                // Fields are copied only on success, so a rejected topic keeps its empty defaults.
                if (valid)
                {
                    msAccountNumber = accountNumber;
                    msExchangeID = exchangeId;
                    msContractID = contractId;
                    msMarketID = marketId;
                    this.mstrField = field;
                    mstrPriceVolume = volume;
                    success = true;
                }
            }

        }

        return success;
    }

    public string AccountNumber
    {
        get { return msAccountNumber; }
    }

    public string ExchangeID
    {
        get { return msExchangeID; }
    }

    public string ContractID
    {
        get { return msContractID; }
    }

    public string MarketID
    {
        get { return msMarketID; }
    }

    public override string UniqueID
    {
        get { return mstrUniqueID; }
    }

    public string PriceVolume
    {
        get { return mstrPriceVolume; }
    }


    /// <summary>
    /// Use this instead of the constructor; on failure the half-built topic is dropped and topic
    /// comes back null.
    /// </summary>
    public static bool TryCreateTopic(RTD.ExcelRtdServer.Topic excelTopic, Array strings, out TopicPosition topic)
    {
        var topic2 = new TopicPosition(excelTopic);
        if (topic2.Init(strings))
        {
            topic = topic2;
            return true;
        }
        topic = null;
        return false;
    }

    /// <summary>
    /// Price overload: when the price is judged changed, it is formatted by RtdServer.TryGetPrice
    /// with the market and PriceVolume, and an update is made only if that formatting succeeds.
    /// mdecLastValue is stored before formatting, so the price counts as seen even when formatting
    /// fails.
    /// </summary>
    bool TryCreateUpdateData(int topicid, Market market, DALLEDEX.Price? value, out UpdateData updatedata)
    {
        updatedata = null;
        bool success = false;
        if (value.HasValue)
        {
            if ((!mdecLastValue.HasValue) || (!mdecLastValue.Equals(value)))
            {
                mdecLastValue = (decimal?)value;
                object val;
                if (RtdServer.TryGetPrice(value.Value, market, PriceVolume, out val))
                {
                    updatedata = new UpdateData(topicid, val);
                    success = true;
                }
            }
        }
        else if (string.IsNullOrEmpty(mstrLastValue))
        {
            // A null price sends "--" once; after that mstrLastValue is no longer empty, so
            // further nulls produce no update.
            mstrLastValue = EMPTYVALUE;
            updatedata = new UpdateData(topicid, mstrLastValue);
            success = true;
        }

        return success;
    }

    /// <summary>
    /// Integer overload: the value is kept widened to decimal in mdecLastValue, while the int
    /// itself is sent to Excel.
    /// </summary>
    bool TryCreateUpdateData(int topicid, int value, out UpdateData updatedata)
    {
        updatedata = null;
        bool success = false;

        if ((!mdecLastValue.HasValue) ||
            (!mdecLastValue.Equals(value)))
        {
            mdecLastValue = value;
            updatedata = new UpdateData(topicid, value);
            success = true;
        }
        else if (string.IsNullOrEmpty(mstrLastValue))
        {
            mstrLastValue = EMPTYVALUE;
            updatedata = new UpdateData(topicid, mstrLastValue);
            success = true;
        }

        return success;
    }

    /// <summary>
    /// Decimal overload: compares the unwrapped values with decimal.Equals, so 1.50 after 1.5
    /// counts as unchanged and sends nothing.
    /// </summary>
    bool TryCreateUpdateData(int topicid, decimal? value, out UpdateData updatedata)
    {
        updatedata = null;
        bool success = false;

        if (value.HasValue)
        {
            if ((!mdecLastValue.HasValue) ||
                    (!mdecLastValue.Value.Equals(value.Value)))
            {
                mdecLastValue = value;
                updatedata = new UpdateData(topicid, value.Value);
                success = true;
            }
        }
        else if (string.IsNullOrEmpty(mstrLastValue))
        {
            mstrLastValue = EMPTYVALUE;
            updatedata = new UpdateData(topicid, mstrLastValue);
            success = true;
        }

        return success;
    }

    /// <summary>
    /// Date overload: the last date is kept as its Ticks in mdecLastValue, which a decimal holds
    /// exactly, while the DateTime itself is sent to Excel.
    /// </summary>
    bool TryCreateUpdateData(int topicid, DateTime? value, out UpdateData updatedata)
    {
        updatedata = null;
        bool success = false;

        if (value.HasValue)
            {
                if ((!mdecLastValue.HasValue) ||
                        (!mdecLastValue.Value.Equals(value.Value.Ticks)))
                {
                    mdecLastValue = value.Value.Ticks;
                    updatedata = new UpdateData(topicid, value.Value);
                    success = true;
                }
            }
            else if (string.IsNullOrEmpty(mstrLastValue))
            {
                mstrLastValue = EMPTYVALUE;
                updatedata = new UpdateData(topicid, mstrLastValue);
                success = true;
            }

        return success;
    }

    /// <summary>
    /// String overload: trims before comparing, so "ABC " after "ABC" sends nothing; it tracks only
    /// mstrLastValue and leaves mdecLastValue alone.
    /// </summary>
    bool TryCreateUpdateData(int topicid, string value, out UpdateData updatedata)
    {
        updatedata = null;
        bool success = false;
        var val = value.Trim();       

        if (!mstrLastValue.Equals(val))
        {
            mstrLastValue = val;
            updatedata = new UpdateData(topicid, val);
            success = true;
        }
        else if (string.IsNullOrEmpty(mstrLastValue))
        {
            // Reached when the trimmed value equals an empty mstrLastValue; for the first empty
            // string that means "--" is shown instead of a blank.
            mstrLastValue = EMPTYVALUE;
            updatedata = new UpdateData(topicid, mstrLastValue);
            success = true;
        }


        return success;
    }

    /// <summary>
    /// Pushes "--" straight through the base Topic without touching the last-value fields, so the
    /// next real value is still compared with what was stored before.
    /// </summary>
    public void RaiseEmptyValue()
    {
        base.RaiseNewValue(new UpdateData(TopicID, EMPTYVALUE));
    }

    /// <summary>
    /// Returns true only when an update was raised; false covers no processed data yet, a value
    /// that needs no update, or a field not handled here.
    /// </summary>
    public bool TryRaiseNewValue(Position position)
    {
        UpdateData updatedata;
        if (this.TryGetTopicUpdate(position, out updatedata))
        {
            this.RaiseNewValue(updatedata);
            return true;
        }
    
        return false;
    }

    /// <summary>
    /// Maps the field name from the formula to one Position property; a field matching no case,
    /// such as Description, leaves success false. Nothing is produced until the position reports
    /// ProcessedDetails.
    /// </summary>
    bool TryGetTopicUpdate(Position position, out UpdateData updatedata)
    {
        updatedata = null;
        bool success = false;

        if ((position != null) && (position.ProcessedDetails))
        {
        switch (this.Field)
        {
            case "ExchangeID":
                success = TryCreateUpdateData(this.TopicID, position.Market.ExchangeID, out updatedata);
                break;
            case "ContractID":
                success = TryCreateUpdateData(this.TopicID, position.Market.ContractID, out updatedata);
                break;
            case "MarketID":
                success = TryCreateUpdateData(this.TopicID, position.Market.MarketID, out updatedata);
                break;
            case "MarketDescription":
                success = TryCreateUpdateData(this.TopicID, position.Market.MarketDescription, out updatedata);
                break;
            case "AverageOpenPrice":
                // Price-type fields also pass position.Market so TryGetPrice can format them for
                // that market.
                success = TryCreateUpdateData(this.TopicID, position.Market, position.AverageOpenPrice, out updatedata);
                break;
            case "Buys":
                success = TryCreateUpdateData(this.TopicID, position.Buys, out updatedata);
                break;
            case "Sells":
                success = TryCreateUpdateData(this.TopicID, position.Sells, out updatedata);
                break;
            case "DayBuys":
                success = TryCreateUpdateData(this.TopicID, position.DayBuys, out updatedata);
                break;
            case "DaySells":
                success = TryCreateUpdateData(this.TopicID, position.DaySells, out updatedata);
                break;
            case "WorkingBuys":
                success = TryCreateUpdateData(this.TopicID, position.WorkingBuys, out updatedata);
                break;
            case "WorkingSells":
                success = TryCreateUpdateData(this.TopicID, position.WorkingSells, out updatedata);
                break;
            case "UPL":
                success = TryCreateUpdateData(this.TopicID, position.UPL, out updatedata);
                break;
            case "RPL":
                success = TryCreateUpdateData(this.TopicID, position.RPL, out updatedata);
                break;
            case "UPLTrade":
                success = TryCreateUpdateData(this.TopicID, position.UPLTrade, out updatedata);
                break;
            case "OvernightUPL":
                success = TryCreateUpdateData(this.TopicID, position.OvernightUPL, out updatedata);
                break;
            case "TotalBuyFillPrice":
                success = TryCreateUpdateData(this.TopicID, position.Market, position.TotalBuyFillPrice, out updatedata);
                break;
            case "TotalSellFillPrice":
                success = TryCreateUpdateData(this.TopicID, position.Market, position.TotalSellFillPrice, out updatedata);
                break;
            case "DayTotalBuyFillPrice":
                success = TryCreateUpdateData(this.TopicID, position.Market, position.DayTotalBuyFillPrice, out updatedata);
                break;
            case "DayTotalSellFillPrice":
                success = TryCreateUpdateData(this.TopicID, position.Market, position.DayTotalSellFillPrice, out updatedata);
                break;
            case "TotalOpenPrice":
                success = TryCreateUpdateData(this.TopicID, position.Market, position.TotalOpenPrice, out updatedata);
                break;
            case "TotalOpenVolume":
                success = TryCreateUpdateData(this.TopicID, position.TotalOpenVolume, out updatedata);
                break;
            case "TotalOvernightPrice":
                success = TryCreateUpdateData(this.TopicID, position.Market, position.TotalOvernightPrice, out updatedata);
                break;
            case "OvernightPosition":
                success = TryCreateUpdateData(this.TopicID, position.OvernightPosition, out updatedata);
                break;
            case "Margin":
                success = TryCreateUpdateData(this.TopicID, position.Margin, out updatedata);
                break;
            case "PrevMargin":
                success = TryCreateUpdateData(this.TopicID, position.PrevMargin, out updatedata);
                break;
            case "MP":
                success = TryCreateUpdateData(this.TopicID, position.MP, out updatedata);
                break;
            case "Premium":
                success = TryCreateUpdateData(this.TopicID, position.Premium, out updatedata);
                break;
            case "Net":
                success = TryCreateUpdateData(this.TopicID, position.Net, out updatedata);
                break;
            case "DayNet":
                success = TryCreateUpdateData(this.TopicID, position.DayNet, out updatedata);
                break;
            case "PrevNet":
                success = TryCreateUpdateData(this.TopicID, position.PrevNet, out updatedata);
                break;
            case "Worst":
                success = TryCreateUpdateData(this.TopicID, position.Worst, out updatedata);
                break;
            case "PL":
                success = TryCreateUpdateData(this.TopicID, position.PL, out updatedata);
                break;
            case "PLTrade":
                success = TryCreateUpdateData(this.TopicID, position.PLTrade, out updatedata);
                break;
            case "DayPL":
                success = TryCreateUpdateData(this.TopicID, position.DayPL, out updatedata);
                break;
            case "DayPLTrade":
                success = TryCreateUpdateData(this.TopicID, position.DayPLTrade, out updatedata);
                break;
            case "UPLUSD":
                success = TryCreateUpdateData(this.TopicID, position.UPLUSD, out updatedata);
                break;
            case "UPLTUSD":
                success = TryCreateUpdateData(this.TopicID, position.UPLTUSD, out updatedata);
                break;
            case "DayRPL":
                success = TryCreateUpdateData(this.TopicID, position.DayRPL, out updatedata);
                break;
            case "DayRPLUSD":
                success = TryCreateUpdateData(this.TopicID, position.DayRPLUSD, out updatedata);
                break;
            case "DayUPL":
                success = TryCreateUpdateData(this.TopicID, position.DayUPL, out updatedata);
                break;
            case "DayUPLUSD":
                success = TryCreateUpdateData(this.TopicID, position.DayUPLUSD, out updatedata);
                break;
            case "DayUPLTrade":
                success = TryCreateUpdateData(this.TopicID, position.DayUPLTrade, out updatedata);
                break;
            case "DayUPLTUSD":
                success = TryCreateUpdateData(this.TopicID, position.DayUPLTUSD, out updatedata);
                break;
            case "UPLPrevDayHeldSettleSettle":
                // These properties are nullable; GetValueOrDefault turns null into the underlying
                // type's default rather than passing null on.
                success = TryCreateUpdateData(this.TopicID, position.UPLPrevDayHeldSettleSettle.GetValueOrDefault(), out updatedata);
                break;
            case "UPLCurDayHeldSettle":
                success = TryCreateUpdateData(this.TopicID, position.UPLCurDayHeldSettle.GetValueOrDefault(), out updatedata);
                break;
            case "UPLTotalSettle":
                success = TryCreateUpdateData(this.TopicID, position.UPLTotalSettle.GetValueOrDefault(), out updatedata);
                break;
            case "UPLPrevDayMidPrice":
                success = TryCreateUpdateData(this.TopicID, position.UPLPrevDayMidPrice.GetValueOrDefault(), out updatedata);
                break;
            case "UPLCurDayMidPrice":
                success = TryCreateUpdateData(this.TopicID, position.UPLCurDayMidPrice.GetValueOrDefault(), out updatedata);
                break;
            case "UPLTotalMidPrice":
                success = TryCreateUpdateData(this.TopicID, position.UPLTotalMidPrice.GetValueOrDefault(), out updatedata);
                break;
            case "UPLPrevDayTheo":
                success = TryCreateUpdateData(this.TopicID, position.UPLPrevDayTheo.GetValueOrDefault(), out updatedata);
                break;
            case "UPLCurDayTheo":
                success = TryCreateUpdateData(this.TopicID, position.UPLCurDayTheo.GetValueOrDefault(), out updatedata);
                break;
            case "UPLTotalTheo":
                success = TryCreateUpdateData(this.TopicID, position.UPLTotalTheo.GetValueOrDefault(), out updatedata);
                break;
            case "FeesAndCommissions":
                success = TryCreateUpdateData(this.TopicID, position.FeesAndCommissions, out updatedata);
                break;
            case "TradeDate":
                success = TryCreateUpdateData(this.TopicID, position.TradeDate, out updatedata);
                break;
            case "AverageLongPrice":
                success = TryCreateUpdateData(this.TopicID, position.Market, position.AverageLongPrice, out updatedata);
                break;
            case "AverageShortPrice":
                success = TryCreateUpdateData(this.TopicID, position.Market, position.AverageShortPrice, out updatedata);
                break;
            case "DayAverageLongPrice":
                success = TryCreateUpdateData(this.TopicID, position.Market, position.DayAverageLongPrice, out updatedata);
                break;
            case "DayAverageShortPrice":
                success = TryCreateUpdateData(this.TopicID, position.Market, position.DayAverageShortPrice, out updatedata);
                break;
            case "Currency":
                success = TryCreateUpdateData(this.TopicID, position.Market.Currency, out updatedata);
                break;
        }
    }
        
        return success;
    }

    /// <summary>
    /// False for the Description field and for requests with fewer than six strings; otherwise true
    /// once Init has run.
    /// </summary>
    public bool Subscribe
    {
        get { return mbSubscribed; }
    }


}
