/*
 * Computes a moving average of a numeric expression, choosing among simple, exponential, smoothed,
 * linearly weighted, Wilder, least-squares and Hull methods by an MAType argument. Each method
 * fills the mMAPrevVals cache from the watermark mMALastIdx up to the requested index, then
 * answers from the cache, so later requests for earlier bars are list lookups. The recursive
 * methods (rolling SMA, EMA, SMMA, Wilder) build each entry from the one before it, so bars are
 * filled in ascending order. The Hull method nests two more MOV instances in LWMA mode and
 * combines their cached outputs.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace DALLEDEX.T4Chart.Scripting.expressions
{
    [ScriptingFunction]
    internal sealed class MOV : NumValueRef
    {
        /// <summary>
        /// Supplies BarData, whose Count bounds the watermark, and the interpreter used for error
        /// reporting.
        /// </summary>
        ScriptContext mScriptContext = null;
        NumValueRef mVal;
        ValueRef mMAType;
        NumValueRef mPeriods = null;
        //data
        int mMALastIdx = 0;
        /// <summary>
        /// Holds computed averages indexed by bar. Each method pads it with nulls up to the
        /// requested index before writing. All averaging methods write into this one list.
        /// </summary>
        List<double?> mMAPrevVals = new List<double?>();
        List<double?> mMAPrevAccums = new List<double?>();
        //experimental impl needed for computing HMA
        object mExState = null;
        /// <summary>
        /// When the type argument is not an MAType, the error is registered against its token
        /// range. All three inputs then become empty values, so evaluation gives null instead of
        /// failing on a cast.
        /// </summary>
        public MOV(ScriptContext context, NumValueRef fldref, NumValueRef perref, ValueRef matype)
        {
            mScriptContext = context;
            if (matype.Type == typeof(MAType))
            {
                mVal = fldref;
                mPeriods = perref;
                mMAType = matype;
            }
            else
            {
                mScriptContext.ScriptInterpreter.RegisterError(matype.TokenIndexRange, "Invalid argument value. Expected MAType value.");
                mVal = NumValue.Empty;
                mPeriods = NumValue.Empty;
                mMAType = Value.Empty;
            }
        }
        public override ValueRef[] Children
        {
            get
            {
                return new ValueRef[] { mVal, mPeriods, mMAType };
            }
        }
        public override double? GetNumValue(int index)
        {
            // The type is read per index, and anything other than an MAType yields null.
            object matobj = mMAType.GetValue(index);
            MAType mattype = MAType.SMA;
            if (matobj != null && matobj is MAType)
            {
                mattype = (MAType)matobj;
            }
            else
            {
                return null;
            }

            switch (mattype)
            {
                case MAType.SMA:
                    return GetSMA(index);
                case MAType.EMA:
                    return GetEMA(index);
                case MAType.SMMA:
                    return GetSMMA(index);
                case MAType.LWMA:
                    return GetLWMA(index);
                case MAType.WilderMA:
                    return GetWWMA(index);
                case MAType.LSMA:
                    return GetLSMA(index);
                case MAType.HMA:
                    return GetHMA(index);
                default:
                    return null;
            }
        }
        /// <summary>
        /// Periods is read at the given index. SMA and SMMA call this for every bar in their loop;
        /// the other methods call it once, at the requested index.
        /// </summary>
        private int? GetPeriods(int index)
        {
            return mPeriods.GetIntValue(index);
        }
        private double? GetSMA(int index)
        {
            if (mVal == null)
            {
                return null;
            }

            // Fills through the larger of index and BarData.Count, so one request computes the
            // whole series. For example, asking for bar 5 with 100 bars fills entries 0 to 100.
            int concreteend = Math.Max(index, mScriptContext.BarData.Count);
            while (mMAPrevVals.Count - 1 < concreteend)
            {
                mMAPrevVals.Add(null);
            }

            // Requests below the watermark skip computation and read straight from the cache.
            if (index >= mMALastIdx)
            {
                try
                {
                    // Starting at the watermark itself recomputes the last filled bar, so a change
                    // in its input is picked up.
                    int startcomputeidx = Math.Min(mMALastIdx, concreteend);
                    for (int i = startcomputeidx; i <= concreteend; ++i)
                    {
                        int? periods = GetPeriods(i);
                        double? val = mVal.GetNumValue(i);
                        if (!periods.HasValue || !val.HasValue)
                        {
                            mMAPrevVals[i] = null;
                            mMALastIdx = i;
                        }
                        else
                        {
                            // A null previous entry (bar 0, or after a gap) sends the bar to the
                            // seeding branch instead of the rolling update.
                            double? prev = (i > 0) ? mMAPrevVals[i - 1] : null;
                            if (prev.HasValue)
                            {
                                // The rolling update multiplies the previous average back to a
                                // sum, adds the new value and drops the one leaving the window.
                                // Example: n=3, prev 4 (from 2,4,6), new 8, leaving 2 gives
                                // (12+8-2)/3 = 6.
                                double? val2 = mVal.GetNumValue(i - periods.Value);
                                double sum = prev.Value * periods.Value + val.Value - val2.Value;
                                mMAPrevVals[i] = sum / periods.Value;
                                mMALastIdx = i;
                            }
                            else
                            {
                                // The seed sums the full window i-n+1..i. A missing value makes
                                // psum null, so the entry is null and the next bar tries seeding
                                // again.
                                double? psum = 0;
                                for (int j = 0; j < periods.Value; j++)
                                {

                                    double? valj = mVal.GetNumValue(i - j);
                                    if (valj.HasValue)
                                    {
                                        psum = psum.Value + valj.Value;
                                    }
                                    else
                                    {
                                        psum = null;
                                        break;
                                    }
                                }
                                mMAPrevVals[i] = psum / periods.Value;
                                mMALastIdx = i;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // An exception ends the loop. Entries written so far stay cached, and the
                    // watermark stays at the last bar reached.
                    Tracing.ErrorTrace("MOV.GetSMA(), Computation failed. {0}", ex);
                }
            }
            // Clamps the watermark into 0..BarData.Count-1, so the next call restarts no later
            // than the last real bar.
            mMALastIdx = Math.Max(0, Math.Min(mScriptContext.BarData.Count - 1, mMALastIdx));
            // An out-of-range index returns null instead of throwing.
            if (index >= mMAPrevVals.Count || index < 0)
            {
                return null;
            }
            return mMAPrevVals[index];
        }
        private double? GetEMA(int index)
        {
            //make room
            while (mMAPrevVals.Count - 1 < index)
            {
                mMAPrevVals.Add(null);
            }

            int? periods = GetPeriods(index);
            if (!periods.HasValue)
            {
                return null;
            }

            // The smoothing factor is 2/(n+1); for example, n=9 gives 0.2.
            double offset = 2.0 / (periods.Value + 1);

            if (index >= mMALastIdx)
            {
                try
                {
                    int startcomputeidx = Math.Min(mMALastIdx, index);
                    for (int i = startcomputeidx; i <= index; ++i)
                    {
                        double? val = mVal.GetNumValue(i);
                        // The previous value comes from the cache. For bar 0, or after a null
                        // entry, the bar is seeded instead.
                        double? prev = (i > 0) ? mMAPrevVals[i - 1] : null;
                        if (!val.HasValue)
                        {
                            mMAPrevVals[i] = null;
                            mMALastIdx = i;
                        }
                        else if (prev.HasValue)
                        {
                            // Example: prev 10, val 15 and factor 0.2 give 11.
                            double ema = (val.Value - prev.Value) * offset + prev.Value;
                            mMAPrevVals[i] = ema;
                            mMALastIdx = i;
                        }
                        else
                        {
                            //first sum is sma
                            //sum prev values
                            double psum = 0;
                            // The entry is rewritten on each step with the running sum divided by
                            // n, so after a full window it holds the n-value simple average. A
                            // missing value sets null and stops the loop.
                            for (int j = 0; j < periods.Value; j++)
                            {
                                double? valj = mVal.GetNumValue(i - j);
                                if (valj.HasValue)
                                {
                                    psum += valj.Value;
                                }
                                else
                                {
                                    mMAPrevVals[i] = null;
                                    mMALastIdx = i;
                                    break;
                                }
                                double ema = psum / periods.Value;
                                mMAPrevVals[i] = ema;
                                mMALastIdx = i;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("MovingAverage.ComputeEMA(), Computation failed. {0}", ex);
                }
            }
            mMALastIdx = Math.Max(0, Math.Min(mScriptContext.BarData.Count - 1, mMALastIdx));
            if (index >= mMAPrevVals.Count || index < 0)
            {
                return null;
            }
            return mMAPrevVals[index];
        }
        private double? GetSMMA(int index)
        {
            if (mVal == null)
            {
                return null;
            }

            //make room
            while (mMAPrevVals.Count - 1 < index)
            {
                mMAPrevVals.Add(null);
            }

            if (index >= mMALastIdx)
            {
                try
                {
                    // Only bars from the watermark up to the requested index are computed here;
                    // later bars are left for later calls.
                    int startcomputeidx = Math.Min(mMALastIdx, index);
                    for (int i = startcomputeidx; i <= index; ++i)
                    {
                        int? periods = GetPeriods(i);
                        double? val = mVal.GetNumValue(i);
                        if (!periods.HasValue || !val.HasValue)
                        {
                            mMAPrevVals[i] = null;
                            mMALastIdx = i;
                        }
                        else
                        {
                            double? prev = (i > 0) ? mMAPrevVals[i - 1] : null;
                            if (prev.HasValue)
                            {
                                double? val2 = mVal.GetNumValue(i - periods.Value);
                                // This equals prev + (val - prev)/n. Example: n=4, prev 10, val 14
                                // gives (40+14-10)/4 = 11.
                                double sum = prev.Value * periods.Value + val.Value - prev.Value;
                                mMAPrevVals[i] = sum / periods.Value;
                                mMALastIdx = i;
                            }
                            else
                            {
                                double? psum = 0;
                                int count = 0;
                                for (int j = 0; j < periods.Value; j++)
                                {

                                    double? valj = mVal.GetNumValue(i - j);
                                    if (valj.HasValue)
                                    {
                                        psum = psum.Value + valj.Value;
                                        ++count;
                                    }
                                    else
                                    {
                                        psum = null;
                                        break;
                                    }
                                }
                                // The seed is stored only for a complete window. Otherwise the
                                // entry keeps what it held and the watermark is not moved for this
                                // bar.
                                if (count == periods.Value)
                                {
                                    mMAPrevVals[i] = psum / periods.Value;
                                    mMALastIdx = i;
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("MOV.GetSMMA(), Computation failed. {0}", ex);
                }
            }
            mMALastIdx = Math.Max(0, Math.Min(mScriptContext.BarData.Count - 1, mMALastIdx));
            if (index >= mMAPrevVals.Count || index < 0)
            {
                return null;
            }
            return mMAPrevVals[index];
        }
        private double? GetLWMA(int index)
        {
            //make room
            while (mMAPrevVals.Count - 1 < index)
            {
                mMAPrevVals.Add(null);   
            }

            int? periods = GetPeriods(index);
            if (!periods.HasValue)
            {
                return null;
            }

            // Weights run from n on the newest bar down to 1 on the oldest, so the divisor is
            // 1+2+...+n. Because n(n+1) is always even, the integer division by 2 is exact.
            double offset = periods.Value * (periods.Value + 1) / 2;

            if (index >= mMALastIdx)
            {
                try
                {
                    int startcomputeidx = Math.Min(mMALastIdx, index);
                    for (int i = startcomputeidx; i <= index; ++i)
                    {

                        // Each bar is computed from its own window, not from the previous entry.
                        if (! mVal.GetNumValue(i).HasValue)
                        {
                            mMAPrevVals[i] = null;
                            mMALastIdx = i;
                        }
                        else
                        {
                            double wsum = 0;
                            int count = 0;
                            for (int j = 0; j < periods.Value; j++ )
                            {
                                
                                double? v = mVal.GetNumValue(i-j);
                                if (v.HasValue)
                                {
                                    // Example: n=3 with newest-first values 6,4,2 gives 18+8+2 =
                                    // 28, which divided by 6 is about 4.67.
                                    wsum = wsum + v.Value * (periods.Value - j);
                                    ++count;
                                }
                                else
                                {
                                    mMAPrevVals[i] = null;
                                    mMALastIdx = i;
                                    break;
                                }
                            }
                            // The result is stored only when every value in the window was
                            // present.
                            if (count == periods.Value)
                            {
                                double lwma = wsum / offset;
                                mMAPrevVals[i] = lwma;
                                mMALastIdx = i;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("MOV.GetLWMA(), Computation failed: {0}", ex);
                }
            }
            mMALastIdx = Math.Max(0, Math.Min(mScriptContext.BarData.Count - 1, mMALastIdx));
            if (index >= mMAPrevVals.Count || index < 0)
            {
                return null;
            }
            return mMAPrevVals[index];
        }
        //wilders ma, see http://tlc.thinkorswim.com/center/reference/Tech-Indicators/studies-library/V-Z/WildersMovingAverage
        private double? GetWWMA(int index)
        {
            //make room
            while (mMAPrevVals.Count - 1 < index)
            {
                mMAPrevVals.Add(null);
            }
            int? periods = GetPeriods(index);
            if (!periods.HasValue)
            {
                return null;
            }

            if (index >= mMALastIdx)
            {
                try
                {
                    int startcomputeidx = Math.Min(mMALastIdx, index);
                    for (int i = startcomputeidx; i <= index; ++i)
                    {
                        double? val = mVal.GetNumValue(i);
                        double? prev = (i > 0) ? mMAPrevVals[i - 1] : null;
                         if (!val.HasValue)
                        {
                            mMAPrevVals[i] = null;
                            mMALastIdx = i;
                        }
                        else if (prev.HasValue)
                        {
                            // Example: n=5, prev 10, val 15 gives (15+40)/5 = 11, so the new value
                            // carries weight 1/n.
                            double w = (val.Value + prev.Value * (periods.Value - 1)) / periods.Value;
                            mMAPrevVals[i] = w;
                            mMALastIdx = i;
                        }
                        else
                        {
                            //first sum is sma
                            //sum prev values
                            double wsum = 0;
                            // Seeding works as in EMA: the running sum over n is written at each
                            // step, and the final entry is the window's simple average.
                            for (int j = 0; j < periods.Value; j++ )
                            {
                                double? valj = mVal.GetNumValue(i - j);
                                if (valj.HasValue)
                                {
                                    wsum += valj.Value;
                                }
                                else
                                {
                                    mMAPrevVals[i] = null;
                                    mMALastIdx = i;
                                    break;
                                }
                                double w = wsum / periods.Value;
                                mMAPrevVals[i] = w;
                                mMALastIdx = i;
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("MOV.GetWWMA(), Computation failed: {0}", ex);
                }
            }
            mMALastIdx = Math.Max(0, Math.Min(mScriptContext.BarData.Count - 1, mMALastIdx));
            if (index >= mMAPrevVals.Count || index < 0)
            {
                return null;
            }
            return mMAPrevVals[index];
        }
        private double? GetLSMA(int index)
        {
            //make room
            while (mMAPrevVals.Count - 1 < index)
            {
                mMAPrevVals.Add(null);
            }

            int? periods = GetPeriods(index);
            if (!periods.HasValue)
            {
                return null;
            }

            if (index >= mMALastIdx)
            {
                try
                {
                    int startcomputeidx = Math.Min(mMALastIdx, index);
                    for (int i = startcomputeidx; i <= index; ++i)
                    {
                        if (!mVal.GetNumValue(i).HasValue)
                        {
                            mMAPrevVals[i] = null;
                            mMALastIdx = i;
                        }
                        else 
                        {
                            // A new regression is built for each bar with x = j, so the current
                            // bar is x 0 and older bars have larger x.
                            Util.LinearRegression lr = new Util.LinearRegression();
                            int count = 0;
                            for (int j = 0; j < periods.Value; j++)
                            {
                                double? valj = mVal.GetNumValue(i - j);
                                if (valj.HasValue)
                                {
                            lr.AddPoint(j, valj.Value);
                            ++count;
                                }
                                else
                                {
                                    mMAPrevVals[i] = null;
                                    mMALastIdx = i;
                                    break;
                                }
                            }
                            // Compute runs only on a complete window. The entry gets lr.a when
                            // lr.Computed is true and null otherwise.
                            if (count == periods.Value)
                            {
                                lr.Compute();
                            }
                            if (lr.Computed)
                            {
                            mMAPrevVals[i] = lr.a;
                            mMALastIdx = i;
                            }
                            else
                            {
                            mMAPrevVals[i] = null;
                            mMALastIdx = i;
                        }
                    }
                    }
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("MOV.GetLSMA(), Computation failed: {0}", ex);
                }
            }
            mMALastIdx = Math.Max(0, Math.Min(mScriptContext.BarData.Count - 1, mMALastIdx));
            if (index >= mMAPrevVals.Count || index < 0)
            {
                return null;
            }
            return mMAPrevVals[index];
        }

        //HMA = WMA(2*WMA(a1,n/2) - WMA(a1,n) ,sqrt(n));
        private double? GetHMA(int index)
        {
            //make room
            while (mMAPrevVals.Count - 1 < index)
            {
                mMAPrevVals.Add(null);
            }
            int? periods = GetPeriods(index);
            if (!periods.HasValue)
            {
                return null;
            }

            //experimental impl for MOV(), cache 2 MOVs for time difference computation
            MOV mv1 = null;
            MOV mv2 = null;
            // The two helper averages are created on first use and kept in mExState, each with its
            // own cache. The half-period helper uses n/2 with integer division (9 gives 4), taken
            // from the periods read on that first call.
            if (mExState == null || !(mExState is MOV[]))
            {
                mv1 = new MOV(mScriptContext, mVal, mPeriods, new Value(MAType.LWMA));//lwma1(a1, n),
                mv2 = new MOV(mScriptContext, mVal, new NumValue(periods.Value / 2), new Value(MAType.LWMA)); //lwma2(a1, n/2)
                mExState = new MOV[] { mv1, mv2 };
            }
            else
            {
                mv1 = ((MOV[])mExState)[0];
                mv2 = ((MOV[])mExState)[1];
            }
            
            
            // These calls fill both helpers' caches up to index before the loop reads earlier bars
            // from them.
            mv1.GetNumValue(index);
            mv2.GetNumValue(index);

            if (index >= mMALastIdx)
            {
                try
                {
                    int startcomputeidx = Math.Min(mMALastIdx, index);
                    int mv1init = 0;
                    int mv2init = 0;

                    // The final smoothing window is round(sqrt(n)), weighted linearly. For
                    // example, n=9 gives a window of 3 and a divisor of 3*4/2 = 6.
                    int mapperiod = (int)Math.Round(Math.Sqrt(periods.Value), 0);
                    double wdivider = mapperiod * (mapperiod + 1) / 2;
                    for (int i = startcomputeidx; i <= index; ++i)
                    {

                        if (!mVal.GetNumValue(i).HasValue)
                        {
                            mMAPrevVals[i] = null;
                            mMALastIdx = i;
                        }
                        else
                        {
                            // mv1init and mv2init are 0, so this skips bars before the first full
                            // smoothing window and leaves those entries as they are.
                            if (i >= mv1init + mapperiod - 1)
                            {
                                double wsum = 0;
                                int count = 0;
                                for (int j = 0; j < mapperiod; j++)
                                {

                                    double? mv1val = mv1.GetNumValue(i - j - mv1init);
                                    double? mv2val = mv2.GetNumValue(i - j - mv2init);

                                    if (mv1val.HasValue && mv2val.HasValue)
                                    {
                                        // The raw term is twice the half-period average minus the
                                        // full-period average. Example: half 11 and full 10 give
                                        // 12; if all three bars give 12, the result is
                                        // (12*3+12*2+12*1)/6 = 12.
                                        double mulval = 2 * mv2val.Value - mv1val.Value;
                                        wsum = wsum + mulval * (mapperiod - j);
                                        ++count;
                                    }
                                    else
                                    {
                                        mMAPrevVals[i] = null;
                                        mMALastIdx = i;
                                        break;
                                    }
                                }
                                if (count == mapperiod)
                                {
                                    double hma = wsum / wdivider;
                                    mMAPrevVals[i] = hma;
                                    mMALastIdx = i;
                                }
                                else
                                {
                                    mMAPrevVals[i] = null;
                                    mMALastIdx = i;
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("MOV.GetHMA(), Computation failed: {0}", ex);
                }
            }
            mMALastIdx = Math.Max(0, Math.Min(mScriptContext.BarData.Count - 1, mMALastIdx));
            if (index >= mMAPrevVals.Count || index < 0)
            {
                return null;
            }
            return mMAPrevVals[index];
        }
        public override int GetAggregation()
        {
            // Periods is read at index 0. The figure is the input's plus that periods value, or
            // the input's alone when periods is null.
            int? periodsvalue = mPeriods.GetIntValue(0);
            return mVal.GetAggregation() + ((periodsvalue.HasValue) ? periodsvalue.Value : 0);
        }
    }
}
