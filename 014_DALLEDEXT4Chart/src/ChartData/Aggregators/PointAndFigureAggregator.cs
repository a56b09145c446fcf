/*
 * Builds point-and-figure columns from prices, snapping each price to boxes of Period times the
 * tick size, offset by the interval's BasePrice. Before any column exists, the first price fixes
 * initial box levels, and a move of at least one box from them opens the first rising or falling
 * column. After that, AggregatePrice either extends the current column or, on a move of
 * ReversalSize boxes the other way, pushes a fixed copy and opens an opposite column. Trades and
 * bars normally go straight to AggregatePrice, but once UpdateFromBase wires a base series, trades
 * are fed to that series and its update event drives the columns. That handler rolls the series
 * back to a saved point, applies finished base bars for good, saves a new rollback point, and
 * applies the latest base bars provisionally.
 */
using System;
using System.Collections.Generic;

using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Chart.DataProvider;

namespace DALLEDEX.T4Chart.ChartData.Aggregators
{
    internal class PointAndFigureAggregator : IAggregator
    {
        readonly BarDataSeries mSeries;
        /// <summary>
        /// Base series and aggregator, set by UpdateFromBase. While mBaseAggregator is non-null,
        /// trades go to mBaseSeries instead of going straight into columns.
        /// </summary>
        BarDataSeries mBaseSeries;
        IAggregator mBaseAggregator;
        readonly BarInterval mBarInterval;
        /// <summary>
        /// Close uses each bar's close as both high and low; any other value uses the bar's high
        /// and low.
        /// </summary>
        FigureChartPriceType mPriceType = FigureChartPriceType.Close;
        double mPriceInterval;
        /// <summary>
        /// Box height in price units; for example, Period 4 with tick 0.25 gives 1.0.
        /// </summary>
        double mBoxSize;
        /// <summary>
        /// Number of boxes of counter-move needed to reverse a column.
        /// </summary>
        double mReversalSize;

        /// <summary>
        /// Rollback point: a copy of the series' last column, taken after finished base bars were
        /// applied and restored before each live update.
        /// </summary>
        IPointAndFigureDataPoint mBaseDataPoint = null;

        /// <summary>
        /// Box-aligned levels of the first price, held until a one-box move opens the first column;
        /// mInitialTime and mInitialTradeDate become that column's start.
        /// </summary>
        double? mInitialHigh = null;
        double? mInitialLow = null;
        DateTime mInitialTime = DateTime.MinValue;
        DateTime mInitialTradeDate = DateTime.MinValue;

        /// <summary>
        /// Current column, null until the first column opens; it is changed in place as prices
        /// extend it.
        /// </summary>
        LivePointAndFigureDataPoint mPreviousBar = null;

        /// <summary>
        /// Set once finished base bars have been applied; after that, clearing the series no longer
        /// resets the initial levels.
        /// </summary>
        bool initCommited = false;

        public PointAndFigureAggregator(BarDataSeries series)
        {
            mSeries = series;
            mBarInterval = mSeries.Args.BarInterval;

            // Without a market, box size falls back to Period price units.
            if (series.Market != null)
                mPriceInterval = Convert.ToDouble(series.Market.MinPriceIncrement);
            else
            {
                Tracing.WarnTrace("PointAndFigureAggregator(), BarDataSeries does not have a valid market. Using a default price interval of 1.");
                mPriceInterval = 1;
            }

            mBoxSize = mBarInterval.Period * mPriceInterval;

            // Reversal size is read from the interval's extra config and used only when it is
            // stored as an int.
            object reversalSize = mBarInterval.GetExConfig("PointAndFigureReversalSize");
            if (reversalSize != null && reversalSize is int)
                mReversalSize = (int)reversalSize;
            else
            {
                Tracing.InfoTrace("PointAndFigureAggregator(), Reversal size not specified, defaulting to 1-box.");
                mReversalSize = 1;
            }

            // Price type matters only when columns are built from a base interval other than one
            // tick; otherwise it stays Close.
            BarInterval baseInterval = mBarInterval.GetExConfig("BaseInterval") as BarInterval;
            if (baseInterval != null && !baseInterval.Equals(BarInterval.OneTick))
            {
                object priceType = mBarInterval.GetExConfig("PriceType");
                if (priceType is FigureChartPriceType)
                    mPriceType = (FigureChartPriceType)priceType;
                else
                {
                    Tracing.ErrorTrace("PointAndFigureAggregator(), Interval-based aggregation with no PriceType specified. Defaulting to Close.");
                    mPriceType = FigureChartPriceType.Close;
                }
            }
        }

        public void AddTrade(DateTime time, Price price, int volume, BidOffer side, DateTime tradedate, object tag, bool islive, Queueing queueing)
        {
            // With a base aggregator wired, the trade becomes a live tick on the base series, with
            // Bid and Offer mapped to Bid and Ask and anything else to Undefined; the base series'
            // update event then drives the columns.
            if (mBaseAggregator != null)
            {
                TradeSide tradeSide = side == BidOffer.Bid ? TradeSide.Bid : (side == BidOffer.Offer ? TradeSide.Ask : TradeSide.Undefined);
                mBaseSeries.AddLiveTick(new TickDataPoint(time, price, volume, tradeSide, tradedate, tag, islive));
            }
            else
            {
                AddTradeEx(time, price, volume, side, tradedate, tag, islive, queueing);
            }
        }

        public void AddBar(DateTime time, DateTime closetime, double open, double high, double low, double close, int volume, int bidvolume, int offervolume, int tradecount, int tradesatbid, int tradesatoffer, DateTime tradedate, object tag, bool islive, Queueing queueing)
        {
            AddBarEx(time, closetime, open, high, low, close, volume, bidvolume, offervolume, tradecount, tradesatbid, tradesatoffer, tradedate, tag, islive, queueing);
        }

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

        void AddTradeEx(DateTime time, Price tradePrice, int volume, BidOffer side, DateTime tradedate, object tag, bool islive, Queueing queueing)
        {
            double value = Convert.ToDouble(tradePrice);
            AggregatePrice(time, value, value, volume, side, tradedate, tag, islive, queueing);
        }

        void AddBarEx(DateTime time, DateTime closetime, double open, double high, double low, double close, int volume, int bidvolume, int offervolume, int tradecount, int tradesatbid, int tradesatoffer, DateTime tradedate, object tag, bool islive, Queueing queueing)
        {
            // Bars reach AggregatePrice with islive false and no side, so the session check there
            // never drops them.
            if (mPriceType == FigureChartPriceType.Close)
            {
                AggregatePrice(time, close, close, volume, BidOffer.None, tradedate, tag, false, queueing);
            }
            else
            {
                AggregatePrice(time, high, low, volume, BidOffer.None, tradedate, tag, false, queueing);
            }
        }

        void AggregatePrice(DateTime time, double highprice, double lowprice, int volume, BidOffer side, DateTime tradedate, object tag, bool islive, Queueing queueing)
        {
            TradeSide tradeSide = side == BidOffer.Bid ? TradeSide.Bid : (side == BidOffer.Offer ? TradeSide.Ask : TradeSide.Undefined);

            // Only live prices are filtered by session.
            if (islive && !mSeries.Args.Session.Contains(time))
                return;

            if (mPreviousBar == null)
            {
                // No column yet: either record the initial levels or wait for a one-box move away
                // from them.
                if (mInitialHigh != null && mInitialLow != null)
                {
                    // A rise of a box or more opens the first rising column, from the initial high
                    // up to the box at or below the price. For example, BasePrice 0, box 1,
                    // initial high 100 and price 101.2 give top 101 and range 100–101.
                    if (highprice - mInitialHigh.Value >= mBoxSize)
                    {
                        double top = (Math.Floor((highprice - mBarInterval.BasePrice) / mBoxSize) * mBoxSize) + mBarInterval.BasePrice;

                        mPreviousBar = new LivePointAndFigureDataPoint(
                            mInitialTradeDate,
                            mInitialTime,
                            time,
                            new Range<double>(mInitialHigh.Value, top),
                            PointAndFigureDataPoint.BoxDirection.Rising,
                            false,
                            tag);

                        AddDataPoint(mPreviousBar, queueing);
                    }
                    else if (mInitialLow.Value - lowprice >= mBoxSize)
                    {
                        double bottom = (Math.Ceiling((lowprice - mBarInterval.BasePrice) / mBoxSize) * mBoxSize) + mBarInterval.BasePrice;

                        mPreviousBar = new LivePointAndFigureDataPoint(
                            mInitialTradeDate,
                            mInitialTime,
                            time,
                            new Range<double>(bottom, mInitialLow.Value),
                            PointAndFigureDataPoint.BoxDirection.Falling,
                            false,
                            tag);

                        AddDataPoint(mPreviousBar, queueing);
                    }
                }
                else
                {
                    // Both levels round down to the box grid; for example, BasePrice 0, box 0.5
                    // and price 10.7 give floor(21.4)·0.5 = 10.5.
                    mInitialHigh = (Math.Floor((highprice - mBarInterval.BasePrice) / mBoxSize) * mBoxSize) + mBarInterval.BasePrice;
                    mInitialLow = (Math.Floor((lowprice - mBarInterval.BasePrice) / mBoxSize) * mBoxSize) + mBarInterval.BasePrice;
                    mInitialTime = time;
                    mInitialTradeDate = tradedate;
                }
            }
            else
            {
                if (mPreviousBar.Direction == PointAndFigureDataPoint.BoxDirection.Rising)
                {
                    // Rising column: a high that snaps to a box above Close extends the column
                    // upward.
                    double upper = (Math.Floor((highprice - mBarInterval.BasePrice) / mBoxSize) * mBoxSize) + mBarInterval.BasePrice;
                    if (upper > mPreviousBar.Close)
                    {
                        mPreviousBar.CloseTime = time;
                        mPreviousBar.BoxRange = mPreviousBar.BoxRange.Expanded(upper);
                        if (queueing == Queueing.None)
                            mSeries.DataPointUpdated(mPreviousBar);
                    }
                    else if (lowprice <= mPreviousBar.Close - mBoxSize * mReversalSize)
                    {
                        // Reached when the low is ReversalSize boxes below Close. With a one-box
                        // reversal and a column spanning a single box, the column flips direction
                        // in place instead of a new one opening.
                        bool oneStepBack = mReversalSize == 1 && Range.Diff(mPreviousBar.BoxRange) == 0;
                        if (!oneStepBack)
                        {
                            // The finished column is pushed as a plain PointAndFigureDataPoint,
                            // with its Time passed for both times.
                            IBarDataPoint normalized = new PointAndFigureDataPoint(mPreviousBar.TradeDate, mPreviousBar.Time,
                                mPreviousBar.Time, mPreviousBar.BoxRange, mPreviousBar.Direction,
                                mPreviousBar.OneStepBack, mPreviousBar.Tag);
                            if (queueing == Queueing.Queued)
                                mSeries.QueueDataPoint(normalized);
                            else
                                mSeries.AddDataPoint(normalized);
                            // The new column starts after the finished one, 1 ms later if the
                            // price time isn't later, so column times stay strictly increasing.
                            DateTime time0 = time > normalized.Time ? time : normalized.Time.AddMilliseconds(1);

                            // The new falling column spans from the box at or above the low to one
                            // box under the old Close. For example, box 1, reversal 3, Close 110
                            // and low 106.6: since 106.6 ≤ 107 the column reverses, giving
                            // 107–109.
                            double lower = (Math.Ceiling((lowprice - mBarInterval.BasePrice) / mBoxSize) * mBoxSize) + mBarInterval.BasePrice;

                            mPreviousBar = new LivePointAndFigureDataPoint(tradedate, time0, time0,
                                new Range<double>(lower, mPreviousBar.Close - mBoxSize),
                                PointAndFigureDataPoint.BoxDirection.Falling, false, tag);

                            if (queueing == Queueing.Queued)
                                mSeries.QueueDataPoint(mPreviousBar);
                            else
                                mSeries.AddDataPoint(mPreviousBar);
                        }
                        else
                        {
                            // One step back: the same column object is turned falling and widened
                            // down to the snapped low.
                            mPreviousBar.Direction = PointAndFigureDataPoint.BoxDirection.Falling;
                            mPreviousBar.OneStepBack = true;

                            double lower = (Math.Ceiling((lowprice - mBarInterval.BasePrice) / mBoxSize) * mBoxSize) + mBarInterval.BasePrice;
                            mPreviousBar.BoxRange = mPreviousBar.BoxRange.Expanded(lower);
                            if (queueing == Queueing.None)
                                mSeries.DataPointUpdated(mPreviousBar);
                        }
                    }
                }
                else
                {
                    // Falling column: it extends when the raw low reaches a full box below Close,
                    // and the new bottom rounds up to the box grid.
                    if (lowprice <= mPreviousBar.Close - mBoxSize)
                    {
                        mPreviousBar.CloseTime = time;
                        double lower = (Math.Ceiling((lowprice - mBarInterval.BasePrice) / mBoxSize) * mBoxSize) + mBarInterval.BasePrice;
                        mPreviousBar.BoxRange = mPreviousBar.BoxRange.Expanded(lower);
                        if (queueing == Queueing.None)
                            mSeries.DataPointUpdated(mPreviousBar);
                    }
                    else if (highprice >= mPreviousBar.Close + mBoxSize * mReversalSize)
                    {
                        // Mirror of the rising case. A high ReversalSize boxes above Close
                        // reverses, opening a rising column from one box above the old Close to
                        // the box at or below the high, or flipping a single-box column in place
                        // when the reversal size is one.
                        bool oneStepBack = mReversalSize == 1 && Range.Diff(mPreviousBar.BoxRange) == 0;
                        if (!oneStepBack)
                        {
                            IBarDataPoint normalized = new PointAndFigureDataPoint(mPreviousBar.TradeDate, mPreviousBar.Time,
                                mPreviousBar.Time, mPreviousBar.BoxRange, mPreviousBar.Direction, mPreviousBar.OneStepBack,
                                mPreviousBar.Tag);
                            if (queueing == Queueing.Queued)
                                mSeries.QueueDataPoint(normalized);
                            else
                                mSeries.AddDataPoint(normalized);
                            DateTime time0 = time > normalized.Time ? time : normalized.Time.AddMilliseconds(1);

                            double upper = (Math.Floor((highprice - mBarInterval.BasePrice) / mBoxSize) * mBoxSize) + mBarInterval.BasePrice;

                            mPreviousBar = new LivePointAndFigureDataPoint(tradedate, time0, time0,
                                new Range<double>(mPreviousBar.Close + mBoxSize, upper),
                                PointAndFigureDataPoint.BoxDirection.Rising, false, tag);

                            if (queueing == Queueing.Queued)
                                mSeries.QueueDataPoint(mPreviousBar);
                            else
                                mSeries.AddDataPoint(mPreviousBar);
                        }
                        else
                        {
                            mPreviousBar.Direction = PointAndFigureDataPoint.BoxDirection.Rising;
                            mPreviousBar.OneStepBack = true;

                            double upper = (Math.Floor((highprice - mBarInterval.BasePrice) / mBoxSize) * mBoxSize) + mBarInterval.BasePrice;
                            mPreviousBar.BoxRange = mPreviousBar.BoxRange.Expanded(upper);
                            if (queueing == Queueing.None)
                                mSeries.DataPointUpdated(mPreviousBar);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Shared add path that honours the queueing mode.
        /// </summary>
        void AddDataPoint(IPointAndFigureDataPoint bar, Queueing queueing)
        {
            if (queueing == Queueing.Queued)
                mSeries.QueueDataPoint(bar);
            else
                mSeries.AddDataPoint(bar);
        }

        /// <summary>
        /// Wires a base series. When both arguments are non-null, the current last column becomes
        /// the rollback point and the handler subscribes to base series updates.
        /// </summary>
        public void UpdateFromBase(BarDataSeries baseSeries, IAggregator baseAggregator)
        {
            mBaseSeries = baseSeries;
            mBaseAggregator = baseAggregator;

            if (mBaseAggregator != null && mBaseSeries != null)
            {
                mBaseDataPoint = mSeries.GetLastBar() as IPointAndFigureDataPoint;
                mBaseSeries.DataSourceUpdated += new EventHandler<DataSeriesUpdatedEventArgs>(mBaseSeries_DataSourceUpdated);
            }
        }

        void mBaseSeries_DataSourceUpdated(object sender, DataSeriesUpdatedEventArgs e)
        {
            Tracing.Trace("");
            // A live-trade update with a non-empty range first undoes provisional work: everything
            // from the rollback point's time on is removed, and the saved column is restored as
            // the current one (mPreviousBar is null if it isn't a LivePointAndFigureDataPoint).
            if (e.UpdateType == DataSeriesUpdateType.NewLiveTrades && !e.LiveUpdateTimeRange.IsEmpty)
            {
                if (mBaseDataPoint != null)
                {
                    Tracing.Trace("PFAGG.mBaseSeries_DataSourceUpdated(), Rolling back to data point: {0}", mBaseDataPoint);
                    mSeries.RemoveDataPoints(new TimeRange(mBaseDataPoint.Time, DateTime.MaxValue));
                    if (mBaseDataPoint != null)
                    {
                        mSeries.AddDataPoint(mBaseDataPoint);
                        mPreviousBar = mBaseDataPoint as LivePointAndFigureDataPoint;
                    }
                }
                else
                {
                    // With no rollback point the series restarts empty, and the initial levels
                    // survive only once they have been committed.
                    Tracing.Trace("PFAGG.mBaseSeries_DataSourceUpdated(), No rollbackback point, clearing series.");
                    mSeries.Clear();
                    mPreviousBar = null;
                    if (!initCommited)
                    {
                        Tracing.Trace("                                                              clearing init levels.");
                        mInitialHigh = null;
                        mInitialLow = null;
                    }
                }
            }

            // The base series' last bar splits the update range: bars before its time are
            // finished, and the rest are still changing.
            IBarDataPoint sourcePoint = mBaseSeries.GetLastBar();
            if (sourcePoint == null)
            {
                Tracing.Trace("PFAGG.mBaseSeries_DataSourceUpdated(), Base series is empty.");
                //... empty base series
                return;
            }

            List<IBarDataPoint> finalized = new List<IBarDataPoint>();
            List<IBarDataPoint> live = new List<IBarDataPoint>();

            foreach (IBarDataPoint point in mBaseSeries.PointsBetween(e.LiveUpdateTimeRange))
            {
                if (point.Time < sourcePoint.Time)
                    finalized.Add(point);
                else
                    live.Add(point);
            }

            // Finished bars are applied for good, without notifications, extending whatever the
            // rollback restored.
            foreach (IBarDataPoint point in finalized)
            {
                Tracing.Trace("PFAGG.mBaseSeries_DataSourceUpdated(), Applying finalized bar: {0}", point);
                AddBarEx(point.Time, point.CloseTime, point.Open, point.High, point.Low, point.Close, point.Volume, point.VolumeAtBid, point.VolumeAtOffer, point.Trades, point.TradesAtBid, point.TradesAtOffer, point.TradeDate, point.Tag, false, Queueing.None);
            }

            if (!initCommited)
            {
                // Commits only when at least one finished bar was applied.
                initCommited |= finalized.Count > 0;
                Tracing.Trace("PFAGG.mBaseSeries_DataSourceUpdated(), Committing init levels: high: {0}, low: {1}", mInitialHigh, mInitialLow);
            }

            // The new rollback point is taken after the finished bars and before the live ones, as
            // a separate copy. Applying live bars changes the current column in place, so the copy
            // keeps the pre-live state for the next rollback. It is also published on the series
            // under BaseDataPoint.
            mBaseDataPoint = mSeries.GetLastBar() as IPointAndFigureDataPoint;
            if (mBaseDataPoint != null)
                mBaseDataPoint = new LivePointAndFigureDataPoint(mBaseDataPoint.TradeDate, mBaseDataPoint.Time,
                    mBaseDataPoint.CloseTime, mBaseDataPoint.BoxRange, mBaseDataPoint.Direction, mBaseDataPoint.OneStepBack,
                    mBaseDataPoint.Tag);
            mSeries.SetExData("BaseDataPoint", mBaseDataPoint);
            Tracing.Trace("PFAGG.mBaseSeries_DataSourceUpdated(), Set new rollback point: {0}", mBaseDataPoint);

            // Live bars are applied provisionally; the next live-trade update rolls them back.
            foreach (IBarDataPoint point in live)
            {
                Tracing.Trace("PFAGG.mBaseSeries_DataSourceUpdated(), Temporarily applying bar: {0}", point);
                AddBarEx(point.Time, point.CloseTime, point.Open, point.High, point.Low, point.Close, point.Volume, point.VolumeAtBid, point.VolumeAtOffer, point.Trades, point.TradesAtBid, point.TradesAtOffer, point.TradeDate, point.Tag, true, Queueing.None);
            }
        }
    }
}
