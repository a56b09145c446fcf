/*
 * Edits a single Color value for a grid: a swatch panel shows the current color and a "..." button
 * beside it. Clicking either opens a popup picker through PopupHelper. The popup's live color
 * changes update the swatch and raise EditorValueChanged, and a cancel restores the value last
 * given to SetEditorValue. When PopupHelper reports the popup closed, the popup's handlers are
 * detached, PopupClosed and CommitEditor are raised, and click handling is re-attached later on
 * the message loop. DrawCellContents paints grid cells through the same swatch painting, so custom
 * paint handlers apply to cells as well.
 */
using static DALLEDEX.T4Grid.T4Grid;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Grid.Controls;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid.UserEdit.Editors
{
    public class ColorEditor : UserControl, IGridEditor, IContentRenderer, IGridEditorEvents, IPopupEditor
    {
        /// <summary>
        /// Holds the color being edited. GetEditorValue reads it from here, not from mOrigValue.
        /// </summary>
        private ColorDisplay colorDisplay1;
        private FlatButton button1;
        private Form mPopupForm;
        
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components = null;

        /// <summary>
        /// Last value passed to SetEditorValue. It seeds the popup and is restored when the popup
        /// is cancelled.
        /// </summary>
        private System.Drawing.Color mOrigValue = Color.Black;
        /// <summary>
        /// Tracks whether the click handlers are attached. EnableButtons and DisableButtons check
        /// it, so repeated calls never add or remove a handler twice.
        /// </summary>
        private bool mButtonsEnabled = true;


        #region IGridEditor Members

        public event System.EventHandler EditorValueChanged;
        public event System.EventHandler CommitEditor;
        public event System.EventHandler CancelEditor;

        public Control Control
        {
            get { return this; }
        }

        /// <summary>
        /// Values that are not a Color, including null, are ignored, so the previous original and
        /// swatch color stay in place.
        /// </summary>
        public void SetEditorValue(object val)
        {

            if (val is Color)
            {
                mOrigValue = (Color)val;
                colorDisplay1.Color = (Color)val;
            }
        }


        public object GetEditorValue()
        {
            return colorDisplay1.Color;
        }



        #endregion

        public ColorEditor()
        {
            SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
            // This call is required by the Windows.Forms Form Designer.
            InitializeComponent();
            // These two subscriptions match the ones DisableButtons removes and EnableButtons
            // re-adds, which is why mButtonsEnabled starts true. The KeyDown handler is not
            // toggled.
            button1.ButtonDown += new EventHandler(button1_ButtonDown);
            colorDisplay1.MouseDown += new MouseEventHandler(colorDisplay1_MouseDown);
            colorDisplay1.KeyDown += new KeyEventHandler(colorDisplay1_KeyDown);
            BackColor = Color.Green;
            colorDisplay1.BackColor = EditorThemeStyles.EditorBackColor;
            button1.BackColor = EditorThemeStyles.ButtonBackColor;
            button1.ForeColor = EditorThemeStyles.ButtonTextColor;

        }

        public static void DrawItem(Graphics g, Rectangle boundrect, Color color)
        {
            ColorDisplay.PaintDisplay(g, boundrect, color);
        }

        #region IPopupEditor members

        public event PopupEventHandler ShowPopup;
        public event EventHandler PopupClosed;

        #endregion

        
        /// <summary>
        /// Handlers are detached first, so further clicks on the swatch or button cannot open a
        /// second popup while this one is open. The anchor is the swatch's bottom-left corner in
        /// screen coordinates, so the popup appears just below it. ShowPopup fires before the form
        /// is shown, so subscribers can adjust it.
        /// </summary>
        public void OpenPopup()
        {
            DisableButtons();
            Form form = CreatePopupForm();

            Point point = PointToScreen(new Point(colorDisplay1.Left, colorDisplay1.Bottom));

            if (ShowPopup != null)
            {
               ShowPopup(this, new PopupEventArgs(form));
            }

            mPopupForm = form;
            PopupHelper.ShowPopup(this.FindForm(), form, point, mPopupHelper_PopupClosed);

        }

        /// <summary>
        /// Does nothing once mPopupForm has been cleared by mPopupHelper_PopupClosed.
        /// </summary>
        public void ClosePopup()
        {
            if(mPopupForm != null)
            {
                PopupHelper.ClosePopup(mPopupForm);
            }
        }

        public delegate void CustomColorMapEventHandler(object sender, CustomColorMapEventArgs e); 
        public event CustomColorMapEventHandler CustomColorMap;

        /// <summary>
        /// Forwards subscriptions to the inner swatch. Both the editor's own painting and
        /// DrawCellContents go through ColorDisplay.PaintContents, so one handler customises both.
        /// </summary>
        public event EventHandler<ColorEditorCustomPaintEventArgs> CustomDrawControlContents
        {
            add { colorDisplay1.CustomDrawControlContents += value; }
            remove { colorDisplay1.CustomDrawControlContents -= value; }
        }

        public class CustomColorMapEventArgs:EventArgs
        {
            public IColorMap ColorMap;
            internal CustomColorMapEventArgs() { }
        }


        /// <summary>
        /// Owner-drawn swatch. OnPaint clears the surface with BackColor and then paints the color
        /// itself.
        /// </summary>
        private class ColorDisplay : UserControl
        {
            public EventHandler<ColorEditorCustomPaintEventArgs> CustomDrawControlContents;
            

            public ColorDisplay()
            {
                SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
            }

            /// <summary>
            /// Left empty because OnPaint already clears the whole client area, so a separate
            /// background erase would only repeat that work.
            /// </summary>
            protected override void OnPaintBackground(PaintEventArgs pevent)
            {
            }

            protected override void OnPaint(PaintEventArgs e)
            {
                e.Graphics.Clear(BackColor);
                PaintContents(e.Graphics, ClientRectangle, mColor);
            }

            private Color mColor = Color.White;
            public Color Color
            {
                get { return mColor; }
                // Refresh repaints at once, so each popup color change is visible right away.
                set { mColor = value; Refresh(); }
            }

            public object Value
            {
                get { return mColor; }
            }

            /// <summary>
            /// An attached handler replaces the default drawing entirely and receives Parent as
            /// sender. If it throws, the exception is logged and swallowed, and nothing more is
            /// drawn for that rectangle.
            /// </summary>
            public void PaintContents(Graphics g, Rectangle boundrect, Color color)
            {
                if (CustomDrawControlContents != null)
                {
                    ColorEditorCustomPaintEventArgs args = new ColorEditorCustomPaintEventArgs(g, boundrect, color);
                    try
                    {
                        CustomDrawControlContents(Parent, args);
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("ColorEditor.ColorDisplay.Paint(), Handler of " +
                            "CustomDrawControlContents event raised an unhandled exception: {0}", ex);
                    }
                }
                else
                {
                    PaintDisplay(g, boundrect, color);
                }

            }

  
            static public void PaintDisplay(Graphics g, Rectangle boundrect, Color color)
            {
                // Insets 3 px on each side. For example, bounds of 0,0,226,36 give a swatch at 3,3
                // that is 220 by 30, with a black outline.
                var rect = new Rectangle(boundrect.X + 3, boundrect.Y + 3, boundrect.Width - 6, boundrect.Height - 6);
                Brush brush = new SolidBrush(color);

                g.FillRectangle(brush, rect);
                g.DrawRectangle(Pens.Black, rect);
                brush.Dispose();
            }
        }

        /// <summary>
        /// The popup starts from mOrigValue, not from the swatch's current color. The three
        /// handlers wired here are removed again in mPopupHelper_PopupClosed.
        /// </summary>
        protected Form CreatePopupForm()
        {
            ColorEditPopupForm f = new ColorEditPopupForm();
            f.OrginalColor = this.mOrigValue;
            f.Closing += new CancelEventHandler(f_Closing);
            f.CancelPopup += new EventHandler(f_CancelPopup);
            f.ColorChanged += new EventHandler<ColorEditPopupForm.ColorChangedEventArgs>(f_ColorChanged);
            return f;
        }

        /// <summary>
        /// EnableButtons is queued on the message loop, so the handlers are re-attached only after
        /// the current closing work has finished.
        /// </summary>
        private void f_Closing(object sender, CancelEventArgs e)
        {
            BeginInvoke(new MethodInvoker(EnableButtons));
        }

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                if(components != null)
                    components.Dispose();
            }
            base.Dispose( disposing );
        }

        #region Component Designer generated code
        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            colorDisplay1 = new ColorDisplay();
            button1 = new FlatButton();
            SuspendLayout();
            // 
            // colorDisplay1
            // 
            colorDisplay1.Anchor = AnchorStyles.None;
            colorDisplay1.Color = System.Drawing.SystemColors.Control;
            colorDisplay1.Location = new System.Drawing.Point(0, 0);
            colorDisplay1.Margin = new Padding(0);
            colorDisplay1.Name = "colorDisplay1";
            colorDisplay1.Size = new System.Drawing.Size(226, 36);
            colorDisplay1.TabIndex = 0;
            // 
            // button1
            // 
            button1.Anchor = AnchorStyles.None;
            button1.Location = new Point(230, 2);
            button1.Name = "button1";
            button1.Size = new Size(24, 20);
            button1.TabIndex = 1;
            button1.Text = "...";
            // 
            // ColorEditor
            // 
            Controls.Add(button1);
            Controls.Add(colorDisplay1);
            DoubleBuffered = true;
            Margin = new Padding(0);
            Name = "ColorEditor";
            Size = new System.Drawing.Size(258, 36);
            ResumeLayout(false);
        }
        #endregion

        private void EnableButtons()
        {
            if (mButtonsEnabled == false)
            {
                button1.ButtonDown += new EventHandler(button1_ButtonDown);
                colorDisplay1.MouseDown += new MouseEventHandler(colorDisplay1_MouseDown);
                mButtonsEnabled = true;
            }
        }


        private void DisableButtons()
        {
            if (mButtonsEnabled)
            {
                button1.ButtonDown -= new EventHandler(button1_ButtonDown);
                colorDisplay1.MouseDown -= new MouseEventHandler(colorDisplay1_MouseDown);
                mButtonsEnabled = false;
            }
        }

        /// <summary>
        /// Button width is Height capped at 30. Laid out at 258x36, the button is 30 wide at x=228
        /// and full height. The swatch sits at 1,1 and is 227 by 34, leaving a 1 px edge for the
        /// border drawn in OnPaint.
        /// </summary>
        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);
            

            int width = Math.Min(30, Height);

            // size and put button
            button1.Width = width;
            button1.Height = ClientRectangle.Height;
            button1.Location = new Point(ClientRectangle.Right - width, ClientRectangle.Top);

            // size color display
            colorDisplay1.Width = ClientRectangle.Width - width - 1;
            colorDisplay1.Location = new Point(1, 1);
            colorDisplay1.Height = ClientRectangle.Height - 2;
        }

        protected override bool IsInputKey(Keys keyData)
        {
            return base.IsInputKey(keyData);
        }

        /// <summary>
        /// KeyData must equal the key exactly, so Shift+Enter or Ctrl+Escape match neither branch
        /// and only reach the base handler.
        /// </summary>
        protected override void OnKeyDown(KeyEventArgs e)
        {
            if (e.KeyData == Keys.Enter)
            {
                if (CommitEditor != null)
                {
                    CommitEditor(this, new EventArgs());
                }
            }
            else if (e.KeyData == Keys.Escape)
            {
                if (CancelEditor != null)
                {
                    CancelEditor(this, new EventArgs());
                }
            }
            base.OnKeyDown(e);
        }

        protected override void OnPaintBackground(PaintEventArgs pevent)
        {
            pevent.Graphics.Clear(SystemColors.Window);
        }
        /// <summary>
        /// The border is drawn only when BorderStyle is None. Width-1 and Height-1 keep the right
        /// and bottom edges inside the client area.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            if (BorderStyle == BorderStyle.None)
            {
                Pen pen = new Pen(EditorThemeStyles.EditorBorderColor);
                e.Graphics.DrawRectangle(pen, ClientRectangle.X, ClientRectangle.Y, ClientRectangle.Width - 1, ClientRectangle.Height - 1);
                pen.Dispose();
            }
        }



        private void button1_ButtonDown(object sender, EventArgs e)
        {
            OpenPopup();
        }

        /// <summary>
        /// Clearing mPopupForm turns ClosePopup into a no-op. CommitEditor is raised on every close
        /// reported here. If the close followed f_CancelPopup, the swatch already holds mOrigValue,
        /// so the original is what gets committed.
        /// </summary>
        private void mPopupHelper_PopupClosed(object sender, PopupHelper.PopupClosedEventArgs e)
        {
            mPopupForm = null;
            ColorEditPopupForm f = (ColorEditPopupForm)e.Popup;

            f.Closing -= new System.ComponentModel.CancelEventHandler(f_Closing);
            f.CancelPopup -= new EventHandler(f_CancelPopup);
            f.ColorChanged -= new EventHandler<ColorEditPopupForm.ColorChangedEventArgs>(f_ColorChanged);

            if (PopupClosed != null)
            {
                PopupClosed(this, new EventArgs());
            }

            if (CommitEditor != null)
            {
                CommitEditor(this, new EventArgs());
            }

            // EnableButtons is deferred as in f_Closing. Both paths may queue it, and the
            // mButtonsEnabled check turns the second call into a no-op.
            BeginInvoke(new MethodInvoker(EnableButtons));

        }


        /// <summary>
        /// Gives a live preview: the swatch follows each popup change, and the grid is told the
        /// value changed before any commit.
        /// </summary>
        private void f_ColorChanged(object sender, ColorEditPopupForm.ColorChangedEventArgs e)
        {
            colorDisplay1.Color = e.Color;
            if (EditorValueChanged != null)
            {
                EditorValueChanged(this, new EventArgs());
            }
        }

        /// <summary>
        /// The original color is restored before the form closes, so any value read during the
        /// close is already the original.
        /// </summary>
        private void f_CancelPopup(object sender, EventArgs e)
        {
            colorDisplay1.Color = mOrigValue;
            ((ColorEditPopupForm)sender).Close();

        }

        private void colorDisplay1_Click(object sender, EventArgs e)
        {
            OpenPopup();
        }

        private void colorDisplay1_MouseDown(object sender, MouseEventArgs e)
        {
            OpenPopup();
        }

        /// <summary>
        /// Repeats OnKeyDown's Enter and Escape handling for keys the swatch receives.
        /// base.OnKeyDown then runs this editor's own base handling, which raises the editor's
        /// KeyDown event.
        /// </summary>
        private void colorDisplay1_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyData == Keys.Enter)
            {
                if (CommitEditor != null)
                {
                    CommitEditor(this, new EventArgs());
                }
            }
            else if (e.KeyData == Keys.Escape)
            {
                if (CancelEditor != null)
                {
                    CancelEditor(this, new EventArgs());
                }
            }
            base.OnKeyDown(e);
        }


        #region IContentRenderer Members

        /// <summary>
        /// Paints a grid cell without the editor being shown, reading the row value at the column's
        /// DataIndex. The exact-type check means null or non-Color values leave the cell unpainted.
        /// </summary>
        public void DrawCellContents(CustomDrawGridCellEventArgs e)
        {

            object val = e.Row[e.Column.DataIndex];

            if (val != null && val.GetType() == typeof(Color))
            {
                colorDisplay1.PaintContents(e.Graphics, e.BoundingRect, (Color)val);
            }
        }


        #endregion
    }

    /// <summary>
    /// Immutable paint arguments. The internal constructor means only this assembly creates them,
    /// and handlers only read the graphics, rectangle and color.
    /// </summary>
    public sealed class ColorEditorCustomPaintEventArgs : EventArgs
    {
        private readonly Graphics mGraphics;
        private readonly Rectangle mRect;
        private readonly Color mColor;

        internal ColorEditorCustomPaintEventArgs(Graphics g, Rectangle rect, Color color)
        {
            mGraphics = g;
            mRect = rect;
            mColor = color;
        }

        public Graphics Graphics { get { return mGraphics; } }

        public Rectangle BoundingRect { get { return mRect; } }

        public Color Color { get { return mColor; } }
    }
}
