/*
 * Declares a chart study: an IComputed, disposable object attached to a chart, panel, market and
 * bar data series. It reports which update kind it needs and performs updates, recomputes and
 * resets. It supplies its own value scale, time range, value range, summaries and hit testing, and
 * it paints itself.
 */
namespace DALLEDEX.T4Chart.Studies {
    using System;
    using System.Collections.Generic;
    using System.ComponentModel.Composition;
    using System.Drawing;
    using System.Windows.Forms;
    using System.Xml.Serialization;
    using DALLEDEX.T4Chart.ChartData;
    using DALLEDEX.T4Chart.DataProvider;
    using DALLEDEX.T4Chart.Scales;
    using DALLEDEX.T4Chart.UserObjects;
    using DALLEDEX.T4Chart.Util;
    using DALLEDEX.T4Grid.Types;

    /// <summary>
    /// UnderlyingDataUpdated uses the same args type as the data provider events.
    /// </summary>
    interface IStudy : IDisposable, IComputed {
        event EventHandler<DataSeriesUpdatedEventArgs> UnderlyingDataUpdated;
        string Id { get; }
        ChartPanel Panel { get;  }
        StudyPosition DefaultPosition { get; }
        TradeChart Chart { get; }
        BarInterval BarInterval {get; set;}
        DALLEDEX.T4Chart.MarketData.IMarket Market { get; }
        BarDataSeries BarData { get; }
        string CustomLabel { get; set; }
        /// <summary>
        /// IndependentBarInterval and SetInterval work alongside the BarInterval property.
        /// </summary>
        bool IndependentBarInterval { get; }
        int PreceedingIntervals { get; }
        string StudyName { get; }
        /// <summary>
        /// UpdateRequired returns a StudyUpdateType of None, Update or ReCompute, matching
        /// UpdateStudy and RecomputeStudy.
        /// </summary>
        StudyUpdateType UpdateRequired { get; }
        IValueScale CreateValueScale();
        IEnumerable<Summary> GetNotifications();
        /// <summary>
        /// Value range over a given time range, used for scaling.
        /// </summary>
        Range<double> GetScaleValueRange(TimeRange range);
        TimeRange GetTimeRange();
        bool HitTest(Point pt);
        bool NeedsAdditionalData();
        void Paint(PaintArgs p);
        /// <summary>
        /// Summaries at a time and an optional value, with a flag to force no vertical.
        /// </summary>
        List<Summary> GetSummaries(DateTime time, double? value, bool forceNoVertical);
        void UpdateStudy();
        void RecomputeStudy();
        void ResetStudy();
        void SetInterval(BarInterval intvl);
        /// <summary>
        /// Registers an IObjectRegion, the hit-test region type from Util.
        /// </summary>
        void RegisterObjectRegion(IObjectRegion reg);
    }

}
