/*
 * Disposes a set of objects together: Add skips null, and Dispose empties the list afterward, so a
 * repeated Dispose call does nothing.
 */
using System;
using System.Collections.Generic;

namespace DALLEDEX.T4Chart {
    public sealed class DisposableCollection : IDisposable {
        List<IDisposable> mDisposeList = new List<IDisposable>();

        public DisposableCollection() { }

        public void Add(IDisposable item) {
            if (item != null) mDisposeList.Add(item);
        }

        #region IDisposable Members

        public void Dispose() {
            try {
                // An exception from any item ends the loop; it is traced, not rethrown, and the
                // finally block still clears the list.
                foreach (IDisposable toDisp in mDisposeList) toDisp.Dispose();
            } catch (Exception ex) {
                Tracing.ErrorTrace("DisposableCollection.Dispose(), Error: {0}", ex);
            } finally {
                try {
                    mDisposeList.Clear();
                } catch { /* ignore */ }
            }
        }

        #endregion
    }
}
