using System;


namespace DALLEDEX.T4Chart.ChartData
{
   /// <summary>
   /// Utility class that converters between bar data types.  The source
   /// of the IBarDataPoint's may be tick data or aggregation of lower-period
   /// bars.  The target bar data is set by the input parameters.
   /// </summary>
   internal class BarConverter
   {
      private BarDataSeries mSeries;
      private DataLoadArgs mArgs;
      private MarketData.IMarket mMarket;
      private SessionTimeRange mSession;
      private DataSource mDataSource;
      private ChartData.Aggregators.IAggregator mBarAggregator = null;
      private BarConverter mBaseConverter = null;


      #region - construction -
      public BarConverter(MarketData.IMarket market, DataLoadArgs args, DataSource source)
      {
         mMarket = market;
         mArgs = args;
         mDataSource = source;

         mSeries = new BarDataSeries(market, args, source);

         // A separate base converter is built only when the base interval is not a single period
         // of Tick, Second, Minute, Hour or Day. For example, a 5-minute base gets its own
         // converter and a 1-minute base does not.
         BarInterval baseInterval = mArgs.GetExConfig("BaseInterval") as BarInterval;
         if (baseInterval != null && (baseInterval.Period != 1 || (baseInterval.Interval != ChartInterval.Tick && baseInterval.Interval != ChartInterval.Second && baseInterval.Interval != ChartInterval.Minute && baseInterval.Interval != ChartInterval.Hour && baseInterval.Interval != ChartInterval.Day)))
         {
            DataLoadArgs basedla = args.With(barInterval: baseInterval);

            mBaseConverter = new BarConverter(market, basedla, source);
         }

         CreateAggregator();
      }
      #endregion

      /// <summary>
      /// returns the bar data series created by the converter.
      /// </summary>
      public BarDataSeries BarDataSeries
      {
         get { return mSeries; }
      }

      /// <summary>
      /// Adds a trade to the bar series.  Assumes that the trade data will be
      /// "interesting" if added -- data will be added to the data source from
      /// here.
      /// </summary>
      /// <param name="time">Timestamp of the trade (millisecond resolution)</param>
      /// <param name="tradePrice">traded price</param>
      /// <param name="volume">size of the trade</param>
      /// <param name="side">
      /// side of the trade, Bid indicates a trade at the bid; Offer indicates an 
      /// offer; Unknown is for data providers that do not specify side of the trade.
      /// </param>
      /// <param name="tradedate">
      /// Trade date tag that associates the trade with a trading session (sans time).
      /// </param>
      /// <param name="tag">
      /// An optional object to be attached to the datapoint.
      /// </param>
      /// <param name="islive">
      /// Live markers indicate the element is unaggregatable and ready for immediate
      /// consumption.
      /// </param>
      public void AddTrade(DateTime time, Price tradePrice, int volume, BidOffer side, DateTime tradedate, object tag, bool islive, ChartData.Aggregators.Queueing queueing)
      {
         // With a base converter, all input goes to it. This converter's aggregator only sees that
         // data as finished base bars inside FinalizeSeries.
         if(mBaseConverter != null)
         {
            mBaseConverter.AddTrade(time, tradePrice, volume, side, tradedate, tag, islive, queueing);
         }
         else
         {
            AddTradeEx(time, tradePrice, volume, side, tradedate, tag, islive, queueing);
         }
      }

      private void AddTradeEx(DateTime time, Price tradePrice, int volume, BidOffer side, DateTime tradedate, object tag, bool islive, ChartData.Aggregators.Queueing queueing)
      {
         // The aggregator is created on first use if construction did not create it.
         if (mBarAggregator == null)
            CreateAggregator();

         mBarAggregator.AddTrade(time, tradePrice, volume, side, tradedate, tag, islive, queueing);
      }

      /// <summary>
      /// adds a bar to the series, which will be aggregated as per the parameters of
      /// the converter.
      /// </summary>
      /// <param name="time"></param>
      /// <param name="closetime"></param>
      /// <param name="open"></param>
      /// <param name="high"></param>
      /// <param name="low"></param>
      /// <param name="close"></param>
      /// <param name="volume"></param>
      /// <param name="volumeatbid"></param>
      /// <param name="volumeatoffer"></param>
      /// <param name="tradecount"></param>
      /// <param name="tradesatbid"></param>
      /// <param name="tradesatoffer"></param>
      /// <param name="tradedate"></param>
      /// <param name="tag"></param>
      /// <param name="islive"></param>
      public void AddBar(DateTime time, DateTime closetime, double open, double high, double low, double close, int volume, int volumeatbid, int volumeatoffer, int tradecount, int tradesatbid, int tradesatoffer, DateTime tradedate, object tag, bool islive, ChartData.Aggregators.Queueing queueing)
      {
         if(mBaseConverter != null)
         {
            mBaseConverter.AddBar(time, closetime, open, high, low, close, volume, volumeatbid, volumeatoffer, tradecount, tradesatbid, tradesatoffer, tradedate, tag, islive, queueing);
         }
         else
         {
            AddBarEx(time, closetime, open, high, low, close, volume, volumeatbid, volumeatoffer, tradecount, tradesatbid, tradesatoffer, tradedate, tag, islive, queueing);
         }
      }

      /// <summary>
      /// Feeds this converter's own aggregator directly, bypassing any base converter.
      /// </summary>
      private void AddBarEx(DateTime time, DateTime closetime, double open, double high, double low, double close, int volume, int volumeatbid, int volumeatoffer, int tradecount, int tradesatbid, int tradesatoffer, DateTime tradedate, object tag, bool islive, ChartData.Aggregators.Queueing queueing)
      {
         if (mBarAggregator == null)
            CreateAggregator();

         mBarAggregator.AddBar(time, closetime, open, high, low, close, volume, volumeatbid, volumeatoffer, tradecount, tradesatbid, tradesatoffer, tradedate, tag, islive, queueing);
      }

      /// <summary>
      /// called to indicate that the data source has completed the addition of
      /// data to the series.  the series is finalized (and may not be subsequently
      /// added to).
      /// </summary>
      public BarDataSeries FinalizeSeries()
      {
         global::Tracing.DataTrace("BarConverter.FinalizeSeries(), Series: {0}", mSeries);

         // This series is flushed first. Next the base is finalized, and only then are its bars
         // replayed into this aggregator.
         mSeries.FlushUpdates();

         if(mBaseConverter != null)
         {
            mBaseConverter.FinalizeSeries();

            // we need to refresh this series from the base converter
            foreach (IBarDataPoint bp in mBaseConverter.BarDataSeries)
            {
               // Replayed bars use Queueing.None and keep each base bar's tag and live flag.
               AddBarEx(bp.Time, bp.CloseTime, bp.Open, bp.High, bp.Low, bp.Close,
                   bp.Volume, bp.VolumeAtBid, bp.VolumeAtOffer, bp.Trades, bp.TradesAtBid, bp.TradesAtOffer,
                   bp.TradeDate, bp.Tag, bp.IsLive, ChartData.Aggregators.Queueing.None);
            }
         }
         
         // Renko may build a base converter here from the bar interval's BaseInterval. This
         // applies to anything except a single tick, and only when none exists yet.
         if (mBarAggregator is ChartData.Aggregators.RenkoAggregator)
         {
            ChartData.Aggregators.RenkoAggregator ragg = mBarAggregator as ChartData.Aggregators.RenkoAggregator;

            if (mBaseConverter == null)
            {
               BarInterval baseinterval = mArgs.BarInterval.GetExConfig("BaseInterval") as BarInterval;

               if (baseinterval != null && (baseinterval.Interval != ChartInterval.Tick || baseinterval.Period != 1))
               {
                  DataLoadArgs basedla = mArgs.With(barInterval: baseinterval);
                  
                  mBaseConverter = new BarConverter(mMarket, basedla, mDataSource);
               }
            }

            if (mBaseConverter != null)
            {
               // The Renko aggregator is passed both the base series and the base aggregator.
               ragg.UpdateFromBase(mBaseConverter.BarDataSeries, mBaseConverter.mBarAggregator);
            }

         }

         if (mBarAggregator is ChartData.Aggregators.PointAndFigureAggregator)
         {
            ChartData.Aggregators.PointAndFigureAggregator pnf = mBarAggregator as ChartData.Aggregators.PointAndFigureAggregator;

            if (mBaseConverter == null)
            {
               BarInterval baseinterval = mArgs.BarInterval.GetExConfig("BaseInterval") as BarInterval;

               if (baseinterval != null)
               {
                  // The point-and-figure base is loaded as a plain Bar chart with a dynamic range.
                  // It keeps the session, alignment and trading-day break settings.
                  DataLoadArgs basedla = new DataLoadArgs(
                     ChartType.Bar, baseinterval, BarRange.Dynamic, false,
                     mArgs.Session, mArgs.AlignToSession, mArgs.BreakOnTradingDay, null);

                  mBaseConverter = new BarConverter(mMarket, basedla, mDataSource);
               }
            }

            if (mBaseConverter != null)
            {
               pnf.UpdateFromBase(mBaseConverter.BarDataSeries, mBaseConverter.mBarAggregator);
            }

         }

         // Only series that are not time-based keep the aggregator attached after finalizing.
         if(!mArgs.IsTimeBased)
            mSeries.Aggregator = mBarAggregator;

         return mSeries;
      }

      /// <summary>
      /// Creates the aggregator only once; later calls keep the existing one.
      /// </summary>
      private void CreateAggregator()
      {
         if (mBarAggregator == null)
         {
            mBarAggregator = ChartData.Aggregators.Aggregator.CreateAggregator(mSeries);
         }
      }
   }
}
