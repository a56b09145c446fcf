/*
 * A check box editor for grid cells that draws its box from six 12 by 12 images shared by all
 * instances, one per check state for enabled and disabled. A left mouse press toggles the state,
 * raises EditorValueChanged and repaints. SetEditorValue decides from the type it is given whether
 * the value is a bool or a CheckState, and GetEditorValue returns the same kind. The static
 * DrawItem paints the box without an instance. It rebuilds the shared images first when they are
 * missing or the theme back colour has changed. CommitEditor and CancelEditor accept handlers but
 * store none, so they are never raised.
 */
using static DALLEDEX.T4Grid.T4Grid;
using System;
using System.Drawing;
using System.Windows.Forms;
using Point = System.Drawing.Point;

namespace DALLEDEX.T4Grid.UserEdit.Editors;

// **********************************************
// Class CheckBoxEditor
// **********************************************

public class CheckBoxEditor : Control, IGridEditor, IGridEditorEvents
{
    private static System.Drawing.Image CheckedBitmap = null;
    private static System.Drawing.Image UnCheckedBitmap = null;
    private static System.Drawing.Image DisabledCheckedBitmap = null;
    private static System.Drawing.Image DisabledUnCheckedBitmap = null;
    private static System.Drawing.Image PartialCheckedBitmap = null;
    private static System.Drawing.Image DisabledPartialCheckedBitmap = null;
    /// <summary>
    /// The theme back colour the images were built with; DrawItem rebuilds them when it differs.
    /// </summary>
    private static System.Drawing.Color CheckBoxBackColor = System.Drawing.Color.Empty;

    private bool mIsDisabled;
    private Rectangle mCheckRect = Rectangle.Empty;

    public CheckBoxEditor()
    {
    }

    public CheckState CheckState { get; set; }

    /// <summary>
    /// Indeterminate reads as false. Setting maps true to Checked and false to Unchecked, so
    /// Indeterminate can only be set through CheckState.
    /// </summary>
    public bool Checked { get => CheckState == CheckState.Checked; set => CheckState = value ? CheckState.Checked : CheckState.Unchecked; }

    /// <summary>
    /// Chosen by SetEditorValue from the type of the value given.
    /// </summary>
    public bool UsesCheckState { get; set; }

    /// <summary>
    /// With UsesCheckState, Unchecked and Indeterminate both go to Checked and Checked goes to
    /// Unchecked, so a click never yields Indeterminate. Otherwise Indeterminate reads as unchecked
    /// and also becomes Checked.
    /// </summary>
    private void ToggleCheck()
    {
        if (UsesCheckState)
        {
            if (CheckState == CheckState.Indeterminate || CheckState == CheckState.Unchecked)
            {
                CheckState = CheckState.Checked;
            }
            else
            {
                CheckState = CheckState.Unchecked;
            }
        }
        else
        {
            Checked = !Checked;
        }

        // Raised once for each toggle by mouse.
        if (EditorValueChanged != null)
        {
            EditorValueChanged(this, new EventArgs());
        }

        Refresh();
    }

    protected override void OnMouseDown(MouseEventArgs e)
    {
        base.OnMouseDown(e);

        if (e.Button == MouseButtons.Left)
        {
            ToggleCheck();
        }
    }

    protected override void OnPaintBackground(PaintEventArgs pevent)
    {
        // The fill uses a transparent brush, which leaves the pixels beneath unchanged.
        pevent.Graphics.FillRectangle(Brushes.Transparent, ClientRectangle.X + 1, ClientRectangle.Y + 1, ClientRectangle.Width - 2, ClientRectangle.Height - 2);
    }

    protected override void OnPaint(PaintEventArgs e)
    {
        Rectangle cliprect = e.ClipRectangle;

        Graphics g = e.Graphics;

        mIsDisabled = !Enabled;

        // The box is centred in the clip rectangle of this paint.
        DrawItem(g, cliprect, CheckState, mIsDisabled);

        mCheckRect = cliprect;
    }

    /// <summary>
    /// Replaces all six static images and records the theme back colour used.
    /// </summary>
    private static void CreateImages()
    {
        CheckedBitmap = new Bitmap(12, 12);
        UnCheckedBitmap = new Bitmap(12, 12);
        PartialCheckedBitmap = new Bitmap(12, 12);
        DisabledCheckedBitmap = new Bitmap(12, 12);
        DisabledUnCheckedBitmap = new Bitmap(12, 12);
        DisabledPartialCheckedBitmap = new Bitmap(12, 12);

        CheckBoxBackColor = EditorThemeStyles.EditorBackColor;

        Graphics checkedg = Graphics.FromImage(CheckedBitmap);
        Graphics drawg = Graphics.FromImage(DisabledCheckedBitmap);

        Graphics uncheckedg = Graphics.FromImage(UnCheckedBitmap);
        Graphics drawg2 = Graphics.FromImage(DisabledUnCheckedBitmap);

        Graphics partialg = Graphics.FromImage(PartialCheckedBitmap);
        Graphics drawg3 = Graphics.FromImage(DisabledPartialCheckedBitmap);

        // Clear graphics
        checkedg.Clear(Color.Transparent);
        // Only the three enabled images are cleared here; every image is then filled over the box
        // area.
        uncheckedg.Clear(Color.Transparent);
        partialg.Clear(Color.Transparent);

        // Draw checkbox
        Rectangle rect = new Rectangle(0, 0, 11, 11);

        // The box is 11 by 11, so DrawRectangle's Width + 1 coverage fits the 12 pixel image.
        using (Pen fgpen = new Pen(EditorThemeStyles.ButtonBorderColor))
        using (SolidBrush bgbrush = new SolidBrush(EditorThemeStyles.EditorBackColor))
        {
            checkedg.FillRectangle(bgbrush, rect);
            checkedg.DrawRectangle(fgpen, rect);

            uncheckedg.FillRectangle(bgbrush, rect);
            uncheckedg.DrawRectangle(fgpen, rect);

            partialg.FillRectangle(bgbrush, rect);
            partialg.DrawRectangle(fgpen, rect);
        }

        // Draw disabled checkbox
        using (SolidBrush bgbrush = new SolidBrush(EditorThemeStyles.EditorDisabledBackColor))
        using (Pen fgpen = new Pen(EditorThemeStyles.ButtonBorderColor))
        {
            drawg.FillRectangle(bgbrush, rect);
            drawg.DrawRectangle(fgpen, rect);

            drawg2.FillRectangle(bgbrush, rect);
            drawg2.DrawRectangle(fgpen, rect);

            drawg3.FillRectangle(bgbrush, rect);
            drawg3.DrawRectangle(fgpen, rect);
        }

        // Draw checkmark
        Point[] points = new Point[]
          {
      new Point(rect.X + 9, rect.Y + 2),
      new Point(rect.X + 9, rect.Y + 2),
      new Point(rect.X + 8, rect.Y + 3),
      new Point(rect.X + 9, rect.Y + 3),
      new Point(rect.X + 7, rect.Y + 4),
      new Point(rect.X + 9, rect.Y + 4),
      new Point(rect.X + 6, rect.Y + 5),
      new Point(rect.X + 8, rect.Y + 5),
      new Point(rect.X + 5, rect.Y + 6),
      new Point(rect.X + 7, rect.Y + 6),
      new Point(rect.X + 2, rect.Y + 7),
      new Point(rect.X + 6, rect.Y + 7),
      new Point(rect.X + 3, rect.Y + 8),
      new Point(rect.X + 5, rect.Y + 8),
      new Point(rect.X + 4, rect.Y + 9),
      new Point(rect.X + 4, rect.Y + 9),
      new Point(rect.X + 2, rect.Y + 6),
      new Point(rect.X + 3, rect.Y + 6),
      new Point(rect.X + 2, rect.Y + 5),
      new Point(rect.X + 2, rect.Y + 5)
          };

        // DrawLines joins every point to the next as one polyline, so the zig-zag order of the
        // array is what fills the check stroke. Repeated points add zero-length segments.
        using (Pen fgpen = new Pen(EditorThemeStyles.EditorTextColor))
        {
            checkedg.DrawLines(fgpen, points);
        }

        using (Pen fgpen = new Pen(EditorThemeStyles.EditorDisabledTextColor))
        {
            drawg.DrawLines(fgpen, points);
        }

        // Draw partial check mark
        Rectangle partialrect = new Rectangle(2, 2, 8, 8);

        // The partial mark is a filled 8 by 8 square, inset two pixels into the box.
        using (SolidBrush fgbrush = new SolidBrush(EditorThemeStyles.EditorTextColor))
        {
            partialg.FillRectangle(fgbrush, partialrect);
        }

        using (SolidBrush fgbrush = new SolidBrush(EditorThemeStyles.EditorDisabledTextColor))
        {
            drawg3.FillRectangle(fgbrush, partialrect);
        }

        checkedg.Dispose();
        uncheckedg.Dispose();
        drawg.Dispose();
        drawg2.Dispose();

        partialg.Dispose();
        drawg3.Dispose();
    }

    /// <summary>
    /// The images are 12 by 12, so each is drawn 6 pixels left and up of the rectangle's centre,
    /// with integer division. A rectangle at (0, 0) sized 40 by 20 puts the image at (14, 4).
    /// DrawImageUnscaled keeps the image at its own size whatever the rectangle.
    /// </summary>
    public static void DrawItem(Graphics g, Rectangle rect, CheckState checkState, bool isdisabled)
    {
        // Building is triggered on the first call and whenever the theme back colour changes.
        if (CheckedBitmap == null || CheckBoxBackColor != EditorThemeStyles.EditorBackColor)
        {
            CreateImages();
        }

        switch (checkState)
        {
            case CheckState.Checked:
                if (!isdisabled)
                {
                    g.DrawImageUnscaled(CheckedBitmap, rect.X + rect.Width / 2 - CheckedBitmap.Width / 2, rect.Y + rect.Height / 2 - CheckedBitmap.Height / 2);
                }
                else
                {
                    g.DrawImageUnscaled(DisabledCheckedBitmap, rect.X + rect.Width / 2 - DisabledCheckedBitmap.Width / 2, rect.Y + rect.Height / 2 - 6);
                }

                break;
            case CheckState.Indeterminate:
                if (!isdisabled)
                {
                    g.DrawImageUnscaled(PartialCheckedBitmap, rect.X + rect.Width / 2 - PartialCheckedBitmap.Width / 2, rect.Y + rect.Height / 2 - PartialCheckedBitmap.Height / 2);
                }
                else
                {
                    g.DrawImageUnscaled(DisabledPartialCheckedBitmap, rect.X + rect.Width / 2 - DisabledPartialCheckedBitmap.Width / 2, rect.Y + rect.Height / 2 - DisabledPartialCheckedBitmap.Height / 2);
                }

                break;
            // Unchecked, and any other value, draw the empty box.
            default:
                if (!isdisabled)
                {
                    g.DrawImageUnscaled(UnCheckedBitmap, rect.X + rect.Width / 2 - UnCheckedBitmap.Width / 2, rect.Y + rect.Height / 2 - UnCheckedBitmap.Height / 2);
                }
                else
                {
                    g.DrawImageUnscaled(DisabledUnCheckedBitmap, rect.X + rect.Width / 2 - DisabledUnCheckedBitmap.Width / 2, rect.Y + rect.Height / 2 - DisabledUnCheckedBitmap.Height / 2);
                }

                break;
        }
    }

    /// <summary>
    /// A bool switches to plain two-state mode and a CheckState to tri-state mode. Any other value,
    /// null included, sets Unchecked but leaves the mode as it was, so a tri-state editor then
    /// returns CheckState.Unchecked.
    /// </summary>
    public void SetEditorValue(object val)
    {
        if (val is Boolean)
        {
            Boolean boolval = (Boolean)val;

            UsesCheckState = false;
            Checked = boolval;
        }
        else if (val is CheckState)
        {
            CheckState checkstateval = (CheckState)val;

            UsesCheckState = true;
            CheckState = checkstateval;
        }
        else
        {
            Checked = false;
        }
    }

    /// <summary>
    /// Returns a CheckState in tri-state mode and a bool otherwise, matching the kind of the last
    /// typed value set.
    /// </summary>
    public object GetEditorValue()
    {
        if (UsesCheckState)
        {
            return CheckState;
        }
        else
        {
            return Checked;
        }
    }

    public Control Control => this;

    public event EventHandler EditorValueChanged;

    event EventHandler IGridEditorEvents.CommitEditor
    {
        add { }
        remove { }
    }

    event EventHandler IGridEditorEvents.CancelEditor
    {
        add { }
        remove { }
    }
}
