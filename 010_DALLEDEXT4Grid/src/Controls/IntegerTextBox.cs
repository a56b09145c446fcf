/*
 * A TextBox whose Text is read and written as an integer clamped to MinValue..MaxValue, with keys
 * for stepping, flipping the sign and jumping to the bounds. Text is the only store of the number:
 * Value, the step methods and InvertValue each parse it afresh and write it back as a string.
 * OnKeyDown and OnKeyPress work together through mSuppressMinus, so a minus key that flips the
 * sign does not also insert a '-'. ForeColor and BackColor ignore assignments and are worked out
 * from the text's sign and the theme on every read.
 */
using static DALLEDEX.T4Grid.T4Grid;
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DALLEDEX.T4Grid.Controls
{
	/// <summary>
	/// A textbox holding an integer value. It also has Min and Max values
	/// </summary>
	
	public class IntegerTextBox : TextBox
	{
		private int mMaxValue = 1000;
		private int mMinValue = -1000;
		private bool mbPosNegColors = false;
		
    private bool mSuppressMinus;

    public event EventHandler CancelEditor;
		public event EventHandler CommitEditor;

    //----------------------
    // IntegerTextBox
    //----------------------
    public IntegerTextBox()
		{
		}
		

		//----------------------
		// Value
		//----------------------
		public int Value
		{
			get
			{
				// Unparsable text, or text outside the int range, falls back to 0 before clamping.
				// With the default bounds, "abc" reads as 0 and "5000" as 1000; if 0 is below
				// MinValue, the result is MinValue.
				int intval = 0;
				try
				{
					intval = Int32.Parse(this.Text);
				}
				catch
				{
				}
				// The lower bound is applied first, so if MinValue exceeds MaxValue the maximum
				// wins: with bounds 50 and 10, 0 becomes 50 and then 10.
				intval = intval <= mMinValue ? mMinValue : intval;
				intval = intval >= mMaxValue ? mMaxValue : intval;
				return intval;
			}
			set
			{
				int val = value;
				val = val <= mMinValue ? mMinValue : val;
				val = val >= mMaxValue ? mMaxValue : val;
				this.Text = val.ToString();
			}
		}

		//----------------------
		// MinValue
		//----------------------
		public int MinValue
		{
			set
			{
				mMinValue = value;
				Value = Value;		//Re-enforce bounds on value to ensure it's within new bounds
			}
			get
			{
				return mMinValue;
			}
		}
		
		//----------------------
		// MaxValue
		//----------------------
		public int MaxValue
		{
			set
			{
				mMaxValue = value;
				Value = Value;		//Re-enforce bounds on value to ensure it's within new bounds
			}
			get
			{
				return mMaxValue;
			}
		}
		
		//----------------------
		// ForeColor
		//----------------------
		public override System.Drawing.Color ForeColor
		{
			get
			{
				Decimal valDecimal;
				valDecimal = 0;

				// A failed parse leaves 0, which maps to the theme text colour.
				Decimal.TryParse(this.Text, out valDecimal);

				return GetPosNegColor(valDecimal);
			}
			set
			{
			}
		}

		//----------------------
		// GetPosNegColor
		//----------------------
		protected Color GetPosNegColor(decimal value)
		{
			Color clr = EditorThemeStyles.EditorTextColor;

			if (this.PosNegColorsEnabled)
			{
				if(value > 0)
				{
					clr = Color.Blue;
				}
				else if(value < 0)
				{
					clr = Color.Red;
				}
			}

			return clr;
		}

		//----------------------
		// PosNegColorsEnabled
		//----------------------
		public bool PosNegColorsEnabled
		{
			get
			{
				return mbPosNegColors;
			}
			set
			{
				mbPosNegColors=value;
			}
		}

		//----------------------
		// BackColor
		//----------------------
		public override System.Drawing.Color BackColor
		{
			get
			{
				return EditorThemeStyles.EditorBackColor;
			}
			set
			{
			}
		}

		//----------------------
		// OnKeyDown
		//----------------------
		protected override void OnKeyDown(KeyEventArgs e)
		{
			if(e.KeyData == Keys.Up)
			{
				this.IncrementValue();
				e.Handled = true;
			}
			else if (e.KeyData == Keys.Down)
			{
				this.DecrementValue();
				e.Handled = true;
			}
			else if(e.KeyData == Keys.Subtract || e.KeyData == Keys.OemMinus)
			{
				// Minus flips the sign only when the caret is past the first character. At
				// position 0 the '-' is typed normally, so a negative number can still be entered.
				if (this.Text.Length > 0 && this.SelectionStart > 0)
				{
					mSuppressMinus = true;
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
				// Enter and Escape are not marked handled, so the base TextBox still processes
				// them after the events fire.
				if (CommitEditor != null) CommitEditor(this, new EventArgs());
			}
			else if (e.KeyData == Keys.Escape)
			{
				if (CancelEditor != null) CancelEditor(this, new EventArgs());
			}
			

			base.OnKeyDown(e);
		}


		/// <summary>
		/// Swallows the '-' character that follows a sign inversion
		/// done in OnKeyDown.
		/// </summary>
		/// <param name="e">Event arguments with key pressed</param>
		protected override void OnKeyPress(KeyPressEventArgs e)
		{
			if (!Char.IsDigit(e.KeyChar)
				&& e.KeyChar != 8 && e.KeyChar != 13 && e.KeyChar != 27
				&& e.KeyChar == '-' && this.mSuppressMinus)
			{
				this.mSuppressMinus = false;
				e.Handled = true;
				return;
			}

			this.mSuppressMinus = false;
			base.OnKeyPress(e);
		}
		
		//----------------------
		// IncrementValue
		//----------------------
		public void IncrementValue()
		{
			int intval = 0;
			try
			{
				intval = Int32.Parse(this.Text);
			}
			catch
			{
			}
			// Text at or above MaxValue becomes MaxValue; otherwise it goes up by one, so
			// unparsable text becomes 1.
			intval = intval >= mMaxValue ? mMaxValue : intval + 1;
			this.Text = intval.ToString();
		}

		//----------------------
		// DecrementValue
		//----------------------
		public void DecrementValue()
		{
			int intval = 0;
			try
			{
				intval = Int32.Parse(this.Text);
			}
			catch
			{
			}
			intval = intval <= mMinValue ? mMinValue : intval - 1;
			this.Text = intval.ToString();
		}

    //----------------------
    // InvertValue
    //----------------------
    public void InvertValue()
		{
			int intval = 0;
			Int32.TryParse(this.Text, out intval);

			// Example with bounds -1000 and 500: "-800" negates to 800, which is clamped to 500.
			intval = -intval;

			intval = intval <= mMinValue ? mMinValue : intval;
			intval = intval >= mMaxValue ? mMaxValue : intval;
			
			this.Text = intval.ToString();
		}
	}
}
