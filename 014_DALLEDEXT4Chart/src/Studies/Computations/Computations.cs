/*
 * Three chart studies, EMA, HighLowAvg and HV, turn an upstream series into points that each
 * provider keeps in its own DataSeries. Each provider re-raises that series' update event with
 * itself as sender, so subscribers listen to the provider rather than the storage. ReCompute
 * clears the storage and runs from source index 0. Update resumes at the source index stored in
 * the last output point, reloading the running state saved with it. Every computation brackets its
 * appends in BeginUpdate/EndUpdate and logs any exception instead of throwing, so a failure leaves
 * whatever points were added before it.
 */
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using System;

namespace DALLEDEX.T4Chart.Studies.Computations
{
    /// <summary>
    /// Implements Exponential Moving Average computation (EMA)
    /// </summary>
    internal class EMA : IDataProvider
    {
        /// <summary>
        /// One EMA output point. It carries the EMA that was current before it, so a later Update
        /// can recompute this same source index from scratch.
        /// </summary>
        public class EMAValue : IDataPointValue
        {
            private readonly DateTime mTime;

            /// <summary>
            /// Exposed as the point's number through IDataPointValue.Value and read by the "EMA"
            /// data field registered in the static constructor.
            /// </summary>
            public readonly double EMA;
            /// <summary>
            /// The EMA of the previous source index, or 0.0 for the seed point. Compute reloads it
            /// as the starting state when it resumes here.
            /// </summary>
            public readonly double PrevEMA;
            /// <summary>
            /// Index in the source series that produced this point, not its position in the output.
            /// The first point has index periods - 1.
            /// </summary>
            public readonly int DataIndex;

            public EMAValue(DateTime time, double ema, double prevema, int idx)
            {
                mTime = time;
                EMA = ema;
                PrevEMA = prevema;
                DataIndex = idx;
            }

            #region IDataPointValue Members
            public double Value { get { return EMA; } }
            #endregion

            #region IDataPoint Members
            public DateTime Time { get { return mTime; } }
            #endregion

            #region IDataSourceValue Members

            /// <summary>
            /// Through IDataSourceValue the value is the whole point object, while
            /// IDataPointValue.Value above yields only the EMA number.
            /// </summary>
            object IDataSourceValue.Value { get { return this; } }

            #endregion
        }

        /// <summary>
        /// Built once in the static constructor and shared by every EMA instance; DataDefinition
        /// returns it.
        /// </summary>
        public static readonly DataDefinition DataDef;

        private IDataSource mDataSource = null;
        private DataField mField = null;
        private int mPeriods;
        /// <summary>
        /// Default storage; the storage-taking constructors replace it.
        /// </summary>
        private DataSeries mData = new DataSeries();

        public EMA(IDataSource source, DataField field, int periods)
        {
            // Only negative values are rejected here, even though the message names 1 as the
            // minimum.
            if (periods < 0)
            {
                throw new ArgumentException(
                    string.Format("EMA computation minimum periods value is 1. {0} passed as parameter.", periods),
                    "periods");
            }

            mDataSource = source;
            mField = field;
            mPeriods = periods;

            // Relays the storage's update notifications to this provider's own DataSourceUpdated
            // subscribers.
            mData.DataSourceUpdated += (sender, e) => this.OnDataSourceUpdated(e);
        }

        /// <summary>
        /// Uses the provider's output series as the input, so one study can be chained onto
        /// another.
        /// </summary>
        public EMA(IDataProvider provider, DataField field, int periods)
        : this(provider.Data, field, periods)
        {
        }

        public EMA(IDataSource source, DataField field, int periods, DataSeries storage)
            : this(source, field, periods)
        {
            // The chained constructor already subscribed to the default series. This swaps in the
            // caller's storage and subscribes to it, and that storage is what Data exposes.
            mData = storage;
            mData.DataSourceUpdated += (sender, e) => this.OnDataSourceUpdated(e);
        }

        public EMA(IDataProvider provider, DataField field, int periods, DataSeries storage)
        : this(provider.Data, field, periods, storage)
        {
        }

        #region IDataProvider Members

        public DataDefinition DataDefinition { get { return DataDef; } }

        public IDataSource Data { get { return mData; } }

        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        /// <summary>
        /// Exceptions thrown by subscribers are traced and swallowed, so they never propagate back
        /// into the series that raised the update.
        /// </summary>
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null) {
                try {
                    DataSourceUpdated(this, e);

                } catch (Exception ex) {
                    Tracing.ErrorTrace("EMA.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}",
                        ex);
                }
            }
        }

        /// <summary>
        /// Implements IDataProvider.ReCompute
        /// </summary>
        public void ReCompute()
        {
            // Clearing first matters, because Compute(null) appends from source index 0 and would
            // otherwise stack onto existing points.
            mData.Clear();
            this.Compute(null);
        }

        /// <summary>
        /// Implements IDataProvider.Update()
        /// </summary>
        public void Update()
        {
            if (mData.Count == 0)
                this.Compute(null);
            else {
                // The last point gives the source index and previous EMA needed to resume without
                // rescanning the whole history.
                EMAValue pt = mData.GetLastItem() as EMAValue;
                this.Compute(pt);
            }
        }

        /// <summary>
        /// Implements IDataProvider.Reset()
        /// </summary>
        public void Reset() { mData.Clear(); }

        #endregion

        /// <summary>
        /// Walks the source from startpt's index, or from 0 when startpt is null. Indices below
        /// periods - 1 produce nothing. At periods - 1 the simple average of the first periods
        /// values seeds the series, and each later index applies the EMA step. Example with periods
        /// 3 and values 1, 2, 3, 4: K = 0.5, index 2 seeds (1+2+3)/3 = 2, and index 3 gives
        /// (4-2)*0.5+2 = 3.
        /// </summary>
        private void Compute(EMAValue startpt)
        {
            mData.BeginUpdate();
            try {
                // Smoothing factor 2/(n+1). For n = 9 this is 0.2.
                double K = 2.0 / (mPeriods + 1.0);
                int i = 0;
                // Running EMA carried to the next index. It starts at 0.0 and is only read after
                // the seed has replaced it.
                double prevema = 0.0;
                if (startpt != null) {
                    i = startpt.DataIndex;
                    prevema = startpt.PrevEMA;
                }

                for (; i < mDataSource.Count; i++) {
                    IDataSourceValue pt = mDataSource[i];
                    double v1 = Convert.ToDouble(mField.GetFieldValue(pt));

                    if (i == mPeriods - 1) {
                        double sum = 0.0;
                        // The seed always sums source indices 0..periods-1, whatever startpt is,
                        // so a resume at that index gives the same seed.
                        for (int j = 0; j < mPeriods; j++) {
                            double v = Convert.ToDouble(mField.GetFieldValue(mDataSource[j]));
                            sum += v;
                        }
                        double ema = sum / mPeriods;
                        // The stored previous EMA is the value from before this index, which keeps
                        // a resume here reproducible.
                        mData.AddDataPoint(new EMAValue(pt.Time, ema, prevema, i));
                        prevema = ema;

                    } else if (i > mPeriods - 1) {
                        // Standard EMA recursion, prev + K*(value - prev).
                        double ema = (v1 - prevema) * K + prevema;
                        mData.AddDataPoint(new EMAValue(pt.Time, ema, prevema, i));
                        prevema = ema;
                    }
                }

            } catch (Exception e) {
                // A failure ends the loop early. Points already appended stay in the series.
                Tracing.ErrorTrace("EMA.Compute(), Computation failed. {0}", e);

            } finally {
                // Always paired with BeginUpdate, even on failure, so the series is never left
                // inside an update.
                mData.EndUpdate();
            }
        }

        /// <summary>
        /// Implements collection GetEnumerator
        /// </summary>
        /// <returns>Enumerator</returns>
        public System.Collections.IEnumerator GetEnumerator() { return mData.GetEnumerator(); }

        static EMA() {
            DataDef = new DataDefinition("EMA", typeof(EMAValue));
            // The only field, marked primary and drawn as a series.
            DataDef.AddDataField(new DataField<EMAValue, double>("EMA", v => v.EMA,
                useasdataseries: true, tooltipformat: "", isprimary: true, isvisible: true));
        }
    }

    /// <summary>
    /// Implements High-Low Average (TL3)
    /// </summary>
    internal class HighLowAvg : IDataProvider
    {
        /// <summary>
        /// One window result: the highest high, lowest low and their midpoint for the periods bars
        /// ending at DataIndex.
        /// </summary>
        public class HLAValue : IDataPointValue
        {
            private readonly DateTime mTime;

            public readonly double Highest, Lowest, Average;
            /// <summary>
            /// Source index of the newest bar in the window; Update resumes here.
            /// </summary>
            public readonly int DataIndex;

            public HLAValue(DateTime time, double hh, double ll, double av, int idx)
            {
                mTime = time;
                Highest = hh;
                Lowest = ll;
                Average = av;
                DataIndex = idx;
            }

            #region IDataPointValue Members
            /// <summary>
            /// The midpoint is what a consumer reading IDataPointValue.Value gets.
            /// </summary>
            public double Value { get { return Average; } }
            #endregion

            #region IDataPoint Members
            public DateTime Time { get { return mTime; } }
            #endregion

            #region IDataSourceValue Members

            /// <summary>
            /// Returns the point object itself, so all three fields remain reachable.
            /// </summary>
            object IDataSourceValue.Value { get { return this; } }

            #endregion
        }

        public static readonly DataDefinition DataDef;

        private IDataProvider mProvider1 = null;
        private DataField mHighField = null;
        private DataField mLowField = null;
        /// <summary>
        /// Window length. Unlike EMA and HV, this class does not validate it.
        /// </summary>
        private int mPeriods = 1;

        private DataSeries mData = new DataSeries();

        public HighLowAvg(IDataProvider provider1, DataField highField, DataField lowField, int periods)
        {
            mProvider1 = provider1;
            mHighField = highField;
            mLowField = lowField;
            mPeriods = periods;

            mData.DataSourceUpdated += (sender, e) => this.OnDataSourceUpdated(e);
        }

        /// <summary>
        /// Sets every field directly, without chaining, and subscribes only to the supplied
        /// storage.
        /// </summary>
        public HighLowAvg(IDataProvider provider1, DataField highField, DataField lowField, int periods, DataSeries storage)
        {
            mProvider1 = provider1;
            mHighField = highField;
            mLowField = lowField;
            mPeriods = periods;
            mData = storage;

            mData.DataSourceUpdated += (sender, e) => this.OnDataSourceUpdated(e);
        }

        #region IDataProvider Members

        public DataDefinition DataDefinition { get { return DataDef; } }

        public IDataSource Data { get { return mData; } }

        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null) {
                try {
                    DataSourceUpdated(this, e);

                } catch (Exception ex) {
                    Tracing.ErrorTrace("HighLowAvg.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}",
                        ex);
                }
            }
        }

        /// <summary>
        /// Implements IDataProvider.ReCompute
        /// </summary>
        public void ReCompute()
        {
            mData.Clear();
            this.Compute(null);
        }

        /// <summary>
        /// Implements IDataProvider.Update()
        /// </summary>
        public void Update()
        {
            // Clearing an already empty series is redundant but harmless. The compute then starts
            // from index 0.
            if (mData.Count == 0) {
                mData.Clear();
                this.Compute(null);

            } else {
                // Restarts at the last point's source index, which is recomputed from the bars.
                HLAValue pt = mData.GetLastItem() as HLAValue;
                this.Compute(pt);
            }
        }

        /// <summary>
        /// Implements IDataProvider.Reset()
        /// </summary>
        public void Reset() { mData.Clear(); }

        #endregion

        /// <summary>
        /// For each source index from the start index on, once a full window of periods bars
        /// exists, it scans bars i-periods+1..i for the highest high and lowest low and stores
        /// their midpoint. Example with periods 3, highs 10, 12, 11 and lows 8, 9, 7: at index 2
        /// the high is 12, the low is 7 and the average is 9.5. With periods of 1 or less, every
        /// bar gives its own high and low.
        /// </summary>
        private void Compute(HLAValue startpt)
        {
            // Returning before BeginUpdate keeps the Begin/End pair balanced when there is nothing
            // to read.
            if (mProvider1.Data.Count == 0)
                return;

            mData.BeginUpdate();
            try {
                int i = 0;
                if (startpt != null) {
                    i = startpt.DataIndex;
                }

                for (; i < mProvider1.Data.Count; i++) {
                    // Skips indices that do not yet have periods bars behind them, so no partial
                    // window is produced.
                    if (i < mPeriods - 1) {
                        continue;
                    }

                    IDataSourceValue pt = mProvider1.Data[i];
                    // A direct cast unboxes, so the field must hold a boxed double. Any other type
                    // throws InvalidCastException, which the catch below logs, and the computation
                    // stops.
                    double v1_high = (double) mHighField.GetFieldValue(pt);
                    double v1_low = (double) mLowField.GetFieldValue(pt);

                    // Starts with the current bar's values, then folds in the periods - 1 earlier
                    // bars.
                    for (int j = 1; j < mPeriods; j++) {
                        IDataSourceValue pt2 = mProvider1.Data[i - j];
                        double v2_high = (double) mHighField.GetFieldValue(pt2);
                        double v2_low = (double) mLowField.GetFieldValue(pt2);

                        v1_high = v2_high > v1_high ? v2_high : v1_high;
                        v1_low = v2_low < v1_low ? v2_low : v1_low;
                    }

                    // Midpoint of the window's range, exposed as Value.
                    double v1_avg = (v1_high + v1_low) / 2;
                    mData.AddDataPoint(new HLAValue(pt.Time, v1_high, v1_low, v1_avg, i));
                }

            } catch (Exception e) {
                Tracing.ErrorTrace("HighLowAvg.Compute(), Computation failed. {0}", e);

            } finally {
                mData.EndUpdate();
            }
        }

        /// <summary>
        /// Implements collection GetEnumerator
        /// </summary>
        /// <returns>Enumerator</returns>
        public System.Collections.IEnumerator GetEnumerator() { return mData.GetEnumerator(); }

        static HighLowAvg() {
            DataDef = new DataDefinition("HighLowAvg", typeof(HLAValue));
            // Three plotted fields, each with three-decimal tooltips. None is marked primary.
            DataDef.AddDataField(new DataField<HLAValue, double>("HIGH", v => v.Highest, useasdataseries: true, tooltipformat: "{0:N3}", isvisible: true));
            DataDef.AddDataField(new DataField<HLAValue, double>("LOW", v => v.Lowest, useasdataseries: true, tooltipformat: "{0:N3}", isvisible: true));
            DataDef.AddDataField(new DataField<HLAValue, double>("AVG", v => v.Average, useasdataseries: true, tooltipformat: "{0:N3}", isvisible: true));
        }
    }

    /// <summary>
    /// Implements Historical Volatility
    /// </summary>
    internal class HV : IComputation, IDataProvider
    {
        /// <summary>
        /// One volatility point. Accum holds the window sum that existed before this bar's term was
        /// added, so a resume can add the term again and get the same result.
        /// </summary>
        public class HVValue : IDataPointValue
        {
            private readonly DateTime mTime;

            public readonly double HV;
            /// <summary>
            /// For bar index i this is the sum of the terms for bars i-periods+1..i-1. For example,
            /// with periods 3 at i = 3 it is term1 + term2.
            /// </summary>
            public readonly double Accum;
            public readonly int DataIndex;

            public HVValue(DateTime time, double hv, double acc, int idx)
            {
                mTime = time;
                HV = hv;
                Accum = acc;
                DataIndex = idx;
            }

            #region IDataPointValue Members
            public double Value { get { return HV; } }
            #endregion

            #region IDataPoint Members
            public DateTime Time { get { return mTime; } }
            #endregion

            public override string ToString()
            {
                // Two-digit year date, then HV with four decimals.
                return string.Format("HVValue: {0:MM/dd/yy HH:mm:ss} {1:N4}", mTime, HV);
            }

            #region IDataSourceValue Members

            object IDataSourceValue.Value { get { return this; } }

            #endregion
        }

        /// <summary>
        /// Selects which estimator Compute dispatches to. The Description texts are display names.
        /// </summary>
        public enum HVMethod
        {
            [System.ComponentModel.Description("Standard Deviation")]
            StdDev,

            [System.ComponentModel.Description("Parkinson")]
            Parkinson,

            [System.ComponentModel.Description("Garman and Klass")]
            GarmanKlass,

            [System.ComponentModel.Description("Garman and Klass - Yang and Zhang")]
            GarmanKlassYangZhang,

            [System.ComponentModel.Description("Rogers and Satchell")]
            RogersSatchell
        }

        public static readonly DataDefinition DataDef;

        private IDataProvider mProvider = null;
        private int mPeriods = 20;
        /// <summary>
        /// Fixed at construction; Compute switches on it on every call.
        /// </summary>
        private HVMethod mHVMethod = HVMethod.StdDev;
        private MAPriceType mPriceType = MAPriceType.Closing;
        private DataSeries mData;
        /// <summary>
        /// Initialised true and never changed, so annualization always applies.
        /// </summary>
        private bool mAnnualize = true;
        /// <summary>
        /// Periods per year for the bar interval. It is only used to derive mAF and stays 1.0 when
        /// no case sets it.
        /// </summary>
        private double mTP = 1.0;
        /// <summary>
        /// Annualization multiplier, sqrt(mTP). It multiplies the final volatility of every
        /// estimator.
        /// </summary>
        private double mAF = 1.0;

        public HV(IDataProvider provider, HVMethod method, MAPriceType prctype, int periods, DataLoadArgs args)
        : this(provider, method, prctype, periods, args, new DataSeries())
        {
        }

        public HV(IDataProvider provider, HVMethod method, MAPriceType prctype, int periods, DataLoadArgs args, DataSeries storage)
        {
            // Rejects zero and negative windows. The message text names RSI, not HV.
            if (periods < 1) {
                throw new ArgumentException(
                    string.Format("RSI computation minimum periods value is 1. {0} passed as parameter.", periods),
                    "periods");
            }

            mProvider = provider;
            mHVMethod = method;
            mPriceType = prctype;
            mPeriods = periods;

            if (mAnnualize) {
                // Scales by how many bars fit in a year. Example: 2-week bars give mTP = 52/2 = 26
                // and mAF ≈ 5.10, and daily bars with period 1 give mAF = sqrt(252) ≈ 15.87.
                switch (args.BarInterval.Interval) {
                    // Yearly bars are already annual, so mAF stays 1.0.
                    case ChartInterval.Year: // do nothing
                        break;

                    case ChartInterval.Month:
                        mTP = 12.0 / args.BarInterval.Period;
                        mAF = Math.Sqrt(mTP);
                        break;

                    case ChartInterval.Week:
                        mTP = 52.0 / args.BarInterval.Period;
                        mAF = Math.Sqrt(mTP);
                        break;

                    case ChartInterval.Day:
                        mTP = 252.0 / args.BarInterval.Period;
                        mAF = Math.Sqrt(mTP);
                        break;

                    case ChartInterval.Tick:
                    case ChartInterval.TickRange:
                    case ChartInterval.Volume:
                    case ChartInterval.Renko:
                    case ChartInterval.PointAndFigure:
                        // annualized multiplier not applicable to these bar types
                        break;

                    // Any other interval counts the bars args reports between today's date and
                    // tomorrow's, then multiplies by 252 trading days. If that count were 390, mTP
                    // would be 98280 and mAF about 313.5.
                    default:
                        mTP = args.IntervalsBetween(HighResolutionDateTime.Now.Date, HighResolutionDateTime.Now.Date, HighResolutionDateTime.Now.Date.AddDays(1), HighResolutionDateTime.Now.Date.AddDays(1)) * 252.0;
                        mAF = Math.Sqrt(mTP);
                        break;
                }
            }

            mData = storage;
            // Storage is assigned only here, so both constructors share one subscription path.
            mData.DataSourceUpdated += (sender, e) => this.OnDataSourceUpdated(e);
        }

        #region IDataProvider Members

        public DataDefinition DataDefinition { get { return DataDef; } }

        public IDataSource Data { get { return mData; } }

        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        /// <summary>
        /// Re-raises the storage event with this provider as sender and traces any subscriber
        /// exception instead of letting it escape.
        /// </summary>
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null) {
                try {
                    DataSourceUpdated(this, e);

                } catch (Exception ex) {
                    Tracing.ErrorTrace("HV.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}",
                        ex);
                }
            }
        }

        /// <summary>
        /// Implements IDataProvider.ReCompute
        /// </summary>
        public void ReCompute()
        {
            // ReCompute must clear first, since every estimator appends from bar 1 when startpt is
            // null.
            mData.Clear();
            this.Compute(null);
        }

        /// <summary>
        /// Implements IDataProvider.Update()
        /// </summary>
        public void Update()
        {
            if (mData.Count == 0)
                this.Compute(null);
            else {
                // Each estimator reloads DataIndex and Accum from this point to rebuild the window
                // sum.
                HVValue pt = mData.GetLastItem() as HVValue;
                this.Compute(pt);
            }
        }

        /// <summary>
        /// Implements IDataProvider.Reset()
        /// </summary>
        public void Reset() { mData.Clear(); }

        #endregion

        /// <summary>
        /// Dispatches to the chosen estimator. An HVMethod value outside the listed cases computes
        /// nothing.
        /// </summary>
        private void Compute(HVValue startpt)
        {
            switch (mHVMethod) {
                case HVMethod.StdDev:
                    this.ComputeStdDev(startpt);
                    break;

                case HVMethod.Parkinson:
                    this.ComputeParkinson(startpt);
                    break;

                case HVMethod.GarmanKlass:
                    this.ComputeGarmanKlass(startpt);
                    break;

                case HVMethod.GarmanKlassYangZhang:
                    this.ComputeGarmanKlassYangZhang(startpt);
                    break;

                case HVMethod.RogersSatchell:
                    this.ComputeRogersSatchell(startpt);
                    break;
            }
        }

        /// <summary>
        /// Builds a rolling sum of bar-to-bar fractional changes starting at bar 1, because bar 0
        /// has no predecessor. Once periods changes exist, it takes their mean and recomputes the
        /// sample standard deviation over the window, using divisor n-1, then scales it to a
        /// percentage and annualizes it. Example with periods 2 and closes 100, 110, 99: the
        /// changes are 0.1 and -0.1, the mean is 0, sd = sqrt(0.02/1) ≈ 0.1414, and HV ≈ 14.14
        /// before annualization.
        /// </summary>
        private void ComputeStdDev(HVValue startpt)
        {
            int i0 = 1;
            double accum = 0.0;
            if (startpt != null) {
                i0 = startpt.DataIndex;
                accum = startpt.Accum;
            }

            mData.BeginUpdate();
            try {
                for (int i = i0; i < mProvider.Data.Count; i++) {
                    // The source must hold bar points. Otherwise `as` yields null, the next access
                    // throws, and the catch logs it.
                    IBarDataPoint pt1 = mProvider.Data[i] as IBarDataPoint;
                    IBarDataPoint pt2 = mProvider.Data[i - 1] as IBarDataPoint;

                    double v = ComputeChange(GetBarPrice(pt1, mPriceType), GetBarPrice(pt2, mPriceType));
                    accum += v;

                    if (i >= mPeriods) {
                        // Recompute the full average when specified periods are computed
                        double avg = accum / mPeriods;

                        double sd = 0.0;
                        // With a single period the deviation stays 0, which avoids dividing by n-1
                        // = 0.
                        if (mPeriods > 1) {
                            // Compute the Standard Deviations over specified periods
                            for (int j = 0; j < mPeriods; j++) {
                                // The window holds the changes at indices i..i-periods+1, the same
                                // terms that make up accum.
                                IBarDataPoint ppt = mProvider.Data[i - j] as IBarDataPoint;
                                IBarDataPoint ppt2 = mProvider.Data[i - j - 1] as IBarDataPoint;

                                double v1 = ComputeChange(GetBarPrice(ppt, mPriceType), GetBarPrice(ppt2, mPriceType));
                                sd += Math.Pow(v1 - avg, 2.0);
                            }
                            sd = sd / (mPeriods - 1);
                            sd = Math.Sqrt(sd);
                        }

                        // Multiply by 100 to convert it to be expressed as percentage
                        double hv = sd * 100.0;
                        if (mAnnualize) {
                            hv *= mAF;
                        }
                        // Stores accum minus the current term, so a resume at index i re-adds it
                        // and reproduces this window.
                        mData.AddDataPoint(new HVValue(pt1.Time, hv, accum - v, i));

                        // Drops the oldest change in the window so that accum holds only periods-1
                        // terms before the next bar adds one.
                        IBarDataPoint last = mProvider.Data[i - mPeriods + 1] as IBarDataPoint;
                        IBarDataPoint lastprev = mProvider.Data[i - mPeriods + 1 - 1] as IBarDataPoint;
                        accum -= ComputeChange(GetBarPrice(last, mPriceType), GetBarPrice(lastprev, mPriceType));
                    }
                }

            } catch (Exception e) {
                Tracing.ErrorTrace("HV.ComputeStdDev(), Computation failed. {0}", e);

            } finally {
                mData.EndUpdate();
            }
        }

        /// <summary>
        /// Fractional change of v1 relative to v2; for example 110 against 100 gives 0.1. Double
        /// division, so a zero v2 gives infinity or NaN instead of throwing.
        /// </summary>
        private static double ComputeChange(double v1, double v2)
        {
            double v = (v1 - v2) / v2;
            return v;
        }

        private static double GetBarPrice(IBarDataPoint bar, MAPriceType prctyp)
        {
            // Close is the fallback for any price type not listed below.
            double v = bar.Close;	// default to closing price

            switch (prctyp) {
                case MAPriceType.Opening:
                    v = bar.Open;
                    break;

                case MAPriceType.High:
                    v = bar.High;
                    break;

                case MAPriceType.Low:
                    v = bar.Low;
                    break;

                case MAPriceType.Closing:
                    v = bar.Close;
                    break;

                case MAPriceType.Average:
                    v = (bar.High + bar.Low) / 2.0;
                    break;

                case MAPriceType.Typical:
                    v = (bar.High + bar.Low + bar.Close) / 3.0;
                    break;

                case MAPriceType.Weighted:
                    // Weighted counts the close twice over four terms.
                    v = (bar.High + bar.Low + bar.Close + bar.Close) / 4.0;
                    break;
            }

            return v;
        }

        /// <summary>
        /// Parkinson range estimator: the rolling sum of ln(High/Low)^2 over the window is scaled
        /// by 1/(4·n·ln 2), and the square root is annualized. It needs only the current bar but
        /// still starts at bar 1, so bar 0 never enters a window.
        /// </summary>
        private void ComputeParkinson(HVValue startpt)
        {
            int i0 = 1;
            double accum = 0.0;
            // Constant factor 1/(4·n·ln 2). For n = 20 this is about 0.01803.
            double v1 = 1.0 / (4 * mPeriods * Math.Log(2.0));
            if (startpt != null) {
                i0 = startpt.DataIndex;
                accum = startpt.Accum;
            }

            mData.BeginUpdate();
            try {
                for (int i = i0; i < mProvider.Data.Count; i++) {
                    IBarDataPoint pt = mProvider.Data[i] as IBarDataPoint;

                    // A bar with High equal to Low contributes 0. A zero Low makes the ratio
                    // infinite.
                    double v = Math.Pow(Math.Log(pt.High / pt.Low), 2.0);
                    accum += v;

                    if (i >= mPeriods) {
                        // Recompute the full average when specified periods are computed
                        double val = Math.Sqrt(accum * v1);
                        if (mAnnualize) {
                            val *= mAF;
                        }
                        mData.AddDataPoint(new HVValue(pt.Time, val, accum - v, i));

                        IBarDataPoint last = mProvider.Data[i - mPeriods + 1] as IBarDataPoint;
                        // Removes the oldest bar's term so the next iteration's window again spans
                        // periods bars.
                        accum -= Math.Pow(Math.Log(last.High / last.Low), 2.0);
                    }
                }

            } catch (Exception e) {
                Tracing.ErrorTrace("HV.ComputeParkinson(), Computation failed. {0}", e);

            } finally {
                mData.EndUpdate();
            }
        }

        /// <summary>
        /// Rogers–Satchell estimator: each bar contributes ln(H/C)·ln(H/O) + ln(L/C)·ln(L/O). The
        /// window average of these terms is square-rooted and annualized. Only the current bar is
        /// used, and the running sum follows the same pattern of storing then subtracting the
        /// oldest term.
        /// </summary>
        private void ComputeRogersSatchell(HVValue startpt)
        {
            int i0 = 1;
            double accum = 0.0;
            // The averaging factor 1/n is applied after summing, instead of storing an average.
            double v1 = 1.0 / mPeriods;

            if (startpt != null) {
                i0 = startpt.DataIndex;
                accum = startpt.Accum;
            }

            mData.BeginUpdate();
            try {
                for (int i = i0; i < mProvider.Data.Count; i++) {
                    IBarDataPoint pt = mProvider.Data[i] as IBarDataPoint;

                    double t1 = Math.Log(pt.High / pt.Close);
                    double t2 = Math.Log(pt.High / pt.Open);
                    double t3 = Math.Log(pt.Low / pt.Close);
                    double t4 = Math.Log(pt.Low / pt.Open);
                    double v = t1 * t2 + t3 * t4;
                    accum += v;

                    if (i >= mPeriods) {
                        // Recompute the full average when specified periods are computed
                        double val = Math.Sqrt(accum * v1);
                        if (mAnnualize) {
                            val *= mAF;
                        }
                        mData.AddDataPoint(new HVValue(pt.Time, val, accum - v, i));

                        // Recomputes the oldest bar's term from its prices instead of keeping a
                        // history of terms, so the subtraction matches what was added earlier.
                        IBarDataPoint last = mProvider.Data[i - mPeriods + 1] as IBarDataPoint;
                        double l1 = Math.Log(last.High / last.Close);
                        double l2 = Math.Log(last.High / last.Open);
                        double l3 = Math.Log(last.Low / last.Close);
                        double l4 = Math.Log(last.Low / last.Open);
                        double l = l1 * l2 + l3 * l4;
                        accum -= l;
                    }
                }

            } catch (Exception e) {
                Tracing.ErrorTrace("HV.ComputeRogersSatchell(), Computation failed. {0}", e);

            } finally {
                mData.EndUpdate();
            }
        }

        /// <summary>
        /// Garman–Klass style estimator using the current bar's high, low and close together with
        /// the previous bar's close. It averages 0.511·u² − 0.019·(d·c − 2·h·l) − 0.383·d² over the
        /// window and takes the square root. Every term needs bar i-1, which is why the loop starts
        /// at bar 1.
        /// </summary>
        private void ComputeGarmanKlass(HVValue startpt)
        {
            int i0 = 1;
            double accum = 0.0;
            double v1 = 1.0 / mPeriods;

            if (startpt != null) {
                i0 = startpt.DataIndex;
                accum = startpt.Accum;
            }

            mData.BeginUpdate();
            try {
                for (int i = i0; i < mProvider.Data.Count; i++) {
                    IBarDataPoint pt = mProvider.Data[i] as IBarDataPoint;
                    IBarDataPoint prev = mProvider.Data[i - 1] as IBarDataPoint;

                    double Pprev = prev.Close;
                    double H = pt.High;
                    double L = pt.Low;
                    double P = pt.Close;
                    double u = Math.Log(H / L);
                    double d = Math.Log(P / Pprev);
                    // Log of the high–low product relative to the squared previous close.
                    double c = Math.Log((H * L) / Math.Pow(Pprev, 2.0));
                    double h = Math.Log(H / Pprev);
                    double l = Math.Log(L / Pprev);

                    double v = 0.511 * Math.Pow(u, 2.0) - 0.019 * (d * c - 2.0 * h * l) - 0.383 * Math.Pow(d, 2.0);
                    accum += v;

                    if (i >= mPeriods) {
                        // Recompute the full average when specified periods are computed
                        double val = Math.Sqrt(accum * v1);
                        if (mAnnualize) {
                            val *= mAF;
                        }
                        mData.AddDataPoint(new HVValue(pt.Time, val, accum - v, i));

                        IBarDataPoint last = mProvider.Data[i - mPeriods + 1] as IBarDataPoint;
                        // The oldest window bar's term also needs its own predecessor's close.
                        // Index i-periods is at least 0 because i >= periods here.
                        IBarDataPoint lastprev = mProvider.Data[i - mPeriods + 1 - 1] as IBarDataPoint;
                        double lprev = lastprev.Close;
                        double lH = last.High;
                        double lL = last.Low;
                        double lP = last.Close;

                        double lu = Math.Log(lH / lL);
                        double ld = Math.Log(lP / lprev);
                        double lc = Math.Log((lH * lL) / Math.Pow(lprev, 2.0));
                        double lh = Math.Log(lH / lprev);
                        double ll = Math.Log(lL / lprev);

                        // Must mirror the formula on the add side exactly, or accum drifts away
                        // from the true window sum on every step.
                        double lv = 0.511 * Math.Pow(lu, 2.0) - 0.019 * (ld * lc - 2.0 * lh * ll) - 0.383 * Math.Pow(ld, 2.0);
                        accum -= lv;
                    }
                }

            } catch (Exception e) {
                Tracing.ErrorTrace("HV.ComputeGarmanKlass(), Computation failed. {0}", e);

            } finally {
                mData.EndUpdate();
            }
        }

        /// <summary>
        /// Estimator that adds an overnight term ln(Open/previous Close)^2 to 0.5·ln(H/L)^2 and
        /// subtracts (2 ln 2 − 1)·ln(Close/Open)^2. The terms are averaged over the window,
        /// square-rooted and annualized, using the same rolling-sum and resume scheme as the other
        /// estimators.
        /// </summary>
        private void ComputeGarmanKlassYangZhang(HVValue startpt)
        {
            int i0 = 1;
            double accum = 0.0;
            // As with the other estimators, annualization is applied by mAF after the square
            // root.
            double v1 = 1.0 / mPeriods;

            if (startpt != null) {
                i0 = startpt.DataIndex;
                accum = startpt.Accum;
            }

            mData.BeginUpdate();
            try {
                for (int i = i0; i < mProvider.Data.Count; i++) {
                    IBarDataPoint pt = mProvider.Data[i] as IBarDataPoint;
                    IBarDataPoint prev = mProvider.Data[i - 1] as IBarDataPoint;

                    double O = pt.Open;
                    double H = pt.High;
                    double L = pt.Low;
                    double P = pt.Close;
                    double Pprev = prev.Close;
                    double o = Math.Log(O / Pprev);
                    double u = Math.Log(H / L);
                    double d = Math.Log(P / O);

                    // The coefficient 2·ln 2 − 1 is about 0.3863.
                    double v = Math.Pow(o, 2.0) + 0.5 * Math.Pow(u, 2.0) - (2.0 * Math.Log(2.0) - 1.0) * Math.Pow(d, 2.0);

                    accum += v;

                    if (i >= mPeriods) {
                        double val = Math.Sqrt(accum * v1);
                        if (mAnnualize) {
                            val *= mAF;
                        }
                        // Recompute the full average when specified periods are computed
                        mData.AddDataPoint(new HVValue(pt.Time, val, accum - v, i));

                        // Rebuilds the oldest bar's term with its own previous close so the
                        // subtraction cancels the term that was added when that bar was current.
                        IBarDataPoint last = mProvider.Data[i - mPeriods + 1] as IBarDataPoint;
                        IBarDataPoint lastprev = mProvider.Data[i - mPeriods + 1 - 1] as IBarDataPoint;

                        double lO = last.Open;
                        double lH = last.High;
                        double lL = last.Low;
                        double lP = last.Close;
                        double lPprev = lastprev.Close;
                        double lo = Math.Log(lO / lPprev);
                        double lu = Math.Log(lH / lL);
                        double ld = Math.Log(lP / lO);

                        double l = Math.Pow(lo, 2.0) + 0.5 * Math.Pow(lu, 2.0) - (2.0 * Math.Log(2.0) - 1.0) * Math.Pow(ld, 2.0);
                        accum -= l;
                    }
                }

            } catch (Exception e) {
                Tracing.ErrorTrace("HV.ComputeGarmanKlassYangZhang(), Computation failed. {0}", e);

            } finally {
                mData.EndUpdate();
            }
        }

        /// <summary>
        /// Implements collection GetEnumerator
        /// </summary>
        /// <returns>Enumerator</returns>
        public System.Collections.IEnumerator GetEnumerator() { return mData.GetEnumerator(); }

        static HV() {
            DataDef = new DataDefinition("HV", typeof(HVValue));
            // A single plotted field with two-decimal tooltips. It is not marked primary.
            DataDef.AddDataField(new DataField<HVValue, double>("HV", v => v.HV, useasdataseries: true, tooltipformat: "{0:N2}", isvisible: true));
        }
    }
}
