/*
 * Builds Heikin-Ashi bars from incoming trades or bars. Each input is first merged into a raw base
 * bar (mCurrBaseBar), and each base bar has a matching Heikin-Ashi bar (mCurrHABar) computed from
 * it and from the previous Heikin-Ashi bar. AddTrade and AddBar decide, by interval kind, whether
 * the input extends the current base bar or closes it. Extending goes through UpdateDataPoint,
 * which recomputes the Heikin-Ashi bar in place. Closing pushes a plain copy of the finished
 * Heikin-Ashi bar to the series and starts a new base bar through AddDataPoint. On the first input
 * both fields are resumed from the series' last bar when it is a LiveHeikinAshiDataPoint, and
 * settlements, open interest and mode changes pass straight to the series.
 */
using System;
using System.Linq;

using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid;

namespace DALLEDEX.T4Chart.ChartData.Aggregators
{
    internal class HeikinAshiAggregator : IAggregator
    {
        /// <summary>
        /// Target series; its Args supply the session filter, the interval and the rounding, and
        /// its Market supplies the tick size used for range bars.
        /// </summary>
        readonly BarDataSeries mSeries;
        readonly BarInterval mBarInterval;

        /// <summary>
        /// Raw OHLC, volume and trade counts of the bar being built; null until the first input
        /// arrives or the bar is resumed from the series.
        /// </summary>
        LiveBarDataPoint mCurrBaseBar = null;
        /// <summary>
        /// Heikin-Ashi bar derived from mCurrBaseBar. AddDataPoint reads it as the previous bar
        /// before replacing it, so it must still hold the prior bar when a new base bar starts.
        /// </summary>
        LiveHeikinAshiDataPoint mCurrHABar = null;

        public HeikinAshiAggregator(BarDataSeries series)
        {
            mSeries = series;
            mBarInterval = mSeries.Args.BarInterval;
        }

        /// <summary>
        /// Daily and longer intervals key bars on the trade date alone, so a trade's clock time
        /// can't move it into a different bar.
        /// </summary>
        bool AlignToTradeDate
        {
            get { return mBarInterval >= BarInterval.OneDay; }
        }

        public void AddTrade(DateTime time, Price tradePrice, int volume, BidOffer side, DateTime tradedate, object tag, bool islive, Queueing queueing)
        {
            // Trades outside the session are dropped before any state changes.
            if (!mSeries.Args.Session.Contains(time))
                return;

            // Start time of the bar this trade belongs to; for intraday intervals the trade time
            // is rounded down to the interval within its trade date.
            DateTime datepart = AlignToTradeDate
                                    ? mSeries.Args.RoundDownToInterval(tradedate, tradedate)
                                    : mSeries.Args.RoundDownToInterval(tradedate, time);
            double value = Convert.ToDouble(tradePrice);

            // First input after construction: resume the live bar pair from the series so new
            // input can extend the last bar already stored there. A last bar of any other type
            // leaves both fields null, and a fresh bar is started below.
            if (mCurrBaseBar == null)
            {
                IBarDataPoint lastHeikinAshi = mSeries.GetLastBar();
                if (lastHeikinAshi != null)
                {
                    LiveHeikinAshiDataPoint lastDataPoint = lastHeikinAshi as LiveHeikinAshiDataPoint;
                    if (lastDataPoint != null)
                    {
                        mCurrBaseBar = lastDataPoint.BaseDataPoint;
                        mCurrHABar = lastDataPoint;
                    }
                }
            }

            if (mCurrBaseBar == null)
            {
                // Seed bar: open, high, low and close all equal the trade price, with one trade
                // and the volume credited to bid or offer by side (to neither for other sides).
                mCurrBaseBar = new LiveBarDataPoint(datepart, time, value, value, value, value, volume,
                    side == BidOffer.Bid ? volume : 0,
                    side == BidOffer.Offer ? volume : 0,
                    1,
                    side == BidOffer.Bid ? 1 : 0,
                    side == BidOffer.Offer ? 1 : 0,
                    tradedate, tag, islive);
                AddDataPoint(mCurrBaseBar, queueing);
            }
            else
            {
                bool repeat = false;
                // Decides whether this trade extends the current base bar. Any interval that is
                // not time-based, tick or tick-range leaves repeat false, so each trade opens its
                // own bar.
                if (mBarInterval.IsTimeBased)
                {
                    // Time bars: the same rounded start time means the same bar.
                    repeat = datepart == mCurrBaseBar.Time;
                }
                else if (mBarInterval.Interval == ChartInterval.Tick)
                {
                    // Tick bars fill up to Period trades. For example, with Period 100 trades
                    // merge until the bar holds 100, and the next trade opens a new bar.
                    repeat = mCurrBaseBar.Trades < mBarInterval.Period;

                    // Keeps bar start times from moving backwards. A new bar that would share the
                    // current bar's time is pushed 1 ms later, so start times stay strictly
                    // increasing.
                    if (datepart < mCurrBaseBar.Time)
                        datepart = mCurrBaseBar.Time;
                    if (!repeat && datepart == mCurrBaseBar.Time)
                    {
                        datepart = datepart.AddMilliseconds(1);
                    }
                }
                else if (mBarInterval.Interval == ChartInterval.TickRange)
                {
                    // Range bars continue while the bar's high-low spread, including this trade,
                    // stays within Period ticks. For example, Period 4 and tick 0.25 allow 1.0: a
                    // bar at 100–100.75 takes a trade at 101 (spread 1.0), but a trade at 101.25
                    // (spread 1.25) starts a new bar.
                    Range<double> actualRange = new Range<double>(mCurrBaseBar.Low, mCurrBaseBar.High);
                    actualRange = actualRange.Expanded(value);

                    repeat = Range.Diff(actualRange) <= mBarInterval.Period * Convert.ToDouble(mSeries.Market.MinPriceIncrement);
                    if (datepart < mCurrBaseBar.Time)
                        datepart = mCurrBaseBar.Time;
                    if (!repeat && datepart == mCurrBaseBar.Time)
                    {
                        datepart = datepart.AddMilliseconds(1);
                    }
                }

                if (repeat)
                {
                    // Merges the trade into the open bar, then refreshes the Heikin-Ashi bar from
                    // the new totals.
                    mCurrBaseBar.CloseTime = time;
                    mCurrBaseBar.High = Math.Max(mCurrBaseBar.High, value);
                    mCurrBaseBar.Low = Math.Min(mCurrBaseBar.Low, value);
                    mCurrBaseBar.Close = value;
                    mCurrBaseBar.Volume += volume;
                    mCurrBaseBar.VolumeAtBid += side == BidOffer.Bid ? volume : 0;
                    mCurrBaseBar.VolumeAtOffer += side == BidOffer.Offer ? volume : 0;
                    mCurrBaseBar.Trades += 1;
                    mCurrBaseBar.TradesAtBid += side == BidOffer.Bid ? 1 : 0;
                    mCurrBaseBar.TradesAtOffer += side == BidOffer.Offer ? 1 : 0;
                    mCurrBaseBar.IsLive = islive;

                    UpdateDataPoint(mCurrBaseBar, queueing);
                }
                else
                {
                    // Before a new bar starts, the finished Heikin-Ashi values are pushed to the
                    // series as a plain bar with the same Time.
                    if (mCurrHABar != null && mCurrHABar != null)
                    {
                        IBarDataPoint bar = BarDataPoint.CreateBar(
                            mCurrHABar.Time,
                            mCurrHABar.CloseTime,
                            mCurrHABar.Open,
                            mCurrHABar.High,
                            mCurrHABar.Low,
                            mCurrHABar.Close,
                            mCurrHABar.Volume,
                            mCurrHABar.VolumeAtBid,
                            mCurrHABar.VolumeAtOffer,
                            mCurrHABar.Trades,
                            mCurrHABar.TradesAtBid,
                            mCurrHABar.TradesAtOffer,
                            mCurrHABar.TradeDate,
                            mCurrHABar.Tag,
                            mCurrHABar.IsLive);
                        if (queueing == Queueing.Queued)
                            mSeries.QueueDataPoint(bar);
                        else
                            mSeries.AddDataPoint(bar);
                    }

                    // The new base bar starts at the adjusted datepart, and AddDataPoint derives
                    // its Heikin-Ashi bar from the one just pushed.
                    mCurrBaseBar = new LiveBarDataPoint(datepart, time, value, value, value, value, volume,
                    side == BidOffer.Bid ? volume : 0,
                    side == BidOffer.Offer ? volume : 0,
                    1,
                    side == BidOffer.Bid ? 1 : 0,
                    side == BidOffer.Offer ? 1 : 0,
                    tradedate, tag, islive);
                    AddDataPoint(mCurrBaseBar, queueing);
                }
            }
        }

        public void AddBar(DateTime time, DateTime closetime, double open, double high, double low, double close, int volume, int volumeatbid, int volumeatoffer, int tradecount, int tradesatbid, int tradesatoffer, DateTime tradedate, object tag, bool islive, Queueing queueing)
        {
            int partialVolume = 0;

            if (!mSeries.Args.Session.Contains(time))
                return;

            // Incoming bar times are realigned to this series' interval, so finer bars map onto
            // the coarser bar they fall in; the session test above uses the unrounded time.
            time = AlignToTradeDate
                                    ? mSeries.Args.RoundDownToInterval(tradedate, tradedate)
                                    : mSeries.Args.RoundDownToInterval(tradedate, time);

            if (mCurrBaseBar == null)
            {
                IBarDataPoint lastHeikinAshi = mSeries.GetLastBar();
                if (lastHeikinAshi != null)
                {
                    LiveHeikinAshiDataPoint lastDataPoint = lastHeikinAshi as LiveHeikinAshiDataPoint;
                    if (lastDataPoint != null)
                    {
                        mCurrBaseBar = lastDataPoint.BaseDataPoint;
                        mCurrHABar = lastDataPoint;
                    }
                }
            }

            if (mCurrBaseBar == null)
            {
                // Volume bars: a first bar larger than Period is capped to Period volume.
                if (mBarInterval.Interval == ChartInterval.Volume && volume > mBarInterval.Period)
                {
                    partialVolume = volume - mBarInterval.Period;
                    volume = mBarInterval.Period;
                }

                mCurrBaseBar = new LiveBarDataPoint(time, closetime, open, high, low, close, volume,
                    volumeatbid, volumeatoffer, tradecount, tradesatbid, tradesatoffer, tradedate, tag, islive);
                AddDataPoint(mCurrBaseBar, queueing);
            }
            else
            {
                bool repeat = false;
                // Same decision as in AddTrade, applied to whole bars, but without the 1 ms nudge.
                // A time-based bar also absorbs inputs whose rounded time is earlier than its own.
                if (mBarInterval.IsTimeBased)
                {
                    repeat = time <= mCurrBaseBar.Time;
                }
                else if (mBarInterval.Interval == ChartInterval.Tick)
                {
                    repeat = mCurrBaseBar.Trades < mBarInterval.Period;
                }
                else if (mBarInterval.Interval == ChartInterval.TickRange)
                {
                    // Range bars test the spread after adding both the incoming high and the
                    // incoming low.
                    Range<double> actualRange = new Range<double>(mCurrBaseBar.Low, mCurrBaseBar.High);
                    actualRange = actualRange.Expanded(high);
                    actualRange = actualRange.Expanded(low);

                    repeat = Range.Diff(actualRange) <= mBarInterval.Period * Convert.ToDouble(mSeries.Market.MinPriceIncrement);
                }
                else if (mBarInterval.Interval == ChartInterval.Volume)
                {
                    // Volume bars keep merging while the current bar is under Period. The bar that
                    // crosses Period is merged whole, so a bar can exceed Period: with Period
                    // 1000, current volume 900 and an incoming 300, the result is 1200.
                    repeat = mCurrBaseBar.Volume < mBarInterval.Period;
                }

                if (repeat)
                {
                    // Merge: the extremes widen, close and close time take the incoming bar's
                    // values, and the counts add up.
                    mCurrBaseBar.CloseTime = closetime;
                    mCurrBaseBar.High = Math.Max(mCurrBaseBar.High, high);
                    mCurrBaseBar.Low = Math.Min(mCurrBaseBar.Low, low);
                    mCurrBaseBar.Close = close;
                    mCurrBaseBar.Volume += volume;
                    mCurrBaseBar.VolumeAtBid += volumeatbid;
                    mCurrBaseBar.VolumeAtOffer += volumeatoffer;
                    mCurrBaseBar.Trades += tradecount;
                    mCurrBaseBar.TradesAtBid += tradesatbid;
                    mCurrBaseBar.TradesAtOffer += tradesatoffer;
                    mCurrBaseBar.IsLive = islive;

                    UpdateDataPoint(mCurrBaseBar, queueing);
                }
                else
                {
                    if (mCurrHABar != null && mCurrHABar != null)
                    {
                        IBarDataPoint bar = BarDataPoint.CreateBar(
                            mCurrHABar.Time,
                            mCurrHABar.CloseTime,
                            mCurrHABar.Open,
                            mCurrHABar.High,
                            mCurrHABar.Low,
                            mCurrHABar.Close,
                            mCurrHABar.Volume,
                            mCurrHABar.VolumeAtBid,
                            mCurrHABar.VolumeAtOffer,
                            mCurrHABar.Trades,
                            mCurrHABar.TradesAtBid,
                            mCurrHABar.TradesAtOffer,
                            mCurrHABar.TradeDate,
                            mCurrHABar.Tag,
                            mCurrHABar.IsLive);
                        if (queueing == Queueing.Queued)
                            mSeries.QueueDataPoint(bar);
                        else
                            mSeries.AddDataPoint(bar);
                    }

                    // Bars after the first open a new base bar uncapped, whatever their volume.
                    mCurrBaseBar = new LiveBarDataPoint(time, closetime, open, high, low, close, volume,
                        volumeatbid, volumeatoffer, tradecount, tradesatbid, tradesatoffer, tradedate, tag, islive);
                    AddDataPoint(mCurrBaseBar, queueing);
                }
            }
        }

        /// <summary>
        /// Non-price events bypass aggregation; the queueing mode isn't used for them.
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

        /// <summary>
        /// Derives the Heikin-Ashi bar for a newly started base bar dp, makes it the current one,
        /// and queues or adds it to the series.
        /// </summary>
        void AddDataPoint(IBarDataPoint dp, Queueing queueing)
        {
            if (mCurrHABar == null)
            {
                // First bar: close is the mean of the four prices, open is the midpoint of dp's
                // open and close, and high and low are dp's own.
                double close0 = (dp.Open + dp.High + dp.Low + dp.Close) / 4;
                double open0 = (dp.Open + dp.Close) / 2;
                double high0 = dp.High;
                double low0 = dp.Low;

                mCurrHABar = new LiveHeikinAshiDataPoint(dp.Time, dp.CloseTime,
                                                         open0, high0, low0, close0,
                                                         dp.Open, dp.High, dp.Low, dp.Close,
                                                         dp.Volume, dp.VolumeAtBid, dp.VolumeAtOffer, dp.Trades, dp.TradesAtBid, dp.TradesAtOffer, dp.TradeDate, dp.Tag, dp.IsLive);
            }
            else
            {
                // Later bars: open is the midpoint of the previous Heikin-Ashi open and close, and
                // high and low widen to include the new open and close. For example, previous HA
                // open 10 and close 12 with base O 12, H 14, L 11, C 13 give open 11, close 12.5,
                // high 14 and low 11.
                double close0 = (dp.Open + dp.High + dp.Low + dp.Close) / 4;
                double open0 = (mCurrHABar.Open + mCurrHABar.Close) / 2;
                double high0 = Math.Max(Math.Max(dp.High, open0), close0);
                double low0 = Math.Min(Math.Min(dp.Low, open0), close0);

                mCurrHABar = new LiveHeikinAshiDataPoint(dp.Time, dp.CloseTime,
                                         open0, high0, low0, close0,
                                         dp.Open, dp.High, dp.Low, dp.Close,
                                         dp.Volume, dp.VolumeAtBid, dp.VolumeAtOffer, dp.Trades, dp.TradesAtBid, dp.TradesAtOffer, dp.TradeDate, dp.Tag, dp.IsLive);
            }
            if (queueing == Queueing.Queued)
                mSeries.QueueDataPoint(mCurrHABar);
            else
                mSeries.AddDataPoint(mCurrHABar);
        }

        /// <summary>
        /// Refreshes the current Heikin-Ashi bar in place after its base bar dp has grown; only the
        /// Queueing.None path notifies the series.
        /// </summary>
        void UpdateDataPoint(IBarDataPoint dp, Queueing queueing)
        {
            // While the series holds a single bar, that bar is recomputed with the first-bar
            // formulas because no earlier Heikin-Ashi bar exists.
            if (mSeries.Count == 1)
            {
                double close0 = (dp.Open + dp.High + dp.Low + dp.Close) / 4;
                double open0 = (dp.Open + dp.Close) / 2;
                double high0 = dp.High;
                double low0 = dp.Low;

                mCurrHABar.CloseTime = dp.CloseTime;
                mCurrHABar.Open = open0;
                mCurrHABar.High = high0;
                mCurrHABar.Low = low0;
                mCurrHABar.Close = close0;
                mCurrHABar.OpenBase = dp.Open;
                mCurrHABar.HighBase = dp.High;
                mCurrHABar.LowBase = dp.Low;
                mCurrHABar.CloseBase = dp.Close;
                mCurrHABar.Volume = dp.Volume;
                mCurrHABar.VolumeAtBid = dp.VolumeAtBid;
                mCurrHABar.VolumeAtOffer = dp.VolumeAtOffer;
                mCurrHABar.Trades = dp.Trades;
                mCurrHABar.TradesAtBid = dp.TradesAtBid;
                mCurrHABar.TradesAtOffer = dp.TradesAtOffer;
            }
            else
            {
                double close0 = (dp.Open + dp.High + dp.Low + dp.Close) / 4;
                // Later bars keep the open fixed when the bar started, since it depends only on
                // the previous bar; close, high and low track the growing base bar.
                double open0 = mCurrHABar.Open;
                double high0 = Math.Max(Math.Max(dp.High, open0), close0);
                double low0 = Math.Min(Math.Min(dp.Low, open0), close0);

                mCurrHABar.CloseTime = dp.CloseTime;
                mCurrHABar.Close = (dp.Open + dp.High + dp.Low + dp.Close) / 4;
                mCurrHABar.High = Math.Max(Math.Max(dp.High, open0), close0);
                mCurrHABar.Low = Math.Min(Math.Min(dp.Low, open0), close0);
                mCurrHABar.OpenBase = dp.Open;
                mCurrHABar.HighBase = dp.High;
                mCurrHABar.LowBase = dp.Low;
                mCurrHABar.CloseBase = dp.Close;
                mCurrHABar.Volume = dp.Volume;
                mCurrHABar.VolumeAtBid = dp.VolumeAtBid;
                mCurrHABar.VolumeAtOffer = dp.VolumeAtOffer;
                mCurrHABar.Trades = dp.Trades;
                mCurrHABar.TradesAtBid = dp.TradesAtBid;
                mCurrHABar.TradesAtOffer = dp.TradesAtOffer;
            }
            if (queueing == Queueing.None)
                mSeries.DataPointUpdated(mCurrHABar);
        }
    }
}
