using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.ChartData
{
    /// <summary>
    /// A box column in a point and figure chart.
    /// </summary>
    internal interface IPointAndFigureDataPoint : IBarDataPoint
    {
        /// <summary>Returns the price range of the box.</summary>
        Range<double> BoxRange { get; }
        /// <summary>Returns whether the value is an up or down box.</summary>
        PointAndFigureDataPoint.BoxDirection Direction { get; }

        /// <summary>T4GC 6.2 - Checks the futre values and determines if the PAFDP is one step back.</summary>
        /// <remarks>Specifically, determines if the PandF UpDirection is broken on next bar close</remarks>
        bool OneStepBack { get; }

    }
}
