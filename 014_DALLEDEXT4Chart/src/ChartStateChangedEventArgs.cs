using System;

namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// Carries the chart's new state to ChartStateChanged handlers.
    /// </summary>
    public class ChartStateChangedEventArgs : EventArgs
    {
        public ChartStateChangedEventArgs(ChartState state)
        {
            State = state;
        }

        public ChartState State { get; }
    }
}
