/*
 * Builds fixed-volume bars from single trades (AddTrade) or from finer bars (AddBar) and feeds
 * them into a BarDataSeries. Both methods share one open LiveBarDataPoint in mPreviousBar. Each
 * in-session input is merged into it until its volume reaches mBarInterval.Period, and any excess
 * loops round to push a BarDataPoint copy of the finished bar and open a new live bar.
 * Queueing.Queued sends new points through QueueDataPoint instead of AddDataPoint. Settlements,
 * open interest and mode changes pass straight to the series.
 */
using System;

namespace DALLEDEX.T4Chart.ChartData.Aggregators
{
    internal class VolumeAggregator : IAggregator
    {
        /// <summary>
        /// Receives every bar this aggregator opens, updates or completes; its Args also supply the
        /// session filter and the BreakOnTradingDay setting.
        /// </summary>
        private readonly BarDataSeries mSeries;
        /// <summary>
        /// Taken from the series args at construction; Period is the volume each bar is filled to.
        /// </summary>
        private readonly BarInterval mBarInterval;
        /// <summary>
        /// The bar still being filled, shared by AddTrade and AddBar; null until the first
        /// in-session input, and never set back to null after that.
        /// </summary>
        private LiveBarDataPoint mPreviousBar = null;

        #region VolumeAggregator

        public VolumeAggregator(BarDataSeries series)
        {
            mSeries = series;
            mBarInterval = mSeries.Args.BarInterval;
        }

        #endregion

        #region IAggregator implementation

        /// <summary>
        /// Adds one trade, splitting its volume over as many bars as needed. Example with Period
        /// 100 and an empty series: a trade of 250 at time t gives bars of 100, 100 and 50 opening
        /// at t, t+1ms and t+2ms; the first two are also pushed as completed BarDataPoints, and the
        /// third stays live.
        /// </summary>
        public void AddTrade(DateTime time, Price tradePrice, int volume, BidOffer side, DateTime tradedate,
            object tag, bool islive, Queueing queueing)
        {
            // A positive value after a pass means part of the trade is still unplaced, so the loop
            // runs again with it as the volume.
            var remainingVolume = 0; // process trades from previous or next bar
            // Trade count added per chunk; it stays 1, so a trade split over several bars counts
            // as one trade in each of them.
            var remainingVolumeCount = 1;

            // Out-of-session trades return before mPreviousBar is touched, so they neither start
            // nor extend a bar.
            if (!mSeries.Args.Session.Contains(time))
            {
                return;
            }

            var price = Convert.ToDouble((decimal)tradePrice);

            if (mPreviousBar == null)
            {
                // initialise with last bar of series
                var lastBar = mSeries.GetLastBar();
                // With an empty series mPreviousBar stays null, and the first loop pass opens the
                // first bar.
                if (lastBar != null)
                {
                    // A live last bar is reused, so this trade extends it. Any other last bar is
                    // copied into a live one and added to the series, so later merges have a live
                    // point to change.
                    if (lastBar is LiveBarDataPoint)
                        mPreviousBar = lastBar as LiveBarDataPoint;
                    else
                    {
                        mPreviousBar = new LiveBarDataPoint(
                            lastBar.Time, lastBar.CloseTime, lastBar.Open, lastBar.High, lastBar.Low, lastBar.Close,
                            lastBar.Volume, lastBar.VolumeAtBid, lastBar.VolumeAtOffer,
                            lastBar.Trades, lastBar.TradesAtBid, lastBar.TradesAtOffer,
                            lastBar.TradeDate, lastBar.Tag,
                            lastBar.IsLive);

                        if (queueing == Queueing.Queued)
                            mSeries.QueueDataPoint(mPreviousBar);
                        else
                            mSeries.AddDataPoint(mPreviousBar);
                    }
                }
            }

            do
            {
                remainingVolume = 0;

                // new bar
                if (mPreviousBar == null)
                {
                    // don't allow loading bars with a volume greater than the bar volume size
                    if (mBarInterval.Interval == ChartInterval.Volume && volume > mBarInterval.Period)
                    {
                        // This cap applies only on a Volume interval; on other intervals the first
                        // bar takes the whole trade.
                        remainingVolume = volume - mBarInterval.Period;
                        volume = mBarInterval.Period;
                    }

                    // The first bar opens and closes at the trade time, with all four prices equal
                    // to the trade price and no bid/offer split.
                    mPreviousBar = new LiveBarDataPoint(
                        time, time, price, price, price,
                        price, volume, 0, 0,
                        remainingVolumeCount, 0, 0,
                        tradedate, tag, islive);

                    if (queueing == Queueing.Queued)
                        mSeries.QueueDataPoint(mPreviousBar);
                    else
                        mSeries.AddDataPoint(mPreviousBar);
                }
                // update bar (open or next bar complete)
                else
                {
                    // The open bar takes more volume only while it is below Period and, with
                    // BreakOnTradingDay set, only on the same trade date. For example, a bar at 60
                    // of 100 that meets a new trade date is closed at 60.
                    var update = mPreviousBar.Volume < mBarInterval.Period &&
                                 (!mSeries.Args.BreakOnTradingDay || tradedate == mPreviousBar.TradeDate);

                    // don't allow back/forward in time after a new bar - force +1ms
                    if (time < mPreviousBar.Time)
                        time = mPreviousBar.Time;
                    // Together with the clamp above, this keeps each new bar's open time strictly
                    // after the previous bar's, moving a tie forward by 1 ms.
                    if (!update && time == mPreviousBar.Time)
                        time = time.AddMilliseconds(1);

                    // next bar else update bar to max volume
                    if (update && mPreviousBar.Volume + volume > mBarInterval.Period)
                    {
                        // Fill the bar exactly to Period and carry the rest. With Period 100, a
                        // bar at 80 and a trade of 50, 20 goes in now and 30 opens the next bar on
                        // the next pass.
                        remainingVolume = volume - (mBarInterval.Period - mPreviousBar.Volume);
                        volume = mBarInterval.Period - mPreviousBar.Volume;
                    }
                    // don't allow loading bars with a volume greater than the bar volume size
                    else if (!update && volume > mBarInterval.Period)
                    {
                        // When a new bar is due the cap applies on any interval; the excess then
                        // finds this new bar full and closes it on the next pass.
                        remainingVolume = volume - mBarInterval.Period;
                        volume = mBarInterval.Period;
                    }

                    if (update)
                    {
                        // Close time and close move to this trade, while high and low widen to
                        // include its price.
                        mPreviousBar.CloseTime = time;
                        mPreviousBar.High = Math.Max(mPreviousBar.High, price);
                        mPreviousBar.Low = Math.Min(mPreviousBar.Low, price);
                        mPreviousBar.Close = price;

                        mPreviousBar.Volume += volume;
                        mPreviousBar.Trades += remainingVolumeCount;

                        // Only Queueing.None raises DataPointUpdated; with other modes the live
                        // bar changes in place without this notice.
                        if (queueing == Queueing.None)
                            mSeries.DataPointUpdated(mPreviousBar);
                    }
                    else
                    {
                        // complete bar
                        if (mPreviousBar != null && mPreviousBar != null)
                        {
                            // The finished bar is pushed again as a BarDataPoint with the live
                            // bar's times, prices, volume and trade count; its bid/offer volumes
                            // and trade counts are set to 0.
                            var bar = BarDataPoint.CreateBar(
                                mPreviousBar.Time, mPreviousBar.CloseTime, mPreviousBar.Open, mPreviousBar.High,
                                mPreviousBar.Low, mPreviousBar.Close, mPreviousBar.Volume,
                                0, 0, mPreviousBar.Trades,
                                0, 0, mPreviousBar.TradeDate,
                                mPreviousBar.Tag, mPreviousBar.IsLive);

                            if (queueing == Queueing.Queued)
                                mSeries.QueueDataPoint(bar);
                            else
                                mSeries.AddDataPoint(bar);
                        }

                        // new bar
                        mPreviousBar = new LiveBarDataPoint(
                            time, time, price, price, price,
                            price, volume, 0, 0,
                            remainingVolumeCount, 0, 0, tradedate, tag, islive);

                        if (queueing == Queueing.Queued)
                            mSeries.QueueDataPoint(mPreviousBar);
                        else
                            mSeries.AddDataPoint(mPreviousBar);
                    }
                }

                // The leftover becomes the volume for the next pass. Price, trade date and tag
                // stay those of this trade, and time keeps any shift made above.
                if (remainingVolume > 0)
                    volume = remainingVolume;
            } while (remainingVolume > 0);
        }

        /// <summary>
        /// Same splitting as AddTrade but for whole bars, including the break on trade date.
        /// Overflow chunks carry a tradecount of 0 and a flat price at close.
        /// </summary>
        public void AddBar(DateTime time, DateTime closetime, double open, double high, double low, double close,
            int volume, int bidvolume, int offervolume, int tradecount, int tradesatbid, int tradesatoffer,
            DateTime tradedate, object tag, bool islive, Queueing queueing)
        {
            // Steps match AddTrade, but here the incoming bar's own open, high, low, close and
            // tradecount are merged instead of one price and a count of 1.
            var remainingVolume = 0;

            if (!mSeries.Args.Session.Contains(time))
            {
                return;
            }

            if (mPreviousBar == null)
            {
                // initialise with last bar of series
                var lastBar = mSeries.GetLastBar();
                if (lastBar != null)
                {
                    if (lastBar is LiveBarDataPoint)
                        mPreviousBar = lastBar as LiveBarDataPoint;
                    else
                    {
                        // Unlike AddTrade, this copy sets the bid/offer volumes and trade counts
                        // to 0.
                        mPreviousBar = new LiveBarDataPoint(
                            lastBar.Time, lastBar.CloseTime, lastBar.Open, lastBar.High, lastBar.Low, lastBar.Close,
                            lastBar.Volume, 0, 0,
                            lastBar.Trades, 0, 0,
                            lastBar.TradeDate, lastBar.Tag,
                            lastBar.IsLive);

                        if (queueing == Queueing.Queued)
                            mSeries.QueueDataPoint(mPreviousBar);
                        else
                            mSeries.AddDataPoint(mPreviousBar);
                    }
                }
            }

            do
            {
                remainingVolume = 0;

                // new bar
                if (mPreviousBar == null)
                {
                    // don't allow loading bars with a volume greater than the bar volume size
                    if (mBarInterval.Interval == ChartInterval.Volume && volume > mBarInterval.Period)
                    {
                        remainingVolume = volume - mBarInterval.Period;
                        volume = mBarInterval.Period;
                    }

                    mPreviousBar = new LiveBarDataPoint(
                        time, closetime, open, high, low, close, volume,
                        0, 0, tradecount, 0, 0,
                        tradedate, tag, islive);

                    if (queueing == Queueing.Queued)
                        mSeries.QueueDataPoint(mPreviousBar);
                    else
                        mSeries.AddDataPoint(mPreviousBar);
                }
                // update bar (open or next bar complete)
                else
                {
                    // As in AddTrade, with BreakOnTradingDay set a change of trade date forces a new bar.
                    var update = mPreviousBar.Volume < mBarInterval.Period &&
                                 (!mSeries.Args.BreakOnTradingDay || tradedate == mPreviousBar.TradeDate);

                    // don't allow back/forward in time after a new bar - force +1ms
                    if (time < mPreviousBar.Time)
                        time = mPreviousBar.Time;
                    if (!update && time == mPreviousBar.Time)
                        time = time.AddMilliseconds(1);

                    // next bar else update bar to max volume
                    if (update && mPreviousBar.Volume + volume > mBarInterval.Period)
                    {
                        // Example with Period 100: a bar at 70 that receives a bar of 45 takes 15
                        // now, and the other 30 goes on as a flat chunk with no trades.
                        remainingVolume = volume - (mBarInterval.Period - mPreviousBar.Volume);
                        volume = mBarInterval.Period - mPreviousBar.Volume;
                    }
                    // don't allow loading bars with a volume greater than the bar volume size
                    else if (!update && volume > mBarInterval.Period)
                    {
                        remainingVolume = volume - mBarInterval.Period;
                        volume = mBarInterval.Period;
                    }

                    if (update)
                    {
                        mPreviousBar.CloseTime = time;
                        // The open bar keeps its open and its high and low widen to the incoming
                        // range. Close time takes the incoming bar's start time, and close takes
                        // its close.
                        mPreviousBar.High = Math.Max(mPreviousBar.High, high);
                        mPreviousBar.Low = Math.Min(mPreviousBar.Low, low);
                        mPreviousBar.Close = close;

                        mPreviousBar.Volume += volume;
                        mPreviousBar.Trades += tradecount;

                        if (queueing == Queueing.None)
                            mSeries.DataPointUpdated(mPreviousBar);
                    }
                    else
                    {
                        // complete bar
                        if (mPreviousBar != null && mPreviousBar != null)
                        {
                            var bar = BarDataPoint.CreateBar(
                                mPreviousBar.Time, mPreviousBar.CloseTime, mPreviousBar.Open, mPreviousBar.High,
                                mPreviousBar.Low, mPreviousBar.Close, mPreviousBar.Volume,
                                0, 0, mPreviousBar.Trades,
                                0, 0, mPreviousBar.TradeDate,
                                mPreviousBar.Tag, mPreviousBar.IsLive);

                            if (queueing == Queueing.Queued)
                                mSeries.QueueDataPoint(bar);
                            else
                                mSeries.AddDataPoint(bar);
                        }

                        // new bar
                        mPreviousBar = new LiveBarDataPoint(
                            time, time, open, high, low, close,
                            volume, 0, 0, tradecount, 0,
                            0, tradedate, tag, islive);

                        if (queueing == Queueing.Queued)
                            mSeries.QueueDataPoint(mPreviousBar);
                        else
                            mSeries.AddDataPoint(mPreviousBar);
                    }
                }

                // process remaining volume
                if (remainingVolume > 0)
                {
                    volume = remainingVolume;
                    tradecount = 0;
                    open = high = low = close;
                }
            } while (remainingVolume > 0);
        }

        /// <summary>
        /// Settlements, like open interest and mode changes below, go straight to the series and
        /// leave mPreviousBar untouched.
        /// </summary>
        public void AddSettlement(Settlement settl, Queueing queueing)
        {
            mSeries.AddSettlement(settl);
        }

        public void AddOpenInterest(OpenInterest oi, Queueing queueing)
        {
            mSeries.AddOpenInterest(oi);
        }

        public void AddModeChange(MarketModeChange mode, Queueing queueing)
        {
            mSeries.AddModeChange(mode);
        }

        #endregion
    }
}
