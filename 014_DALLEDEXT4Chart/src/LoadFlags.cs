/*
 * Holds load state; InitialLoadTime defaults to DateTime.MaxValue, and ToString formats both
 * fields for display.
 */
using System;

namespace DALLEDEX.T4Chart {
    internal sealed class LoadFlags {

        public override string ToString() {
            return String.Format("IncrLoad: {0}, InitialLoadTime: {1:MM/dd/yyyy HH:mm:ss}", IncrLoad, InitialLoadTime);
        }

        public bool IncrLoad = false;
        public DateTime InitialLoadTime = DateTime.MaxValue;
    }
}
