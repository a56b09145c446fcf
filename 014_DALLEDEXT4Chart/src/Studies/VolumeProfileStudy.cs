/*
 * Builds per-trade-date volume profiles from the chart's host data and draws them as horizontal
 * bars over the price panel. The profiles live in the sorted set mProfiles, keyed by trade date.
 * ComputeStudy fills and refreshes that set on each update or recompute. OnRecomputeStudy first
 * drops the current day's profile, and OnResetStudy disposes every profile. Paint goes through
 * DrawChartPlot, which takes each visible trade day, reserves indicator strips with
 * ComputeProfileLayout and scales every row against that day's largest row volume. GetSummary
 * reads the same set to report the volume at a hovered price, and FilterProperty and IsEnabled
 * hide or disable settings according to the chosen display type.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

using DALLEDEX;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.MarketProfile;
using DALLEDEX.T4Chart.MarketProfile.ChartData;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Grid.Types.Extensions;
using DALLEDEX.T4Grid.Util;

#endregion Using Directives

namespace DALLEDEX.T4Chart.Studies
{
    /// <summary>
    /// The attributes give the study's short name "VPR", its display name, its overlay type and
    /// category, and the title and description used for its configuration.
    /// </summary>
    [Study("VPR", "Volume Profile (VPR)", StudyType.Overlay, StudyCategory.Overlay,
        Description= "Overlay of the current day's volume profile.",
        Enabled=true)]
    [ConfigurableAttribute("Volume Profile", "Displays an overlay of the current day's volume profile.", UserDefaults=true)]
    internal class VolumeProfileStudy : Study, IConfigurable2, IConfigurable
    {
        /// <summary>
        /// When true, ComputeStudy builds one profile per trade date in the series and
        /// DrawChartPlot draws each in its own day's span; when false, only the current trade day
        /// is handled.
        /// </summary>
        private bool mDisplayHistoricalProfiles = false;
        /// <summary>
        /// Edge of the profile area the bars grow from; it is read both by ComputeProfileLayout
        /// (through AnchorSide) and directly by the bar drawing in DrawChartPlot.
        /// </summary>
        private ProfileSide mSide = ProfileSide.Right;

        /// <summary>
        /// Percentage of the profile area's width that the largest row's bar spans; smaller rows
        /// get a proportionally shorter bar.
        /// </summary>
        private int mProportionalWidth = 20;
        private Color mProfileColor = Color.Black;

        /// <summary>
        /// Opacity as a percentage; DrawChartPlot multiplies it by 2.25 to get an alpha value, so
        /// 100 becomes 225 and 25 becomes 56.
        /// </summary>
        private int mUnderlayAlpha = 25;
        /// <summary>
        /// Transparent means PercentPOC mode uses POCProfileColorScheme as it stands; any other
        /// color makes DrawChartPlot derive ten shades of it instead.
        /// </summary>
        private Color mPOCProfileColor = Color.Transparent;
        private bool mReversePOCProfile = false;
        
        /// <summary>
        /// These three settings only affect the BidOffer and OfferBid display types; otherwise the
        /// chart's own bid and offer colors are used.
        /// </summary>
        private bool mUseCustomBidOfferColors = false;
        private Color mCustomBidColor = Color.FromArgb(96, 96, 255);
        private Color mCustomOfferColor = Color.FromArgb(255, 96, 96);
        
        /// <summary>
        /// Ten colors indexed by a row's volume decile in PercentPOC mode: index 0 for the lightest
        /// rows, index 9 for rows at or near the day's largest volume.
        /// </summary>
        public static readonly Color[] POCProfileColorScheme = new Color[]
        {
            Color.FromArgb(unchecked((int)0xFF0054FF)),
            Color.FromArgb(unchecked((int)0xFF00FFF4)),
            Color.FromArgb(unchecked((int)0xFF00FF10)),
            Color.FromArgb(unchecked((int)0xFFD7FF00)),
            Color.FromArgb(unchecked((int)0xFFFDFF00)),
            Color.FromArgb(unchecked((int)0xFFFFD200)),
            Color.FromArgb(unchecked((int)0xFFFFA000)),
            Color.FromArgb(unchecked((int)0xFFFF6E00)),
            Color.FromArgb(unchecked((int)0xFFFF0000)),
            Color.FromArgb(unchecked((int)0xFFFF00F0))
        };
        
        /// <summary>
        /// Value-area settings: whether to show it, whether as a separate strip, a background band
        /// or bar coloring, and in which color.
        /// </summary>
        private bool mDisplayVAVo = false;
        private IndicatorDisplayType mVAVoIndicator = IndicatorDisplayType.Background;
        private Color mVAVoColor = Color.LightBlue;
              
        /// <summary>
        /// Point-of-control settings, with the same three display choices as the value area.
        /// </summary>
        private bool mDisplayPOC = false;
        private IndicatorDisplayType mPOCVoIndicator = IndicatorDisplayType.Background;
        private Color mPOCVoColor = Color.Purple;
              

        #region Properties

        /// <summary>
        /// Profiles are found by passing a trade date to FindItem; each entry is disposed when it
        /// is removed from the set or the set is cleared.
        /// </summary>
        private TreeSet<ProfileData> mProfiles = null;

        /// <summary>
        /// Master switch for the hover summary; IsEnabled also uses it to enable or disable the two
        /// options below it.
        /// </summary>
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup="Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary
        {
            get;
            set;
        } = true;

        [PropertyConfig("Display Volume Value", "Display the volume at the hovered price.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayVolumeSummary
        {
            get;
            set;
        } = true;

        [PropertyConfig("Display Volume % Value", "Display the volume % at the hovered price.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayVolumePctSummary
        {
            get;
            set;
        } = true;
        #endregion Properties

        #region Constructors

        /// <summary>
        /// Both constructors start with an empty profile set; profiles are only created later by
        /// ComputeStudy.
        /// </summary>
        public VolumeProfileStudy(ChartPanel panel, BarInterval interval, IMarket market, string restoreID)
            : base(panel, interval, market, restoreID, "VPR")
        {
            mProfiles = new TreeSet<ProfileData>( new ProfileDataComparer() );
        }

        public VolumeProfileStudy(BarDataSeries series)
            : base(series)
        {
            mProfiles = new TreeSet<ProfileData>( new ProfileDataComparer() );
        }

        #endregion Constructors

        /// <summary>
        /// An empty string is replaced by "VPR" before storing; any other value is stored as given
        /// and OnConfigChanged is raised.
        /// </summary>
        [PropertyConfig("Custom Label", "Custom label for this study.", 0)]
        [DefaultValue("VPR")]
        [DefaultOverridableAttribute(false)]
        public string Label
        {
            get { return CustomLabel; }
            set
            {
                if (value == string.Empty)
                {
                    value = "VPR";
                }
                CustomLabel = value;
                OnConfigChanged();
            }
        }

        [PropertyConfig("Display Historical Profiles", "Whether to display a separate profile for each trading day, or just the current day.", 1)]
        [DefaultValue( false )]
        public bool DisplayHistoricalProfiles
        {
            get { return mDisplayHistoricalProfiles; }
            set
            {
                // Comparing before assigning means RecomputeStudy runs only on a real change,
                // since a recompute throws away and rebuilds the current day's profile.
                bool dirty = ( mDisplayHistoricalProfiles != value );
                mDisplayHistoricalProfiles = value;

                if( dirty )
                {
                    RecomputeStudy();
                }
            }
        }

        /// <summary>
        /// Changing the side only affects drawing, so this setter does not recompute anything.
        /// </summary>
        [PropertyConfig("Anchor Side", "Anchor side of the profile.", 2)]
        [DefaultValue( ProfileSide.Right )]
        public ProfileSide AnchorSide
        {
            get { return mSide; }
            set
            {
                mSide = value;
            }
        }

        /// <summary>
        /// The 0 to 100 limits sit on the attribute; the setter itself stores any value.
        /// </summary>
        [PropertyConfig("Proportional Width", "Percentage of the chart width to use for the profile display.", 3, MinValue = 0, MaxValue = 100 )]
        [DefaultValue( 20 )]
        public int ProportionalWidth
        {
            get { return mProportionalWidth; }
            set
            {
                mProportionalWidth = value;
            }
        }

        [PropertyConfig("Opacity", "The amount of transparency in the underlay.", 4, MinValue = 0, MaxValue = 100 )]
        [DefaultValue(25)]
        public int UnderlayAlpha
        {
            get { return mUnderlayAlpha; }
            set { mUnderlayAlpha = value; }
        }

        /// <summary>
        /// Auto property with no initializer, so it starts as the enum's first member, TotalVolume,
        /// which matches the declared default.
        /// </summary>
        [PropertyConfig("Profile Display", "How to display the profile bars.", 5)]
        [DefaultValue(ProfileDisplayType.TotalVolume)]
        public ProfileDisplayType DisplayType
        {
            get;
            set;
        }
        
        [PropertyConfig("Bar Color", "The color to draw the profile bars.", 6)]
        [DefaultValue(typeof(Color), "Black")]
        public Color ProfileColor
        {
            get { return mProfileColor; }
            set { mProfileColor = value; }
        }
        
        /// <summary>
        /// Edited with a custom editor; the value is only read when DisplayType is PercentPOC.
        /// </summary>
        [PropertyConfig("POC Profile Colors", "Color scheme to use to color code the POC profile.", 7, CustomEditor="VolumeProfilePOCHighlightColor")]
        [DefaultValue(typeof(Color), "Transparent")]
        public Color POCProfileColor
        {
            get { return mPOCProfileColor; }
            set { mPOCProfileColor = value; }
        }
        
        [PropertyConfig("Reverse POC Profile", "Reverses POC profile colors.", 8)]
        [DefaultValue(false)]
        public bool ReversePOCProfile
        {
            get { return mReversePOCProfile; }
            set { mReversePOCProfile = value; }
        }

        [PropertyConfig("Use Custom Bid/Offer Colors", "Whether to use custom bid/offer colors instead of the system colors.", 17)]
        [DefaultValue(false)]
        public bool UseCustomBidOfferColors
        {
            get { return mUseCustomBidOfferColors; }
            set { mUseCustomBidOfferColors = value; }
        }

        [PropertyConfig("Custom Bid Color", "The custom bid color to use.", 18)]
        [DefaultValue(typeof(Color), "#6666ff")]
        public Color CustomBidColor
        {
            get { return mCustomBidColor; }
            set { mCustomBidColor = value; }
        }  
              
        [PropertyConfig("Custom Offer Color", "The custom offer color.", 19)]
        [DefaultValue(typeof(Color), "#ff6666")]
        public Color CustomOfferColor
        {
            get { return mCustomOfferColor; }
            set { mCustomOfferColor = value; }
        }         
                
        [PropertyConfig("Display Value Area (VAVo)", "Whether to display the volume value area. Prices that cover 70% of the volume traded.", 20)]
        [DefaultValue(false)]
        public bool DisplayVAVo
        {
            get { return mDisplayVAVo; }
            set { mDisplayVAVo = value; }
        }
        
        [PropertyConfig("VA Display", "How to display the value area.", 21)]
        [DefaultValue(IndicatorDisplayType.Background)]
        public IndicatorDisplayType VAVoIndicator
        {
            get { return mVAVoIndicator; }
            set { mVAVoIndicator = value; }
        }

        [PropertyConfig("Value Area Color", "The color to use to indicate the value area.", 22)]
        [DefaultValue(typeof(Color), "LightBlue")]
        public Color VAVoColor
        {
            get { return mVAVoColor; }
            set { mVAVoColor = value; }
        }
        
        [PropertyConfig("Display Point of Control (POCVo)", "Whether to display the volume point of control. Price at which the most volume traded.", 23)]
        [DefaultValue(false)]
        public bool DisplayPOC
        {
            get { return mDisplayPOC; }
            set { mDisplayPOC = value; }
        }
        
        [PropertyConfig("POC Display", "How to display the point of control.", 24)]
        [DefaultValue(IndicatorDisplayType.Background)]
        public IndicatorDisplayType POCVoIndicator
        {
            get { return mPOCVoIndicator; }
            set { mPOCVoIndicator = value; }
        }

        [PropertyConfig("POC Color", "The color to use to indicate the point of control.", 25)]
        [DefaultValue(typeof(Color), "Purple")]
        public Color POCVoColor
        {
            get { return mPOCVoColor; }
            set { mPOCVoColor = value; }
        }
        

        /// <summary>
        /// The identifier is the study's unique id as a string, and ObjectId returns the same
        /// value.
        /// </summary>
        public override string Id
        {
            get { return this.UniqueId.ToString(); }
        }

        /// <summary>
        /// The study name is simply the current label, so renaming the label renames the study
        /// everywhere StudyName is shown.
        /// </summary>
        public override string StudyName
        {
            get { return string.Format( "{0}", this.Label ); }
        }

        /// <summary>
        /// Builds the hover text for a price: it picks a trade day, looks up that day's profile,
        /// rounds the price to the market's tick and reports the matching row. The result is
        /// Summary.Empty when the summary is off, there are no bars, no time or value is given, or
        /// no profile or row matches.
        /// </summary>
        protected override Summary GetSummary(DateTime time, double? value)
        {
            if (DisplaySummary == false)
                return Summary.Empty;

            Summary summary = Summary.Empty;

            BarDataSeries chartBars = Chart.PrimaryBars.BarData;
            if (chartBars == null || chartBars.IsEmpty)
                return summary;

            // DateTime.MaxValue or a null value means there is no hovered point, and the empty
            // summary is returned.
            if (time != DateTime.MaxValue && value!=null)
            {
                IBarDataPoint bar = null;

                // With historical profiles the profile comes from the bar nearest the hovered
                // time; otherwise, or when no bar is found there, the last bar's trade date picks
                // the current day's profile.
                if( DisplayHistoricalProfiles )
                {
                    bar = chartBars.GetNearestBar( time );
                }

                if( bar == null )
                {
                    bar = chartBars.GetLastBar();
                }

                DateTime tradeDate = bar.TradeDate;
                ProfileData p = mProfiles.FindItem<DateTime>(tradeDate);

                if (p != null)
                {
                    // Rounding to the market's price step makes the hovered value line up with a
                    // row price; without it GetRow would be asked for a price between rows.
                    Price pr = new Price((decimal)value.Value).RoundToNearest(this.Market);
                    TPORow tr = p.GetRow(pr);
                    if (tr != null)
                    {
                        if (DisplayVolumeSummary && DisplayVolumePctSummary)
                        {
                            // Example: a row volume of 250 in a day totalling 1000 gives 25.0,
                            // shown as "25%".
                            double volPct = 100.0 * tr.RowVolume / p.TotalVolume;
                            summary = new Summary(SummaryIcon.Line,
                                string.Format("{0}: {1}@{2} ({3:F0}%)",
                                Label,
                                tr.RowVolume,
                                GetFormattedPrice(tr.RowPrice),
                                volPct));
                        }
                        else if (DisplayVolumeSummary)
                        {
                            // Only the volume option is on, so the percentage is left out.
                            summary = new Summary(SummaryIcon.Line,
                                string.Format("{0}: {1}@{2}",
                                Label,
                                tr.RowVolume,
                                GetFormattedPrice(tr.RowPrice)));
                        }
                        else if (DisplayVolumePctSummary)
                        {
                            // Only the percentage option is on, so the row volume and price are
                            // left out.
                            double volPct = 100.0 * tr.RowVolume / p.TotalVolume;
                            summary = new Summary(SummaryIcon.Line,
                                string.Format("{0}: {1:F0}%",
                                Label,
                                volPct));
                        }
                    }
                }
            }

            return summary;
        }


        public override StudyPosition DefaultPosition
        {
            get
            {
                return StudyPosition.Underlay;
            }
        }

        #region Rendering
        /// <summary>
        /// This study draws on its host panel's price scale and has no scale of its own.
        /// </summary>
        public override IValueScale CreateValueScale()
        {
            throw new System.NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies.");
        }

        /// <summary>
        /// An empty range: the study adds no values of its own to the vertical scale.
        /// </summary>
        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            return Range<double>.Empty;
        }

        public override TimeRange GetTimeRange()
        {
            return TimeRange.Max;
        }

        /// <summary>
        /// No earlier intervals are needed, because profiles come from host data and not from
        /// earlier bars.
        /// </summary>
        public override int PreceedingIntervals
        {
            get
            {
                return 0;
            }
        }

        /// <summary>
        /// A plain update goes straight to ComputeStudy, which refreshes only the current day and
        /// any profile flagged NeedsRecompute.
        /// </summary>
        protected override void OnUpdateStudy()
        {
            ComputeStudy();
        }

        /// <summary>
        /// When a profile for the current trade date exists, it alone is removed and disposed so
        /// ComputeStudy builds it fresh; when none exists, everything is reset, so every day is
        /// rebuilt.
        /// </summary>
        protected override void OnRecomputeStudy()
        {
            if( mProfiles != null )
            {
                DateTime currentTradeDate = Market.GetCurrentTradeDate();

                ProfileData currentProfile = mProfiles.FindItem<DateTime>( currentTradeDate );
                if( currentProfile != null )
                {
                    mProfiles.Remove( currentProfile );
                    currentProfile.Dispose();
                }
                else
                {
                    OnResetStudy();
                }
            }

            ComputeStudy();
        }

        public enum ProfileSide
        {
            Left,
            Right
        }

        /// <summary>
        /// Indicator draws a narrow strip beside the bars, Background fills a translucent band
        /// across the profile's width, and BarColor recolors the bars. In modes other than
        /// TotalVolume, BarColor is drawn as a background band.
        /// </summary>
        public enum IndicatorDisplayType
        {
            [Description("Indicator")]
            Indicator,
            [Description("Background")]
            Background,
            [Description("Bar Color")]
            BarColor
        }

        /// <summary>
        /// How each row is drawn: total volume in one bar, bid and offer volume side by side in
        /// either order, or total volume colored by its share of the day's largest row.
        /// </summary>
        public enum ProfileDisplayType
        {
            [Description("Total Volume at Price")]
            TotalVolume,
            [Description("Bid/Offer Breakdown (Bid First)")]
            BidOffer,
            [Description("Bid/Offer Breakdown (Offer First)")]
            OfferBid,
            [Description("Percent of POC")]
            PercentPOC
        }

        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }

        /// <summary>
        /// Horizontal bounds for the profile bars and the two indicator strips; the bounds of a
        /// strip that isn't shown stay 0.
        /// </summary>
        private struct ProfileLayout
        {
            public float vprX1;
            public float vprX2;
            public float vaIndX1;
            public float vaIndX2;
            public float pocIndX1;
            public float pocIndX2;
        }

        /// <summary>
        /// Starts with the bars spanning x1 to x2 and, when indicator strips are shown, carves them
        /// out of the anchored edge and moves the bar edge inward. Example, Left with both strips
        /// and x1 = 100: value area 100–106, POC strip 103–109, bars from 112. Right with only POC
        /// and x2 = 500: POC strip 494–500, bars up to 491.
        /// </summary>
        private ProfileLayout ComputeProfileLayout( float x1,
            float x2 )
        {
            ProfileLayout layout = new ProfileLayout();
            layout.vprX1 = x1;
            layout.vprX2 = x2;

            // Strip width 6 px, 3 px gap between the strips and the bars, and a padding factor of
            // 0.5 that lets the second strip overlap half of the first.
            float indDefaultWidth = 6;
            float indMargin = 3;
            float indPadding = 0.5f;

            bool hasVAvoInd = DisplayVAVo && VAVoIndicator == IndicatorDisplayType.Indicator;
            bool hasPocInd = DisplayPOC && POCVoIndicator == IndicatorDisplayType.Indicator;

            if( hasVAvoInd || hasPocInd )
            {
                if( AnchorSide == ProfileSide.Left )
                {
                    if( hasVAvoInd )
                    {
                        layout.vaIndX1 = x1;
                        layout.vaIndX2 = layout.vaIndX1 + indDefaultWidth;
                        layout.vprX1 = layout.vaIndX2 + indMargin;

                        if( hasPocInd )
                        {
                            // The POC strip is offset by ceil(6 × 0.5) = 3 px, so it overlaps half
                            // of the value-area strip instead of sitting beside it.
                            layout.pocIndX1 = layout.vaIndX1 + (float)Math.Ceiling( indDefaultWidth * ( 1 - indPadding ) );
                            layout.pocIndX2 = layout.pocIndX1 + indDefaultWidth;
                            layout.vprX1 = layout.pocIndX2 + indMargin;
                        }
                    }
                    else
                    {
                        layout.pocIndX1 = x1;
                        layout.pocIndX2 = layout.pocIndX1 + indDefaultWidth;
                        layout.vprX1 = layout.pocIndX2 + indMargin;
                    }
                }
                else
                {
                    if( hasVAvoInd )
                    {
                        layout.vaIndX2 = x2;
                        layout.vaIndX1 = layout.vaIndX2 - indDefaultWidth;
                        layout.vprX2 = layout.vaIndX1 - indMargin;

                        if( hasPocInd )
                        {
                            // Mirror of the left-side case: the POC strip ends 3 px inside the
                            // value-area strip's right edge.
                            layout.pocIndX2 = layout.vaIndX2 - (float)Math.Ceiling( indDefaultWidth * ( 1 - indPadding ) );
                            layout.pocIndX1 = layout.pocIndX2 - indDefaultWidth;
                            layout.vprX2 = layout.pocIndX1 - indMargin;
                        }
                    }
                    else
                    {
                        layout.pocIndX2 = x2;
                        layout.pocIndX1 = layout.pocIndX2 - indDefaultWidth;
                        layout.vprX2 = layout.pocIndX1 - indMargin;
                    }
                }
            }

            return layout;
        }

        /// <summary>
        /// For each trade day to show, it finds the horizontal span, draws any background bands,
        /// then the row bars, then the indicator strips, so the strips lie on top. Profiles that
        /// are missing or flagged for recompute are skipped with a trace.
        /// </summary>
        private void DrawChartPlot(PaintArgs p)
        {
            if (p.PlotRange.IsEmpty || mProfiles.Count == 0)
            {
                return;
            }

            // The graphics state is saved before smoothing is changed and restored in the finally
            // block, so later painters keep their settings even if drawing fails.
            GraphicsState state = p.Graphics.Save();
            p.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
            p.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality;

            try
            {

                // Pens and brushes come from a cache that is disposed when this block ends.
                using (GraphicsCache pens = new GraphicsCache())
                {
                    int fixedUnderlayAlpha = (int)(mUnderlayAlpha * 2.25);

                    // ys is the pixel height of one price step; offset is half of it, so a bar is
                    // centered on its price.
                    PriceScale ps = p.ValueScale as PriceScale;
                    float ys = ps.IntervalSize;
                    float offset = ys / 2;

                    BarDataSeries series = Chart.PrimaryBars.BarData;
                    if (series != null)
                    {
                        // With historical profiles every trade day within the visible time range
                        // is drawn; otherwise only the series' current trade day is.
                        TradeDateDataPoint[] tradeDays;
                        if (DisplayHistoricalProfiles)
                        {
                            tradeDays = series.GetTradeDaysBetween(p.PlotRange);
                        }
                        else
                        {
                            tradeDays = new TradeDateDataPoint[] { series.GetCurrentTradeDay() };
                        }

                        bool displayVAVoInd = DisplayVAVo && VAVoIndicator == IndicatorDisplayType.Indicator;
                        bool displayPOCInd = DisplayPOC && POCVoIndicator == IndicatorDisplayType.Indicator;

                        Color[] pocProfileColors = POCProfileColorScheme;
                        // A custom base color gives ten shades with brightness (1 − i/10) × 0.6 +
                        // 0.3, from 0.9 at index 0 down to 0.36 at index 9, so the heaviest rows
                        // are the darkest.
                        if( DisplayType == ProfileDisplayType.PercentPOC && POCProfileColor != Color.Transparent )
                        {
                            pocProfileColors = new Color[10];
                            for( int i = 0; i < 10; ++i )
                            {
                                double brightness = ( 1 - i / 10.0 ) * 0.6 + 0.3;
                                pocProfileColors[i] = POCProfileColor.SetBrightness(brightness);
                            }
                        }

                        for (int tdi = 0; tdi < tradeDays.Length; tdi++)
                        {
                            DateTime tradeDate = tradeDays[tdi].TradeDate;

                            // A single profile spans the whole plot width; historical profiles are
                            // narrowed to their own trade date's span on the time scale.
                            float x1 = p.PlotRect.Left;
                            float x2 = p.PlotRect.Right;

                            if (DisplayHistoricalProfiles)
                            {
                                Range<float> tdRange = p.TradeDateScale.GetTradeDatePositionsRange(tradeDays[tdi].TradeDate);
                                x1 = tdRange.Start;
                                x2 = tdRange.End;
                            }

                            // An end of float.MaxValue is treated as open-ended. A left-anchored
                            // profile gets the scale's average day width, or 200 px when that is
                            // not positive, and a right-anchored one ends at the plot's right
                            // edge.
                            if (x2 == float.MaxValue)
                            {
                                if (AnchorSide == ProfileSide.Left)
                                {
                                    if (p.TradeDateScale.AvergeWidth > 0)
                                    {
                                        x2 = x1 + p.TradeDateScale.AvergeWidth;
                                    }
                                    else
                                    {
                                        x2 = x1 + 200;
                                    }
                                }
                                else
                                {
                                    x2 = p.PlotRect.Right;
                                }
                            }

                            // An empty or reversed span draws nothing for that day.
                            if (x2 > x1)
                            {
                                ProfileData pd = mProfiles.FindItem<DateTime>( tradeDate );
                                // A profile still flagged NeedsRecompute is not drawn, so
                                // half-built rows never appear.
                                if (pd != null && pd.NeedsRecompute == false )
                                {
                                    // Every bar is scaled against the day's largest row volume.
                                    // Example: maxVol 800, a row of 200, width 20% and a 500 px
                                    // profile area give 200/800 × 0.2 × 500 = 25 px.
                                    double maxVol = 0.0;

                                    foreach (TPORow r in pd.Rows)
                                    {
                                        if (r.RowVolume > 0)
                                        {
                                            maxVol = Math.Max(maxVol, r.RowVolume);
                                        }
                                    }

                                    ProfileLayout profileLayout = ComputeProfileLayout(x1, x2);

                                    if( x2 > x1 )
                                    {
                                        // The value-area band is drawn for Background, and for
                                        // BarColor when DisplayType isn't TotalVolume, since those
                                        // modes color bars by bid/offer or POC share. Its alpha is
                                        // 40 below the bars' own, floored at 0, so 56 becomes 16.
                                        if( DisplayVAVo && ( VAVoIndicator == IndicatorDisplayType.Background || ( 
                                            VAVoIndicator == IndicatorDisplayType.BarColor && DisplayType != ProfileDisplayType.TotalVolume ) ) )
                                        {
                                            // The value area's End price is the higher one and
                                            // maps to the smaller y; the half-row offsets stretch
                                            // the band to cover the outer rows fully.
                                            float vay1 = ps.ValuePosition((double)pd.VolumeValueArea.End.DecimalValue) - offset;
                                            float vay2 = ps.ValuePosition((double)pd.VolumeValueArea.Start.DecimalValue) + offset;
                                            p.Graphics.FillRectangle(pens.CreateBrush(Math.Max(0, fixedUnderlayAlpha - 40), VAVoColor), x1, vay1, x2 - x1, vay2 - vay1 );
                                        }

                                        if( DisplayPOC && ( POCVoIndicator == IndicatorDisplayType.Background || ( 
                                            POCVoIndicator == IndicatorDisplayType.BarColor && DisplayType != ProfileDisplayType.TotalVolume ) ) )
                                        {
                                            // The POC band is one row high, starting half a row
                                            // above the POC price.
                                            float poc = ps.ValuePosition((double)pd.POCvo.DecimalValue) - offset;
                                            p.Graphics.FillRectangle(pens.CreateBrush(Math.Max(0, fixedUnderlayAlpha - 40), POCVoColor), x1,poc,x2-x1,ys);
                                        }

                                        foreach (TPORow r in pd.Rows)
                                        {
                                            if (r.RowVolume > 0)
                                            {
                                                // Only rows with volume are drawn, and only if their
                                                // band reaches into the plot vertically; rows fully
                                                // above or below are skipped.
                                                float priceY = ps.ValuePosition((double)r.RowPrice.DecimalValue);
                                                Color rowColor = mProfileColor;
                                                Color rowOfferColor = mProfileColor;

                                                if (priceY + ys > p.PlotRect.Top && priceY - ys < p.PlotRect.Bottom)
                                                {
                                                    // BarColor recoloring applies only in TotalVolume
                                                    // mode. The POC check runs after the value-area
                                                    // check, so the POC row takes the POC color even
                                                    // though it lies inside the value area.
                                                    if(pd.VolumeValueArea.Contains(r.RowPrice) && DisplayType == ProfileDisplayType.TotalVolume && DisplayVAVo && VAVoIndicator == IndicatorDisplayType.BarColor)
                                                    {
                                                        rowColor = VAVoColor;
                                                        rowOfferColor = VAVoColor;
                                                    }
                                                    if( pd.POCvo == r.RowPrice && DisplayType == ProfileDisplayType.TotalVolume && DisplayPOC && POCVoIndicator == IndicatorDisplayType.BarColor )
                                                    {
                                                        rowColor = POCVoColor;
                                                        rowOfferColor = POCVoColor;
                                                    }

                                                    float barWidth;
                                                    float barOfferWidth;

                                                    // BidOffer puts the bid segment at the anchored edge
                                                    // and the offer segment after it; OfferBid swaps
                                                    // both the widths and the colors.
                                                    if( DisplayType == ProfileDisplayType.BidOffer )
                                                    {
                                                        barWidth = (float)( r.VolumeAtBid / maxVol * ( ( ( mProportionalWidth / 100f ) ) * ( profileLayout.vprX2 - profileLayout.vprX1 ) ) );
                                                        barOfferWidth = (float)( r.VolumeAtOffer / maxVol * ( ( ( mProportionalWidth / 100f ) ) * ( profileLayout.vprX2 - profileLayout.vprX1 ) ) );
                                                        rowColor = UseCustomBidOfferColors ? CustomBidColor : p.DisplayProperties.BidColor;
                                                        rowOfferColor = UseCustomBidOfferColors ? CustomOfferColor : p.DisplayProperties.OfferColor;
                                                    }
                                                    else if( DisplayType == ProfileDisplayType.OfferBid )
                                                    {
                                                        barWidth = (float)( r.VolumeAtOffer / maxVol * ( ( ( mProportionalWidth / 100f ) ) * ( profileLayout.vprX2 - profileLayout.vprX1 ) ) );
                                                        barOfferWidth = (float)( r.VolumeAtBid / maxVol * ( ( ( mProportionalWidth / 100f ) ) * ( profileLayout.vprX2 - profileLayout.vprX1 ) ) );
                                                        rowColor = UseCustomBidOfferColors ? CustomOfferColor : p.DisplayProperties.OfferColor;
                                                        rowOfferColor = UseCustomBidOfferColors ? CustomBidColor : p.DisplayProperties.BidColor;
                                                    }
                                                    else
                                                    {
                                                        // TotalVolume and PercentPOC draw one segment of the
                                                        // full row volume, so the second width is 0.
                                                        barWidth = (float)( r.RowVolume / maxVol * ( ( ( mProportionalWidth / 100f ) ) * ( profileLayout.vprX2 - profileLayout.vprX1 ) ) );
                                                        barOfferWidth = 0;
                                                    }
                                                    
                                                    // The color index is the row's share of maxVol in
                                                    // tenths. Example: 450 of 800 gives floor(5.625) =
                                                    // 5, and the largest row gives 10, capped at 9.
                                                    // Reversing maps index 5 to 4.
                                                    if( DisplayType == ProfileDisplayType.PercentPOC )
                                                    {
                                                        int colIdx = (int)Math.Min( 9, Math.Floor( 10 * r.RowVolume / maxVol ) );
                                                        rowColor = pocProfileColors[ReversePOCProfile ? 9 - colIdx : colIdx];
                                                        rowOfferColor = rowColor;
                                                    }

                                                    // Left-anchored bars grow rightward from vprX1, with
                                                    // the second segment just after the first;
                                                    // right-anchored bars grow leftward from vprX2.
                                                    if( mSide == ProfileSide.Left )
                                                    {
                                                        if( barWidth > 0 )
                                                        {
                                                            p.Graphics.FillRectangle( pens.CreateBrush( fixedUnderlayAlpha, rowColor ), profileLayout.vprX1, priceY - offset, barWidth, ys );
                                                            // The outline is only drawn when a row is more than
                                                            // 2 px tall; on thinner rows it would cover the
                                                            // fill.
                                                            if( ys > 2 ) p.Graphics.DrawRectangle( pens.CreatePen( fixedUnderlayAlpha, rowColor ), profileLayout.vprX1, priceY - offset, barWidth, ys );
                                                        }
                                                        if( barOfferWidth > 0 )
                                                        {
                                                            p.Graphics.FillRectangle( pens.CreateBrush( fixedUnderlayAlpha, rowOfferColor ), profileLayout.vprX1 + barWidth, priceY - offset, barOfferWidth, ys );
                                                            if( ys > 2 ) p.Graphics.DrawRectangle( pens.CreatePen( fixedUnderlayAlpha, rowOfferColor ), profileLayout.vprX1 + barWidth, priceY - offset, barOfferWidth, ys );
                                                        }
                                                    }
                                                    else
                                                    {
                                                        if( barWidth > 0 )
                                                        {
                                                            p.Graphics.FillRectangle( pens.CreateBrush( fixedUnderlayAlpha, rowColor ), profileLayout.vprX2 - barWidth, priceY - offset, barWidth, ys );
                                                            if( ys > 2 ) p.Graphics.DrawRectangle( pens.CreatePen( fixedUnderlayAlpha, rowColor ), profileLayout.vprX2 - barWidth, priceY - offset, barWidth, ys );
                                                        }
                                                        if( barOfferWidth > 0 )
                                                        {
                                                            p.Graphics.FillRectangle( pens.CreateBrush( fixedUnderlayAlpha, rowOfferColor ), profileLayout.vprX2 - barWidth - barOfferWidth, priceY - offset, barOfferWidth, ys );
                                                            if( ys > 2 ) p.Graphics.DrawRectangle( pens.CreatePen( fixedUnderlayAlpha, rowOfferColor ), profileLayout.vprX2 - barWidth - barOfferWidth, priceY - offset, barOfferWidth, ys );
                                                        }
                                                    }
                                                }
                                                
                                            }
                                        }

                                        // The value-area strip is skipped when the profile has no
                                        // value area.
                                        if( displayVAVoInd )
                                        {
                                            if( !pd.VolumeValueArea.IsEmpty )
                                            {
                                                float y10 = ps.ValuePosition( (double)pd.VolumeValueArea.End.DecimalValue ) - offset;
                                                float y20 = ps.ValuePosition( (double)pd.VolumeValueArea.Start.DecimalValue ) + offset;
                                                p.Graphics.FillRectangle( pens.CreateBrush( fixedUnderlayAlpha, VAVoColor ), profileLayout.vaIndX1, y10, profileLayout.vaIndX2 - profileLayout.vaIndX1, y20 - y10 );
                                                p.Graphics.DrawRectangle( pens.CreatePen( fixedUnderlayAlpha, VAVoColor ), profileLayout.vaIndX1, y10, profileLayout.vaIndX2 - profileLayout.vaIndX1, y20 - y10 );
                                            }
                                        }

                                        if( displayPOCInd )
                                        {
                                            // The POC strip is one row high, aligned with the POC
                                            // row's bar.
                                            float poc = ps.ValuePosition( (double)pd.POCvo.DecimalValue ) - offset;
                                            p.Graphics.FillRectangle( pens.CreateBrush( fixedUnderlayAlpha, POCVoColor ), profileLayout.pocIndX1, poc, profileLayout.pocIndX2 - profileLayout.pocIndX1, ys);
                                            p.Graphics.DrawRectangle( pens.CreatePen( fixedUnderlayAlpha, POCVoColor ), profileLayout.pocIndX1, poc, profileLayout.pocIndX2 - profileLayout.pocIndX1, ys);
                                        }
                                    }
                                }
                                else
                                {
                                    // Missing profiles (no host data yet) and profiles awaiting
                                    // recompute are only traced, not drawn.
                                    Tracing.InfoTrace( "VolumeProfileStudy.DrawChartPlot(), --- Not painting profile for trade date: {0:MM/dd/yyyy}: {1}",
                                        tradeDate,
                                        pd == null ? "null" : "not computed" );
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception is traced and not rethrown, so a failed paint leaves the remaining
                // days undrawn for this pass.
                Tracing.ErrorTrace("VolumeProfileStudy.DrawChartPlot(), Render failed. {0}", ex);
            }
            finally
            {
                p.Graphics.Restore(state);
            }

        }
        #endregion

        #region Calculation Methods
        /// <summary>
        /// Each profile is disposed before the set is cleared, so no profile is left without being
        /// disposed.
        /// </summary>
        protected override void OnResetStudy()
        {
            if (mProfiles != null)
            {
                // Each dropped profile is disposed, so it stops taking its host's trades.
                foreach (ProfileData pd in mProfiles)
                {
                    pd.Dispose();
                }
                mProfiles.Clear();
            }
        }

        /// <summary>
        /// Creates profiles for trade days that have none yet, and recomputes existing ones only
        /// when they are flagged or belong to the market's current trade date. Nothing happens
        /// without a market, a bar series or bars.
        /// </summary>
        private void ComputeStudy()
        {
            IMarket market = Market;
            if (market == null)
                return;

            DateTime tradeDate = market.GetCurrentTradeDate();
            BarDataSeries series = Chart.PrimaryBars.BarData;

            if (series == null || series.Args.BarInterval.CompareTo(BarInterval.OneDay) > 1 )
                return;

            if (series.Count == 0)
            {
                return;
            }

            TradeDateDataPoint[] tradeDays;

            // One profile per trade date is built only for time-based intervals of one day or
            // less; other series, or the option being off, give just the current trade day.
            if (DisplayHistoricalProfiles && series.Args.BarInterval.IsTimeBased && series.Args.BarInterval.CompareTo(BarInterval.OneDay) <= 0)
            {
                tradeDays = series.TradeDates.ToArray<TradeDateDataPoint>();
            }
            else
            {
                tradeDays = new TradeDateDataPoint[] 
                { 
                    series.GetCurrentTradeDay() 
                };
            }

            foreach (TradeDateDataPoint td in tradeDays)
            {
                // A missing profile is built from the chart's host data for that date over a
                // one-day range, with a single session taken from the series, added to the set and
                // computed. When there is no host data for the day, nothing is added.
                ProfileData pd = mProfiles.FindItem<DateTime>(td.TradeDate);
                if (pd == null)
                {
                    HostData dh = Chart.GetProfileData(this.Market, td.TradeDate );
                    if (dh != null)
                    {
                        ProfileSession ps = new ProfileSession(td.TradeDate, series.Args.Session);
                        pd = new ProfileData(dh, new DateRange(td.TradeDate, td.TradeDate), new TPOInterval(1), Market, 1,
                            new ProfileSession[] { ps } );
                        mProfiles.Add(pd);

                        ProfileProperties x = new ProfileProperties();
                        pd.ComputeProfile(x);
                    }
                }

                if (pd != null)
                {
                    // Past days that are already computed and not flagged are left as they are,
                    // which keeps an update cheap when many historical profiles exist.
                    if (pd.NeedsRecompute || td.TradeDate.Equals(tradeDate))
                    {
                        ProfileProperties x = new ProfileProperties();
                        pd.ComputeProfile(x);
                    }
                    else
                    {
                        continue;
                    }
                }
            }
        }

        #endregion

        #region IConfigurable (UI) Members

        /// <summary>
        /// Configuration identity: the name is the study name, the id is the unique id, and the
        /// category comes from the host panel.
        /// </summary>
        public string ObjectName
        {
            get { return this.StudyName; }
        }

        public string ObjectId
        {
            get { return Id; }
        }

        public string Category
        {
            get { return this.Panel.Category; }
        }

        public IConfigCategory ConfigCategory
        {
            get
            {
                return new SimpleConfigCategory(this.UniqueId, this.StudyName);
            }
        }

        /// <summary>
        /// Returning true hides a setting that has no effect in the current display type. For
        /// example, ProfileColor is hidden outside TotalVolume, the POC settings outside
        /// PercentPOC, and the custom bid/offer settings outside BidOffer and OfferBid. All other
        /// names fall back to the base filtering.
        /// </summary>
        public bool FilterProperty(string propertyname)
        {
            if (propertyname == "ProfileColor" && DisplayType != ProfileDisplayType.TotalVolume)
            {
                return true;
            }
            else if (propertyname == "POCProfileColor" && DisplayType != ProfileDisplayType.PercentPOC)
            {
                return true;
            }
            else if (propertyname == "ReversePOCProfile" && DisplayType != ProfileDisplayType.PercentPOC)
            {
                return true;
            }
            else if( propertyname == "UseCustomBidOfferColors" && DisplayType != ProfileDisplayType.OfferBid && DisplayType != ProfileDisplayType.BidOffer )
            {
                return true;
            }
            else if( propertyname == "CustomBidColor" && DisplayType != ProfileDisplayType.OfferBid && DisplayType != ProfileDisplayType.BidOffer )
            {
                return true;
            }
            else if( propertyname == "CustomOfferColor" && DisplayType != ProfileDisplayType.OfferBid && DisplayType != ProfileDisplayType.BidOffer )
            {
                return true;
            }

            return this.IsPropertyFiltered(propertyname);
        }

        /// <summary>
        /// The custom bid and offer colors are disabled until UseCustomBidOfferColors is on, and
        /// the two summary options follow DisplaySummary; other names use the base rule.
        /// </summary>
        public bool IsEnabled( string propertyname )
        {
            if( propertyname == "CustomBidColor" && !UseCustomBidOfferColors )
            {
                return false;
            }
            else if( propertyname == "CustomOfferColor" && !UseCustomBidOfferColors )
            {
                return false;
            }
            else if( propertyname == "DisplayVolumeSummary" || propertyname == "DisplayVolumePctSummary" )
            {
                return DisplaySummary;
            }

            return this.IsPropertyEnabled( propertyname );
        }

        #endregion

    }
}
