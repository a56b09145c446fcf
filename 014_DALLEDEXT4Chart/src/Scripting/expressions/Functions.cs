/*
 * Builds the expression-tree nodes that a chart script evaluates bar by bar. Each node holds child
 * ValueRefs, exposes them through Children, and answers a value for a bar index, returning null
 * when an input is missing or the index falls outside the data. Leaf nodes such as CLOSE,
 * BARVALUE, BARPERCENT and COMP read the bar series, the market or a computation. Operators and
 * functions such as ADD, AND, CROSS and ACOS combine their children's values for the same index.
 * GetAggregation reports how many preceding bars a node reaches back over: offset fields return
 * their negated offset, and two-operand nodes take the larger of their operands. ACCUMDAY is the
 * only node here that keeps mutable state of its own, so its answers depend on the order in which
 * indexes are requested.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Drawing;

using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.Scripting.expressions
{
    /// <summary>
    /// Running sum of the child value within each trade date. The sum restarts on the first bar of
    /// a new TradeDate and otherwise adds the current value to the previous bar's sum, with a null
    /// input counted as 0. Example: values 2, 3 and 5 on one day and 4 on the next give 2, 5, 10,
    /// 4.
    /// </summary>
    [ScriptingFunction]
    internal sealed class ACCUMDAY : NumValueRef
    {
        ScriptContext mScriptContext;
        NumValueRef mVal;

        public ACCUMDAY(ScriptContext context, NumValueRef val)
        {
            mScriptContext = context;
            mVal = val;
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mVal }; } }

        /// <summary>
        /// mMALastIdx is the highest index summed so far. mMAPrevVals caches the sum per index and
        /// is padded with nulls so that any index up to the requested one can be written.
        /// </summary>
        int mMALastIdx = 0;
        List<double?> mMAPrevVals = new List<double?>();
        public override double? GetNumValue(int index)
        {
            // Grows the cache to cover index; for a negative index nothing is added, and the
            // bounds check below returns null.
            while (mMAPrevVals.Count - 1 < index)
                mMAPrevVals.Add(null);

            // A request at or beyond the last summed index resumes from mMALastIdx itself, so the
            // newest bar is re-summed on each call and picks up changes to its value. A request
            // below it returns the cached sum unchanged.
            if (index >= mMALastIdx)
            {
                int first = Math.Min(mMALastIdx, index);
                // Each step reads the cached sum at i - 1, which is why summing proceeds forward
                // from an already computed index rather than starting at the requested one.
                for (int i = first; i <= index; i++)
                {
                    IBarDataPoint bar = mScriptContext.BarData[i];
                    IBarDataPoint prevbar = i > 0 ? mScriptContext.BarData[i - 1] : null;
                    
                    // Comparing with the previous bar's TradeDate decides between continuing the
                    // day's sum and starting a new one. Bar 0 has no predecessor and always starts
                    // a new sum.
                    if (prevbar != null && bar.TradeDate == prevbar.TradeDate)
                    {
                        double? val = mVal.GetNumValue(i);
                        double? prevvalue = (i > 0 && mMAPrevVals[i-1].HasValue) ? mMAPrevVals[i - 1] : null;
                        double value = (val.HasValue ? val.Value : 0) + (prevvalue ?? 0);

                        mMAPrevVals[i] = value;
                        mMALastIdx = i;                        
                    }
                    else
                    {
                        // reset the sum
                        double? val = mVal.GetNumValue(i);
                        double value = val.HasValue ? val.Value : 0;
                        mMAPrevVals[i] = value;
                        mMALastIdx = i;
                    }
                }
            }

            if (index >= mMAPrevVals.Count || index < 0) return null;

            return mMAPrevVals[index];
        }


        /// <summary>
        /// The reach-back is whatever the child needs; the daily reset adds none.
        /// </summary>
        public override int GetAggregation()
        {
            return mVal.GetAggregation();
        }
    }

    /// <summary>
    /// Arc cosine in radians of the child value, propagating null. Math.Acos returns NaN, not null,
    /// for inputs outside -1 to 1.
    /// </summary>
    [ScriptingFunction]
    internal sealed class ACOS : NumValueRef
    {
        NumValueRef mVal;
        
        public ACOS(NumValueRef val)
        {
            mVal = val;
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mVal }; } }
        

        public override double? GetNumValue(int index)
        {
            double? val = mVal.GetNumValue(index);
            if (val.HasValue)
            {
                return Math.Acos(val.Value);
            }
            return null;
        }


        public override int GetAggregation()
        {
            return mVal.GetAggregation();
        }
    }

    /// <summary>
    /// Sums two numeric operands; the constructor accepts any ValueRef and checks the types itself.
    /// </summary>
    internal sealed class ADD : NumValueRef
    {
        NumValueRef mRVal;
        NumValueRef mLVal;

        /// <summary>
        /// If either argument is not a NumValueRef, the mismatch is traced and both operands become
        /// NumValue.Empty. The node then evaluates as if neither side were supplied, rather than
        /// keeping the one valid side.
        /// </summary>
        public ADD(ValueRef rval, ValueRef lval)
        {
            mRVal = rval as NumValueRef;
            mLVal = lval as NumValueRef;

            if (mRVal == null || mLVal == null)
            {
                Tracing.ErrorTrace("ADD(), Invalid parameters (expecting numeric values), rval: {0}, lval: {1}",
                    rval != null ? rval.GetType().Name : "<null>",
                    lval != null ? lval.GetType().Name : "<null>");
                mRVal = NumValue.Empty;
                mLVal = NumValue.Empty;
            }            
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mRVal, mLVal }; } }
        

        public override double? GetNumValue(int index)
        {
            double? rval = mRVal.GetNumValue(index);
            double? lval = mLVal.GetNumValue(index);
            // A missing value on either side makes the sum null instead of treating the gap as
            // zero.
            return (rval.HasValue && lval.HasValue) ? rval + lval : null;
        }

        public override int GetAggregation()
        {
            return Math.Max(mRVal.GetAggregation(), mLVal.GetAggregation());
        }
    }

    /// <summary>
    /// Logical AND of two boolean nodes for the same bar index.
    /// </summary>
    internal sealed class AND : BoolValueRef
    {
        BoolValueRef mRVal;
        BoolValueRef mLVal;
        public AND(BoolValueRef rval, BoolValueRef lval)
        {
            mRVal = rval;
            mLVal = lval;
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mRVal, mLVal }; } }


        public override bool? GetBoolValue(int index)
        {
            bool? rval = mRVal.GetBoolValue(index);
            bool? lval = mLVal.GetBoolValue(index);

            // Both sides are always evaluated, and an unknown side yields null even when the other
            // side is false.
            if (rval.HasValue && lval.HasValue)
            {
                return rval.Value && lval.Value;
            }

            return null;
        }
    }

    /// <summary>
    /// Arc sine in radians; like ACOS, inputs outside -1 to 1 give NaN rather than null.
    /// </summary>
    [ScriptingFunction]
    internal sealed class ASIN : NumValueRef
    {
        NumValueRef mVal;

        public ASIN(NumValueRef val)
        {
            mVal = val;
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mVal }; } }


        public override double? GetNumValue(int index)
        {
            double? val = mVal.GetNumValue(index);
            if (val.HasValue)
            {
                return Math.Asin(val.Value);
            }
            return null;
        }

        public override int GetAggregation()
        {
            return mVal.GetAggregation();
        }
    }

    /// <summary>
    /// Arc tangent in radians, defined for every finite input, so only a null input gives null.
    /// </summary>
    [ScriptingFunction]
    internal sealed class ATAN : NumValueRef
    {
        NumValueRef mVal;

        public ATAN(NumValueRef val)
        {
            mVal = val;
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mVal }; } }


        public override double? GetNumValue(int index)
        {
            double? val = mVal.GetNumValue(index);
            if (val.HasValue)
            {
                return Math.Atan(val.Value);
            }
            return null;
        }


        public override int GetAggregation()
        {
            return mVal.GetAggregation();
        }
    }

    /// <summary>
    /// Fraction of the bar at the offset position that has completed. Bars before the last bar
    /// count as complete (1.0). The last bar's progress is measured by clock time, trade count or
    /// volume, depending on the chart interval.
    /// </summary>
    [ScriptingField]
    internal sealed class BARPERCENT : NumValueRef
    {
        BarDataSeries mBars;
        NumValueRef mOffset;

        public BARPERCENT(BarDataSeries series, NumValueRef offset)
        {
            mBars = series;
            mOffset = offset;
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mOffset }; } }

        /// <summary>
        /// Flagged with SCriptProperties.Timer: the last bar's result depends on the market's
        /// remote clock, not only on bar data.
        /// </summary>
        public override SCriptProperties ScriptProperties { get { return SCriptProperties.Timer; } }

        public override double? GetNumValue(int index)
        {
            int? offsetIdx = mOffset.GetIntValue(index);
            if (!offsetIdx.HasValue) return null;

            // The offset is relative to index, so an offset of -1 at index 10 reads bar 9.
            int i = offsetIdx.Value + index;
            // all bars previous to last bar returns 100%
            if (mBars.Count > 0 && i >= 0 && i < mBars.Count-1)
            {
                return 1.0;
            }
            // last bar compute percentage 
            if (i >= 0 && i == mBars.Count - 1)
            {
                if (mBars.Args.IsTimeBased)
                {
                    DateTime tradedate = mBars.Market.GetCurrentTradeDate();
                    DateTime now = mBars.Market.RemoteTime();
                    // start and end are the current time rounded down and up to the bar interval
                    // for the current trade date. Example: a five-minute bar from 10:00 to 10:05,
                    // read at 10:02, gives 120 / 300 = 0.4.
                    DateTime start = mBars.Args.RoundDownToInterval(tradedate, now);
                    DateTime end = mBars.Args.RoundUpToInterval(tradedate, now);
                    return ((double)now.Ticks - start.Ticks) / (end.Ticks - start.Ticks);
                }
                else
                {
                    // Tick bars complete after Period trades, so 150 trades on a 500-tick bar
                    // gives 0.3; volume bars use volume in the same way.
                    if (mBars.Args.BarInterval.Interval == ChartInterval.Tick)
                    {
                        int trades = mBars.GetLastBar().Trades;
                        return ((double)trades) / mBars.Args.BarInterval.Period;
                    }
                    else if (mBars.Args.BarInterval.Interval == ChartInterval.Volume)
                    {
                        int volume = mBars.GetLastBar().Volume;
                        return ((double)volume) / mBars.Args.BarInterval.Period;
                    }
                }
            }
            // Reached for indexes outside the series, an empty series, and a last bar whose
            // interval is neither time, tick nor volume based.
            return null;
        }

        /// <summary>
        /// Evaluates the offset at index 0 only and negates it, so an offset of -3 reports a
        /// reach-back of 3 bars; a positive offset yields a negative number.
        /// </summary>
        public override int GetAggregation()
        {
            int? val = mOffset.GetIntValue(0);
            return val != null ? -1 * val.Value : 0;
        }
    }

    /// <summary>
    /// Describes as text how much of the last bar remains, by time, ticks or contracts.
    /// </summary>
    [ScriptingField]
    internal sealed class BARREMAINING : ValueRef
    {
        BarDataSeries mBars;
        NumValueRef mOffset;

        public BARREMAINING(BarDataSeries series, NumValueRef offset)
        {
            mBars = series;
            mOffset = offset;
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mOffset }; } }

        public override Type Type { get { return typeof(string);  } }

        public override SCriptProperties ScriptProperties { get { return SCriptProperties.Timer; } }

        public override object GetValue(int index)
        {
            int? offsetIdx = mOffset.GetIntValue(index);
            if (!offsetIdx.HasValue) return null;

            int i = offsetIdx.Value + index;
            // all bars previous to last bar are complete
            if (mBars.Count > 0 && i >= 0 && i < mBars.Count-1)
            {
                // Bars before the last bar are complete and return the number 1.0.
                return 1.0;
            }
            // last bar compute remaining 
            if (i >= 0 && i == mBars.Count - 1)
            {
                
                if (mBars.Args.BarInterval.IsTimeBased)
                {
                    DateTime tradedate = mBars.Market.GetCurrentTradeDate();
                    DateTime now = mBars.Market.RemoteTime();
                    DateTime start = mBars.Args.RoundDownToInterval(tradedate, now);
                    DateTime end = mBars.Args.RoundUpToInterval(tradedate, now);
                    // Time left until the rounded-up interval end, formatted by FormatTimeSpan.
                    return FormatTimeSpan(end.Subtract(now));
                }
                else
                {
                    if (mBars.Args.BarInterval.Interval == ChartInterval.Tick)
                    {
                        int trades = mBars.GetLastBar().Trades;
                        // The remaining count is Period minus what the last bar already holds. A
                        // 500-tick bar with 150 trades gives "350 ticks"; volume bars report
                        // contracts the same way.
                        return string.Format("{0} ticks", ((double)mBars.Args.BarInterval.Period) - trades);
                    }
                    else if (mBars.Args.BarInterval.Interval == ChartInterval.Volume)
                    {
                        int volume = mBars.GetLastBar().Volume;
                        return string.Format("{0} contracts", ((double)mBars.Args.BarInterval.Period) - volume);
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Shows only the largest non-zero unit, with hours also carrying minutes. For example, 1 h
        /// 5 min 30 s gives "1 hours 5 minutes" and 45 s gives "45 seconds". Any day count hides
        /// hours and minutes.
        /// </summary>
        private string FormatTimeSpan(TimeSpan ts)
        {
            StringBuilder sb = new StringBuilder();
            if (ts.Days > 0)
            {
                sb.AppendFormat("{0} days", ts.Days);
            }
            else if (ts.Hours > 0)
            {
                sb.AppendFormat("{0} hours {1} minutes", ts.Hours, ts.Minutes);
            }
            else if (ts.Minutes > 0)
            {
                sb.AppendFormat("{0} minutes", ts.Minutes);
            }
            else
            {
                // A span under a minute falls through to seconds, and so does a negative span once
                // the interval end has passed.
                sb.AppendFormat("{0} seconds", ts.Seconds);
            }
            return sb.ToString();
        }
    }

    /// <summary>
    /// Price of the bar at index itself, with no offset, selected by a MAPriceType argument.
    /// </summary>
    [ScriptingFunction]
    internal sealed class BARVALUE : NumValueRef
    {
        ScriptContext mScriptContext;
        ValueRef mPriceType;
        public BARVALUE(ScriptContext context, ValueRef mapricetype)
        {
            mScriptContext = context;
            // The argument's static Type must be MAPriceType. Otherwise an error is registered
            // against the argument's token range, and Value.Empty is evaluated instead.
            if (mapricetype.Type == typeof(MAPriceType))
            {
                mPriceType = mapricetype;
            }
            else
            {
                mScriptContext.ScriptInterpreter.RegisterError(mapricetype.TokenIndexRange, "Invalid argument value. Expected MAPriceType value.");
                mPriceType = Value.Empty;
            }
        }

        public override ValueRef[] Children { get { return new ValueRef[0]; } }

        public override double? GetNumValue(int index)
        {
            object val = mPriceType.GetValue(index);
            MAPriceType prctype = MAPriceType.Closing;
            // Anything other than an MAPriceType at this index gives null, rather than falling
            // back to the closing price set above.
            if (val != null && val is MAPriceType)
            {
                prctype = (MAPriceType)val;
            }
            else
            {
                return null;
            }

            int idx = index;
            if (idx < 0 || idx >= mScriptContext.BarData.Count) return null;
            IBarDataPoint bar = mScriptContext.BarData[idx];
            return (bar != null) ? (double?)GetBarPrice(bar, prctype) : null;
        }

        /// <summary>
        /// Reads only the current bar, so it needs no preceding bars.
        /// </summary>
        public override int GetAggregation()
        {
            return 0;
        }
        
        /// <summary>
        /// Derived prices, with High 12, Low 6 and Close 10: Average 9, Typical 28 / 3 ≈ 9.33, and
        /// Weighted (close counted twice) 38 / 4 = 9.5. An unlisted price type keeps the close.
        /// </summary>
        private double GetBarPrice(IBarDataPoint bar, MAPriceType prctype)
        {
            double close = bar.Close;
            double val = close;
            switch (prctype)
            {
                case MAPriceType.Opening: val = bar.Open; break;
                case MAPriceType.High: val = bar.High; break;
                case MAPriceType.Low: val = bar.Low; break;
                case MAPriceType.Closing: val = close; break;
                case MAPriceType.Average: val = (bar.High + bar.Low) / 2.0; break;
                case MAPriceType.Typical: val = (bar.High + bar.Low + close) / 3.0; break;
                case MAPriceType.Weighted: val = (bar.High + bar.Low + close + close) / 4.0; break;
            }
            return val;
        }
    }

    /// <summary>
    /// Converts the child's price value at index into a cash amount through the market stored in
    /// that bar's Tag. If the Tag is not an IMarket, the result is null.
    /// </summary>
    [ScriptingFunction]
    internal sealed class CASH : NumValueRef
    {
        BarDataSeries mBars;
        NumValueRef mVal;

        public CASH(ScriptContext context, NumValueRef val)
        {
            mBars = context.BarData;
            mVal = val;
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mVal }; } }

        public override double? GetNumValue(int index)
        {
            if (index < 0 || index >= mBars.Count) return null;

            double? val = mVal.GetDoubleValue(index);
            if (val.HasValue)
            {
                IBarDataPoint bar = mBars[index];
                if (bar != null && bar.Tag is MarketData.IMarket)
                {
                    var mkt = bar.Tag as MarketData.IMarket;
                    return mkt.PriceToCash(val.Value);
                }
            }
            return null;
        }

        public override int GetAggregation()
        {
            return mVal.GetAggregation();
        }
    }

    /// <summary>
    /// Inverse of CASH: turns a cash amount into a price through the bar's market CashToPrice.
    /// </summary>
    [ScriptingFunction]
    internal sealed class CASHTICKS : NumValueRef
    {
        BarDataSeries mBars;
        NumValueRef mVal;

        public CASHTICKS(ScriptContext context, NumValueRef val)
        {
            mBars = context.BarData;
            mVal = val;
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mVal }; } }

        public override double? GetNumValue(int index)
        {
            if (index < 0 || index >= mBars.Count) return null;

            double? val = mVal.GetDoubleValue(index);
            if (val.HasValue)
            {
                IBarDataPoint bar = mBars[index];
                if (bar != null && bar.Tag is MarketData.IMarket)
                {
                    var mkt = bar.Tag as MarketData.IMarket;
                    return mkt.CashToPrice(val.Value);
                }
            }
            return null;
        }

        public override int GetAggregation()
        {
            return mVal.GetAggregation();
        }
    }
    
    /// <summary>
    /// Boolean view of any value. Boolean children pass through, numeric children are true when
    /// non-zero, and other value types give null.
    /// </summary>
    internal sealed class CBool : BoolValueRef
    {
        ValueRef mVal;

        public CBool(ValueRef val)
        {
            mVal = val;
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mVal }; } }


        public override bool? GetBoolValue(int index)
        {
            if(mVal is BoolValueRef)
                return mVal.GetBoolValue(index);
            else if(mVal is NumValueRef)
            {
                NumValueRef val = mVal as NumValueRef;
                double? numval = val.GetNumValue(index);
                if (numval.HasValue)
                {
                    // NaN differs from 0, so it converts to true.
                    return (numval.Value == 0 ? false : true);
                }
            }
            return null;
        }
    }

    /// <summary>
    /// Rounds toward positive infinity, so -1.5 becomes -1 and 2.1 becomes 3.
    /// </summary>
    [ScriptingFunction]
    internal sealed class CEILING : NumValueRef
    {
        NumValueRef mVal;

        public CEILING(NumValueRef val)
        {
            mVal = val;
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mVal }; } }


        public override double? GetNumValue(int index)
        {
            double? val = mVal.GetNumValue(index);
            if (val.HasValue)
            {
                return Math.Ceiling(val.Value);
            }
            return null;
        }

        public override int GetAggregation()
        {
            return mVal.GetAggregation();
        }
    }


    /// <summary>
    /// Closing price of the bar at index plus offset; null outside the series.
    /// </summary>
    [ScriptingField]
    internal sealed class CLOSE : NumValueRef
    {
        BarDataSeries mBars;
        NumValueRef mOffset;

        public CLOSE(BarDataSeries series, NumValueRef offset)
        {
            mBars = series;
            mOffset = offset;
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mOffset }; } }
        

        public override double? GetNumValue(int index)
        {
            int? offsetIdx = mOffset.GetIntValue(index);
            if (!offsetIdx.HasValue) return null;

            int i = offsetIdx.Value + index;
            if (i < 0 || i >= mBars.Count) return null;

            IBarDataPoint bar = mBars[i];
            return (bar != null) ? (double?)bar.Close : null;
        }

        /// <summary>
        /// Like BARPERCENT, the reach-back is the negated offset sampled at index 0.
        /// </summary>
        public override int GetAggregation()
        {
            int? val = mOffset.GetIntValue(0);
            return val != null ? -1 * val.Value : 0;
        }
    }

    /// <summary>
    /// Color node that accepts a Color value or its textual form.
    /// </summary>
    [ScriptingFunction]
    internal sealed class COLOR : ColorValueRef
    {
        ValueRef mColorValue;

        public COLOR(ValueRef valref)
        {
            mColorValue = valref;
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mColorValue }; } }

        public override Type Type { get { return typeof(System.Drawing.Color); } }


        public override System.Drawing.Color? GetColorValue(int index)
        {
            // Color.Empty is returned for a null argument, so this node yields Color.Empty rather
            // than null.
            System.Drawing.Color color = System.Drawing.Color.Empty;
            object val = mColorValue.GetValue(index);
            if (val != null)
            {
                if (val is System.Drawing.Color)
                {
                    color = (System.Drawing.Color)val;
                }
                else
                {
                    string colorName = val.ToString();
                    // Text starting with # is parsed as an HTML color code by
                    // ColorTranslator.FromHtml; any other text is looked up as a color name by
                    // Color.FromName.
                    if (colorName.StartsWith("#"))
                    {
                        color = ColorTranslator.FromHtml(colorName);
                    }
                    else
                    {
                        color = Color.FromName(colorName);
                    }
                }
            }
            return color;
        }
    }

    /// <summary>
    /// Exposes one result of a study computation as a numeric series aligned to the data source.
    /// The data point at index supplies a time, and the computation's data for that time supplies
    /// the value.
    /// </summary>
    internal sealed class COMP : NumValueRef
    {
        DataProvider.IDataSource mDataSource;
        Studies.Computations.IComputation mComp;
        /// <summary>
        /// When mField is null, the computation's entry must itself be an IDataPointValue;
        /// otherwise mField extracts the value from that entry.
        /// </summary>
        DataProvider.DataField mField = null;

        /// <summary>
        /// The reach-back reported by GetAggregation is fixed at construction rather than derived
        /// from children, since Children is empty.
        /// </summary>
        int mPreceedingIntervals;

        public COMP(DataProvider.IDataSource datasource, Studies.Computations.IComputation comp, int preceedingintvls)
        {
            mDataSource = datasource;
            mComp = comp;
            mPreceedingIntervals = preceedingintvls;
        }

        public COMP(DataProvider.IDataSource datasource, Studies.Computations.IComputation comp, DataProvider.DataField field, int preceedingintvls)
        {
            mDataSource = datasource;
            mComp = comp;
            mField = field;
            mPreceedingIntervals = preceedingintvls;
        }

        public override ValueRef[] Children { get { return new ValueRef[0]; } }        

        /// <summary>
        /// Update and ReCompute only forward to the wrapped computation; GetNumValue reads
        /// mComp.Data directly on each call and keeps no copy.
        /// </summary>
        public void Update()
        {
            mComp.Update();
        }

        public void ReCompute()
        {
            mComp.ReCompute();
        }

        public override int GetAggregation()
        {
            return mPreceedingIntervals;
        }

        public override double? GetNumValue(int index)
        {
            if (index < 0 || index >= mDataSource.Count) return null;

            DataProvider.IDataSourceValue datapoint = mDataSource[index];
            if (datapoint != null)
            {
                if (mField == null)
                {
                    IDataPointValue val = mComp.Data[datapoint.Time] as IDataPointValue;
                    if (val != null)
                    {
                        return (double?)val.Value;
                    }
                }
                else
                {
                    // The field value is unboxed to double?, which works for a boxed double; null
                    // is handled by the check below.
                    object val = mField.GetFieldValue(mComp.Data[datapoint.Time]);
                    if(val != null)
                    {
                        return (double?)val;
                    }
                }
            }
            return null;
        }
    }
    
    /// <summary>
    /// Cosine of the child value in radians, propagating null.
    /// </summary>
    [ScriptingFunction]
    internal sealed class COS : NumValueRef
    {
        NumValueRef mVal;

        public COS(NumValueRef val)
        {
            mVal = val;
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mVal }; } }


        public override double? GetNumValue(int index)
        {
            double? val = mVal.GetNumValue(index);
            if (val.HasValue)
            {
                return Math.Cos(val.Value);
            }
            return null;
        }


        public override int GetAggregation()
        {
            return mVal.GetAggregation();
        }
    }
    
    /// <summary>
    /// Reports the number of bars in the series for every index, so each bar shows the same value,
    /// which changes as bars are added.
    /// </summary>
    [ScriptingField]
    internal sealed class COUNT : NumValueRef
    {
        BarDataSeries mBars;

        public COUNT(BarDataSeries series, NumValueRef offset)
        {
            mBars = series;
        }

        public override ValueRef[] Children { get { return new ValueRef[0]; } }
        

        public override double? GetNumValue(int index)
        {
            return mBars.Count;
        }

        public override int GetAggregation()
        {
            return 0;
        }
    }

    /// <summary>
    /// Gives 1 when the two series change order between the previous and current bar, and 0
    /// otherwise. Gives null when any of the four values is missing.
    /// </summary>
    [ScriptingFunction]
    internal sealed class CROSS : NumValueRef
    {
        NumValueRef mVal1;
        NumValueRef mVal2;

        public CROSS(NumValueRef val1, NumValueRef val2)
        {
            mVal1 = (val1 != null) ? val1 : NumValue.Empty;
            mVal2 = (val2 != null) ? val2 : NumValue.Empty;
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mVal1, mVal2 }; } }
        
        public override double? GetNumValue(int index)
        {
            double? curval1 = mVal1.GetNumValue(index);
            double? curval2 = mVal2.GetNumValue(index);
            // Reading index - 1 makes index 0 depend on what the children return for -1; the bar
            // fields in this file return null there, so the result is null.
            double? prevval1 = mVal1.GetNumValue(index - 1);
            double? prevval2 = mVal2.GetNumValue(index - 1);

            if (curval1.HasValue && curval2.HasValue && prevval1.HasValue && prevval2.HasValue)
            {
                // note: if a value was equal before and after is not a cross
                if ((prevval1 > prevval2 && curval1 <= curval2) ||
                   (prevval1 < prevval2 && curval1 >= curval2))
                {
                    // A move from strictly apart to touching counts: previous 5 vs 4 and current 4
                    // vs 4 returns 1. A pair that was equal on the previous bar never counts.
                    return (double?)1;
                }
                return 0;
            }
            return null;
        }



        public override int GetAggregation()
        {
            return Math.Max(mVal1.GetAggregation(), mVal2.GetAggregation());
        }
    }


    /// <summary>
    /// Gives 1 only when the first series moves from strictly below the second to strictly above
    /// it. Previous 3 vs 4 and current 5 vs 4 gives 1, while current 4 vs 4 gives 0.
    /// </summary>
    [ScriptingFunction]
    internal sealed class CROSS_ABOVE : NumValueRef
    {
        NumValueRef mVal1;
        NumValueRef mVal2;

        public CROSS_ABOVE(NumValueRef val1, NumValueRef val2)
        {
            mVal1 = (val1 != null) ? val1 : NumValue.Empty;
            mVal2 = (val2 != null) ? val2 : NumValue.Empty;
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mVal1, mVal2 }; } }
        

        public override double? GetNumValue(int index)
        {
            double? curval1 = mVal1.GetNumValue(index);
            double? curval2 = mVal2.GetNumValue(index);
            double? prevval1 = mVal1.GetNumValue(index - 1);
            double? prevval2 = mVal2.GetNumValue(index - 1);
            if (curval1.HasValue && curval2.HasValue && prevval1.HasValue && prevval2.HasValue)
            {
                if (prevval1 < prevval2 && curval1 > curval2)
                {
                    return (double?)1;
                }
                return 0;
            }

            return null;
        }



        public override int GetAggregation()
        {
            return Math.Max(mVal1.GetAggregation(), mVal2.GetAggregation());
        }
    }


    /// <summary>
    /// Mirror of CROSS_ABOVE: the first series must go from strictly above the second on the
    /// previous bar to strictly below it on the current bar.
    /// </summary>
    [ScriptingFunction]
    internal sealed class CROSS_BELOW : NumValueRef
    {
        NumValueRef mVal1;
        NumValueRef mVal2;

        public CROSS_BELOW(NumValueRef val1, NumValueRef val2)
        {
            mVal1 = (val1 != null) ? val1 : NumValue.Empty;
            mVal2 = (val2 != null) ? val2 : NumValue.Empty;

        }

        public override ValueRef[] Children { get { return new ValueRef[] { mVal1, mVal2 }; } }
        
        public override double? GetNumValue(int index)
        {
            double? curval1 = mVal1.GetNumValue(index);
            double? curval2 = mVal2.GetNumValue(index);
            double? prevval1 = mVal1.GetNumValue(index - 1);
            double? prevval2 = mVal2.GetNumValue(index - 1);
            if (curval1.HasValue && curval2.HasValue && prevval1.HasValue && prevval2.HasValue)
            {
                if (prevval1 > prevval2 && curval1 < curval2)
                {
                    return (double?)1;
                }
                return 0;
            }

            return null;
        }

        public override int GetAggregation()
        {
            return Math.Max(mVal1.GetAggregation(), mVal2.GetAggregation());
        }
    }

    /// <summary>
    /// Denominator of the price format for the bar's market, derived from the market's Decimals
    /// through Price.DecimalsToDenominator. Bars without an IMarket Tag give null.
    /// </summary>
    [ScriptingField]
    internal sealed class DENOMINATOR : NumValueRef
    {
        BarDataSeries mBars;
        NumValueRef mOffset;

        public DENOMINATOR(BarDataSeries series, NumValueRef offset)
        {
            mBars = series;
            mOffset = offset;
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mOffset }; } }
        
        public override double? GetNumValue(int index)
        {
            int? offsetIdx = mOffset.GetIntValue(index);
            if (!offsetIdx.HasValue) return null;

            int i = offsetIdx.Value + index;
            if (i < 0 || i >= mBars.Count) return null;

            IBarDataPoint bar = mBars[i];
            if (bar != null && bar.Tag is MarketData.IMarket)
            {
                var mkt = bar.Tag as MarketData.IMarket;
                return Price.DecimalsToDenominator(mkt.Decimals);
            }
            return null;
        }

        public override int GetAggregation()
        {
            int? val = mOffset.GetIntValue(0);
            return val != null ? -1 * val.Value : 0;
        }
    }

    /// <summary>
    /// Formats the child's price at index as display text using the bar's market; null when the Tag
    /// is not an IMarket.
    /// </summary>
    [ScriptingFunction]
    internal sealed class DISPLAY : ValueRef
    {
        BarDataSeries mBars;
        NumValueRef mVal;

        public DISPLAY(ScriptContext context, NumValueRef val)
        {
            mBars = context.BarData;
            mVal = val;
        }

        /// <summary>
        /// Accepts any ValueRef; a non-numeric argument is replaced with NumValue.Empty instead of
        /// being rejected.
        /// </summary>
        public DISPLAY(ScriptContext context, ValueRef val)
        {
            mBars = context.BarData;
            if (val is NumValueRef)
            {
                mVal = val as NumValueRef;
            }
            else
            {
                mVal = NumValue.Empty;
            }
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mVal }; } }

        public override Type Type { get { return typeof(string); } }


        public override object GetValue(int index)
        {
            if (index < 0 || index >= mBars.Count) return null;

            double? val = mVal.GetDoubleValue(index);
            if (val.HasValue)
            {
                IBarDataPoint bar = mBars[index];
                if (bar != null && bar.Tag is MarketData.IMarket)
                {
                    var mkt = bar.Tag as MarketData.IMarket;
                    return mkt.PriceToDisplay(val.Value);
                }
            }
            return null;
        }
    }

    /// <summary>
    /// Divides the first constructor argument (rval) by the second (lval), with the same operand
    /// checking and null handling as ADD.
    /// </summary>
    internal sealed class DIVIDE : NumValueRef
    {
        NumValueRef mRVal;
        NumValueRef mLVal;

        public DIVIDE(ValueRef rval, ValueRef lval)
        {
            mRVal = rval as NumValueRef;
            mLVal = lval as NumValueRef;

            if (mRVal == null || mLVal == null)
            {
                Tracing.ErrorTrace("DIVIDE(), Invalid parameters (expecting numeric values), rval: {0}, lval: {1}",
                    rval != null ? rval.GetType().Name : "<null>",
                    lval != null ? lval.GetType().Name : "<null>");
                mRVal = NumValue.Empty;
                mLVal = NumValue.Empty;
            }
        }

        public override ValueRef[] Children { get { return new ValueRef[] { mRVal, mLVal }; } }

        public override double? GetNumValue(int index)
        {
            double? rval = mRVal.GetNumValue(index);
            double? lval = mLVal.GetNumValue(index);
            // Double division does not throw on a zero divisor; it gives infinity or NaN.
            return (rval.HasValue && lval.HasValue) ? rval / lval : null;
        }

        public override int GetAggregation()
        {
            return Math.Max(mRVal.GetAggregation(), mLVal.GetAggregation());
        }
    }
}
