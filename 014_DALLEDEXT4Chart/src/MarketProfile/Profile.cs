/*
 * Draws one market profile column and reacts to mouse clicks on it. At each price row it draws TPO
 * letters or blocks, and around them volume bars, value-area, initial-balance and opening-range
 * bars, open/close and POC arrows, and up to four summary boxes. ProfileSettings supplies the
 * sessions and the split flag. Update builds ProfileData from the chart's host data once the dates
 * are loaded. UpdateLayout turns that data into a column count, margins and a total width in
 * mLayout, and Paint uses that layout to draw. Paint records each drawn TPO cell for hit testing,
 * and stores the summary boxes (whose widths feed the next UpdateLayout) and the off-chart
 * indicator rectangle used by MouseDown. Update must have built the data before the other two do
 * anything.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.MarketProfile.Collections;
using System.Drawing;
using System.Diagnostics;
using DALLEDEX.T4Grid.Util;
using System.Windows.Forms;
using DALLEDEX.T4Chart.Util;
using System.Drawing.Drawing2D;
using DALLEDEX.T4Grid.Types.Extensions;
using DrawingUtil = DALLEDEX.T4Chart.Util.DrawingUtil;

namespace DALLEDEX.T4Chart.MarketProfile
{
    /// <summary>
    /// Implements ITreeItem, where ItemHeight reports the layout width, and IMouseHandler for hit
    /// testing and clicks. All state lives in the fields below and is rebuilt by Update,
    /// UpdateLayout and Paint.
    /// </summary>
    internal class Profile : ITreeItem, IMouseHandler
    {
        /// <summary>
        /// Session list and split flag. The IsSplit setter replaces this whole object rather than
        /// changing it in place.
        /// </summary>
        private ProfileSettings mProfileSettings = null;
        /// <summary>
        /// Used in two ways: as the fixed triangle inset of a full-width off-chart indicator, and
        /// as the divisor for the sideways shift of open/close arrows (cell width / 15).
        /// </summary>
        private const float OCIndOffset = 15F;

        /// <summary>
        /// Owning chart. It supplies display and profile properties, the price scale, host data,
        /// market and summary settings.
        /// </summary>
        private ProfileChart mChart = null;
        /// <summary>
        /// Placeholder interval, replaced by the constructor argument. Every letter, colour and
        /// split column is derived from GetIntervalIndex with this interval and the session list.
        /// </summary>
        private TPOInterval mTPOInterval = new TPOInterval(30);
        /// <summary>
        /// Stays null until Update finds host data covering DateRange. The price properties,
        /// UpdateLayout and Paint all test for null first.
        /// </summary>
        private ProfileData mData = null;
        /// <summary>
        /// Filled by UpdateLayout. Paint and the TPO routines read LeftMargin, TPOAreaWidth,
        /// VolumeWidth and TPOColumns from it, so a stale layout puts drawings in stale positions.
        /// </summary>
        private ProfileLayout mLayout = new ProfileLayout();
        /// <summary>
        /// Hit regions of the TPO cells drawn in the current Paint. Paint clears the list, and the
        /// TPO routines then add one region per drawn letter or block. The summary code later in
        /// Paint and MouseMove search it for the TPO under the cursor.
        /// </summary>
        private List<IObjectRegion> mProfileObjects = new List<IObjectRegion>();
        /// <summary>
        /// Summary boxes from the last Paint: slot 0 profile summary (top right), 1 price summary
        /// (top left), 2 letter summary (bottom right), 3 TPO summary (bottom left). Slots stay
        /// null until the first Paint with summaries enabled, and GetInfoBoxReservedWidth treats
        /// null as zero width.
        /// </summary>
        private ProfileInfoBox[] mInfoBoxes = new ProfileInfoBox[4];
        /// <summary>
        /// Set by Paint to the indicator box drawn when the whole profile is off screen, and reset
        /// to Empty otherwise. MouseDown only reacts to clicks inside a non-empty rectangle.
        /// </summary>
        private RectangleF mOffChartIndicatorRect = RectangleF.Empty;

        #region Sorting

        /// <summary>
        /// Orders profiles by their first session, comparing ProfileSessions[0] of each side. This
        /// sorts profiles in session order.
        /// </summary>
        public class ProfileComparer : IComparer<Profile>, IComparer
        {
            #region IComparer<Profile> Members

            /// <summary>
            /// Delegates to the first session's CompareTo. It does not look at later sessions or at
            /// the split flag.
            /// </summary>
            public int Compare(Profile x, Profile y)
            {
                return x.Settings.ProfileSessions[0].CompareTo(y.Settings.ProfileSessions[0]);
            }
            #endregion

            #region IComparer Members

            /// <summary>
            /// Non-generic form for ArrayList-style sorting. Any argument that is not a Profile is
            /// logged and treated as equal (0) rather than throwing.
            /// </summary>
            public int Compare(object x, object y)
            {
                if (x is Profile && y is Profile)
                {
                    Profile p1 = (Profile)x;
                    Profile p2 = (Profile)y;
                    return p1.Settings.ProfileSessions[0].CompareTo(p2.Settings.ProfileSessions[0]);
                }
                else
                {
                    Tracing.ErrorTrace("Profile.ProfileComparer.Compare(), One or more comparands are not Profile values.");
                    return 0;
                }
            }
            #endregion
        }

        #endregion

        public float PlotPosition = 0F;

        /// <summary>
        /// Sizes computed by UpdateLayout. As a struct held in a field, its members are assigned in
        /// place through mLayout; copying it to a local would change only the copy.
        /// </summary>
        private struct ProfileLayout
        {
            /// <summary>
            /// Sum of left margin, TPO area, side volume bars, open/close space and right margin,
            /// possibly raised to the info-box width.
            /// </summary>
            public float TotalWidth;
            /// <summary>
            /// TPO cell width times column count, plus any extra needed to give the POC arrow cell
            /// at least 10 pixels.
            /// </summary>
            public float TPOAreaWidth;
            /// <summary>
            /// Square cell size passed to UpdateLayout, normally the TPO font height plus one in
            /// each direction.
            /// </summary>
            public SizeF TPOIndicatiorSize;
            /// <summary>
            /// Distance from the profile's left edge to the first TPO column. It leaves room for
            /// IB/OR bars, left-side volume bars and the open arrow.
            /// </summary>
            public float LeftMargin;
            /// <summary>
            /// Space right of the TPO area for the value-area bars: each shown bar's width plus
            /// one, plus six.
            /// </summary>
            public float RightMargin;
            /// <summary>
            /// Maximum width of a side volume bar, five cells. It is zero when volumes are hidden
            /// or drawn behind the letters.
            /// </summary>
            public float VolumeWidth;
            /// <summary>
            /// Column count used to place the POC and POCvo arrows in the last column.
            /// </summary>
            public int TPOColumns;
        }

        /// <summary>
        /// Default letters, 52 characters. An interval index is reduced modulo the sequence length,
        /// so index 52 wraps back to the first letter. Paint and MouseMove may replace it with a
        /// custom sequence and rotate it to the start letter.
        /// </summary>
        public static readonly string StandardLetterSeq =
            @"ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz";

        /// <summary>
        /// Palette used when the symbol colour is Transparent. Paint adds each colour twice, so the
        /// list holds 20 brushes and interval index k uses palette entry (k % 20) / 2; for example
        /// k = 5 gives entry 2, and k = 21 gives entry 0.
        /// </summary>
        public static readonly Color[] ColorScheme1 = // 10 values.
			{
				Color.FromArgb(-4194304), // Maroon-ish red
				Color.FromArgb(-16777216 | 0x00FF0000), // Red
				Color.FromArgb(-16777216 | 0x00FFC000), // Orange
				Color.FromArgb(-16777216 | 0x00EDED19), // Yellow
				Color.FromArgb(-16777216 | 0x0092D050), // Green
				Color.FromArgb(-16777216 | 0x0000B050),
				Color.FromArgb(-16777216 | 0x0000B0F0),
				Color.FromArgb(-16777216 | 0x000070C0),
				Color.FromArgb(-16777216 | 0x00002060),
				Color.FromArgb(-16777216 | 0x007030A0)
			};

        /// <summary>
        /// Stores references only. No data is loaded and no layout is computed until Update and
        /// UpdateLayout run.
        /// </summary>
        public Profile(ProfileChart chart, TPOInterval interval, ProfileSettings settings)
        {
            mChart = chart;
            mTPOInterval = interval;
            mProfileSettings = settings;
        }

        /// <summary>
        /// Grows an empty DateRange by each session's TradeDate. With no sessions it stays
        /// DateRange.Empty. Update uses the result both to test that the host has loaded those
        /// dates and to build ProfileData over them.
        /// </summary>
        public DateRange DateRange
        {
            get
            {
                DateRange dr = DateRange.Empty;

                foreach (ProfileSession session in this.Sessions)
                {
                    dr = dr.Expanded(session.TradeDate);
                }

                return dr;
            }
        }

        /// <summary>
        /// Passes the settings' session list through, so it reflects whatever ProfileSettings
        /// object is current.
        /// </summary>
        public IEnumerable<ProfileSession> Sessions
        {
            get
            {
                return mProfileSettings.ProfileSessions;
            }
        }

        /// <summary>
        /// The setter keeps the same sessions but swaps in a new ProfileSettings with the new flag.
        /// It does not touch the data or the layout, so UpdateLayout must run again before the next
        /// Paint to count columns the new way.
        /// </summary>
        public bool IsSplit
        {
            get
            {
                return mProfileSettings.IsSplit;
            }
            set
            {
                mProfileSettings = new ProfileSettings(mProfileSettings.ProfileSessions, value);
            }
        }

        /// <summary>
        /// Width from the last UpdateLayout. It is 0 while there is no data or the data is empty.
        /// </summary>
        public float Width
        {
            get { return mLayout.TotalWidth; }
        }

        /// <summary>
        /// Falls back to Price.Zero until data exists, so callers cannot tell "no data" from a real
        /// zero price.
        /// </summary>
        public Price LastTradePrice
        {
            get
            {
                return (mData != null) ? mData.LastPrice : Price.Zero;
            }
        }

        /// <summary>
        /// Point-of-control price from the data, or Price.Zero before data exists.
        /// </summary>
        public Price POC
        {
            get
            {
                return (mData != null) ? mData.POC : Price.Zero;
            }
        }

        /// <summary>
        /// Volume point of control from the data, or Price.Zero before data exists.
        /// </summary>
        public Price POCvo
        {
            get
            {
                return (mData != null) ? mData.POCvo : Price.Zero;
            }
        }

        /// <summary>
        /// Empty unless the last Paint found the profile entirely above or below the visible area.
        /// </summary>
        public RectangleF OffChartIndicatorRect
        {
            get { return mOffChartIndicatorRect; }
        }

        /// <summary>
        /// The current settings object; it is a new instance after each IsSplit assignment.
        /// </summary>
        public ProfileSettings Settings
        {
            get { return mProfileSettings; }
        }

        /// <summary>
        /// Null until Update has built it.
        /// </summary>
        public ProfileData Data
        {
            get { return mData; }
        }

        /// <summary>
        /// Two-phase refresh. If data exists it is recomputed only when it reports NeedsRecompute.
        /// If not, it is built only once the host exists and reports every trade date of DateRange
        /// as loaded, so repeated calls before loading do nothing. The call that builds the data
        /// does not also call ComputeProfile.
        /// </summary>
        public void Update()
        {
            if (mData != null)
            {
                if (mData.NeedsRecompute)
                {
                    mData.ComputeProfile(mChart.ProfileProperties);
                }
            }
            else
            {
                // Building data early would cover dates the host has not loaded yet, so
                // construction waits for this Contains check.
                if (mChart.HostData !=  null && mChart.HostData.TradeDatesLoaded.Contains(this.DateRange))
                {
                    mData = new ProfileData(mChart.HostData, this.DateRange, mTPOInterval, mChart.HostData.Market, mChart.ProfileProperties.SymbolPriceRange, mProfileSettings.ProfileSessions);
                }
            }
        }

        /// <summary>
        /// Forces ComputeProfile with the chart's current ProfileProperties, ignoring
        /// NeedsRecompute. It does nothing before data exists.
        /// </summary>
        public void Recompute()
        {
            if (mData != null)
            {
                mData.ComputeProfile(mChart.ProfileProperties);
            }
        }

        /// <summary>
        /// Derives the cell size from the TPO font and delegates to the sized overload. For
        /// example, a font height of 13 gives 14 × 14 cells.
        /// </summary>
        public void UpdateLayout()
        {
            // The 12 × 12 start value is replaced below before it is used.
            SizeF tposz = new SizeF(12, 12);

            // The font is created only to read its height. Registering it with the collection
            // disposes it when this block ends, after Height has been read.
            using (DisposableCollection dc = new DisposableCollection())
            {
                Font f = mChart.DisplayProperties.GetTPOFont();
                dc.Add(f);
                tposz = new SizeF(f.Height + 1, f.Height + 1);
            }
            UpdateLayout(tposz);
        }

        /// <summary>
        /// Recomputes mLayout from the data, display flags and previous info boxes. It counts TPO
        /// columns (split or not), adds side volume bars, IB/OR and open/close space on the left,
        /// value-area space on the right, then widens to fit the summaries. With no data only
        /// TotalWidth is zeroed; the other layout fields keep older values.
        /// </summary>
        public void UpdateLayout(SizeF tposz)
        {
            if (mData == null || mData.Count == 0)
            {
                mLayout.TotalWidth = 0;
                return;
            }

            mLayout.TPOIndicatiorSize = tposz;

            int nCols = 0;
            float additionalWidth = 0F;

            // Non-split mode: columns equal the widest row's TPO count, plus one on the POC row
            // when a POC arrow is shown. For example, rows with 5, 8 and 6 TPOs and the POC on the
            // 6 row give max(5, 8, 7) = 8; with the POC on the 8 row the result is 9.
            if (mProfileSettings.IsSplit == false)
            {
                foreach (TPORow row in mData.Rows)
                {
                    int col = row.Count;
                    if (row.RowPrice == mData.POC && (mChart.DisplayProperties.ShowPOC || mChart.DisplayProperties.ShowPOCvo))
                    {
                        col += 1;
                        // The POC arrow needs a cell at least 10 pixels wide. With 8-pixel cells,
                        // 2 extra pixels are added to the area width once, not per row.
                        if (mLayout.TPOIndicatiorSize.Width < 10)
                        {
                            const float MinSizePOC = 10;
                            additionalWidth = MinSizePOC - mLayout.TPOIndicatiorSize.Width;
                        }
                    }
                    nCols = Math.Max(nCols, col);
                }

                // For example, 9 columns of 14-pixel cells give a TPO area 126 wide.
                mLayout.TPOAreaWidth = mLayout.TPOIndicatiorSize.Width * nCols + additionalWidth;
            }
            else  // Split profile TPO indicator width.
            {
                // Split mode: TPOs are walked in the data's enumeration order, and a new column
                // starts whenever the interval index differs from the previous TPO's. Indices
                // 0,0,1,1,2 give 3 columns; an index that reappears after a different one opens
                // another column. PaintSplitTPODisplay advances its column the same way, so the
                // two must stay in step.
                if (mData.Count > 0)
                {
                    int last_index = TPOInterval.GetIntervalIndex(mTPOInterval, mProfileSettings.ProfileSessions,
                                             mData[0].TradeDate, mData[0].Time);

                    // An invalid index stops the layout here. TPOAreaWidth, TPOColumns and
                    // TotalWidth then keep their values from the previous layout.
                    if (last_index < 0)
                    {
                        Tracing.ErrorTrace("Profile.UpdateLayout(), TPOInterval.GetIntervalIndex() returned an invalid index.");
                        return;
                    }

                    nCols += 1;

                    foreach (TPO tpo in mData)
                    {
                        int index = TPOInterval.GetIntervalIndex(mTPOInterval, mProfileSettings.ProfileSessions, tpo.TradeDate, tpo.Time);
                        if (index < 0)
                        {
                            Tracing.ErrorTrace("Profile.UpdateLayout(), TPOInterval.GetIntervalIndex() returned an invalid index.");
                            return;
                        }
                        if (index != last_index)
                        {
                            nCols += 1;
                            last_index = index;
                        }
                    }

                    // Split mode always reserves one extra column for the POC arrow, whatever row
                    // it is on. It is placed right of the last TPO column.
                    if (mChart.DisplayProperties.ShowPOC || mChart.DisplayProperties.ShowPOCvo)
                    {
                        nCols += 1;

                        if(mLayout.TPOIndicatiorSize.Width < 10)
                        {
                            const float MinSizePOC = 10;
                            additionalWidth = MinSizePOC - mLayout.TPOIndicatiorSize.Width;
                        }
                    }
                }

                mLayout.TPOAreaWidth = mLayout.TPOIndicatiorSize.Width * nCols + additionalWidth;
            }

            // Read by both TPO routines to put the POC and POCvo arrows in the last column.
            mLayout.TPOColumns = nCols;

            // Uses the boxes stored by the previous Paint. The first layout, before any Paint,
            // sees zero, so the width can grow after the first draw.
            float infoBoxReservedWidth = GetInfoBoxReservedWidth();


            mLayout.TotalWidth = mLayout.TPOAreaWidth;

            // Only left or right volume bars take extra width (five cells). Volume drawn Behind
            // lies inside the TPO area.
            if (mChart.DisplayProperties.ShowPriceVolumes && (mChart.DisplayProperties.PriceVolumePosition == PriceVolumePosition.Right || mChart.DisplayProperties.PriceVolumePosition == PriceVolumePosition.Left))
            {
                mLayout.VolumeWidth = mLayout.TPOIndicatiorSize.Width * 5;
                mLayout.TotalWidth += mLayout.VolumeWidth;
            }
            else
            {
                mLayout.VolumeWidth = 0;
            }
            // Reset on each call, because everything below adds to it.
            mLayout.LeftMargin = 0;

            // IB-type bars and the opening-range bar sit at the left edge. When both kinds are
            // shown, Paint shifts the OR bar right by half a bar plus one, so half a bar more is
            // reserved. For example, a bar width of 8 with IB and OR gives 8 + 4 + 1 = 13.
            if (mChart.DisplayProperties.ShowIB ||
                mChart.DisplayProperties.ShowIBx1 ||
                mChart.DisplayProperties.ShowIBx2 ||
                mChart.DisplayProperties.ShowOR)
            {
                float aDouble = 0;
                if ((mChart.DisplayProperties.ShowIB || mChart.DisplayProperties.ShowIBx1 ||
                    mChart.DisplayProperties.ShowIBx2) && mChart.DisplayProperties.ShowOR)
                {
                    aDouble = mChart.DisplayProperties.IndicatorBarWidth / 2F;
                }
                float width = mChart.DisplayProperties.IndicatorBarWidth + aDouble + 1;

                mLayout.LeftMargin = width;

                mLayout.TotalWidth += mLayout.LeftMargin;
            }

            // Left volume bars are drawn leftward from LeftMargin − 3 in Paint, so the TPO area
            // moves right by the bar width plus that 3-pixel gap. The bar width was already
            // counted in TotalWidth above.
            if (mChart.DisplayProperties.ShowPriceVolumes && mChart.DisplayProperties.PriceVolumePosition == PriceVolumePosition.Left)
            {
                mLayout.LeftMargin += mLayout.VolumeWidth + 3;
            }

            // A quarter cell is added on the left and to the total for the open arrow, which Paint
            // shifts left of the first column.
            if (mChart.DisplayProperties.ShowOpenClose)
            {
                mLayout.LeftMargin += mLayout.TPOIndicatiorSize.Width / 4;
                mLayout.TotalWidth += mLayout.TPOIndicatiorSize.Width / 4;
            }

            // Each shown value-area bar takes its width plus one, and six pixels cover the gaps
            // Paint leaves. For example, a bar width of 8 with both VA and VAvo gives 9 + 9 + 6 =
            // 24.
            if (mChart.DisplayProperties.ShowVA || mChart.DisplayProperties.ShowVAvo)
            {
                float width = ((mChart.DisplayProperties.ShowVA) ? mChart.DisplayProperties.IndicatorBarWidth + 1 : 0) +
                              ((mChart.DisplayProperties.ShowVAvo) ? mChart.DisplayProperties.IndicatorBarWidth + 1 : 0);
                mLayout.RightMargin = width + 6;
                mLayout.TotalWidth += mLayout.RightMargin;
            }
            else
            {
                mLayout.RightMargin = 0;
            }

            // With summaries on, the profile is at least as wide as the wider pair of info boxes,
            // so they do not overlap the next profile.
            if (mChart.ChartProperties.ShowProfileSummaries)
            {
                mLayout.TotalWidth = Math.Max(infoBoxReservedWidth, mLayout.TotalWidth);
            }
        }

        /// <summary>
        /// Top boxes (slots 0 and 1) sit side by side, as do bottom boxes (2 and 3); the wider pair
        /// sets the reserve. For example, widths 80 + 60 on top and 70 + 50 below reserve 140.
        /// </summary>
        private float GetInfoBoxReservedWidth()
        {
            float tl_width = ((mInfoBoxes[0] != null) ? mInfoBoxes[0].RenderRect.Width : 0F);
            float tr_width = ((mInfoBoxes[1] != null) ? mInfoBoxes[1].RenderRect.Width : 0F);
            float bl_width = ((mInfoBoxes[2] != null) ? mInfoBoxes[2].RenderRect.Width : 0F);
            float br_width = ((mInfoBoxes[3] != null) ? mInfoBoxes[3].RenderRect.Width : 0F);

            return Math.Max(tl_width + tr_width, bl_width + br_width);
        }

        /// <summary>
        /// Draws the whole profile into rect in this order: off-chart indicator or its reset,
        /// volume bars, TPO cells (which refill mProfileObjects), range bars, then summary boxes
        /// (which hit-test the regions just added). Nothing is drawn when there is no data. The
        /// graphics state is saved first and restored in the outer finally, so clip and smoothing
        /// changes never leak to the caller, even after a logged exception.
        /// </summary>
        public void Paint(Graphics g, RectangleF rect, Font font)
        {
            if (mData == null || mData.Count == 0)
                return;

            ProfileProperties props = mChart.ProfileProperties;
            ProfileDisplayProperties dprops = mChart.DisplayProperties;

            // Regions from the previous frame are dropped so hit tests only see cells drawn in
            // this call.
            mProfileObjects.Clear();

            GraphicsState gs = g.Save();

            //
            // Get the current letter sequence to use for this profile.
            //
            string letters = StandardLetterSeq;
            // A custom sequence is used only when enabled and not empty; otherwise the 52-letter
            // default stays.
            if (props.UseCustomLetterSequence && props.CustomLetterSequence != "")
            {
                letters = props.CustomLetterSequence;
            }
            // Rotates the sequence so the start letter comes first, for example "CDEF…zAB" for
            // start letter "C", so interval 0 draws "C". If the start letter is not in the
            // sequence, no rotation happens.
            if (!letters.StartsWith(props.StartLetter) && letters.Contains(props.StartLetter))
            {
                int index = letters.IndexOf(props.StartLetter, 0);
                letters = letters.Substring(index, letters.Length - index) + letters.Substring(0, index);
            }

            try
            {
                using (DisposableCollection ds = new DisposableCollection())
                {
                    // The TPO font is registered for disposal before the null check. The chart's
                    // own font used as the fallback is not added, because the chart still owns it.
                    Font tpofont = dprops.GetTPOFont();
                    ds.Add(tpofont);

                    if (tpofont == null)
                    {
                        tpofont = mChart.Font;
                    }

                    //
                    // Create the raw drawing objects.
                    //
                    Pen gridpen = new Pen(mChart.ChartProperties.GridlineColor);
                    // Every pen, brush, format and font added to ds is disposed when the using
                    // block ends, even on an exception. Outline pens use the fill colours darkened
                    // by 50.
                    ds.Add(gridpen);
                    Brush volbrush = new SolidBrush(dprops.VolumeColor);
                    ds.Add(volbrush);
                    Pen volpen = new Pen(DrawingUtil.Darken(dprops.VolumeColor, 50));
                    ds.Add(volpen);
                    Brush vabrush = new SolidBrush(dprops.VAColor);
                    ds.Add(vabrush);
                    Pen vapen = new Pen(DrawingUtil.Darken(dprops.VAColor, 50));
                    ds.Add(vapen);
                    Brush vavobrush = new SolidBrush(dprops.VAvoColor);
                    ds.Add(vavobrush);
                    Pen vavopen = new Pen(DrawingUtil.Darken(dprops.VAvoColor, 50));
                    ds.Add(vavopen);
                    Brush ibbrush = new SolidBrush(dprops.IBColor);
                    ds.Add(ibbrush);
                    Pen ibpen = new Pen(DrawingUtil.Darken(dprops.IBColor, 50));
                    ds.Add(ibpen);
                    Brush ib1brush = new SolidBrush(dprops.IBx1Color);
                    ds.Add(ib1brush);
                    Pen ib1pen = new Pen(DrawingUtil.Darken(dprops.IBx1Color, 50));
                    ds.Add(ib1pen);
                    Brush ib2brush = new SolidBrush(dprops.IBx2Color);
                    ds.Add(ib2brush);
                    Pen ib2pen = new Pen(DrawingUtil.Darken(dprops.IBx2Color, 50));
                    ds.Add(ib2pen);
                    Brush orbrush = new SolidBrush(dprops.ORColor);
                    ds.Add(orbrush);
                    Pen orpen = new Pen(DrawingUtil.Darken(dprops.ORColor, 50));
                    ds.Add(orpen);

                    // Centred, non-wrapping, untrimmed typographic format, so each single letter
                    // sits in the middle of its square cell without extra padding.
                    StringFormat lblstrfmt = new StringFormat(StringFormat.GenericTypographic);
                    lblstrfmt.Trimming = StringTrimming.None;
                    lblstrfmt.Alignment = StringAlignment.Center;
                    lblstrfmt.LineAlignment = StringAlignment.Center;
                    lblstrfmt.FormatFlags |= StringFormatFlags.NoWrap;
                    ds.Add(lblstrfmt);

                    //
                    // Create brushes from the colorscheme that will be used to render the letters.
                    //
                    ArrayList symbolbrushes = new ArrayList();
                    // The symbol brush list is indexed by interval index modulo its count.
                    // Transparent uses the fixed palette, shading builds a per-interval gradient,
                    // and a plain colour gives a one-brush list that every index maps to.
                    if (dprops.SymbolColor == Color.Transparent)
                    {
                        foreach (Color c in ColorScheme1)
                        {
                            Brush b = new SolidBrush(c);
                            ds.Add(b);
                            symbolbrushes.Add(b);
                            symbolbrushes.Add(b);  // Add again to handle offsets.
                        }
                    }
                    else if (dprops.SymbolColorShading)
                    {
                        // Create a gradient range that will be repeated across profile sessions.
                        int nIntervals = TPOInterval.GetNumSessionIntervals(mTPOInterval, mProfileSettings.ProfileSessions);
                        // Brightness runs from 0.9 for interval 0 down toward 0.3: (1 − i/n) × 0.6
                        // + 0.3. With n = 13, i = 0 gives 0.9 and i = 12 gives about 0.35. Each
                        // brush is added twice, so interval k uses gradient step (k % 2n) / 2.
                        if (nIntervals > 0)
                        {
                            for (int i = 0; i < nIntervals; i++)
                            {
                                double b = (1 - ((double)i / (double)nIntervals)) * 6.0 / 10.0 + 3.0 / 10.0;
                                Color c = dprops.SymbolColor.SetBrightness(b);
                                Brush bs = new SolidBrush(c);
                                ds.Add(bs);
                                symbolbrushes.Add(bs);
                                symbolbrushes.Add(bs);
                            }
                        }
                        else
                        {
                            // If the session has no intervals there is nothing to spread a
                            // gradient over, so a single plain brush is used.
                            Brush bs = new SolidBrush(dprops.SymbolColor);
                            ds.Add(bs);
                            symbolbrushes.Add(bs);
                        }
                    }
                    else
                    {
                        Brush bs = new SolidBrush(dprops.SymbolColor);
                        ds.Add(bs);
                        symbolbrushes.Add(bs);
                    }

                    // Draw profile boundaries.
                    g.DrawLine(gridpen, rect.Left, rect.Top, rect.Left, rect.Bottom);

                    // Saved before SetClip so the matching Restore at the end removes the clip and
                    // smoothing change made for this profile.
                    GraphicsState gsClip = g.Save();

                    // Clips to this profile's rectangle so cells, bars and boxes cannot spill into
                    // neighbouring profiles.
                    g.SetClip(rect, CombineMode.Intersect);
                    g.SmoothingMode = SmoothingMode.HighSpeed;

                    // rng is the profile's price span, prng its pixel span on the current scale,
                    // and arng the visible vertical band of rect.
                    Range<Price> rng = mData.PriceRange;
                    Price p = rng.Start;
                    Range<float> prng = mChart.PriceScale.GetValuePositionRange(rng);
                    Range<float> arng = new Range<float>(rect.Top, rect.Top + rect.Height);

                    // When no part of the profile is on screen, a rounded box is drawn at the
                    // centre of rect with a triangle pointing toward the profile. Its rectangle is
                    // stored so MouseDown can recentre on a click.
                    if (prng.Intersects(arng) == false)
                    {
                        GraphicsState gsout = g.Save();

                        try
                        {
                            const float rectWidth = 100;
                            const float recHeight = 25;

                            g.SmoothingMode = SmoothingMode.HighQuality;
                            Pen outlinepen = new Pen(mChart.ChartProperties.GridlineColor, 2.0f);
                            ds.Add(outlinepen);
                            Brush outfillbrush = new SolidBrush(Color.FromArgb(220, Color.DarkGray));
                            ds.Add(outfillbrush);
                            Brush innerfillbrush = new SolidBrush(Color.FromArgb(220, Color.White));
                            ds.Add(innerfillbrush);

                            // The box is 100 × 25, narrowed to rect width − 10 in slim profiles.
                            // For example, an 80-wide profile gets a 70-wide box centred in rect.
                            RectangleF indrect = new RectangleF(0, 0, Math.Min(rectWidth, rect.Width - 10), recHeight);
                            indrect = Geometry.CenterRect(indrect, rect);
                            mOffChartIndicatorRect = indrect;

                            const int cornerRadius = 3;
                            const float triInset = 5;
                            GraphicsPath rgp = DrawingUtil.CreateRoundedRectanglePath(indrect, cornerRadius);
                            GraphicsPath trigp = new GraphicsPath();
                            float triOffset = OCIndOffset;

                            // The triangle's side inset shrinks with the box: 15 at full width,
                            // otherwise (width − 70) / 2 above 70 pixels and 1 pixel at or below.
                            // For example, a 90-wide box gives an inset of 10.
                            if (indrect.Width < rectWidth)
                            {
                                triOffset = (indrect.Width > 70) ? (indrect.Width - 70) / 2 : 1;
                            }

                            // If the profile's pixel span ends before the top of the visible band,
                            // the apex is at the top of the box; otherwise it is at the bottom.
                            if (prng.End < arng.Start)
                            {
                                trigp.AddLine(indrect.X + indrect.Width / 2, indrect.Top + triInset, indrect.Right - triOffset, indrect.Bottom - triInset);
                                trigp.AddLine(indrect.Right - triOffset, indrect.Bottom - triInset, indrect.Left + triOffset, indrect.Bottom - triInset);
                                trigp.CloseFigure();
                            }
                            else
                            {
                                trigp.AddLine(indrect.X + indrect.Width / 2, indrect.Bottom - triInset, indrect.Right - triOffset, indrect.Top + triInset);
                                trigp.AddLine(indrect.Right - triOffset, indrect.Top + triInset, indrect.Left + triOffset, indrect.Top + triInset);
                                trigp.CloseFigure();
                            }

                            // Filled box first, then the white triangle, then the outline on top.
                            g.FillPath(outfillbrush, rgp);

                            g.FillPath(innerfillbrush, trigp);

                            g.DrawPath(outlinepen, rgp);
                        }
                        catch (Exception ex)
                        {
                            // An indicator failure is only logged. Drawing continues with the
                            // volume bars, and the finally block restores the smoothing mode.
                            Tracing.ErrorTrace("Profile.Paint(), Error rendering off-chart indicator: {0}", ex);
                        }
                        finally
                        {
                            g.Restore(gsout);
                        }
                    }
                    else
                    {
                        // Cleared when the profile is visible, so an old indicator rectangle
                        // cannot capture clicks.
                        mOffChartIndicatorRect = RectangleF.Empty;
                    }

                    //
                    // Find the max volume so we can weight the shading of the symbol color.
                    //
                    int maxvol = 0;
                    // Finds the largest row volume, stepping by the chart's PriceInterval. The bar
                    // widths below are scaled against it.
                    while (p <= rng.End)
                    {
                        TPORow row = mData.GetRow(p);
                        if (row != null)
                        {
                            maxvol = Math.Max(maxvol, row.RowVolume);
                        }
                        p += (Price)mChart.PriceInterval;
                    }

                    // The bar loop restarts at the low price and steps with AddIncrements by
                    // SymbolPriceRange, the same step the TPO rows use.
                    p = rng.Start;
                    // Draw the volume indicator.
                    while (p <= rng.End)
                    {
                        TPORow row = mData.GetRow(p);
                        if (row != null)
                        {
                            if (dprops.ShowPriceVolumes && dprops.PriceVolumePosition == PriceVolumePosition.Right)
                            {
                                Range<float> ybounds = mChart.PriceScale.GetValuePositionRange(p);
                                float height = ybounds.End - ybounds.Start;
                                // Right-side bars start after the TPO area, a 3-pixel gap, the VA
                                // bar if shown, another 3 pixels and the VAvo bar if shown. Width
                                // is proportional to the row: volume 300 against a maximum of 600
                                // with VolumeWidth 70 gives 35.
                                float x = rect.X + mLayout.LeftMargin + mLayout.TPOAreaWidth + 3 + ((dprops.ShowVA) ? dprops.IndicatorBarWidth : 0) + 3 + ((dprops.ShowVAvo) ? dprops.IndicatorBarWidth : 0);
                                float w = ((float)row.RowVolume / (float)maxvol) * mLayout.VolumeWidth;
                                RectangleF r = new RectangleF(x, ybounds.Start, w, height);
                                g.FillRectangle(volbrush, r);
                                g.DrawRectangle(volpen, r.X, r.Y, r.Width, r.Height);
                            }
                            else if (dprops.ShowPriceVolumes && dprops.PriceVolumePosition == PriceVolumePosition.Left)
                            {
                                Range<float> ybounds = mChart.PriceScale.GetValuePositionRange(p);
                                float height = ybounds.End - ybounds.Start;
                                // Left-side bars share a right edge 3 pixels before the TPO area
                                // and grow leftward into the margin reserved by UpdateLayout.
                                float x = rect.X + mLayout.LeftMargin - 3;
                                float w = ((float)row.RowVolume / (float)maxvol) * mLayout.VolumeWidth;
                                RectangleF r = new RectangleF(x - w, ybounds.Start, w, height);
                                g.FillRectangle(volbrush, r);
                                g.DrawRectangle(volpen, r.X, r.Y, r.Width, r.Height);
                            }
                            else if (dprops.ShowPriceVolumes && dprops.PriceVolumePosition == PriceVolumePosition.Behind)
                            {
                                // Bars behind the letters are scaled to the TPO area's width and
                                // start at its left edge. They are drawn before the letters so the
                                // letters stay on top.
                                Range<float> ybounds = mChart.PriceScale.GetValuePositionRange(p);
                                float height = ybounds.End - ybounds.Start;
                                float w = ((float)row.RowVolume / (float)maxvol) * mLayout.TPOAreaWidth;
                                RectangleF r = new RectangleF(rect.X + mLayout.LeftMargin, ybounds.Start, w, height);
                                g.FillRectangle(volbrush, r);
                                g.DrawRectangle(volpen, r.X, r.Y, r.Width, r.Height);
                            }
                        }
                        p = p.AddIncrements(mChart.Market, (decimal)mChart.ProfileProperties.SymbolPriceRange);
                    }

                    //
                    // Draw the TPOs.
                    //
                    if (mProfileSettings.IsSplit)
                    {
                        // The split layout gives each interval its own column; the normal layout
                        // stacks each row's TPOs side by side.
                        PaintSplitTPODisplay(g, rect, letters, symbolbrushes, lblstrfmt, tpofont);
                    }
                    else
                    {
                        PaintTPODisplay(g, rect, letters, symbolbrushes, lblstrfmt, tpofont);
                    }

                    //
                    // Draw the Value Area, Volume Value Area, and Outside Range.
                    //
                    if (dprops.ShowVA)
                    {
                        // The VA bar sits 3 pixels right of the TPO area.
                        PaintPriceRangeIndicator(g, rect.X + mLayout.LeftMargin + mLayout.TPOAreaWidth + 3, dprops.IndicatorBarWidth, mData.ValueArea, vabrush, vapen);
                    }
                    // The VAvo bar sits immediately right of the VA bar when VA is shown,
                    // otherwise where VA would be.
                    if (dprops.ShowVAvo)
                    {
                        float x = rect.X + mLayout.LeftMargin + mLayout.TPOAreaWidth + 3 + ((dprops.ShowVA) ? dprops.IndicatorBarWidth : 0);
                        PaintPriceRangeIndicator(g, x, dprops.IndicatorBarWidth, mData.VolumeValueArea, vavobrush, vavopen);
                    }
                    // The three IB bars share x = rect.X and are drawn IBx2, IBx1, IB, so the
                    // later ones are painted over the earlier ones where they overlap.
                    if (dprops.ShowIBx2)
                    {
                        PaintPriceRangeIndicator(g, rect.X, dprops.IndicatorBarWidth, mData.InitialBalanceX2, ib2brush, ib2pen);
                    }
                    if (dprops.ShowIBx1)
                    {
                        PaintPriceRangeIndicator(g, rect.X, dprops.IndicatorBarWidth, mData.InitialBalanceX1, ib1brush, ib1pen);
                    }
                    if (dprops.ShowIB)
                    {
                        PaintPriceRangeIndicator(g, rect.X, dprops.IndicatorBarWidth, mData.InitialBalance, ibbrush, ibpen);
                    }
                    // With any IB bar shown, the OR bar shifts right by half a bar plus one and
                    // overlaps the IB bar's right half. UpdateLayout reserves that extra half bar.
                    if (dprops.ShowOR)
                    {
                        float width = (dprops.ShowIB || dprops.ShowIBx1 || dprops.ShowIBx2) ?
                                        dprops.IndicatorBarWidth / 2F + 1 : 0;
                        PaintPriceRangeIndicator(g, rect.X + width, dprops.IndicatorBarWidth, mData.OpeningRange, orbrush, orpen);
                    }

                    // Any failure while building or painting the summary boxes is caught below, so
                    // the profile itself stays drawn.
                    if (mChart.ChartProperties.ShowProfileSummaries)
                    {
                        try
                        {
                            Font sumaryFont = new Font(font.FontFamily, mChart.ChartProperties.SummaryTextSize, FontStyle.Regular);
                            ds.Add(sumaryFont);

                            //
                            // Paint the profile summary box.
                            //
                            if (mChart.SummarySettings.ShowProfileSummary)
                            {
                                // A fresh box is built on each paint and stored in slot 0, so its
                                // width feeds the next UpdateLayout.
                                ProfileInfoBox ib = new ProfileInfoBox(rect, ProfileInfoBox.Position.TopRight, sumaryFont, mChart.ChartProperties.PlotBackgroundColor);
                                int numTPO = mData.Count;
                                double tff = mData.TFF;
                                Price range = mData.PriceRange.End - mData.PriceRange.Start;

                                if (mChart.ProfileSummarySettings.ShowTPOCount)
                                    ib.AddItem("nTPO", String.Format("{0}", mData.Count));
                                // A negative TFF is shown as "n/a".
                                if (mChart.ProfileSummarySettings.ShowTFF)
                                    ib.AddItem("TFF", (tff < 0) ? "n/a" : String.Format("{0:N2}", mData.TFF));
                                if (mChart.ProfileSummarySettings.ShowPOC)
                                    ib.AddItem("POC", mChart.GetFormattedPrice(mData.POC));
                                if (mChart.ProfileSummarySettings.ShowTPOsAbvoeBelowPOC)
                                    ib.AddItem("n/POC", String.Format("{0}/{1}", mData.TPOsAbovePOC, mData.TPOsBelowPOC));
                                if (mChart.ProfileSummarySettings.ShowPOCvo)
                                    ib.AddItem("POCvo", mChart.GetFormattedPrice(mData.POCvo));
                                if (mChart.ProfileSummarySettings.ShowRotationFactor)
                                    ib.AddItem("RF", String.Format("{0}", mData.RF));
                                if (mChart.ProfileSummarySettings.ShowVolatility)
                                    ib.AddItem("VLT", mChart.GetFormattedPrice(mData.VLT));
                                if (mChart.ProfileSummarySettings.ShowHighLow)
                                    ib.AddItem("H", mChart.GetFormattedPrice(mData.PriceRange.End));
                                if (mChart.ProfileSummarySettings.ShowHighLow)
                                    ib.AddItem("L", mChart.GetFormattedPrice(mData.PriceRange.Start));
                                if (mChart.ProfileSummarySettings.ShowValueAreaHighLow)
                                    ib.AddItem("VAH", mChart.GetFormattedPrice(mData.ValueArea.End));
                                if (mChart.ProfileSummarySettings.ShowValueAreaHighLow)
                                    ib.AddItem("VAL", mChart.GetFormattedPrice(mData.ValueArea.Start));
                                if (mChart.ProfileSummarySettings.ShowRNG)
                                    ib.AddItem("RNG", mChart.GetFormattedPrice(range));
                                if (mChart.ProfileSummarySettings.ShowVOL)
                                    ib.AddItem("VOL", String.Format("{0}", mData.TotalVolume));
                                // Delta is offer volume minus bid volume.
                                if (mChart.ProfileSummarySettings.ShowDelta)
                                    ib.AddItem("D", String.Format("{0}", mData.OfferVolume - mData.BidVolume));
                                if (mChart.ProfileSummarySettings.ShowVolumeBreakDown)
                                    ib.AddItem("B/A", String.Format("{0} / {1}", mData.BidVolume, mData.OfferVolume));
                                ib.Paint(g);
                                mInfoBoxes[0] = ib;
                            }
                            else
                            {
                                mInfoBoxes[0] = ProfileInfoBox.Empty;
                            }

                            // The price to track is the mouse price while the crosshair is
                            // displayable. In that case the TPO under the cursor is searched among
                            // the regions added earlier in this Paint, and the last match wins.
                            // Otherwise the closing TPO's price is used.
                            Price? mousePrice = mChart.MouseTrackPrice;
                            string trackpricestr = "";
                            TPORow trackpricerow = null;
                            // The screen cursor position is converted to the chart's client
                            // coordinates before the region hit tests.
                            Point point = mChart.PointToClient(Cursor.Position);
                            TPO trackTpo = null;

                            if (mousePrice.HasValue && mChart.CrosshairDisplayable)
                            {
                                foreach (IObjectRegion reg in mProfileObjects)
                                {
                                    if (!reg.HitTest(point.X, point.Y))
                                        continue;

                                    if (reg.Item != null && reg.Item is TPO)
                                    {
                                        trackTpo = reg.Item as TPO;
                                    }
                                }
                            }
                            else
                            {
                                TPO closingTPO = mData.GetClosingTPO();
                                if (closingTPO != null)
                                {
                                    mousePrice = closingTPO.Price;
                                }
                            }
                            // mousePrice can still be null here when the crosshair is off and
                            // there is no closing TPO. The price string then stays empty and the
                            // row stays null.
                            if (mousePrice != null)
                            {
                                trackpricestr = mChart.GetFormattedPrice(mousePrice.Value);
                                trackpricerow = mData.GetRow(mousePrice.Value);
                            }
                            //
                            // Paint the price box.
                            //
                            if (mChart.SummarySettings.ShowPriceSummary)
                            {
                                // Row values are shown when the tracked price has TPOs. Otherwise
                                // the same box layout is filled with zeros, so the slot keeps a
                                // box of the same shape.
                                if (trackpricerow != null && trackpricerow.Count > 0)
                                {
                                    ProfileInfoBox ib = new ProfileInfoBox(rect, ProfileInfoBox.Position.TopLeft, sumaryFont, mChart.ChartProperties.PlotBackgroundColor);
                                    mInfoBoxes[1] = ib;
                                    if (mChart.PriceSummarySettings.ShowCurrentPrice)
                                        ib.AddItem("PRC", trackpricestr);
                                    if (mChart.PriceSummarySettings.ShowTPOCount)
                                        ib.AddItem("nTPO", String.Format("{0}", trackpricerow.Count));
                                    if (mChart.PriceSummarySettings.ShowVolume)
                                        ib.AddItem("VOL", String.Format("{0}", trackpricerow.RowVolume));
                                    if (mChart.PriceSummarySettings.ShowDelta)
                                        ib.AddItem("D", String.Format("{0}", trackpricerow.Delta));
                                    if (mChart.PriceSummarySettings.ShowVolumeBreakDown)
                                        ib.AddItem("B/A", String.Format("{0} / {1}", trackpricerow.VolumeAtBid, trackpricerow.VolumeAtOffer));
                                    ib.Paint(g);
                                }
                                else
                                {
                                    ProfileInfoBox ib = new ProfileInfoBox(rect, ProfileInfoBox.Position.TopLeft, sumaryFont, mChart.ChartProperties.PlotBackgroundColor);
                                    mInfoBoxes[1] = ib;
                                    if (mChart.PriceSummarySettings.ShowCurrentPrice)
                                        ib.AddItem("PRC", trackpricestr);
                                    if (mChart.PriceSummarySettings.ShowTPOCount)
                                        ib.AddItem("nTPO", "0");
                                    if (mChart.PriceSummarySettings.ShowVolume)
                                        ib.AddItem("VOL", "0");
                                    if (mChart.PriceSummarySettings.ShowDelta)
                                        ib.AddItem("D", "0");
                                    if (mChart.PriceSummarySettings.ShowVolumeBreakDown)
                                        ib.AddItem("B/A", "0 / 0");
                                    ib.Paint(g);
                                }
                            }
                            else
                            {
                                mInfoBoxes[1] = ProfileInfoBox.Empty;
                            }


                            // Without a TPO under the cursor, the letter and TPO boxes fall back
                            // to the closing TPO.
                            if (trackTpo == null)
                            {
                                trackTpo = mData.GetClosingTPO();

                                if (trackTpo != null)
                                {
                                    mousePrice = trackTpo.Price;
                                }
                            }

                            //
                            // Paint the letter box.
                            //
                            if (trackTpo != null)
                            {
                                // The letter is the interval index modulo the sequence length, as
                                // in the TPO routines. For example, index 55 with 52 letters gives
                                // position 3, the fourth letter of the rotated sequence.
                                int index = TPOInterval.GetIntervalIndex(mTPOInterval, mProfileSettings.ProfileSessions, trackTpo.TradeDate, trackTpo.Time);

                                if (index < 0)
                                {
                                    Tracing.ErrorTrace("Profile.Paint(), TPOInterval.GetIntervalIndex() returned an invalid index.");
                                }
                                else
                                {
                                    int widx = TPOInterval.GetIntervalIndex(mTPOInterval, mProfileSettings.ProfileSessions, trackTpo.TradeDate, trackTpo.Time) % (letters.Length);
                                    string letter = new string(letters[widx], 1);

                                    // Letter statistics are looked up by the wrapped position, not
                                    // the raw interval index.
                                    TPOLetterData tlfd = mData.GetLetterData(widx);

                                    // The letter box appears only when it is enabled and
                                    // statistics exist for that letter; otherwise slot 2 is
                                    // cleared.
                                    if (tlfd != null && mChart.SummarySettings.ShowLetterSummary)
                                    {
                                        ProfileInfoBox ib = new ProfileInfoBox(rect, ProfileInfoBox.Position.BottomRight, sumaryFont, mChart.ChartProperties.PlotBackgroundColor);
                                        mInfoBoxes[2] = ib;
                                        if (mChart.LetterSummarySettings.ShowSymbol)
                                            ib.AddItem("SYM", letter);
                                        if (mChart.LetterSummarySettings.ShowHighLow)
                                            ib.AddItem("H", mChart.GetFormattedPrice(tlfd.PriceRange.End));
                                        if (mChart.LetterSummarySettings.ShowHighLow)
                                            ib.AddItem("L", mChart.GetFormattedPrice(tlfd.PriceRange.Start));
                                        if (mChart.LetterSummarySettings.ShowPriceRange)
                                            ib.AddItem("RNG", mChart.GetFormattedPrice(tlfd.PriceRange.End - tlfd.PriceRange.Start));
                                        if (mChart.LetterSummarySettings.ShowTVolume)
                                            ib.AddItem("VOL", String.Format("{0}", tlfd.Volume));
                                        if (mChart.LetterSummarySettings.ShowDelta)
                                            ib.AddItem("D", String.Format("{0}", tlfd.Delta));
                                        if (mChart.LetterSummarySettings.ShowVolumeBreakDown)
                                            ib.AddItem("B/A", String.Format("{0} / {1}", tlfd.VolumeAtBid, tlfd.VolumeAtOffer));
                                        ib.Paint(g);
                                    }
                                    else
                                    {
                                        mInfoBoxes[2] = ProfileInfoBox.Empty;
                                    }

                                    //
                                    // Paint the TPO box.
                                    //
                                    if (mChart.SummarySettings.ShowTPOSummary)
                                    {
                                        // TPO box in slot 3. It shows letter@price, volume, delta
                                        // (offer minus bid) and the bid/offer split of the tracked
                                        // TPO.
                                        ProfileInfoBox ib = new ProfileInfoBox(rect, ProfileInfoBox.Position.BottomLeft, sumaryFont, mChart.ChartProperties.PlotBackgroundColor);
                                        mInfoBoxes[3] = ib;
                                        if (mChart.TPOSummarySettings.ShowTPO)
                                            ib.AddItem("TPO", String.Format("{0}@{1}", letter, mChart.GetFormattedPrice(trackTpo.Price)));
                                        if (mChart.TPOSummarySettings.ShowVolume)
                                            ib.AddItem("VOL", String.Format("{0}", trackTpo.Volume));
                                        if (mChart.TPOSummarySettings.ShowDelta)
                                            ib.AddItem("D", String.Format("{0}", trackTpo.VolumeAtOffer - trackTpo.VolumeAtBid));
                                        if (mChart.TPOSummarySettings.ShowVolumeBreakDown)
                                            ib.AddItem("BA", String.Format("{0} / {1}", trackTpo.VolumeAtBid, trackTpo.VolumeAtOffer));
                                        ib.Paint(g);
                                    }
                                    else
                                    {
                                        mInfoBoxes[3] = ProfileInfoBox.Empty;
                                    }
                                }
                            }
                            else
                            {
                                //
                                // Paint the letter box.
                                //
                                if (mChart.SummarySettings.ShowLetterSummary)
                                {
                                    // With no TPO to describe, the letter and TPO boxes are still
                                    // drawn with their labels and blank values (or "0 / 0"), so
                                    // the slots hold boxes rather than disappearing.
                                    ProfileInfoBox ib = new ProfileInfoBox(rect, ProfileInfoBox.Position.BottomRight, sumaryFont, mChart.ChartProperties.PlotBackgroundColor);
                                    mInfoBoxes[2] = ib;
                                    if (mChart.LetterSummarySettings.ShowSymbol)
                                        ib.AddItem("SYM", "");
                                    if (mChart.LetterSummarySettings.ShowHighLow)
                                        ib.AddItem("H", "");
                                    if (mChart.LetterSummarySettings.ShowHighLow)
                                        ib.AddItem("L", "");
                                    if (mChart.LetterSummarySettings.ShowPriceRange)
                                        ib.AddItem("RNG", "");
                                    if (mChart.LetterSummarySettings.ShowTVolume)
                                        ib.AddItem("VOL", "");
                                    if (mChart.LetterSummarySettings.ShowDelta)
                                        ib.AddItem("D", "");
                                    if (mChart.LetterSummarySettings.ShowVolumeBreakDown)
                                        ib.AddItem("B/A", "0 / 0");
                                    ib.Paint(g);
                                }
                                else
                                {
                                    mInfoBoxes[2] = ProfileInfoBox.Empty;
                                }

                                //
                                // Paint the TPO box.
                                //
                                if (mChart.SummarySettings.ShowTPOSummary)
                                {
                                    ProfileInfoBox ib = new ProfileInfoBox(rect, ProfileInfoBox.Position.BottomLeft, sumaryFont, mChart.ChartProperties.PlotBackgroundColor);
                                    mInfoBoxes[3] = ib;
                                    if (mChart.TPOSummarySettings.ShowTPO)
                                        ib.AddItem("TPO", "");
                                    if (mChart.TPOSummarySettings.ShowVolume)
                                        ib.AddItem("VOL", "");
                                    if (mChart.TPOSummarySettings.ShowDelta)
                                        ib.AddItem("D", "");
                                    if (mChart.TPOSummarySettings.ShowVolumeBreakDown)
                                        ib.AddItem("BA", "");
                                    ib.Paint(g);
                                }
                                else
                                {
                                    mInfoBoxes[3] = ProfileInfoBox.Empty;
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // Summary errors are logged. The clip restore that follows still runs
                            // because it sits outside this try.
                            Tracing.ErrorTrace("Profile.Paint(), Error rendering summary info boxes: {0}", ex);
                        }
                    }
                    // Removes the clip and smoothing mode set for this profile.
                    g.Restore(gsClip);
                }
            }
            catch (Exception e)
            {
                // Any other drawing error is logged instead of thrown, so one bad profile does not
                // stop the chart from painting the rest.
                Tracing.ErrorTrace("Profile.Paint(), Rendering error: {0}", e);
            }
            finally
            {
                // Restores the caller's graphics state in every case.
                g.Restore(gs);
            }
        }

        #region Paint Routines

        /// <summary>
        /// Draws a vertical bar of the given width spanning the pixel range of a price range. An
        /// empty range draws nothing, so value areas or IB ranges that do not exist are skipped.
        /// </summary>
        private void PaintPriceRangeIndicator(Graphics g, float left, float width, Range<Price> prcrng, Brush indbrush, Pen indpen)
        {
            if (prcrng.IsEmpty)
                return;

            Range<float> range = mChart.PriceScale.GetValuePositionRange(prcrng);

            RectangleF r = new RectangleF(left, range.Start, width, range.End - range.Start);

            g.FillRectangle(indbrush, r);
            g.DrawRectangle(indpen, r.X, r.Y, r.Width, r.Height);
        }

        /// <summary>
        /// Normal layout. Walks price rows from low to high in SymbolPriceRange steps and draws
        /// each visible row's TPOs side by side. The column is the TPO's position in its row (x
        /// stays 0 here), and each drawn cell is registered as a hit region. The open/close arrows
        /// and the POC arrows in the last column are added afterwards.
        /// </summary>
        private void PaintTPODisplay(Graphics g, RectangleF rect, string letters, ArrayList symbolbrushes, StringFormat lblstrfmt, Font tpofont)
        {
            const float offset = 1;

            Range<float> arng = new Range<float>(rect.Top, rect.Top + rect.Height);
            ProfileProperties props = mChart.ProfileProperties;
            ProfileDisplayProperties dprops = mChart.DisplayProperties;
            Range<Price> rng = mData.PriceRange;

            using (DisposableCollection ds = new DisposableCollection())
            {
                //
                // Draw the TPO letters.
                //

                Price p = rng.Start;
                int x = 0;

                // The largest single-TPO volume, used as the scale for volume shading.
                int maxvol = mData.GetMaxTPOVolume();

                while (p <= rng.End)
                {
                    TPORow row = mData.GetRow(p);
                    if (row != null)
                    {
                        int rowTPOCount = row.Count;
                        Range<float> ybounds = mChart.PriceScale.GetValuePositionRange(p);
                        // Rows outside the visible band are skipped entirely, so they get no hit
                        // regions.
                        if (arng.Intersects(ybounds))
                        {
                            float height = ybounds.End - ybounds.Start;
                            for (int i = 0; i < rowTPOCount; i++)
                            {
                                TPO tpo = row[i];
                                int index = TPOInterval.GetIntervalIndex(mTPOInterval, mProfileSettings.ProfileSessions, tpo.TradeDate, tpo.Time);
                                if (index < 0)
                                {
                                    Tracing.ErrorTrace("Profile.PaintTPODisplay(), TPOInterval.GetIntervalIndex() returned an invalid index.");
                                    continue;
                                }
                                // The letter and brush come from the same interval index: modulo
                                // the letter count for the letter, and modulo the brush count for
                                // the colour.
                                int widx = index % letters.Length;
                                string letter = new string(letters[widx], 1);
                                int colories = index % symbolbrushes.Count;
                                Brush symbolbrush = symbolbrushes[colories] as Brush;

                                TPOSymbolStyle style = props.SymbolStyle;

                                // Volume shading overrides the interval brush. Brightness falls
                                // from 0.9 at zero volume to 0.3 at the maximum; for example,
                                // volume 50 against a maximum of 200 gives 0.75 × 0.6 + 0.3 =
                                // 0.75.
                                if (dprops.SymbolColorShading && dprops.ShadeOnVolume && dprops.SymbolColor != Color.Transparent)
                                {
                                    double brightness = (1 - ((double)tpo.Volume / (double)maxvol)) * 6.0 / 10.0 + 3.0 / 10.0;
                                    Color c = dprops.SymbolColor.SetBrightness(brightness);
                                    symbolbrush = new SolidBrush(c);
                                }

                                // Cells are squares sized by the row's pixel height, placed at
                                // column i, inset 1 pixel on each side. For example, LeftMargin
                                // 13, height 14 and i = 2 give left = rect.X + 13 + 28 + 1 and
                                // size 12 × 12.
                                RectangleF r = new RectangleF(rect.X + mLayout.LeftMargin + ((i + x) * height) + offset,
                                                              ybounds.Start + 1, height - ((float)2 * offset), height - ((float)2 * offset));

                                // Only the Letters and BlockedLetters styles draw anything; any
                                // other style leaves no mark and no hit region.
                                if (style == TPOSymbolStyle.Letters)
                                {
                                    g.DrawString(letter, tpofont, symbolbrush, r, lblstrfmt);
                                    mProfileObjects.Add(new RectFRegion(r, tpo));
                                }
                                else if (style == TPOSymbolStyle.BlockedLetters)
                                {
                                    g.FillRectangle(symbolbrush, r);
                                    g.DrawString(letter, tpofont, Brushes.White, r, lblstrfmt);
                                    mProfileObjects.Add(new RectFRegion(r, tpo));
                                }

                                // Grey brackets mark a TPO's opening or closing: opening on the
                                // left edge of the cell, closing on the right. The bracket arm is
                                // min(2, floor(width / 3)), so a 12-pixel cell gets 2 and a
                                // 5-pixel cell gets 1.
                                if (props.ShowLetterOpenCloseBrackets)
                                {
                                    if (tpo.IsOpening)
                                    {
                                        float bracketWidth = (float)Math.Min(2, Math.Floor(r.Width / 3));
                                        GraphicsPath gp = new GraphicsPath();
                        				ds.Add(gp);
                                        gp.AddLine(r.Left + bracketWidth, r.Bottom - 1, r.Left, r.Bottom - 1);
                                        gp.AddLine(r.Left, r.Bottom - 1, r.Left, r.Top + 1);
                                        gp.AddLine(r.Left, r.Top + 1, r.Left + bracketWidth, r.Top + 1);
                                        g.DrawPath(Pens.DarkGray, gp);
                                    }
                                    if (tpo.IsClosing)
                                    {
                                        float bracketWidth = (float)Math.Min(2, Math.Floor(r.Width / 3));
                                        GraphicsPath gp = new GraphicsPath();
                                        ds.Add(gp);
                                        gp.AddLine(r.Right - bracketWidth, r.Top + 1, r.Right, r.Top + 1);
                                        gp.AddLine(r.Right, r.Top + 1, r.Right, r.Bottom - 1);
                                        gp.AddLine(r.Right, r.Bottom - 1, r.Right - bracketWidth, r.Bottom - 1);
                                        g.DrawPath(Pens.DarkGray, gp);
                                    }
                                }
                            }
                        }
                    }
                    p = p.AddIncrements(mChart.Market, (decimal)mChart.ProfileProperties.SymbolPriceRange);
                }

                //
                // Draw extra indicators.  (Open, Close, POC, POCvo)
                //
                Font extrafont = new Font(tpofont, FontStyle.Bold);
                ds.Add(extrafont);

                // The open arrow sits in the first column at the first traded price, shifted left
                // by a fifteenth of the cell and down 2 pixels into the quarter-cell margin
                // UpdateLayout reserved.
                if (dprops.ShowOpenClose)
                {
                    // Open
                    Price prc = mData.FirstPrice;
                    Range<float> ybounds = mChart.PriceScale.GetValuePositionRange(prc);
                    if (arng.Intersects(ybounds))
                    {
                        float height = ybounds.End - ybounds.Start;
                        RectangleF r = new RectangleF(rect.X + mLayout.LeftMargin + offset,
                                                      ybounds.Start, height - ((float)2 * offset), height - ((float)2 * offset));
                        r.Offset(-r.Width / OCIndOffset, 2F);
                        DrawingUtil.DrawIndicatorArrow(g, r, dprops.OpenCloseColor, DrawingUtil.IndicatorArrowType.Opening);
                    }

                    // Close
                    prc = mData.LastPrice;
                    // The close arrow goes in the last TPO cell of the closing price's row (column
                    // Count − 1), shifted right by a fifteenth of the cell. It is skipped when
                    // that price has no row.
                    TPORow row = mData.GetRow(prc);
                    if (row != null)
                    {
                        ybounds = mChart.PriceScale.GetValuePositionRange(prc);
                        if (arng.Intersects(ybounds))
                        {
                            float height = ybounds.End - ybounds.Start;
                            RectangleF r = new RectangleF(rect.X + mLayout.LeftMargin + ((row.Count + x - 1) * height) + offset,
                                                          ybounds.Start, height - ((float)2 * offset), height - ((float)2 * offset));
                            r.Offset(r.Width / OCIndOffset, 0);
                            DrawingUtil.DrawIndicatorArrow(g, r, dprops.OpenCloseColor, DrawingUtil.IndicatorArrowType.Closing);
                        }
                    }
                }

                // The POC arrow uses the last column, TPOColumns − 1, which UpdateLayout reserved
                // by counting one extra column on the POC row.
                if (dprops.ShowPOC)
                {
                    Price prc = mData.POC;
                    TPORow row = mData.GetRow(prc);
                    if (row != null)
                    {
                        Range<float> ybounds = mChart.PriceScale.GetValuePositionRange(prc);
                        if (arng.Intersects(ybounds))
                        {
                            float height = ybounds.End - ybounds.Start;
                            RectangleF r = new RectangleF(rect.X + mLayout.LeftMargin + ((mLayout.TPOColumns - 1 + x) * height) + offset,
                                                          ybounds.Start, height - ((float)2 * offset), height - ((float)2 * offset));
                            DrawingUtil.DrawIndicatorArrow(g, r, dprops.POCColor, DrawingUtil.IndicatorArrowType.POC);
                        }
                    }
                }


                if (dprops.ShowPOCvo)
                {
                    Price prc = mData.POCvo;
                    float offsetIndicator = (prc == mData.POC) ? 0.25F : 0F;
                    TPORow row = mData.GetRow(prc);
                    if (row != null)
                    {
                        Range<float> ybounds = mChart.PriceScale.GetValuePositionRange(prc);
                        if (arng.Intersects(ybounds))
                        {
                            float height = ybounds.End - ybounds.Start;
                            RectangleF r = new RectangleF(rect.X + mLayout.LeftMargin + ((mLayout.TPOColumns - 1 + x) * height) + offset,
                                                          ybounds.Start, height - ((float)2 * offset), height - ((float)2 * offset));
                            // When POCvo and POC are the same price, the POCvo arrow shifts left
                            // by a quarter cell so both arrows stay visible.
                            if (prc == mData.POC)
                            {
                                r.Offset(-0.25F * r.Width, 0);
                            }
                            DrawingUtil.DrawIndicatorArrow(g, r, dprops.POCvoColor, DrawingUtil.IndicatorArrowType.POC);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Split layout. Enumerates every TPO in data order and starts a new column whenever the
        /// interval index changes, mirroring UpdateLayout's count. Each TPO goes at its own price
        /// in the current column; the close arrow goes in the final column and the POC arrows one
        /// column further right.
        /// </summary>
        private void PaintSplitTPODisplay(Graphics g, RectangleF rect, string letters, ArrayList symbolbrushes, StringFormat lblstrfmt, Font tpofont)
        {
            const float offset = 1;

            Range<float> arng = new Range<float>(rect.Top, rect.Top + rect.Height);
            ProfileProperties props = mChart.ProfileProperties;
            ProfileDisplayProperties dprops = mChart.DisplayProperties;
            Range<Price> rng = mData.PriceRange;

            using (DisposableCollection dc = new DisposableCollection())
            {
                //
                // Draw the TPO letters.
                //
                int last_index = TPOInterval.GetIntervalIndex(mTPOInterval, mProfileSettings.ProfileSessions,
                                             mData[0].TradeDate, mData[0].Time);
                // If the first TPO has no valid interval, nothing is drawn and no hit regions are
                // added.
                if (last_index < 0)
                {
                    Tracing.ErrorTrace("Profile.PaintSplitTPODisplay(), TPOInterval.GetIntervalIndex() returned an invalid index.");
                    return;
                }
                int x = 0;

                int maxvol = mData.GetMaxTPOVolume();

                foreach (TPO top in mData)
                {
                    int index = TPOInterval.GetIntervalIndex(mTPOInterval, mProfileSettings.ProfileSessions,
                                                            top.TradeDate, top.Time);
                    // A bad index in the middle returns at once. TPOs already drawn stay drawn,
                    // but the close and POC arrows are skipped.
                    if (index < 0)
                    {
                        Tracing.ErrorTrace("Profile.PaintSplitTPODisplay(), TPOInterval.GetIntervalIndex() returned an invalid index.");
                        return;
                    }
                    if (index != last_index)
                    {
                        x += 1;
                        last_index = index;
                    }

                    Price p = top.Price;
                    Range<float> ybounds = mChart.PriceScale.GetValuePositionRange(p);
                    // The column bookkeeping runs before this visibility test, so TPOs that are
                    // off screen still advance the column and visible ones keep their places.
                    if (!arng.Intersects(ybounds))
                        continue;

                    float height = ybounds.End - ybounds.Start;
                    int widx = index % letters.Length;
                    string letter = new string(letters[widx], 1);
                    int colories = index % symbolbrushes.Count;
                    Brush symbolbrush = symbolbrushes[colories] as Brush;

                    TPOSymbolStyle style = props.SymbolStyle;

                    if (dprops.SymbolColorShading && dprops.ShadeOnVolume && dprops.SymbolColor != Color.Transparent)
                    {
                        double brightness = (1 - ((double)top.Volume / (double)maxvol)) * 6.0 / 10.0 + 3.0 / 10.0;
                        Color c = dprops.SymbolColor.SetBrightness(brightness);
                        symbolbrush = new SolidBrush(c);
                    }

                    // The cell is at column x with a 1-pixel horizontal inset. Unlike the normal
                    // layout, the top edge is not moved down by a pixel.
                    RectangleF r = new RectangleF(rect.X + mLayout.LeftMargin + (x * height) + offset,
                                                  ybounds.Start, height - ((float)2 * offset), height - ((float)2 * offset));

                    if (style == TPOSymbolStyle.Letters)
                    {
                        g.DrawString(letter, tpofont, symbolbrush, r, lblstrfmt);
                        mProfileObjects.Add(new RectFRegion(r, top));
                    }
                    else if (style == TPOSymbolStyle.BlockedLetters)
                    {
                        g.FillRectangle(symbolbrush, r);
                        g.DrawString(letter, tpofont, Brushes.White, r, lblstrfmt);
                        mProfileObjects.Add(new RectFRegion(r, top));
                    }

                    // In split mode each opening TPO gets its own open arrow, shifted left and
                    // down from its cell like the normal layout's single arrow.
                    if (dprops.ShowOpenClose)
                    {
                        if (top.IsOpening == true)
                        {
                            RectangleF ro = r;
                            ro.Offset(-ro.Width / OCIndOffset, 2F);
                            DrawingUtil.DrawIndicatorArrow(g, ro, dprops.OpenCloseColor, DrawingUtil.IndicatorArrowType.Opening);
                        }
                    }
                }

                // The close arrow is placed in the last column reached (x), shifted right by a
                // fifteenth of the cell. It uses a fixed blue colour rather than OpenCloseColor.
                if (dprops.ShowOpenClose)
                {
                    Price prc = mData.LastPrice;
                    TPORow row = mData.GetRow(prc);
                    if (row != null)
                    {
                        Range<float> ybounds = mChart.PriceScale.GetValuePositionRange(prc);
                        if (arng.Intersects(ybounds))
                        {
                            float height = ybounds.End - ybounds.Start;
                            RectangleF r = new RectangleF(rect.X + mLayout.LeftMargin + (x * height) + offset,
                                                          ybounds.Start, height - ((float)2 * offset), height - ((float)2 * offset));
                            r.Offset(r.Width / OCIndOffset, 0);
                            DrawingUtil.DrawIndicatorArrow(g, r, Color.Blue, DrawingUtil.IndicatorArrowType.Closing);
                        }
                    }
                }

                // UpdateLayout counted x + 1 TPO columns plus one for the POC, so TPOColumns − 1
                // equals x + 1. The arrow therefore lands one column right of the last TPO column.
                if (dprops.ShowPOC)
                {
                    Price prc = mData.POC;
                    TPORow row = mData.GetRow(prc);
                    if (row != null)
                    {
                        Range<float> ybounds = mChart.PriceScale.GetValuePositionRange(prc);
                        if (arng.Intersects(ybounds))
                        {
                            float height = ybounds.End - ybounds.Start;
                            RectangleF r = new RectangleF(rect.X + mLayout.LeftMargin + ((mLayout.TPOColumns - 1) * height) + offset,
                                                          ybounds.Start, height - ((float)2 * offset), height - ((float)2 * offset));
                            DrawingUtil.DrawIndicatorArrow(g, r, dprops.POCColor, DrawingUtil.IndicatorArrowType.POC);
                        }
                    }
                }

                if (dprops.ShowPOCvo)
                {
                    Price prc = mData.POCvo;
                    float offsetIndicator = (prc == mData.POC) ? 0.25F : 0F;
                    TPORow row = mData.GetRow(prc);
                    if (row != null)
                    {
                        Range<float> ybounds = mChart.PriceScale.GetValuePositionRange(prc);
                        if (arng.Intersects(ybounds))
                        {
                            float height = ybounds.End - ybounds.Start;
                            RectangleF r = new RectangleF(rect.X + mLayout.LeftMargin + ((mLayout.TPOColumns - 1) * height) + offset,
                                                          ybounds.Start, height - ((float)2 * offset), height - ((float)2 * offset));
                            // As in the normal layout, a POCvo at the POC price moves left by a
                            // quarter cell so both arrows show.
                            if (prc == mData.POC)
                            {
                                r.Offset(-0.25F * r.Width, 0);
                            }
                            DrawingUtil.DrawIndicatorArrow(g, r, dprops.POCvoColor, DrawingUtil.IndicatorArrowType.POC);
                        }
                    }
                }
            }
        }

        #endregion

        #region ITreeItem Members

        public int ItemId
        {
            // Every profile reports the same id, 0.
            get { return 0; }
        }

        public int ItemHeight
        {
            // Layout width truncated to whole pixels, so 126.75 reports 126. It stays 0 until
            // UpdateLayout runs with data.
            get { return (int)this.Width; }
        }

        #endregion

        #region IMouseHandler members

        /// <summary>
        /// Traces the row under the cursor's price. For each TPO hit region under the cursor, it
        /// rebuilds the same rotated letter sequence as Paint and resolves that TPO's letter. Hit
        /// testing uses the regions from the last Paint.
        /// </summary>
        public void MouseMove(MouseEventArgs e)
        {
            List<IObjectRegion> hitObjects = new List<IObjectRegion>();

            // The cursor's y is converted to a price on the current scale. The row lookup only
            // happens when data exists.
            Price p = mChart.PriceScale.GetPositionValue(e.Y);
            TPORow trow = (mData != null) ? mData.GetRow(p) : null;
            if (trow != null)
            {
                Tracing.Trace("Row Hit - Price: {0}, Volume: {1}, nTPOs: {2}", trow.RowPrice, trow.RowVolume, trow.Count);
            }

            // Regions are only as current as the last Paint; a cursor over a cell drawn earlier
            // still matches until the next repaint.
            foreach (IObjectRegion reg in mProfileObjects)
            {
                if (!reg.HitTest(e.X, e.Y))
                    continue;

                if (reg.Item != null && reg.Item is TPO)
                {
                    TPO tpo = reg.Item as TPO;

                    //
                    // Get the current letter sequence to use for this profile.
                    //
                    string letters = StandardLetterSeq;
                    if (mChart.ProfileProperties.UseCustomLetterSequence && mChart.ProfileProperties.CustomLetterSequence != "")
                    {
                        letters = mChart.ProfileProperties.CustomLetterSequence;
                    }
                    if (!letters.StartsWith(mChart.ProfileProperties.StartLetter) && letters.Contains(mChart.ProfileProperties.StartLetter))
                    {
                        int index = letters.IndexOf(mChart.ProfileProperties.StartLetter, 0);
                        letters = letters.Substring(index, letters.Length - index) + letters.Substring(0, index);
                    }

                    // The same interval index that chose the letter at paint time, so the letter
                    // found here matches the one drawn.
                    int widx = TPOInterval.GetIntervalIndex(mTPOInterval, mProfileSettings.ProfileSessions, tpo.TradeDate, tpo.Time);

                    if (widx < 0)
                    {
                        Tracing.ErrorTrace("Profile.MouseMove(), TPOInterval.GetIntervalIndex() returned an invalid index.");
                        continue;
                    }

                    var tpoIndexValue = widx % (letters.Length);
                    string letter = new string(letters[tpoIndexValue], 1);
                }
            }
        }

        /// <summary>
        /// A click inside the off-chart indicator recentres the price scale on the middle of the
        /// profile's price range and refreshes. For example, a range of 100 to 110 centres on 105.
        /// Clicks are ignored while the rectangle is empty or there is no data.
        /// </summary>
        public void MouseDown(MouseEventArgs e)
        {
            if (mOffChartIndicatorRect != RectangleF.Empty &&
                mOffChartIndicatorRect.Contains(e.X, e.Y) &&
                mData != null &&
                mData.PriceRange != Range<Price>.Empty)
            {
                // If the indicator box was clicked then center on the current price
                Price center = (mData.PriceRange.Start + mData.PriceRange.End) / 2m;
                mChart.PriceScale.CenterOn(center);
                mChart.DoRefresh(true);
            }
        }

        /// <summary>
        /// MouseUp, MouseLeave and Cancel do nothing, since this profile keeps no press or drag
        /// state between events.
        /// </summary>
        public void MouseUp(MouseEventArgs e)
        {

        }

        public void MouseLeave(EventArgs e)
        {
        }

        public void Cancel()
        {
        }

        #endregion

    }
}
