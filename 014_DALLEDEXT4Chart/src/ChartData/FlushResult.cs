/*
 * Holds a forward DateTime and a double tick range together, both fixed once by the constructor.
 */
#region

using System;
using DALLEDEX.T4Grid.Types;

#endregion

namespace DALLEDEX.T4Chart.ChartData {
    internal sealed class FlushResult {
        public readonly DateTime DateTimeFwd;
        public readonly Range<double> TickRange;

        /// <summary>
        /// Arguments are stored as given, without any validation.
        /// </summary>
        public FlushResult(DateTime dtfwd, Range<double> tickrng) {
            DateTimeFwd = dtfwd;
            TickRange = tickrng;
        }
    }
}
