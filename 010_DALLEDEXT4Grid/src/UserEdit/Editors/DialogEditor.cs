/*
 * Shows a value as read-only label text beside a "..." button, and turns a press of that button
 * into a request to cancel the edit followed by a call to a caller-supplied callback.
 * SetEditorValue stores the object and shows its text, and GetEditorValue hands the stored object
 * back unchanged. Enter and Escape reaching the control raise CommitEditor and CancelEditor. The
 * nested PopupButton tracks the mouse state for painting and raises ButtonDown on a press, which
 * both constructors wire to button1_ButtonDown.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Grid.UserEdit.Editors
{
	public class DialogEditor : System.Windows.Forms.UserControl, IGridEditor, IGridEditorEvents
	{
		private PopupButton button1;
		private Label editorLabel;

		/// <summary>
		/// Invoked with mCallbackArg on each button press. The parameterless constructor leaves it
		/// null, so a press then only raises CancelEditor.
		/// </summary>
		private DialogEditorCallback mCallback;
		private object mCallbackArg;

		private System.ComponentModel.Container components = null;

		public DialogEditor()
		{
			InitializeComponent();

			button1.ButtonDown += button1_ButtonDown;
		}

		public DialogEditor(DialogEditorCallback callback)
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			mCallback = callback;

			button1.ButtonDown += button1_ButtonDown;
		}

		/// <summary>
		/// Passed as-is to the callback and read at press time, so setting it any time before the
		/// press is enough.
		/// </summary>
		public object CallbackArg
		{
			get { return mCallbackArg; }
			set { mCallbackArg = value; }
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
			editorLabel = new Label();
			button1 = new PopupButton();
			SuspendLayout();

			// 
			// editorLabel
			// 
			editorLabel.Anchor = (((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Bottom) | AnchorStyles.Left) | AnchorStyles.Right)));
			editorLabel.BackColor = SystemColors.Window;
			editorLabel.Location = new Point(2, 2);
			editorLabel.Name = "editorLabel";
			editorLabel.Size = new Size(228, 32);
			editorLabel.TabIndex = 0;
			editorLabel.Text = "editorLabel";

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
			// DialogEditor
			// 
			Controls.Add(button1);
			Controls.Add(editorLabel);
			Name = "DialogEditor";
			Size = new Size(258, 36);
			ResumeLayout(false);

		}
		#endregion

		#region IGridEditor Members

		public Control Control
		{
			get
			{
				return this;
			}
		}

		object mEditorValue;

		public void SetEditorValue(object val)
		{
			// A null value is stored, but the label keeps whatever text it showed before.
			mEditorValue = val;

			if (mEditorValue != null)
			{
				editorLabel.Text = val.ToString();
			}
		}

		public object GetEditorValue()
		{
			return mEditorValue;
		}

		public event EventHandler EditorValueChanged;

		public event EventHandler CommitEditor;

		public event EventHandler CancelEditor;

		protected override void OnSizeChanged(EventArgs e)
		{
			base.OnSizeChanged (e);

			// Button width is the smaller of 30 and the control height, e.g. height 20 gives a
			// 20-pixel square button and height 36 gives 30. The label fills the rest minus a
			// 2-pixel gap, so width 258 leaves it 226 wide.
			int w = Math.Min(30, this.Height);


			button1.Width = w;
			button1.Height = this.ClientRectangle.Height;
			button1.Location = new Point(this.ClientRectangle.Right - w, this.ClientRectangle.Top);

			editorLabel.Width = this.ClientRectangle.Width - w - 2;
			editorLabel.Location = new Point(1, 1);

		}

		protected override bool IsInputKey(Keys keyData)
		{
			return base.IsInputKey (keyData);
		}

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
			base.OnKeyDown (e);
		}

		protected override void OnPaintBackground(PaintEventArgs pevent)
		{
			// Clears the whole client area to the window colour without calling the base, before
			// OnPaint draws the border.
			pevent.Graphics.Clear(SystemColors.Window);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint (e);

			// Width and height are reduced by 1 because DrawRectangle covers one pixel beyond its
			// size; this keeps the right and bottom edges inside the client area.
			e.Graphics.DrawRectangle(Pens.Black,
				this.ClientRectangle.X, this.ClientRectangle.Y,
				this.ClientRectangle.Width - 1, this.ClientRectangle.Height - 1);
		}

		#endregion

		#region PopupButton
		private class PopupButton : Control
		{
			private enum ButtonMode
			{
				None,
				ButtonHighlight,
				ButtonDown
			}

			/// <summary>
			/// None, ButtonHighlight (hover) and ButtonDown (pressed) pick the fill in OnPaint;
			/// each mouse handler sets the mode and then calls Refresh to repaint at once.
			/// </summary>
			private ButtonMode mButtonMode = ButtonMode.None;

			public event EventHandler ButtonDown;

			public PopupButton() : base()
			{

			}

			protected override void OnMouseEnter(EventArgs e)
			{
				mButtonMode = ButtonMode.ButtonHighlight;
				this.Refresh();
			}

			protected override void OnMouseLeave(EventArgs e)
			{
				mButtonMode = ButtonMode.None;
				this.Refresh();
			}

			protected override void OnMouseDown(MouseEventArgs e)
			{
				// ButtonDown fires on the press itself, not on release, and only when the press
				// lies inside the client rectangle.
				if (this.ClientRectangle.Contains( e.X, e.Y ))
				{
					mButtonMode = ButtonMode.ButtonDown;
					if (this.ButtonDown != null)
					{
						this.ButtonDown(this, new EventArgs());
					}
				}
				else
				{
					mButtonMode = ButtonMode.None;
				}
				this.Refresh();

				base.OnMouseDown (e);
			}

			protected override void OnMouseUp(MouseEventArgs e)
			{
				// On release, the pointer position decides whether the button returns to the hover
				// look or to normal.
				if (this.ClientRectangle.Contains( e.X, e.Y ))
				{
					mButtonMode = ButtonMode.ButtonHighlight;
				}
				else
				{
					mButtonMode = ButtonMode.None;
				}
				this.Refresh();

				base.OnMouseUp (e);
			}

			protected override void OnPaint(PaintEventArgs e)
			{
				Pen borderPen = Pens.Black;
				Brush bg = SystemBrushes.Control;
				switch (mButtonMode)
				{
					case ButtonMode.ButtonHighlight:
						bg = SystemBrushes.ControlLightLight;
						break;

					case ButtonMode.ButtonDown:
						bg = SystemBrushes.ControlDark;
						break;
				}

				e.Graphics.FillRectangle(bg, this.ClientRectangle);

				e.Graphics.DrawRectangle(borderPen,
					this.ClientRectangle.X, this.ClientRectangle.Y,
					this.ClientRectangle.Width - 1, this.ClientRectangle.Height - 1);

				StringFormat fmt = new StringFormat(StringFormat.GenericDefault);
				fmt.Alignment = StringAlignment.Center;
				fmt.LineAlignment = StringAlignment.Center;


				e.Graphics.DrawString(
					"...",
					this.Font,
					Brushes.Black,
					this.ClientRectangle,
					fmt
					);

				fmt.Dispose();
			}
		}
		#endregion

		private void button1_ButtonDown(object sender, EventArgs e)
		{
			// CancelEditor is raised before the callback, so listeners see the edit cancelled
			// before the callback starts its own work.
			if (CancelEditor != null)
			{
				CancelEditor(this, new EventArgs());
			}
			if (mCallback != null)
			{
				mCallback.Invoke(mCallbackArg);
			}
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

		public delegate void DialogEditorCallback(object info);

		/// <summary>
		/// Reads and writes the label text only: setting it does not change the object
		/// GetEditorValue returns, and getting it yields a string even when the stored value is
		/// another type.
		/// </summary>
		public object Value
		{
			get { return editorLabel.Text; }
			set { editorLabel.Text = value.ToString(); }
		}
	}
}
