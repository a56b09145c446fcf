/*
 * Drop-down editor for picking a named Color in a grid. The list is filled by reflection with the
 * names of the public static Color properties. Each row is owner-drawn as a 24-pixel colour swatch
 * followed by the name. The IGridEditor members convert between a Color and the selected name
 * through KnownColor. The static DrawItem paints the same layout outside the drop-down, taking a
 * Graphics, rectangle and value from the caller.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using System.Reflection;
using System.Collections;

using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.UserEdit.Editors;
using System.Drawing.Text;

namespace DALLEDEX.T4Chart.Configuration.GridEditors
{
    /// <summary>
    /// Basic no-frills color picker combo-box.
    /// </summary>
    internal class ColorCombo : ComboBoxEditor, IGridEditor
    {
        public ColorCombo()
        {
            // DropDownList stops free typing, so only the listed names can be selected.
            base.DropDownStyle = ComboBoxStyle.DropDownList;

            Array knowncolors = Enum.GetNames(typeof(KnownColor));

            base.Items.AddRange(GetColors());
            // OwnerDrawFixed makes OnDrawItem paint every row, all at the same height.
            base.DrawMode = DrawMode.OwnerDrawFixed;
        }

        protected override void OnDrawItem(DrawItemEventArgs e)
        {
            // Index is -1 when there is no item to draw, such as a closed combo with nothing
            // selected, so out-of-range indexes draw nothing.
            if(e.Index > -1 && e.Index < base.Items.Count)
            {
                bool Selected = ((e.State & DrawItemState.Selected) == DrawItemState.Selected);
                bool LTR = this.RightToLeft == RightToLeft.Yes;

                string txt = base.Items[e.Index].ToString();

                e.Graphics.FillRectangle(Selected ? SystemBrushes.Highlight : SystemBrushes.Window, e.Bounds);

                // Swatch rectangle is inset 2 pixels at the top and 3 at the bottom, and is 24
                // wide. With RightToLeft set to Yes it starts 28 pixels from the right edge,
                // otherwise 2 from the left. For a 100x16 item at (0,0) that gives (72,2,24,11) or
                // (2,2,24,11).
                Rectangle colorrect = new Rectangle(e.Bounds.Location, e.Bounds.Size);
                colorrect.Y += 2; colorrect.Height -= 5;
                if (LTR) colorrect.X += colorrect.Width - 28;
                else colorrect.X += 2;
                colorrect.Width = 24;

                KnownColor kc = KnownColor.ControlLight;
                // The item text is a Color property name, parsed case-insensitively back into a
                // KnownColor to get the swatch colour.
                kc = (KnownColor)Enum.Parse(kc.GetType(), txt, true);

                Brush b = new SolidBrush(Color.FromKnownColor(kc));
                e.Graphics.FillRectangle(b, colorrect);
                b.Dispose();
                e.Graphics.DrawRectangle(SystemPens.ControlDarkDark, colorrect);

                // Text area gives up the 28 pixels used by the swatch. It is shifted right when
                // the swatch is on the left, and only narrowed when the swatch is on the right,
                // where right-to-left drawing is also requested.
                RectangleF r = new RectangleF(e.Bounds.Left, e.Bounds.Top, e.Bounds.Width, e.Bounds.Height);
                StringFormat format = new StringFormat((StringFormatFlags.NoWrap | (LTR ? StringFormatFlags.DirectionRightToLeft : 0)));
                format.LineAlignment = StringAlignment.Center;
                format.Alignment = StringAlignment.Near;
                if (!LTR) r.X += 28;
                r.Width -= 28;
                e.Graphics.DrawString(txt, Font, Selected ? SystemBrushes.HighlightText : SystemBrushes.WindowText, r, format);
            }
        }

        private string[] GetColors()
        {
            Type colType = typeof(System.Drawing.Color);

            // We take only static property to avoid properties like Name, IsSystemColor ...
            PropertyInfo[] propInfos = colType.GetProperties(BindingFlags.Static | BindingFlags.Public);
            ArrayList colors = new ArrayList();

            // Return only Color property
            foreach (PropertyInfo propInfo in propInfos)
            {
                if (propInfo.PropertyType == typeof(System.Drawing.Color))
                    colors.Add(propInfo.Name);
            }

            return (string[])colors.ToArray(typeof(string));
        }

        public static void DrawItem(Graphics g, Rectangle rect, Font font, object val)
        {
            // Values that are not a Color are drawn as White.
            System.Drawing.Color c = System.Drawing.Color.White;
            if (val.GetType() == typeof(System.Drawing.Color))
            {
                c = (System.Drawing.Color)val;
            }

            // Selection and right-to-left are fixed off, so this always draws the unselected
            // layout with the swatch at the left.
            bool Selected = false;
            bool LTR = false;

            // The text is the value's KnownColor name, parsed back to pick the swatch colour, so
            // the swatch shows the known colour named by the text.
            KnownColor kc = c.ToKnownColor();
            string txt = kc.ToString();

            Rectangle colorrect = new Rectangle(rect.Location, rect.Size);
            colorrect.Y += 2; colorrect.Height -= 5;
            if (LTR) colorrect.X += colorrect.Width - 28;
            else colorrect.X += 2;
            colorrect.Width = 24;

            KnownColor tmpkc = KnownColor.ControlLight;
            tmpkc = (KnownColor)Enum.Parse(tmpkc.GetType(), txt, true);

            Brush b = new SolidBrush(Color.FromKnownColor(tmpkc));
            g.FillRectangle(b, colorrect);
            b.Dispose();
            g.DrawRectangle(SystemPens.ControlDarkDark, colorrect);

            RectangleF r = new RectangleF(rect.Left, rect.Top, rect.Width, rect.Height);
            StringFormat format = new StringFormat((StringFormatFlags.NoWrap | (LTR ? StringFormatFlags.DirectionRightToLeft : 0)));
            format.LineAlignment = StringAlignment.Center;
            format.Alignment = StringAlignment.Near;
            if (!LTR) r.X += 28;
            r.Width -= 28;
            g.DrawString(txt, font, Selected ? SystemBrushes.HighlightText : SystemBrushes.WindowText, r, format);
        }

        #region IGridEditor Members

        Control IGridEditor.Control
        {
            get { return this; }
        }

        void IGridEditor.SetEditorValue(object val)
        {
            if (val is Color)
            {
                Color c = (Color)val;
                KnownColor kc = c.ToKnownColor();
                // When the name is not in the list, IndexOf gives -1, which clears the selection.
                base.SelectedIndex = base.Items.IndexOf(kc.ToString());
            }
        }

        object IGridEditor.GetEditorValue()
        {
            if (base.SelectedItem != null)
            {
                string cname = base.SelectedItem.ToString();
                KnownColor kc = KnownColor.Black;
                // A name that fails to parse is swallowed and the result stays Black, the same
                // value returned when nothing is selected.
                try { kc = (KnownColor)Enum.Parse(kc.GetType(), cname, true); }
                catch { }
                Color c = Color.FromKnownColor(kc);
                return c;
            }
            return Color.Black;
        }

        #endregion
    }
}
