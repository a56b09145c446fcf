/*
 * Abstract base for account-position studies: it asks for no preceding intervals, never requests
 * additional data, and passes its constructor arguments to Study with an empty final string.
 */
namespace DALLEDEX.T4Chart.Studies.AccountPosition
{
    internal abstract class AccountPositionStudy : Study
    {
        public AccountPositionStudy(ChartPanel chart, BarInterval interval, DALLEDEX.T4Chart.MarketData.IMarket market, string restoreID)
            : base(chart, interval, market, restoreID, string.Empty)
        {
        }

        public override int PreceedingIntervals
        {
            get { return 0; }
        }

        public override bool NeedsAdditionalData()
        {
            return false;
        }
    }
}
