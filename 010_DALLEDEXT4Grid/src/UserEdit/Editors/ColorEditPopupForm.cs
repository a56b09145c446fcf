/*
 * Implements a borderless, top-most colour picker popup together with the swatch control it hosts.
 * The ColorMap control lays out a grid of chips from one of four fixed palettes, and reports
 * hovered and clicked chip colours through its events. ColorEditPopupForm listens to those events
 * and to its own red, green and blue trackbars, numeric boxes and hex code box. It routes every
 * change through OnColorChanged, which rewrites all inputs under a sync flag and then raises
 * ColorChanged. Callers set OrginalColor before showing the form. OK or Enter reports
 * SelectedColor, and Cancel or Escape reports the original colour; either way the form then
 * closes.
 */
#nullable disable
using static DALLEDEX.T4Grid.T4Grid;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid.UserEdit.Editors;

/// <summary>
/// Popup editor that keeps one working colour in mCurrentColor and mirrors it into the slider,
/// numeric and hex inputs. Listeners get every preview and the final choice through ColorChanged.
/// </summary>
class ColorEditPopupForm : System.Windows.Forms.Form
{
    #region Events
    /// <summary>
    /// Payload for ColorChanged carrying the colour being previewed or committed.
    /// </summary>
    public class ColorChangedEventArgs : EventArgs
    {
        public readonly Color Color;

        public ColorChangedEventArgs(Color color)
        {
            Color = color;
        }
    }
    /// <summary>
    /// Raised from OnColorChanged for hover previews, edits, OK and cancel alike, so a listener
    /// sees interim colours as well as the final one.
    /// </summary>
    public event EventHandler<ColorChangedEventArgs> ColorChanged;

    public event EventHandler CancelPopup;
    #endregion

    private TrackBar trackBarRed;
    private Label label1;
    private TextBox textBoxRed;
    private TextBox textBoxGreen;
    private Label label2;
    private TrackBar trackBarGreen;
    private TextBox textBoxBlue;
    private Label label3;
    private TrackBar trackBarBlue;
    private Button buttonCancel;
    private Button buttonOk;
    private CheckBox checkBox1;
    private CheckBox checkBox2;
    private CheckBox checkBox3;
    private CheckBox checkBox4;
    private ColorMap colorMap;
    private Label lblColorCode;
    private TextBox textColorCode;

    /// <summary>
    /// Container disposed in Dispose when disposing is true.
    /// </summary>
    private System.ComponentModel.Container components;

    /// <summary>
    /// Wires the swatch events and applies the editor theme after the designer setup. Checking
    /// checkBox1 fires checkBox_CheckedChanged, so the first palette button starts out drawn in the
    /// checked text colour.
    /// </summary>
    public ColorEditPopupForm()
    {
        InitializeComponent();
        SuspendLayout();

        colorMap.ColorMapHover += colorMap_ColorMapHover;
        colorMap.ColorMapClick += colorMap_ColorMapClick;

        // initialize theming stuff
        BackColor = EditorThemeStyles.ButtonBackColor;
        ForeColor = EditorThemeStyles.ButtonTextColor;

        checkBox1.ForeColor = EditorThemeStyles.ButtonTextColor;
        checkBox2.ForeColor = EditorThemeStyles.ButtonTextColor;
        checkBox3.ForeColor = EditorThemeStyles.ButtonTextColor;
        checkBox4.ForeColor = EditorThemeStyles.ButtonTextColor;

        textBoxBlue.BackColor = EditorThemeStyles.EditorBackColor;
        textBoxBlue.ForeColor = EditorThemeStyles.EditorTextColor;
        textBoxRed.BackColor = EditorThemeStyles.EditorBackColor;
        textBoxRed.ForeColor = EditorThemeStyles.EditorTextColor;
        textBoxGreen.BackColor = EditorThemeStyles.EditorBackColor;
        textBoxGreen.ForeColor = EditorThemeStyles.EditorTextColor;
        textColorCode.BackColor = EditorThemeStyles.EditorBackColor;
        textColorCode.ForeColor = EditorThemeStyles.EditorTextColor;

        colorMap.BackColor = EditorThemeStyles.ButtonBackColor;

        // default selection
        checkBox1.Checked = true;
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing && (components != null))
        {
            components.Dispose();
        }

        base.Dispose(disposing);
    }

    #region Windows Form Designer generated code
    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
        ComponentResourceManager resources =
            new ComponentResourceManager(typeof (ColorEditPopupForm));
        trackBarRed = new TrackBar();
        label1 = new Label();
        textBoxRed = new TextBox();
        textBoxGreen = new TextBox();
        label2 = new Label();
        trackBarGreen = new TrackBar();
        textBoxBlue = new TextBox();
        label3 = new Label();
        trackBarBlue = new TrackBar();
        buttonCancel = new Button();
        buttonOk = new Button();
        checkBox1 = new CheckBox();
        checkBox2 = new CheckBox();
        checkBox3 = new CheckBox();
        checkBox4 = new CheckBox();
        colorMap = new ColorMap();
        lblColorCode = new Label();
        textColorCode = new TextBox();
        ((ISupportInitialize) trackBarRed).BeginInit();
        ((ISupportInitialize) trackBarGreen).BeginInit();
        ((ISupportInitialize) trackBarBlue).BeginInit();
        SuspendLayout();
        // 
        // trackBarRed
        //
        resources.ApplyResources(trackBarRed, "trackBarRed");
        trackBarRed.Maximum = 255;
        trackBarRed.Name = "trackBarRed";
        trackBarRed.TickFrequency = 15;
        trackBarRed.TickStyle = TickStyle.None;
        trackBarRed.ValueChanged += trackBarRed_ValueChanged;
        // 
        // label1
        // 
        resources.ApplyResources(label1, "label1");
        label1.Name = "label1";
        // 
        // textBoxRed
        // 
        textBoxRed.BorderStyle = BorderStyle.FixedSingle;
        resources.ApplyResources(textBoxRed, "textBoxRed");
        textBoxRed.Name = "textBoxRed";
        textBoxRed.TextChanged += textBoxRed_TextChanged;
        // 
        // textBoxGreen
        // 
        textBoxGreen.BorderStyle = BorderStyle.FixedSingle;
        resources.ApplyResources(textBoxGreen, "textBoxGreen");
        textBoxGreen.Name = "textBoxGreen";
        textBoxGreen.TextChanged += textBoxGreen_TextChanged;
        // 
        // label2
        // 
        resources.ApplyResources(label2, "label2");
        label2.Name = "label2";
        // 
        // trackBarGreen
        // 
        resources.ApplyResources(trackBarGreen, "trackBarGreen");
        trackBarGreen.Maximum = 255;
        trackBarGreen.Name = "trackBarGreen";
        trackBarGreen.TickFrequency = 15;
        trackBarGreen.TickStyle = TickStyle.None;
        trackBarGreen.ValueChanged += trackBarGreen_ValueChanged;
        // 
        // textBoxBlue
        // 
        textBoxBlue.BorderStyle = BorderStyle.FixedSingle;
        resources.ApplyResources(textBoxBlue, "textBoxBlue");
        textBoxBlue.Name = "textBoxBlue";
        textBoxBlue.TextChanged += textBoxBlue_TextChanged;
        // 
        // label3
        // 
        resources.ApplyResources(label3, "label3");
        label3.Name = "label3";
        // 
        // trackBarBlue
        // 
        resources.ApplyResources(trackBarBlue, "trackBarBlue");
        trackBarBlue.Maximum = 255;
        trackBarBlue.Name = "trackBarBlue";
        trackBarBlue.TickFrequency = 15;
        trackBarBlue.TickStyle = TickStyle.None;
        trackBarBlue.ValueChanged += trackBarBlue_ValueChanged;
        // 
        // buttonCancel
        // 
        buttonCancel.DialogResult = DialogResult.Cancel;
        resources.ApplyResources(buttonCancel, "buttonCancel");
        buttonCancel.Name = "buttonCancel";
        buttonCancel.UseVisualStyleBackColor = true;
        buttonCancel.Click += buttonCancel_Click;
        // 
        // buttonOk
        // 
        resources.ApplyResources(buttonOk, "buttonOk");
        buttonOk.Name = "buttonOk";
        buttonOk.UseVisualStyleBackColor = true;
        buttonOk.Click += buttonOk_Click;
        // 
        // checkBox1
        // 
        resources.ApplyResources(checkBox1, "checkBox1");
        checkBox1.AutoCheck = false;
        checkBox1.Name = "checkBox1";
        checkBox1.UseVisualStyleBackColor = true;
        checkBox1.CheckedChanged += checkBox_CheckedChanged;
        checkBox1.Click += checkBox1_Click;
        // 
        // checkBox2
        // 
        resources.ApplyResources(checkBox2, "checkBox2");
        checkBox2.AutoCheck = false;
        checkBox2.Name = "checkBox2";
        checkBox2.UseVisualStyleBackColor = true;
        checkBox2.CheckedChanged += checkBox_CheckedChanged;
        checkBox2.Click += checkBox2_Click;
        // 
        // checkBox3
        // 
        resources.ApplyResources(checkBox3, "checkBox3");
        checkBox3.AutoCheck = false;
        checkBox3.Name = "checkBox3";
        checkBox3.UseVisualStyleBackColor = true;
        checkBox3.CheckedChanged += checkBox_CheckedChanged;
        checkBox3.Click += checkBox3_Click;
        // 
        // checkBox4
        // 
        resources.ApplyResources(checkBox4, "checkBox4");
        checkBox4.AutoCheck = false;
        checkBox4.Name = "checkBox4";
        checkBox4.UseVisualStyleBackColor = true;
        checkBox4.CheckedChanged += checkBox_CheckedChanged;
        checkBox4.Click += checkBox4_Click;
        // 
        // colorMap
        // 
        colorMap.BackColor = SystemColors.Control;
        resources.ApplyResources(colorMap, "colorMap");
        colorMap.Name = "colorMap";
        colorMap.Pallette = 0;
        // 
        // lblColorCode
        // 
        resources.ApplyResources(lblColorCode, "lblColorCode");
        lblColorCode.Name = "lblColorCode";
        // 
        // textColorCode
        // 
        textColorCode.BorderStyle = BorderStyle.FixedSingle;
        resources.ApplyResources(textColorCode, "textColorCode");
        textColorCode.Name = "textColorCode";
        textColorCode.Leave += textColorCode_Leave;
        textColorCode.MouseUp += textColorCode_MouseUp;
        // 
        // ColorEditPopupForm
        // 
        AcceptButton = buttonOk;
        resources.ApplyResources(this, "$this");
        AutoScaleMode = AutoScaleMode.Font;
        BackColor = SystemColors.Control;
        CancelButton = buttonCancel;
        ControlBox = false;
        Controls.Add(textColorCode);
        Controls.Add(lblColorCode);
        Controls.Add(textBoxBlue);
        Controls.Add(textBoxGreen);
        Controls.Add(buttonOk);
        Controls.Add(buttonCancel);
        Controls.Add(label3);
        Controls.Add(label2);
        Controls.Add(trackBarBlue);
        Controls.Add(trackBarGreen);
        Controls.Add(label1);
        Controls.Add(textBoxRed);
        Controls.Add(checkBox4);
        Controls.Add(trackBarRed);
        Controls.Add(checkBox2);
        Controls.Add(checkBox1);
        Controls.Add(checkBox3);
        Controls.Add(colorMap);
        FormBorderStyle = FormBorderStyle.FixedSingle;
        KeyPreview = true;
        MaximizeBox = false;
        MinimizeBox = false;
        Name = "ColorEditPopupForm";
        ShowInTaskbar = false;
        TopMost = true;
        ((ISupportInitialize) trackBarRed).EndInit();
        ((ISupportInitialize) trackBarGreen).EndInit();
        ((ISupportInitialize) trackBarBlue).EndInit();
        ResumeLayout(false);
        PerformLayout();

    }
    #endregion

    #region Properties
    /// <summary>
    /// Setting this also resets the working colour, so a cancel can restore it and the editor
    /// starts from it.
    /// </summary>
    public Color OrginalColor
    {
        get { return mOriginalColor; }
        set
        {
            mOriginalColor = value;
            mCurrentColor = value;
        }
    }

    /// <summary>
    /// Working colour, which changes only on chip clicks or direct edits, not on hover.
    /// </summary>
    public Color SelectedColor
    {
        get { return mCurrentColor; }
        set { mCurrentColor = value; }
    } 
    #endregion

    /// <summary>
    /// Draws a one pixel frame just inside the client area. The minus one keeps the right and
    /// bottom edges visible, because DrawRectangle covers one pixel more than the given width and
    /// height.
    /// </summary>
    protected override void OnPaint(PaintEventArgs e)
    {
        base.OnPaint(e);
        e.Graphics.DrawRectangle(Pens.Black, ClientRectangle.X, ClientRectangle.Y,
                                  ClientRectangle.Width - 1, ClientRectangle.Height - 1);
    }

    /// <summary>
    /// Both colours start as white until OrginalColor is assigned.
    /// </summary>
    public Color mOriginalColor = Color.White;
    public Color mCurrentColor = Color.White;

    /// <summary>
    /// Enter commits the working colour and Escape restores the original before closing. Returning
    /// true stops the key from reaching the focused control.
    /// </summary>
    protected override bool ProcessCmdKey(ref Message msg, Keys keyData)
    {
        switch (keyData)
        {
            case Keys.Enter:
                OnColorChanged(SelectedColor);
                Close();
                return true;

            case Keys.Escape:
                OnColorChanged(mOriginalColor);
                Close();
                return true;

        }

        return base.ProcessCmdKey(ref msg, keyData);
    }

    /// <summary>
    /// Single path for pushing a colour into the UI and notifying listeners.
    /// </summary>
    void OnColorChanged(Color color)
    {
        // While the flag is set, the ValueChanged and TextChanged handlers return early. Without
        // it, each assignment below would rebuild SelectedColor from half-updated controls and
        // re-enter this method.
        mSyncingForm = true;
        trackBarRed.Value = color.R;
        trackBarGreen.Value = color.G;
        trackBarBlue.Value = color.B;
        textBoxRed.Text = color.R.ToString();
        textBoxGreen.Text = color.G.ToString();
        textBoxBlue.Text = color.B.ToString();

        // The hex box shows ColorTranslator.ToHtml output with the leading '#' removed.
        textColorCode.Text = ColorTranslator.ToHtml(color).Replace("#", "");

        // focus the text box
        textColorCode.SelectionStart = textColorCode.Text.Length;
        // Places the caret at the end of the code text.
        textColorCode.SelectionLength = 1;
        mSyncingForm = false;

        if (ColorChanged != null)
            ColorChanged(this, new ColorChangedEventArgs(color));
    }

    /// <summary>
    /// Previews the hovered chip without changing SelectedColor. An empty colour, raised when the
    /// mouse leaves the map, puts the display back to the working colour.
    /// </summary>
    void colorMap_ColorMapHover(object sender, ColorMapEventArgs e)
    {
        if (e.Color.IsEmpty)
        {
            OnColorChanged(SelectedColor);
            return;
        }

        OnColorChanged(e.Color);
    }

    /// <summary>
    /// Clicking a chip makes it the working colour. An empty colour leaves the working colour as it
    /// is and only refreshes the display.
    /// </summary>
    void colorMap_ColorMapClick(object sender, ColorMapEventArgs e)
    {
        if (!e.Color.IsEmpty)
            SelectedColor = e.Color;

        OnColorChanged(SelectedColor);
    }

    /// <summary>
    /// With AutoCheck off, these click handlers make the four check boxes act as one exclusive
    /// group. Each one selects palette index 0 to 3 in the map.
    /// </summary>
    private void checkBox1_Click(object sender, EventArgs e)
    {
        checkBox1.Checked = true;
        checkBox2.Checked = false;
        checkBox3.Checked = false;
        checkBox4.Checked = false;
        colorMap.Pallette = 0;
    }

    private void checkBox2_Click(object sender, EventArgs e)
    {
        checkBox1.Checked = false;
        checkBox2.Checked = true;
        checkBox3.Checked = false;
        checkBox4.Checked = false;
        colorMap.Pallette = 1;
    }

    private void checkBox3_Click(object sender, EventArgs e)
    {
        checkBox1.Checked = false;
        checkBox2.Checked = false;
        checkBox3.Checked = true;
        checkBox4.Checked = false;
        colorMap.Pallette = 2;
    }

    private void checkBox4_Click(object sender, EventArgs e)
    {
        checkBox1.Checked = false;
        checkBox2.Checked = false;
        checkBox3.Checked = false;
        checkBox4.Checked = true;
        colorMap.Pallette = 3;
    }

    /// <summary>
    /// Rebuilds the colour from this channel and the other two stored channels, with alpha forced
    /// to 255. The sync flag stops this from running while OnColorChanged moves the slider.
    /// </summary>
    private void trackBarRed_ValueChanged(object sender, EventArgs e)
    {
        if (mSyncingForm) return;
        SelectedColor = Color.FromArgb(255, trackBarRed.Value, SelectedColor.G, SelectedColor.B);
        OnColorChanged(SelectedColor);
    }

    private void trackBarGreen_ValueChanged(object sender, EventArgs e)
    {
        if (mSyncingForm) return;
        SelectedColor = Color.FromArgb(255, SelectedColor.R, trackBarGreen.Value, SelectedColor.B);
        OnColorChanged(SelectedColor);
    }

    private void trackBarBlue_ValueChanged(object sender, EventArgs e)
    {
        if (mSyncingForm) return;
        SelectedColor = Color.FromArgb(255, SelectedColor.R, SelectedColor.G, trackBarBlue.Value);
        OnColorChanged(SelectedColor);
    }

    /// <summary>
    /// Text that does not parse as an integer is ignored, so the working colour stays the same
    /// while the user types.
    /// </summary>
    private void textBoxRed_TextChanged(object sender, EventArgs e)
    {
        if (mSyncingForm) return;
        int c = SelectedColor.R;
        if (Int32.TryParse(textBoxRed.Text, out c))
        {
            // Out-of-range input is clamped, for example "300" becomes 255 and "-5" becomes 0.
            // OnColorChanged then writes the clamped value back into the box.
            c = Math.Max(c, 0);
            c = Math.Min(c, 255);
            SelectedColor = Color.FromArgb(255, c, SelectedColor.G, SelectedColor.B);
            OnColorChanged(SelectedColor);
        }
    }

    private void textBoxGreen_TextChanged(object sender, EventArgs e)
    {
        if (mSyncingForm) return;
        int c = SelectedColor.G;
        if (Int32.TryParse(textBoxGreen.Text, out c))
        {
            c = Math.Max(c, 0);
            c = Math.Min(c, 255);
            SelectedColor = Color.FromArgb(255, SelectedColor.R, c, SelectedColor.B);
            OnColorChanged(SelectedColor);
        }
    }

    private void textBoxBlue_TextChanged(object sender, EventArgs e)
    {
        if (mSyncingForm) return;
        int c = SelectedColor.B;
        if (Int32.TryParse(textBoxBlue.Text, out c))
        {
            c = Math.Max(c, 0);
            c = Math.Min(c, 255);
            SelectedColor = Color.FromArgb(255, SelectedColor.R, SelectedColor.G, c);
            OnColorChanged(SelectedColor);
        }
    }

    /// <summary>
    /// Same commit path as the Enter key.
    /// </summary>
    private void buttonOk_Click(object sender, EventArgs e)
    {
        OnColorChanged(SelectedColor);
        Close();
    }

    /// <summary>
    /// Sends the original colour to listeners so they can undo any previews, then closes.
    /// </summary>
    private void buttonCancel_Click(object sender, EventArgs e)
    {
        OnColorChanged(OrginalColor);
        Close();
    }

    /// <summary>
    /// Shared by all four palette buttons to show which one is checked by its text colour.
    /// </summary>
    private void checkBox_CheckedChanged(object sender, EventArgs e)
    {
        CheckBox checkBox = sender as CheckBox;
        if (checkBox.Checked)
        {
            checkBox.ForeColor = EditorThemeStyles.ButtonTextColorChecked;
        }
        else
        {
            checkBox.ForeColor = EditorThemeStyles.ButtonTextColor;
        }
    }

    /// <summary>
    /// Re-entrancy guard set only inside OnColorChanged.
    /// </summary>
    private bool mSyncingForm;

    /// <summary>
    /// The hex code is applied only when the box loses focus, not on every keystroke.
    /// </summary>
    private void textColorCode_Leave(object sender, EventArgs e)
    {
        if (mSyncingForm) return;
        try
        {
            // A '#' is prepended because the box stores the code without it.
            var color = ColorTranslator.FromHtml("#" + textColorCode.Text);
            SelectedColor = color;
            OnColorChanged(color);
        }
        catch
        {
            // On any parse failure the box falls back to the working colour's code, and nothing is
            // raised.
            textColorCode.Text = ColorTranslator.ToHtml(SelectedColor).Replace("#", "");
        }
    }

    /// <summary>
    /// Selects the whole code after a click so it can be typed over in one go.
    /// </summary>
    private void textColorCode_MouseUp(object sender, MouseEventArgs e)
    {
        if (mSyncingForm) return;
        textColorCode.SelectAll();
    }
}

/// <summary>
/// Swatch grid. Each palette entry becomes a column of six chips, followed by two extra columns
/// built from HSL lightness steps.
/// </summary>
class ColorMap : Control
{
    #region Events

    /// <summary>
    /// Click carries the chip colour under the cursor, and only fires when a chip was hit.
    /// </summary>
    public event ColorMapEventHandler ColorMapClick;
    public event ColorMapEventHandler ColorMapHover; 
    #endregion

    #region Private Class - ColorChip
    /// <summary>
    /// One fixed rectangle and its colour, hit-tested against mouse coordinates.
    /// </summary>
    private class ColorChip
    {
        public readonly RectangleF Area;
        public readonly Color Color;

        public ColorChip(RectangleF rect, Color color)
        {
            Area = rect;
            Color = color;
        }
    }
    #endregion
    #region basic color settings
/// <summary>
/// Four palettes of eight packed ARGB values each. The Pallette setter clamps its index to match
/// this count.
/// </summary>
uint[][] mPalettes =
{
    new uint[] { 0xFFFF0000, 0xFFFF8000, 0xFFFFFF00, 0xFF00FF00, 0xFF00FF80, 0xFF00FFFF, 0xFF0080FF, 0xFF0000FF },
    new uint[] { 0xFF1B9E77, 0xFFD95F02, 0xFF7570B3, 0xFFE7298A, 0xFF66A61E, 0xFFE6AB02, 0xFFA6761D, 0xFF666688 },
    new uint[] { 0xFFA6CEE3, 0xFF1F78B4, 0xFFB2DF8A, 0xFF33A02C, 0xFFFB9A99, 0xFFE31A1C, 0xFFFDBF6F, 0xFFFF7F00 },
    new uint[] { 0xFFE41A1C, 0xFF377EB8, 0xFF4DAF4A, 0xFF984EA3, 0xFFFF7F00, 0xFFFFFF33, 0xFFA65628, 0xFFF781BF }
};
    #endregion
    int mActivePallete;
    List<ColorChip> mChips = new List<ColorChip>();


    public ColorMap()
    {
        PrepareChips();
    }

    public Control Control { get { return this; } }

    /// <summary>
    /// Clamps to 0..3, then rebuilds the chip list and repaints. For example, setting 7 shows
    /// palette 3.
    /// </summary>
    public int Pallette
    {
        get
        {
	    return mActivePallete;
	}
        set
        {
            if (value < 0)
                value = 0;

            if (value > 3)
                value = 3;

            mActivePallete = value;

            PrepareChips();
            Refresh();
        }
    } 

    public Size MapSize
    {
        get{ return Bounds.Size; }
    }

    /// <summary>
    /// Chip that last triggered a hover. It is compared by reference, so moving within the same
    /// chip raises nothing new.
    /// </summary>
    private ColorChip lastHoveredChip = null;

    /// <summary>
    /// Lowers the second HSV component by pct of itself. pct 0.75 leaves 25% and pct 0.25 leaves
    /// 75%, floored at zero.
    /// </summary>
    Color lighten(Color color, double pct)
    {
        double h, s, l;
        ColorRGB.ColorToHSV(color, out h, out s, out l);
        s = Math.Max(0, s - (s * pct));
        return ColorRGB.ColorFromHSV(h, s, l);
    }
    /// <summary>
    /// Scales the third component by pct, capped at 1. Rows 4 and 5 use 0.75 and 0.5.
    /// </summary>
    Color darken(Color color, double pct)
    {
        double h, s, l;
        ColorRGB.ColorToHSV(color, out h, out s, out l);
        l = Math.Min(1, l * pct);
        return ColorRGB.ColorFromHSV(h, s, l);
    }

    /// <summary>
    /// Rebuilds every chip for the active palette. This must run before painting or hit-testing, so
    /// the constructor and the Pallette setter call it.
    /// </summary>
    void PrepareChips()
    {
        mChips.Clear();

        // Chips are 17 by 17 with 3 pixel gaps, so the pitch is 20. Column 2 starts at x = 3 +
        // 2*20 = 43.
        float padding = 3;
        float width = 17;
        float height = 17;

        uint[] pallette = mPalettes[mActivePallete];


        // Each column stacks three lighter rows, the palette colour on row 3, then two darker
        // rows.
        for (int colin = 0; colin < pallette.Length; colin++)
        {
            float x = padding + colin * (width + padding);
            // create lighter color chips
            for (int rowin = 0; rowin < 3; rowin++)
            {
                Color color = Color.FromArgb((int)pallette[colin]);
                // Row 0 uses 0.75, row 1 uses 0.5 and row 2 uses 0.25, so the chips get closer to
                // the base colour going down.
                color = lighten(color, 0.25 * (3 - rowin));
                float y = padding + rowin * (height + padding);
                RectangleF colorRect = new RectangleF(x, y, width, height);
                mChips.Add(new ColorChip(colorRect, color));
            }

            // create normal color chip
            Color color1 = Color.FromArgb((int)pallette[colin]);
            // Row 3 sits at y = 3 + 3*20 = 63.
            float y1 = padding + 3 * (height + padding);
            RectangleF normalRect = new RectangleF(x, y1, width, height);
            mChips.Add(new ColorChip(normalRect, color1));

            // create darker color chips
            for (int rowin = 4; rowin < 6; rowin++)
            {
                Color color = Color.FromArgb((int)pallette[colin]);
                color = darken(color, 0.25 * (7 - rowin));
                float y = padding + rowin * (height + padding);
                RectangleF colorRect = new RectangleF(x, y, width, height);
                mChips.Add(new ColorChip(colorRect, color));
            }
        }

        // create black/white items on the right
        float right = padding + pallette.Length * (width + padding) + padding;
        // The first two components stay zero throughout, because only index 2 is ever written.
        // These two columns begin at x = 3 + 8*20 + 3 = 166 for an eight-colour palette.
        float[] hsl = new float[3];
        for (int i = 0; i < 6; i++)
        {
            // add elements for 6 rows
            float top = padding + i * (height + padding);
            float left = right;
            float left2 = left + width + padding;

            // calculate darker black
            hsl[2] = (0.5f - 0.1f * i);
            // The left column takes lightness 0.5, 0.4 and so on down to 0.0 over the six rows.
            Color c = ColorRGB.HSL2RGB(hsl[0], hsl[1], hsl[2]);
            mChips.Add(new ColorChip(new RectangleF(left, top, width, height), c));

            // calculate lighter white
            hsl[2] = (1f - 0.13f * i);
            // The right column takes lightness 1.0, 0.87 and so on down to 0.35.
            c = ColorRGB.HSL2RGB(hsl[0], hsl[1], hsl[2]);
            mChips.Add(new ColorChip(new RectangleF(left2, top, width, height), c));
        }
    }

    #region OnPaint
    /// <summary>
    /// Pens and brushes are taken from a GraphicsCache scoped to this paint. The outline is drawn,
    /// then the same area is filled.
    /// </summary>
    protected override void OnPaint(PaintEventArgs e)
    {
        try
        {
            using (GraphicsCache cache = new GraphicsCache())
            {
                foreach (var chip in mChips)
                {
                    var pen = cache.GetPen(chip.Color);
                    var brush = cache.GetBrush(chip.Color);
                    e.Graphics.DrawRectangle(pen, chip.Area.X, chip.Area.Y, chip.Area.Width, chip.Area.Height);
                    e.Graphics.FillRectangle(brush, chip.Area);
                }

          }
        }
        catch (Exception ex)
        {
            // Paint errors are written to the trace output instead of being rethrown.
            System.Diagnostics.Trace.WriteLine(ex.ToString());
        }
    } 
    #endregion

    /// <summary>
    /// Clears the hover memory so re-entering the same chip raises again. It then sends an empty
    /// colour so the form can drop its preview.
    /// </summary>
    protected override void OnMouseLeave(EventArgs e)
    {
        base.OnMouseLeave(e);

        lastHoveredChip = null;

        // raise only Empty color to clear the textBox
        if (ColorMapHover != null)
            ColorMapHover(this, new ColorMapEventArgs(Color.Empty));

        Refresh();
    }

    /// <summary>
    /// Hit-tests the chips in list order and takes the first one that contains the point.
    /// </summary>
    protected override void OnMouseMove(MouseEventArgs e)
    {
        base.OnMouseMove(e);

        // local holder variable
        ColorChip chip = null;


        foreach (var wItem in mChips)
        {
            if (wItem.Area.Contains(e.X, e.Y))
            {
                chip = wItem;
                break;
            }
        }

        // Nothing is raised over the gaps between chips, or while the pointer stays on the chip
        // that last raised.
        if (ColorMapHover != null && chip != null && (!chip.Equals(lastHoveredChip)))
        {
            lastHoveredChip = chip;
            ColorMapHover(this, new ColorMapEventArgs(chip.Color));
        }
    }

    /// <summary>
    /// Any mouse button counts as a click on the chip under the pointer.
    /// </summary>
    protected override void OnMouseDown(MouseEventArgs e)
    {
        base.OnMouseDown(e);

        ColorChip chip = null;

        foreach (var wItem in mChips)
        {
            if (wItem.Area.Contains(e.X, e.Y))
            {
                chip = wItem;
                break;
            }
        }

        if (ColorMapClick != null && chip != null)
            ColorMapClick(this, new ColorMapEventArgs(chip.Color));
    }

    float Distance(Point A, Point B)
    {
        float dx = A.X - B.X;
        float dy = A.Y - B.Y;
        return (float)Math.Sqrt(dx * dx + dy * dy);
    }
}

/// <summary>
/// Event payload for ColorMap hover and click. Color.Empty on hover means the pointer has left the
/// map.
/// </summary>
public class ColorMapEventArgs : EventArgs
{
    public readonly Color Color;
    public ColorMapEventArgs(Color color)
    {
        Color = color;
    }
}
