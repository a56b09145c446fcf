namespace DALLEDEX.T4Chart.ChartData.DataInspection {
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.IO;
    using System.Linq;
    using System.Text;
    using System.Windows.Forms;
    using DALLEDEX.T4Chart.MarketData;
    using DALLEDEX.T4Grid;
    using DALLEDEX.T4Grid.Configuration;
    using DALLEDEX.T4Grid.Types;

    /// <summary>
    /// Fills the chart data window's grid with the bars of one study (its market's bars, and for
    /// a study other than the price bars its values at each bar), and exports what it shows.
    /// Bar columns carry no Tag; study columns carry a ColumnTag naming the study.
    /// </summary>
    public class DataInspectionGridController {
        /// <summary>
        /// Marks a grid column as one of a study's values.
        /// </summary>
        public class ColumnTag {
            public ColumnTag(string studyId) { StudyID = studyId; }
            public string StudyID { get; }
        }

        private readonly TradeChart mChart;
        private readonly T4Grid mGrid;
        private MarketStudy mCurrentStudy;
        private DataGridPriceDisplayType mPriceFormat = DataGridPriceDisplayType.Price;

        internal DataInspectionGridController(TradeChart chart, T4Grid grid) {
            mChart = chart;
            mGrid = grid;
            mCurrentStudy = chart.Studies.Count > 0 ? chart.Studies[0] : null;
            Refresh();
        }

        /// <summary>
        /// The study whose bars and values are shown.
        /// </summary>
        public MarketStudy CurrentStudy {
            get { return mCurrentStudy; }
            set { mCurrentStudy = value; Refresh(); }
        }

        /// <summary>
        /// How the bars' prices are written: as prices, as counts of ticks, or as cash values.
        /// </summary>
        public DataGridPriceDisplayType PriceFormat {
            get { return mPriceFormat; }
            set { mPriceFormat = value; Refresh(); }
        }

        /// <summary>
        /// Rebuilds the columns and rows from the current study.
        /// </summary>
        public void Refresh() {
            mGrid.BeginUpdate();
            try {
                mGrid.ClearRows();
                mGrid.ClearColumns();
                string[] barCaptions = { "Time", "Open", "High", "Low", "Close", "Volume" };
                for (int i = 0; i < barCaptions.Length; i++)
                    mGrid.AddColumn(new GridColumn(barCaptions[i], barCaptions[i], i, FormatType.String, string.Empty, true, 80));

                if (mCurrentStudy == null) return;
                var bars = mCurrentStudy.Study.BarData;
                if (bars == null || bars.IsEmpty) return;
                IMarket market = bars.Market ?? mCurrentStudy.Study.Market;

                var rows = new List<object[]>();
                var studyCaptions = new List<string>();
                for (int b = 0; b < bars.Count; b++) {
                    IBarDataPoint bar = bars[b];
                    var values = new List<object> {
                        bar.Time.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture),
                        FormatPrice(market, bar.Open), FormatPrice(market, bar.High),
                        FormatPrice(market, bar.Low), FormatPrice(market, bar.Close),
                        bar.Volume.ToString(CultureInfo.InvariantCulture)
                    };
                    if (!mCurrentStudy.IsPriceBarsStudy) {
                        var sums = mCurrentStudy.Study.GetSummaries(bar.Time, null, false);
                        for (int s = 0; s < sums.Count; s++) {
                            string caption, value;
                            SplitSummary(sums[s].SummaryText, s, out caption, out value);
                            if (s >= studyCaptions.Count) studyCaptions.Add(caption);
                            values.Add(value);
                        }
                    }
                    rows.Add(values.ToArray());
                }

                for (int s = 0; s < studyCaptions.Count; s++) {
                    var col = new GridColumn("Study" + s, studyCaptions[s], barCaptions.Length + s, FormatType.String, string.Empty, true, 80);
                    col.Tag = new ColumnTag(mCurrentStudy.StudyID);
                    mGrid.AddColumn(col);
                }
                int width = barCaptions.Length + studyCaptions.Count;
                foreach (var row in rows) {
                    var full = new object[width];
                    Array.Copy(row, full, Math.Min(row.Length, width));
                    for (int i = row.Length; i < width; i++) full[i] = string.Empty;
                    mGrid.AddRow(full);
                }
            } finally {
                // an asynchronous grid holds the rows until it is flushed
                mGrid.CommitChanges();
                mGrid.EndUpdate();
            }
        }

        /// <summary>
        /// Copies the shown columns of every row (or only the selected rows) to the clipboard as
        /// tab-separated text with a header line.
        /// </summary>
        public void ExportToClipboard(bool selectedOnly) {
            var dao = new DataObject();
            dao.SetText(GetText(selectedOnly, "\t"), TextDataFormat.Text);
            Clipboard.SetDataObject(dao, true, 3, 100);
        }

        /// <summary>
        /// Writes the shown columns to a file: comma-separated for a .csv name, tab-separated
        /// otherwise.
        /// </summary>
        public void ExportToFile(string path, bool selectedOnly) {
            string sep = string.Equals(Path.GetExtension(path), ".csv", StringComparison.OrdinalIgnoreCase) ? "," : "\t";
            File.WriteAllText(path, GetText(selectedOnly, sep));
        }

        private string GetText(bool selectedOnly, string sep) {
            var cols = mGrid.Columns.Where(c => c.Visible).ToList();
            var sb = new StringBuilder();
            sb.AppendLine(string.Join(sep, cols.Select(c => Quote(c.Caption, sep))));
            IEnumerable<GridRow> rows = selectedOnly ? (IEnumerable<GridRow>)mGrid.SelectedRows() : mGrid.Rows;
            foreach (var row in rows)
                sb.AppendLine(string.Join(sep, cols.Select(c => Quote(row.GetCellDisplayValue(c), sep))));
            return sb.ToString();
        }

        private static string Quote(string text, string sep) {
            text = text ?? string.Empty;
            if (sep == "," && (text.Contains(",") || text.Contains("\"")))
                return "\"" + text.Replace("\"", "\"\"") + "\"";
            return text;
        }

        private string FormatPrice(IMarket market, double price) {
            if (market == null) return price.ToString(CultureInfo.InvariantCulture);
            switch (mPriceFormat) {
                case DataGridPriceDisplayType.Ticks:
                    return market.PriceFromPrice(price).Increments.ToString(CultureInfo.InvariantCulture);
                case DataGridPriceDisplayType.Cash:
                    return market.PriceToCash(price).ToString("N2", CultureInfo.InvariantCulture);
                default:
                    return market.PriceToDisplay(price);
            }
        }

        /// <summary>
        /// A study's summary reads "name: value"; a summary without a colon is a caption alone.
        /// </summary>
        private static void SplitSummary(string text, int index, out string caption, out string value) {
            text = text ?? string.Empty;
            int colon = text.LastIndexOf(':');
            if (colon < 0) {
                caption = text.Length > 0 ? text : "Value " + (index + 1);
                value = string.Empty;
            } else {
                caption = text.Substring(0, colon).Trim();
                value = text.Substring(colon + 1).Trim();
            }
        }
    }

    /// <summary>
    /// The chart's data window asks its chart for the grid controller.
    /// </summary>
    public static class DataInspectionExtensions {
        public static DataInspectionGridController GetDataInspectionGridController(this TradeChart chart, T4Grid grid) {
            return new DataInspectionGridController(chart, grid);
        }
    }
}
