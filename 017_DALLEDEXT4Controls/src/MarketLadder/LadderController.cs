/*
 * Base class for plug-ins that customize a LadderDisplay. Subclasses must supply an ID, initialize
 * and deinitialize steps, and answers to whether they customize a column or its header. Hooks for
 * depth updates, cell and header painting, mouse events, column toggling and best fit default to
 * doing nothing or returning a fixed value. Column edits and refresh requests go straight to the
 * owning ladder. Paint helpers draw backgrounds, text, borders, dog ears and percent bars into a
 * LadderPaintArgs, and register the GDI objects they create with e.GC.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Controls.MarketLadder
{
    public abstract class LadderController
    {
        public abstract string ID { get; }

        public LadderDisplay Ladder { get; }
        /// <summary>
        /// Stores the ladder that every helper below forwards to or draws with.
        /// </summary>
        public LadderController(LadderDisplay ladder)
        {
            Ladder = ladder;
        }

        public abstract void OnInitialize();

        public abstract void OnDeInitialize();

        public virtual void OnDepthUpdate(DepthUpdateArgs e) { }

        public virtual void OnDepthUpdateGUIInvoked(DepthUpdateArgs e) { }

        /// <summary>
        /// By default a controller reports no pending update for any cell.
        /// </summary>
        public virtual bool OnHasUpdate(ColumnType colType, string colID, LadderRowData rowDepth) { return false; }

        public virtual void OnPaintLadderCell(ColumnType colType, string colID, LadderRowData rowDepth, LadderDisplayData display, LadderPaintArgs e) { }

        public virtual void OnPaintColumnHeader(ColumnType colType, string colID, LadderPaintArgs e) { }

        public virtual void OnMouseDown(MouseEventArgs e, HitInfo hit) { }

        public virtual void OnMouseUp(MouseEventArgs e, HitInfo hit) { }

        public virtual void OnColumToggled(ColumnType colType, string colID) { }

        public abstract bool OnWillCustomizeColumn(ColumnType colType, string colID);

        public abstract bool OnWillCustomizeColumnHeader(ColumnType colType, string colID);

        /// <summary>
        /// Default best-fit width, in pixels, when a subclass does not override it.
        /// </summary>
        public virtual int OnBestFitColumn(ColumnType colType, string colID) { return 40; }

        /// <summary>
        /// Enumerated lazily, so each pass over Ladder.Columns yields a new LadderColumn wrapper
        /// for every column.
        /// </summary>
        public IEnumerable<LadderColumn> Columns
        {
            get
            {
                var cols = Ladder.Columns;
                foreach (var col in cols)
                    yield return new LadderColumn(col);
            }
        }

        public void AddColumn(string colID, string caption, int position, int width, bool visible, Color bkgColor)
        {
            Ladder.AddColumn(colID, caption, position, width, visible, bkgColor);
        }

        public void RemoveColumn(string colID)
        {
            Ladder.RemoveColumn(colID);
        }

        public void UpdateColumn(string colID, int width, bool visible)
        {
            Ladder.UpdateColumn(colID, width, visible);
        }

        /// <summary>
        /// Passes the change kind to Ladder.DoRefresh so the ladder decides what to repaint.
        /// </summary>
        public void DataUpdated(DisplayChange chg)
        {
            Ladder.DoRefresh(chg);
        }

        /// <summary>
        /// Fills the whole cell with BackColor when GradientRatio is 100, there is no
        /// GradientColor, or the direction is None. Otherwise it fills the cell with GradientColor
        /// and paints a BackColor bar over part of it.
        /// </summary>
        public void PaintCellBackGround(LadderPaintArgs e)
        {
            if (e.GradientRatio == 100 || e.GradientColor == Color.Empty || e.Gradient == GradientDirection.None)
                e.Graphics.FillRectangle(e.GC.CreateBrush(e.BackColor), e.BoundingRect);
            else
            { // create filled rect
                e.Graphics.FillRectangle(e.GC.CreateBrush(e.GradientColor), e.BoundingRect);

                // color ratio to..
                switch (e.Gradient)
                {
                    case GradientDirection.LeftToRight:
                        // Bar length is width times ratio plus one, capped at the width. Example:
                        // width 50 and ratio 0.4 give (int)20.0 + 1 = 21, so the left 21 pixels
                        // get BackColor.
                        int endPos = Math.Min(e.BoundingRect.Width, (int)((float)(e.BoundingRect.Width) * e.GradientRatio) + 1);
                        // Skips the overlay when the computed length is zero or less, for example
                        // for a zero-width cell.
                        if (endPos > 0 && endPos <= e.BoundingRect.Width)
                            e.Graphics.FillRectangle(e.GC.CreateBrush(e.BackColor), e.BoundingRect.X, e.BoundingRect.Y, endPos, e.BoundingRect.Height);
                        break;
                    case GradientDirection.RightToLeft:
                        // Uses the same length as LeftToRight, measured back from the right edge,
                        // so the bar starts at Right minus startPos.
                        int startPos = Math.Min(e.BoundingRect.Width, (int)((float)(e.BoundingRect.Width) * e.GradientRatio) + 1);
                        if (startPos > 0 && startPos <= e.BoundingRect.Width)
                            e.Graphics.FillRectangle(e.GC.CreateBrush(e.BackColor), (e.BoundingRect.Right - startPos), e.BoundingRect.Y, startPos, e.BoundingRect.Height);
                        break;
                }
            }
        }

        /// <summary>
        /// Uses the ladder font. A style other than Regular makes a new Font, which is registered
        /// with e.GC. The brush is created even when the text is null or empty, but no drawing
        /// happens in that case.
        /// </summary>
        public void PaintCellText(LadderPaintArgs e)
        {
            Font font = Ladder.Font;
            if (e.FontStyle != FontStyle.Regular)
            {
                font = new Font(Ladder.Font, e.FontStyle);
                e.GC.Add(font);
            }

            Brush forebrush = e.GC.CreateBrush(e.ForeColor);
            if (!string.IsNullOrEmpty(e.Text))
                Ladder.DrawClippedString(e.Graphics, e.Text, font, forebrush, e.BoundingRect, e.ClipRect, Ladder.DefaultStrFormat);
        }

        /// <summary>
        /// Creates a new pen on each call and registers it with e.GC. Inset alignment keeps the
        /// whole stroke inside ContentRect, so wide borders do not spill into neighbouring cells.
        /// </summary>
        public void PaintHighlightBorder(Color c, float width, LadderPaintArgs e)
        {
            Pen pen = new Pen(c, width);
            pen.Alignment = PenAlignment.Inset;
            e.GC.Add(pen);
            e.Graphics.DrawRectangle(pen, e.ContentRect);
        }

        /// <summary>
        /// Draws with a pen the caller supplies. Nothing is registered with e.GC here.
        /// </summary>
        public void PaintHighlightBorder(Pen pen, LadderPaintArgs e)
        {
            e.Graphics.DrawRectangle(pen, e.ContentRect);
        }

        /// <summary>
        /// Builds a triangle from three lines at one corner of ContentRect, with legs of size
        /// pixels along the two edges. For TopLeft the points are (X,Y), (X+size,Y) and (X,Y+size).
        /// </summary>
        public void PaintDogEar(Color c, int size, DogEarLocation loc, LadderPaintArgs e)
        {
            Brush brush = e.GC.CreateBrush(c);
            GraphicsPath dogEarPath = new GraphicsPath();
            e.GC.Add(dogEarPath);

            switch (loc)
            {
                case DogEarLocation.TopLeft:
                    // first line
                    dogEarPath.AddLine(e.ContentRect.X, e.ContentRect.Y, e.ContentRect.X + size, e.ContentRect.Y);
                    // center line
                    dogEarPath.AddLine(e.ContentRect.X + size, e.ContentRect.Y, e.ContentRect.X, e.ContentRect.Y + size);
                    // closing line
                    dogEarPath.AddLine(e.ContentRect.X, e.ContentRect.Y + size, e.ContentRect.X, e.ContentRect.Y);
                    break;

                // The points are (Right-size,Y), (Right,Y) and (Right,Y+size).
                case DogEarLocation.TopRight:
                    // first line
                    dogEarPath.AddLine(e.ContentRect.Right - size, e.ContentRect.Y, e.ContentRect.Right, e.ContentRect.Y);
                    // center line
                    dogEarPath.AddLine(e.ContentRect.Right, e.ContentRect.Y, e.ContentRect.Right, e.ContentRect.Y + size);
                    // closing line
                    dogEarPath.AddLine(e.ContentRect.Right, e.ContentRect.Y + size, e.ContentRect.Right - size, e.ContentRect.Y);
                    break;

                case DogEarLocation.BottomLeft:
                    // Bottom corners add one to size before drawing, so a size of 4 gives legs of
                    // 5 pixels here.
                    size++;
                    // first line
                    dogEarPath.AddLine(e.ContentRect.Left, e.ContentRect.Bottom - size, e.ContentRect.Left + size, e.ContentRect.Bottom);
                    // center line
                    dogEarPath.AddLine(e.ContentRect.Left + size, e.ContentRect.Bottom, e.ContentRect.Left, e.ContentRect.Bottom);
                    // closing line
                    dogEarPath.AddLine(e.ContentRect.Left, e.ContentRect.Bottom, e.ContentRect.Left, e.ContentRect.Bottom - size);
                    break;

                case DogEarLocation.BottomRight:
                    size++;
                    // first line
                    dogEarPath.AddLine(e.ContentRect.Right, e.ContentRect.Bottom - size, e.ContentRect.Right, e.ContentRect.Bottom);
                    // center line
                    dogEarPath.AddLine(e.ContentRect.Right, e.ContentRect.Bottom, e.ContentRect.Right - size, e.ContentRect.Bottom);
                    // closing line
                    dogEarPath.AddLine(e.ContentRect.Right - size, e.ContentRect.Bottom, e.ContentRect.Right, e.ContentRect.Bottom - size);
                    break;
            }
            // Fills the closed triangle with the brush created from c.
            e.Graphics.FillPath(brush, dogEarPath);
        }

        /// <summary>
        /// Draws only when percent is between 1 and 100. For example, 25 becomes a ratio of 0.25,
        /// passed to DrawCellGradient with Color.Empty as the second color.
        /// </summary>
        public void PaintPercentHighlight(Color c, int percent, GradientDirection dir, LadderPaintArgs e)
        {
            if (percent > 0 && percent <= 100)
            {
                double ratio = (double)(percent) / 100.0;
                Ladder.DrawCellGradient(e.Graphics, e.GC, e.ContentRect, dir, c, Color.Empty, ratio);
            }
        }
    }
}
