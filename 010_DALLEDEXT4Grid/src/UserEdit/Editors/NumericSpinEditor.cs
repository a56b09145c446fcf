/*
 * Provides a grid cell editor for a decimal value that is never empty, made of a NumericTextBox
 * and a SpinButton at its right. Clicks on the button, the Up and Down keys and the mouse wheel
 * each step the text box by one increment. Enter and Escape, and the text box's own commit and
 * cancel, reach the grid as CommitEditor and CancelEditor with this editor as the sender. The grid
 * sets the value through SetEditorValue, which coerces any input to a decimal, and reads it back
 * as a boxed decimal through GetEditorValue. All range, step and display settings live in the text
 * box and are forwarded to it.
 */
using static DALLEDEX.T4Grid.T4Grid;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Configuration.GridEditors;
using DALLEDEX.T4Grid.Controls;

namespace DALLEDEX.T4Grid.UserEdit.Editors
{
    public class NumericSpinEditor : System.Windows.Forms.UserControl, IGridEditor, IGridEditorEvents, INumericEditor, IInitializable
    {
        private global::DALLEDEX.T4Grid.Controls.NumericTextBox textBox1;
        private global::DALLEDEX.T4Grid.Controls.SpinButton button1;
        private System.ComponentModel.Container components = null;

        public NumericSpinEditor()
        {
            InitializeComponent();

            // Assigned before the handlers are attached, so it raises no EditorValueChanged.
            textBox1.Value = 0;
            textBox1.TextChanged += new EventHandler(textBox1_TextChanged);
            textBox1.CancelEditor += new EventHandler(textBox1_CancelEditor);
            textBox1.CommitEditor += new EventHandler(textBox1_CommitEditor);
            button1.ButtonUp += new EventHandler(button1_ButtonUp);
            button1.ButtonDown += new EventHandler(button1_ButtonDown);
        }

        public ButtonOrientation Orientation
        {
            get => button1.Orientation;
            set => button1.Orientation = value;
        }

        /// <summary>
        /// Has no empty state, so GetEditorValue never returns null.
        /// </summary>
        public decimal Value
        {
            get => textBox1.Value;
            set => textBox1.Value = value;
        }

        public string DisplayFormat
        {
            get => textBox1.DisplayFormat;
            set => textBox1.DisplayFormat = value;
        }

        #region Component Designer generated code

        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.textBox1 = new global::DALLEDEX.T4Grid.Controls.NumericTextBox();
            this.button1 = new global::DALLEDEX.T4Grid.Controls.SpinButton();
            this.SuspendLayout();
            // 
            // textBox1
            // 
            this.textBox1.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom) | AnchorStyles.Left) 
                | AnchorStyles.Right)));
            this.textBox1.BorderStyle = BorderStyle.None;
            this.textBox1.DisplayDecimals = 1;
            this.textBox1.DisplayFormat = "";
            this.textBox1.Location = new Point(2, 2);
            this.textBox1.MaxValue = new decimal(new int[] {
                                                                                     1000,
                                                                                     0,
                                                                                     0,
                                                                                     0});
            this.textBox1.MinValue = new decimal(new int[] {
                                                                                     1000,
                                                                                     0,
                                                                                     0,
                                                                                     -2147483648});
            this.textBox1.Name = "textBox1";
            this.textBox1.PosNegColorsEnabled = false;
            this.textBox1.Size = new Size(165, 32);
            this.textBox1.SpinIncrement = new decimal(new int[] {
                                                                                     1,
                                                                                     0,
                                                                                     0,
                                                                                     65536});
            this.textBox1.TabIndex = 0;
            this.textBox1.Value = new decimal(new int[] {
                                                                                     0,
                                                                                     0,
                                                                                     0,
                                                                                     65536});
            // 
            // button1
            // 
            this.button1.Anchor = ((AnchorStyles)((AnchorStyles.Top | AnchorStyles.Bottom) | AnchorStyles.Right));
            this.button1.Location = new Point(230, 2);
            this.button1.Name = "button1";
            this.button1.Orientation = ButtonOrientation.Vertical;
            this.button1.Size = new Size(24, 22);
            this.button1.TabIndex = 1;
            this.button1.Text = "^";
            // 
            // NumericSpinEditor
            // 
            this.BackColor = SystemColors.Window;

            this.Controls.Add(this.button1);
            this.Controls.Add(this.textBox1);
            this.ForeColor = SystemColors.WindowText;
            this.Name = "NumericSpinEditor";
            this.Size = new Size(258, 36);
            this.ResumeLayout(false);
        }

        #endregion

        #region IGridEditor Members

        public Control Control => this;

        /// <summary>
        /// Numeric types are converted directly; anything else is turned into text and parsed with
        /// the current culture, so "12.5" gives 12.5, a long 7 gives 7, and null or "abc" gives 0.
        /// </summary>
        public void SetEditorValue(object val)
        {
            decimal value = 0;
            // Convert.ToDecimal throws OverflowException for a NaN or infinite double or float, or
            // for one beyond decimal's range.
            if (val is decimal ||
                val is double ||
                val is int ||
                val is float)
                value = Convert.ToDecimal(val);

            else if (decimal.TryParse(Convert.ToString(val), out value) == false)
                value = 0;


            textBox1.Value = value;
        }

        /// <summary>
        /// Always a boxed decimal, zero included; a blank text box still returns its current Value.
        /// </summary>
        public object GetEditorValue()
        {
            return textBox1.Value;
        }
        public event EventHandler EditorValueChanged;
        public event EventHandler CancelEditor;
        public event EventHandler CommitEditor;

        /// <summary>
        /// The button sits at the right edge at full height; the text box gets the rest minus 2 px
        /// at (1,1), inside the border drawn by OnPaint.
        /// </summary>
        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);
            if (button1.Orientation == ButtonOrientation.Vertical)
            {
                // Vertical width is the smaller of 30 and Height, so a 36 px control gives 30 and
                // leaves 226 px of text box in a 258 px client area.
                int width = Math.Min(30, Height);
                button1.Width = width;
                button1.Height = ClientRectangle.Height;
                button1.Location = new Point(ClientRectangle.Right - width, ClientRectangle.Top);
                textBox1.Width = ClientRectangle.Width - width - 2;
                textBox1.Height = ClientRectangle.Height - 2;
                textBox1.Location = new Point(1, 1);
            }
            else
            {
                // Horizontal width is twice the height, capped at 60: Height 20 gives 40.
                int width = Math.Min(60, Height * 2);
                button1.Width = width;
                button1.Height = ClientRectangle.Height;
                button1.Location = new Point(ClientRectangle.Right - width, ClientRectangle.Top);
                textBox1.Width = ClientRectangle.Width - width - 2;
                textBox1.Height = ClientRectangle.Height - 2;
                textBox1.Location = new Point(1, 1);
            }
        }

        protected override bool IsInputKey(Keys keyData)
        {
            // Arrow keys would otherwise be consumed as focus navigation before OnKeyDown.
            if (keyData == Keys.Up || keyData == Keys.Down)
                return true;
            return base.IsInputKey(keyData);
        }

        /// <summary>
        /// KeyData carries modifiers, so only the bare keys match; base runs afterwards so KeyDown
        /// subscribers see every key.
        /// </summary>
        protected override void OnKeyDown(KeyEventArgs e)
        {
            if (e.KeyData == Keys.Up)
            {
                textBox1.IncrementValue();
            }
            else if (e.KeyData == Keys.Down)
            {
                textBox1.DecrementValue();
            }
            else if (e.KeyData == Keys.Enter)
            {
                this.CommitEditor?.Invoke(this, new EventArgs());
            }
            else if (e.KeyData == Keys.Escape)
            {
                this.CancelEditor?.Invoke(this, new System.EventArgs());
            }
            base.OnKeyDown(e);
        }

        protected override void OnPaintBackground(PaintEventArgs pevent)
        {
            // Base is skipped; the theme colour fills the entire client area.
            pevent.Graphics.Clear(EditorThemeStyles.EditorBackColor);
        }
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            // The pen is created and disposed on each paint; one is subtracted because
            // DrawRectangle includes the right and bottom edge pixels.
            using (var pen = new Pen(EditorThemeStyles.ButtonBorderColor))
                e.Graphics.DrawRectangle(pen, ClientRectangle.X, ClientRectangle.Y, ClientRectangle.Width - 1, ClientRectangle.Height - 1);
        }
        protected override void WndProc(ref Message m)
        {
            // Only the sign of the wheel delta in the high word of wParam matters, so each
            // message gives a single step. The message is consumed and never passed to the
            // base class.
            if (m.Msg == global::DALLEDEX.T4Grid.WinAPI.Messages.WM_MOUSEWHEEL)
            {
                // The unchecked cast keeps the low 32 bits of a 64-bit WParam; a zero delta counts
                // as a step down.
                if (global::DALLEDEX.T4Grid.WinAPI.Util.HiWord(unchecked((int)m.WParam.ToInt64())) <= 0)
                    textBox1.DecrementValue();
                else
                    textBox1.IncrementValue();
                return;
            }
            base.WndProc(ref m);
        }


        private void button1_ButtonUp(object sender, EventArgs e)
        {
            textBox1.IncrementValue();
        }

        private void button1_ButtonDown(object sender, EventArgs e)
        {
            textBox1.DecrementValue();
        }

        /// <summary>
        /// Fires on every text change, including those from spin steps, the wheel and
        /// SetEditorValue.
        /// </summary>
        private void textBox1_TextChanged(object sender, EventArgs e)
        {
            this.EditorValueChanged?.Invoke(this, new EventArgs());
        }

        private void textBox1_CancelEditor(object sender, EventArgs e)
        {
            this.CancelEditor?.Invoke(this, new EventArgs());
        }

        private void textBox1_CommitEditor(object sender, EventArgs e)
        {
            this.CommitEditor?.Invoke(this, new EventArgs());
        }

        /// <summary>
        /// The getter builds a new range from the current limits; the setter writes Start to
        /// MinValue before End to MaxValue.
        /// </summary>
        public Types.Range<decimal> ValueRange
        {
            get => new Types.Range<decimal>(textBox1.MinValue, textBox1.MaxValue);
            set
            {
                textBox1.MinValue = value.Start;
                textBox1.MaxValue = value.End;
            }
        }

        public decimal Increment
        {
            get => textBox1.SpinIncrement;
            set => textBox1.SpinIncrement = value;
        }

        public int DisplayDecimals { get => textBox1.DisplayDecimals; set => textBox1.DisplayDecimals = value; }
        public Action<ConfigParameter, System.Reflection.MemberInfo> InitializeEditor { get; set; }
        public bool PosNegColorsEnabled { get => textBox1.PosNegColorsEnabled; set => textBox1.PosNegColorsEnabled = value; }

        #endregion
    }
}
