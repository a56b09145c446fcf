/*
 * Event data holding a DateTime for the earliest visible time and a committed flag, both fixed
 * once the constructor sets them.
 */
using System;

namespace DALLEDEX.T4Chart.Scales
{
    internal class TimeScaleExpandedEventArgs : EventArgs
    {
        public readonly DateTime EarliestVisibleTime;
        public readonly bool Committed;
        
        public TimeScaleExpandedEventArgs(DateTime visibletime, bool committed)
        {
            EarliestVisibleTime = visibletime;
            Committed = committed;
        }
    }
}
