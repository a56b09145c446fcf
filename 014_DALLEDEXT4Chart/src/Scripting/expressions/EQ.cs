/*
 * Implements per-bar expression nodes for a chart scripting language. Each class overrides
 * Children to expose its operands and a getter that evaluates at a bar index, and null means "no
 * value" and propagates upward. The comparison nodes return nullable booleans. The math functions
 * wrap System.Math calls. The data fields read a bar's High, Low or market tag at index plus an
 * offset, and the LOCALVAL nodes resolve a named local through the ScriptInterpreter on each call.
 * HIGHEST, LOWEST, LREG and LREG_SLOPE cache results per bar behind an mLastIdx high-water mark,
 * so repeated calls recompute only from the last computed bar forward. GetAggregation returns an
 * integer: field nodes derive it from their negated offset, and window functions add their period
 * count to it.
 */
using System;
using System.Collections.Generic;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Util;

namespace DALLEDEX.T4Chart.Scripting.expressions
{
    #region boolean

    /// <summary>
    /// Compares its two operands per bar with object.Equals. Values of different runtime types,
    /// such as a boxed int and a boxed double, compare unequal even when they are numerically the
    /// same. Unlike the ordering comparisons, it accepts any ValueRef, not only numeric ones.
    /// </summary>
    internal sealed class EQ : BoolValueRef
    {
        /// <summary>
        /// mRVal holds the first constructor argument and mLVal the second; GetBoolValue reads them
        /// into locals named the other way round.
        /// </summary>
        ValueRef mRVal;
        ValueRef mLVal;

        /// <summary>
        /// A null operand is logged, and both sides are then replaced with NumValue.Empty, which
        /// GetBoolValue recognises by reference and answers with a fixed result instead of
        /// evaluating.
        /// </summary>
        public EQ(ValueRef rval, ValueRef lval)
        {
            mRVal = rval;
            mLVal = lval;
            if (mRVal == null || mLVal == null) {
                Tracing.ErrorTrace("EQ(), Invalid parameters (expecting numeric values), rval: {0}, lval: {1}",
                   rval != null ? rval.GetType().Name : "<null>",
                   lval != null ? lval.GetType().Name : "<null>"
                   );
                mRVal = NumValue.Empty;
                mLVal = NumValue.Empty;
            }
        }
        
        public override ValueRef[] Children
        {
            get { return new ValueRef[] { mRVal, mLVal }; }
        }

        public override bool? GetBoolValue(int index)
        {
            // Fallback from the constructor: with both operands replaced, equality reports true,
            // as if two empty values were equal.
            if (mRVal == NumValue.Empty && mLVal == NumValue.Empty)
                return true;

            // Both sides are read at the same bar index; a missing value on either side makes the
            // comparison unknown (null) rather than false.
            object lval = mRVal.GetValue(index);
            object rval = mLVal.GetValue(index);
            if (lval == null || rval == null)
                return null;

            return lval.Equals(rval);
        }
    }

    #endregion

    #region Numeric

    /// <summary>
    /// Rounds its operand down toward negative infinity at each bar, so 2.7 gives 2 and -2.3 gives
    /// -3; a null input yields null.
    /// </summary>
    [ScriptingFunction]
    internal sealed class FLOOR : NumValueRef
    {
        NumValueRef mVal;
        public FLOOR(NumValueRef val)
        {
            mVal = val;
        }
        public override ValueRef[] Children { get { return new ValueRef[] { mVal }; } }
        public override double? GetNumValue(int index)
        {
            double? sval = mVal.GetNumValue(index);
            if (sval != null)
                return Math.Floor(sval.Value);
            return null;
        }
        /// <summary>
        /// The result covers the same bars as the operand, so the aggregation passes straight
        /// through.
        /// </summary>
        public override int GetAggregation()
        {
            return mVal.GetAggregation();
        }
    }

    #endregion

    #region boolean

    /// <summary>
    /// Numeric greater-than: GT(a, b) yields a &gt; b at each bar and null when either side has no
    /// value there.
    /// </summary>
    internal sealed class GT : BoolValueRef
    {
        NumValueRef mRVal;
        NumValueRef mLVal;

        /// <summary>
        /// An operand that is not a NumValueRef fails the as cast and becomes null, so a text or
        /// boolean operand triggers the same logged fallback as a missing one.
        /// </summary>
        public GT(ValueRef rval, ValueRef lval)
        {
            mRVal = rval as NumValueRef;
            mLVal = lval as NumValueRef;
            if (mRVal == null || mLVal == null) {
                Tracing.ErrorTrace("GT(), Invalid parameters (expecting numeric values), rval: {0}, lval: {1}",
                   rval != null ? rval.GetType().Name : "<null>",
                   lval != null ? lval.GetType().Name : "<null>"
                   );
                mRVal = NumValue.Empty;
                mLVal = NumValue.Empty;
            }
        }

        public override ValueRef[] Children
        {
            get { return new ValueRef[] { mRVal, mLVal }; }
        }

        public override bool? GetBoolValue(int index)
        {
            // Both sides being NumValue.Empty means the constructor rejected the operands;
            // greater-than then reports false, consistent with treating the two empties as equal.
            if (mRVal == NumValue.Empty && mLVal == NumValue.Empty)
                return false;

            double? lval = mRVal.GetNumValue(index);
            double? rval = mLVal.GetNumValue(index);
            // Both values are known here, so the lifted comparison behaves like a plain double
            // comparison; NaN on either side gives false, not null.
            if (lval != null && rval != null)
                return mRVal.GetNumValue(index) > mLVal.GetNumValue(index);

            return null;
        }
    }

    #endregion

    #region boolean

    /// <summary>
    /// Numeric greater-or-equal: GTE(a, b) yields a &gt;= b at each bar, or null when either side
    /// is missing.
    /// </summary>
    internal sealed class GTE : BoolValueRef
    {
        NumValueRef mRVal;
        NumValueRef mLVal;

        public GTE(ValueRef rval, ValueRef lval)
        {
            mRVal = rval as NumValueRef;
            mLVal = lval as NumValueRef;
            if (mRVal == null || mLVal == null) {
                Tracing.ErrorTrace("GTE(), Invalid parameters (expecting numeric values), rval: {0}, lval: {1}",
                   rval != null ? rval.GetType().Name : "<null>",
                   lval != null ? lval.GetType().Name : "<null>"
                   );
                mRVal = NumValue.Empty;
                mLVal = NumValue.Empty;
            }
        }

        public override ValueRef[] Children
        {
            get { return new ValueRef[] { mRVal, mLVal }; }
        }

        public override bool? GetBoolValue(int index)
        {
            // Rejected operands count as equal, so greater-or-equal reports true.
            if (mRVal == NumValue.Empty && mLVal == NumValue.Empty)
                return true;

            double? lval = mRVal.GetNumValue(index);
            double? rval = mLVal.GetNumValue(index);
            if (lval != null && rval != null)
                return mRVal.GetNumValue(index) >= mLVal.GetNumValue(index);

            return null;
        }
    }

    #endregion

	#region Data

    /// <summary>
    /// Reads a bar's High at index plus the offset evaluated at that same index; at index 10 with
    /// offset -1 it returns bar 9's High.
    /// </summary>
    [ScriptingField]
	internal sealed class HIGH : NumValueRef
	{
        BarDataSeries mBars;
        NumValueRef mOffset;
        public HIGH(BarDataSeries series, NumValueRef offset)
        {
            mBars = series;
            mOffset = offset;
        }
		public override ValueRef[] Children
		{
            get{ return new ValueRef[] { mOffset }; }
		}
		public override double? GetNumValue(int index)
		{
            int? offset = mOffset.GetIntValue(index);
            if (offset == null)
                return null;

            // A shift outside 0..Count-1 yields null, so looking back before the first bar or
            // ahead past the last does not index out of range.
            int shifted = offset.Value + index;
            if (shifted < 0 || shifted >= mBars.Count)
                return null;

            // A null entry in the series also gives null through the ?. operator.
            return mBars[shifted]?.High;
		}
        /// <summary>
        /// The offset is sampled at index 0 only and negated: offset -3 reports 3, a positive
        /// offset reports a negative number, and a null offset reports 0.
        /// </summary>
        public override int GetAggregation()
        {
            int? offset = mOffset.GetIntValue(0);
            return offset == null ? 0 : (-1 * offset.Value);
        }
	}

    #endregion

    #region Numeric

    /// <summary>
    /// Rolling maximum of mFieldRef over the last nPeriods bars, cached in mPrevVals so that most
    /// bars are computed once and then read back.
    /// </summary>
    [ScriptingFunction]
    internal sealed class HIGHEST : NumValueRef
    {
        ScriptContext mScriptContext;
        NumValueRef mFieldRef;
        NumValueRef mPeriods;

        /// <summary>
        /// High-water mark: requests below it are served from the cache. After each call it is
        /// clamped into 0..BarData.Count-1, so a request for the last bar always recomputes that
        /// bar.
        /// </summary>
        int mLastIdx = 0;

        /// <summary>
        /// Per-bar cache indexed like the bars. Slots start null, and the list is grown to at least
        /// BarData.Count+1 entries before any pass.
        /// </summary>
        List<double?> mPrevVals = new List<double?>();

        public HIGHEST(ScriptContext context, NumValueRef fldref, NumValueRef periods)
        {
            mScriptContext = context;
            mFieldRef = fldref;
            mPeriods = periods;
        }

        public override ValueRef[] Children
        {
            get { return new ValueRef[] { mFieldRef, mPeriods }; }
        }

        public override double? GetNumValue(int index)
        {
            // Missing operands make the function return null without touching the cache or the
            // mark.
            if (mFieldRef == null || mPeriods == null)
                return null;

            // Despite its name, low is the upper end of the pass: the larger of the requested
            // index and BarData.Count. The pass therefore runs one slot past the last bar; with
            // 100 bars and index 5, low is 100.
            int low = Math.Max(index, mScriptContext.BarData.Count);

            while (mPrevVals.Count - 1 < low)
            {
                mPrevVals.Add(null);
            }

            
            // Only requests at or beyond the mark trigger work. With 100 bars, a first call at
            // index 0 computes 0..100 and leaves mLastIdx at 99, so later calls for 0..98 are
            // plain lookups.
            if (index >= mLastIdx)
            {
                try{
                    // compute
                    int minIdx = Math.Min(mLastIdx, low);
                
                    // prev carries the previous bar's window maximum within this pass only. It
                    // starts null, so the first bar of every pass does a full window scan.
                    double? prev = null;
                    // compute up to and including current bar.
                    for (int i = minIdx; i <= low; i++)
                    {
                        // The period count is read on every iteration but always at index low
                        // rather than at i, so a period series that varies by bar contributes only
                        // its value at the end of the range.
                        int? nPeriods = mPeriods.GetIntValue(low);
                        // With an unknown period count the slot is cleared and prev is reset, so
                        // the next bar rescans its whole window.
                        if (nPeriods == null){
                            mPrevVals[i] = null;
                            mLastIdx = i;
                            prev = null;
                            continue;
                        }

                        double? cur = mFieldRef.GetNumValue(i);
                        // Shortcut: a value above the previous window's maximum must be the new
                        // maximum, whatever value dropped out of the window, so no rescan is
                        // needed.
                        if (cur.HasValue && prev.HasValue && (cur.Value > prev.Value))
                        {
                            prev = cur;
                            mPrevVals[i] = prev;
                        }
                        else
                        {
                            // Otherwise the window i-nPeriods+1..i is scanned and null values are
                            // skipped; with values 5, 8, 6 and nPeriods 3 the result is 8. With
                            // nPeriods of 1 or less the inner loop does not run, and the result is
                            // the bar's own value.
                            cur = mFieldRef.GetNumValue(i);
                            for (int k = 1; k < nPeriods.Value; k++)
                            {
                                // Indices below 0 are passed to the operand unchanged; whatever
                                // comes back null there is simply skipped.
                                double? val = mFieldRef.GetNumValue(i - k);
                                if (val.HasValue)
                                {
                                    if (cur.HasValue)
                                        cur = val.Value > cur ? val.Value : cur;
                                    else
                                        cur = val.Value;
                                }
                            }
                            prev = cur;
                            mPrevVals[i] = cur;
                        }
                        // mLastIdx advances after each completed bar, so if an exception stops the
                        // loop, the next qualifying call resumes from the last completed bar.
                        mLastIdx = i;
                    }
                }catch(Exception ex){
                    // Failures are logged and swallowed; bars the loop did not reach keep whatever
                    // the cache already held.
                    Tracing.ErrorTrace("HIGHEST.GetNumValue(), Computation failed. {0}", ex);
                }
            }
            // The clamp keeps the mark inside the real bars, even though the pass ran to low, one
            // slot past the end.
            mLastIdx = Math.Max(0, Math.Min(mScriptContext.BarData.Count - 1, mLastIdx));
            // The cache was grown to cover any non-negative index, so in practice only negative
            // indices return null here.
            if (index >= mPrevVals.Count || index < 0)
                return null;
            
            return mPrevVals[index];
        }

        /// <summary>
        /// Adds the period count sampled at index 0 to the field's own aggregation: HIGH with
        /// offset -1 over 20 periods reports 1 + 20 = 21.
        /// </summary>
        public override int GetAggregation()
        {
            int? nPeriods = mPeriods.GetIntValue(0);
            return mFieldRef.GetAggregation() + (nPeriods == null ? 0 : nPeriods.Value);
        }
    }

    #endregion

    #region Data

    /// <summary>
    /// Returns the bar index itself as a number. The series and offset arguments are accepted but
    /// ignored, so the node has no children and an aggregation of 0.
    /// </summary>
    [ScriptingField]
    internal sealed class INDEX : NumValueRef
    {
        public INDEX(BarDataSeries series, NumValueRef offset)
        {
        }
        public override ValueRef[] Children
        {
            get { return new ValueRef[] { }; }
        }
        public override double? GetNumValue(int index)
        {
            return index;
        }
        public override int GetAggregation()
        {
            return 0;
        }
    }

    #endregion

    #region Numeric

    /// <summary>
    /// Carries the most recent non-null value of its operand forward by searching backward from the
    /// requested bar.
    /// </summary>
    [ScriptingFunction]
    internal sealed class LASTVAL : NumValueRef
    {
        NumValueRef mVal;
        NumValueRef mMaxPeriods;
        /// <summary>
        /// Without a period limit, the search may run all the way back to index 0.
        /// </summary>
        public LASTVAL(NumValueRef fldref){
            mVal = fldref;
            mMaxPeriods = null;
        }

        public LASTVAL(NumValueRef fldref, NumValueRef periods){
            mVal = fldref;
            mMaxPeriods = periods;
        }

        /// <summary>
        /// The period operand is listed as a child only when one was supplied.
        /// </summary>
        public override ValueRef[] Children
        {
            get { 
                if (mMaxPeriods != null)
                    return new ValueRef[] { mVal, mMaxPeriods };
                else
                    return new ValueRef[] { mVal};
            }
        }
        public override double? GetNumValue(int index)
        {
            double? sval = null;
            // startIndex is the number of extra bars to look back: by default index itself, which
            // reaches bar 0, or the period value when one is supplied.
            int startIndex = index;

            if (mMaxPeriods != null)
            {
                int? maxPeriods = mMaxPeriods.GetIntValue(index);
                if (maxPeriods == null)
                    return null;
                // The period value replaces the default range; a negative value skips the loop
                // entirely and yields null.
                startIndex = maxPeriods.Value;
            }
            
            // Tries index, index-1, down to index-startIndex and stops at the first known value;
            // at index 10 with periods 3, bars 10 to 7 are tried. When the period count exceeds
            // index, negative indices are passed to the operand.
            for (int i = 0; i <= startIndex; i++)
            {
                double? tval = mVal.GetNumValue(index-i);
                if (tval.HasValue)
                {
                    sval = tval;
                    break;
                }
            }

            return sval;
        }
        /// <summary>
        /// Only the operand's aggregation is reported; the look-back range is not added to it.
        /// </summary>
        public override int GetAggregation()
        {
            return mVal.GetAggregation();
        }
    }
    #endregion

    #region Numeric

    /// <summary>
    /// Natural logarithm at each bar. Math.Log gives negative infinity for 0 and NaN for negative
    /// input, and these pass through as values, not as null.
    /// </summary>
    [ScriptingFunction]
    internal sealed class LN : NumValueRef
    {
        NumValueRef mVal;
        public LN(NumValueRef val)
        {
            mVal = val;
        }
        public override ValueRef[] Children { get { return new ValueRef[] { mVal }; } }
        public override double? GetNumValue(int index)
        {
            double? sval = mVal.GetNumValue(index);
            if (sval != null)
                return Math.Log(sval.Value);
            return null;
        }
        public override int GetAggregation()
        {
            return mVal.GetAggregation();
        }
    }

    #endregion

    #region Data

	/// <summary>
	/// Named reference to a script-local value, resolved through the ScriptInterpreter on every
	/// access. It therefore follows whatever is bound to the id at the time of the call, not at
	/// construction.
	/// </summary>
	internal sealed class LOCALVAL : ValueRef
	{
        ScriptContext mContext;
		string mId;

        public LOCALVAL(ScriptContext context, string id)
        {
            mContext = context;
            mId = id;
        }

        /// <summary>
        /// An unbound id gives an empty child list rather than null.
        /// </summary>
        public override ValueRef[] Children
		{
			get 
			{ 
				ValueRef val = mContext.ScriptInterpreter.GetLocalValueRef(mId);
				if (val != null){
					return new ValueRef[] { val };
				}
				return new ValueRef[] { };
			}
		}

		public string ID { get { return mId; } }

		/// <summary>
		/// Reports the bound value's type, or object while the id is unbound.
		/// </summary>
		public override Type Type 
		{ 
			get 
			{ 
				ValueRef val = mContext.ScriptInterpreter.GetLocalValueRef(mId);

				if (val != null)
				{
					return val.Type;
				}
				return typeof(object); 
			}
		}

		/// <summary>
		/// An unbound id evaluates to null at every index.
		/// </summary>
		public override object GetValue(int index)
		{
			ValueRef val = mContext.ScriptInterpreter.GetLocalValueRef(mId);
			
			if (val != null){
				return val.GetValue(index);
			}
			return null;
		}
	}

	#endregion
    
	#region Data

	/// <summary>
	/// Numeric view of a local: it yields values only when the bound reference is a NumValueRef; a
	/// value of any other kind, or an unbound id, gives null.
	/// </summary>
	internal sealed class LOCALVALNUM : NumValueRef
	{
		string mId;
        ScriptContext mContext;

        public LOCALVALNUM(ScriptContext context, string id)
		{
            mContext = context;
			mId = id;
		}

		public override ValueRef[] Children
		{
			get 
			{ 
				ValueRef val = mContext.ScriptInterpreter.GetLocalValueRef(mId);
				if (val != null){
					return new ValueRef[] { val };
				}
				return new ValueRef[] { }; 
			}
		}

		public string ID { get { return mId; } }

		public override double? GetNumValue(int index)
		{
			ValueRef val = mContext.ScriptInterpreter.GetLocalValueRef(mId);

			// The type check guards the read, which goes through GetDoubleValue on the ValueRef.
			if (val != null && val is NumValueRef){
				return val.GetDoubleValue(index);
			}
			return null;
		}
        /// <summary>
        /// Aggregation follows the bound numeric value and falls back to 0 when the id is unbound
        /// or not numeric.
        /// </summary>
        public override int GetAggregation()
        {
            ValueRef val = mContext.ScriptInterpreter.GetLocalValueRef(mId);

            if (val != null && val is NumValueRef)
            {
                return ((NumValueRef)val).GetAggregation();
            }
            return 0;
        }
	}

	#endregion

	#region Data

	/// <summary>
	/// Colour counterpart of LOCALVALNUM: returns the bound ColorValueRef's colour at the index, or
	/// null when the id is unbound or bound to another kind of value.
	/// </summary>
	internal sealed class LOCALVALCOLOR : ColorValueRef
	{
		string mId;
        ScriptContext mContext;

        public LOCALVALCOLOR(ScriptContext context, string id)
		{
            mContext = context;
			mId = id;
		}

		public override ValueRef[] Children
		{
			get 
			{ 
				ValueRef val = mContext.ScriptInterpreter.GetLocalValueRef(mId);

				if (val != null){
					return new ValueRef[] { val };
				}
				return new ValueRef[] { }; 
			}
		}

		public string ID { get { return mId; } }

        public override System.Drawing.Color? GetColorValue(int index)
		{
			ValueRef val = mContext.ScriptInterpreter.GetLocalValueRef(mId);

            if (val != null && val is ColorValueRef)
            {
				return ((ColorValueRef)val).GetColorValue(index);
			}

            return null;
		}
    }
    #endregion

    #region Numeric

    /// <summary>
    /// Logarithm of mVal in the base given by mLogBase, with both read at the same index; value 8
    /// with base 2 gives 3. For invalid inputs such as base 1, Math.Log returns NaN or an infinity
    /// instead of throwing, and that result passes through as a value.
    /// </summary>
    [ScriptingFunction]
    internal sealed class LOG : NumValueRef
    {
        NumValueRef mVal;
        NumValueRef mLogBase;
        public LOG(NumValueRef val, NumValueRef logbase)
        {
            mVal = val;
            mLogBase = logbase;
        }
        public override ValueRef[] Children { get { return new ValueRef[] { mVal, mLogBase }; } }
        public override double? GetNumValue(int index)
        {
            double? sval = mVal.GetNumValue(index);
            double? base_ = mLogBase.GetNumValue(index);
            if (sval != null && base_ != null)
                return Math.Log(sval.Value, base_.Value);
            return null;
        }
        /// <summary>
        /// Takes the larger aggregation of the two operands: 5 and 2 give 5.
        /// </summary>
        public override int GetAggregation()
        {
            return Math.Max(mVal.GetAggregation(), mLogBase.GetAggregation());
        }
    }

    #endregion

    #region Numeric

    /// <summary>
    /// Base-10 logarithm with the same null handling as LN; 1000 gives 3.
    /// </summary>
    [ScriptingFunction]
    internal sealed class LOG10 : NumValueRef
    {
        NumValueRef mVal;
        public LOG10(NumValueRef val)
        {
            mVal = val;
        }
        public override ValueRef[] Children { get { return new ValueRef[] { mVal }; } }
        public override double? GetNumValue(int index)
        {
            double? sval = mVal.GetNumValue(index);
            if (sval != null)
                return Math.Log10(sval.Value);
            return null;
        }
        public override int GetAggregation()
        {
            return mVal.GetAggregation();
        }
    }

	#endregion

	#region Data

    /// <summary>
    /// Mirror of HIGH that reads each bar's Low at index plus offset, with the same range checks
    /// and the same negated-offset aggregation.
    /// </summary>
    [ScriptingField]
    internal sealed class LOW : NumValueRef
	{
        BarDataSeries mBars;
        NumValueRef mOffset;
        public LOW(BarDataSeries series, NumValueRef offset)
        {
            mBars = series;
            mOffset = offset;
        }
		public override ValueRef[] Children
		{
            get{ return new ValueRef[] { mOffset }; }
		}
		public override double? GetNumValue(int index)
		{
            int? offset = mOffset.GetIntValue(index);
            if (offset == null)
                return null;

            int shifted = offset.Value + index;
            if (shifted < 0 || shifted >= mBars.Count)
                return null;

            return mBars[shifted]?.Low;
		}
        public override int GetAggregation()
        {
            int? offset = mOffset.GetIntValue(0);
            return offset == null ? 0 : (-1 * offset.Value);
        }
	}

    #endregion

    #region Numeric

    /// <summary>
    /// Rolling minimum built the same way as HIGHEST with the comparisons reversed, including the
    /// cache, the one-past-the-end pass and the clamped high-water mark.
    /// </summary>
    [ScriptingFunction]
    internal sealed class LOWEST : NumValueRef
    {
        ScriptContext mScriptContext;
        NumValueRef mFieldRef;
        NumValueRef mPeriods;

        int mLastIdx = 0;

        List<double?> mPrevVals = new List<double?>();

        public LOWEST(ScriptContext context, NumValueRef fldref, NumValueRef periods)
        {
            mScriptContext = context;
            mFieldRef = fldref;
            mPeriods = periods;
        }

        public override ValueRef[] Children
        {
            get { return new ValueRef[] { mFieldRef, mPeriods }; }
        }

        public override double? GetNumValue(int index)
        {
            if (mFieldRef == null || mPeriods == null)
                return null;

            // As in HIGHEST, the pass runs up to the larger of index and BarData.Count.
            int low = Math.Max(index, mScriptContext.BarData.Count);
           
            while (mPrevVals.Count - 1 < low)
            {
                mPrevVals.Add(null);
            }

            if (index >= mLastIdx)
            {
                try{
                    // compute
                    int minIdx = Math.Min(mLastIdx, low);
               
                    double? prev = null;
                    // compute up to and including current bar.
                    for (int i = minIdx; i <= low; i++)
                    {
                        
                        // The period count is read at low on every iteration, not at the bar being
                        // computed.
                        int? nPeriods = mPeriods.GetIntValue(low);
                        if (nPeriods == null){
                            mPrevVals[i] = null;
                            mLastIdx = i;
                            prev = null;
                            continue;
                        }

                        double? cur = mFieldRef.GetNumValue(i);
                        // A value below the previous window's minimum is the new minimum, so the
                        // window scan is skipped.
                        if (cur.HasValue && prev.HasValue && (cur.Value < prev.Value))
                        {
                            prev = cur;
                            mPrevVals[i] = prev;
                        }
                        else
                        {
                            cur = mFieldRef.GetNumValue(i);
                            // Full scan keeping the smallest non-null value in the window: 7, 3, 9
                            // over 3 periods gives 3.
                            for (int k = 1; k < nPeriods.Value; k++)
                            {
                                double? val = mFieldRef.GetNumValue(i - k);
                                if (val.HasValue)
                                {
                                    if (cur.HasValue)
                                        cur = val.Value < cur ? val.Value : cur;
                                    else
                                        cur = val.Value;
                                }
                            }
                            prev = cur;
                            mPrevVals[i] = cur;
                        }
                        mLastIdx = i;
                    }
                }catch(Exception ex){
                    // Errors are logged and swallowed; later bars keep their earlier cached
                    // values.
                    Tracing.ErrorTrace("LOWEST.GetNumValue(), Computation failed. {0}", ex);
                }
            }
            mLastIdx = Math.Max(0, Math.Min(mScriptContext.BarData.Count - 1, mLastIdx));
            if (index >= mPrevVals.Count || index < 0)
                return null;
            
            return mPrevVals[index];
        }

        /// <summary>
        /// Field aggregation plus the period count sampled at index 0, as in HIGHEST.
        /// </summary>
        public override int GetAggregation()
        {
            int? nPeriods = mPeriods.GetIntValue(0);
            return mFieldRef.GetAggregation() + (nPeriods == null ? 0 : nPeriods.Value);
        }
    }
    #endregion

    #region Numeric

    /// <summary>
    /// Per-bar linear regression over the last periods values of mVal; the fitted acc.a for each
    /// bar is stored in mMAPrevVals.
    /// </summary>
    [ScriptingFunction]
    internal sealed class LREG : NumValueRef
    {
        ScriptContext mScriptContext;
        NumValueRef mVal;
        NumValueRef mPeriods = null;

        /// <summary>
        /// Same high-water-mark scheme as HIGHEST: bars below mLastIdx are reused, and the mark is
        /// clamped to the last bar after each call.
        /// </summary>
        int mLastIdx = 0;

        List<double?> mMAPrevVals = new List<double?>();
        List<double?> mMAPrevAccums = new List<double?>();

        public LREG(ScriptContext context, NumValueRef fldref, NumValueRef perref)
        {
            mScriptContext = context;
            mVal = fldref;
            mPeriods = perref;
        }

        public override ValueRef[] Children
        {
            get { return new ValueRef[] { mVal, mPeriods }; }
        }

        private int? GetPeriods(int index)
        {
            return mPeriods.GetIntValue(index);
        }

        public override double? GetNumValue(int index)
        {
            // Unlike HIGHEST, the cache is grown only up to the requested index, and the pass
            // stops there.
            while (mMAPrevVals.Count - 1 < index)
            {
                mMAPrevVals.Add(null);
            }

            int? periods = GetPeriods(index);
            // A missing period count returns null before any computation, leaving mLastIdx
            // unchanged.
            if (periods == null)
                return null;

            if (index >= mLastIdx) {
                // compute
                try{
                    int minIdx = Math.Min(mLastIdx, index);
                    for (int i = minIdx; i <= index; i++)
                    {
                        double? sval = mVal.GetNumValue(i);
                        // With no value at the bar itself, the slot is set to null without
                        // building a regression.
                        if (sval == null){
                            mMAPrevVals[i] = null;
                            mLastIdx = i;
                            continue;
                        }

                        // Each bar gets a fresh regression rebuilt from its whole window, and
                        // nothing is carried from bar to bar, so the cost grows with the period
                        // count times the number of bars computed.
                        LinearRegression acc = new LinearRegression();
                        int pcnt = 0;
                        for (int p = 0; p < periods.Value; p++)
                        {
                            // Points are (p, value at i-p): x is 0 at the current bar and grows
                            // going back in time, so x = 2 is two bars earlier.
                            double? dval = mVal.GetNumValue(i - p);
                            if (dval == null){ 
                                // A gap anywhere in the window voids the whole bar; the break
                                // leaves pcnt below periods, so Compute is not called.
                                mMAPrevVals[i] = null; 
                                mLastIdx = i;
                                break; 
                            }

                            acc.AddPoint(p, dval.Value);
                            pcnt++;
                        }
                        // Only a full window is fitted, and the result is used only when acc
                        // reports Computed; otherwise the slot is null.
                        if (pcnt == periods.Value)
                            acc.Compute();
                        if (acc.Computed)
                        {
                            mMAPrevVals[i] = acc.a;
                            mLastIdx = i;
                        }
                        else
                        {
                            mMAPrevVals[i] = null;
                            mLastIdx = i;
                        }
                    }

                }catch(Exception ex){
                    Tracing.ErrorTrace("LREG.GetLSMA(), Computation failed: {0}", ex);
                }
            }
            mLastIdx = Math.Max(0, Math.Min(mScriptContext.BarData.Count - 1, mLastIdx));
            if (index >= mMAPrevVals.Count || index < 0)
                return null;
            return mMAPrevVals[index];
        }

        public override int GetAggregation()
        {
            int? nPeriods = mPeriods.GetIntValue(0);
            return mVal.GetAggregation() + (nPeriods == null ? 0 : nPeriods.Value);
        }
    }
    #endregion

    #region Numeric

    /// <summary>
    /// Same windowed regression as LREG, with the points built identically, but stores acc.b for
    /// each bar instead of acc.a.
    /// </summary>
    [ScriptingFunction]
    internal sealed class LREG_SLOPE : NumValueRef
    {
        ScriptContext mScriptContext;
        NumValueRef mVal;
        NumValueRef mPeriods = null;

        int mLastIdx = 0;

        List<double?> mMAPrevVals = new List<double?>();
        List<double?> mMAPrevAccums = new List<double?>();

        public LREG_SLOPE(ScriptContext context, NumValueRef fldref, NumValueRef perref)
        {
            mScriptContext = context;
            mVal = fldref;
            mPeriods = perref;
        }

        public override ValueRef[] Children
        {
            get { return new ValueRef[] { mVal, mPeriods }; }
        }

        private int? GetPeriods(int index)
        {
            return mPeriods.GetIntValue(index);
        }

        public override double? GetNumValue(int index)
        {
            while (mMAPrevVals.Count - 1 < index)
            {
                mMAPrevVals.Add(null);
            }

            int? periods = GetPeriods(index);
            if (periods == null)
                return null;

            if (index >= mLastIdx) {
                // compute
                try{
                    int minIdx = Math.Min(mLastIdx, index);
                    for (int i = minIdx; i <= index; i++)
                    {
                        double? sval = mVal.GetNumValue(i);
                        if (sval == null){
                            mMAPrevVals[i] = null;
                            mLastIdx = i;
                            continue;
                        }

                        LinearRegression acc = new LinearRegression();
                        int pcnt = 0;
                        for (int p = 0; p < periods.Value; p++)
                        {
                            double? dval = mVal.GetNumValue(i - p);
                            if (dval == null){ 
                                mMAPrevVals[i] = null; 
                                mLastIdx = i;
                                break; 
                            }

                            acc.AddPoint(p, dval.Value);
                            pcnt++;
                        }
                        if (pcnt == periods.Value)
                            acc.Compute();
                        if (acc.Computed)
                        {
                            // This is the only step that differs from LREG: the bar's result is
                            // acc.b.
                            mMAPrevVals[i] = acc.b;
                            mLastIdx = i;
                        }
                        else
                        {
                            mMAPrevVals[i] = null;
                            mLastIdx = i;
                        }
                    }

                }catch(Exception ex){
                    Tracing.ErrorTrace("LREG_SLOPE.GetLSMA(), Computation failed: {0}", ex);
                }
            }
            mLastIdx = Math.Max(0, Math.Min(mScriptContext.BarData.Count - 1, mLastIdx));
            if (index >= mMAPrevVals.Count || index < 0)
                return null;
            return mMAPrevVals[index];
        }

        /// <summary>
        /// Operand aggregation plus the period count sampled at index 0, matching LREG.
        /// </summary>
        public override int GetAggregation()
        {
            int? nPeriods = mPeriods.GetIntValue(0);
            return mVal.GetAggregation() + (nPeriods == null ? 0 : nPeriods.Value);
        }
    }
    #endregion

    #region boolean

    /// <summary>
    /// Numeric less-than: LT(a, b) yields a &lt; b at each bar and null when either side is
    /// missing.
    /// </summary>
    internal sealed class LT : BoolValueRef
    {
        NumValueRef mRVal;
        NumValueRef mLVal;

        /// <summary>
        /// Non-numeric or null operands are logged and replaced by NumValue.Empty on both sides.
        /// </summary>
        public LT(ValueRef rval, ValueRef lval)
        {
            mRVal = rval as NumValueRef;
            mLVal = lval as NumValueRef;
            if (mRVal == null || mLVal == null) {
                Tracing.ErrorTrace("LT(), Invalid parameters (expecting numeric values), rval: {0}, lval: {1}",
                   rval != null ? rval.GetType().Name : "<null>",
                   lval != null ? lval.GetType().Name : "<null>"
                   );
                mRVal = NumValue.Empty;
                mLVal = NumValue.Empty;
            }
        }

        public override ValueRef[] Children
        {
            get { return new ValueRef[] { mRVal, mLVal }; }
        }

        public override bool? GetBoolValue(int index)
        {
            // Rejected operands count as equal, so less-than reports false.
            if (mRVal == NumValue.Empty && mLVal == NumValue.Empty)
                return false;

            double? lval = mRVal.GetNumValue(index);
            double? rval = mLVal.GetNumValue(index);
            if (lval != null && rval != null)
                return mRVal.GetNumValue(index) < mLVal.GetNumValue(index);

            return null;
        }
    }

    #endregion

    #region boolean

    /// <summary>
    /// Numeric less-or-equal: LTE(a, b) yields a &lt;= b at each bar, or null when either side is
    /// missing.
    /// </summary>
    internal sealed class LTE : BoolValueRef
    {
        NumValueRef mRVal;
        NumValueRef mLVal;

        public LTE(ValueRef rval, ValueRef lval)
        {
            mRVal = rval as NumValueRef;
            mLVal = lval as NumValueRef;
            if (mRVal == null || mLVal == null) {
                Tracing.ErrorTrace("LTE(), Invalid parameters (expecting numeric values), rval: {0}, lval: {1}",
                   rval != null ? rval.GetType().Name : "<null>",
                   lval != null ? lval.GetType().Name : "<null>"
                   );
                mRVal = NumValue.Empty;
                mLVal = NumValue.Empty;
            }
        }

        public override ValueRef[] Children
        {
            get { return new ValueRef[] { mRVal, mLVal }; }
        }

        public override bool? GetBoolValue(int index)
        {
            // Rejected operands count as equal, so less-or-equal reports true.
            if (mRVal == NumValue.Empty && mLVal == NumValue.Empty)
                return true;

            double? lval = mRVal.GetNumValue(index);
            double? rval = mLVal.GetNumValue(index);
            if (lval != null && rval != null)
                return mRVal.GetNumValue(index) <= mLVal.GetNumValue(index);

            return null;
        }
    }

	#endregion

    #region Data

    /// <summary>
    /// Returns the Description of the market attached to the bar at index plus offset, read from
    /// the bar's Tag. An out-of-range shift, a null bar or a tag that is not an IMarket all give
    /// null.
    /// </summary>
    [ScriptingField]
    internal sealed class MARKETDESCRIPTION : ValueRef
    {
        BarDataSeries mBars;
        NumValueRef mOffset;
        public MARKETDESCRIPTION(BarDataSeries series, NumValueRef offset)
        {
            mBars = series;
            mOffset = offset;
        }
        public override ValueRef[] Children
        {
            get { return new ValueRef[] { mOffset }; }
        }
        /// <summary>
        /// Reports string as the value type for every bar, independent of the data.
        /// </summary>
        public override Type Type
        {
            get { return typeof(string); }
        }

        public override object GetValue(int index)
        {
            int? offset = mOffset.GetIntValue(index);
            if (offset == null)
                return null;

            int shifted = offset.Value + index;
            if (shifted < 0 || shifted >= mBars.Count)
                return null;

            IBarDataPoint dataPoint = mBars[shifted];
            if (dataPoint == null)
                return null;

            // The as cast turns a tag of any other type into null instead of throwing.
            IMarket dataPointTag = dataPoint.Tag as IMarket;
            return dataPointTag?.Description;
        }
    }

    #endregion


    #region Data

    /// <summary>
    /// Same offset lookup and null handling as MARKETDESCRIPTION, but returns the attached market's
    /// MarketID.
    /// </summary>
    [ScriptingField]
    internal sealed class MARKETID : ValueRef
    {
        BarDataSeries mBars;
        NumValueRef mOffset;
        public MARKETID(BarDataSeries series, NumValueRef offset)
        {
            mBars = series;
            mOffset = offset;
        }
        public override ValueRef[] Children
        {
            get { return new ValueRef[] { mOffset }; }
        }
        public override Type Type
        {
            get { return typeof(string); }
        }

        public override object GetValue(int index)
        {
            int? offset = mOffset.GetIntValue(index);
            if (offset == null)
                return null;

            int shifted = offset.Value + index;
            if (shifted < 0 || shifted >= mBars.Count)
                return null;

            IBarDataPoint dataPoint = mBars[shifted];
            if (dataPoint == null)
                return null;

            IMarket dataPointTag = dataPoint.Tag as IMarket;
            return dataPointTag?.MarketID;
        }
    }

    #endregion
}
