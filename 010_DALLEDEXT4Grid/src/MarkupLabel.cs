/*
 * Shows markup text in a scrollable control with a border. It passes the text, font and colours to
 * a MarkupPainter and copies the painted result from a cached bitmap. There are two caches: the
 * painter is dropped whenever the text or a colour changes and is rebuilt at the next paint, and
 * the back buffer is redrawn only while mBackBufferCurrent is false, which DoRefresh(false),
 * resizing and scrolling arrange. The mouse handlers ask the painter which anchor lies under the
 * pointer, to switch the cursor and to raise AnchorClick when press and release land on the same
 * anchor. The scroll overrides take the vertical range from the painter's measurement inside
 * InternalMargin and give no horizontal range.
 */
using System;
using System.Drawing;
using System.Windows.Forms;


using DALLEDEX.T4Grid.Scroll;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid.TextRendering
{
    /// <summary>
    /// A label control that shows HTML
    /// </summary>
    public class MarkupLabel : ThemeScrollControl
    {
        /// <summary>
        /// Created in OnPaint and null until then, and again after any text or colour change; while
        /// it is null, hit tests find no anchor and measurement returns the size it was given.
        /// </summary>
        private MarkupPainter mPainter;
        private int mMinNoWrapWidth;
        /// <summary>
        /// Sized to ClientSize when created; OnResize discards it once the size no longer matches,
        /// so the next paint creates a new one.
        /// </summary>
        private Bitmap mBackBuffer;
        private Graphics mBackBufferGraphics;
        /// <summary>
        /// False means the buffer must be repainted before it is copied to the screen; it becomes
        /// true only at the end of a full redraw in OnPaint.
        /// </summary>
        private bool mBackBufferCurrent;
        /// <summary>
        /// The anchor under the pointer at the last mouse press, compared with the anchor under the
        /// release point to detect a click.
        /// </summary>
        private Anchor mMouseDownAnchor;
            
        public event EventHandler<AnchorClickEventArgs> AnchorClick;
        private Size mRenderSize = Size.Empty;

        /// <summary>
        /// Padding in pixels inside each edge of the client area; painting, content height and page
        /// size all subtract it twice.
        /// </summary>
        private int mInternalMargin = 6;

        public MarkupLabel()
        {
            if (!DesignMode)
            {
                // UserPaint, Opaque and AllPaintingInWmPaint leave the background to OnPaint,
                // which covers every pixel from the back buffer; ResizeRedraw repaints on each
                // size change.
                SetStyle(
                    ControlStyles.UserPaint | 
                    ControlStyles.Opaque | 
                    ControlStyles.AllPaintingInWmPaint | 
                    ControlStyles.ResizeRedraw,
                    true);
            }

		    // ****************************************************** 
		    // Set colors
		    // ****************************************************** 
            BackColor = Color.White;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (mPainter != null)
                {
                    mPainter.Dispose();
                    mPainter = null;
                }

                // The Graphics that draws on the back buffer is disposed before the bitmap it was
                // created from.
                if (mBackBufferGraphics != null)
                {
                    mBackBufferGraphics.Dispose();
                    mBackBufferGraphics = null;
                }

                if (mBackBuffer != null)
                {
                    mBackBuffer.Dispose();
                    mBackBuffer = null;
                }
            }

            base.Dispose(disposing);
        }
        #region Markup & Colors
        public override string Text
        {
            get
            {
                return base.Text;
            }
            set
            {
                // Null is stored as an empty string, so the painter never receives null text.
                if (value == null)
                {
                    value = "";
                }

                mRenderSize = Size.Empty;

                // Dropping the painter makes the next OnPaint parse the new text with the current
                // font and colours; the colour setters below do the same for their values.
                if (mPainter != null)
                {
                    mPainter.Dispose();
                    mPainter = null;
                }

                base.Text = value;
                DoRefresh(false);
            }
        }

        public override Color BackColor
        {
            get { return base.BackColor; }
            set
            {
                if (mPainter != null)
                {
                    mPainter.Dispose();
                    mPainter = null;
                }

                base.BackColor = value;
                DoRefresh(false);
            }
        }

        public override Color ForeColor
        {
            get { return base.ForeColor; }
            set
            {
                if (mPainter != null)
                {
                    mPainter.Dispose();
                    mPainter = null;
                }

                base.ForeColor = value;
                DoRefresh(false);
            }
        }

        private Color moAnchorForeColor = Color.Blue;
        public Color AnchorForeColor
        { 
            get { return moAnchorForeColor; }
            set
            {
                if( mPainter != null )
                {
                    mPainter.Dispose();
                    mPainter = null;
                }

                moAnchorForeColor = value;
                DoRefresh(false);
            }
        }

        private Color moMarkBackColor = Color.Yellow;
        public Color MarkBackColor
        {
            get { return moMarkBackColor; }
            set
            {
                if( mPainter != null )
                {
                    mPainter.Dispose();
                    mPainter = null;
                }

                moMarkBackColor = value;
                DoRefresh(false);
            }
        }
        #endregion
        #region Painting
        /// <summary>
        /// Left empty because the back buffer covers the whole client area; erasing first would
        /// only flicker.
        /// </summary>
        protected override void OnPaintBackground(PaintEventArgs e)
        {
            // Bypass base class
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            try
            {
                using (GraphicsCache cache = new GraphicsCache())
                {
                    // Create a new renderer if there is no cached one
                    if (mPainter == null)
                    {
                        mPainter = new MarkupPainter(Text, Font, BackColor, ForeColor, AnchorForeColor, MarkBackColor);
                    }

                    // Create or recreate back buffer, if there is not one, or the size has changed
                    if (mBackBufferGraphics == null || mBackBuffer == null)
                    {
                        // Created from e.Graphics so the bitmap matches the screen's resolution,
                        // and a new buffer always starts stale.
                        mBackBuffer = new Bitmap(ClientSize.Width, ClientSize.Height, e.Graphics);
                        mBackBufferGraphics = Graphics.FromImage(mBackBuffer);
                        mBackBufferCurrent = false;
                    }

                    // Redraw back buffer if it is stale
                    if (!mBackBufferCurrent)
                    {
                        Color bodyBgColor = mPainter.BodyBgColor;
                        // Fall back to BackColor when there is no body tag.
                        if (bodyBgColor == Color.Empty)
                        {
                            bodyBgColor = BackColor;
                        }

                        mBackBufferGraphics.Clear(bodyBgColor);

                        // Remove the border from the size calc
                        Rectangle contentRect = 
                            new Rectangle( 
                            ClientRectangle.X + mInternalMargin,
                            ClientRectangle.Y + mInternalMargin,
                            ClientRectangle.Width - (2 * mInternalMargin),
                            ClientRectangle.Height - (2 * mInternalMargin));

                        // A negative offset moves content up: at scroll position 40 the painter
                        // draws everything 40 pixels higher than when unscrolled.
                        Point scrollOffset = new Point(0, -VerticalScrollPosition);

                        mPainter.Paint(mBackBufferGraphics, contentRect, scrollOffset);
                        Rectangle borderRect = new Rectangle(ClientRectangle.X, 
                            ClientRectangle.Y, ClientRectangle.Width, ClientRectangle.Height);
                        // The border and scrollbars are drawn after the content, so they stay on
                        // top of any text that reaches the edges.
                        ControlPaint.DrawBorder(mBackBufferGraphics, borderRect,
                            Color.Gray,ButtonBorderStyle.Solid);

                        PaintScrollbars(mBackBufferGraphics, cache);
                        mBackBufferCurrent = true;
                    }

                    // Canvas from the back buffer
                    e.Graphics.DrawImageUnscaled(mBackBuffer, 0, 0);
                }
            }
            catch (Exception ex)
            {
                // An exception during the redraw leaves mBackBufferCurrent false, so the next
                // paint tries the redraw again.
                Tracing.ErrorTrace("MarkupLabel.OnPaint(), Error: {0}", ex);
            }
        }
        #endregion
        #region Event Handlers
        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);

            if (mPainter != null)
            {
                Anchor anchor = mPainter.AnchorAt(new Point(e.X, e.Y));

                // Over an anchor the method returns without a refresh, so hovering a link only
                // changes the cursor; anywhere else every move triggers a full back buffer redraw.
                if (anchor != null && !anchor.IsEmpty)
                {
                    Cursor.Current = Cursors.Hand;
                    return;
                }
            }

            Cursor.Current = Cursors.Default;
            DoRefresh(false);
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            DoRefresh(false);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            // Focus is taken on every press, whether or not it hits an anchor.
            Focus();

            if (mPainter != null)
            {
                mMouseDownAnchor = mPainter.AnchorAt(new Point(e.X, e.Y));

                if (mMouseDownAnchor != null && !mMouseDownAnchor.IsEmpty)
                {
                    Cursor.Current = Cursors.Hand;
                }
            }

            DoRefresh(false);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);

            if (mPainter != null)
            {
                Anchor upAnchor = mPainter.AnchorAt(new Point(e.X, e.Y));
                if (mMouseDownAnchor != null && !mMouseDownAnchor.IsEmpty)
                {
                    // A click needs a non-empty anchor at the press and a release anchor with the
                    // same bounding rectangle, so pressing on one link and releasing on another
                    // raises nothing.
                    if (upAnchor != null && upAnchor.BoundingRect.Equals(mMouseDownAnchor.BoundingRect))
                    {
                        // Notify the AnchorClick event handler (if any)
                        if (AnchorClick != null)
                        {
                            Tracing.InfoTrace("MarkupControl.OnMouseDown(), Anchor clicked: [{0}]", mMouseDownAnchor);

                            try
                            {
                                // Handler exceptions are traced and swallowed, so the refresh
                                // below still runs.
                                AnchorClick(this, new AnchorClickEventArgs(mMouseDownAnchor));
                            }
                            catch (Exception ex)
                            {
                                Tracing.ErrorTrace("MarkupLabel.OnMouseDown(), AnchorClick event handler raised an unhandled exception: {0}", ex);
                            }
                        }
                    }
                }
            }

            DoRefresh(false);
        }

        protected override void OnResize(EventArgs e)
        {
            // Prior to anything else; we recreate the back buffer if the new size
            // does not match the size of the old back buffer.
            if (mBackBuffer != null)
            {
                // This runs before base.OnResize, so no repaint during the resize draws into a
                // buffer of the old size.
                if (mBackBuffer.Width != ClientSize.Width || mBackBuffer.Height != ClientSize.Height)
                {
                    // Release the back buffer
                    mBackBufferGraphics.Dispose();
                    mBackBufferGraphics = null;
                    mBackBuffer.Dispose();
                    mBackBuffer = null;
                }
            }

            // Mark stale
            mBackBufferCurrent = false;
            mRenderSize = Size.Empty;

            // Refresh to and draw
            DoRefresh(false);
            base.OnResize(e);
        }
        #endregion
        #region Utility Methods
        /// <summary>
        /// Throws ApplicationException when called from a thread other than the control's own. With
        /// preserverbuffer true, the screen is repainted from the existing buffer without redrawing
        /// it; otherwise the buffer is marked stale first, and Refresh repaints at once.
        /// </summary>
        internal void DoRefresh(bool preserverbuffer)
        {
            if (InvokeRequired)
            {
                throw new ApplicationException("*** CONTROL REFRESH NOT ON GUI THREAD. ****");
            }

            if (!preserverbuffer)
            {
                mBackBufferCurrent = false;
            }

            Refresh();
        }

        /// <summary>
        /// Read at each paint and measurement; the setter triggers no repaint, so a new value shows
        /// only after the next refresh.
        /// </summary>
        public int InternalMargin
        {
            get { return mInternalMargin; }
            set { mInternalMargin = value; }
        }
        #endregion

        #region ScrollControl specifics
        protected override Rectangle ScrollableRectangle
        {
            get { return ClientRectangle; }
        }

        protected override int ContentWidth
        {
            get { return 0; } // No horizontal scrollbar
        }

        protected override int ContentHeight
        {
            get
            {
                // This measures the area inside the margin, the same area painting uses.
                Size optimalSize = GetOptimalLabelSize(new Size(
                    ClientRectangle.Width - (2 * mInternalMargin),
                    ClientRectangle.Height - (2 * mInternalMargin)));
                // Example: a 200x100 client area with margin 6 is measured inside 188x88; if the
                // painter needs 300 pixels of height, the content height is 312 against a client
                // height of 100.
                return optimalSize.Height + (2 * mInternalMargin);
            }
        }

        /// <summary>
        /// Gets the optimal "client size" - that is the exactest size required to
        /// display the label without cropping (excluding the border)
        /// </summary>
        public Size GetOptimalLabelSize(Size baseSize)
        {
            Rectangle r = new Rectangle(0, 0, baseSize.Width, baseSize.Height);
            Size s = r.Size;

            // Without a painter (before the first paint or right after a text or colour change),
            // baseSize is returned unmeasured.
            if (mPainter != null)
            {
                using (Graphics g = CreateGraphics())
                {
                    // Measures on a 1x1 bitmap made compatible with the screen, so the result uses
                    // display resolution without drawing on the control; the minimum no-wrap width
                    // that comes back is not used.
                    using (Bitmap bmp = new Bitmap(1, 1, g))
                    using (Graphics gr = Graphics.FromImage(bmp))
                    {
                        int minNoWrapWidth;
                        s = mPainter.Meaure(gr, r, out minNoWrapWidth);
                    }
                }
            }

            return s;
        }

        protected override int GetHScrollLineDelta(ScrollDirection direction)
        {
            return 0;
        }

        protected override int GetHScrollPageDelta(ScrollDirection direction)
        {
            return 0;
        }

        protected override int GetVScrollLineDelta(ScrollDirection direction, int lines)
        {
            // Return the line spacing as delta
            using (GraphicsCache c = new GraphicsCache())
            {
                Graphics g = CreateGraphics();
                c.Add(g);
                // One scroll line is the height of a single digit in the control's Font, measured
                // with GDI+.
                SizeF s = g.MeasureString("8", Font);
                return (int)s.Height;
            }
        }

        protected override int GetVScrollPageDelta(ScrollDirection direction)
        {
            // A page step is the height of the visible content area.
            return ClientRectangle.Height - (2 * mInternalMargin);
        }

        protected override void OnScrollPositionUpdated()
        {
            // Scrolling changes the offset used in OnPaint, so the buffer must be redrawn, not
            // reused.
            DoRefresh(false);
        }

        protected override void OnScrollAnimationUpdate()
        {
        }
        #endregion
    }
}
