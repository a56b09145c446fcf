/*
 * Reads a script-local value, named by its id, at an offset from the current bar so that a script
 * can use earlier values of that local. The local is looked up through the script interpreter on
 * every evaluation rather than held. Results are stored per bar index in a list that grows to
 * cover the highest index requested. A set of computed indexes and a last-referenced index decide
 * whether a stored result is reused or computed again.
 */
using System;
using System.Collections.Generic;

namespace DALLEDEX.T4Chart.Scripting
{
    namespace expressions
    {
        internal sealed class REF : NumValueRef
        {
            ScriptContext mContext;
            string mId;
            NumValueRef mOffset;

            /// <summary>
            /// Most recent index computed. Indexes at or above it are always computed again, and it
            /// is clamped to the last bar after every call.
            /// </summary>
            private int mLastIndexReferrenced = 0;
            /// <summary>
            /// Stored result per bar index. It is null until computed, and stays null when the
            /// local or the target bar has no value.
            /// </summary>
            private List<double?> mPrevVals = new List<double?>();
            /// <summary>
            /// Only its keys matter: an index present here already has a result stored in
            /// mPrevVals.
            /// </summary>
            Dictionary<int, double?> mCached = new Dictionary<int, double?>();


            public REF(ScriptContext context, string id, NumValueRef offset)
            {
                mContext = context;
                mId = id;
                mOffset = offset;
            }

            public override ValueRef[] Children
            {
                get 
                {
                    // The local value ref is listed as a child only while the interpreter resolves
                    // the id, so the children can differ before and after the local is defined.
                    var l = mContext.ScriptInterpreter.GetLocalValueRef(mId);
                    if (l != null)
                    {
                        return new ValueRef[] {
                            l
                            , mOffset
                         }
                        ;
                    }
                    else
                        return new ValueRef[] {
                            mOffset
                         }
                        ;
                }
            }
            public string ID { get { return mId; } }
            public NumValueRef Offset { get { return mOffset; } }
            public override double? GetNumValue(int index)
            {
                while (mPrevVals.Count - 1 < index)
                {
                    mPrevVals.Add(null); //just prefill with nulls
                }

                // Computes when the index is at or beyond the last computed one, or has never been
                // computed. Older indexes that are already stored return the stored value.
                if (index >= mLastIndexReferrenced || !mCached.ContainsKey(index))
                {
                    double? result = null;
                    var off = mOffset.GetIntValue(index);
                    if (off.HasValue)
                    {
                        // Only zero or negative offsets are followed, so a reference looks back
                        // and never forward; a positive offset leaves the result null. For
                        // example, offset -2 at index 10 reads the local at index 8, while offset
                        // -2 at index 1 targets -1 and gives null.
                        if (off.Value <= 0)
                        {
                            if (off.Value + index >= 0)
                            {
                                int i = off.Value + index;
                                var vr =  mContext.ScriptInterpreter.GetLocalValueRef(mId);
                                if (vr != null)
                                {
                                    result = vr.GetDoubleValue(i);
                                }
                            }
                        }
                    }
                    // A negative index is never stored, so it is never cached and falls through to
                    // the null return below.
                    if (index >= 0 && index < mPrevVals.Count)
                    {
                        mPrevVals[index] = result;
                        mCached[index] = null;
                        mLastIndexReferrenced = index;
                    }
                }

                // Keeps the marker from pointing past the last bar, so after the bar count shrinks
                // the newest existing bar is computed again.
                mLastIndexReferrenced = Math.Min( mContext.BarData.Count - 1, mLastIndexReferrenced);

                if (index >= mPrevVals.Count || index < 0)
                    return null;
                else
                    return mPrevVals[index];
            }
            /// <summary>
            /// Returns the offset read at index 0, or zero when the offset has no value.
            /// </summary>
            public override int GetAggregation()
            {
                var i = mOffset.GetIntValue(0);
                return (i.HasValue ? i.Value : 0);
            }
        }
    }
}
