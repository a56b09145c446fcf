/*
 * Computes a moving average and a spread figure over one numeric field of another data provider,
 * and exposes the results as its own series of MAValue points. The constructor fixes the source
 * provider, field, average type and period count. ReCompute, Update and Reset then drive a single
 * dispatcher that picks one compute method per type. The compute methods walk the provider's
 * points by index and add an output point once a full window is available, wrapping the writes in
 * BeginUpdate and EndUpdate on the output series. Incremental updates resume from an earlier
 * output point, using its DataIndex and, for the recursive types, the running state saved in its
 * Accum field.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using DALLEDEX.Plugin.Chart.DataProvider;

internal enum Per {
    Hour, Day, Ever
};

namespace DALLEDEX.Plugin.Chart.Computations
{
   /// <summary>
   /// Provides moving average computation for the data of a data provider.
   /// </summary>
    public class MovingAverage : IDataProvider
    {
        /// <summary>
        /// One output point. Avg returns the base Value, which the constructor seeds from avg.
        /// StdDev is the spread of the source window around that average. Accum carries per-type
        /// state that a resumed pass reads back.
        /// </summary>
        [DataPointExport("MA")]
        public class MAValue : DataPoint
        {
            /// <summary>
            /// Its meaning depends on the type. SMA stores the sum of the Periods - 1 values before
            /// this index. EMA, Wilder and Adaptive store the previous average. SMMA stores its
            /// running total. LSMA stores lr.b. LWMA, TMA and HMA store 0.
            /// </summary>
            public readonly double Accum;

            [DataValueExport("AVG", IsPrimary = true, IsMarketPrice = false)]
            public double Avg { get { return Value; } }

            [DataValueExport("STDDEV", IsMarketPrice = false, FormatString = "{0:N2}")]
            public double StdDev { get; private set; }
 
            public MAValue(DateTime time, double avg, double dev, double acc, int idx) 
               : base(time, avg, idx) 
            {
               StdDev = dev;
               Accum = acc;
            }
        }
       
        /// <summary>
        /// Window length; the compute methods read back Periods - 1 points from the current one.
        /// </summary>
        private int Periods { get; set; }
        private IDataProvider mProvider = null;
        /// <summary>
        /// Field read from each source point by GetFieldValue; it stays null when the string
        /// constructor finds no field by that name.
        /// </summary>
        private DataField mField = null;
        /// <summary>
        /// Output series; only ReCompute and Reset clear it, so Update builds on what it already
        /// holds.
        /// </summary>
        private DataSeries mData = new DataSeries();
        private MovingAverageType mMAType;
        /// <summary>
        /// Used only by ComputeHMA, which keeps its two nested LWMA instances here between calls so
        /// incremental updates can reuse them.
        /// </summary>
        private object mState;
        /// <summary>
        /// Extra settings by name; only ComputeAMA reads it, and it expects int values under
        /// FastSCPeriods and SlowSCPeriods.
        /// </summary>
        private Dictionary<string, object> mExConfig = new Dictionary<string, object>();

        /// <summary>
        /// Shared by all instances; the DataDefinition property returns this same object.
        /// </summary>
        public static readonly DataDefinition DataDef = new DataDefinition("MA", typeof(MAValue));
      
        public static readonly DataField Avg = new DataField<MAValue, double>("AVG", (v) => v.Avg,
            true, "", true, true);
      
        public static readonly DataField StdDev = new DataField<MAValue, double>("STDDEV", (v) => v.StdDev,
            false, "{0:N2}", false, true);

        /// <summary>
        /// Runs once before first use, so both fields are registered on DataDef before any instance
        /// hands it out.
        /// </summary>
        static MovingAverage()
        {
            DataDef.AddDataField(Avg);
            DataDef.AddDataField(StdDev);
        }

        public DataDefinition DataDefinition {  get { return DataDef; } }
        /// <summary>
        /// Exposes the output series, not the source provider's data.
        /// </summary>
        public IDataSource Data { get { return mData; } }

        /// <summary>
        /// Creates instance of exponential moving average computation based
        /// on the primary field of the provider.
        /// </summary>
        /// <param name="provider">source data provider</param>
        /// <param name="periods">number of periods</param>
        /// <returns>instance of exponential moving average computation</returns>
        public static MovingAverage EMAOf(IDataProvider provider, int periods)
        {
            // The average is taken over whichever field the source's definition marks as primary.
            return new MovingAverage(provider, provider.DataDefinition.PrimaryField,
               MovingAverageType.EMA, periods);
        }

        /// <summary>
        /// Creates instance of simple moving average computation based
        /// on the primary field of the provider.
        /// </summary>
        /// <param name="provider">source data provider</param>
        /// <param name="periods">number of periods</param>
        /// <returns>instance of simple moving avearge computation</returns>
        public static MovingAverage SMAOf(IDataProvider provider, int periods)
        {
           return new MovingAverage(provider, provider.DataDefinition.PrimaryField, 
              MovingAverageType.SMA, periods);
        }

        /// <summary>
        /// Constructor for {@link MovingAverage}.
        /// </summary>
        /// <param name="provider">source data provider</param>
        /// <param name="field">name of the field to use in calculation (i.e. "Yield")</param>
        /// <param name="matype">defines the type of moving average computation</param>
        /// <param name="periods">numbesr of periods used for the moving average calculation</param>
      public MovingAverage(IDataProvider provider, string field, 
         MovingAverageType matype, int periods)
      {
        // Only negative periods are rejected here.
        if(periods < 0)
        {
            throw new ArgumentException(
                string.Format("MA computation minimum periods value is 1. {0} passed as parameter.",
                    periods), "periods");
        }
            mProvider = provider;
            // Looks the field up by name in the provider's definition. A miss is only logged,
            // construction still succeeds, and mField stays null.
            mField = provider.DataDefinition[field];

            if(mField == null)
            {
                Tracing.ErrorTrace(string.Format("Data provider [{0}] does not have a data field named '{1}'", provider, field));
            }

            mMAType = matype;
            Periods = periods;
      }

        /// <summary>
        /// Constructor for {@link MovingAverage}.
        /// </summary>
        /// <param name="provider">source data provider</param>
        /// <param name="field">field to use in calculation</param>
        /// <param name="matype">defines the type of moving average computation</param>
        /// <param name="periods">numbesr of periods used for the moving average calculation</param>
        public MovingAverage(IDataProvider provider, DataField field,
           MovingAverageType matype, int periods)
        {
            if (periods < 0)
            {
                throw new ArgumentException(
                    string.Format("MA computation minimum periods value is 1. {0} passed as parameter.",
                        periods), "periods");
            }
            mProvider = provider;
            // Unlike the string overload, the field is taken as given, with no lookup or logging.
            mField = field;
            mMAType = matype;
            Periods = periods;
        }
        
        /// <summary>
        /// Stores or overwrites one setting. ComputeAMA produces nothing until both FastSCPeriods
        /// and SlowSCPeriods have been set here as ints.
        /// </summary>
        private void SetExConfig(string key, Object value)
        {
            mExConfig[key] = value;
        }

        /// <summary>
        /// Trigger recomputation of moving averge based on all data of the data provider.
        /// This will erase the previous moving average computation.
        /// </summary>
        public void ReCompute()
        {
            // Clearing first means the full pass starts at index 0 on an empty series.
            mData.Clear();
            Compute(null);
        }

        /// <summary>
        /// Trigger recomputation of the moving average using the most recent data of
        /// the data provider.
        /// </summary>
        public void Update(DateTime startPt)
        {
         // With no output yet there is nothing to resume from, so the pass starts at index 0.
         if (mData.Count == 0)
         {
            Compute(null);
         }
         else
         {
            // Takes the closest output point earlier than startPt and recomputes from its
            // DataIndex onward, seeding from its Accum. If no MAValue comes back, the as-cast
            // yields null and the pass starts at index 0 over the existing output.
            var startpt = mData.GetClosestSmallerItem(startPt) as MAValue;
            Compute(startpt);
         }
        }

        /// <summary>
        /// Erases the current moving average computation.
        /// </summary>
        public void Reset()
        {
            mData.Clear();
        }

        private void Compute(MAValue startpt)
        {
        // Types without a case here are only logged and produce no output.
        switch(mMAType)
        {
            case MovingAverageType.SMA:
                ComputeSMA(startpt);
                break;
            case MovingAverageType.EMA:
                 ComputeEMA(startpt);
                break;
            case MovingAverageType.SMMA:
                ComputeSMMA(startpt);
                break;
            case MovingAverageType.LWMA:
                ComputeLWMA(startpt);
                break;
            case MovingAverageType.TMA:
                ComputeTMA(startpt);
                break;
            case MovingAverageType.WilderMA:
                ComputeWWMA(startpt);
                break;
            case MovingAverageType.LSMA:
                ComputeLSMA(startpt);
                break;
            case MovingAverageType.HMA:
                ComputeHMA(startpt);
                break;
            case MovingAverageType.Adaptive:
                ComputeAMA(startpt);
                break;
            default:
                Tracing.ErrorTrace(string.Format("MovingAverage.Compute(), MovingAverageType.{0} is not implemented.", mMAType));
                break;
        }
        }

      /// <summary>
      /// Every compute method reads its source values through this cast to double.
      /// </summary>
      private double GetFieldValue(IDataPoint pt)
      {
         return (double)(mField.GetFieldValue(pt));
      }
      
      private void ComputeSMA(MAValue startpt)
      {
         // With fewer source points than one window, nothing is written and BeginUpdate is never
         // called.
         if (mProvider.Data.Count < Periods)
            return;

         mData.BeginUpdate();
         try
         {
            int startIndex = 0;
            double accum = 0.0;

            // A resumed pass recomputes the point at startpt's own index. accum must therefore
            // hold the Periods - 1 values before it, which is exactly what Accum stores for SMA.
            if (startpt != null)
            {
               startIndex = startpt.DataIndex;
               accum = startpt.Accum;
            }

            for (int i = startIndex; i < mProvider.Data.Count; i++)
            {
               IDataPoint p = mProvider.Data[i];

               if (p == null)
               {
                  Tracing.ErrorTrace("MovingAverage.ComputeSMA(), DataSourceValue is not valid i: {0}, mProvider.Count: {1} (check that XXXValue value class in the study implements IDataSourceValue.", i, mProvider.Data.Count);
                  return;
               }

               double value = GetFieldValue(p);

               // No value is subtracted during the first Periods - 1 points, so at i = Periods - 1
               // accum holds the whole first window.
               accum += value;

               if (i < Periods - 1)
                  continue;

               // Example with Periods 3 and values 1, 2, 3, 4. At i = 2, accum is 6, sma is 2 and
               // Accum saves 3; dropping value 1 leaves 5. At i = 3, accum is 9 and sma is 3.
               double sma = accum / Periods;

               double sum = 0.0;
               // Sample standard deviation, divided by Periods - 1, of the window's raw values
               // about sma. It is skipped for a single period, where that divisor would be 0.
               if (Periods > 1)
               {
                  for (int j = 0; j < Periods; ++j)
                  {
                     sum += Math.Pow(GetFieldValue(mProvider.Data[i - j]) - sma, 2.0);
                  }
                  sum = sum / (Periods - 1);
                  sum = Math.Sqrt(sum);
               }

               // Saves accum minus the current value, which is the sum of the Periods - 1 values
               // before i, so a resumed pass can add value again.
               mData.AddDataPoint(new MAValue (p.Time, sma, sum, accum - value, i));

               // Drops the oldest value of this window, leaving the first Periods - 1 values of
               // the next window.
               IDataPoint top = mProvider.Data[i - Periods + 1];

               double topValue = GetFieldValue(top);
               accum -= topValue;
            }
         }
         catch (Exception e)
         {
            // Errors end the pass and are only logged; the finally block still calls EndUpdate.
            Tracing.ErrorTrace("MovingAverage.ComputeSMA(), Computation failed. {0}", e);
         }
         finally
         {
            // Runs on normal exit, on the null-point return and after a logged error, so the
            // BeginUpdate above is always matched.
            mData.EndUpdate();
         }
      }

        /// <summary>
        /// There is no up-front count check. With fewer than Periods points, neither branch below
        /// fires and nothing is written.
        /// </summary>
        private void ComputeEMA(MAValue startpt)
        {
         mData.BeginUpdate();
         try
         {
            // Smoothing factor 2 / (Periods + 1); Periods 9 gives 0.2.
            double smooth = 2.0 / (Periods + 1.0);
            int startIndex = 0;
            double lastAvg = 0.0;

            if (startpt != null)
            {
               startIndex = startpt.DataIndex;
               // For EMA, Accum is the previous average, which is exactly the lastAvg the formula
               // needs when point startIndex is redone.
               lastAvg = startpt.Accum;
            }

            for (int i = startIndex; i < mProvider.Data.Count; i++)
            {
               IDataPoint p = mProvider.Data[i];

               if(p == null)
               {
                  Tracing.ErrorTrace("MovingAverage.ComputeEMA(), DataSourceValue is not valid i: {0}, mProvider.Count: {1} (check that XXXValue value class in the study implements IDataSourceValue.", i, mProvider.Data.Count);
                  return;
               }
               
               // The seed averages data[0] through data[Periods - 1] directly, whatever startIndex
               // is, and saves the incoming lastAvg as its Accum.
               if (i == Periods - 1)
               {
                  // This is the first EMA value: it's a SMA because there's no previous EMA
                  double total = 0.0;
                  for (int j = 0; j < Periods; ++j)
                  {
                     double thisValue = GetFieldValue(mProvider.Data[j]);
                     total += thisValue;
                  }

                  double avg = total / Periods;

                  double sum = 0.0;
                  if (Periods > 1)
                  {
                     for (int j = 0; j < Periods; ++j)
                     {
                           sum += Math.Pow(GetFieldValue(mProvider.Data[i - j]) - avg, 2.0);
                     }
                     sum = sum / (Periods-1);
                     sum = Math.Sqrt(sum);
                  }
                  mData.AddDataPoint(new MAValue(p.Time, avg, sum, lastAvg, i));
                  lastAvg = avg;
               }
               else if (i > Periods - 1)
               {
                  // Moves the previous EMA a fraction smooth toward the new value; with smooth
                  // 0.2, lastAvg 10 and value 15 give 11.
                  double thisValue = GetFieldValue(p);

                  // This is not the first EMA value: compute accordingly
                  double avg = (thisValue - lastAvg) * smooth + lastAvg;

                  // The spread is taken about the EMA, not about the window's own mean, so it also
                  // reflects how far the EMA lags.
                  double sum = 0.0;
                  if (Periods > 1)
                  {
                     for (int j = 0; j < Periods; ++j)
                     {
                           sum += Math.Pow(GetFieldValue(mProvider.Data[i-j]) - avg, 2.0);
                     }
                     sum = sum / (Periods - 1);
                     sum = Math.Sqrt(sum);
                  }
                  // Accum gets the previous EMA before lastAvg moves on.
                  mData.AddDataPoint(new MAValue(p.Time, avg, sum, lastAvg, i));
                  lastAvg = avg;
               }
            }
         }
         catch (Exception e)
         {
            Tracing.ErrorTrace("MovingAverage.ComputeEMA(), Computation failed. {0}", e);
         }
         finally
         {
            mData.EndUpdate();
         }
        }
        private void ComputeAMA(MAValue startpt)
        {
            object fastSCPBox = null;
            object slowSCPBox = null;

            // Both settings must exist and be boxed ints. Otherwise the method logs and returns
            // before BeginUpdate, and nothing is written.
            if (!mExConfig.TryGetValue("FastSCPeriods", out fastSCPBox)
               || !mExConfig.TryGetValue("SlowSCPeriods", out slowSCPBox)
               || !(fastSCPBox is int) || !(slowSCPBox is int)
                    )
            {
                Tracing.ErrorTrace("MovingAverage.ComputeAMA(), FastSCPeriods and/or SlowSCPeriods EX configuration not found or invalid. Unable to compute AMA.");
                return;
            }

            int fastSCPeriods = (int)fastSCPBox;
            int slowSCPeriods = (int)slowSCPBox;
            
            mData.BeginUpdate();
            try
            {
                // Fast and slow constants follow the same 2 / (n + 1) rule as EMA; 2 and 30
                // periods give about 0.667 and 0.0645.
                double fastSC = 2.0 / (fastSCPeriods + 1.0);
                double slowSC = 2.0 / (slowSCPeriods + 1.0);
                double maSC = 2.0 / (Periods + 1.0);
                int startIndex = 0;
                double lastAccum = 0.0;

                if (startpt != null)
                {
                    startIndex = startpt.DataIndex;
                    // For AMA, Accum is the previous adaptive value, so a resumed pass restarts
                    // the recursion from it.
                    lastAccum = startpt.Accum;
                }

                for (int i = startIndex; i < mProvider.Data.Count; i++)
                {
                    IDataPoint p = mProvider.Data[i];

                    if (p == null)
                    {
                        Tracing.ErrorTrace("MovingAverage.ComputeAMA(), DataSourceValue is not valid i: {0}, mProvider.Count: {1} (check that XXXValue value class in the study implements IDataSourceValue.", i, mProvider.Data.Count);
                        return;
                    }

                    double value = GetFieldValue(p);

                    if (i == Periods - 1)
                    {
                        // This is the first AMA value: it's a SMA because we do not have the previous value available
                        double periodSum = 0.0;
                        for (int j = 0; j < Periods; ++j)
                        {
                            double periodValue = GetFieldValue(mProvider.Data[j]);
                            periodSum += periodValue;
                        }

                        double avg = periodSum / Periods;

                        double sum = 0.0;
                        if (Periods > 1)
                        {
                            for (int j = 0; j < Periods; ++j)
                            {
                                sum += Math.Pow(GetFieldValue(mProvider.Data[i - j]) - avg, 2.0);
                            }
                            sum = sum / (Periods - 1);
                            sum = Math.Sqrt(sum);
                        }
                        mData.AddDataPoint(new MAValue(p.Time, avg, sum, lastAccum, i));
                        lastAccum = avg; 
                    }
                    else if (i > Periods - 1)
                    {
                        // This is not the first AMA value: compute accordingly

                        IDataPoint topPoint = mProvider.Data[i - Periods];
                    
                        double currentValue = GetFieldValue(p);
                        double topPointValue = GetFieldValue(topPoint);
                        // change is the net move across Periods steps, from index i - Periods to
                        // i.
                        double change = Math.Abs(currentValue - topPointValue);
                        double vol = 0.0;

                        // vol adds the absolute step-to-step moves over that same span, Periods
                        // differences in all. change can never exceed vol, so er stays between 0
                        // and 1. The deepest read is index i - Periods, which exists because i >=
                        // Periods in this branch.
                        for (int j = i; j > i-Periods; j--)
                        {
                            IDataPoint p1 = mProvider.Data[j];
                            double v1 = GetFieldValue(p1);
                            IDataPoint p2 = mProvider.Data[j-1];
                            double v2 = GetFieldValue(p2);                              
                            vol += Math.Abs(v1-v2);
                        }

                        // A flat window has vol 0; er is set to 0 instead of dividing by zero,
                        // which selects the slow constant. Example with values 1, 2, 3, 4 and
                        // Periods 3, at i = 3: change is 3, vol is 3 and er is 1, so sc equals the
                        // fast constant.
                        double er = vol != 0.0 ? change / vol : 0.0;
                        double sc = er * (fastSC - slowSC) + slowSC;
                        // Squaring shrinks the constant: fast 0.667 becomes about 0.444, and slow
                        // 0.0645 about 0.0042.
                        double c = sc * sc;
                        // As in EMA, the previous value moves a fraction c of the way toward the
                        // current value.
                        double x = lastAccum + c * (value - lastAccum);

                        double sum = 0.0;
                        if (Periods > 1)
                        {
                            for (int j = 0; j < Periods; ++j)
                            {
                                sum += Math.Pow(GetFieldValue(mProvider.Data[i - j]) - x, 2.0);
                            }
                            sum = sum / (Periods - 1);
                            sum = Math.Sqrt(sum);
                        }
                        // Accum keeps the previous adaptive value before lastAccum advances.
                        mData.AddDataPoint(new MAValue(p.Time, x, sum, lastAccum, i));
                        lastAccum = x;
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("MovingAverage.ComputeAMA(), Computation failed. {0}", e);
            }
            finally
            {
                mData.EndUpdate();
            }
        }
        private void ComputeSMMA(MAValue startpt)
        {
         // With fewer source points than one window, nothing is written and BeginUpdate is never
         // called.
         if (mProvider.Data.Count < Periods)
            return;

         mData.BeginUpdate();
         try
         {
            int startIndex = 0;
            double last = 0.0;
            double accum = 0.0;

            // Resumes only past the seed index. Output starts at provider index Periods - 1 with
            // one point per index, so mData position startIndex - Periods is the point just before
            // startpt, and its Avg and Accum restore last and accum. Any other case recomputes
            // from index 0.
            if (startpt != null && startpt.DataIndex >= Periods)
            {
               startIndex = startpt.DataIndex;
               MAValue lastpt = mData[startIndex - Periods] as MAValue;
               last = lastpt.Avg;
               accum = lastpt.Accum;
            }

            for (int i = startIndex; i < mProvider.Data.Count; i++)
            {
               IDataPoint p = mProvider.Data[i];

               if (p == null)
               {
                  Tracing.ErrorTrace("MovingAverage.ComputeSMMA(), DataSourceValue is not valid i: {0}, mProvider.Count: {1} (check that XXXValue value class in the study implements IDataSourceValue.", i, mProvider.Data.Count);
                  return;
               }

               double value = GetFieldValue(p);

               if (i < Periods - 1)
               {
                  // Warm-up points only add to the total; no point is written for them.
                  accum += value;
                  continue;
               }
               else if (i == Periods - 1)
               {
                  accum += value;
                  double smma = accum / Periods;

                  double sum = 0.0;
                  if (Periods > 1)
                  {
                     for (int j = 0; j < Periods; ++j)
                     {
                           sum += Math.Pow(GetFieldValue(mProvider.Data[i - j]) - smma, 2.0);
                     }
                     sum = sum / (Periods - 1);
                     sum = Math.Sqrt(sum);
                  }
                  // Here Accum stores the running total itself, not the previous average.
                  mData.AddDataPoint(new MAValue(p.Time, smma, sum, accum, i));
                  last = smma;
               }
               else if (i > Periods - 1)
               {
                  // Swaps one average's worth of the total for the new value. With Periods 3,
                  // total 6 (average 2) and value 6 give a total of 10 and an average of about
                  // 3.33.
                  accum = accum - last + value;
                  double smma = accum / Periods;

                  double sum = 0.0;
                  if (Periods > 1)
                  {
                     for (int j = 0; j < Periods; ++j)
                     {
                           sum += Math.Pow(GetFieldValue(mProvider.Data[i - j]) - smma, 2.0);
                     }
                     sum = sum / (Periods - 1);
                     sum = Math.Sqrt(sum);
                  }
                  mData.AddDataPoint(new MAValue(p.Time, smma, sum, accum, i));
                  last = smma;
               }
            }
         }
         catch (Exception e)
         {
            Tracing.ErrorTrace("MovingAverage.ComputeSMMA(), Computation failed. {0}", e);
         }
         finally
         {
            mData.EndUpdate();
         }
        }

      private void ComputeLWMA(MAValue startpt)
      {
         if (mProvider.Data.Count < Periods)
            return;

         mData.BeginUpdate();
         try
         {
            // Sum of the weights 1 through Periods; Periods 3 gives 6.
            double divider = (double)(Periods * (Periods + 1)) / 2;
            int startIndex = 0;

            if (startpt != null)
            {
               // There is no running state: each point is rebuilt from its own window, so only the
               // index is needed to resume.
               startIndex = startpt.DataIndex;
            }

            for (int i = startIndex; i < mProvider.Data.Count; i++)
            {
               if (i < Periods - 1)
                  continue;

               double total = 0.0;

               IDataPoint p = mProvider.Data[i];
               if (p == null)
               {
                  Tracing.ErrorTrace("MovingAverage.ComputeLWMA(), DataSourceValue is not valid i: {0}, mProvider.Count: {1} (check that XXXValue value class in the study implements IDataSourceValue.", i, mProvider.Data.Count);
                  return;
               }
               for (int j = 0; j < Periods; ++j)
               {
                  double thisValue = GetFieldValue(mProvider.Data[i - j]);
                  // The newest value gets weight Periods and the oldest weight 1. Values 1, 2, 3
                  // with Periods 3 give (3*3 + 2*2 + 1*1) / 6, about 2.33.
                  total += thisValue * (Periods - j);
               }

               double wma = total / divider;

               double sum = 0.0;
               if (Periods > 1)
               {
                  for (int j = 0; j < Periods; ++j)
                  {
                     sum += Math.Pow(GetFieldValue(mProvider.Data[i - j]) - wma, 2.0);
                  }
                  sum = sum / (Periods - 1);
                  sum = Math.Sqrt(sum);
               }

               // Accum is 0 because resuming never reads it for this type.
               mData.AddDataPoint(new MAValue(p.Time, wma, sum, 0.0, i));
            }
         }
         catch (Exception e)
         {
            Tracing.ErrorTrace("MovingAverage.ComputeLWMA(), Computation failed. {0}", e);
         }
         finally
         {
            mData.EndUpdate();
         }
        }
        private void ComputeTMA(MAValue startpt)
        {
         if (mProvider.Data.Count < Periods)
            return;

         mData.BeginUpdate();
         try
         {
            // Triangle weights by distance back from the newest point. Periods 4 gives 1, 2, 2, 1
            // (total 6), and Periods 5 gives 1, 2, 3, 2, 1 (total 9).
            double[] weights = new double[Periods];
            double weightTotal = 0.0;

            for (int i = 0; i < Periods; ++i)
            {
               if (i < Periods / 2)	// 5/2 = 2 (integer arithmetic) so loop will be 0,1
               {
                  weights[i] = i + 1;	// 0 + 1 = 1, 1 + 1 = 2 (array is 0, 1, 2)
                  weightTotal += weights[i];
               }
               else
               {
                  weights[i] = Periods - i;	// 5-3 = 2, 5-4 = 1 (array is 3, 4)
                  weightTotal += weights[i];
               }
            }

            int startIndex = 0;

            if (startpt != null)
            {
               // Each point depends only on its own window, so the index alone is enough to
               // resume.
               startIndex = startpt.DataIndex;
            }

            for (int i = startIndex; i < mProvider.Data.Count; i++)
            {
               if (i < Periods - 1)
                  continue;

               double total = 0.0;
               IDataPoint p = mProvider.Data[i];
               for (int j = 0; j < Periods; ++j)
               {
                  double thisValue = GetFieldValue(mProvider.Data[i - j]);
                  // weights[j] applies to the value j steps back; the weights are symmetric, so
                  // reading the window newest-first gives the same result.
                  total += thisValue * weights[j];
               }

               double tma = total / weightTotal;

               double sum = 0.0;
               if (Periods > 1)
               {
                  for (int j = 0; j < Periods; ++j)
                  {
                     sum += Math.Pow(GetFieldValue(mProvider.Data[i - j]) - tma, 2.0);
                  }
                  sum = sum / (Periods - 1);
                  sum = Math.Sqrt(sum);
               }

               // Accum is 0 because resuming never reads it for this type.
               mData.AddDataPoint(new MAValue(p.Time, tma, sum, 0.0, i));
            }
         }
         catch (Exception e)
         {
            Tracing.ErrorTrace("BarMovingAverage.ComputeTMA(), Computation failed. {0}", e);
         }
         finally
         {
            mData.EndUpdate();
         }
        }

        /// <summary>
        /// There is no count check: with fewer than Periods points nothing is written. The seed is
        /// an SMA, and later points are a recursive average whose previous value rides in Accum.
        /// </summary>
        private void ComputeWWMA(MAValue startpt)
        {
         mData.BeginUpdate();
         try
         {
            int startIndex = 0;
            double last = 0.0;

            if (startpt != null)
            {
               startIndex = startpt.DataIndex;
               last = startpt.Accum;
            }

            for (int i = startIndex; i < mProvider.Data.Count; i++)
            {
               IDataPoint p = mProvider.Data[i];

               if (i == Periods - 1)
               {
                  double total = 0.0;

                  for (int j = 0; j < Periods; ++j)
                  {
                     double value = GetFieldValue(mProvider.Data[j]);

                     total += value;
                  }

                  double wwma = total / Periods;

                  double sum = 0.0;
                  if (Periods > 1)
                  {
                     for (int j = 0; j < Periods; ++j)
                     {
                           sum += Math.Pow(GetFieldValue(mProvider.Data[i - j]) - wwma, 2.0);
                     }
                     sum = sum / (Periods - 1);
                     sum = Math.Sqrt(sum);
                  }

                  mData.AddDataPoint(new MAValue(p.Time, wwma, sum, last, i));
                  last = wwma;
               }

               else if (i > Periods - 1)
               {
                  // Gives the new value weight 1 and the last average weight Periods - 1. With
                  // Periods 3, last 2 and value 5 give (5 + 4) / 3 = 3.
                  double wwma = (GetFieldValue(p) + last * (Periods - 1)) / Periods;

                  double sum = 0.0;
                  if (Periods > 1)
                  {
                     for (int j = 0; j < Periods; ++j)
                     {
                           sum += Math.Pow(GetFieldValue(mProvider.Data[i - j]) - wwma, 2.0);
                     }
                     sum = sum / (Periods - 1);
                     sum = Math.Sqrt(sum);
                  }

                  // Accum keeps the previous average before last advances.
                  mData.AddDataPoint(new MAValue(p.Time, wwma, sum, last, i));
                  last = wwma;
               }
            }
         }
         catch (Exception e)
         {
            Tracing.ErrorTrace("ComputeWWMA.Compute(), Computation failed. {0}", e);
         }
         finally
         {
            mData.EndUpdate();
         }

        }

        private void ComputeLSMA(MAValue startpt)
        {
         if (mProvider.Data.Count < Periods)
            return;

         mData.BeginUpdate();
         try
         {
            int startIndex = 0;

            if (startpt != null)
            {
               startIndex = startpt.DataIndex;
            }

            for (int i = startIndex; i < mProvider.Data.Count; i++)
            {
               if (i < Periods - 1)
                  continue;

               IDataPoint p = mProvider.Data[i];
               // A fresh regression for each point over its window, with x = 0 for the current
               // value and x = j for the value j steps back.
               LinearRegression lr = new LinearRegression();

               for (int j = 0; j < Periods; ++j)
                  lr.AddPoint(j, GetFieldValue(mProvider.Data[i - j]));

               lr.Compute();

               if (lr.Computed)
               {
                  // Stores lr.a as the average, lr.StdDevY as the spread and lr.b in Accum; a
                  // resumed pass here uses only the index.
                  mData.AddDataPoint(new MAValue(p.Time, lr.a, lr.StdDevY, lr.b, i));
               }
               else
               {
                  // A failed regression ends the pass at this index; later points are not
                  // computed.
                  Tracing.ErrorTrace("MovingAverage.ComputeLSMA(), Regression failed.");
                  return;
               }
            }
         }
         catch (Exception e)
         {
            Tracing.ErrorTrace("MovingAverage.ComputeLSMA(), Computation failed. {0}", e);
         }
         finally
         {
            mData.EndUpdate();
         }
        }

        private void ComputeHMA(MAValue startpt)
        {
         if (mProvider.Data.Count < Periods)
            return;

         mData.BeginUpdate();
         try
         {
            MovingAverage longMA, shortMA;

            // The nested averages are rebuilt on a full pass or when mState does not hold them,
            // and are kept across incremental updates.
            if (startpt == null || mState == null || !(mState is MovingAverage[]))
            {
               MovingAverage ma1 = new MovingAverage(mProvider, mField, MovingAverageType.LWMA, Periods);
               // Half the period, truncated, so Periods 9 gives 4 and Periods 11 gives 5.
               MovingAverage ma2 = new MovingAverage(mProvider, mField, MovingAverageType.LWMA, Periods / 2);

               mState = new MovingAverage[] { ma1, ma2 };
            }
            longMA = ((MovingAverage[])mState)[0];
            shortMA = ((MovingAverage[])mState)[1];
            // On a full pass the nested pair is new and empty, so each Update computes it
            // completely. Otherwise the pair resumes near startpt's time before being read.
            DateTime updateTime = startpt != null ? startpt.Time : DateTime.MinValue;
            longMA.Update(updateTime);
            shortMA.Update(updateTime);
            // Nested outputs begin at provider index Periods - 1 and Periods / 2 - 1. Subtracting
            // these offsets turns a provider index into a position in each nested series.
            int offsetLong = Periods - 1;
            int offsetShort = Periods / 2 - 1;
            // Final smoothing length, rounded; Periods 9 gives 3, and weightSum is 3 * 4 / 2 = 6.
            int Sqrt = (int)Math.Round(Math.Sqrt(Periods), 0);
            double weightSum = (double)Sqrt * (Sqrt + 1) / 2;


            int startIndex = 0;

            if (startpt != null)
            {
               startIndex = startpt.DataIndex;
            }

            for (int i = startIndex; i < mProvider.Data.Count; i++)
            {
               // Needs Sqrt points of the long average. For Periods 9 the first output is at i = 8
               // + 3 - 1 = 10, where the reads cover long positions 2 down to 0.
               if (i < offsetLong + Sqrt - 1)
                  continue;

               double total = 0.0;

               for (int j = 0; j < Sqrt; ++j)
               {
                  double valLong = ((MAValue)longMA.Data[i - j - offsetLong]).Value;
                  double valShort = ((MAValue)shortMA.Data[i - j - offsetShort]).Value;
                  // 2 * short - long is formed for each of the last Sqrt points, then combined as
                  // an LWMA of length Sqrt with the newest weighted Sqrt.
                  double thisValue = 2 * valShort - valLong;
                  total += thisValue * (Sqrt - j);
               }

               double hma = total / weightSum;

               double sum = 0.0;
               if (Periods > 1)
               {
                  for (int j = 0; j < Periods; ++j)
                  {
                     sum += Math.Pow(GetFieldValue(mProvider.Data[i - j]) - hma, 2.0);
                  }
                  sum = sum / (Periods - 1);
                  sum = Math.Sqrt(sum);
               }

               // The time comes from the source point at i; Accum is 0 because resuming needs only
               // the index.
               mData.AddDataPoint(new MAValue(mProvider.Data[i].Time, hma, sum, 0.0, i)); 
            }
         }
         catch (Exception e)
         {
            Tracing.ErrorTrace("MovingAverage.ComputeLWMA(), Computation failed. {0}", e);
         }
         finally
         {
            mData.EndUpdate();
         }
        }

        /// <summary>
        /// Enumerates the output points, not the source data.
        /// </summary>
        public IEnumerator GetEnumerator()
        {
            return mData.GetEnumerator();
        }
    }
}
