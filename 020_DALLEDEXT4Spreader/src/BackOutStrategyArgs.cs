/*
 * Event data for a back-out of a strategy order. It carries which leg event caused the back-out,
 * what stage the back-out has reached, the synthetic ID, the strategy Order and a numeric tag.
 * Every field is readonly and is set once by one of the two constructors.
 */
using System;
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Spreader
{
    public class BackOutStrategyArgs:EventArgs
    {
        // Backout status possibilities
        public enum BackoutExecutionState
        {
            Started,
            Ended,
            InProgress,
            Aborted,
            Undetermined
        }

        public enum BackoutType
        {
            LegRejection,
            LegCancel,
            LegBust,
            LegExpired
        }

        public readonly string _SyntheticID;
        public readonly BackoutType _Type;
        public readonly BackoutExecutionState _ExecutionState;
        public readonly long _Tag;
        public readonly Order _StrategyOrder;

        public BackOutStrategyArgs(BackoutType peType, BackoutExecutionState peExecutionState, string psSyntheticID, Order poStrategyOrder)
        {
            _Type = peType;
            _ExecutionState = peExecutionState;
            _SyntheticID = psSyntheticID;
            _StrategyOrder = poStrategyOrder;
            // The shorter constructor sets the tag to 0, so handlers cannot tell it apart from an
            // explicit tag of 0.
            _Tag = 0;
        }

        public BackOutStrategyArgs(BackoutType peType, BackoutExecutionState peExecutionState, string psSyntheticID, Order poStrategyOrder, long psTag)
        {
            _Type = peType;
            _ExecutionState = peExecutionState;
            _SyntheticID = psSyntheticID;
            _StrategyOrder = poStrategyOrder;
            _Tag = psTag;
        }
    }
}
