/*
 * Provides a grid cell editor for a decimal value that may be empty, made of a NullNumericTextBox
 * that holds the value and a SpinButton beside it. Spin button clicks, the Up and Down keys and
 * the mouse wheel all step the text box. Enter and Escape, and the text box's own commit and
 * cancel events, are re-raised as CommitEditor and CancelEditor with this editor as the sender.
 * The grid writes a value through SetEditorValue and reads it back through GetEditorValue, which
 * gives null when the text is blank. Range, step, format and colour settings pass straight through
 * to the text box, so this control keeps no value of its own.
 */
namespace DALLEDEX.T4Grid.UserEdit.Editors
{
    using DALLEDEX.T4Grid.Configuration;
    using DALLEDEX.T4Grid.Configuration.GridEditors;
    using DALLEDEX.T4Grid.Controls;
    using System;
    using System.Windows.Forms;

    public class NullableNumericSpinEditor : UserControl, IGridEditor, IGridEditorEvents, INumericEditor, IInitializable
    {
        /// <summary>
        /// Holds the value and its range, step and display settings; every forwarding property
        /// below reads or writes this control.
        /// </summary>
        private global::DALLEDEX.T4Grid.Controls.NullNumericTextBox textBox1;
        /// <summary>
        /// Its ButtonUp and ButtonDown events step the text box, and its Orientation decides how
        /// OnSizeChanged lays out both children.
        /// </summary>
        private global::DALLEDEX.T4Grid.Controls.SpinButton button1;
        private System.ComponentModel.Container components = null;

        public NullableNumericSpinEditor()
        {
            this.InitializeComponent();
            // Set before the handlers are attached, so this first value raises no
            // EditorValueChanged.
            this.textBox1.Value = 0;
            // Child events go through the private handlers below so that listeners receive this
            // editor, not the inner text box, as sender.
            this.textBox1.TextChanged += new EventHandler(this.textBox1_TextChanged);
            this.textBox1.CancelEditor += new EventHandler(this.textBox1_CancelEditor);
            this.textBox1.CommitEditor += new EventHandler(this.textBox1_CommitEditor);
            this.button1.ButtonUp += new EventHandler(this.button1_ButtonUp);
            this.button1.ButtonDown += new EventHandler(this.button1_ButtonDown);
        }

        public ButtonOrientation Orientation
        {
            get => this.button1.Orientation;
            set => this.button1.Orientation = value;
        }

        public decimal? Value
        {
            get => this.textBox1.Value;
            set => this.textBox1.Value = value;
        }

        public string DisplayFormat
        {
            get => this.textBox1.DisplayFormat;
            set => this.textBox1.DisplayFormat = value;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.textBox1 = new global::DALLEDEX.T4Grid.Controls.NullNumericTextBox();
            this.button1 = new global::DALLEDEX.T4Grid.Controls.SpinButton();
            base.SuspendLayout();
            this.textBox1.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.textBox1.AutoSize = false;
            this.textBox1.BorderStyle = BorderStyle.None;
            this.textBox1.Location = new System.Drawing.Point(2, 2);
            this.textBox1.Name = "textBox1";
            this.textBox1.Size = new System.Drawing.Size(0xe4, 0x20);
            this.textBox1.TabIndex = 0;
            this.textBox1.Text = "";
            this.button1.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Right;
            this.button1.Location = new System.Drawing.Point(230, 2);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(0x18, 0x16);
            this.button1.TabIndex = 1;
            this.button1.Text = "^";
            base.Controls.Add(this.button1);
            base.Controls.Add(this.textBox1);
            base.Name = "IntegerEditor";
            base.Size = new System.Drawing.Size(0x102, 0x24);
            base.ResumeLayout(false);
        }

        /// <summary>
        /// Keeps the button flush with the right edge at full client height and gives the text box
        /// the remaining width.
        /// </summary>
        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);
            if (this.button1.Orientation == ButtonOrientation.Vertical)
            {
                // Vertical button width is capped at 30 and at the control height: Height 36 gives
                // 30, Height 20 gives 20.
                int buttonWidth = Math.Min(30, base.Height);
                this.button1.Width = buttonWidth;
                this.button1.Height = base.ClientRectangle.Height;
                this.button1.Location = new System.Drawing.Point(base.ClientRectangle.Right - buttonWidth, base.ClientRectangle.Top);
                // Width minus the button and 2 px, placed at (1,1), leaves a 1 px frame for the
                // border that OnPaint draws; a client width of 258 with a 30 px button gives 226.
                this.textBox1.Width = (base.ClientRectangle.Width - buttonWidth) - 2;
                this.textBox1.Height = base.ClientRectangle.Height - 2;
                this.textBox1.Location = new System.Drawing.Point(1, 1);
            }
            else
            {
                // Horizontal width is twice the height, capped at 60: Height 20 gives 40, Height
                // 36 gives 60.
                int buttonWidth = Math.Min(60, base.Height * 2);
                this.button1.Width = buttonWidth;
                this.button1.Height = base.ClientRectangle.Height;
                this.button1.Location = new System.Drawing.Point(base.ClientRectangle.Right - buttonWidth, base.ClientRectangle.Top);
                this.textBox1.Width = (base.ClientRectangle.Width - buttonWidth) - 2;
                this.textBox1.Height = base.ClientRectangle.Height - 2;
                this.textBox1.Location = new System.Drawing.Point(1, 1);
            }
        }

        /// <summary>
        /// Without this, WinForms treats the arrow keys as focus navigation and OnKeyDown would
        /// never see Up or Down.
        /// </summary>
        protected override bool IsInputKey(Keys keyData)
        {
            if ((keyData == Keys.Up) || (keyData == Keys.Down))
            {
                return true;
            }
            return base.IsInputKey(keyData);
        }

        /// <summary>
        /// KeyData includes modifiers, so Shift+Up matches no branch; base runs last so KeyDown
        /// subscribers still see every key.
        /// </summary>
        protected override void OnKeyDown(KeyEventArgs e)
        {
            if (e.KeyData == Keys.Up)
            {
                this.textBox1.IncrementValue();
            }
            else if (e.KeyData == Keys.Down)
            {
                this.textBox1.DecrementValue();
            }
            else if (e.KeyData == Keys.Enter)
            {
                if (this.CommitEditor != null)
                {
                    this.CommitEditor(this, new EventArgs());
                }
            }
            else if ((e.KeyData == Keys.Escape) && (this.CancelEditor != null))
            {
                this.CancelEditor(this, new EventArgs());
            }
            base.OnKeyDown(e);
        }

        protected override void OnPaintBackground(PaintEventArgs pevent)
        {
            // Base is not called; the whole client area is cleared to the window colour before the
            // children and border paint.
            pevent.Graphics.Clear(System.Drawing.SystemColors.Window);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            // One is subtracted because DrawRectangle covers the right and bottom edge pixels,
            // which would otherwise fall outside the client area.
            e.Graphics.DrawRectangle(System.Drawing.Pens.Black, base.ClientRectangle.X, base.ClientRectangle.Y, base.ClientRectangle.Width - 1, base.ClientRectangle.Height - 1);
        }

        protected override void WndProc(ref Message m)
        {
            // The high word of wParam holds the wheel delta, positive when rolled away from the
            // user.
            if (m.Msg == DALLEDEX.T4Grid.WinAPI.Messages.WM_MOUSEWHEEL)
            {
                // The unchecked cast keeps the low 32 bits of a 64-bit WParam; a zero delta counts
                // as a step down, and the message is not passed on to the base class.
                if (DALLEDEX.T4Grid.WinAPI.Util.HiWord(unchecked((int)m.WParam.ToInt64())) <= 0)
                {
                    this.textBox1.DecrementValue();
                }
                else
                {
                    this.textBox1.IncrementValue();
                }
            }
            else
            {
                base.WndProc(ref m);
            }
        }

        #region IGridEditor Members

        public Control Control => this;

        /// <summary>
        /// Converts the boxed value to decimal?: decimal, double, int and float are taken as they
        /// are; null empties the box; any other type, such as a string or long, shows 0.
        /// </summary>
        public void SetEditorValue(object val)
        {
            // Null starts as empty and any other object as 0, so an unmatched type falls through
            // with 0.
            decimal? value = val == null ? null : (decimal?)0M;
            if (val is decimal?)
            {
                value = val as decimal?;
            }
            else if (val is double?)
            {
                double? doubleValue = val as double?;
                if (doubleValue.HasValue)
                {
                    // The explicit double-to-decimal cast throws OverflowException for NaN,
                    // infinity or a value beyond decimal's range; the float branch behaves the
                    // same way.
                    value = new decimal?((decimal)doubleValue.Value);
                }
            }
            else if (val is int?)
            {
                int? intValue = val as int?;
                if (intValue.HasValue)
                {
                    value = new decimal?((decimal)intValue.Value);
                }
            }
            else if (val is float?)
            {
                float? floatValue = val as float?;
                if (floatValue.HasValue)
                {
                    value = new decimal?((decimal)floatValue.Value);
                }
            }
            // Only a null val leaves value empty; clearing the text makes GetEditorValue report
            // null.
            if (value.HasValue)
            {
                this.textBox1.Value = value.Value;
            }
            else
            {
                this.textBox1.Text = "";
            }
        }

        /// <summary>
        /// Blank or whitespace-only text gives null whatever Value holds; otherwise the text box's
        /// decimal? is returned boxed.
        /// </summary>
        public object GetEditorValue()
        {
            if (string.IsNullOrWhiteSpace(this.textBox1.Text))
            {
                return null;
            }
            return this.textBox1.Value;
        }

        private void button1_ButtonUp(object sender, EventArgs e)
        {
            this.textBox1.IncrementValue();
        }

        private void button1_ButtonDown(object sender, EventArgs e)
        {
            this.textBox1.DecrementValue();
        }

        /// <summary>
        /// Fires on every text change, including those caused by spin steps, the wheel and
        /// SetEditorValue.
        /// </summary>
        private void textBox1_TextChanged(object sender, EventArgs e)
        {
            if (this.EditorValueChanged != null)
            {
                this.EditorValueChanged(this, new EventArgs());
            }
        }

        private void textBox1_CancelEditor(object sender, EventArgs e)
        {
            if (this.CancelEditor != null)
            {
                this.CancelEditor(this, new EventArgs());
            }
        }

        private void textBox1_CommitEditor(object sender, EventArgs e)
        {
            if (this.CommitEditor != null)
            {
                this.CommitEditor(this, new EventArgs());
            }
        }

        public event EventHandler EditorValueChanged;
        public event EventHandler CancelEditor;
        public event EventHandler CommitEditor;


        /// <summary>
        /// The getter builds a new range from the current limits on each call; the setter writes
        /// Start to MinValue, then End to MaxValue.
        /// </summary>
        public Types.Range<decimal> ValueRange
        {
            get => new Types.Range<decimal>(this.textBox1.MinValue, this.textBox1.MaxValue);
            set
            {
                this.textBox1.MinValue = value.Start;
                this.textBox1.MaxValue = value.End;
            }
        }

        public decimal Increment { get => this.textBox1.SpinIncrement; set => this.textBox1.SpinIncrement = value; }

        public int DisplayDecimals { get => this.textBox1.DisplayDecimals; set => this.textBox1.DisplayDecimals = value; }
        public Action<ConfigParameter, System.Reflection.MemberInfo> InitializeEditor { get; set; }
        public bool PosNegColorsEnabled { get => this.textBox1.PosNegColorsEnabled; set => this.textBox1.PosNegColorsEnabled = value; }

        #endregion
    }
}
