/*
 * Event arguments naming which kind of portfolio change occurred: an open position, a working
 * order or a trade.
 */
using System;

namespace DALLEDEX.T4Spreader {
    public class PortfolioChangedEventArgs : EventArgs {
        public enum ChangeType {
            OpenPosition,
            WorkingOrder,
            Trade
        }
        public readonly ChangeType _Type;

        public PortfolioChangedEventArgs(ChangeType type) {
            _Type = type;
        }
    }

}
