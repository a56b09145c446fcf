/*
 * A small WinForms control that paints a grid of colour chips, 16 choices in rows of five. It
 * raises ColorMapHover on each mouse move over a chip, and ColorMapClick on a click, which also
 * stores the choice in SelectedColor. ChipRect is the only source of chip geometry, and both
 * painting and hit-testing use it, so they always agree. The first choice, Transparent, is drawn
 * by DrawChip as the colours of Profile.ColorScheme1 side by side. The chip equal to OriginalColor
 * gets a black border; every other chip gets a gray one.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.UserEdit.Editors;

namespace DALLEDEX.T4Chart.MarketProfile
{
    /// <summary>
    /// The colour choices of the TPO letters: the profile's period colours (Transparent, drawn
    /// as the period colours side by side) or one plain colour.
    /// </summary>
    internal class MarketProfileColorMap : Control, IColorMap
    {
        private const int ChipSize = 16;

        private static readonly Color[] Choices =
        {
            Color.Transparent, Color.Black, Color.DimGray, Color.Gray, Color.White,
            Color.Red, Color.DarkRed, Color.Orange, Color.Gold, Color.Yellow,
            Color.Green, Color.DarkGreen, Color.Teal, Color.Blue, Color.Navy, Color.Purple
        };

        private const int Columns = 5;

        public MarketProfileColorMap()
        {
            // Double buffering, with all painting done in WM_PAINT, keeps the grid from flickering
            // while OnPaint clears and redraws every chip.
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.UserPaint, true);
            Size = MapSize;
        }

        public Control Control { get { return this; } }

        public Color OriginalColor { get; set; }

        public Color SelectedColor { get; private set; }

        public Size MapSize
        {
            // Rows are rounded up, and each chip takes 16 px plus a 2 px gap: 16 choices in 5
            // columns give 4 rows, so the map is 5 × 18 + 2 = 92 px wide and 4 × 18 + 2 = 74 px
            // high.
            get { return new Size(Columns * (ChipSize + 2) + 2, ((Choices.Length + Columns - 1) / Columns) * (ChipSize + 2) + 2); }
        }

        public event ColorMapEventHandler ColorMapClick;
        public event ColorMapEventHandler ColorMapHover;

        /// <summary>
        /// A chip of a colour; Transparent shows the period colours.
        /// </summary>
        public static void DrawChip(Graphics g, Rectangle r, Color color, Color[] scheme)
        {
            if (color == Color.Transparent && scheme != null && scheme.Length > 0)
            {
                // Each strip is one pixel wider than its share, so float rounding leaves no gap
                // between strips; with 4 colours in a 16 px chip, each strip starts 4 px after the
                // last and is 5 px wide.
                float w = r.Width / (float)scheme.Length;
                for (int i = 0; i < scheme.Length; i++)
                    using (var b = new SolidBrush(scheme[i]))
                        g.FillRectangle(b, r.X + i * w, r.Y, w + 1, r.Height);
            }
            else
            {
                using (var b = new SolidBrush(color))
                    g.FillRectangle(b, r);
            }
        }

        private Rectangle ChipRect(int i)
        {
            // Chips fill row by row: index 7 lands in column 2, row 1, at x = 2 + 2 × 18 = 38 and
            // y = 2 + 18 = 20.
            return new Rectangle(2 + (i % Columns) * (ChipSize + 2), 2 + (i / Columns) * (ChipSize + 2), ChipSize, ChipSize);
        }

        private int ChipAt(Point pt)
        {
            for (int i = 0; i < Choices.Length; i++)
                if (ChipRect(i).Contains(pt))
                    return i;
            // Points in the 2 px gaps, or below the last row, give -1, and the mouse handlers then
            // raise nothing.
            return -1;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            e.Graphics.Clear(BackColor);
            for (int i = 0; i < Choices.Length; i++)
            {
                var r = ChipRect(i);
                DrawChip(e.Graphics, r, Choices[i], Profile.ColorScheme1);
                // The black border marks the colour in use before the map opened; it does not
                // follow SelectedColor.
                e.Graphics.DrawRectangle(Choices[i] == OriginalColor ? Pens.Black : Pens.Gray, r);
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            int i = ChipAt(e.Location);
            if (i >= 0)
                ColorMapHover?.Invoke(this, new ColorMapEventArgs(Choices[i]));
        }

        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            int i = ChipAt(e.Location);
            if (i < 0) return;
            SelectedColor = Choices[i];
            ColorMapClick?.Invoke(this, new ColorMapEventArgs(Choices[i]));
        }
    }
}
