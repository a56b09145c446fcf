/*
 * Paints Windows Forms tool strips, menus and context menus with flat colours in place of the
 * stock renderer's look. The ToolStrip calls each override for the part it is drawing. Most item
 * overrides let the base renderer draw first, then paint over the item with a fill chosen from its
 * state (selected, pressed, checked, or its own back colour) and a one-pixel border. All overrides
 * share the colour fields, and BackColor exposes the main background colour for change. The two
 * constructor flags decide whether the strip's outer border is drawn and whether labels get a
 * border, while item text is drawn with its own alignment and greyed when disabled.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace DALLEDEX.T4Spreader.Configuration.Editors
{
    /// <summary>
    /// A Custom Renderer Class
    /// </summary>
    public class StandardRenderer : ToolStripRenderer 
    {
        /// <summary>
        /// Fills the strip background, and buttons whose back colour is still the default Control
        /// colour; protected, so subclasses can change it as well as BackColor.
        /// </summary>
        protected Color moBackColor = SystemColors.Control;
        private Color moDropDownBackColor = SystemColors.Control;
        /// <summary>
        /// Fill of a pressed item; darker than the hover colour below.
        /// </summary>
        private Color moDownBackColor = Color.FromArgb(133, 146, 181);
        /// <summary>
        /// Fill of an item under the mouse or selected by keyboard.
        /// </summary>
        private Color moOverBackColor = Color.FromArgb(182, 189, 210);
        /// <summary>
        /// Fill of a checked button and of the box behind a menu check mark.
        /// </summary>
        private Color moCheckedColor = Color.FromArgb(221, 221, 248);
        /// <summary>
        /// Border of selected or checked items.
        /// </summary>
        private Color moCheckedBorderColor = Color.DarkBlue;
        /// <summary>
        /// Default border for unselected items, labels, the check box and the context menu outline.
        /// </summary>
        private Color moBorderColor = Color.FromArgb(128,128,128);
        /// <summary>
        /// When true, OnRenderToolStripBorder draws the outer outline; the default constructor
        /// leaves it false.
        /// </summary>
        bool mblnForContextMenu = false;
        /// <summary>
        /// When true, labels keep only the base renderer's drawing and get no border.
        /// </summary>
        bool mblnHideLabelBorders = false;

        /// <summary>
        /// Default Constructor
        /// </summary>
        public StandardRenderer()
        {
            //Default background color and background for menus and toolstrips.
        }

        /// <summary>
        /// Constructor accepting parameter for toolbars and menus
        /// </summary>
        /// <param name="pblnForContextMenu"></param>
        /// <param name="pblnHideLabelBorders"></param>
        public StandardRenderer(bool pblnForContextMenu, bool pblnHideLabelBorders = false)
        {
            mblnForContextMenu = pblnForContextMenu;
            mblnHideLabelBorders = pblnHideLabelBorders;
        }

        #region ToolStripRenderer Members
        protected override void OnRenderToolStripBackground(ToolStripRenderEventArgs e)
        {
            // The base draws first, then the fill covers all of AffectedBounds, so none of the
            // base background stays visible.
            base.OnRenderToolStripBackground(e);

            using (SolidBrush b = new SolidBrush(moBackColor))
            {
                e.Graphics.FillRectangle(b, e.AffectedBounds);
            }
        }

        protected override void OnRenderSeparator(ToolStripSeparatorRenderEventArgs e)
        {
            base.OnRenderSeparator(e);
            // The separator is a solid block the size of its content rectangle, so its thickness
            // follows the item's layout rather than a drawn line.
            e.Graphics.FillRectangle(Brushes.DarkGray, e.Item.ContentRectangle);
        }

        protected override void OnRenderSplitButtonBackground(ToolStripItemRenderEventArgs e)
        {
            base.OnRenderSplitButtonBackground(e);

            // Items of other types get only the base drawing.
            if (e.Item is ToolStripSplitButton)
            {
                ToolStripSplitButton b = (ToolStripSplitButton)e.Item;
                Rectangle r = new Rectangle();
                // DrawRectangle with a one-pixel pen reaches one pixel past Width and Height, so
                // the size is reduced by one to keep the right and bottom edges inside the item;
                // the origin is 0,0 because the code draws in item-local coordinates.
                Rectangle border = new Rectangle(0, 0, b.Bounds.Width - 1, b.Bounds.Height - 1);
                SolidBrush s = new SolidBrush(moBackColor);
                Pen borderColor = new Pen(moBorderColor);

                if (b.Selected)
                {
                    borderColor = new Pen(moCheckedBorderColor);

                    // The hover colour fills the whole inside, then the pressed colour covers all
                    // but the right 11 pixels, so the arrow part stays in hover colour. For a
                    // 40-pixel item the inner width is 38, the pressed fill spans x 1 to 27, and
                    // the divider sits at x 28.
                    if (b.ButtonPressed)
                    {
                        r = new Rectangle(1, 1, e.Item.Width - 2, e.Item.Height - 2);
                        s = new SolidBrush(moOverBackColor);
                        e.Graphics.FillRectangle(s, r);

                        r.Width = r.Width - 11;
                        s = new SolidBrush(moDownBackColor);
                        e.Graphics.FillRectangle(s, r);
                    }
                    else
                    {
                        r = new Rectangle(1, 1, e.Item.Width - 2, e.Item.Height - 2);
                        s = new SolidBrush(moOverBackColor);
                        e.Graphics.FillRectangle(s, r);
                    }
                }
                else
                {
                    r = new Rectangle(1, 1, e.Item.Width - 2, e.Item.Height - 2);

                    // Color.Equals compares the known-colour identity as well as the ARGB value,
                    // so a back colour set to the same value by number does not count as the
                    // default and is painted as is.
                    if (b.BackColor.Equals(
                        Color.FromKnownColor(KnownColor.Control)))
                    {
                        s = new SolidBrush(moBackColor);
                    }
                    else
                    {
                        s = new SolidBrush(b.BackColor);
                    }
                    e.Graphics.FillRectangle(s, r);
                }

                Point[] points = new Point[3];
                // Builds a small downward triangle for the drop-down arrow. For a 22-pixel-high
                // item the midpoint is (22-3)/2 = 9, giving a 5-pixel top edge at y 9 from Width-8
                // to Width-3 and the tip at (Width-6, 12).
                int midpoint = (e.Item.Bounds.Height - 3) / 2;

                points[1] = new Point(e.Item.Bounds.Width - 3, midpoint);
                points[2] = new Point(e.Item.Bounds.Width - 8, midpoint);
                points[0] = new Point(e.Item.Bounds.Width - 6, midpoint + 3);

                // Vertical divider at Width-12, the full item height, separating the button part
                // from the arrow part.
                Point p1 = new Point(e.Item.Bounds.Width - 12, 0);
                Point p2 = new Point(e.Item.Bounds.Width - 12, e.Item.Bounds.Height);

                // Border, divider and arrow are drawn after the fill so they sit on top of it.
                e.Graphics.DrawRectangle(borderColor, border);
                e.Graphics.DrawLine(borderColor, p1, p2);
                e.Graphics.FillPolygon(Brushes.Black, points);
                
                borderColor.Dispose();
                s.Dispose();
            }
        }

        protected override void OnRenderButtonBackground(ToolStripItemRenderEventArgs e)
        {
            base.OnRenderButtonBackground(e);

            if (e.Item is ToolStripButton)
            {
                ToolStripButton b = (ToolStripButton)e.Item;
                Rectangle r = new Rectangle(1, 1, e.Item.Width - 2, e.Item.Height - 2);
                Rectangle border = new Rectangle(0, 0, b.Bounds.Width - 1, b.Bounds.Height - 1);
                SolidBrush s = new SolidBrush(moBackColor);
                Pen borderColor = new Pen(moBorderColor);

                // Selection wins over the checked state: a checked button under the mouse shows
                // the hover or pressed colour, and the checked colour appears only when it is not
                // selected.
                if (b.Selected)
                {
                    borderColor = new Pen(moCheckedBorderColor);

                    if (b.Pressed)
                    {
                        s = new SolidBrush(moDownBackColor);
                    }
                    else
                    {
                        s = new SolidBrush(moOverBackColor);
                    }
                }
                else
                {
                    if (b.Checked)
                    {
                        borderColor = new Pen(moCheckedBorderColor);
                        s = new SolidBrush(moCheckedColor);
                    }
                    else
                    {
                        // Same default-colour test as for split buttons; only an exact
                        // KnownColor.Control match uses the renderer's own back colour.
                        if (b.BackColor.Equals(
                            Color.FromKnownColor(KnownColor.Control)))
                        {
                            s = new SolidBrush(moBackColor);
                        }
                        else
                        {
                            s = new SolidBrush(b.BackColor);
                        }
                    }
                }

                e.Graphics.FillRectangle(s, r);
                e.Graphics.DrawRectangle(borderColor, border);

                borderColor.Dispose();
                s.Dispose();
            }
        }

        protected override void OnRenderMenuItemBackground(ToolStripItemRenderEventArgs e)
        {
            base.OnRenderMenuItemBackground(e);

            if (e.Item is ToolStripMenuItem)
            {
                ToolStripMenuItem b = (ToolStripMenuItem)e.Item;
                Rectangle r = new Rectangle(1, 1, e.Item.Width - 2, e.Item.Height - 2);
                Rectangle border = new Rectangle(0, 0, b.Bounds.Width - 1, b.Bounds.Height - 1);
                SolidBrush s = new SolidBrush(moDropDownBackColor);
                Pen borderColor = new Pen(moBorderColor);

                // Selected menu items get the hover or pressed colour with the selected border.
                if (b.Selected)
                {
                    borderColor = new Pen(moCheckedBorderColor);

                    if (b.Pressed)
                    {
                        s = new SolidBrush(moDownBackColor);
                    }
                    else
                    {
                        s = new SolidBrush(moOverBackColor);
                    }
                }
                else
                {
                    // Unselected menu items use their own BackColor for both fill and border, so
                    // the border blends in; unlike buttons, there is no test for the default
                    // Control colour here.
                    borderColor = new Pen(b.BackColor); 
                    s = new SolidBrush(b.BackColor);
                }

                e.Graphics.FillRectangle(s, r);
                e.Graphics.DrawRectangle(borderColor, border);

                borderColor.Dispose();
                s.Dispose();
            }
        }

        protected override void OnRenderLabelBackground(ToolStripItemRenderEventArgs e)
        {
            base.OnRenderLabelBackground(e);

            // Returns after the base drawing, so with the flag set labels look as the base
            // renderer draws them.
            if (mblnHideLabelBorders) return;

            if (e.Item is ToolStripLabel)
            {
                ToolStripLabel b = (ToolStripLabel)e.Item;
                // Width and height minus one keep the one-pixel border inside the label's bounds.
                Rectangle border = new Rectangle(0, 0, b.Bounds.Width - 1, b.Bounds.Height - 1);

                using (Pen borderColor = new Pen(moBorderColor))
                {
                    e.Graphics.DrawRectangle(borderColor, border);
                }
            }
        }

        /// <summary>
        /// Follows OnRenderSplitButtonBackground step for step, with the same 11-pixel pressed
        /// fill, Width-12 divider and triangle arithmetic.
        /// </summary>
        protected override void OnRenderDropDownButtonBackground(ToolStripItemRenderEventArgs e)
        {
            base.OnRenderDropDownButtonBackground(e);

            if (e.Item is ToolStripDropDownButton)
            {
                ToolStripDropDownButton b = (ToolStripDropDownButton)e.Item;
                Rectangle r = new Rectangle();
                Rectangle border = new Rectangle(0, 0, b.Bounds.Width - 1, b.Bounds.Height - 1);
                SolidBrush s = new SolidBrush(moBackColor);
                Pen borderColor = new Pen(moBorderColor);

                if (b.Selected)
                {
                    borderColor = new Pen(moCheckedBorderColor);

                    if (b.Pressed)
                    {
                        r = new Rectangle(1, 1, e.Item.Width - 2, e.Item.Height - 2);
                        s = new SolidBrush(moOverBackColor);
                        e.Graphics.FillRectangle(s, r);

                        r.Width = r.Width - 11;
                        s = new SolidBrush(moDownBackColor);
                        e.Graphics.FillRectangle(s, r);
                    }
                    else
                    {
                        r = new Rectangle(1, 1, e.Item.Width - 2, e.Item.Height - 2);
                        s = new SolidBrush(moOverBackColor);
                        e.Graphics.FillRectangle(s, r);
                    }
                }
                else
                {
                    r = new Rectangle(1, 1, e.Item.Width - 2, e.Item.Height - 2);

                    if (b.BackColor.Equals(
                        Color.FromKnownColor(KnownColor.Control)))
                    {
                        s = new SolidBrush(moBackColor);
                    }
                    else
                    {
                        s = new SolidBrush(b.BackColor);
                    }
                    e.Graphics.FillRectangle(s, r);
                }

                Point[] points = new Point[3];
                int midpoint = (e.Item.Bounds.Height - 3) / 2;

                points[1] = new Point(e.Item.Bounds.Width - 3, midpoint);
                points[2] = new Point(e.Item.Bounds.Width - 8, midpoint);
                points[0] = new Point(e.Item.Bounds.Width - 6, midpoint + 3);

                Point p1 = new Point(e.Item.Bounds.Width - 12, 0);
                Point p2 = new Point(e.Item.Bounds.Width - 12, e.Item.Bounds.Height);

                e.Graphics.DrawRectangle(borderColor, border);
                e.Graphics.DrawLine(borderColor, p1, p2);
                e.Graphics.FillPolygon(Brushes.Black, points);

                borderColor.Dispose();
                s.Dispose();
            }
        }
        /// <summary>
        /// The base is not called, so the stock check glyph is never drawn; a filled box inset by
        /// one pixel, a border and an unscaled resource image replace it.
        /// </summary>
        protected override void OnRenderItemCheck(ToolStripItemImageRenderEventArgs e)
        {
            Rectangle r = new Rectangle(e.ImageRectangle.X + 1, e.ImageRectangle.Y + 1, 
                e.ImageRectangle.Width - 2, e.ImageRectangle.Height - 2);
            // The border rectangle is one pixel smaller than ImageRectangle so its right and
            // bottom edges stay inside it.
            Rectangle border = new Rectangle(e.ImageRectangle.X, e.ImageRectangle.Y, 
                e.ImageRectangle.Width - 1, e.ImageRectangle.Height - 1);

            using (SolidBrush s = new SolidBrush(moCheckedColor))
            {
                using (Pen p = new Pen(moBorderColor))
                {
                    using (Pen p2 = new Pen(Color.Black, 1))
                    {
                        e.Graphics.FillRectangle(s, r);
                        e.Graphics.DrawRectangle(p, border);

                        Image image = Properties.Resources.CheckedMenu;

                        // Centres the check image in the image rectangle. The integer division
                        // rounds an odd difference toward zero: for a
                        // 20-pixel box and a 16-pixel image, the offset is 2. If the image is
                        // larger than the box, the offset is negative and the image overflows to
                        // the top left.
                        Point imagePoint = new Point(
                            e.ImageRectangle.Left + (e.ImageRectangle.Width - image.Width) / 2,
                            e.ImageRectangle.Top + (e.ImageRectangle.Height - image.Height) / 2);

                        e.Graphics.DrawImageUnscaled(image, imagePoint);
                    }
                }
            }
        }

        /// <summary>
        /// The base is not called, so without the context-menu flag no strip gets any outer border
        /// from this renderer.
        /// </summary>
        protected override void OnRenderToolStripBorder(ToolStripRenderEventArgs e)
        {
            if (mblnForContextMenu)
            {
                Rectangle border = new Rectangle(e.AffectedBounds.X, e.AffectedBounds.Y,
                    e.AffectedBounds.Width - 1, e.AffectedBounds.Height - 1);

                using (Pen borderColor = new Pen(moBorderColor))
                {
                    e.Graphics.DrawRectangle(borderColor, border);
                }
            }
        }
        /// <summary>
        /// Left empty so no image margin is painted behind menu icons and check marks.
        /// </summary>
        protected override void OnRenderImageMargin(ToolStripRenderEventArgs e)
        {

        }
        /// <summary>
        /// Left empty so this renderer draws no arrows, such as submenu arrows; split and drop-down
        /// buttons draw their own triangles in their background overrides.
        /// </summary>
        protected override void OnRenderArrow(ToolStripArrowRenderEventArgs e)
        {
        }
        #endregion

        #region Properties
        /// <summary>
        /// A new value shows only when the strip next repaints; the setter does not invalidate
        /// anything.
        /// </summary>
        public Color BackColor
        {
            get { return moBackColor; }
            set { moBackColor = value; }
        }

        #endregion

        protected override void OnRenderItemText(ToolStripItemTextRenderEventArgs e)
        {
            // Saves the graphics state so the smoothing change below does not carry over to later
            // painting on the same Graphics; the finally block restores it even if drawing or
            // logging throws.
            GraphicsState state = e.Graphics.Save();
            try
            {
                try
                {
                    e.Graphics.SmoothingMode = SmoothingMode.HighQuality;

                    StringFormat sf = new StringFormat();
                    Color themeTextColor = e.TextColor;

                    // NoWrap and NoClip keep the text on one line and let it run past
                    // TextRectangle, and with no trimming, long text is never cut short with an
                    // ellipsis.
                    sf.FormatFlags = StringFormatFlags.FitBlackBox | StringFormatFlags.NoWrap | StringFormatFlags.NoClip;
                    sf.Trimming = StringTrimming.None;

                    // Menu items are always left-aligned whatever their TextAlign; other items are
                    // left-aligned only for MiddleLeft, and any other setting, TopLeft for
                    // example, is centred both ways.
                    if (((e.Item is ToolStripMenuItem) || (e.Item.TextAlign == ContentAlignment.MiddleLeft)))
                    {
                        sf.LineAlignment = StringAlignment.Center;
                        sf.Alignment = StringAlignment.Near;
                    }
                    else
                    {
                        sf.LineAlignment = StringAlignment.Center;
                        sf.Alignment = StringAlignment.Center;
                    }

                    // Disabled items use a fixed grey in place of the colour the event supplies.
                    if (!e.Item.Enabled)
                    {
                        themeTextColor = Color.Gray;
                    }

                    using (SolidBrush s = new SolidBrush(themeTextColor))
                    {
                        e.Graphics.DrawString(e.Text, e.TextFont, s, e.TextRectangle, sf);
                    }
                }
                catch (Exception exc)
                {
                    // The exception is logged and swallowed so a failure while drawing one item's
                    // text does not escape the paint call; that item's text may simply be missing.
                    Tracing.ErrorTrace("ToolStripRenderer.OnRenderItemText(), Error: {0}", exc);
                }
            }
            finally
            {
                e.Graphics.Restore(state);
            }
        }

    }
}
