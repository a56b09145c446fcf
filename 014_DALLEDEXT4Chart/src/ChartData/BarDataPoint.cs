/*
 * Builds immutable bar data points and picks one of two IBarDataPoint types depending on whether
 * the prices are whole numbers. The CreateBar factories test open, high, low and close with % 1.
 * If all four are integral, the bar is stored in BarDataPoint with int price fields; otherwise it
 * goes into BarDataPointF with double properties. Both types expose the same read-only members and
 * return themselves from Value. Both also format the same ToString text headed by their runtime
 * type name, so callers can use them interchangeably through the interface.
 */
using System;

using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;

namespace DALLEDEX.T4Chart.ChartData
{
   /// <summary>
   /// A data point that represents a time-aggregate observation of market 
   /// data expressed as whole-number prices.
   /// </summary>
   public sealed class BarDataPoint : IBarDataPoint
   {
      /// <summary>
      /// Builds a bar from raw values. Example: open 100, high 102, low 99 and close 101 all leave
      /// a zero remainder, so a BarDataPoint is built from those ints. If high were 101.5 instead,
      /// its remainder of 0.5 sends the whole bar to BarDataPointF, which keeps every price as a
      /// double.
      /// </summary>
      public static IBarDataPoint CreateBar(DateTime time, DateTime closetime,
         double open, double high, double low, double close, int volume, int bidvolume,
         int offervolume, int tradecount, int bidtrades, int offertrades, DateTime tradedate, object tag,
         bool islive)
      {
         // A NaN or infinite price also gives a non-zero (NaN) remainder, so such bars take the
         // double path.
         bool hasDec = (((open % 1) != 0) || ((high % 1) != 0) || ((low % 1) != 0) || ((close % 1) != 0));

         if (!hasDec)
         {
            // The int casts lose no fraction here, because each price was just shown to have none.
            return new BarDataPoint(time, closetime, (int)open, (int)high, (int)low, (int)close, volume, bidvolume, offervolume, tradecount, bidtrades, offertrades, tradedate, tag, islive);
         }
         else
         {
            return new BarDataPointF(time, closetime, open, high, low, close, volume, bidvolume, offervolume, tradecount, bidtrades, offertrades, tradedate, tag, islive);
         }
      }

      /// <summary>
      /// Copies any IBarDataPoint into a new instance using the same whole-number test. A bar whose
      /// prices are all integral is stored in the int form, and one with any fractional price keeps
      /// doubles. Tag is carried over as the same object reference.
      /// </summary>
      public static IBarDataPoint CreateBar(IBarDataPoint bar)
      {
         bool hasDec = (((bar.Open % 1) != 0) || ((bar.High % 1) != 0) || ((bar.Low % 1) != 0) || ((bar.Close % 1) != 0));

         if (!hasDec)
         {
            return new BarDataPoint(bar.Time, bar.CloseTime, (int)bar.Open, (int)bar.High, (int)bar.Low, (int)bar.Close, bar.Volume, bar.VolumeAtBid, bar.VolumeAtOffer, bar.Trades,
               bar.TradesAtBid, bar.TradesAtOffer, bar.TradeDate, bar.Tag, bar.IsLive);
         }
         else
         {
            return new BarDataPointF(bar.Time, bar.CloseTime, bar.Open, bar.High, bar.Low, bar.Close, bar.Volume, bar.VolumeAtBid, bar.VolumeAtOffer, bar.Trades,
               bar.TradesAtBid, bar.TradesAtOffer, bar.TradeDate, bar.Tag, bar.IsLive);
         }
      }

      readonly DateTime mTime;
      readonly DateTime mCloseTime;
      readonly DateTime mTradeDate;
      readonly object mTag;

      /// <summary>
      /// Prices are held as ints; the double getters below widen them back, so Open returns exactly
      /// the whole value that was passed in.
      /// </summary>
      readonly int mOpenTicks;
      readonly int mHighTicks;
      readonly int mLowTicks;
      readonly int mCloseTicks;

      readonly int mVolume;
      readonly int mVolumeAtBid;
      readonly int mVolumeAtOffer;

      readonly int mTrades;
      readonly int mTradesAtBid;
      readonly int mTradesAtOffer;

      readonly bool mIsLive = false;

      /// <summary>
      /// Expects prices already in int form. CreateBar only gets here after its whole-number check,
      /// but direct callers must supply integral prices themselves.
      /// </summary>
      public BarDataPoint(DateTime time, DateTime closetime,
         int open, int high, int low, int close, int volume, int bidvolume,
         int offervolume, int tradecount, int bidtrades, int offertrades, DateTime tradedate, object tag,
         bool islive)
      {
         this.mTime = time;
         this.mCloseTime = closetime;
         this.mOpenTicks = open;
         this.mHighTicks = high;
         this.mLowTicks = low;
         this.mCloseTicks = close;
         this.mVolume = volume;
         this.mVolumeAtBid = bidvolume;
         this.mVolumeAtOffer = offervolume;
         this.mTrades = tradecount;
         this.mTradesAtBid = bidtrades;
         this.mTradesAtOffer = offertrades;

         this.mIsLive = islive;
         this.mTradeDate = tradedate;
         this.mTag = tag;
      }

      #region IBarDataPoint Members

      public DateTime Time
      {
         get { return mTime; }
      }

      public DateTime CloseTime
      {
         get { return mCloseTime; }
      }

      /// <summary>
      /// Implicit int-to-double conversion, with no scaling applied.
      /// </summary>
      public double Open
      {
         get { return mOpenTicks; }
      }

      public double High
      {
         get { return mHighTicks; }
      }

      public double Low
      {
         get { return mLowTicks; }
      }

      public double Close
      {
         get { return mCloseTicks; }
      }

      public int Volume
      {
         get { return mVolume; }
      }

      public int VolumeAtBid
      {
         get { return mVolumeAtBid; }
      }

      public int VolumeAtOffer
      {
         get { return mVolumeAtOffer; }
      }

      public int Trades
      {
         get { return mTrades; }
      }

      public int TradesAtBid
      {
         get { return mTradesAtBid; }
      }

      public int TradesAtOffer
      {
         get { return mTradesAtOffer; }
      }

      public bool IsLive
      {
         get { return mIsLive; }
      }

      public DateTime TradeDate
      {
         get { return mTradeDate; }
      }

      public object Tag
      {
         get { return mTag; }
      }

      #endregion

      /// <summary>
      /// GetType().Name heads the text so a log line shows which representation a bar uses. The
      /// trade date is printed without time of day, while Time is printed to the millisecond.
      /// </summary>
      public override string ToString()
      {
         return string.Format("({0}) Trade Date: {1:MM/dd/yy}, Time: {2:MM/dd/yyyy HH:mm:ss.fff}, Open: {3}, High: {4}, Low: {5}, Close: {6}, Volume: {7} (bid: {8}/offer: {9}), TradeCount: {10} (bid: {11}/offer: {12}), IsLive: {13}", GetType().Name, TradeDate, Time, Open, High, Low, Close, Volume, VolumeAtBid, VolumeAtOffer, mTrades, mTradesAtBid, mTradesAtOffer, IsLive);
      }
      #region - IDataSourceValue -
      /// <summary>
      /// Meets the data-source value contract by returning the bar itself.
      /// </summary>
      public object Value
      {
         get { return this; }
      }
      #endregion
   }

   /// <summary>
   /// Holds bars with any fractional price; all four prices are kept as doubles even when only one
   /// of them has a fraction.
   /// </summary>
   sealed class BarDataPointF : IBarDataPoint
   {
      /// <summary>
      /// The get-only auto-properties can be assigned only here, so the instance is immutable like
      /// BarDataPoint.
      /// </summary>
      public BarDataPointF(DateTime time, DateTime closetime,
         double open, double high, double low, double close, int volume, int bidvolume,
         int offervolume, int tradecount, int bidtrades, int offertrades, DateTime tradedate, object tag,
         bool islive)
      {
         this.Time = time;
         this.CloseTime = closetime;
         this.Open = open;
         this.High = high;
         this.Low = low;
         this.Close = close;
         this.Volume = volume;
         this.VolumeAtBid = bidvolume;
         this.VolumeAtOffer = offervolume;
         this.Trades = tradecount;
         this.TradesAtBid = bidtrades;
         this.TradesAtOffer = offertrades;
         this.IsLive = islive;
         this.TradeDate = tradedate;
         this.Tag = tag;
      }

      #region IBarDataPoint Members

      public DateTime Time
      {
         get;
      }

      public DateTime CloseTime
      {
         get;
      }

      public double Open
      {
         get;
      }

      public double High
      {
         get;
      }

      public double Low
      {
         get;
      }

      public double Close
      {
         get;
      }

      public int Volume
      {
         get;
      }

      public int VolumeAtBid
      {
         get;
      }

      public int VolumeAtOffer
      {
         get;
      }

      public int Trades
      {
         get;
      }

      public int TradesAtBid
      {
         get;
      }

      public int TradesAtOffer
      {
         get;
      }

      public bool IsLive
      {
         get;
      } = false;

      public DateTime TradeDate
      {
         get;
      }

      public object Tag
      {
         get;
      }

      #endregion

      public override string ToString()
      {
         // Uses the same layout as BarDataPoint.ToString, so the two types log alike apart from
         // the type name and the price formatting.
         return string.Format("({0}) Trade Date: {1:MM/dd/yy}, Time: {2:MM/dd/yyyy HH:mm:ss.fff}, Open: {3}, High: {4}, Low: {5}, Close: {6}, Volume: {7} (bid: {8}/offer: {9}), TradeCount: {10} (bid: {11}/offer: {12}), IsLive: {13}", GetType().Name, TradeDate, Time, Open, High, Low, Close, Volume, VolumeAtBid, VolumeAtOffer, Trades, TradesAtBid, TradesAtOffer, IsLive);
      }
      #region - IDataSourceValue -
      public object Value
      {
         get { return this; }
      }
      #endregion
   }
}
