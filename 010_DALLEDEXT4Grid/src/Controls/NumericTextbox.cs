/*
 * A text box for editing a decimal that always has a value. Reading Value parses Text, treats
 * blank or unparsable text as 0 and clamps the result into MinValue..MaxValue. Writing Value
 * clamps the number and formats it back into Text. Changing a bound or a display setting repeats
 * that round trip at once. Keys add Up/Down stepping, Home/End jumps, sign inversion with minus,
 * one decimal separator at most, and Commit/Cancel events for Enter and Escape.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Grid;

namespace DALLEDEX.T4Grid.Controls
{
    public class NumericTextBox : System.Windows.Forms.TextBox
    {
        private bool mbPosNegColors = false;

        private decimal mMaxValue = 1000;
        private decimal mMinValue = -1000;
        private int mDisplayDecimals = 1;
        private decimal mSpinIncrement = 0.1M;
        private string msDisplayFormat = "";
        /// <summary>
        /// Marks that a minus key already flipped the sign, so OnKeyPress drops the '-' character
        /// from the same press; any other key press clears it.
        /// </summary>
        bool dckfckr = false;

        public NumericTextBox()
        {
            this.PosNegColorsEnabled = default;
        }

        public event EventHandler CancelEditor;
        public event EventHandler CommitEditor;

        /// <summary>
        /// Never null. Blank text and text that decimal.Parse rejects both give 0 before clamping,
        /// so with MinValue 5 an empty box reads as 5.
        /// </summary>
        public decimal Value
        {
            get
            {
                decimal value = 0.0M;
                try
                {
                    if (!string.IsNullOrWhiteSpace(this.Text))
                        value = decimal.Parse(this.Text);
                }
                catch { }
                value = value <= this.mMinValue ? this.mMinValue : value;
                value = value >= this.mMaxValue ? this.mMaxValue : value;
                return value;
            }
            set
            {
                decimal val = value;
                val = val <= this.mMinValue ? this.mMinValue : val;
                val = val >= this.mMaxValue ? this.mMaxValue : val;

                // By default 12.34 with one decimal is shown as 12.3 through "{0:N1}". A non-blank
                // DisplayFormat replaces the whole composite format, with the value as {0}.
                string fmt = "{0:N" + this.mDisplayDecimals.ToString() + "}";
                if (!string.IsNullOrWhiteSpace(this.msDisplayFormat))
                {
                    fmt = this.msDisplayFormat;
                }
                this.Text = string.Format(fmt, val);
            }
        }

        public bool PosNegColorsEnabled
        {
            get
            {
                return this.mbPosNegColors;
            }
            set
            {
                this.mbPosNegColors = value;
            }
        }
        protected Color GetPosNegColor(decimal value)
        {
            Color clr = T4Grid.EditorThemeStyles.EditorTextColor;
            if (this.PosNegColorsEnabled)
            {
                if (value > 0.0M)
                {
                    clr = Color.Blue;
                }
                else if (value < 0.0M)
                {
                    clr = Color.Red;
                }
            }
            return clr;
        }

        /// <summary>
        /// Derived from Text at each read through GetPosNegColor; the setter does nothing.
        /// </summary>
        public override Color ForeColor
        {
            get
            {
                decimal value = 0.0M;
                decimal.TryParse(this.Text, out value);
                return this.GetPosNegColor(value);
            }
            set { }
        }


        public override Color BackColor
        {
            get
            {
                return T4Grid.EditorThemeStyles.EditorBackColor;
            }
            set
            {

            }
        }
        public decimal MinValue
        {
            get
            {
                return this.mMinValue;
            }
            set
            {
                // Re-assigning Value to itself clamps and reformats the current text. With
                // MinValue raised to 0, the text "-20" becomes 0.0.
                this.mMinValue = value;
                this.Value = this.Value;
            }
        }

        public decimal MaxValue
        {
            get
            {
                return this.mMaxValue;
            }
            set
            {
                this.mMaxValue = value;
                this.Value = this.Value;

            }
        }

        public int DisplayDecimals
        {
            get
            {
                return this.mDisplayDecimals;
            }
            set
            {
                // Reformats at once: "3.1" becomes "3.10" with two decimals.
                this.mDisplayDecimals = value;
                this.Value = this.Value;
            }
        }

        public string DisplayFormat
        {
            get
            {
                return this.msDisplayFormat;
            }
            set
            {
                this.msDisplayFormat = value;
                this.Value = this.Value;
            }
        }
        public decimal SpinIncrement
        {
            get
            {
                return this.mSpinIncrement;
            }
            set
            {
                this.mSpinIncrement = value;
            }
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            if (e.KeyData == Keys.Up)
            {
                this.IncrementValue();
                e.Handled = true;
            }
            else if (e.KeyData == Keys.Down)
            {
                this.DecrementValue();
                e.Handled = true;
            }
            else if (e.KeyData == Keys.Subtract || (int)(e.KeyData) == 189)
            {
                // Inverts in place only when the caret is after the start of non-empty text.
                // Otherwise the key is left to type a leading '-'.
                if (this.Text.Length > 0 && this.SelectionStart > 0)
                {
                    dckfckr = true;
                    this.InvertValue();
                    e.Handled = true;
                }
            }
            else if (e.KeyData == Keys.Home)
            {
                this.Value = this.mMinValue;
                e.Handled = true;
            }
            else if (e.KeyData == Keys.End)
            {
                this.Value = this.mMaxValue;
                e.Handled = true;
            }
            else if (e.KeyData == Keys.Enter)
            {
                // e.Handled stays false for Enter and Escape, so the base handler also receives
                // them.
                if (this.CommitEditor != null)
                {
                    this.CommitEditor.Invoke(this, new EventArgs());
                }
            }
            else if (e.KeyData == Keys.Escape)
            {
                if (this.CancelEditor != null)
                {
                    this.CancelEditor.Invoke(this, new EventArgs());
                }
            }
            base.OnKeyDown(e);
        }
        protected override void OnKeyPress(KeyPressEventArgs e)
        {
            // Only one character is rejected in this block: '-' while the flag is set. Everything
            // else skips the block or falls through.
            if (!Char.IsDigit(e.KeyChar))
            {
                if (e.KeyChar.ToString() != System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator)
                {
                    if (e.KeyChar != '\b' && e.KeyChar != '\r' && e.KeyChar != (char)Keys.Escape)
                    {
                        if (e.KeyChar == '-')
                        {
                            if (dckfckr)
                            {
                                dckfckr = false;
                                e.Handled = true;
                                return;
                            }
                        }
                    }
                }
            }
            dckfckr = false;

            // Blocks a second currency decimal separator unless the entire text is selected from
            // position 0.
            if (this.Text.Contains(System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator))
            {
                if (e.KeyChar.ToString() == System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator)
                {
                    if (this.SelectionLength != this.Text.Length || this.SelectionStart != 0)
                    {
                        e.Handled = true;
                        return;
                    }
                }
            }


            base.OnKeyPress(e);
        }
        protected override void OnValidating(System.ComponentModel.CancelEventArgs e)
        {
            base.OnValidating(e);
        }

        /// <summary>
        /// Starts from 0 when parsing fails. A value at or above MaxValue becomes MaxValue;
        /// otherwise SpinIncrement is added. Plain ToString writes the text, so DisplayFormat is
        /// not applied.
        /// </summary>
        public void IncrementValue()
        {
            decimal value = 0.0M;
            try
            {
                value = decimal.Parse(this.Text);
            }
            catch
            {
            }
            value = value >= this.mMaxValue ? this.mMaxValue : value + this.mSpinIncrement;
            this.Text = value.ToString();
        }

        /// <summary>
        /// The same as IncrementValue, but it moves toward MinValue.
        /// </summary>
        public void DecrementValue()
        {
            decimal value = 0.0M;
            try
            {
                value = decimal.Parse(this.Text);
            }
            catch
            {
            }
            value = value <= this.mMinValue ? this.mMinValue : value - this.mSpinIncrement;
            this.Text = value.ToString();
        }

        /// <summary>
        /// Negation happens before clamping, so with bounds -500..1000 the text "900" becomes -500.
        /// </summary>
        public void InvertValue()
        {
            decimal value = 0.0M;
            decimal.TryParse(this.Text, out value);

            value = -value;
            value = value <= this.mMinValue ? this.mMinValue : value;
            value = value >= this.mMaxValue ? this.mMaxValue : value;

            this.Text = value.ToString();
        }
    }
}
