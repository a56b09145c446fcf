/*
 * Lays out the chart's profiles left to right along a horizontal pixel range and draws a header
 * with each profile's dates. When sessions are not all-inclusive it adds a row of session names. A
 * single scroll offset shifts which part of the collection's total extent is visible.
 * GetVisibleProfiles writes each visible profile's PlotPosition, and Paint reads those positions
 * to place gridlines and labels. Paint also records the plot range that the layout methods depend
 * on. A nested Scroller turns horizontal drags into offset or zoom changes and raises
 * ScaleScrolled when either drag ends.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.ComponentModel;
using System.Drawing.Design;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.MarketProfile.Scales
{
    [Configurable("Time Scale", "The chart time scale.")]
    internal sealed class TimeScale : IConfigurable
    {
        /// <summary>
        /// Share of the plot width that ResetScrollPosition leaves empty past the newest profile.
        /// </summary>
        const float ScaleMarginPercent = 10.0f;

        Guid mId = Guid.NewGuid();
        ProfileChart mChart = null;

        /// <summary>
        /// Pixels by which the visible window is moved back from the end of the collection; a
        /// negative value opens space after the last profile.
        /// </summary>
        float mScrollOffset = 0.0f;
        Range<float> mPlotRange = Range<float>.Empty;

        public TimeScale(ProfileChart chart)
        {
            mChart = chart;
        }

        public event EventHandler ScaleScrolled;

        /// <summary>
        /// With sessions not all-inclusive the header holds a date row and a session row that
        /// overlap by 8 pixels; otherwise only the date row. Example: badge font 14 and time font
        /// 13 give 17.5 + 16.25 - 8 = 25.75.
        /// </summary>
        public float Height
        {
            get
            {
                using (DisposableCollection disposables = new DisposableCollection())
                {
                    Font tfont = new Font(mChart.Font.FontFamily, mChart.ChartProperties.Theme.ChartTimeScaleFontSize, mChart.ChartProperties.Theme.ChartTimeScaleFontStyle);
                    disposables.Add(tfont);
                    Font badgefont = new Font(mChart.Font.FontFamily, mChart.ChartProperties.Theme.ChartTimeScaleFontSize + 0.5f, mChart.ChartProperties.Theme.ChartTimeScaleFontStyle);
                    disposables.Add(badgefont);
                    float titleheight = badgefont.Height * 1.25f;
                    float fontheight = tfont.Height * 1.25f;
                    float badgemargin = 8.0f;

                    if (! mChart.ProfileProperties.Sessions.IsAllInclusive)
                    {
                        return titleheight + fontheight - badgemargin;
                    }
                    return titleheight;
                }
            }
        }

        public Range<float> PlotRange
        {
            get { return mPlotRange; }
            set { mPlotRange = value; }
        }

        public float ScrollOffset
        {
            get { return mScrollOffset; }
        }

        /// <summary>
        /// Returns the profiles that fall in the plot and sets each one's PlotPosition as a side
        /// effect. An unset plot range or an empty collection gives an empty array.
        /// </summary>
        public Profile[] GetVisibleProfiles()
        {
            Profile lastprofile = mChart.ProfileCollection.GetLastItem() as Profile;
            if (mPlotRange == Range<float>.Empty || lastprofile == null)
                return new Profile[] { };

            if (mChart.ChartProperties.SingleProfileView)
            {
                // In single-profile view only the last profile is shown, placed at the start of
                // the plot whatever the scroll offset.
                lastprofile.PlotPosition = mPlotRange.Start;
                return new Profile[] { lastprofile };
            }
            else
            { 
                float plotrange = mPlotRange.End - mPlotRange.Start;
                float totalheight = mChart.ProfileCollection.Height;
                // Offset into the collection's total extent where the visible window begins.
                // Example: total 1000, plot 300 and offset -30 give 730, so the window covers
                // 730..1030.
                float bottompos = totalheight - plotrange - mScrollOffset; //0.0f = plot end - totalheight
                int starting_height = (int)bottompos;
                // GetDisplayRange receives starting_height by reference and may change it; the
                // next line uses its returned value.
                object[] profiles = mChart.ProfileCollection.GetDisplayRange(ref starting_height, (int)plotrange);
                Profile[] rval = new Profile[profiles.Length];
                // Shifts the first profile left by the gap between the requested start and the
                // returned one, so a profile that starts before the window is drawn partly off the
                // left edge.
                float startpos = mPlotRange.Start - (bottompos - starting_height);
                for (int ii = 0; ii < profiles.Length; ++ii)
                {
                    Profile profile = profiles[ii] as Profile;
                    // Profiles with zero width get no position and take no space; their null array
                    // entries are removed before returning.
                    if (profile.Width > 0)
                    {
                        profile.PlotPosition = startpos;
                        rval[ii] = profile;
                        startpos += profile.Width;
                    }
                }
                return rval.Where(p => p != null).ToArray();
            }
        }

        /// <summary>
        /// Applies the same window as GetVisibleProfiles and tests whether the profile's span
        /// overlaps it. In single-profile view only the last profile counts, and this is checked
        /// before the null and plot-range checks.
        /// </summary>
        public bool IsProfileVisble(Profile profile)
        {
            if (mChart.ChartProperties.SingleProfileView)
            {
                Profile lastprofile = mChart.ProfileCollection.GetLastItem() as Profile;
                return profile == lastprofile;
            }

            if (mPlotRange == Range<float>.Empty || profile == null)
                return false;

            float plotrange = mPlotRange.Diff();
            float totalheight = mChart.ProfileCollection.Height;
            float bottompos = totalheight - plotrange - mScrollOffset; //0.0f = plot end - totalheight
            int starting_height = (int)bottompos;

            // The window is [total - offset - plot, total - offset], truncated to ints, compared
            // with the span [start, start + width] that GetHeightToItem gives the profile.
            Range<int> profilerange = new Range<int>((int)(totalheight - mScrollOffset - plotrange), (int)(totalheight - mScrollOffset));
            int profileheight = mChart.ProfileCollection.GetHeightToItem(profile);
            Range<int> pitrange = new Range<int>(profileheight, profileheight + (int)profile.Width);
            return pitrange.Intersects(profilerange);
        }

        /// <summary>
        /// Puts the newest profile near the right edge with a margin of ScaleMarginPercent of the
        /// plot width. Example: plot 500 gives offset -50, leaving 50 pixels empty after the last
        /// profile.
        /// </summary>
        public void ResetScrollPosition()
        {
            if (mPlotRange != Range<float>.Empty)
            {
                mScrollOffset = -((mPlotRange.End - mPlotRange.Start) * (ScaleMarginPercent / 100.0f));
            }
            else
            {
                mScrollOffset = 0.0f;
            }
        }

        internal void OnScaleScrolled()
        {
            if (ScaleScrolled != null)
            {
                ScaleScrolled(this, EventArgs.Empty);
            }
        }

        internal float GetScrollOffset()
        {
            return mScrollOffset;
        }

        internal void SetScrollOffset(float offset)
        {
            mScrollOffset = offset;
        }

        internal void CommitScrollPosition()
        {
            OnScaleScrolled();
        }

        internal void CommitZoomLevel()
        {
            OnScaleScrolled();
        }

        /// <summary>
        /// Records the rect's horizontal span as the plot range, then clips and fills the strip.
        /// For each visible profile it draws a gridline at its left edge and its date label across
        /// its width.
        /// </summary>
        public void Paint(Graphics g, RectangleF rect)
        {
            mPlotRange = new Range<float>(rect.Left, rect.Right);
            GraphicsState gstate = g.Save();
            try
            {
                GraphicsState saveStateGrf = g.Save();
                g.SetClip(rect);
                g.SmoothingMode = SmoothingMode.HighSpeed;

                using (DisposableCollection disposables = new DisposableCollection())
                {
                    Brush backbrush = new SolidBrush(mChart.BackColor);
                    disposables.Add(backbrush);
                    Brush forebrush = new SolidBrush(mChart.ForeColor);
                    disposables.Add(forebrush);
                    Pen gridpen = new Pen(mChart.ChartProperties.GridlineColor);
                    disposables.Add(gridpen);
                    StringFormat tfmt = new StringFormat(StringFormat.GenericTypographic);
                    tfmt.Trimming = StringTrimming.None;
                    tfmt.Alignment = StringAlignment.Center;
                    tfmt.LineAlignment = StringAlignment.Center;
                    tfmt.FormatFlags |= StringFormatFlags.NoWrap;
                    disposables.Add(tfmt);
                    
                    Font tfont = new Font(mChart.Font.FontFamily, mChart.ChartProperties.Theme.ChartTimeScaleFontSize, mChart.ChartProperties.Theme.ChartTimeScaleFontStyle);
                    disposables.Add(tfont);
                    Font badgefont = new Font(mChart.Font.FontFamily, mChart.ChartProperties.Theme.ChartTimeScaleFontSize + 0.5f, mChart.ChartProperties.Theme.ChartTimeScaleFontStyle);
                    disposables.Add(badgefont);
                    float titleheight = badgefont.Height * 1.25f;
                    float fontheight = tfont.Height * 1.25f;
                    float badgemargin = 8.0f;

                    g.FillRectangle(backbrush, rect);

                    Profile[] timeranges = GetVisibleProfiles();
                    for (int ii = 0; ii < timeranges.Length; ++ii)
                    {
                        Profile timerange = timeranges[ii];
                        float x = timerange.PlotPosition;
                        g.DrawLine(gridpen, x, rect.Top, x, rect.Bottom);

                        RectangleF trect = new RectangleF(x, rect.Top, timerange.Width, rect.Height);
                        if (! mChart.ProfileProperties.Sessions.IsAllInclusive) //none or single session mode
                        {
                            // In session mode the date takes only the title row, leaving the rest
                            // for the session names.
                            trect = new RectangleF(x, rect.Top, timerange.Width, titleheight);
                        }
                        // A profile covering one day shows one date; otherwise it shows a
                        // start-end range.
                        if (timerange.DateRange.StartDate == timerange.DateRange.EndDate)
                            g.DrawString(string.Format("{0:MM/dd/yy}", timerange.DateRange.StartDate), badgefont, forebrush, trect, tfmt);
                        else
                            g.DrawString(string.Format("{0:MM/dd/yy} - {1:MM/dd/yy}", timerange.DateRange.StartDate, timerange.DateRange.EndDate), badgefont, forebrush, trect, tfmt);
                       
                        if (!mChart.ProfileProperties.Sessions.IsAllInclusive) //none or single session mode
                        {
                            // Collects each distinct session once, in the order first seen, before
                            // combining them for display.
                            List<SessionTimeRange> sessions = new List<SessionTimeRange>();
                            foreach (ProfileSession session in timerange.Sessions)
                            {
                                if (!sessions.Contains(session.Session))
                                {
                                    sessions.Add(session.Session);
                                }
                            }
                            MultiSession multisession = new MultiSession(sessions.ToArray());
                    
                            // The session row begins badgemargin pixels above the bottom of the
                            // date row, matching the height computed in Height.
                            trect = new RectangleF(x, trect.Bottom - badgemargin, timerange.Width, fontheight);
                            g.DrawString(multisession.ToString(), tfont, forebrush, trect, tfmt);
                        }
                    }
                }

                g.Restore(saveStateGrf);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("TimeScale.Paint(), Rendering error: {0}", ex);
            }
            finally
            {
                g.Restore(gstate);
            }
        }

        public string ObjectName
        {
            get { return "Time Scale"; }
        }

        public string ObjectId
        {
            get { return mId.ToString(); }
        }

        public string Category
        {
            get { return "Time Scale"; }
        }

        public bool FilterProperty(string propertyname)
        {
            return false;
        }

        public bool IsEnabled(string propertyname)
        {
            return true;
        }

        public class ScrollerParams
        {
            public readonly TimeScale Scale;
            public readonly float InitScrollOffset = 0.0f;
            public readonly ZoomController ZoomController = null;

            public ScrollerParams(TimeScale scale)
            {
                Scale = scale;
                InitScrollOffset = Scale.GetScrollOffset();
                ZoomController = Scale.mChart.GetScaleZoomController();
            }
        }

        public class Scroller : IMouseHandler
        {
            private TimeScale.ScrollerParams mScrollerParams = null;
            private float mStartPos = 0.0f;
            private enum ScrollType { None, DragScroll, DragZoom };
            private ScrollType mScrollType = ScrollType.None;
            /// <summary>
            /// Same mode choice as the price scale's scroller, but only the horizontal start
            /// coordinate is kept.
            /// </summary>
            public static Scroller CreateScroller(TimeScale.ScrollerParams scrollerparams, Point startpt, bool zoommode)
            {
                PointF startptf = new PointF(startpt.X, startpt.Y);
                
                ScrollType sctype = ScrollType.None;

                if(zoommode)
                {
                    sctype = ScrollType.DragZoom;
                }
                else 
                {
                    sctype = ScrollType.DragScroll;
                }
                
                if (sctype == ScrollType.None)
                    return null;

                return new Scroller(scrollerparams, startptf.X, sctype);
            }

            private Scroller(TimeScale.ScrollerParams scrollerparams, float startpos, ScrollType scrolltype)
            {
                mScrollerParams = scrollerparams;
                mStartPos = startpos;
                mScrollType = scrolltype;
            }


            public void MouseMove(MouseEventArgs e)
            {
                if (mScrollType == ScrollType.DragScroll)
                {
                    int posdiff = (int)(mStartPos - e.X);
                    // The offset moves with the drag. Example: start at x 200 and drag to 150, and
                    // the offset drops by 50 from its initial value.
                    mScrollerParams.Scale.SetScrollOffset((-posdiff) + mScrollerParams.InitScrollOffset);
                }
                else if (mScrollType == ScrollType.DragZoom)
                {
                    int posdiff = (int)(-mStartPos + e.X);
                    // The sign is inverted, so dragging left sends a positive amount to the zoom
                    // controller.
                    mScrollerParams.ZoomController.UpdateZoom(-posdiff);
                }
            }

            public void MouseDown(MouseEventArgs e) { }

            public void MouseUp(MouseEventArgs e)
            {
                if (mScrollType == ScrollType.DragScroll)
                {
                    mScrollerParams.Scale.CommitScrollPosition();
                }
                else if (mScrollType == ScrollType.DragZoom)
                {
                    mScrollerParams.Scale.CommitZoomLevel();
                }
            }

            public void MouseLeave(EventArgs e)
            {
            }

            public void Cancel() { }
        }
    }
}
