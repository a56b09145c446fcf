/*
 * Computes pivot-point support and resistance levels from earlier bars of the study's own bar
 * series and draws them as horizontal lines over the price chart. A recompute clears the stored
 * levels and error notes. It then turns the chosen method into one evaluation function per level:
 * parsed text formulas, or hand-written delegates for the Demark method, plus optional midpoint
 * functions. Next it walks the bars and stores one set of levels per bar. Incremental updates
 * restart that walk from the last stored bar. Painting, summaries and the data-provider interface
 * all read that one stored series, showing either only the newest set across the plot or every set
 * as steps.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Text;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart.Studies.PivotPointScript;

namespace DALLEDEX.T4Chart.Studies
{
    /// <summary>
    /// Registers the study under the id PIVPT as a price overlay and makes it configurable with
    /// user defaults; the property attributes below describe each setting, and FilterProperty and
    /// IsEnabled decide which settings are offered or enabled at a given moment.
    /// </summary>
    [StudyAttribute("PIVPT", "Pivot Points", StudyType.Overlay, StudyCategory.Overlay, Description = "Displays support and resistance levels on the chart; derived by calculating the numerical average of high, low and closing prices.", Enabled = true)]
    [Configurable("Pivot Points", "Displays support and resistance levels.", UserDefaults = true)]
    class PivotPointStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        #region Pivot Point internal classes

        /// <summary>
        /// Method read by OnRecomputeStudy. HLC carries a developer user-level attribute and uses
        /// the raw high, close and low of the source bar as R1, PP and S1. Custom lets each level
        /// pick its own formula through the per-level selectors.
        /// </summary>
        public enum ComputationMethod
        {
            [Description("H-C-L (DEV)")]
            [UserLevel(ConfigUserLevel.Developer)]
            HLC,                        // H-C-L
            [Description("Floor (Classic)")]
            Floor,                      // Standard (Floor)
            [Description(".Floor (+0.3 S1/R1)")]
            Floor2,                        // Alternative version of Floor
            [Description("Woodie")]
            Woodie,                     // Woodie
            [Description("Camarilla")]
            Camarilla,                  // Camarilla
            [Description("Demark")]
            Demark,                     // Demark
            [Description("Fibonacci")]
            Fibonacci,                  // Fibonacci
            [Description("Custom Defined")]
            Custom
        };

        /// <summary>
        /// In this and the eight level enums below, each Description text is the formula itself.
        /// GetEnumFormula strips leading dots and hands the rest to the expression parser. A
        /// description that is only a dot trims to an empty string, which GetPPComputation turns
        /// into no function, so that level is absent for that method. The Custom and None members
        /// are not parsed, because the Custom branch of OnRecomputeStudy substitutes the user's
        /// text or an empty string for them.
        /// </summary>
        public enum PPFormulas
        {
            [Description("(H + L + C)/3")]
            Floor,
            [Description("(H + L + (2 * O[1])) / 4")]
            Woodie,
            /// <summary>
            /// After the leading dot is trimmed this is the same text as the Floor pivot, so
            /// Camarilla and Fibonacci use the Floor pivot point.
            /// </summary>
            [Description(".(H + L + C) / 3")]
            Camarilla,
            /// <summary>
            /// The Demark levels are not built from these descriptions; OnRecomputeStudy supplies
            /// its own delegates for R1, PP and S1 when Demark is chosen.
            /// </summary>
            [Description(".")]
            Demark,
            [Description(".(H + L + C) / 3")]
            Fibonacci,
            [Description("Custom")]
            Custom,
            [Description("<None>")]
            None
        };

        /// <summary>
        /// Only Woodie and Camarilla define an R4. For Floor, Demark and Fibonacci the trimmed
        /// description is empty, so even with four support/resistance levels requested those
        /// methods draw no R4 line.
        /// </summary>
        public enum R4Formulas
        {
            [Description(".")]
            Floor,
            [Description("PP + (RANGE * 3)")]
            Woodie,
            [Description("CLOSE + (RANGE * 1.1 / 2)")]
            Camarilla,
            [Description(".")]
            Demark,
            [Description(".")]
            Fibonacci,
            [Description("Custom")]
            Custom,
            [Description("<None>")]
            None
        };

        public enum R3Formulas
        {
            [Description("H + (2 * (PP - L))")]
            Floor,
            [Description(".H + (2 * (PP - L))")]
            Woodie,
            [Description("C + (RANGE * 1.1 / 4)")]
            Camarilla,
            [Description(".")]
            Demark,
            [Description("PP + RANGE")]
            Fibonacci,
            [Description("Custom")]
            Custom,
            [Description("<None>")]
            None
        };

        public enum R2Formulas
        {
            [Description("PP + RANGE")]
            Floor,
            [Description(".PP + RANGE")]
            Woodie,
            [Description("C + (RANGE * 1.1 / 6)")]
            Camarilla,
            [Description(".")]
            Demark,
            [Description("PP + (0.618 * RANGE)")]
            Fibonacci,
            [Description("Custom")]
            Custom,
            [Description("<None>")]
            None
        };

        public enum R1Formulas
        {
            [Description("2 * PP - L")]
            Floor,
            [Description(".2 * PP - L")]
            Woodie,
            [Description("C + (RANGE * 1.1 / 12)")]
            Camarilla,
            [Description(".")]
            Demark,
            [Description("PP + (0.382 * RANGE)")]
            Fibonacci,
            [Description("Custom")]
            Custom,
            [Description("<None>")]
            None
        };

        /// <summary>
        /// Support formulas mirror the resistance ones around PP. With H=110, L=100, C=105 the
        /// Floor pivot is (110+100+105)/3 = 105, R1 = 2*105-100 = 110 and S1 = 2*105-110 = 100.
        /// </summary>
        public enum S1Formulas
        {
            [Description("2 * PP - H")]
            Floor,
            [Description(".2 * PP - H")]
            Woodie,
            [Description("C - (RANGE * 1.1 / 12)")]
            Camarilla,
            [Description(".")]
            Demark,
            [Description("PP - (0.382 * RANGE)")]
            Fibonacci,
            [Description("Custom")]
            Custom,
            [Description("<None>")]
            None
        };

        public enum S2Formulas
        {
            [Description("PP - Range")]
            Floor,
            [Description(".PP - RANGE")]
            Woodie,
            [Description("C - (RANGE * 1.1 / 6)")]
            Camarilla,
            [Description(".")]
            Demark,
            [Description("PP - (0.618 * RANGE)")]
            Fibonacci,
            [Description("Custom")]
            Custom,
            [Description("<None>")]
            None
        };

        public enum S3Formulas
        {
            [Description("L - (2 * (High - PP))")]
            Floor,
            [Description(".L - (2 * (H - PP))")]
            Woodie,
            [Description("CLOSE - (RANGE * 1.1 / 4)")]
            Camarilla,
            [Description(".")]
            Demark,
            [Description("PP - RANGE")]
            Fibonacci,
            [Description("Custom")]
            Custom,
            [Description("<None>")]
            None
        };

        /// <summary>
        /// As with R4, only Woodie and Camarilla yield an S4 line; the other fixed methods trim to
        /// an empty formula here.
        /// </summary>
        public enum S4Formulas
        {
            [Description(".")]
            Floor,
            [Description("PP - (RANGE * 3)")]
            Woodie,
            [Description("CLOSE - (RANGE * 1.1 / 2)")]
            Camarilla,
            [Description(".")]
            Demark,
            [Description(".")]
            Fibonacci,
            [Description("Custom")]
            Custom,
            [Description("<None>")]
            None
        };

        /// <summary>
        /// Identifies each stored level. DisplaySummaryValue maps the nine named ids to their
        /// summary switches and returns false for Mid, so midpoint lines do not appear in
        /// summaries.
        /// </summary>
        public enum PPLineID
        {
            R4,
            R3,
            R2,
            R1,
            PP,
            S1,
            S2,
            S3,
            S4,
            Mid
        };

        /// <summary>
        /// The fixed methods place each midpoint that fraction of the way from the inner level
        /// toward the outer one. With PP=105 and R1=110, Mid03 gives 106.5, Mid05 gives 107.5 and
        /// Mid06 gives 108. Custom instead parses the eight midpoint formula properties.
        /// </summary>
        public enum MidComputationMethod
        {
            [Description("0.3 S/R")]
            Mid03,      // Fixed 0.3 levels between S/Rx and S/(Rx + 1)
            [Description("0.5 S/R")]
            Mid05,      // Fixed 0.5 levels between S/Rx and S/(Rx + 1)
            [Description("0.6 S/R")]
            Mid06,      // Fixed 0.6 levels between S/Rx and S/(Rx + 1)
            [Description("Custom Defined")]
            Custom      // Custom defined levels between S/Rx and S/(Rx + 1)
        }

        /// <summary>
        /// Chooses which edge of the plot PaintLabel anchors the price tag to in the newest-only
        /// drawing; the historical drawing passes Right regardless of this setting.
        /// </summary>
        public enum LabelPosition
        {
            Left,
            Right
        }

        /// <summary>
        /// One computed level for one bar. Color and thickness are copied in at computation time,
        /// which is why the color and thickness setters recompute the study instead of only
        /// repainting.
        /// </summary>
        private class PivPoint
        {
            public readonly PPLineID LineID;
            public readonly string Label;
            public readonly double Value;
            public readonly Color Color;
            public readonly int LineThickness;

            public PivPoint(PPLineID lineID, string label, double val, Color color, int linethickness)
            {
                this.LineID = lineID;
                this.Label = label;
                this.Value = val;
                this.Color = color;
                this.LineThickness = linethickness;
            }
        }

        /// <summary>
        /// The set of levels stored for one bar, timestamped with the bar time or, at day level and
        /// above, its trade date. DataIndex is the bar's index in the study's bar series, which
        /// OnUpdateStudy uses to restart computation from this bar.
        /// </summary>
        private class PIVValue : IDataPointValue
        {
            private readonly DateTime mTime;
            public readonly PivPoint[] Points;
            public readonly int DataIndex;

            public PIVValue(DateTime time, PivPoint[] pivpts, int idx)
            {
                mTime = time;
                Points = pivpts;
                DataIndex = idx;
            }

            /// <summary>
            /// Scalar view used by the published data field: the PP level if present, else the
            /// first stored level, else 0. ComputeStudy stores only sets with at least one point,
            /// so the 0 case does not come from it.
            /// </summary>
            public double Value
            {
                get
                {
                    foreach (PivPoint pp in Points)
                        if (pp.Label == "PP")
                            return pp.Value;
                    return Points.Length > 0 ? Points[0].Value : 0;
                }
            }

            public DateTime Time { get { return mTime; } }
            #region IDataSourceValue Members
            /// <summary>
            /// The untyped data-source value is the whole object, so consumers of the series get
            /// every level of the set rather than only the scalar.
            /// </summary>
            object IDataSourceValue.Value { get { return this; } }
            #endregion

        }

        #endregion

        #region Private fields
        /// <summary>
        /// How many bars back the levels are taken from, 0 to 100 by its configuration range. With
        /// 1 each bar shows the levels of the bar before it; with 0 each bar is evaluated against
        /// itself.
        /// </summary>
        private int mBarsBack = 1;
        /// <summary>
        /// Switches painting, summaries and the reported time range between the newest set only and
        /// the full history of sets.
        /// </summary>
        private bool mDisplayHistoricalValues = false;

        /// <summary>
        /// Master switch for GetSummaries; IsEnabled disables the layout and per-level summary
        /// options while it is off.
        /// </summary>
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup="Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Arrange Vertically", "Whether to display the summaries vertically or on a single line.", CustomGroup="Summaries")]
        [DefaultValue(true)]
        public bool ArrangeSummariesVertically { get; set; } = true;

        /// <summary>
        /// The per-level summary switches are read through DisplaySummaryValue and only decide
        /// which values appear in summaries; the lines on the chart are drawn regardless.
        /// </summary>
        [PropertyConfig("Display R4 Value", "Display the R4 value.", CustomGroup="Summaries")]
        [DefaultValue(true)]
        public bool DisplayR4Summary { get; set; } = true;

        [PropertyConfig("Display R3 Value", "Display the R3 value.", CustomGroup="Summaries")]
        [DefaultValue(true)]
        public bool DisplayR3Summary { get; set; } = true;

        [PropertyConfig("Display R2 Value", "Display the R2 value.", CustomGroup="Summaries")]
        [DefaultValue(true)]
        public bool DisplayR2Summary { get; set; } = true;

        [PropertyConfig("Display R1 Value", "Display the R1 value.", CustomGroup="Summaries")]
        [DefaultValue(true)]
        public bool DisplayR1Summary { get; set; } = true;

        [PropertyConfig("Display PP Value", "Display the pivot point value.", CustomGroup="Summaries")]
        [DefaultValue(true)]
        public bool DisplayPPSummary { get; set; } = true;

        [PropertyConfig("Display S1 Value", "Display the S1 value.", CustomGroup="Summaries")]
        [DefaultValue(true)]
        public bool DisplayS1Summary { get; set; } = true;

        [PropertyConfig("Display S2 Value", "Display the S2 value.", CustomGroup="Summaries")]
        [DefaultValue(true)]
        public bool DisplayS2Summary { get; set; } = true;

        [PropertyConfig("Display S3 Value", "Display the S3 value.", CustomGroup="Summaries")]
        [DefaultValue(true)]
        public bool DisplayS3Summary { get; set; } = true;

        [PropertyConfig("Display S4 Value", "Display the S4 value.", CustomGroup="Summaries")]
        [DefaultValue(true)]
        public bool DisplayS4Summary { get; set; } = true;

        /// <summary>
        /// Defaults to Floor; the Computation setter keeps Floor2 out of this field.
        /// </summary>
        private ComputationMethod mMethod = ComputationMethod.Floor;
        /// <summary>
        /// Number of resistance/support pairs computed, 0 to 4. Level k covers Rk and Sk; 0 still
        /// leaves the PP line.
        /// </summary>
        private int mSuppResLevels = 2;
        private int mLineThickness = 1;
        private bool mDisplayLabels = true;
        private LabelPosition mLabelPosition = LabelPosition.Right;

        /// <summary>
        /// When false, OnRecomputeStudy clears every midpoint function and ComputeStudy adds no
        /// midpoint lines.
        /// </summary>
        private bool mDisplayMidpoints = false;
        /// <summary>
        /// Number of midpoint pairs. Level 1 gives PP/R1 and PP/S1; level 4 reaches R3/R4 and
        /// S3/S4.
        /// </summary>
        private int mMidLevels = 2;
        private MidComputationMethod mMidMethod = MidComputationMethod.Mid05;
        private string mMidR34CustomFormula = String.Empty;
        private string mMidR23CustomFormula = String.Empty;
        private string mMidR12CustomFormula = String.Empty;
        /// <summary>
        /// Only the PP/R1 and PP/S1 custom midpoint formulas start non-empty; the other six default
        /// to empty and yield no line until text is entered.
        /// </summary>
        private string mMidR01CustomFormula = "PP + ((R1 - PP) * 0.30)";
        private string mMidS01CustomFormula = "PP - ((PP - S1) * 0.30)";
        private string mMidS12CustomFormula = String.Empty;
        private string mMidS23CustomFormula = String.Empty;
        private string mMidS34CustomFormula = String.Empty;
        private Color mMidLineColor = Color.DarkGray;
        private int mMidLineThickness = 1;

        /// <summary>
        /// Each level's selector and custom text are read only when the method is Custom; the
        /// colors apply to every method. R4 and S4 start as None, the rest as Floor.
        /// </summary>
        private R4Formulas mR4Formula = R4Formulas.None;
        private string mR4CustomFormula = String.Empty;
        private Color mR4LineColor = Color.DarkGreen;
        private R3Formulas mR3Formula = R3Formulas.Floor;
        private string mR3CustomFormula = String.Empty;
        private Color mR3LineColor = Color.DarkGreen;
        private R2Formulas mR2Formula = R2Formulas.Floor;
        private string mR2CustomFormula = String.Empty;
        private Color mR2LineColor = Color.DarkGreen;
        private R1Formulas mR1Formula = R1Formulas.Floor;
        private string mR1CustomFormula = String.Empty;
        private Color mR1LineColor = Color.DarkGreen;
        private PPFormulas mPPFormula = PPFormulas.Floor;
        private string mPPCustomFormula = String.Empty;
        private Color mPPLineColor = Color.Blue;
        private S1Formulas mS1Formula = S1Formulas.Floor;
        private string mS1CustomFormula = String.Empty;
        private Color mS1LineColor = Color.DarkOrange;
        private S2Formulas mS2Formula = S2Formulas.Floor;
        private string mS2CustomFormula = String.Empty;
        private Color mS2LineColor = Color.DarkOrange;
        private S3Formulas mS3Formula = S3Formulas.Floor;
        private string mS3CustomFormula = String.Empty;
        private Color mS3LineColor = Color.DarkOrange;
        private S4Formulas mS4Formula = S4Formulas.None;
        private string mS4CustomFormula = String.Empty;
        private Color mS4LineColor = Color.DarkOrange;

        /// <summary>
        /// Level functions built by OnRecomputeStudy; a null entry means the level is not drawn.
        /// ComputeStudy also sets an entry to null after it fails once, so the rest of that pass
        /// skips it until the next recompute rebuilds it.
        /// </summary>
        private Func<PPContext, double?> r4 = null;
        private Func<PPContext, double?> r3 = null;
        private Func<PPContext, double?> r2 = null;
        private Func<PPContext, double?> r1 = null;
        private Func<PPContext, double?> pp = null;
        private Func<PPContext, double?> s1 = null;
        private Func<PPContext, double?> s2 = null;
        private Func<PPContext, double?> s3 = null;
        private Func<PPContext, double?> s4 = null;
        /// <summary>
        /// Midpoint functions. The fixed-fraction ones read the level fields above each time they
        /// run, so a level nulled after a failure makes the midpoint delegates next to it return
        /// null as well.
        /// </summary>
        private Func<PPContext, double?> mr34 = null;
        private Func<PPContext, double?> mr23 = null;
        private Func<PPContext, double?> mr12 = null;
        private Func<PPContext, double?> mr01 = null;
        private Func<PPContext, double?> ms01 = null;
        private Func<PPContext, double?> ms12 = null;
        private Func<PPContext, double?> ms23 = null;
        private Func<PPContext, double?> ms34 = null;

        /// <summary>
        /// Stored level sets, one per bar that produced any level; its update event is relayed
        /// through DataSourceUpdated by the handler wired in the constructor.
        /// </summary>
        private DataSeries<PIVValue> mData = new DataSeries<PIVValue>();
        /// <summary>
        /// Error lines shown through GetNotifications, filled by parse and evaluation failures and
        /// cleared only by OnRecomputeStudy.
        /// </summary>
        private List<Summary> mErrorNotifications = new List<Summary>();

        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        #endregion

        /// <summary>
        /// The base study is created on one-day bars whatever interval the caller passes; BarSize
        /// changes the interval afterwards.
        /// </summary>
        public PivotPointStudy(ChartPanel chart, BarInterval interval, DALLEDEX.T4Chart.MarketData.IMarket market, string restoreID)
            : base(chart, new BarInterval(ChartType.Bar, ChartInterval.Day, 1, 0d), market, restoreID, "PIVPT")
        {
            mData.DataSourceUpdated += new EventHandler<DataSeriesUpdatedEventArgs>((sender, e) => OnDataSourceUpdated(e));
        }

        /// <summary>
        /// Raises this study's DataSourceUpdated; an exception from any subscriber is traced
        /// instead of being thrown back into the series update.
        /// </summary>
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("PivotPointStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
        }

        #region Configuration Properties


        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("PIVPT")]
        [DefaultOverridable(false)]
        public string Label
        {
            get { return CustomLabel; }
            set
            {
                // An empty label falls back to the study id PIVPT, which StudyName and every
                // summary line then show.
                if (value == string.Empty)
                    value = "PIVPT";
                CustomLabel = value;
                OnConfigChanged();
            }
        }

        [RequiresRole(UserRole.Standard)]
        [PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = true)]
        [DefaultOverridable(true)]
        public BarInterval BarSize
        {
            // Writes straight to the base interval; unlike the other setters, this one does not
            // call RecomputeStudy or OnConfigChanged itself.
            get { return this.BarInterval; }
            set
            {
                this.BarInterval = value;
            }
        }

        [PropertyConfig("Bars Back", "Study will be based on the bar back this number of intervals. For exmaple if the interval is 1 day and this value is set to 1, the daily bar of the previous trade day will be used.", MinValue = 0, MaxValue = 100)]
        [DefaultValue(1)]
        [DefaultOverridable(true)]
        public int BarsBack
        {
            get { return mBarsBack; }
            set
            {
                // Recomputes only when the value actually changes but always notifies
                // configuration listeners; every formula, level count and midpoint setter below
                // follows the same pattern.
                bool doupdate = mBarsBack != value;
                mBarsBack = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("Display Historical Values", "Whether to display the historical pivot point values on the chart or not.")]
        [DefaultValue(false)]
        [DefaultOverridable(true)]
        public bool DisplayHistoricalValues
        {
            get { return mDisplayHistoricalValues; }
            set
            {
                // No recompute: ComputeStudy stores every bar's levels either way, and only Paint,
                // GetSummaries, GetTimeRange and FilterProperty read this flag.
                mDisplayHistoricalValues = value;
            }
        }

        [PropertyConfig("Method", "Which method to use in computing the pivot points.")]
        [DefaultValue(ComputationMethod.Floor)]
        [DefaultOverridable(true)]
        public ComputationMethod Computation
        {
            get { return mMethod; }
            set
            {
                // Floor2 is never stored. It is turned into Floor with one level of 0.3 midpoints,
                // so the getter never returns Floor2. This branch always recomputes and notifies
                // the configuration.
                if (value == ComputationMethod.Floor2)
                {
                    mMethod = ComputationMethod.Floor;
                    mDisplayMidpoints = true;
                    mMidLevels = 1;
                    mMidMethod = MidComputationMethod.Mid03;
                    RecomputeStudy();
                    OnConfigChanged();
                }
                else
                {
                    // Any other value, Custom included, is stored as given. A change rebuilds all
                    // level functions in OnRecomputeStudy, which also clears stored data and error
                    // notes.
                    bool doupdate = mMethod != value;
                    mMethod = value;
                    if (doupdate)
                        RecomputeStudy();
                    OnConfigChanged();
                }
            }
        }

        [PropertyConfig("Support/Resistance Levels", "The number of support/resistance levels to display.", 0, MinValue = 0, MaxValue = 4)]
        [DefaultValue(2)]
        public int SupportResistanceLevels
        {
            get { return mSuppResLevels; }
            set
            {
                bool doupdate = mSuppResLevels != value;
                mSuppResLevels = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        // R4 stuff
        [PropertyConfig("R4 Formula", "The formula to use for the 4th resistance line.")]
        [DefaultValue(R4Formulas.None)]
        [DefaultOverridable(true)]  
        public R4Formulas R4Formula
        {
            get { return mR4Formula; }
            set
            {
                bool doupdate = mR4Formula != value;
                mR4Formula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        /// <summary>
        /// This text is parsed only while Computation is Custom and R4Formula is Custom; a parse
        /// error appears as a red notification naming R4, and the other custom formula properties
        /// behave the same for their levels.
        /// </summary>
        [PropertyConfig("R4 Custom Formula", "The custom formula to use for the 4th resistance line.", CustomEditor = "PPExpressionEditor")]
        [DefaultValue("")]
        [DefaultOverridable(true)]
        public string R4CustomFormula
        {
            get { return mR4CustomFormula; }
            set
            {
                bool doupdate = mR4CustomFormula != value;
                mR4CustomFormula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("R4 Line Color", "The color of the fourth resistance line.")]
        [DefaultValue(typeof(Color), "DarkGreen")]
        [DefaultOverridable(true)]
        public Color R4LineColor
        {
            get { return mR4LineColor; }
            // A color change always recomputes, even for the same color, because each stored
            // PivPoint carries its own color. No OnConfigChanged is raised here; the other level
            // color setters work the same way.
            set { mR4LineColor = value; RecomputeStudy(); }
        }

        // R3 stuff
        [PropertyConfig("R3 Formula", "The formula to use for the 3rd resistance line.")]
        [DefaultValue(R3Formulas.Floor)]
        [DefaultOverridable(true)]
        public R3Formulas R3Formula
        {
            get { return mR3Formula; }
            set
            {
                bool doupdate = mR3Formula != value;
                mR3Formula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("R3 Custom Formula", "The custom formula to use for the 3rd resistance line.", CustomEditor = "PPExpressionEditor")]
        [DefaultValue("")]
        [DefaultOverridable(true)]
        public string R3CustomFormula
        {
            get { return mR3CustomFormula; }
            set
            {
                bool doupdate = mR3CustomFormula != value;
                mR3CustomFormula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("R3 Line Color", "The color of the third resistance line.")]
        [DefaultValue(typeof(Color), "DarkGreen")]
        [DefaultOverridable(true)]
        public Color R3LineColor
        {
            get { return mR3LineColor; }
            set { mR3LineColor = value; RecomputeStudy(); }
        }

        // R2 stuff
        [PropertyConfig("R2 Formula", "The formula to use for the 2nd resistance line.")]
        [DefaultValue(R2Formulas.Floor)]
        [DefaultOverridable(true)]
        public R2Formulas R2Formula
        {
            get { return mR2Formula; }
            set
            {
                bool doupdate = mR2Formula != value;
                mR2Formula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("R2 Custom Formula", "The custom formula to use for the 2nd resistance line.", CustomEditor = "PPExpressionEditor")]
        [DefaultValue("")]
        [DefaultOverridable(true)]
        public string R2CustomFormula
        {
            get { return mR2CustomFormula; }
            set
            {
                bool doupdate = mR2CustomFormula != value;
                mR2CustomFormula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("R2 Line Color", "The color of the second resistance line.")]
        [DefaultValue(typeof(Color), "DarkGreen")]
        [DefaultOverridable(true)]
        public Color R2LineColor
        {
            get { return mR2LineColor; }
            set { mR2LineColor = value; RecomputeStudy(); }
        }

        // R1 stuff
        [PropertyConfig("R1 Formula", "The formula to use for the 1st resistance line.")]
        [DefaultValue(R1Formulas.Floor)]
        [DefaultOverridable(true)]
        public R1Formulas R1Formula
        {
            get { return mR1Formula; }
            set
            {
                bool doupdate = mR1Formula != value;
                mR1Formula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("R1 Custom Formula", "The custom formula to use for the 1st resistance line.", CustomEditor = "PPExpressionEditor")]
        [DefaultValue("")]
        [DefaultOverridable(true)]
        public string R1CustomFormula
        {
            get { return mR1CustomFormula; }
            set
            {
                bool doupdate = mR1CustomFormula != value;
                mR1CustomFormula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("R1 Line Color", "The color of the first resistance line.")]
        [DefaultValue(typeof(Color), "DarkGreen")]
        [DefaultOverridable(true)]
        public Color R1LineColor
        {
            get { return mR1LineColor; }
            set { mR1LineColor = value; RecomputeStudy(); }
        }

        // PP stuff
        [PropertyConfig("PP Formula", "The formula to use for the pivot point.")]
        [DefaultValue(PPFormulas.Floor)]
        [DefaultOverridable(true)]
        public PPFormulas PPFormula
        {
            get { return mPPFormula; }
            set
            {
                bool doupdate = mPPFormula != value;
                mPPFormula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("PP Custom Formula", "The custom formula to use for the pivot point.", CustomEditor = "PPExpressionEditor")]
        [DefaultValue("")]
        [DefaultOverridable(true)]
        public string PPCustomFormula
        {
            get { return mPPCustomFormula; }
            set
            {
                bool doupdate = mPPCustomFormula != value;
                mPPCustomFormula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("Pivot Point Line Color", "The color of the pivot point line.")]
        [DefaultValue(typeof(Color), "Blue")]
        [DefaultOverridable(true)]
        public Color PPLineColor
        {
            get { return mPPLineColor; }
            set { mPPLineColor = value; RecomputeStudy(); }
        }

        // S1 stuff
        [PropertyConfig("S1 Formula", "The formula to use for the 1st support line.")]
        [DefaultValue(S1Formulas.Floor)]
        [DefaultOverridable(true)]
        public S1Formulas S1Formula
        {
            get { return mS1Formula; }
            set
            {
                bool doupdate = mS1Formula != value;
                mS1Formula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("S1 Custom Formula", "The custom formula to use for the 1st support line.", CustomEditor = "PPExpressionEditor")]
        [DefaultValue("")]
        [DefaultOverridable(true)]
        public string S1CustomFormula
        {
            get { return mS1CustomFormula; }
            set
            {
                bool doupdate = mS1CustomFormula != value;
                mS1CustomFormula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("S1 Line Color", "The color of the first support line.")]
        [DefaultValue(typeof(Color), "DarkOrange")]
        [DefaultOverridable(true)]
        public Color S1LineColor
        {
            get { return mS1LineColor; }
            set { mS1LineColor = value; RecomputeStudy(); }
        }

        // S2 stuff
        [PropertyConfig("S2 Formula", "The formula to use for the 2nd support line.")]
        [DefaultValue(S2Formulas.Floor)]
        [DefaultOverridable(true)]
        public S2Formulas S2Formula
        {
            get { return mS2Formula; }
            set
            {
                bool doupdate = mS2Formula != value;
                mS2Formula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("S2 Custom Formula", "The custom formula to use for the 2nd support line.", CustomEditor = "PPExpressionEditor")]
        [DefaultValue("")]
        [DefaultOverridable(true)]
        public string S2CustomFormula
        {
            get { return mS2CustomFormula; }
            set
            {
                bool doupdate = mS2CustomFormula != value;
                mS2CustomFormula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("S2 Line Color", "The color of the second support line.")]
        [DefaultValue(typeof(Color), "DarkOrange")]
        [DefaultOverridable(true)]
        public Color S2LineColor
        {
            get { return mS2LineColor; }
            set { mS2LineColor = value; RecomputeStudy(); }
        }

        // S3 stuff
        [PropertyConfig("S3 Formula", "The formula to use for the 3rd support line.")]
        [DefaultValue(S3Formulas.Floor)]
        [DefaultOverridable(true)]
        public S3Formulas S3Formula
        {
            get { return mS3Formula; }
            set
            {
                bool doupdate = mS3Formula != value;
                mS3Formula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("S3 Custom Formula", "The custom formula to use for the 3rd support line.", CustomEditor = "PPExpressionEditor")]
        [DefaultValue("")]
        [DefaultOverridable(true)]
        public string S3CustomFormula
        {
            get { return mS3CustomFormula; }
            set
            {
                bool doupdate = mS3CustomFormula != value;
                mS3CustomFormula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("S3 Line Color", "The color of the third support line.")]
        [DefaultValue(typeof(Color), "DarkOrange")]
        [DefaultOverridable(true)]
        public Color S3LineColor
        {
            get { return mS3LineColor; }
            set { mS3LineColor = value; RecomputeStudy(); }
        }

        // S4 stuff
        [PropertyConfig("S4 Formula", "The formula to use for the 4th support line.")]
        [DefaultValue(S4Formulas.None)]
        [DefaultOverridable(true)]
        public S4Formulas S4Formula
        {
            get { return mS4Formula; }
            set
            {
                bool doupdate = mS4Formula != value;
                mS4Formula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("S4 Custom Formula", "The custom formula to use for the 4th support line.", CustomEditor = "PPExpressionEditor")]
        [DefaultValue("")]
        [DefaultOverridable(true)]
        public string S4CustomFormula
        {
            get { return mS4CustomFormula; }
            set
            {
                bool doupdate = mS4CustomFormula != value;
                mS4CustomFormula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("S4 Line Color", "The color of the fourth support line.")]
        [DefaultValue(typeof(Color), "DarkOrange")]
        [DefaultOverridable(true)]
        public Color S4LineColor
        {
            get { return mS4LineColor; }
            set { mS4LineColor = value; RecomputeStudy(); }
        }

        [PropertyConfig("Line Thickness", "The thickness of the lines.", MinValue = 1, MaxValue = 11)]
        [DefaultValue(1)]
        [DefaultOverridable(true)]
        public int LineThickness
        {
            get { return mLineThickness; }
            set
            {
                // Thickness is copied into every level PivPoint (midpoints use MidLineThickness
                // instead), so this setter recomputes on every assignment.
                mLineThickness = value;
                RecomputeStudy();
            }
        }

        [PropertyConfig("Display Price Labels", "Whether to disply the price labels or hide them.")]
        [DefaultValue(true)]
        [DefaultOverridable(true)]
        public bool DisplayPriceLabels
        {
            get { return mDisplayLabels; }
            set
            {
                mDisplayLabels = value;
                // don't need to regen data for this
            }
        }

        [PropertyConfig("Price Label Position", "Where to paint the price labels, or whether to hide them.")]
        [DefaultValue(LabelPosition.Right)]
        [DefaultOverridable(true)]
        public LabelPosition PriceLabelPosition
        {
            get { return mLabelPosition; }
            set
            {
                mLabelPosition = value;
                // don't need to regen data for this
            }
        }


        [PropertyConfig("Display Midpoints", "Whether or not to display midpoint lines.")]
        [DefaultValue(false)]
        [DefaultOverridable(true)]
        public bool DisplayMidpoints
        {
            get { return mDisplayMidpoints; }
            set
            {
                bool doupdate = mDisplayMidpoints != value;
                mDisplayMidpoints = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("Midpoint Method", "Which method to use in computing the midpoints.")]
        [DefaultValue(MidComputationMethod.Mid05)]
        [DefaultOverridable(true)]
        public MidComputationMethod MidComputation
        {
            get { return mMidMethod; }
            set
            {
                // Matters only while DisplayMidpoints is on; otherwise OnRecomputeStudy clears all
                // midpoint functions and this choice is ignored.
                bool doupdate = mMidMethod != value;
                mMidMethod = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("Midpoint Levels", "The number of midpoint levels to display.", 0, MinValue = 0, MaxValue = 4)]
        [DefaultValue(2)]
        public int MidLevels
        {
            get { return mMidLevels; }
            set
            {
                bool doupdate = mMidLevels != value;
                mMidLevels = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        // Midpoints
        [PropertyConfig("R3/R4 Midpoint Formula", "The custom formula to use for the midpoint between R3 and R4.", CustomEditor = "PPExpressionEditor")]
        [DefaultValue("")]
        [DefaultOverridable(true)]
        public string MidR34CustomFormula
        {
            get { return mMidR34CustomFormula; }
            set
            {
                bool doupdate = mMidR34CustomFormula != value;
                mMidR34CustomFormula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("R2/R3 Midpoint Formula", "The custom formula to use for the midpoint between R2 and R3.", CustomEditor = "PPExpressionEditor")]
        [DefaultValue("")]
        [DefaultOverridable(true)]
        public string MidR23CustomFormula
        {
            get { return mMidR23CustomFormula; }
            set
            {
                bool doupdate = mMidR23CustomFormula != value;
                mMidR23CustomFormula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("R1/R2 Midpoint Formula", "The custom formula to use for the midpoint between R1 and R2.", CustomEditor = "PPExpressionEditor")]
        [DefaultValue("")]
        [DefaultOverridable(true)]
        public string MidR12CustomFormula
        {
            get { return mMidR12CustomFormula; }
            set
            {
                bool doupdate = mMidR12CustomFormula != value;
                mMidR12CustomFormula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        /// <summary>
        /// The default text moves 30 percent of the way from PP to R1: with PP=105 and R1=110 it
        /// gives 106.5, the same as the Mid03 method.
        /// </summary>
        [PropertyConfig("PP/R1 Midpoint Formula", "The custom formula to use for the midpoint between the pivot point (PP) and R1.", CustomEditor = "PPExpressionEditor")]
        [DefaultValue("PP + ((R1 - PP) * 0.30)")]
        [DefaultOverridable(true)]
        public string MidR01CustomFormula
        {
            get { return mMidR01CustomFormula; }
            set
            {
                bool doupdate = mMidR01CustomFormula != value;
                mMidR01CustomFormula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("PP/S1 Midpoint Formula", "The custom formula to use for the midpoint between the pivot point (PP) and S1.", CustomEditor = "PPExpressionEditor")]
        [DefaultValue("PP - ((PP - S1) * 0.30)")]
        [DefaultOverridable(true)]
        public string MidS01CustomFormula
        {
            get { return mMidS01CustomFormula; }
            set
            {
                bool doupdate = mMidS01CustomFormula != value;
                mMidS01CustomFormula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("S1/S2 Midpoint Formula", "The custom formula to use for the midpoint between S1 and S2.", CustomEditor = "PPExpressionEditor")]
        [DefaultValue("")]
        [DefaultOverridable(true)]
        public string MidS12CustomFormula
        {
            get { return mMidS12CustomFormula; }
            set
            {
                bool doupdate = mMidS12CustomFormula != value;
                mMidS12CustomFormula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("S2/S3 Midpoint Formula", "The custom formula to use for the midpoint between S2 and S3.", CustomEditor = "PPExpressionEditor")]
        [DefaultValue("")]
        [DefaultOverridable(true)]
        public string MidS23CustomFormula
        {
            get { return mMidS23CustomFormula; }
            set
            {
                bool doupdate = mMidS23CustomFormula != value;
                mMidS23CustomFormula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("S3/S4 Midpoint Formula", "The custom formula to use for the midpoint between S3 and S4.", CustomEditor = "PPExpressionEditor")]
        [DefaultValue("")]
        [DefaultOverridable(true)]
        public string MidS34CustomFormula
        {
            get { return mMidS34CustomFormula; }
            set
            {
                bool doupdate = mMidS34CustomFormula != value;
                mMidS34CustomFormula = value;
                if (doupdate)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        // Other Midpoint stuff
        [PropertyConfig("Midpoint Line Color", "The color of the midpoint lines.")]
        [DefaultValue(typeof(Color), "DarkGray")]
        [DefaultOverridable(true)]
        public Color MidLineColor
        {
            get { return mMidLineColor; }
            // Applied to every midpoint line at computation time, hence the recompute; all
            // midpoint lines share this one color.
            set { mMidLineColor = value; RecomputeStudy(); }
        }

        [PropertyConfig("Midpoint Line Thickness", "The thickness of the midpoint lines.", MinValue = 1, MaxValue = 11)]
        [DefaultValue(1)]
        [DefaultOverridable(true)]
        public int MidLineThickness
        {
            get { return mMidLineThickness; }
            set
            {
                mMidLineThickness = value;
                RecomputeStudy();
            }
        }


        #endregion

        #region Overridden properties

        public override string Id { get { return UniqueId.ToString(); } }

        public override string StudyName
        {
            get { return string.Format("{0}", Label); }
        }

        /// <summary>
        /// Builds the legend lines for the study. It returns nothing when summaries are off or when
        /// the newest-only mode paints price labels. With no stored data it returns only the study
        /// name in the PP color. Otherwise it takes the newest set, or in historical mode the set
        /// nearest the given time. It then lists each level whose summary switch is on, either one
        /// line per level in that level's color or all on one line in the PP color.
        /// </summary>
        public override List<Summary> GetSummaries(DateTime time, double? value, bool forceNoVertical)
        {
            List<Summary> ret = new List<Summary>();

            if (!DisplaySummary)
            {
                return ret;
            }

            // In newest-only mode with labels on, the values already appear beside the lines
            // through PaintLabel, and this returns an empty list.
            if (!mDisplayHistoricalValues && mDisplayLabels)
            {
                return ret;
            }

            if (mData.Count == 0)
            {
                ret.Add(new Summary(SummaryIcon.Line, StudyName, PPLineColor));
                return ret;
            }

            PIVValue ppval = null;
            // DateTime.MaxValue asks for the latest set; outside historical mode the latest set is
            // used for any time.
            if (time == DateTime.MaxValue || !mDisplayHistoricalValues)
            {
                ppval = mData.GetLastItem();
            }
            else
            {
                ppval = mData.GetNearestItem(time);
            }

            // If the lookup finds no set, the study name alone is returned, as in the empty-series
            // case.
            if (ppval != null)
            {
                if (ArrangeSummariesVertically && !forceNoVertical)
                {
                    // Vertical layout gives one summary per shown level, formatted as label, colon
                    // and formatted price, such as R1:110, in that level's color.
                    foreach (var pivpt in ppval.Points)
                        if (DisplaySummaryValue(pivpt.LineID))
                        {
                            string text =
                                pivpt.Label + ":" +
                                GetFormattedPrice(pivpt.Value);

                            ret.Add(new Summary(SummaryIcon.Line, text, pivpt.Color));
                        }
                }
                else
                {
                    // Single-line layout: the name, one space, then a space before each
                    // label:price pair, for example "PIVPT  R1:110 PP:105 S1:100", all in the PP
                    // color.
                    StringBuilder line = new StringBuilder();
                    line.Append(StudyName);
                    line.Append(" ");
                    foreach (var pivpt in ppval.Points)
                        if (DisplaySummaryValue(pivpt.LineID))
                        {
                            string pricetext = GetFormattedPrice(pivpt.Value);
                            line.Append(" ");
                            line.Append(pivpt.Label);
                            line.Append(":");
                            line.Append(pricetext);
                        }
                    ret.Add(new Summary(SummaryIcon.Line, line.ToString(), PPLineColor));
                }
            }
            else
            {
                ret.Add(new Summary(SummaryIcon.Line, StudyName, PPLineColor));
            }

            return ret;
        }

        private bool DisplaySummaryValue(PPLineID line)
        {
            switch (line)
            {
                case PPLineID.R4: return DisplayR4Summary;
                case PPLineID.R3: return DisplayR3Summary;
                case PPLineID.R2: return DisplayR2Summary;
                case PPLineID.R1: return DisplayR1Summary;
                case PPLineID.PP: return DisplayPPSummary;
                case PPLineID.S1: return DisplayS1Summary;
                case PPLineID.S2: return DisplayS2Summary;
                case PPLineID.S3: return DisplayS3Summary;
                case PPLineID.S4: return DisplayS4Summary;
            }

            return false;
        }

        /// <summary>
        /// Yields the parse and computation errors collected since the last recompute, each as a
        /// red summary line.
        /// </summary>
        public override IEnumerable<Summary> GetNotifications()
        {
            foreach (var summ in mErrorNotifications)
                yield return summ;
        }

        public override StudyPosition DefaultPosition
        {
            get { return StudyPosition.Overlay; }
        }

        public override IValueScale CreateValueScale()
        {
            throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies.");
        }

        public override DALLEDEX.T4Grid.Types.Range<double> GetScaleValueRange(TimeRange range)
        {
            return mData.GetValueRange(range);
        }

        /// <summary>
        /// In historical mode the study spans its stored series; otherwise only the newest set is
        /// drawn across the whole plot, so the span of the bar data is reported.
        /// </summary>
        public override TimeRange GetTimeRange()
        {
            if (mDisplayHistoricalValues)
                return mData.SeriesTimeRange;
            else
                return BarData.SeriesTimeRange;
        }

        public override int PreceedingIntervals
        {
            // For example, with BarsBack 1 this asks for 2 earlier intervals.
            get { return mBarsBack + 1; }   // last bar may be used as the current bar
        }

        #endregion

        #region UpdateStudy, RecomputeStudy

        /// <summary>
        /// With no stored sets it runs the whole series; otherwise computation restarts at the
        /// DataIndex of the last stored set, so that bar is evaluated again against the current bar
        /// data and any newer bars are appended after it.
        /// </summary>
        protected override void OnUpdateStudy()
        {
            if (mData.Count == 0)
            {
                ComputeStudy(null);
                return;
            }

            PIVValue startpt = mData.GetLastItem();
            ComputeStudy(startpt);
        }

        /// <summary>
        /// Full rebuild. It clears stored levels and error notes, builds the level functions for
        /// the current method, then the midpoint functions, then runs ComputeStudy over the whole
        /// series. The order matters: the fixed-fraction midpoints and the context built in
        /// ComputeStudy both read the level fields set in the first switch.
        /// </summary>
        protected override void OnRecomputeStudy()
        {
            mData.Clear();
            // Error notes are reset only here, so parse errors from the rebuild below and
            // evaluation errors from the following pass are the ones shown.
            mErrorNotifications.Clear();

            switch (mMethod)
            {
                // HIGH, CLOSE and LOW are parsed as single-term formulas, so R1, PP and S1 are the
                // source bar's high, close and low, and the other levels are absent.
                case ComputationMethod.HLC:
                    {
                        r4 = null;
                        r3 = null;
                        r2 = null;

                        // Built-in formulas are named with asterisks, such as *R1*, in any parse
                        // error message, while the Custom branch uses plain level names.
                        r1 = this.GetPPComputation("HIGH", "*R1*");

                        pp = this.GetPPComputation("CLOSE", "*PP*");

                        s1 = this.GetPPComputation("LOW", "*S1*");

                        s2 = null;
                        s3 = null;
                        s4 = null;
                    }
                    break;

                // The Floor R4 and S4 descriptions trim to empty, so r4 and s4 end up null and at
                // most R3 down to S3 are drawn.
                case ComputationMethod.Floor:
                    {
                        r4 = this.GetPPComputation(GetEnumFormula(R4Formulas.Floor), "*R4*");

                        r3 = this.GetPPComputation(GetEnumFormula(R3Formulas.Floor), "*R3*");

                        r2 = this.GetPPComputation(GetEnumFormula(R2Formulas.Floor), "*R2*");

                        r1 = this.GetPPComputation(GetEnumFormula(R1Formulas.Floor), "*R1*");

                        pp = this.GetPPComputation(GetEnumFormula(PPFormulas.Floor), "*PP*");

                        s1 = this.GetPPComputation(GetEnumFormula(S1Formulas.Floor), "*S1*");

                        s2 = this.GetPPComputation(GetEnumFormula(S2Formulas.Floor), "*S2*");

                        s3 = this.GetPPComputation(GetEnumFormula(S3Formulas.Floor), "*S3*");

                        s4 = this.GetPPComputation(GetEnumFormula(S4Formulas.Floor), "*S4*");
                    }
                    break;

                // Woodie and Camarilla are the fixed methods whose descriptions yield all nine
                // levels.
                case ComputationMethod.Woodie:
                    {
                        r4 = this.GetPPComputation(GetEnumFormula(R4Formulas.Woodie), "*R4*");

                        r3 = this.GetPPComputation(GetEnumFormula(R3Formulas.Woodie), "*R3*");

                        r2 = this.GetPPComputation(GetEnumFormula(R2Formulas.Woodie), "*R2*");

                        r1 = this.GetPPComputation(GetEnumFormula(R1Formulas.Woodie), "*R1*");

                        pp = this.GetPPComputation(GetEnumFormula(PPFormulas.Woodie), "*PP*");

                        s1 = this.GetPPComputation(GetEnumFormula(S1Formulas.Woodie), "*S1*");

                        s2 = this.GetPPComputation(GetEnumFormula(S2Formulas.Woodie), "*S2*");

                        s3 = this.GetPPComputation(GetEnumFormula(S3Formulas.Woodie), "*S3*");

                        s4 = this.GetPPComputation(GetEnumFormula(S4Formulas.Woodie), "*S4*");
                    }
                    break;

                case ComputationMethod.Camarilla:
                    {
                        r4 = this.GetPPComputation(GetEnumFormula(R4Formulas.Camarilla), "*R4*");

                        r3 = this.GetPPComputation(GetEnumFormula(R3Formulas.Camarilla), "*R3*");

                        r2 = this.GetPPComputation(GetEnumFormula(R2Formulas.Camarilla), "*R2*");

                        r1 = this.GetPPComputation(GetEnumFormula(R1Formulas.Camarilla), "*R1*");

                        pp = this.GetPPComputation(GetEnumFormula(PPFormulas.Camarilla), "*PP*");

                        s1 = this.GetPPComputation(GetEnumFormula(S1Formulas.Camarilla), "*S1*");

                        s2 = this.GetPPComputation(GetEnumFormula(S2Formulas.Camarilla), "*S2*");

                        s3 = this.GetPPComputation(GetEnumFormula(S3Formulas.Camarilla), "*S3*");

                        s4 = this.GetPPComputation(GetEnumFormula(S4Formulas.Camarilla), "*S4*");
                    }
                    break;

                // Demark uses delegates instead of formulas. Each compares the source bar's close
                // with the open of the bar after it: a close below that open weights the low
                // twice, a close above weights the high twice, and an equal close or no next bar
                // weights the close twice. PP is that sum over 4, R1 is half the sum minus the
                // low, and S1 is half the sum minus the high.
                case ComputationMethod.Demark:
                    {
                        // The bar series is captured once here; the delegates look up the
                        // following bar in it each time they are evaluated.
                        var ser = BarData;

                        r4 = null;

                        r3 = null;

                        r2 = null;

                        // Example: H=110, L=100, C=105 with a next open of 107. The close is
                        // lower, so x = 110 + 2*100 + 105 = 415 and R1 = 415/2 - 100 = 107.5.
                        r1 = (cc) =>
                        {
                            var nextbar = ser.GetNextItem(cc.CurrentBar.Time);
                            double x = 0;
                            if (nextbar != null)
                            {
                                if (cc.CurrentBar.Close < nextbar.Open)
                                {
                                    x = cc.CurrentBar.High + 2d * cc.CurrentBar.Low + cc.CurrentBar.Close;
                                }
                                else if (cc.CurrentBar.Close > nextbar.Open)
                                {
                                    x = 2d * cc.CurrentBar.High + cc.CurrentBar.Low + cc.CurrentBar.Close;
                                }
                                else
                                {
                                    x = cc.CurrentBar.High + cc.CurrentBar.Low + 2d * cc.CurrentBar.Close;
                                }
                            }
                            else
                            {
                                // No following bar, as for the newest bar, falls back to the
                                // equal-close weighting.
                                x = cc.CurrentBar.High + cc.CurrentBar.Low + 2d * cc.CurrentBar.Close;
                            }
                            return (x / 2d) - cc.CurrentBar.Low;
                        };

                        // With the same bar, x = 415 gives PP = 415 / 4 = 103.75.
                        pp = (cc) =>
                        {
                            var nextbar = ser.GetNextItem(cc.CurrentBar.Time);
                            double x = 0;
                            if (nextbar != null)
                            {
                                if (cc.CurrentBar.Close < nextbar.Open)
                                {
                                    x = cc.CurrentBar.High + 2d * cc.CurrentBar.Low + cc.CurrentBar.Close;
                                }
                                else if (cc.CurrentBar.Close > nextbar.Open)
                                {
                                    x = 2d * cc.CurrentBar.High + cc.CurrentBar.Low + cc.CurrentBar.Close;
                                }
                                else
                                {
                                    x = cc.CurrentBar.High + cc.CurrentBar.Low + 2d * cc.CurrentBar.Close;
                                }
                            }
                            else
                            {
                                x = cc.CurrentBar.High + cc.CurrentBar.Low + 2d * cc.CurrentBar.Close;
                            }
                            return x / 4d;
                        };

                        // With the same bar, S1 = 415/2 - 110 = 97.5.
                        s1 = (cc) =>
                        {
                            var nextbar = ser.GetNextItem(cc.CurrentBar.Time);
                            double x = 0;
                            if (nextbar != null)
                            {
                                if (cc.CurrentBar.Close < nextbar.Open)
                                {
                                    x = cc.CurrentBar.High + 2d * cc.CurrentBar.Low + cc.CurrentBar.Close;
                                }
                                else if (cc.CurrentBar.Close > nextbar.Open)
                                {
                                    x = 2d * cc.CurrentBar.High + cc.CurrentBar.Low + cc.CurrentBar.Close;
                                }
                                else
                                {
                                    x = cc.CurrentBar.High + cc.CurrentBar.Low + 2d * cc.CurrentBar.Close;
                                }
                            }
                            else
                            {
                                x = cc.CurrentBar.High + cc.CurrentBar.Low + 2d * cc.CurrentBar.Close;
                            }
                            return (x / 2d) - cc.CurrentBar.High;
                        };

                        s2 = null;
                        s3 = null;
                        s4 = null;
                    }
                    break;

                // Fibonacci uses the Floor pivot after dot trimming and has no R4 or S4.
                case ComputationMethod.Fibonacci:
                    {
                        r4 = this.GetPPComputation(GetEnumFormula(R4Formulas.Fibonacci), "*R4*");

                        r3 = this.GetPPComputation(GetEnumFormula(R3Formulas.Fibonacci), "*R3*");

                        r2 = this.GetPPComputation(GetEnumFormula(R2Formulas.Fibonacci), "*R2*");

                        r1 = this.GetPPComputation(GetEnumFormula(R1Formulas.Fibonacci), "*R1*");

                        pp = this.GetPPComputation(GetEnumFormula(PPFormulas.Fibonacci), "*PP*");

                        s1 = this.GetPPComputation(GetEnumFormula(S1Formulas.Fibonacci), "*S1*");

                        s2 = this.GetPPComputation(GetEnumFormula(S2Formulas.Fibonacci), "*S2*");

                        s3 = this.GetPPComputation(GetEnumFormula(S3Formulas.Fibonacci), "*S3*");

                        s4 = this.GetPPComputation(GetEnumFormula(S4Formulas.Fibonacci), "*S4*");
                    }
                    break;

                // Each level takes the user's text when its selector is Custom, nothing when None,
                // and otherwise the built-in formula of the selected method. Levels from different
                // methods can therefore be mixed on one chart.
                case ComputationMethod.Custom:
                    {
                        r4 = this.GetPPComputation(
                            mR4Formula == R4Formulas.Custom ? mR4CustomFormula : mR4Formula != R4Formulas.None ? GetEnumFormula(mR4Formula) : "", "R4");

                        r3 = this.GetPPComputation(
                            mR3Formula == R3Formulas.Custom ? mR3CustomFormula : mR3Formula != R3Formulas.None ? GetEnumFormula(mR3Formula) : "", "R3");

                        r2 = this.GetPPComputation(
                            mR2Formula == R2Formulas.Custom ? mR2CustomFormula : mR2Formula != R2Formulas.None ? GetEnumFormula(mR2Formula) : "", "R2");

                        r1 = this.GetPPComputation(
                            mR1Formula == R1Formulas.Custom ? mR1CustomFormula : mR1Formula != R1Formulas.None ? GetEnumFormula(mR1Formula) : "", "R1");

                        pp = this.GetPPComputation(
                            mPPFormula == PPFormulas.Custom ? mPPCustomFormula : mPPFormula != PPFormulas.None ? GetEnumFormula(mPPFormula) : "", "PP");

                        s1 = this.GetPPComputation(
                            mS1Formula == S1Formulas.Custom ? mS1CustomFormula : mS1Formula != S1Formulas.None ? GetEnumFormula(mS1Formula) : "", "S1");

                        s2 = this.GetPPComputation(
                            mS2Formula == S2Formulas.Custom ? mS2CustomFormula : mS2Formula != S2Formulas.None ? GetEnumFormula(mS2Formula) : "", "S2");

                        s3 = this.GetPPComputation(
                            mS3Formula == S3Formulas.Custom ? mS3CustomFormula : mS3Formula != S3Formulas.None ? GetEnumFormula(mS3Formula) : "", "S3");

                        s4 = this.GetPPComputation(
                            mS4Formula == S4Formulas.Custom ? mS4CustomFormula : mS4Formula != S4Formulas.None ? GetEnumFormula(mS4Formula) : "", "S4");
                    }
                    break;

                default:
                    break;
            }


            // Midpoint functions are built only when midpoints are shown; the else branch clears
            // them so ComputeStudy skips every midpoint.
            if (mDisplayMidpoints)
            {
                switch (mMidMethod)
                {
                    // Each delegate checks that both neighbouring level functions exist. If either
                    // one evaluates to null, the lifted double? arithmetic yields null and no
                    // midpoint line is added for that bar.
                    case MidComputationMethod.Mid03:
                        {
                            mr34 = cc =>
                            {
                                if (r3 == null || r4 == null)
                                    return null;
                                return r3(cc) + (r4(cc) - r3(cc)) * .3;
                            };
                            mr23 = cc =>
                            {
                                if (r2 == null || r3 == null)
                                    return null;
                                return r2(cc) + (r3(cc) - r2(cc)) * .3;
                            };
                            mr12 = cc =>
                            {
                                if (r1 == null || r2 == null)
                                    return null;
                                return r1(cc) + (r2(cc) - r1(cc)) * .3;
                            };
                            // Example: PP=105, R1=110 gives 105 + (110 - 105) * 0.3 = 106.5.
                            mr01 = cc =>
                            {
                                if (pp == null || r1 == null)
                                    return null;
                                return pp(cc) + (r1(cc) - pp(cc)) * .3;
                            };
                            // Support-side midpoints move downward: PP=105, S1=100 gives 105 - 5 *
                            // 0.3 = 103.5.
                            ms01 = cc =>
                            {
                                if (pp == null || s1 == null)
                                    return null;
                                return pp(cc) - (pp(cc) - s1(cc)) * .3;
                            };
                            ms12 = cc =>
                            {
                                if (s1 == null || s2 == null)
                                    return null;
                                return s1(cc) - (s1(cc) - s2(cc)) * .3;
                            };
                            ms23 = cc =>
                            {
                                if (s2 == null || s3 == null)
                                    return null;
                                return s2(cc) - (s2(cc) - s3(cc)) * .3;
                            };
                            ms34 = cc =>
                            {
                                if (s3 == null || s4 == null)
                                    return null;
                                return s3(cc) - (s3(cc) - s4(cc)) * .3;
                            };
                        }
                        break;

                    // Halfway between neighbours: PP=105 and R1=110 gives 107.5; PP=105 and S1=100
                    // gives 102.5.
                    case MidComputationMethod.Mid05:
                        {
                            mr34 = cc =>
                            {
                                if (r3 == null || r4 == null)
                                    return null;
                                return r3(cc) + (r4(cc) - r3(cc)) * .5;
                            };
                            mr23 = cc =>
                            {
                                if (r2 == null || r3 == null)
                                    return null;
                                return r2(cc) + (r3(cc) - r2(cc)) * .5;
                            };
                            mr12 = cc =>
                            {
                                if (r1 == null || r2 == null)
                                    return null;
                                return r1(cc) + (r2(cc) - r1(cc)) * .5;
                            };
                            mr01 = cc =>
                            {
                                if (pp == null || r1 == null)
                                    return null;
                                return pp(cc) + (r1(cc) - pp(cc)) * .5;
                            };
                            ms01 = cc =>
                            {
                                if (pp == null || s1 == null)
                                    return null;
                                return pp(cc) - (pp(cc) - s1(cc)) * .5;
                            };
                            ms12 = cc =>
                            {
                                if (s1 == null || s2 == null)
                                    return null;
                                return s1(cc) - (s1(cc) - s2(cc)) * .5;
                            };
                            ms23 = cc =>
                            {
                                if (s2 == null || s3 == null)
                                    return null;
                                return s2(cc) - (s2(cc) - s3(cc)) * .5;
                            };
                            ms34 = cc =>
                            {
                                if (s3 == null || s4 == null)
                                    return null;
                                return s3(cc) - (s3(cc) - s4(cc)) * .5;
                            };
                        }
                        break;

                    // Sixty percent toward the outer level: PP=105 and R1=110 gives 108; PP=105
                    // and S1=100 gives 102.
                    case MidComputationMethod.Mid06:
                        {
                            mr34 = cc =>
                            {
                                if (r3 == null || r4 == null)
                                    return null;
                                return r3(cc) + (r4(cc) - r3(cc)) * .6;
                            };
                            mr23 = cc =>
                            {
                                if (r2 == null || r3 == null)
                                    return null;
                                return r2(cc) + (r3(cc) - r2(cc)) * .6;
                            };
                            mr12 = cc =>
                            {
                                if (r1 == null || r2 == null)
                                    return null;
                                return r1(cc) + (r2(cc) - r1(cc)) * .6;
                            };
                            mr01 = cc =>
                            {
                                if (pp == null || r1 == null)
                                    return null;
                                return pp(cc) + (r1(cc) - pp(cc)) * .6;
                            };
                            ms01 = cc =>
                            {
                                if (pp == null || s1 == null)
                                    return null;
                                return pp(cc) - (pp(cc) - s1(cc)) * .6;
                            };
                            ms12 = cc =>
                            {
                                if (s1 == null || s2 == null)
                                    return null;
                                return s1(cc) - (s1(cc) - s2(cc)) * .6;
                            };
                            ms23 = cc =>
                            {
                                if (s2 == null || s3 == null)
                                    return null;
                                return s2(cc) - (s2(cc) - s3(cc)) * .6;
                            };
                            ms34 = cc =>
                            {
                                if (s3 == null || s4 == null)
                                    return null;
                                return s3(cc) - (s3(cc) - s4(cc)) * .6;
                            };
                        }
                        break;

                    // Custom midpoints are parsed like level formulas. An empty text gives no
                    // function, so with the defaults only the PP/R1 and PP/S1 midpoint lines
                    // appear.
                    case MidComputationMethod.Custom:
                        {
                            mr34 = GetPPComputation(mMidR34CustomFormula, "Mid R3/R4");
                            mr23 = GetPPComputation(mMidR23CustomFormula, "Mid R2/R3");
                            mr12 = GetPPComputation(mMidR12CustomFormula, "Mid R1/R2");
                            mr01 = GetPPComputation(mMidR01CustomFormula, "Mid PP/R1");
                            ms01 = GetPPComputation(mMidS01CustomFormula, "Mid PP/S1");
                            ms12 = GetPPComputation(mMidS12CustomFormula, "Mid S1/S2");
                            ms23 = GetPPComputation(mMidS23CustomFormula, "Mid S2/S3");
                            ms34 = GetPPComputation(mMidS34CustomFormula, "Mid S3/S4");
                        }
                        break;

                    default:
                        break;

                }
            }
            else
            {
                mr34 = null;
                mr23 = null;
                mr12 = null;
                mr01 = null;
                ms01 = null;
                ms12 = null;
                ms23 = null;
                ms34 = null;
            }

            // Computes from the first usable bar, since mData was cleared at the top.
            ComputeStudy(null);
        }

        /// <summary>
        /// Reads the enum member's Description attribute through reflection and strips leading
        /// dots. For example, ".(H + L + C) / 3" becomes "(H + L + C) / 3" and "." becomes empty. A
        /// non-enum argument, or a member without exactly one Description, yields an empty string.
        /// </summary>
        private string GetEnumFormula(object enumvalue)
        {
            Type tt = enumvalue.GetType();
            string ret = "";
            if (tt.IsEnum)
            {
                var fieldinfo = tt.GetField(enumvalue.ToString());
                var attribs = fieldinfo.GetCustomAttributes(typeof(DescriptionAttribute), false);
                if (attribs.Length == 1)
                {
                    DescriptionAttribute descripattrib = attribs[0] as DescriptionAttribute;
                    ret = descripattrib.Description.TrimStart('.');
                }
            }
            return ret;
        }

        /// <summary>
        /// Turns formula text into an evaluation function. Blank or whitespace-only text means the
        /// level is off and returns null without any message.
        /// </summary>
        private Func<PPContext, double?> GetPPComputation(string expr, string name)
        {
            if (!String.IsNullOrEmpty(expr.Trim()))
            {
                bool parsefail = false;
                // The parser reports failure through the out flag instead of throwing, so the
                // message below is the only sign of a bad formula.
                var ret = PivScriptInterp.ParsePPExpression(expr, out parsefail);
                if (parsefail)
                {
                    string parsemsg = String.Format("{0} custom formula is invalid: [{1}]", name, expr);
                    // A red notification naming the level and quoting the text is added, and
                    // whatever the parser returned is still handed back to the caller.
                    this.mErrorNotifications.Add(new Summary(SummaryIcon.Empty, parsemsg, Color.Red));
                }
                return ret;
            }
            return null;
        }

        /// <summary>
        /// Historical mode draws each stored set up to the next one; otherwise only the newest set
        /// is drawn across the plot.
        /// </summary>
        public override void Paint(PaintArgs p)
        {
            if (mDisplayHistoricalValues)
                DrawHistoricalChartPlot(p);
            else
                DrawChartPlot(p);
        }

        /// <summary>
        /// Drops stored levels but keeps the level functions and error notes, unlike
        /// OnRecomputeStudy.
        /// </summary>
        protected override void OnResetStudy()
        {
            mData.Clear();
        }

        /// <summary>
        /// Returns true: the study's interval is set on its own, starting from the one-day default
        /// in the constructor and changed through BarSize.
        /// </summary>
        public override bool IndependentBarInterval
        {
            get
            {
                return true;
            }
        }


        #endregion


        #region UpdateStudy, RecomputeStudy


        /// <summary>
        /// Draws every stored set in the plot range as steps. Each level runs at a constant height
        /// from its set's x position to where the next set begins. The newest set runs to the right
        /// edge of the plot with a price label. At day level and above sets are placed by trade
        /// date, matching how ComputeStudy stored them; shorter intervals use the time scale.
        /// </summary>
        private void DrawHistoricalChartPlot(PaintArgs p)
        {
            // A buffered pass only clears the hit regions; lines and hit regions are produced in
            // the unbuffered pass.
            if (p.IsBuffered)
            {
                ClearHitCache();
                return;
            }

            // Nothing is drawn for an empty plot range or before any set is stored.
            if (p.PlotRange.IsEmpty || mData.Count == 0)
            {
                return;
            }

            // The graphics state is saved before drawing and restored in the finally block, even
            // when drawing throws.
            GraphicsState state = p.Graphics.Save();
            try
            {
                using (DisposableCollection dispose = new DisposableCollection())
                {
                    // Pens are cached by label and disposed with the collection. All midpoint
                    // lines share the empty label and so reuse one pen, which carries the same
                    // midpoint color and thickness as the others.
                    Dictionary<string, Pen> linecache = new Dictionary<string, Pen>();

                    bool daylevel = this.BarInterval >= DALLEDEX.T4Chart.BarInterval.OneDay;
                    if (daylevel)
                    {
                        PIVValue lastpt = mData.GetLastItem();
                        foreach (PIVValue ppval in mData.PointsBetween(p.PlotRange, RangeType.Observation))
                        {
                            PIVValue nextpt = mData.GetNextItem(ppval.Time);

                            if (nextpt != null) // enough points to draw
                            {
                                // Each segment is horizontal at this set's value and ends where
                                // the next set begins, so a level shows a step at each new bar.
                                for (int i = 0; i < ppval.Points.Length; i++)
                                {
                                    PivPoint pt = ppval.Points[i];
                                    PivPoint nextppval = nextpt.Points[i];

                                    Pen pen = null;
                                    if (!linecache.TryGetValue(pt.Label, out pen))
                                    {
                                        pen = new Pen(pt.Color, pt.LineThickness);
                                        dispose.Add(pen);
                                        linecache[pt.Label] = pen;
                                    }

                                    // Converts the price to a y pixel rounded to a whole pixel, so
                                    // the line and its hit region share one row.
                                    int ppvalposition = (int)Math.Round(p.ValueScale.ValuePosition(pt.Value), 0);

                                    float? xpos1 = p.TradeDateScale.GetTradeDatePosition(ppval.Time);
                                    float? xpos2 = p.TradeDateScale.GetTradeDatePosition(nextpt.Time);
                                    // A set whose trade date has no position on the trade-date
                                    // scale is skipped, since either end would be missing.
                                    if (xpos1 != null && xpos2 != null)
                                    {
                                        p.Graphics.DrawLine(pen, (int)xpos1.Value, ppvalposition, (int)xpos2.Value, ppvalposition);
                                        this.RegisterObjectRegion(new LineRegion((int)xpos1.Value, ppvalposition, (int)xpos2.Value, ppvalposition));
                                    }
                                }
                            }
                            else
                            {
                                // The newest set has no successor, so each of its levels is drawn
                                // to the right edge of the plot and labelled there.
                                for (int i = 0; i < ppval.Points.Length; i++)
                                {
                                    PivPoint pt = ppval.Points[i];

                                    Pen pen = null;
                                    if (!linecache.TryGetValue(pt.Label, out pen))
                                    {
                                        pen = new Pen(pt.Color, pt.LineThickness);
                                        dispose.Add(pen);
                                        linecache[pt.Label] = pen;
                                    }

                                    int ppvalposition = (int)Math.Round(p.ValueScale.ValuePosition(pt.Value), 0);

                                    // Right edge rounded away from zero to a whole pixel; a level
                                    // starting at or beyond it is not drawn.
                                    int xpos2 = (int)Math.Round(p.PlotRect.Right, MidpointRounding.AwayFromZero);

                                    var ppx = p.TradeDateScale.GetTradeDatePosition(ppval.Time);
                                    if (ppx != null)
                                    {
                                        int xpos1 = (int)ppx.Value;

                                        if (xpos1 < xpos2)
                                        {
                                            p.Graphics.DrawLine(pen, xpos1, ppvalposition, xpos2, ppvalposition);
                                            this.RegisterObjectRegion(new LineRegion(xpos1, ppvalposition, xpos2, ppvalposition));
                                            // Labels always go on the right here; FilterProperty
                                            // hides PriceLabelPosition in historical mode.
                                            PaintLabel(p.Graphics, p.PlotRect, ppvalposition, LabelPosition.Right, pt.Label, pt.Value, pt.Color);
                                        }
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        // Intraday variant with the same steps, placed with the time scale. Its
                        // positions are plain numbers, so there is no null check.
                        PIVValue lastpt = mData.GetLastItem();
                        foreach (PIVValue ppval in mData.PointsBetween(p.PlotRange, RangeType.Observation))
                        {
                            PIVValue nextpt = mData.GetNextItem(ppval.Time);

                            if (nextpt != null) // enough points to draw
                            {
                                for (int i = 0; i < ppval.Points.Length; i++)
                                {
                                    PivPoint pt = ppval.Points[i];
                                    PivPoint nextppval = nextpt.Points[i];

                                    Pen pen = null;
                                    if (!linecache.TryGetValue(pt.Label, out pen))
                                    {
                                        pen = new Pen(pt.Color, pt.LineThickness);
                                        dispose.Add(pen);
                                        linecache[pt.Label] = pen;
                                    }

                                    int ppvalposition = (int)Math.Round(p.ValueScale.ValuePosition(pt.Value), 0);
                                    int xpos1 = (int)Math.Round(p.TimeScale.GetTimePosition(ppval.Time), 0);
                                    int xpos2 = (int)Math.Round(p.TimeScale.GetTimePosition(nextpt.Time), 0);

                                    p.Graphics.DrawLine(pen, xpos1, ppvalposition, xpos2, ppvalposition);
                                    this.RegisterObjectRegion(new LineRegion(xpos1, ppvalposition, xpos2, ppvalposition));
                                }
                            }
                            else
                            {
                                for (int i = 0; i < ppval.Points.Length; i++)
                                {
                                    PivPoint pt = ppval.Points[i];

                                    Pen pen = null;
                                    if (!linecache.TryGetValue(pt.Label, out pen))
                                    {
                                        pen = new Pen(pt.Color, pt.LineThickness);
                                        dispose.Add(pen);
                                        linecache[pt.Label] = pen;
                                    }

                                    int ppvalposition = (int)Math.Round(p.ValueScale.ValuePosition(pt.Value), 0);

                                    int xpos2 = (int)Math.Round(p.PlotRect.Right, MidpointRounding.AwayFromZero);
                                    int xpos1 = (int)Math.Round(p.TimeScale.GetTimePosition(ppval.Time), 0);
                                    {
                                        if (xpos1 < xpos2)
                                        {
                                            p.Graphics.DrawLine(pen, xpos1, ppvalposition, xpos2, ppvalposition);
                                            this.RegisterObjectRegion(new LineRegion(xpos1, ppvalposition, xpos2, ppvalposition));
                                            PaintLabel(p.Graphics, p.PlotRect, ppvalposition, LabelPosition.Right, pt.Label, pt.Value, pt.Color);
                                        }
                                    }
                                }
                            }

                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Render errors are traced, and the finally block restores the graphics state
                // either way.
                Tracing.ErrorTrace("PivotPointStudy.DrawChartPlot(), Render error. {0}", ex);
            }
            finally
            {
                p.Graphics.Restore(state);
            }
        }

        /// <summary>
        /// Draws only the newest set: each level is a line across the full plot width at its value,
        /// labelled at the configured side. Older sets are not drawn in this mode.
        /// </summary>
        private void DrawChartPlot(PaintArgs p)
        {
            if (p.IsBuffered)
            {
                ClearHitCache();
                return;
            }

            // Same early exits as the historical drawing: nothing to draw without a plot range or
            // stored data.
            if (p.PlotRange.IsEmpty || mData.Count == 0)
            {
                return;
            }

            GraphicsState state = p.Graphics.Save();
            try
            {
                using (DisposableCollection dispose = new DisposableCollection())
                {
                    Dictionary<string, Pen> linecache = new Dictionary<string, Pen>();

                    PIVValue lastpt = mData.GetLastItem();
                    for (int i = 0; i < lastpt.Points.Length; i++)
                    {
                        PivPoint pt = lastpt.Points[i];

                        Pen pen = null;
                        if (!linecache.TryGetValue(pt.Label, out pen))
                        {
                            pen = new Pen(pt.Color, pt.LineThickness);
                            dispose.Add(pen);
                            linecache[pt.Label] = pen;
                        }

                        int ppvalposition = (int)Math.Round(p.ValueScale.ValuePosition(pt.Value), 0);

                        // Both ends come from the plot rectangle, so the line spans the plot
                        // regardless of where the bar data lies in time.
                        int xpos1 = (int)Math.Round(p.PlotRect.Left, MidpointRounding.AwayFromZero);
                        int xpos2 = (int)Math.Round(p.PlotRect.Right, MidpointRounding.AwayFromZero);
                        if (xpos1 < xpos2)
                        {
                            p.Graphics.DrawLine(pen, xpos1, ppvalposition, xpos2, ppvalposition);
                            this.RegisterObjectRegion(new LineRegion(xpos1, ppvalposition, xpos2, ppvalposition));
                            // Here the label side follows PriceLabelPosition, unlike the
                            // historical drawing.
                            PaintLabel(p.Graphics, p.PlotRect, ppvalposition, mLabelPosition, pt.Label, pt.Value, pt.Color);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("PivotPointStudy.DrawChartPlot(), Render error. {0}", ex);
            }
            finally
            {
                p.Graphics.Restore(state);
            }
        }

        /// <summary>
        /// Paints a price tag reading "label: price" in a lightened fill with a colored border and
        /// text. The box sits 10 pixels inside the chosen plot edge, and a 5-pixel arrow on the
        /// side facing the value scale points to vpos. Does nothing when price labels are off.
        /// </summary>
        private void PaintLabel(Graphics g, RectangleF plotrect, float vpos, LabelPosition labelpos, string label, double tickprice, Color color)
        {
            if (!mDisplayLabels) return;

            using (DisposableCollection dispose = new DisposableCollection())
            {
                Brush back = new SolidBrush(DrawingUtil.Lighten(color, 180));
                dispose.Add(back);
                Brush fore = new SolidBrush(color);
                dispose.Add(fore);
                Pen border = new Pen(color);
                dispose.Add(border);

                Font font = this.Panel.Chart.Font;

                // Centred, unwrapped and untrimmed typographic format, so the measured size
                // matches the drawn text.
                StringFormat sf = new StringFormat(StringFormat.GenericTypographic);
                sf.Trimming = StringTrimming.None;
                sf.Alignment = StringAlignment.Center;
                sf.LineAlignment = StringAlignment.Center;
                sf.FormatFlags |= StringFormatFlags.NoWrap;
                dispose.Add(sf);

                string ppvalstr = GetFormattedPrice(tickprice);
                string text = String.Format("{0}: {1}", label, ppvalstr);
                // Padding adds 2 pixels of width and 3 of height. Text measuring 60 by 14 gives a
                // 62 by 17 box, which on the right side starts at plotrect.Right - 72.
                SizeF size = g.MeasureString(text, font, int.MaxValue, sf);
                size = new SizeF(size.Width + 2, size.Height + 3);

                // The box is vertically centred on vpos in both branches below; only its
                // horizontal anchor depends on labelpos.
                float left = labelpos == LabelPosition.Left ?
                    plotrect.Left + 10 :
                    plotrect.Right - size.Width - 10;

                // The arrow faces whichever side the value scale is on, independent of which plot
                // edge the box sits at.
                if (this.Panel.Chart.ChartProperties.ValueScalePosition == ValueScalePosition.Left)
                {
                    // pointing to left scale
                    RectangleF rect = new RectangleF(left, vpos - size.Height / 2, size.Width, size.Height);

                    GraphicsPath path = new GraphicsPath();
                    dispose.Add(path);
                    path.AddLine(rect.Left - 5, vpos, rect.Left, rect.Top);
                    path.AddLine(rect.Left, rect.Top, rect.Right, rect.Top);
                    path.AddLine(rect.Right, rect.Top, rect.Right, rect.Bottom);
                    path.AddLine(rect.Right, rect.Bottom, rect.Left, rect.Bottom);
                    path.AddLine(rect.Left, rect.Bottom, rect.Left - 5, vpos);
                    path.CloseFigure();

                    g.FillPath(back, path);
                    g.DrawPath(border, path);

                    rect.Offset(-2, 0);

                    g.DrawString(text, font, fore, rect, sf);
                }
                else
                {
                    // pointing to right scale
                    RectangleF rect = new RectangleF(left, vpos - size.Height / 2, size.Width, size.Height);

                    GraphicsPath path = new GraphicsPath();
                    dispose.Add(path);
                    path.AddLine(rect.Right + 5, vpos, rect.Right, rect.Bottom);
                    path.AddLine(rect.Right, rect.Bottom, rect.Left, rect.Bottom);
                    path.AddLine(rect.Left, rect.Bottom, rect.Left, rect.Top);
                    path.AddLine(rect.Left, rect.Top, rect.Right, rect.Top);
                    path.AddLine(rect.Right, rect.Top, rect.Right + 5, vpos);

                    g.FillPath(back, path);
                    g.DrawPath(border, path);

                    rect.Offset(1, 0);

                    g.DrawString(text, font, fore, rect, sf);
                }
            }
        }

        /// <summary>
        /// Evaluates the level and midpoint functions for each bar from startidx to the end of the
        /// bar series, always against the bar mBarsBack positions earlier. The resulting sets are
        /// appended to mData inside one BeginUpdate/EndUpdate bracket.
        /// </summary>
        private void ComputeStudy(PIVValue startpt)
        {
            var distroll = BarData;
            // Too few bars for the offset means nothing is computed; with BarsBack 2 at least 3
            // bars are needed.
            if (distroll.Count < mBarsBack + 1)
            {
                return;
            }

            // Fresh runs start at index mBarsBack, the first bar that has a bar that many
            // positions earlier; updates resume at the stored index of the last set.
            int startidx = mBarsBack;
            if (startpt != null)
                startidx = startpt.DataIndex;

            mData.BeginUpdate();
            try
            {
                // Set by the wrapper when the function it just ran failed; each caller reads it
                // right after the call to drop that function for the rest of the pass.
                bool haltfunc = false;

                // Runs one level function against the shared context and turns an infinite result,
                // a NaN result or a thrown exception into null, with a traced error and a red
                // notification naming the level. A null result from the function itself passes
                // through without halting.
                Func<Func<PPContext, double?>, PPContext, string, double?> func = (getfunc, ppcc, funcname) =>
                {
                    haltfunc = false;
                    try
                    {
                        // The context is reset before every single evaluation because one instance
                        // is reused for all functions and bars.
                        ppcc.Reset();
                        var ret = getfunc(ppcc);
                        // For example, a custom formula dividing by a zero-width range gives
                        // infinity here rather than an exception.
                        if (ret.HasValue && double.IsInfinity(ret.Value))
                        {
                            Tracing.ErrorTrace("PivotPointStudy.ComputeStudy(), Execution of function '{0}' resulted in an infinite value (probably due to a division by zero).", funcname);
                            this.mErrorNotifications.Add(new Summary(SummaryIcon.Empty, String.Format("{0} experienced a error during computation.", funcname), Color.Red));
                            haltfunc = true;
                            return null;
                        }
                        if (ret.HasValue && double.IsNaN(ret.Value))
                        {
                            Tracing.ErrorTrace("PivotPointStudy.ComputeStudy(), Execution of function '{0}' resulted in an NaN value.", funcname);
                            this.mErrorNotifications.Add(new Summary(SummaryIcon.Empty, String.Format("{0} experienced a error during computation.", funcname), Color.Red));
                            haltfunc = true;
                            return null;
                        }
                        return ret;
                    }
                    catch (Exception ex)
                    {
                        // The message names the level, for example R2 or MPP/R1, as passed by the
                        // caller.
                        Tracing.ErrorTrace("PivotPointStudy.ComputeStudy(), Execution of function '{0}' resulted in a runtime error: {1}", funcname, ex);
                        this.mErrorNotifications.Add(new Summary(SummaryIcon.Empty, String.Format("{0} experienced a error during computation.", funcname), Color.Red));
                        haltfunc = true;
                        return null;
                    }
                };

                // One context is reused for every bar and function. It receives the bar series and
                // the nine level functions as they stand at this point, so nulling a field later
                // in the loop does not change what the context holds.
                PPContext curbar = new PPContext(distroll)
                {
                    R4 = r4,
                    R3 = r3,
                    R2 = r2,
                    R1 = r1,
                    PP = pp,
                    S1 = s1,
                    S2 = s2,
                    S3 = s3,
                    S4 = s4
                };

                for (int i = startidx; i < distroll.Count; i++)
                {
                    //*NOTE* Values for each day are the pivot pts of the PREVIOUS day!!!		

                    var curpt = distroll[i];
                    // BarsBack calcs are based on putting markers in the current day (makes it clear where they will fall inside the bars)
                    // but we need to get the previous bar for calculations
                    var prevpt = distroll[i - mBarsBack];
                    // Example with BarsBack 1: at i = 5 the levels come from bar 4 and are stored
                    // under bar 5's time. With BarsBack 0 each bar is evaluated against itself.
                    curbar.CurrentBar = prevpt;

                    // Points are added in a fixed order, R4 down to S4 and then the midpoints from
                    // the top down. This order sets the summary order and the index pairing in the
                    // historical drawing.
                    List<PivPoint> vals = new List<PivPoint>();
                    // A level is computed only when its function exists and the requested level
                    // count reaches it: R4 and S4 need 4, R3 and S3 need 3, and so on; PP has no
                    // level limit.
                    if (r4 != null && mSuppResLevels >= 4)
                    {
                        var r4result = func(r4, curbar, "R4");
                        // After a failure the function is dropped, so later bars do not repeat the
                        // error and notification.
                        if (haltfunc)
                            r4 = null;
                        if (r4result != null)
                        {
                            vals.Add(new PivPoint(PPLineID.R4, "R4", r4result.Value, mR4LineColor, mLineThickness));
                        }
                    }
                    if (r3 != null && mSuppResLevels >= 3)
                    {
                        var r3result = func(r3, curbar, "R3");
                        if (haltfunc)
                            r3 = null;
                        if (r3result != null)
                        {
                            vals.Add(new PivPoint(PPLineID.R3, "R3", r3result.Value, mR3LineColor, mLineThickness));
                        }
                    }
                    if (r2 != null && mSuppResLevels >= 2)
                    {
                        var r2result = func(r2, curbar, "R2");
                        if (haltfunc)
                            r2 = null;
                        if (r2result != null)
                        {
                            vals.Add(new PivPoint(PPLineID.R2, "R2", r2result.Value, mR2LineColor, mLineThickness));
                        }
                    }
                    if (r1 != null && mSuppResLevels >= 1)
                    {
                        var r1result = func(r1, curbar, "R1");
                        if (haltfunc)
                            r1 = null;
                        if (r1result != null)
                        {
                            vals.Add(new PivPoint(PPLineID.R1, "R1", r1result.Value, mR1LineColor, mLineThickness));
                        }
                    }
                    if (pp != null)
                    {
                        var ppresult = func(pp, curbar, "PP");
                        if (haltfunc)
                            pp = null;
                        // Rechecks pp so a PP that just failed adds nothing for this bar.
                        if (pp != null && ppresult != null)
                        {
                            vals.Add(new PivPoint(PPLineID.PP, "PP", ppresult.Value, mPPLineColor, mLineThickness));
                        }
                    }
                    if (s1 != null && mSuppResLevels >= 1)
                    {
                        var s1result = func(s1, curbar, "S1");
                        if (haltfunc)
                            s1 = null;
                        if (s1result != null)
                        {
                            vals.Add(new PivPoint(PPLineID.S1, "S1", s1result.Value, mS1LineColor, mLineThickness));
                        }
                    }
                    if (s2 != null && mSuppResLevels >= 2)
                    {
                        var s2result = func(s2, curbar, "S2");
                        if (haltfunc)
                            s2 = null;
                        if (s2result != null)
                        {
                            vals.Add(new PivPoint(PPLineID.S2, "S2", s2result.Value, mS2LineColor, mLineThickness));
                        }
                    }
                    if (s3 != null && mSuppResLevels >= 3)
                    {
                        var s3result = func(s3, curbar, "S3");
                        if (haltfunc)
                            s3 = null;
                        if (s3result != null)
                        {
                            vals.Add(new PivPoint(PPLineID.S3, "S3", s3result.Value, mS3LineColor, mLineThickness));
                        }
                    }
                    if (s4 != null && mSuppResLevels >= 4)
                    {
                        var s4result = func(s4, curbar, "S4");
                        if (haltfunc)
                            s4 = null;
                        if (s4result != null)
                        {
                            vals.Add(new PivPoint(PPLineID.S4, "S4", s4result.Value, mS4LineColor, mLineThickness));
                        }
                    }


                    // mid lines
                    if (mr34 != null && mMidLevels >= 4)
                    {
                        #region R3-4
                        // Midpoints follow the same gates using MidLevels: PP/R1 and PP/S1 need 1,
                        // up to R3/R4 and S3/S4 needing 4. They carry PPLineID.Mid, an empty label
                        // and the midpoint color and thickness.
                        var r34result = func(mr34, curbar, "MR3/R4");
                        if (haltfunc)
                            mr34 = null;
                        if (r34result != null)
                        {
                            vals.Add(new PivPoint(PPLineID.Mid, "", r34result.Value, mMidLineColor, mMidLineThickness));
                        }
                        #endregion
                    }
                    if (mr23 != null && mMidLevels >= 3)
                    {
                        #region R2-3
                        var r23result = func(mr23, curbar, "MR2/R3");
                        if (haltfunc)
                            mr23 = null;
                        if (r23result != null)
                        {
                            vals.Add(new PivPoint(PPLineID.Mid, "", r23result.Value, mMidLineColor, mMidLineThickness));
                        }
                        #endregion
                    }
                    if (mr12 != null && mMidLevels >= 2)
                    {
                        #region R1-2
                        var r12result = func(mr12, curbar, "MR1/R2");
                        if (haltfunc)
                            mr12 = null;
                        if (r12result != null)
                        {
                            vals.Add(new PivPoint(PPLineID.Mid, "", r12result.Value, mMidLineColor, mMidLineThickness));
                        }
                        #endregion
                    }
                    if (mr01 != null && mMidLevels >= 1)
                    {
                        #region P-R1
                        var pr1result = func(mr01, curbar, "MPP/R1");
                        if (haltfunc)
                            mr01 = null;
                        if (pr1result != null)
                        {
                            vals.Add(new PivPoint(PPLineID.Mid, "", pr1result.Value, mMidLineColor, mMidLineThickness));
                        }
                        #endregion
                    }
                    if (ms01 != null && mMidLevels >= 1)
                    {
                        #region P-S1
                        var p1result = func(ms01, curbar, "MPP/S1");
                        if (haltfunc)
                            ms01 = null;
                        if (p1result != null)
                        {
                            vals.Add(new PivPoint(PPLineID.Mid, "", p1result.Value, mMidLineColor, mMidLineThickness));
                        }
                        #endregion

                    }
                    if (ms12 != null && mMidLevels >= 2)
                    {
                        #region S1-2
                        var s12result = func(ms12, curbar, "MS1/S2");
                        if (haltfunc)
                            ms12 = null;
                        if (s12result != null)
                        {
                            vals.Add(new PivPoint(PPLineID.Mid, "", s12result.Value, mMidLineColor, mMidLineThickness));
                        }
                        #endregion
                    }
                    if (ms23 != null && mMidLevels >= 3)
                    {
                        #region S2-3
                        var s23result = func(ms23, curbar, "MS2/S3");
                        if (haltfunc)
                            ms23 = null;
                        if (s23result != null)
                        {
                            vals.Add(new PivPoint(PPLineID.Mid, "", s23result.Value, mMidLineColor, mMidLineThickness));
                        }
                        #endregion
                    }
                    if (ms34 != null && mMidLevels >= 4)
                    {
                        #region S3-4
                        var s34result = func(ms34, curbar, "MS3/S4");
                        if (haltfunc)
                            ms34 = null;
                        if (s34result != null)
                        {
                            vals.Add(new PivPoint(PPLineID.Mid, "", s34result.Value, mMidLineColor, mMidLineThickness));
                        }
                        #endregion
                    }

                    // A set is stored only if some level produced a value and the current bar has
                    // a preceding bar in the series.
                    if (vals.Count > 0)
                    {
                        var prev = distroll.GetPreceedingItem(curpt.Time);
                        if (prev != null)
                        {
                            // Day-level and longer intervals store the set under the bar's trade
                            // date, which the historical drawing places on the trade-date scale;
                            // shorter intervals keep the bar time.
                            bool daylevel = this.BarInterval >= DALLEDEX.T4Chart.BarInterval.OneDay;
                            DateTime timevalforsave = curpt.Time;
                            if (daylevel)
                            {
                                timevalforsave = curpt.TradeDate;
                            }
                            // The loop index is kept as DataIndex so OnUpdateStudy can restart
                            // from this bar.
                            mData.AddDataPoint(new PIVValue(timevalforsave, vals.ToArray(), i));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // An unexpected failure ends the pass with the sets stored so far, and EndUpdate
                // still runs in the finally block.
                Tracing.ErrorTrace("PivotPointStudy.ComputeStudy() Computation failed. {0}", ex);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        #endregion


        #region IDataProvider Members

        /// <summary>
        /// Shared description of the published series: one field named PIVPT holding
        /// PIVValue.Value, the PP level or the first level, formatted with three decimals.
        /// </summary>
        private static readonly DataDefinition DataDef;
        static PivotPointStudy()
        {
            DataDef = new DataDefinition("PIVPT", typeof(PIVValue));
            DataDef.AddDataField(new DataField<PIVValue, double>(
                "PIVPT",
                v => v.Value, true, "{0:N3}", true, true));
        }

        public DataDefinition DataDefinition { get { return DataDef; } }
        /// <summary>
        /// Exposes the stored sets directly as the data source; their updates reach subscribers
        /// through DataSourceUpdated.
        /// </summary>
        public IDataSource Data { get { return mData; } }


        #endregion




        #region IStudyData Members


        public string ObjectName { get { return StudyName; } }

        public string ObjectId { get { return Id; } }

        public string Category { get { return Panel.Category; } }

        #endregion

        #region IConfigurable Members

        /// <summary>
        /// A new category object is built on each read from the study's id and current name.
        /// </summary>
        public IConfigCategory ConfigCategory
        {
            get
            {
                return new SimpleConfigCategory(UniqueId, StudyName);
            }
        }

        #endregion



        #region Filtering
        /// <summary>
        /// Returns true for properties the configuration should leave out. PriceLabelPosition is
        /// dropped in historical mode. For any method other than Custom every per-level formula and
        /// custom text is dropped. Under Custom, a level's custom text shows only when its selector
        /// is Custom, and its color is dropped when its selector is None. Midpoint options are
        /// dropped while midpoints are off, and the eight midpoint formulas show only with
        /// midpoints on and the Custom midpoint method.
        /// </summary>
        public bool FilterProperty(string propertyname)
        {
            if (propertyname == "PriceLabelPosition" && mDisplayHistoricalValues)
                return true;

            if (mMethod != ComputationMethod.Custom)
            {
                if (propertyname == "R4Formula" ||
                    propertyname == "R4CustomFormula" ||
                    propertyname == "R3Formula" ||
                    propertyname == "R3CustomFormula" ||
                    propertyname == "R2Formula" ||
                    propertyname == "R2CustomFormula" ||
                    propertyname == "R1Formula" ||
                    propertyname == "R1CustomFormula" ||
                    propertyname == "PPFormula" ||
                    propertyname == "PPCustomFormula" ||
                    propertyname == "S1Formula" ||
                    propertyname == "S1CustomFormula" ||
                    propertyname == "S2Formula" ||
                    propertyname == "S2CustomFormula" ||
                    propertyname == "S3Formula" ||
                    propertyname == "S3CustomFormula" ||
                    propertyname == "S4Formula" ||
                    propertyname == "S4CustomFormula")
                    return true;
            }
            else
            {
                if ((R4Formula != R4Formulas.Custom || R4Formula == R4Formulas.None) && propertyname == "R4CustomFormula")
                    return true;
                if ((R3Formula != R3Formulas.Custom || R3Formula == R3Formulas.None) && propertyname == "R3CustomFormula")
                    return true;
                if ((R2Formula != R2Formulas.Custom || R2Formula == R2Formulas.None) && propertyname == "R2CustomFormula")
                    return true;
                if ((R1Formula != R1Formulas.Custom || R1Formula == R1Formulas.None) && propertyname == "R1CustomFormula")
                    return true;
                if ((PPFormula != PPFormulas.Custom || PPFormula == PPFormulas.None) && propertyname == "PPCustomFormula")
                    return true;
                if ((S1Formula != S1Formulas.Custom || S1Formula == S1Formulas.None) && propertyname == "S1CustomFormula")
                    return true;
                if ((S2Formula != S2Formulas.Custom || S2Formula == S2Formulas.None) && propertyname == "S2CustomFormula")
                    return true;
                if ((S3Formula != S3Formulas.Custom || S3Formula == S3Formulas.None) && propertyname == "S3CustomFormula")
                    return true;
                if ((S4Formula != S4Formulas.Custom || S4Formula == S4Formulas.None) && propertyname == "S4CustomFormula")
                    return true;

                if (R4Formula == R4Formulas.None && propertyname == "R4LineColor")
                    return true;
                if (R3Formula == R3Formulas.None && propertyname == "R3LineColor")
                    return true;
                if (R2Formula == R2Formulas.None && propertyname == "R2LineColor")
                    return true;
                if (R1Formula == R1Formulas.None && propertyname == "R1LineColor")
                    return true;
                if (PPFormula == PPFormulas.None && propertyname == "PPLineColor")
                    return true;
                if (S1Formula == S1Formulas.None && propertyname == "S1LineColor")
                    return true;
                if (S2Formula == S2Formulas.None && propertyname == "S2LineColor")
                    return true;
                if (S3Formula == S3Formulas.None && propertyname == "S3LineColor")
                    return true;
                if (S4Formula == S4Formulas.None && propertyname == "S4LineColor")
                    return true;
            }

            if (!DisplayMidpoints &&
                (propertyname == "MidComputation" ||
                propertyname == "MidLevels" ||
                propertyname == "MidLineColor" ||
                propertyname == "MidLineThickness"))
                return true;

            if (!mDisplayMidpoints || mMidMethod != MidComputationMethod.Custom)
                if (propertyname == "MidR34CustomFormula" ||
                    propertyname == "MidR23CustomFormula" ||
                    propertyname == "MidR12CustomFormula" ||
                    propertyname == "MidR01CustomFormula" ||
                    propertyname == "MidS01CustomFormula" ||
                    propertyname == "MidS12CustomFormula" ||
                    propertyname == "MidS23CustomFormula" ||
                    propertyname == "MidS34CustomFormula")
                    return true;

            // Properties not covered above fall back to the base filtering.
            return this.IsPropertyFiltered(propertyname);
        }

        /// <summary>
        /// The summary layout and per-level summary switches are enabled only while DisplaySummary
        /// is on; every other property defers to IsPropertyEnabled.
        /// </summary>
        public bool IsEnabled(string propertyname)
        {
            if (propertyname == "ArrangeSummariesVertically" ||
                propertyname == "DisplayR4Summary" ||
                propertyname == "DisplayR3Summary" ||
                propertyname == "DisplayR2Summary" ||
                propertyname == "DisplayR1Summary" ||
                propertyname == "DisplayPPSummary" ||
                propertyname == "DisplayS1Summary" ||
                propertyname == "DisplayS2Summary" ||
                propertyname == "DisplayS3Summary" ||
                propertyname == "DisplayS4Summary")
                return this.DisplaySummary;
            return this.IsPropertyEnabled(propertyname);
        }


        #endregion
    }
}
