/*
 * Represents an Excel RTD request for the markets of one exchange and contract, optionally
 * narrowed by a strategy type. Init accepts exactly three or four tokens and stores them, and
 * TryCreateTopic keeps the topic only when Init passes.
 */
using System;
using DALLEDEX;

namespace T4RTDExcelDNA
{
  public class TopicMarketList : Topic
  {
    private string mstrExchangeID;
    private string mstrContractID;
    private StrategyType meStrategyType;
    public string ExchangeID { get { return mstrExchangeID; } }
    public string ContractID { get { return mstrContractID; } }
    public StrategyType StrategyType { get { return meStrategyType; } }

    public TopicMarketList(ExcelDna.Integration.Rtd.ExcelRtdServer.Topic excelTopic)
      : base(excelTopic)
    {
    }

    /// <summary>
    /// Only the token count is checked. Three tokens give StrategyType.None, four add a strategy
    /// type, and any other count rejects the topic.
    /// </summary>
    protected internal override bool Init(System.Array strings)
    {
      bool lbValid = false;

      if (this.SetStrings(strings))
      {
        //Request for full list of markets on an exchange/contract
        // => Category.ExchangeID.ContractID
        // => Category.ExchangeID.ContractID.StrategyType (number or name)

        if (strings.Length == 3)
        {
          this.mstrExchangeID = strings.GetValue(1).ToString();
          this.mstrContractID = strings.GetValue(2).ToString();
          this.meStrategyType = StrategyType.None;
          lbValid = true;
        }
        else if (strings.Length == 4)
        {
          this.mstrExchangeID = strings.GetValue(1).ToString();
          this.mstrContractID = strings.GetValue(2).ToString();

          String lstrStrategyType = strings.GetValue(3).ToString();
          Int32 liStrategyType = 0;
          StrategyType leStrategyType = StrategyType.None;

          // A numeric token is cast straight to the enum, so "2" maps to whatever member has value
          // 2. A non-numeric token is matched by name.
          if (Int32.TryParse(lstrStrategyType, out liStrategyType))
          {
            this.meStrategyType = (StrategyType)(liStrategyType);
          }
          else if (System.Enum.TryParse(lstrStrategyType, out leStrategyType))
          {
            this.meStrategyType = leStrategyType;
          }
          else
          {
            // An unknown strategy name still gives a valid topic, using None.
            this.meStrategyType = StrategyType.None;
          }
          lbValid = true;
        }
      }

      return lbValid;
    }

    /// <summary>
    /// Returns the topic only when Init accepts the tokens; otherwise the out value is null.
    /// </summary>
    new public static bool TryCreateTopic(ExcelDna.Integration.Rtd.ExcelRtdServer.Topic excelTopic, System.Array strings, out Topic topic)
    {
      TopicMarketList ltopic = new TopicMarketList(excelTopic);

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

    /// <summary>
    /// A unique id for this topic
    /// </summary>
    public override string UniqueID
    {
      get
      {
        // The base class field, which Init here never assigns, joined with the exchange,
        // contract and strategy type, so different lists have different ids.
        return this.mstrField + "|" + this.mstrExchangeID + "|" + this.mstrContractID + "|" + this.meStrategyType;
      }
    }
  }
}
