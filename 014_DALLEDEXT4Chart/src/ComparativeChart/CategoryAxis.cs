/*
 * Lays out and draws the horizontal category axis of a comparative chart. Each category gets a
 * slot mIntervalSize pixels wide, counted from the plot range start and shifted left by
 * mScrollOffset, and Paint draws a tick and a rotated label for every slot. The owner assigns
 * PlotRange, which refits the slots in Stretch mode, then calls ComputeGeometry to size the axis
 * height, then Paint. Paint returns a ScrollerParams, and in Scrollable mode that object, through
 * AxisScrollerParams, lets Scroller.CreateScroller build a mouse handler that drags either the
 * offset or the interval size. Drag changes are reported through ScaleChanged so the chart can
 * redraw. The position and index lookups use the same slot arithmetic as Paint, so series drawn
 * with them stay aligned with the labels.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.ComponentModel;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Chart.ComparativeChart
{
    namespace Chart
    {
        /// <summary>
        /// Exposes the axis to the configuration UI through IConfigurable; the members marked with
        /// PropertyConfig are the scroll mode, the bar width fraction and the brush angle.
        /// </summary>
        [Configurable("Category axis", "Chart category axis.")]
        internal class CategoryAxis : IConfigurable
        {
            /// <summary>
            /// UpdateGeometry acts only in Stretch mode. Scrollable is the mode in which
            /// AxisScrollerParams and the scrollbar are enabled.
            /// </summary>
            public enum AxisScrollMode
            {
                Scrollable,     // Axis supports scrolling. If total size of series exceeds plotted area, then axis can be scrolled.
                Stretch,        // Categories will stretch or contract to fit within plotted area.
                Fixed,	        // Note Implemented. If total size of series exceeds plotted area then axis crops.
            }

            /// <summary>
            /// Bars centre each label in the middle of its interval and shift bars by half the
            /// unused width. Points place both on the tick itself and divide the plot range into
            /// one interval fewer.
            /// </summary>
            public enum AxisCategoryMode
            {
                Bars,
                Points
            }

            public enum ScrollToPosition
            {
                Left,           // Left end of axis
                Center,         // center of axis
                Right,          // right end of axis
                Visible,        // position is visible, so don't do anything
            }

            #region Scroller nested class

            /// <summary>
            /// Handed out by Paint and AxisScrollerParams; it carries the axis a Scroller acts on,
            /// plus the interval size at the time of the last paint.
            /// </summary>
            internal class ScrollerParams
            {
                public readonly CategoryAxis Axis;
                public readonly float IntervalSize;

                public ScrollerParams(CategoryAxis axis, float intvlsize)
                {
                    this.Axis = axis;
                    this.IntervalSize = intvlsize;
                }
            }

            /// <summary>
            /// Handles one press-drag-release gesture. It records the pointer X and the axis state
            /// at the press, and each move applies the change relative to that snapshot, so the
            /// result depends on the total drag distance rather than on how many move events
            /// arrive.
            /// </summary>
            internal class Scroller : IMouseHandler
            {
                private enum ScrollType
                {
                    None,
                    DragScroll,
                    DragZoom
                }

                private ScrollerParams mScrollerParams;
                /// <summary>
                /// Pointer X at the press; both drag modes measure from here, and zooming also uses
                /// it as the point that stays fixed.
                /// </summary>
                private float mStartPos;
                /// <summary>
                /// Scroll offset at the press; scroll dragging adds the pointer movement to this.
                /// </summary>
                private float mScrollOffset;
                private ScrollType mScrollType = ScrollType.None;
                /// <summary>
                /// Interval size at the press; zoom dragging adds to this.
                /// </summary>
                private float mStartZoomLevel = 0;

                /// <summary>
                /// Returns null when there are no params, which is the case outside Scrollable mode
                /// because AxisScrollerParams returns null there. Only the X of startpt is kept,
                /// and zoommode picks zoom dragging instead of scroll dragging.
                /// </summary>
                public static Scroller CreateScroller(ScrollerParams scrollerparams, System.Drawing.Point startpt, bool zoommode)
                {
                    if (scrollerparams == null)
                        return null;

                    PointF pt = new PointF(startpt.X, startpt.Y);
                    ScrollType scrolltype = ScrollType.None;

                    if (zoommode)
                        scrolltype = ScrollType.DragZoom;
                    else
                        scrolltype = ScrollType.DragScroll;

                    if (scrolltype == ScrollType.None)
                        return null;

                    return new Scroller(scrollerparams, pt.X, scrolltype);
                }

                /// <summary>
                /// Captures the current offset and interval size from the axis. Only scroll
                /// dragging sets the axis's scrolling flag, and MouseUp clears it for that mode.
                /// </summary>
                private Scroller(ScrollerParams scrollerparams, float startpos, ScrollType scrolltype)
                {
                    mScrollerParams = scrollerparams;
                    mStartPos = startpos;
                    mScrollOffset = scrollerparams.Axis.GetScrollOffset();
                    mScrollType = scrolltype;
                    this.mStartZoomLevel = scrollerparams.Axis.IntervalSize;
                    if (mScrollType == ScrollType.DragScroll)
                    {
                        mScrollerParams.Axis.BeginScroll();
                    }
                }

                #region IMouseHandler members

                public void MouseMove(System.Windows.Forms.MouseEventArgs e)
                {
                    if (mScrollType == ScrollType.DragScroll)
                    {
                        // Moving the pointer left makes newpos positive and raises the offset, so
                        // the content follows the pointer; a press at 300 with the pointer at 260
                        // gives +40. The cast drops any fractional pixel, and SetScrollOffset
                        // clamps the sum.
                        int newpos = (int)(mStartPos - e.X);
                        mScrollerParams.Axis.SetScrollOffset(mScrollOffset + newpos);
                    }
                    else if (mScrollType == ScrollType.DragZoom)
                    {
                        // Eight pixels of horizontal drag change the interval size by one pixel,
                        // so dragging 40 pixels right from the press adds 5. SetZoomLevel clamps
                        // the result to 2..100 and keeps the content under the press point in
                        // place.
                        const float zoomlevel = 8.0f;

                        float pixeldiff = (float)e.X - mStartPos;
                        float zoomstepdiff = pixeldiff / zoomlevel;
                        mScrollerParams.Axis.SetZoomLevel(mStartZoomLevel + zoomstepdiff, this.mStartPos);
                    }
                }

                public void MouseDown(System.Windows.Forms.MouseEventArgs e)
                {
                }

                public void MouseUp(System.Windows.Forms.MouseEventArgs e)
                {
                    if (mScrollType == ScrollType.DragScroll)
                    {
                        mScrollerParams.Axis.EndScroll();
                        mScrollerParams.Axis.CommitScroll();
                    }
                    else if (mScrollType == ScrollType.DragZoom)
                    {
                        mScrollerParams.Axis.CommitZoom();
                    }
                }

                public void MouseLeave(EventArgs e)
                {

                }

                public void Cancel()
                {
                }

                #endregion // end of IMouseHandler members
            }

            #endregion // end of Scroller nested class.

            private Guid mId = Guid.NewGuid();                                  // Unique id for this chart

            private AxisScrollMode mScrollMode = AxisScrollMode.Stretch;  //default should be stretch

            //NOTE: Probably not a configurable thing to change
            private AxisCategoryMode mCategoryMode = AxisCategoryMode.Bars;

            /// <summary>
            /// Fraction of an interval that a bar occupies; BarWidth and the bar offset in
            /// GetCategoryBarPosition are derived from it.
            /// </summary>
            private float mBarWidthPct = 0.50f;
            /// <summary>
            /// Rebuilt on every Paint with a non-empty rect, and exposed through AxisScrollerParams
            /// only in Scrollable mode.
            /// </summary>
            private ScrollerParams mScrollerParams = null;
            /// <summary>
            /// True between BeginScroll and EndScroll, that is while a Scroller is scroll-dragging.
            /// </summary>
            private bool mScrolling = false;

            private List<string> mCategories = new List<string>();  // Must contain at least 1 category for mIntervalSize & mStartPosition to be valid
            private Range<float> mPlotRange;		                // start & end pos of plotted area.
            /// <summary>
            /// Subtracted from every position. SetScrollOffset keeps it between 0 and the total
            /// category width minus the plot width, and UpdateGeometry resets it to 0 in Stretch
            /// mode.
            /// </summary>
            private float mScrollOffset = 0;                        // negative scrolling offset.
            /// <summary>
            /// Pixel width of one category slot. Stretch mode derives it from the plot range in
            /// UpdateGeometry, and zooming sets it within 2..100.
            /// </summary>
            private float mIntervalSize = 50;                       // default will be changed in code

            private float mScrollbarHeight = 3;                     // height of scrollbar.

            /// <summary>
            /// Total axis height, recomputed by ComputeGeometry.
            /// </summary>
            private float mHeight = 35;

            #region Labels and Ticks

            /// <summary>
            /// One label per category, rebuilt by ConfigureTextLabels whenever the category list is
            /// replaced; Paint indexes it in step with the slots.
            /// </summary>
            private List<TextElement> mLabels = new List<TextElement>();
            private float mTickHeight = 6; // Height of cateogory tick.

            #endregion // end of Labels and Ticks

            private float mMargin = 2;					        // Margin between tick-labels
            Offsets3D m3DOffsets = new Offsets3D();

            /// <summary>
            /// Lower bound on the slot count in Stretch mode, so a few categories get narrower
            /// slots instead of spreading over the whole plot range.
            /// </summary>
            private int mMinCategoryPlaceHolders = 10;

            private float brushang = 0;

            /// <summary>
            /// Starts with fifteen placeholder names and their labels, so the axis has something to
            /// lay out and paint before SetCategories supplies real names.
            /// </summary>
            public CategoryAxis()
            {
                // Add default test data.
                mCategories.Add("Category 1");
                mCategories.Add("Category 2");
                mCategories.Add("Category 3");
                mCategories.Add("Category 4");
                mCategories.Add("Category 5");
                mCategories.Add("Category 6");
                mCategories.Add("Category 7");
                mCategories.Add("Category 8");
                mCategories.Add("Category 9");
                mCategories.Add("Category 10");
                mCategories.Add("Category 11");
                mCategories.Add("Category 12");
                mCategories.Add("Category 13");
                mCategories.Add("Category 14");
                mCategories.Add("Category 15");

                ConfigureTextLabels();
            }

            #region Axis Scaling Changed event

            public event EventHandler ScaleChanged;

            /// <summary>
            /// Handler exceptions are traced and swallowed so that a failing subscriber cannot
            /// abort a scroll or zoom. As with any multicast delegate, subscribers after the
            /// failing one are not called for that event.
            /// </summary>
            private void OnScaleChanged()
            {
                if (ScaleChanged != null)
                {
                    try
                    {
                        ScaleChanged(this, EventArgs.Empty);
                    }
                    catch (Exception e)
                    {
                        Tracing.ErrorTrace("CategoryAxis.OnScaleChanged(), ScaleChanged event handler raised an unhandled exception: {0}", e);
                    }
                }
            }

            #endregion // end of Axis Scaling Events

            #region Custom Text Style event

            public event EventHandler<CustomTextStyleEventArgs> CustomAxisTextStyle;
            /// <summary>
            /// Raised once per label from Paint with a private copy of the style; handler
            /// exceptions are traced and swallowed.
            /// </summary>
            private void OnCustomAxisTextStyle(CustomTextStyleEventArgs e)
            {
                if (CustomAxisTextStyle != null)
                {
                    try
                    {
                        CustomAxisTextStyle(this, e);
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("CategoryAxis.OnCustomAxisTextStyle(), CustomAxisTextStyle event handler raised an unhandled exception: {0}", ex);
                    }
                }
            }

            #endregion

            #region Public Properties

            [PropertyConfig("Scroll Mode", "")]
            [DefaultValue(AxisScrollMode.Stretch)]
            [DALLEDEX.T4Chart.UserLevel(ConfigUserLevel.Developer)]
            public AxisScrollMode ScrollMode
            {
                get { return mScrollMode; }
                set { mScrollMode = value; }
            }

            [PropertyConfig("Bar Width", "")]
            [DefaultValue(0.50f)]
            [DALLEDEX.T4Chart.UserLevel(ConfigUserLevel.Developer)]
            public float BarWidthPct
            {
                get { return mBarWidthPct; }
                set { mBarWidthPct = value; }
            }

            [PropertyConfig("ang", "")]
            [DefaultValue(5f)]
            [DALLEDEX.T4Chart.UserLevel(ConfigUserLevel.Developer)]
            public float BAng
            {
                get { return brushang; }
                set { brushang = value; }
            }

            /// <summary>
            /// Read by Scroller to seed zooming. There is no setter, so the value changes only
            /// through UpdateGeometry and SetZoomLevel.
            /// </summary>
            public float IntervalSize
            {
                get { return mIntervalSize; }
            }
            public int MinCategoryPlaceholders
            {
                get { return this.mMinCategoryPlaceHolders; }
                set { this.mMinCategoryPlaceHolders = value; }
            }

            public AxisCategoryMode CategoryMode
            {
                get { return this.mCategoryMode; }
                set { this.mCategoryMode = value; }
            }

            /// <summary>
            /// Returns null unless the axis is Scrollable, which makes Scroller.CreateScroller
            /// return null and so turns off drag interaction in the other modes.
            /// </summary>
            public ScrollerParams AxisScrollerParams
            {
                get
                {
                    if (mScrollMode == AxisScrollMode.Scrollable)
                        return mScrollerParams;
                    return null;
                }
            }
            public float Height
            {
                get
                {
                    return mHeight;
                }
            }

            /// <summary>
            /// Assigning recomputes the interval size in Stretch mode. SetCategories does not do
            /// this, so the plot range has to be assigned again after the categories change for the
            /// slots to refit.
            /// </summary>
            public Range<float> PlotRange
            {
                get { return mPlotRange; }
                set
                {
                    mPlotRange = value;
                    UpdateGeometry();
                }
            }

            /// <summary>
            /// A 50-pixel interval at 0.5 gives a 25-pixel bar.
            /// </summary>
            public float BarWidth
            {
                get { return mIntervalSize * this.mBarWidthPct; }
            }
            public float BarOverlap
            {
                get { return 1; }
            }

            public Offsets3D Offsets
            {
                get { return m3DOffsets; }
                set { this.m3DOffsets = value; }
            }

            #endregion // end of Public Properties

            #region Public Methods

            /// <summary>
            /// The height is the tallest label (at least 35) plus the label margin and the tick
            /// height, for example 35 + 2 + 6 = 43; with no Graphics or no labels it falls back to
            /// 45. Labels are rebuilt first if there are categories but no labels.
            /// </summary>
            public void ComputeGeometry(Graphics g)
            {
                if (this.mLabels.Count == 0 && mCategories.Count > 0)
                    ConfigureTextLabels();

                if (g == null || mLabels.Count == 0)
                {
                    mHeight = 45;
                }
                else
                {
                    float labelheight = 35;
                    foreach (TextElement label in mLabels)
                    {
                        SizeF lblsz = label.GetSize(g);
                        labelheight = Math.Max(labelheight, lblsz.Height);
                    }

                    mHeight = labelheight + mMargin + mTickHeight;
                }
            }

            public void Clear()
            {
                mCategories.Clear();
            }

            public void ScrollTo(string category, ScrollToPosition pos)
            {
            }

            /// <summary>
            /// Finds the first category with that name, so duplicates resolve to the first one. An
            /// unknown name is traced and returns -1, the same value an out-of-range index returns.
            /// </summary>
            public float GetCategoryPosition(string category)
            {
                int index = mCategories.IndexOf(category);
                if (index == -1)
                {
                    Tracing.ErrorTrace("CategoryAxis.GetcategoryPosition(), Category \"{0}\" not found.", category);
                    return -1;
                }

                return GetCategoryPosition(index);
            }

            /// <summary>
            /// Returns the pixel of a category's left tick: plot start plus index slots minus the
            /// scroll offset. With start 10, interval 50, offset 30 and index 2 this gives 80. When
            /// the axis is scrolled, the result can lie outside the plot range.
            /// </summary>
            public float GetCategoryPosition(int index)
            {
                if ((index < 0) || (index >= mCategories.Count))
                {
                    Tracing.ErrorTrace("CategoryAxis.GetCategoryPosition(), Category index '{0}' out of bounds.", index);
                    return -1;
                }

                return mPlotRange.Start + (index * this.mIntervalSize) - mScrollOffset;
            }

            /// <summary>
            /// In Bars mode the bar is centred in its slot by adding half the unused width; an
            /// interval of 50 with a bar width of 25 adds 12.5 to the tick position.
            /// </summary>
            public float GetCategoryBarPosition(int index)
            {
                if ((index < 0) || (index >= mCategories.Count))
                {
                    Tracing.ErrorTrace("CategoryAxis.GetcategoryPosition(), Category index '{0}' out of bounds.", index);
                    return -1;
                }

                if (this.mCategoryMode == AxisCategoryMode.Points)
                    return mPlotRange.Start + (index * this.mIntervalSize) - mScrollOffset;
                else // Bars
                    return mPlotRange.Start + (index * this.mIntervalSize) - mScrollOffset + ((mIntervalSize - this.BarWidth) / 2);
            }

            public string GetPositionCategory(float pos)
            {
                return string.Empty;
            }

            /// <summary>
            /// Inverts the slot arithmetic, and positions outside the plot range give -1. In Bars
            /// mode it returns the slot that contains the position: start 10, offset 30, interval
            /// 50 and position 95 give floor(115/50) = 2. The caller compares the result with the
            /// category count, since the slots can reach past the last category.
            /// </summary>
            public int GetPositionCategoryIndex(float pos)
            {
                if (mPlotRange.Contains(pos) == false)
                    return -1;

                if (this.mCategoryMode == AxisCategoryMode.Points)
                {
                    // Points sit on ticks, so adding half an interval before flooring splits
                    // the space between neighbouring points.
                    return (int)Math.Floor((pos - mPlotRange.Start + mScrollOffset + mIntervalSize / 2) / mIntervalSize);
                }
                else //bars
                {
                    return (int)Math.Floor((pos - mPlotRange.Start + mScrollOffset) / mIntervalSize);
                }
            }

            /// <summary>
            /// Replaces the names wholesale and builds one label per name; the array's order
            /// becomes the slot order.
            /// </summary>
            public void SetCategories(string[] cats)
            {
                mCategories.Clear();
                mCategories.AddRange(cats);
                ConfigureTextLabels();
            }

            /// <summary>
            /// Draws ticks and labels into rect and returns fresh ScrollerParams holding the
            /// current interval size; an empty rect returns null and changes no state. The Graphics
            /// state is saved and restored in finally, so the text rendering hint set below does
            /// not leak to the caller. Drawing errors are traced rather than thrown, and the params
            /// are still returned.
            /// </summary>
            public ScrollerParams Paint(Graphics g
                                        , RectangleF rect
                                        , Font font
                                        , ChartProperties props
                )
            {
                if (rect.IsEmpty == true)
                    return null;
                var gstate = g.Save();
                mScrollerParams = new ScrollerParams(this, mIntervalSize);
                try
                {
                    RectangleF datarect = RectangleF.Empty;
                    RectangleF scrollbarrect = RectangleF.Empty;

                    bool scrollerVisible = false;		   // set to false to disable the scrollbar for now.
                    if (scrollerVisible)
                    {
                        scrollbarrect = new RectangleF(mPlotRange.Start, rect.Y, Range.Diff(mPlotRange), mScrollbarHeight);
                        datarect = new RectangleF(rect.X, scrollbarrect.Bottom, rect.Width, rect.Height - scrollbarrect.Height);
                    }
                    else
                    {
                        scrollbarrect = RectangleF.Empty;
                        datarect = rect;
                    }

                    // The scrollbar is painted only in Scrollable mode when the categories are
                    // wider than the plot range, which also keeps the divisor in PaintScrollbar
                    // positive.
                    if (ScrollbarVisible())
                    {
                        PaintScrollbar(g, datarect);
                    }

                    using (var gcache = new GraphicsCache())
                    {
                        // Paint the ticks and labels.
                        float xpos = 0;
                        // Draws one tick at the left edge of every slot. xpos ends on the last
                        // slot, so the tick after the loop closes that slot on the right.
                        for (int i = 0; i < mCategories.Count; i++)
                        {
                            xpos = GetCategoryPosition(i);

                            g.DrawLine(gcache.CreatePen(props.ControlForegroundColor), xpos, datarect.Top, xpos, datarect.Top + mTickHeight);
                        }
                        g.DrawLine(gcache.CreatePen(props.ControlForegroundColor)
                                  , xpos + mIntervalSize, datarect.Top
                                  , xpos + mIntervalSize, datarect.Top + mTickHeight);

                        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;
                        Color[] colors = new Color[4] { Color.FromArgb(0, props.ControlForegroundColor), props.ControlForegroundColor, props.ControlForegroundColor, Color.FromArgb(0, props.ControlForegroundColor) };
                        float[] pos = new float[4] { 0, 0.15f, 0.85f, 1.0f };
                        ColorBlend colorBlend = new ColorBlend();
                        colorBlend.Colors = colors;
                        colorBlend.Positions = pos;

                        var grad4 = new LinearGradientBrush(rect, props.ControlForegroundColor, Color.FromArgb(0, props.ControlForegroundColor), brushang, false);
                        grad4.InterpolationColors = colorBlend;
                        gcache.Add(grad4);

                        for (int i = 0; i < mLabels.Count; i++)
                        {
                            // Bar labels anchor at the slot centre and point labels on the tick; y
                            // sits below the tick by the margin.
                            float x = (GetCategoryPosition(i)) + (this.mCategoryMode == AxisCategoryMode.Bars ? mIntervalSize / 2 : 0);
                            float y = datarect.Top + mTickHeight + mMargin;
                            PointF pt = new PointF(x, y);
                            TextElement txt = mLabels[i];
                            txt.AnchorPoint = pt;
                            ChartStyle style = txt.Style;
                            // ConfigureTextLabels gives every label the same style instance, so
                            // this colour applies to all of them.
                            style.TextColor = props.ControlForegroundColor;

                            if (CustomAxisTextStyle != null)
                            {
                                // Copied so that a handler's edits stay on this label rather than
                                // changing the shared style.
                                style = style.Copy();
                                // Allow interested parties to adjust the style attributes
                                CustomTextStyleEventArgs ctsea = new CustomTextStyleEventArgs(
                                    CustomTextStyleEventArgs.TextType.CategoryAxisLabel,
                                    -1,
                                    i,
                                    style);
                                OnCustomAxisTextStyle(ctsea);
                            }

                            txt.Paint(g, style);
                        }

                    }
                }
                catch (Exception e)
                {
                    Tracing.ErrorTrace("CategoryAxis.Paint(), Render error: {0}", e);
                }
                finally
                {
                    g.Restore(gstate);
                }
                return mScrollerParams;
            }

            /// <summary>
            /// The thumb width is the plot width less a 1-pixel inset on each side, scaled by the
            /// visible fraction of the content, and never less than 5 pixels. Its left edge moves
            /// across the remaining track in proportion to the offset. For example, with a
            /// 500-pixel plot and 750 pixels of content the thumb is 498 × 500/750 = 332 wide. An
            /// offset of 125 out of the maximum 250 then places it 83 pixels past the inset.
            /// </summary>
            private void PaintScrollbar(Graphics g, RectangleF rect)
            {
                using (var dc = new DisposableCollection())
                {
                    Brush brush = new SolidBrush(Color.FromArgb(85, Color.Green));
                    dc.Add(brush);

                    float visiblerange = Range.Diff(mPlotRange) - 2 * 1;
                    visiblerange *= Range.Diff(mPlotRange) / (mCategories.Count * mIntervalSize);
                    visiblerange = Math.Max(5, visiblerange);

                    float scrollpos = mPlotRange.Start + 1 + ((Range.Diff(mPlotRange) - 2 * 1 - visiblerange) * mScrollOffset) / (mCategories.Count * mIntervalSize - Range.Diff(mPlotRange));

                    RectangleF scrollbar = new RectangleF(scrollpos, rect.Y, visiblerange, mScrollbarHeight);
                    g.FillRectangle(brush, scrollbar);

                }
            }

            internal void BeginScroll()
            {
                mScrolling = true;
            }

            internal void EndScroll()
            {
                mScrolling = false;
            }

            internal float GetScrollOffset()
            {
                return mScrollOffset;
            }

            /// <summary>
            /// Clamps to 0 through content width minus plot width; 15 categories of 50 pixels in a
            /// 500-pixel plot allow 0..250. When everything fits, the offset is forced to 0.
            /// ScaleChanged is raised only if the stored value actually changes.
            /// </summary>
            internal void SetScrollOffset(float offset)
            {
                float newoffset = 0;
                if (mCategories.Count * mIntervalSize > Range.Diff(mPlotRange))
                {
                    newoffset = offset;
                    newoffset = Math.Min((mCategories.Count * mIntervalSize - Range.Diff(mPlotRange)), newoffset);
                    newoffset = Math.Max(0, newoffset);
                }
                if (mScrollOffset != newoffset)
                {
                    mScrollOffset = newoffset;
                    OnScaleChanged();
                    Tracing.InfoTrace("CategoryAxis.SetScrollOffset(), offset: {0}", mScrollOffset);
                }
            }

            internal void CommitScroll()
            {
                CommitScroll(true);
            }

            internal void CommitScroll(bool expand)
            {
                if (mScrolling == true)
                {
                }
            }

            /// <summary>
            /// Clamps the new interval size to 2..100 and does nothing if it equals the current
            /// size.
            /// </summary>
            internal void SetZoomLevel(float zoom, float startpos)
            {
                float zoomlvl = (float)Math.Min(100, Math.Max(2, zoom));
                if (zoomlvl != this.mIntervalSize)
                {
                    // The offset is rescaled before the new interval size is stored, so the old
                    // size is still in mIntervalSize here; the content under startpos keeps its
                    // place, e.g. plot start 0, offset 100, startpos 200, old size 50, new
                    // size 100 gives offset 400.
                    this.mScrollOffset = (startpos - mPlotRange.Start + mScrollOffset) * zoomlvl / mIntervalSize - (startpos - mPlotRange.Start);
                    this.mIntervalSize = zoomlvl;
                    // Re-clamps the rescaled offset to the new content width. This call raises
                    // ScaleChanged only if clamping moved the offset, so the call below is what
                    // reports the zoom itself.
                    this.SetScrollOffset(mScrollOffset);
                    OnScaleChanged();
                }
            }

            internal void CommitZoom()
            {
            }


            internal void OnScaleExpanded()
            {
            }

            #endregion // end of Public Methods

            #region Private methods

            /// <summary>
            /// Acts only in Stretch mode. It zeroes the offset and divides the plot width into at
            /// least mMinCategoryPlaceHolders slots: 500 pixels with 15 categories gives 33.3 each,
            /// and with 5 categories 50 each. Points mode divides by one fewer so the first and
            /// last points land on the two ends of the range. Changes made here do not raise
            /// ScaleChanged.
            /// </summary>
            private void UpdateGeometry()
            {
                if (this.mScrollMode == AxisScrollMode.Stretch)
                {
                    mScrollOffset = 0;
                    if (this.mCategoryMode == AxisCategoryMode.Bars)
                    {
                        int ncats = Math.Max(this.mCategories.Count, this.mMinCategoryPlaceHolders);
                        mIntervalSize = (float)Range.Diff(mPlotRange) / ncats;
                    }
                    else
                    {
                        int ncats = Math.Max(this.mCategories.Count, this.mMinCategoryPlaceHolders) - 1;
                        mIntervalSize = (float)Range.Diff(mPlotRange) / ncats;
                    }
                }
            }

            private bool ScrollbarVisible()
            {
                if (mScrollMode == AxisScrollMode.Scrollable)
                {
                    return ((mCategories.Count * mIntervalSize) > Range.Diff(mPlotRange)) ? true : false;
                }
                return false;
            }

            /// <summary>
            /// Builds one TextElement per category, all sharing one ChartStyle. The angle is fixed
            /// at 45, so the positive branch is taken: text aligned far, centred vertically,
            /// anchored on its right and rotated. The other branches would anchor left for negative
            /// angles and top for zero. Label text width is capped at 125.
            /// </summary>
            private void ConfigureTextLabels()
            {
                mLabels.Clear();

                if (mCategories.Count == 0)
                    return;

                ChartStyle style = new ChartStyle();
                int margin = 2;
                int angle = 45;

                TextElement.AnchorPosition anchorpos = TextElement.AnchorPosition.Right;
                if (angle < 0)
                {
                    style.TextHorizAlignment = StringAlignment.Near;
                    style.TextVertAlignment = StringAlignment.Center;
                    anchorpos = TextElement.AnchorPosition.Left;
                }
                else if (angle > 0)
                {
                    style.TextHorizAlignment = StringAlignment.Far;
                    style.TextVertAlignment = StringAlignment.Center;
                    anchorpos = TextElement.AnchorPosition.Right;
                }
                else
                {
                    style.TextHorizAlignment = StringAlignment.Center;
                    style.TextVertAlignment = StringAlignment.Center;
                    anchorpos = TextElement.AnchorPosition.Top;
                }

                for (int i = 0; i < mCategories.Count; i++)
                {
                    var te = new TextElement();
                    te.Text = mCategories[i];
                    te.AnchorPos = anchorpos;
                    te.Style = style;
                    te.InternalMargin = margin;
                    te.Rotation = angle;
                    te.MaxTextWidth = 125.0f;

                    mLabels.Add(te);
                }
            }

            #endregion // Private methods

            #region IConfigurable Members

            /// <summary>
            /// Gets the class name of this object
            /// </summary>
            public string ObjectName { get { return "Category Axis"; } }

            /// <summary>
            /// Gets the unique id for this object.
            /// </summary>
            public string ObjectId { get { return mId.ToString(); } }

            /// <summary>
            /// The configuration category (function) name under which all properties to be configured.
            /// This is used to sort the configuration properties
            /// </summary>
            public string Category { get { return "Chart"; } }

            /// <summary>
            /// Implement to control configuration attribute visiblity.
            /// </summary>
            public bool FilterProperty(string propertyname)
            {
                return false;
            }

            /// <summary>
            /// Is the property editor enabled (active).
            /// This is used to enable and disable various controls in the configuration dialog box.
            /// </summary>
            public bool IsEnabled(string propertyname)
            {
                return true;
            }

            #endregion
        }
    }
}
