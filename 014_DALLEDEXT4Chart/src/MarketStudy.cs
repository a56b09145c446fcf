namespace DALLEDEX.T4Chart {
    using System;
    using DALLEDEX.T4Chart.Studies;

    /// <summary>
    /// A chart study that has been added to a TradeChart.
    /// </summary>
    public class MarketStudy {
        /// <summary>
        /// Wraps an IStudy so the host can work with it without seeing the internal study types.
        /// </summary>
        internal MarketStudy(TradeChart chart, IStudy study) {
            Chart = chart;
            Study = study;
        }

        /// <summary>
        /// The chart that this market study was added to.
        /// </summary>
        public TradeChart Chart { get; }

        /// <summary>
        /// A user-editable label for the market study.
        /// </summary>
        public string Label {
            // The getter returns StudyName and the setter writes CustomLabel, so a value that is
            // set may not read back unchanged.
            get { return Study.StudyName; }
            set {
                Study.CustomLabel = value;
                // Raises the chart's config-changed notification so that a renamed label is picked
                // up.
                Chart.OnChartConfigChanged();
            }
        }

        /// <summary>
        /// A unique identifier for the study, for use by the host.
        /// </summary>
        public string StudyID {
            get {
                return Study.Id;
            }
        }

        /// <summary>
        /// Returns true if this market study is a price bars study.
        /// </summary>
        public bool IsPriceBarsStudy {
            get {
                return Study is BarStudy;
            }
        }

        /// <summary>
        /// The bar interval setting for this study.
        /// </summary>
        public BarInterval BarInterval {
            get {
                return Study.BarInterval;
            }
            set {
                // Unlike Label, this setter does not raise the chart's config-changed
                // notification.
                Study.BarInterval = value;
            }
        }

        /// <summary>
        /// The icon for this study.
        /// </summary>
        public System.Drawing.Image Icon {
            get {
                // Takes the icon from the first summary. With no summaries it falls back to
                // Summary.Empty, so this never returns on a missing summary.
                var sums = Study.GetSummaries(DateTime.MaxValue, null, false);
                if (sums.Count > 0)
                    return Studies.Summary.GetIcon(sums[0].IconType, sums[0].Color1, Chart.DisplayProperties.ClassicTheme, new System.Drawing.Size());
                else
                    return Studies.Summary.GetIcon(Studies.Summary.Empty.IconType, Studies.Summary.Empty.Color1, Chart.DisplayProperties.ClassicTheme, new System.Drawing.Size());
            }
        }

        internal IStudy Study { get; }
    }
}
