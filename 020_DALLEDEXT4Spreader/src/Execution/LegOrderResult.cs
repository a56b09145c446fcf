/*
 * Records one leg order's outcome and the time it happened. Both values are fixed by the
 * constructor and exposed only through read-only properties, so a result cannot change afterwards.
 */
using System;
using DALLEDEX.T4Spreader.Defintion;

namespace DALLEDEX.T4Spreader.Execution
{

    internal class LegOrderResult
    {
        public enum Result { Rejected, Cancelled, Filled, Submitted }

        private DateTime mTime;
        private LegOrderResult.Result mResult;
        public LegOrderResult(DateTime time, LegOrderResult.Result result)
        {
            mTime = time;
            mResult = result;
        }
        public DateTime Time { get { return mTime; } }
        public LegOrderResult.Result OrderResult { get { return mResult; } }
    }
}
