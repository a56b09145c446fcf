/*
 * Overlays a market's settlement prices as a line on the price chart and also exposes the same
 * settlements as a data source. A static constructor builds one data definition that all instances
 * share. Each instance re-raises the base class's underlying-data updates through its own
 * DataSourceUpdated event. It sizes the value axis from the settlements inside a time range and
 * draws them with a round-capped pen. The summary shows the settlement nearest the hovered bar's
 * close time, or the last settlement.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Xml;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies {
  [Study(StudyId, StudyTitle,
    StudyType.Overlay,
    StudyCategory.Overlay,
    Description = "Plot of settlement prices overlaid over the price bars.",
    Enabled = true)]
  [Configurable("Settlement Study", "Displays settlement prices for a market.", UserDefaults = true)]
  sealed class SettlementStudy : Study, IConfigurable2, IConfigurable, IDataProvider {
    private const String StudyTitle = "Settlement Study",
                         StudyId = "SETTL";
    private static readonly DataDefinition DataDef;

    static SettlementStudy() {
      DataDef = new DataDefinition("Settlement", typeof(Settlement));
      // This shared field has an empty format string, while mSettlField formats values with four
      // decimals.
      DataDef.AddDataField(new DataField<Settlement, Double>("Settlement", v => v.Price, true, "", true, true));
    }

    private SessionTimeRange mSessionTimeRange = new SessionTimeRange();

    [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.",
      CustomGroup = "Summaries")]
    [DefaultValue(true)]
    public Boolean DisplaySummary { get; set; } = true;

    [PropertyConfig("Display Settlement Value", "Display the settlement value.", CustomGroup = "Summaries")]
    [DefaultValue(true)]
    public Boolean DisplaySettlementSummary { get; set; } = true;

    private DataField<Settlement, Double> mSettlField = new DataField<Settlement, Double>(
      "SETTL", v => v.Price, true, "{0:N4}", true, true);

    public SettlementStudy(ChartPanel panel,
                           BarInterval interval,
                           IMarket market,
                           String restoreID) : base(panel, interval, market, restoreID, StudyId) {
      // Without this forwarding, consumers that use the study as an IDataProvider would not be
      // told when settlements change.
      UnderlyingDataUpdated += (sender, e) => OnDataSourceUpdated(e);
    }

    private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e) {
      if (DataSourceUpdated != null) {
        // A subscriber's exception is traced here rather than passed back into the base class's
        // update path.
        try {
          DataSourceUpdated(this, e);
        }
        catch (Exception ex) {
          Tracing.ErrorTrace("SettlementStudy.OnDataSourceUpdated(),"
                             + " Event handler raised an unhandled exception: {0}", ex);
        }
      }
    }

    [PropertyConfig("Custom Label", "Custom label for this study.")]
    [DefaultValue(StudyId)]
    [DefaultOverridable(false)]
    public String Label {
      get { return CustomLabel; }
      set {
        // Only an empty string falls back to StudyId; null is stored as given. The change is then
        // announced through OnConfigChanged.
        if (value == String.Empty)
          value = StudyId;
        CustomLabel = value;
        OnConfigChanged();
      }
    }

    [PropertyConfig("Line Color", "The color to the lines of this study.")]
    [DefaultValue(typeof(Color), "DarkOrange")]
    public Color LineColor {
      get { return mLineColor; }
      // Unlike Label, this setter does not call OnConfigChanged. The new color is first used when
      // DrawChartPlot next builds its pen.
      set { mLineColor = value; }
    }

    [PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 0, MaxValue = 7)]
    [DefaultValue(2)]
    public Int32 LineThickness {
      get { return mLineThickness; }
      set { mLineThickness = value; }
    }

    private Color mLineColor = Color.DarkOrange;
    private Int32 mLineThickness = 2;

    public override String Id => UniqueId.ToString();

    public override String StudyName => Label;

    protected override Summary GetSummary(DateTime time) {
      if (!DisplaySummary)
        return Summary.Empty;

      DataSeries<Settlement> settlements = BarData.Settlements;
      // With no settlements, or with the value hidden, the summary shows only the label and line
      // color.
      if (settlements.Count == 0 || !DisplaySettlementSummary)
        return new Summary(SummaryIcon.Line, StudyName, LineColor);

      Settlement s;
      IBarDataPoint currentBar = BarData.GetNearestBar(time);
      // For example, hovering over a bar picks the settlement nearest that bar's close time. A
      // time of DateTime.MaxValue, or no nearby bar, picks the last settlement.
      if (time != DateTime.MaxValue && currentBar != null)
        s = settlements.GetNearestItem(currentBar.CloseTime);
      else
        s = settlements.GetLastItem();

      // The price is formatted by the market, not by mSettlField's format string.
      String priceString = Market.PriceToDisplay(s.Price);
      return new Summary(SummaryIcon.Line, String.Format("{0}  {1}", StudyName, priceString), LineColor);
    }

    public override StudyPosition DefaultPosition => StudyPosition.Overlay;

    public override IValueScale CreateValueScale() {
      throw new NotSupportedException(
        "Overlay studies do not support creating value scales. They should always be secondary studies.");
    }

    public override Range<Double> GetScaleValueRange(TimeRange range) {
      if (range.IsEmpty)
        return Range<Double>.Empty;

      DataSeries<Settlement> settlements = BarData.Settlements;

      var r = Range<Double>.Empty;
      // OpenClosed excludes a settlement stamped exactly at the range start and includes one at
      // the end. If no settlement falls in the range, the result stays Empty.
      foreach (Settlement s in settlements.PointsBetween(range, RangeType.OpenClosed))
        r = r.Expanded(s.Price);
      return r;
    }

    public override TimeRange GetTimeRange() {
      return BarData.Settlements.SeriesTimeRange;
    }

    public override Int32 PreceedingIntervals => 0;

    /// <summary>
    /// Nothing is computed; every value is read directly from BarData.Settlements.
    /// </summary>
    protected override void OnUpdateStudy() {}

    protected override void OnRecomputeStudy() {}

    public override void Paint(PaintArgs p) {
      DrawChartPlot(p);
    }

    protected override void OnResetStudy() {}

    private void DrawChartPlot(PaintArgs p) {
      // Clearing the hit cache on a buffered paint keeps hit regions from an earlier draw from
      // surviving.
      if (p.IsBuffered) ClearHitCache();

      if (p.PlotRange.IsEmpty) return;

      // Restoring in finally undoes any graphics changes made while drawing, even when drawing
      // throws. Exceptions are only traced.
      GraphicsState state = p.Graphics.Save();
      try {
        using (var disposables = new DisposableCollection()) {
          var ribbonPen = new Pen(mLineColor, mLineThickness);
          ribbonPen.EndCap = LineCap.Round;
          // The pen is disposed when the using block ends.
          disposables.Add(ribbonPen);

          this.DrawLinePlot(p, ribbonPen, BarData.Settlements, mSettlField, 0);
        }
      }
      catch (Exception e) {
        Tracing.ErrorTrace("SettlementStudy.DrawChartPlot(), Exception during rendering: {0}", e.ToString());
      }
      finally {
        p.Graphics.Restore(state);
      }
    }

    #region IConfigurable Members

    public String ObjectName => this.StudyName;

    public String ObjectId => this.Id;

    public new String Category => Panel.Category;

    public IConfigCategory ConfigCategory => new SimpleConfigCategory(UniqueId, StudyName);

    /// <summary>
    /// Returning false hides no property.
    /// </summary>
    public new Boolean FilterProperty(String propertyname) => false;

    public new Boolean IsEnabled(String propertyname) {
      // The settlement-value option can be edited only while DisplaySummary is on. All other
      // properties defer to the base rule.
      if (propertyname == "DisplaySettlementSummary")
        return DisplaySummary;
      return IsPropertyEnabled(propertyname);
    }

    #endregion

    #region IDataProvider Members

    public DataDefinition DataDefinition => DataDef;

    public IDataSource Data => BarData.Settlements;

    public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

    #endregion
  }
}
