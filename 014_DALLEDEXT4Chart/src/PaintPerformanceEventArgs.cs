/*
 * Reports how long a paint took, in milliseconds as a decimal, and whether that paint was
 * buffered; both values are read-only.
 */
using System;

namespace DALLEDEX.T4Chart {
    public class PaintPerformanceEventArgs : EventArgs {
        decimal mPaintMSecs;
        bool mBuffered;

        internal PaintPerformanceEventArgs(decimal msec, bool buffered) {
            mPaintMSecs = msec;
            mBuffered = buffered;
        }

        public decimal PaintMSecs {
            get { return mPaintMSecs; }
        }

        public bool Buffered {
            get { return mBuffered; }
        }
    }
}
