/*
 * Edits an int in an IntegerTextBox beside a SpinButton; the arrow keys, the two spin halves and
 * the mouse wheel all step the value through IncrementValue or DecrementValue. Text changes in the
 * box are re-raised as EditorValueChanged. The box's own commit and cancel events, like Enter and
 * Escape on this control, become CommitEditor and CancelEditor. The numeric range lives in the
 * box's MinValue and MaxValue and is exposed as a decimal Range.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Configuration.GridEditors;

namespace DALLEDEX.T4Grid.UserEdit.Editors
{
	public class IntegerEditor : System.Windows.Forms.UserControl, IGridEditor, IGridEditorEvents, DALLEDEX.T4Grid.Configuration.GridEditors.INumericEditor
	{
		public event EventHandler EditorValueChanged;

		public event EventHandler CancelEditor;

		public event EventHandler CommitEditor;

	
		private System.ComponentModel.Container components = null;

		private Controls.IntegerTextBox textBox1;
		private Controls.SpinButton button1;

		public IntegerEditor()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			// Set before TextChanged is hooked, so this initial value raises no
			// EditorValueChanged.
			textBox1.Value = 0;

			this.textBox1.TextChanged += new EventHandler(textBox1_TextChanged);
			textBox1.CancelEditor += new EventHandler(textBox1_CancelEditor);
			textBox1.CommitEditor += new EventHandler(textBox1_CommitEditor);
			button1.ButtonUp += new EventHandler(button1_ButtonUp);
			button1.ButtonDown += new EventHandler(button1_ButtonDown);
		}

		public int Value
		{
			get { return textBox1.Value; }
			set { textBox1.Value = value; }
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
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

		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			textBox1=new Controls.IntegerTextBox();
			button1=new Controls.SpinButton();
			SuspendLayout();

			// 
			// textBox1
			// 
			textBox1.Anchor = (((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Bottom) | AnchorStyles.Left) | AnchorStyles.Right)));
			textBox1.AutoSize = false;
			textBox1.BorderStyle = BorderStyle.None;
			textBox1.Location = new Point(2, 2);
			textBox1.Name = "textBox1";
			textBox1.Size = new Size(228, 32);
			textBox1.TabIndex = 0;
			textBox1.Text = "textBox1";

			// 
			// button1
			// 
			button1.Anchor = (((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Bottom) | AnchorStyles.Right))));
			button1.Location = new Point(230, 2);
			button1.Name = "button1";
			button1.Size = new Size(24, 22);
			button1.TabIndex = 1;
			button1.Text = "^";

			// 
			// IntegerEditor
			// 
			Controls.Add(button1);
			Controls.Add(textBox1);
			Name = "IntegerEditor";
			Size = new Size(258, 36);
			ResumeLayout(false);

		}
		#endregion

		protected override void OnSizeChanged(EventArgs e)
		{
			base.OnSizeChanged (e);

			// For example, the default 258x36 size gives a 30-wide button at x 228 and a text box
			// 226 wide and 34 high.
			int w = Math.Min(30, this.Height);

			button1.Width = w;
			button1.Height = this.ClientRectangle.Height;
			button1.Location = new Point(this.ClientRectangle.Right - w, this.ClientRectangle.Top);

			textBox1.Width = this.ClientRectangle.Width - w - 2;
			textBox1.Height = this.ClientRectangle.Height - 2;
			textBox1.Location = new Point(1, 1);
		}

		protected override bool IsInputKey(Keys keyData)
		{
			// Up and Down count as input keys, so they reach OnKeyDown for stepping instead of
			// moving focus.
			if (keyData == Keys.Up || keyData == Keys.Down)
			{
				return true;
			}
			return base.IsInputKey (keyData);
		}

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
			base.OnKeyDown (e);
		}

		protected override void OnPaintBackground(PaintEventArgs pevent)
		{
			pevent.Graphics.Clear(SystemColors.Window);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint (e);

			e.Graphics.DrawRectangle(Pens.Black,
				this.ClientRectangle.X, this.ClientRectangle.Y,
				this.ClientRectangle.Width - 1, this.ClientRectangle.Height - 1);
		}

		#region IGridEditor Members

		public Control Control
		{
			get
			{
				return this;
			}
		}

		public void SetEditorValue(object val)
		{
			// Parses val's text. Any failure, such as null, "12.5", "abc" or a number beyond int's
			// range, is caught and gives 0, while "12" gives 12.
			int v = 0;
			try
			{
				v = int.Parse(val.ToString());
			}
			catch {}

			textBox1.Value = v;
		}

		public object GetEditorValue()
		{
			return textBox1.Value;
		}

		#endregion

		protected override void WndProc( ref Message m )
		{
			if (m.Msg == DALLEDEX.T4Grid.WinAPI.Messages.WM_MOUSEWHEEL)
			{	// WM_MOUSEWHEEL
				// The wheel delta is the high word of WParam: a positive value, as from rolling
				// away from the user, increments, and anything else decrements. Going through long
				// lets a 64-bit IntPtr narrow to int where IntPtr's own int conversion could
				// overflow. Wheel messages are not passed to the base procedure.
				if (DALLEDEX.T4Grid.WinAPI.Util.HiWord((int)(long)m.WParam) > 0)
				{
					textBox1.IncrementValue();
				}
				else
				{
					textBox1.DecrementValue();
				}
			}
			else
			{
				base.WndProc(ref m);
			}
		}


		#region event handlers
		private void button1_ButtonUp(object sender, EventArgs e)
		{
			textBox1.IncrementValue();
		}

		private void button1_ButtonDown(object sender, EventArgs e)
		{
			textBox1.DecrementValue();
		}

		private void textBox1_TextChanged(object sender, System.EventArgs e)
		{
			if (EditorValueChanged != null)
			{
				EditorValueChanged(this, new EventArgs());
			}
		}

		private void textBox1_CancelEditor(object sender, System.EventArgs e)
		{
			if (CancelEditor != null)
			{
				CancelEditor(this, new EventArgs());
			}
		}

		private void textBox1_CommitEditor(object sender, System.EventArgs e)
		{
			if (CommitEditor != null)
			{
				CommitEditor(this, new EventArgs());
			}
		}
		#endregion

		#region INumericEditor Members

		public DALLEDEX.T4Grid.Types.Range<decimal> ValueRange
		{
			get
			{
				return new DALLEDEX.T4Grid.Types.Range<decimal>(
					new decimal(textBox1.MinValue),
					new decimal(textBox1.MaxValue));
			}
			set
			{
				// Clamps the decimal bounds to int's range before casting, and the cast drops any
				// fraction; e.g. a Start of -1e12 becomes int.MinValue and an End of 10.7 becomes
				// 10.
				textBox1.MinValue = (int)Math.Max(new decimal(int.MinValue), value.Start);
				textBox1.MaxValue = (int)Math.Min(new decimal(int.MaxValue), value.End);
			}
		}

		/// <summary>
		/// Step and decimal places are fixed at 1 and 0 for integers, and both setters ignore the
		/// value given.
		/// </summary>
		public decimal Increment
		{
			get
			{
				return new decimal(1);
			}
			set
			{
				
			}
		}

		public int DisplayDecimals
		{
			get
			{
				return 0;
			}
			set
			{
				
			}
		}

		#endregion
	}
}
