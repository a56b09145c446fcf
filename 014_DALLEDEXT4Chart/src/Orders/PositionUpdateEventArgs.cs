/*
 * Immutable event data reporting a position's side (flat, long or short) together with its average
 * fill price, both set once in the constructor.
 */
using System;

namespace DALLEDEX.T4Chart.Orders
{
    public class PositionUpdateEventArgs : EventArgs
    {
        public enum PositionSide
        {
            Flat,
            Long,
            Short
        }

        #region Data
        public readonly PositionSide Side;
        public readonly double AverageFillPrice;
        #endregion

        #region Construction
        public PositionUpdateEventArgs(PositionSide side, double avgfillprc)
        {
            Side = side;
            AverageFillPrice = avgfillprc;
        }
        #endregion
    }
}
