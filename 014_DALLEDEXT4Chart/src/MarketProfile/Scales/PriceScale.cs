/*
 * Maps prices to vertical pixel positions on a profile chart and draws the price axis and its
 * highlighted track labels. The mapping comes from a center price, a pixel scroll offset and a row
 * height per price interval. Higher prices map to smaller y values. Paint records the plot range
 * that every mapping method needs, so those methods return defaults until Paint has run once. A
 * nested Scroller turns a vertical mouse drag into either a live scroll offset or zoom updates. On
 * release, a scroll is folded into a new center price, and a zoom raises ScaleScrolled.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Design;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.MarketProfile.Scales
{
    [Configurable("Price Scale", "The chart price scale.")]
    internal sealed class PriceScale : IConfigurable
    {
        /// <summary>
        /// A new Guid per instance backs ObjectId, so the id differs between instances and between
        /// runs.
        /// </summary>
        Guid mId = Guid.NewGuid();
        ProfileChart mChart = null;

        /// <summary>
        /// Price drawn at the vertical middle of the plot range while the scroll offset is zero.
        /// </summary>
        Price mCenterPrice = new Price(100.0m);
        /// <summary>
        /// Pixels added to every computed position; a positive value moves all prices down the
        /// plot.
        /// </summary>
        float mScrollOffset = 0.0f;
        /// <summary>
        /// Vertical pixel span of the plot, written by Paint; while it equals
        /// Range&lt;float&gt;.Empty the mapping methods trace an error and return zero or empty
        /// values.
        /// </summary>
        Range<float> mPlotRange = Range<float>.Empty;
        /// <summary>
        /// Pixel height of one PriceInterval step, which is also the height of one label slot.
        /// </summary>
        float mIntervalSize = 18.0f;
        /// <summary>
        /// Width reported to the layout, kept at 50 pixels or more by UpdateLayout.
        /// </summary>
        float mScaleWidth = 50.0f;

        public PriceScale(ProfileChart chart)
        {
            mChart = chart;
            // The starting row height is the chart font height plus 4 pixels; UpdateLayout later
            // replaces it with the height it is given.
            mIntervalSize = mChart.Font.Height + 4.0f;
        }        

        /// <summary>
        /// Within this class it is raised only through CommitZoomLevel; committing a scroll drag
        /// does not raise it.
        /// </summary>
        public event EventHandler ScaleScrolled;

        public float Width
        {
            get { return mScaleWidth; }
        }

        public float IntervalSize
        {
            get { return mIntervalSize; }
            set
            {
                mIntervalSize = value;
                Tracing.ErrorTrace("PriceScale.IntervalSize_set(), NOT IMPLEMENTED: RESET THE SCALE.");
            }
        }

        public Range<float> PlotRange
        {
            get { return mPlotRange; }
            set
            {
                mPlotRange = value;
            }
        }

        /// <summary>
        /// Takes the row height from tposz.Height and sizes the scale to fit the formatted center
        /// price. The row height is assigned before the try block, so it changes even if measuring
        /// throws; in that case the width keeps its previous value.
        /// </summary>
        public void UpdateLayout(SizeF tposz, Graphics g)
        {
            mIntervalSize = tposz.Height;
            
            // Saving and restoring the Graphics state keeps the smoothing change from leaking into
            // the caller's drawing.
            GraphicsState gstate = g.Save();
            try
            {
                g.SmoothingMode = SmoothingMode.HighSpeed;

                float scalewidth = 50.0f;
                using (DisposableCollection disposables = new DisposableCollection())
                {
                    StringFormat tfm = new StringFormat(StringFormat.GenericTypographic);
                    tfm.Trimming = StringTrimming.None;
                    tfm.Alignment = StringAlignment.Center;
                    tfm.LineAlignment = StringAlignment.Center;
                    tfm.FormatFlags |= StringFormatFlags.NoWrap;
                    disposables.Add(tfm);
                    Font font = new Font(mChart.Font.FontFamily, mChart.ChartProperties.Theme.ChartPriceScaleFontSize, mChart.ChartProperties.Theme.ChartPriceScaleFontStyle);
                    disposables.Add(font);
                    // The ".0" suffix widens the sample so labels about one character wider than
                    // the center price still fit. Two pixels of margin are then added, and the
                    // 50-pixel floor below applies.
                    string text = mChart.GetFormattedPrice(mCenterPrice) + ".0";
                    scalewidth = g.MeasureString(text, font, int.MaxValue, tfm).Width + 2.0f;
                }
                mScaleWidth = Math.Max(scalewidth, 50.0f);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("PriceScale.ResetLayout(), Error: {0}", ex);
            }
            finally
            {
                g.Restore(gstate);
            }
        }

        /// <summary>
        /// Clearing the offset places the given price exactly at the plot center.
        /// </summary>
        public void CenterOn(Price price)
        {
            mCenterPrice = price;
            mScrollOffset = 0.0f;
        }

        /// <summary>
        /// Does nothing if the price is already inside the plot range; otherwise it recenters so
        /// the price sits inside the plot, a few rows in from the edge it had passed, with the
        /// offset reset to zero.
        /// </summary>
        public void MakePriceVisible(Price price)
        {
            float valuepos = GetValuePosition(price);

            if (mPlotRange.Contains(valuepos))
                return;

            // Example: plot 0..200 and row height 18 give valueCount 11; with PriceInterval 0.25
            // the displacement is (5 - 3) * 0.25 = 0.5. With fewer than 6 rows the displacement is
            // 0, so the price itself becomes the center.
            int valueCount = (int)Math.Floor(mPlotRange.Diff() / mIntervalSize);
            const int barIntervalCount = 3;
            double displacement = ((valueCount / 2) - barIntervalCount) * mChart.PriceInterval;
            if(valueCount < (barIntervalCount * 2)) //too small
                displacement = 0.0;

            // A position above the top edge means the price is higher than what is shown, so the
            // center moves below it; otherwise the center moves above it. Either way the price
            // ends displacement away from the center, on the side of the edge it had passed.
            if (valuepos < mPlotRange.Start)
            {
                mCenterPrice = price - (Price)displacement;
                mScrollOffset = 0.0f;
            }
            else
            {
                mCenterPrice = price + (Price)displacement;
                mScrollOffset = 0.0f;
            }
        }

        /// <summary>
        /// Position = plot center - (price - center price) / PriceInterval * row height + scroll
        /// offset. Example: plot 0..200, center price 100.00, interval 0.25, row 18, offset 0.
        /// Price 100.50 is 2 steps above the center, so it lands at 100 - 36 = 64.
        /// </summary>
        public float GetValuePosition(Price price)
        {
            if (mPlotRange == Range<float>.Empty)
            {
                Tracing.ErrorTrace("PriceScale.GetValuePosition(), Plot range not set.");
                return 0.0f;
            }

            float plotcenter = (mPlotRange.Start + mPlotRange.End) / 2.0f;
            // The step count is computed in decimal and only converted to float afterwards. It may
            // be fractional when the price is off the interval grid.
            decimal pricediff = (price.DecimalValue - mCenterPrice.DecimalValue) / (decimal)mChart.PriceInterval;
            float position = (float)((float)plotcenter - (float)((float)pricediff * mIntervalSize) + mScrollOffset);
            return position;
        }

        /// <summary>
        /// Returns the price's label slot: one row height centered on its position. Example:
        /// position 64 with row 18 gives 55..73.
        /// </summary>
        public Range<float> GetValuePositionRange(Price price)
        {
            if (mPlotRange == Range<float>.Empty)
            {
                Tracing.ErrorTrace("PriceScale.GetValuePositionRange(), Plot range not set.");
                return Range<float>.Empty;
            }

            float position = GetValuePosition(price);
            float halfwidth = mIntervalSize / 2.0f;
            Range<float> range = new Range<float>(position - halfwidth, position + halfwidth);
            return range;
        }

        /// <summary>
        /// Builds the slots of both end prices and joins them with Expanded, so the result reaches
        /// from one end price's slot to the other's.
        /// </summary>
        public Range<float> GetValuePositionRange(Range<Price> priceRange)
        {
            if (mPlotRange == Range<float>.Empty)
            {
                Tracing.ErrorTrace("PriceScale.GetValuePositionRange(), Plot range not set.");
                return Range<float>.Empty;
            }

            Range<float> endRange = GetValuePositionRange(priceRange.End);
            Range<float> startRange = GetValuePositionRange(priceRange.Start);

            return endRange.Expanded(startRange);
        }

        /// <summary>
        /// Reverses GetValuePosition, then snaps the result to a multiple of PriceInterval. Example
        /// with the same setup: pos 60 gives posdiff 40, 40 / 18 * 0.25 = 0.5556, and a raw price
        /// of 100.5556, which snaps to 100.50.
        /// </summary>
        public Price GetPositionValue(float pos)
        {
            if (mPlotRange == Range<float>.Empty)
            {
                Tracing.ErrorTrace("PriceScale.GetPositionValue(), Plot range not set.");
                return Price.Zero;
            }

            float plotcenter = (mPlotRange.Start + mPlotRange.End) / 2.0f;
            float posdiff = plotcenter + mScrollOffset - pos;
            Price price = mCenterPrice + (Price)(mChart.PriceInterval * (posdiff / mIntervalSize));

            // A remainder of at least half an interval rounds up; anything smaller rounds down.
            // Example: interval 0.25 and raw 100.40 leave a remainder of 0.15, which is at least
            // 0.125, so the result is 0.25 + floor(401.6) * 0.25 = 100.50. The remainder is
            // computed in double.
            if (((double)price.DecimalValue) % mChart.PriceInterval >= (mChart.PriceInterval / 2.0))
                return new Price((decimal)mChart.PriceInterval + Math.Floor(price.DecimalValue / (decimal)(mChart.PriceInterval)) * (decimal)(mChart.PriceInterval));
            return new Price(Math.Floor(price.DecimalValue / (decimal)(mChart.PriceInterval)) * (decimal)(mChart.PriceInterval));
        }

        /// <summary>
        /// Starts from the snapped price at the top edge and steps one row down at a time,
        /// recording each slot's top edge while the slot still overlaps the plot. An unset plot
        /// range gives an empty list.
        /// </summary>
        public List<float> GetGridlineBreaks()
        {
            List<float> gridlineBreaks = new List<float>();
            if (mPlotRange == Range<float>.Empty)
                return gridlineBreaks;

            Price startingPrice = GetPositionValue(mPlotRange.Start);
            Range<float> valPosRange = GetValuePositionRange(startingPrice);
            while (valPosRange.Intersects(mPlotRange))
            {
                gridlineBreaks.Add(valPosRange.Start);
                valPosRange = new Range<float>(valPosRange.Start + mIntervalSize, valPosRange.End + mIntervalSize);
            }
            return gridlineBreaks;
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

        /// <summary>
        /// Folds the drag offset into a new center price rounded with the market's rule. The offset
        /// keeps only the leftover distance, so the display does not jump when the drag ends.
        /// </summary>
        internal void CommitScrollPosition()
        {
            //snap to nearest point
            float plotcenter = (mPlotRange.Start + mPlotRange.End) / 2.0f;
            Price newCenterPrice = GetPositionValue(plotcenter).RoundToNearest(mChart.Market);
            // The new center's position must be taken before mCenterPrice changes. After the swap
            // that price maps to plotcenter + offset, which equals the position it had before, and
            // the offset is only the snapping remainder.
            float centerPos = GetValuePosition(newCenterPrice);
            mCenterPrice = newCenterPrice;
            mScrollOffset = centerPos - plotcenter;
        }

        /// <summary>
        /// Zoom drags already updated the ZoomController on each mouse move; release only notifies
        /// listeners.
        /// </summary>
        internal void CommitZoomLevel()
        {
            OnScaleScrolled();
        }

        /// <summary>
        /// Stores the rect's vertical span as the plot range before drawing, so the mapping calls
        /// during and after painting use the current layout. It then fills the background and draws
        /// price labels from the top price down to the bottom price.
        /// </summary>
        public void Paint(Graphics g, RectangleF rect)
        {
            mPlotRange = new Range<float>(rect.Top, rect.Bottom);

            GraphicsState gstate = g.Save();

            try
            {

                GraphicsState saveStateGrf = g.Save();
                
                g.SmoothingMode = SmoothingMode.HighSpeed;

                using (DisposableCollection disposables = new DisposableCollection())
                {
                    Brush backbrush = new SolidBrush(mChart.BackColor);
                    disposables.Add(backbrush);
                    Pen gridpen = new Pen(mChart.ChartProperties.GridlineColor);
                    disposables.Add(gridpen);
                    StringFormat tfmt = new StringFormat(StringFormat.GenericTypographic);
                    tfmt.Trimming = StringTrimming.None;
                    tfmt.Alignment = StringAlignment.Center;
                    tfmt.LineAlignment = StringAlignment.Center;
                    tfmt.FormatFlags |= StringFormatFlags.NoWrap;
                    disposables.Add(tfmt);
                    Font tfont = new Font(mChart.Font.FontFamily, mChart.ChartProperties.Theme.ChartPriceScaleFontSize, mChart.ChartProperties.Theme.ChartPriceScaleFontStyle);
                    disposables.Add(tfont);

                    g.FillRectangle(backbrush, rect);
                    
                    double valueincr = mChart.PriceInterval;

                    // Labels are spaced so each one has room for the font height. Example: font
                    // height 13 with row 18 labels every price; with row 6, ceil(13 / 6) = 3
                    // labels every third price.
                    int valueskip = (int)Math.Ceiling(tfont.Height / IntervalSize);
                    Price curpos = GetPositionValue(rect.Top);
                    Price endpos = GetPositionValue(rect.Bottom);

                    // Steps the first label down to a multiple of valueskip increments, so the
                    // same prices carry labels as the view scrolls. Example: valueskip 3 at 403
                    // increments moves the start to 402.
                    int extraticks = (int)curpos.ToIncrements(mChart.Market) % valueskip;
                    curpos = curpos.AddIncrements(mChart.Market, extraticks * -1);

                    // Prices fall as y grows, so the loop walks downward until it passes the price
                    // at the bottom edge.
                    while (curpos >= endpos)
                    {
                        string valuestr = mChart.GetFormattedPrice(curpos);

                        Range<float> valrange = GetValuePositionRange(curpos);
                        Brush foreBrush = new SolidBrush(mChart.ForeColor);
                        disposables.Add(foreBrush);
                        int boundheight = tfont.Height;

                        float valcenter = (valrange.End + valrange.Start) / 2.0f;
                        float disttotop = Math.Max(0, valcenter - mPlotRange.Start);
                        // Labels within one slot plus one font height of either edge get alpha in
                        // proportion to their distance from it. Example: slot 18 and font 13 give
                        // a 31-pixel zone, so a label centered 15.5 pixels from the top draws at
                        // alpha 127.
                        if (disttotop < valrange.Diff() + boundheight)
                        {
                            //fade near the top
                            float fct = disttotop / (valrange.Diff() + boundheight);
                            foreBrush = new SolidBrush(Color.FromArgb((int)(255.0f * fct), mChart.ForeColor));
                            disposables.Add(foreBrush);
                        }
                        else
                        {
                            float disttobottom = Math.Max(0, mPlotRange.End - valcenter);
                            if (disttobottom < valrange.Diff() + boundheight)
                            {
                                //fade near the bottom
                                float fct = disttobottom / (valrange.Diff() + boundheight);
                                foreBrush = new SolidBrush(Color.FromArgb((int)(255.0f * fct), mChart.ForeColor));
                                disposables.Add(foreBrush);
                            }
                        }
                        // Each label is centered within its own slot across the full scale width.
                        g.DrawString(valuestr, tfont, foreBrush, new RectangleF(rect.X, valrange.Start, rect.Width, valrange.End - valrange.Start), tfmt);

                        curpos -= (Price)(valueincr * valueskip);
                    }
                }

                g.Restore(saveStateGrf);

            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("PriceScale.Paint(), Rendering error: {0}", ex);
            }
            finally
            {
                g.Restore(gstate);
            }
        }

        /// <summary>
        /// Overload with no shortening of the label's inner edge.
        /// </summary>
        public void PaintScaleTrackLabel(Graphics g, RectangleF rect, ValueScalePosition scalepos, Price trackPrice, Color color)
        {
            PaintScaleTrackLabel(g, rect, 0.0f, scalepos, trackPrice, color);
        } 

        /// <summary>
        /// Draws a highlighted label for trackPrice, clipped to rect. When the font fits in one
        /// slot it is a box covering the slot. Otherwise it is a pointer: its tip spans the slot at
        /// the chart side and widens over 5 pixels into a box of text height plus 3, centered on
        /// the price. The scalepos value only mirrors the shape, and shorten trims the edge that
        /// faces away from the chart.
        /// </summary>
        public void PaintScaleTrackLabel(Graphics g, RectangleF rect, float shorten, ValueScalePosition scalepos, Price trackPrice, Color color)
        {
            Range<float> trackPriceRange = GetValuePositionRange(trackPrice);

            Range<float> rectpos = new Range<float>(rect.Top, rect.Bottom);
            // Returns without drawing when the price's slot is entirely outside rect.
            if (! rectpos.Intersects(trackPriceRange))
                return;

            GraphicsState gstate = g.Save();
            g.SetClip(rect);

            try
            {
                using (DisposableCollection disposables = new DisposableCollection())
                {
                    Brush lightbackbrush = new SolidBrush(Util.DrawingUtil.Lighten(color, 180));
                    disposables.Add(lightbackbrush);
                    Brush forebrush = new SolidBrush(color);
                    disposables.Add(forebrush);
                    Pen pen = new Pen(color);
                    disposables.Add(pen);
                    float trackPricePosition = GetValuePosition(trackPrice);

                    Font font = new Font(mChart.Font.FontFamily, mChart.ChartProperties.Theme.ChartPriceScaleFontSize, mChart.ChartProperties.Theme.ChartPriceScaleFontStyle);
                    disposables.Add(font);

                    StringFormat tfm = new StringFormat(StringFormat.GenericTypographic);
                    tfm.Trimming = StringTrimming.None;
                    tfm.Alignment = StringAlignment.Center;
                    tfm.LineAlignment = StringAlignment.Center;
                    tfm.FormatFlags |= StringFormatFlags.NoWrap;
                    disposables.Add(tfm);
                    string valstr = mChart.GetFormattedPrice(trackPrice);
                    
                    SizeF valsz = g.MeasureString(valstr, font, int.MaxValue, tfm);
                    // Adds 2 pixels of width and 3 of height as padding around the measured text.
                    valsz = new SizeF(valsz.Width + 2.0f, valsz.Height + 3.0f);

                    if (scalepos == ValueScalePosition.Right)
                    {
                        if (font.Height <= trackPriceRange.Diff())
                        {
                            //fit within track price range
                            RectangleF valrect = new RectangleF(rect.Left, trackPriceRange.Start, rect.Width, trackPriceRange.Diff());
                            rect = valrect;
                            // On a right-hand scale the shortening moves the left edge in; the
                            // text still uses valrect, which spans the full width.
                            rect.X += shorten;
                            rect.Width -= shorten;
                            g.FillRectangle(lightbackbrush, rect);
                            g.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height);
                            g.DrawString(valstr, font, forebrush, valrect, tfm);
                        }
                        else
                        {
                            //draw pointer
                            RectangleF valrect = new RectangleF(rect.Left, trackPriceRange.Start, rect.Width, trackPriceRange.Diff());
                            rect.X += shorten;
                            rect.Width -= shorten;
                            float dist = 5.0f;
                            float top = trackPricePosition - (valsz.Height / 2.0f);
                            float bottom = top + valsz.Height;
                            GraphicsPath gp = new GraphicsPath();
                            disposables.Add(gp);
                            // The path begins at the slot's top on the left edge, runs out to the
                            // padded box, goes around it, and returns to the slot's bottom, so the
                            // pointer tip spans exactly the price's slot.
                            gp.AddLine(rect.Left, trackPriceRange.Start, rect.X + dist, top);
                            gp.AddLine(rect.X + dist, top, rect.Right, top);
                            gp.AddLine(rect.Right, top, rect.Right, bottom);
                            gp.AddLine(rect.Right, bottom, rect.X + dist, bottom);
                            gp.AddLine(rect.X + dist, bottom, rect.Left, trackPriceRange.End);
                            gp.CloseFigure();

                            g.FillPath(lightbackbrush, gp);
                            g.DrawPath(pen, gp);
                            g.DrawString(valstr, font, forebrush, valrect, tfm);
                        }
                    }
                    else
                    {
                        // The left-hand scale mirrors the right-hand one. The box loses 1 pixel of
                        // width and the shortening comes off its right edge, while the text rect
                        // starts at the shrunken rect.
                        if (font.Height <= trackPriceRange.Diff())
                        {
                            rect = new RectangleF(rect.X, rect.Y, rect.Width - 1.0f, rect.Height);//shrink by 1
                            RectangleF valrect = new RectangleF(rect.Left, trackPriceRange.Start, rect.Width, trackPriceRange.Diff());
                            rect = valrect;
                            rect.Width -= shorten;
                            g.FillRectangle(lightbackbrush, rect);
                            g.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height);
                            g.DrawString(valstr, font, forebrush, valrect, tfm);
                        }
                        else
                        {
                            rect.Width -= shorten; //account for inset
                            rect.Width -= 1.0f; //shrink by 1
                            RectangleF valrect = new RectangleF(rect.Left, trackPriceRange.Start, rect.Width, trackPriceRange.Diff());
                            float top = trackPricePosition - (valsz.Height / 2.0f);
                            float bottom = top + valsz.Height;
                            float inset = 5.0f;
                            GraphicsPath gp = new GraphicsPath();
                            disposables.Add(gp);

                            // The tip is on the right edge here because the chart lies to the
                            // right of a left-hand scale.
                            gp.AddLine(rect.Right, trackPriceRange.End, rect.Right - inset, bottom);
                            gp.AddLine(rect.Right - inset, bottom, rect.Left, bottom);
                            gp.AddLine(rect.Left, bottom, rect.Left, top);
                            gp.AddLine(rect.Left, top, rect.Right - inset, top);
                            gp.AddLine(rect.Right - inset, top, rect.Right, trackPriceRange.Start);
                            gp.CloseFigure();

                            g.FillPath(lightbackbrush, gp);
                            g.DrawPath(pen, gp);
                            g.DrawString(valstr, font, forebrush, valrect, tfm);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("PriceScale.PaintScaleTrackLabel(), Rendering error: {0}", ex);
            }
            finally
            {
                g.Restore(gstate);
            }
        }

        public string ObjectName
        {
            get { return "Price Scale"; }
        }

        public string ObjectId
        {
            get { return mId.ToString(); }
        }

        public string Category
        {
            get { return "Price Scale"; }
        }

        public bool FilterProperty(string propertyname)
        {
            return false;
        }

        public bool IsEnabled(string propertyname)
        {
            return true;
        }

        /// <summary>
        /// Captures the offset and zoom controller when a drag starts, so every mouse move is
        /// measured from the same baseline.
        /// </summary>
        public class ScrollerParams
        {
            public readonly PriceScale Scale;
            public readonly float InitScrollOffset = 0.0f;
            public readonly ZoomController ZoomController = null;

            public ScrollerParams(PriceScale scale)
            {
                Scale = scale;
                InitScrollOffset = Scale.GetScrollOffset();
                ZoomController = Scale.mChart.GetScaleZoomController();
            }
        }


        public class Scroller : IMouseHandler
        {
            private PriceScale.ScrollerParams mScrollerParams = null;
            private float mStartPos = 0.0f;
            private enum ScrollType { None, DragScroll, DragZoom };
            private ScrollType mScrollType = ScrollType.None;
            /// <summary>
            /// Zoom mode picks a zoom drag and any other call picks a scroll drag; only the
            /// vertical start coordinate is kept.
            /// </summary>
            public static Scroller CreateScroller(PriceScale.ScrollerParams scrollerparams, Point startpt, bool zoommode)
            {
                PointF startptf = new PointF(startpt.X, startpt.Y);

                ScrollType sctype = ScrollType.None;

                if (zoommode)
                {
                    sctype = ScrollType.DragZoom;
                }
                else
                {
                    sctype = ScrollType.DragScroll;
                }
                
                if (sctype == ScrollType.None)
                    return null;

                return new Scroller(scrollerparams, startptf.Y, sctype);
            }

            private Scroller(PriceScale.ScrollerParams scrollerparams, float startpos, ScrollType scrolltype)
            {
                mScrollerParams = scrollerparams;
                mStartPos = startpos;
                mScrollType = scrolltype;
            }


            public void MouseMove(MouseEventArgs e)
            {
                if (mScrollType == ScrollType.DragScroll)
                {
                    // The new offset is the start offset plus the downward drag distance in whole
                    // pixels. Example: start at y 100 and move to 130, and the offset grows by 30,
                    // so prices follow the mouse down.
                    int posdiff = (int)(mStartPos - e.Y);
                    mScrollerParams.Scale.SetScrollOffset((-posdiff) + mScrollerParams.InitScrollOffset);
                }
                else if (mScrollType == ScrollType.DragZoom)
                {
                    // Passes the signed downward distance from the drag start; moving up gives a
                    // negative value.
                    int posdiff = (int)(-mStartPos + e.Y);
                    mScrollerParams.ZoomController.UpdateZoom(posdiff);
                }
            }

            public void MouseDown(MouseEventArgs e) { }

            /// <summary>
            /// Commits only on release; mouse moves change state provisionally.
            /// </summary>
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
