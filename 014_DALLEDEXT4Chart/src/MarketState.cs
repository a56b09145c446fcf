/*
 * Market session states: Open, Closed, PreOpenClosed or Undefined.
 */
namespace DALLEDEX.T4Chart
{
    public enum MarketState
    {
        #region Values

        Open,
        Closed,
        PreOpenClosed,
        Undefined

        #endregion
    }
}
