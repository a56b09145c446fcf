/*
 * A read-only control that draws a text string inside margins taken from a private Style, in the
 * editor theme colours. Each paint first lets CustomDisplayText handlers replace the string shown,
 * without changing Text. It then draws that string with the font, brush and format taken from a
 * GraphicsCache made for that paint.
 */
using static DALLEDEX.T4Grid.T4Grid;
using DALLEDEX.T4Grid.Util;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DALLEDEX.T4Grid.UserEdit.Editors;

// **********************************************
// Class CellTextDisplay
// **********************************************

public class CellTextDisplay : Control
{
    #region "public class CustomDisplayTextEventArgs : EventArgs"

    /// <summary>
    /// Carries the stored text to handlers; a handler changes what is drawn by assigning Text.
    /// </summary>
    public class CustomDisplayTextEventArgs : EventArgs
    {
        private string mText;
        public CustomDisplayTextEventArgs(string text) => mText = text;

        public string Text { get => mText; set => mText = value; }
    }

    #endregion

    private System.ComponentModel.IContainer components = null;

    private string mText = string.Empty;
    private Style mStyle = new Style("default");

    public event EventHandler<CustomDisplayTextEventArgs> CustomDisplayText;

    public CellTextDisplay()
    {
        InitializeComponent();

        mStyle.BackColor = EditorThemeStyles.EditorBackColor;
        mStyle.ForeColor = EditorThemeStyles.EditorTextColor;
    }

    /// <summary>
    /// Setting Text repaints at once through Refresh.
    /// </summary>
    public override string Text
    {
        get => mText;
        set
        {
            mText = value;
            Refresh();
        }
    }

    public TextAlignment TextAlignment
    {
        get => mStyle.TextAlignment;
        set
        {
            mStyle.TextAlignment = value;
            Refresh();
        }
    }

    /// <summary>
    /// Clears with the theme's back colour for the enabled or disabled state, so the BackColor
    /// property plays no part here.
    /// </summary>
    protected override void OnPaintBackground(PaintEventArgs pevent)
    {
        if (Enabled)
        {
            pevent.Graphics.Clear(EditorThemeStyles.EditorBackColor);
        }
        else
        {
            pevent.Graphics.Clear(EditorThemeStyles.EditorDisabledBackColor);
        }
    }

    protected override void OnPaint(PaintEventArgs pe)
    {
        var g = pe.Graphics;

        // Runs before drawing, so handlers see the current Text; only the painted string changes.
        var customtext = OnCustomDisplayText(mText);

        using (var gc = new GraphicsCache())
        {
            // The margins shrink the client area: with margins of 2 on every side, a 100 by 20
            // control draws into 96 by 16 at (2, 2).
            var textrect = new Rectangle(mStyle.MarginLeft + ClientRectangle.X, mStyle.MarginTop + ClientRectangle.Y,
                                         ClientRectangle.Width - (mStyle.MarginLeft + mStyle.MarginRight),
                                         ClientRectangle.Height - (mStyle.MarginTop + mStyle.MarginBottom));

            var font = gc.GetFont(mStyle, Font);
            var fgbrush = gc.GetForegroundBrush(mStyle);

            // The string format is taken from the stored text, not from the substituted one.
            var sf = gc.GetStringFormat(mStyle, mText);

            g.DrawString(customtext, font, fgbrush, textrect, sf);
        }
    }

    private string OnCustomDisplayText(string text)
    {
        if (CustomDisplayText != null)
        {
            try
            {
                var ea = new CustomDisplayTextEventArgs(text);
                CustomDisplayText(this, ea);
                // ea.Text is read only after every handler returns. If a handler throws, the
                // exception is traced and the text passed in is returned unchanged.
                text = ea.Text;
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("CellTextDisplay.OnCustomDisplayText(), Event handler raised an unhandled exception: {0}",
                                   e);
            }
        }

        return text;
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing)
        {
            if (components != null)
            {
                components.Dispose();
            }
        }

        base.Dispose(disposing);
    }


    private void InitializeComponent()
    {
        components = new System.ComponentModel.Container();
    }
}
