/*
 * A text box for entering an optional decimal. Reading Value parses Text, clamps the result into
 * MinValue..MaxValue and returns null when the text does not parse. Writing Value clamps the
 * number, formats it and puts it into Text, or writes EmptyText for null. Setting a bound or a
 * display setting repeats that round trip, so the shown text follows the new setting. Key handling
 * adds stepping, Home/End jumps, sign inversion with minus, a limit of one decimal separator, and
 * Commit/Cancel events.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Grid;

namespace DALLEDEX.T4Grid.Controls
{
    public class NullNumericTextBox : System.Windows.Forms.TextBox
    {
        private bool mbPosNegColors = false;

        private decimal mMaxValue = 1000;
        private decimal mMinValue = -1000;
        private int mDisplayDecimals = 1;
        private decimal mSpinIncrement = 0.1M;
        private string msDisplayFormat = "";
        private string mEmptyText = "";
        /// <summary>
        /// Set by OnKeyDown when a minus key has already inverted the value, so that OnKeyPress
        /// drops the '-' character produced by the same press. Any other key press clears it.
        /// </summary>
        bool dckfckr = false;

        public NullNumericTextBox()
        {
            this.PosNegColorsEnabled = default;
        }

        public event EventHandler CancelEditor;
        public event EventHandler CommitEditor;

        /// <summary>
        /// With the default bounds -1000..1000 and '.' as the culture's decimal separator: text
        /// "12.5" gives 12.5, "2500" gives 1000, and "abc" or empty text gives null.
        /// </summary>
        public decimal? Value
        {
            get
            {
                decimal? retVal = null;
                decimal value = 0.0M;
                if (decimal.TryParse(this.Text, out value))
                {
                    value = value <= this.mMinValue ? this.mMinValue : value;
                    value = value >= this.mMaxValue ? this.mMaxValue : value;
                    retVal = value;
                }
                return retVal;
            }
            set
            {

                // Reading Value after this returns null only if EmptyText does not parse as a
                // number.
                if (value == null)
                {
                    this.Text = this.mEmptyText;
                }
                else
                {
                    decimal? val = value;
                    val = val <= this.mMinValue ? this.mMinValue : val;
                    val = val >= this.mMaxValue ? this.mMaxValue : val;

                    // The default builds a format such as "{0:N1}", so 3.14159 is shown as 3.1
                    // using the culture's separators. A non-blank DisplayFormat is used as the
                    // whole composite format instead, with the value as argument {0}.
                    string fmt = "{0:N" + this.mDisplayDecimals.ToString() + "}";
                    if (!string.IsNullOrWhiteSpace(this.msDisplayFormat))
                    {
                        fmt = this.msDisplayFormat;
                    }
                    this.Text = string.Format(fmt, val);
                }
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
        /// <summary>
        /// Blue for positive and red for negative values only while PosNegColorsEnabled is true.
        /// Zero, or any value while it is disabled, uses the theme's editor text colour.
        /// </summary>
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
        /// Recomputed from Text on every read; unparsable text counts as zero and gets the theme
        /// colour. Assignments are ignored.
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
        /// <summary>
        /// Re-assigning Value to itself clamps and reformats the current text against the new
        /// bound. Text that does not parse becomes EmptyText at this point.
        /// </summary>
        public decimal MinValue
        {
            get
            {
                return this.mMinValue;
            }
            set
            {
                this.mMinValue = value;
                this.Value = this.Value;
            }
        }

        /// <summary>
        /// Example: with text "800", setting MaxValue to 500 shows 500.0.
        /// </summary>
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

        /// <summary>
        /// Reformats at once, so the text "3.1" becomes "3.10" with two decimals.
        /// </summary>
        public int DisplayDecimals
        {
            get
            {
                return this.mDisplayDecimals;
            }
            set
            {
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
        /// <summary>
        /// Read only by IncrementValue and DecrementValue; changing it leaves the text alone.
        /// </summary>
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

        /// <summary>
        /// Changing it does not rewrite the current text; it is used the next time null is written
        /// to Value.
        /// </summary>
        public string EmptyText
        {
            get
            {
                return mEmptyText;
            }
            set
            {
               mEmptyText = value;
            }
        }

        /// <summary>
        /// Matching on KeyData means a combination such as Shift+Up fits no branch and goes
        /// straight to the base handler.
        /// </summary>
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
                // With text present and the caret past the start, minus flips the sign of the
                // whole value instead of typing. At the start of the text it falls through, so a
                // leading '-' can be typed.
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
                // Enter and Escape only raise events. e.Handled stays false, so base.OnKeyDown
                // still receives them.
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


            // The nested checks reject just one case: a '-' character while the flag is set.
            // Digits, the separator, backspace, carriage return and Escape never reach that test.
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
            // Clearing here means the flag suppresses at most the very next character.
            dckfckr = false;

            // A second currency decimal separator is rejected unless the whole text is selected
            // from position 0, where typing replaces it. Other characters, letters included, go to
            // the base class unchanged.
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
        /// Text that does not parse, empty included, starts from 0, so Up on an empty box gives 0.1
        /// by default. The bound is tested before the step is added. The result uses
        /// decimal.ToString, not DisplayFormat.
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
        /// The mirror of IncrementValue: at or below MinValue the text becomes MinValue, otherwise
        /// SpinIncrement is subtracted.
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
        /// Negation comes before clamping, so with bounds -500..1000 the text "900" becomes -500.
        /// Unparsable text counts as 0 and stays 0.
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
