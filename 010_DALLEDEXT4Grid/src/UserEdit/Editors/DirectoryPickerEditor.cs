/*
 * A grid cell editor for choosing a folder path: it shows the current value in a display cell with
 * a "..." button beside it. Clicking either control opens a folder browser dialog that starts at
 * the current value. Choosing OK stores the selected path and raises CommitEditor. The grid passes
 * the starting value in through SetEditorValue, reads the result back through GetEditorValue, and
 * hosts this control through the Control property.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
namespace DALLEDEX.T4Grid.UserEdit.Editors {
	public class DirectoryPickerEditor : System.Windows.Forms.UserControl, IGridEditor, IGridEditorEvents, IPopupEditor {
		private PopupButton button1;
		private CellTextDisplay textBox1;
		private System.ComponentModel.IContainer? components = null;

		private string mOrigValue;
		/// <summary>
		/// Working value returned by GetEditorValue; mOrigValue keeps the value passed to
		/// SetEditorValue.
		/// </summary>
		private string mEditorValue;

		public event EventHandler? EditorValueChanged;
		public event EventHandler? CommitEditor;
		public event EventHandler? CancelEditor;
		public event PopupEventHandler? ShowPopup;
		public event EventHandler? PopupClosed;

		/// <summary>
		/// Only an OK result replaces the value and commits; cancelling the dialog leaves the value
		/// unchanged and raises no event.
		/// </summary>
		public void OpenPopup() {
			DialogResult result = DialogResult.Cancel;

			using (FolderBrowserDialog folder = new FolderBrowserDialog()) {
				folder.SelectedPath = mEditorValue;
				result = folder.ShowDialog();
				if (result == DialogResult.OK) {
					mEditorValue = folder.SelectedPath;
				}
			}

			// The commit is raised after the using block has disposed the dialog, so handlers run
			// with no dialog open.
			if (result == DialogResult.OK) {
				if (CommitEditor != null) {
					CommitEditor.Invoke(this, new EventArgs());
				}
			}
		}

		public void ClosePopup() { }

		public DirectoryPickerEditor() {
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			// The button reacts on mouse press, through its ButtonDown event, while the text
			// display reacts on a full click.
			button1.ButtonDown += (s, e) => OpenPopup();
			textBox1.Click += (s, e) => OpenPopup();
		}

		protected override void OnSizeChanged(EventArgs e) {
			base.OnSizeChanged(e);
			// Button width is 30 pixels, or less if the control is shorter: Height 20 gives a 20
			// px wide button, Height 42 gives 30. The text takes the remaining width minus 2 px
			// and sits 1 px inside the border drawn in OnPaint.
			int btnsize = Math.Min(30, Height);
			button1.Width = btnsize;
			button1.Height = ClientRectangle.Height;
			button1.Location = new Point(ClientRectangle.Right - btnsize,ClientRectangle.Top);
			textBox1.Width = ClientRectangle.Width - btnsize - 2;
			textBox1.Location = new Point(1,1);
			textBox1.Height = ClientRectangle.Height - 2;
		}

		protected override void OnKeyDown(KeyEventArgs e) {
			// KeyData includes modifiers, so only a bare Enter or Escape matches; the key is still
			// passed on to the base handler.
			if (e.KeyData == Keys.Enter) {
				CommitEditor?.Invoke(this, EventArgs.Empty);
			} else if (e.KeyData == Keys.Escape) {
				CancelEditor?.Invoke(this,EventArgs.Empty);
			}
			base.OnKeyDown(e);
		}

		protected override void OnPaint(PaintEventArgs e) {
			base.OnPaint(e);
			// One is subtracted so the right and bottom edges fall inside the client area.
			e.Graphics.DrawRectangle(Pens.Black, ClientRectangle.X, ClientRectangle.Y,ClientRectangle.Width - 1,ClientRectangle.Height - 1);
		}

		#region IGridEditor Members

		public object GetEditorValue() {
			return mEditorValue;
		}

		public void SetEditorValue(object? val) {
			// Null and non-string values become an empty string; the original and working values
			// are both reset, so a new edit starts unchanged.
			if (val is string) {
				mOrigValue = val as string;
				mEditorValue = mOrigValue;
			} else {
				mOrigValue = "";
				mEditorValue = mOrigValue;
			}
			textBox1.Text = mEditorValue;
		}

		public Control Control { get { return this; } }
		#endregion

		protected override void Dispose(bool disposing) {
			if (disposing && (components != null)) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Component Designer generated code

		private void InitializeComponent() {
			textBox1 = new CellTextDisplay();
			button1 = new PopupButton();
			SuspendLayout();
			// 
			// textBox1
			// 
			textBox1.BackColor = SystemColors.Window;
			textBox1.Location = new Point(18, 2);
			textBox1.Margin = new Padding(4, 5, 4, 5);
			textBox1.Name = "textBox1";
			textBox1.Size = new Size(248, 20);
			textBox1.TabIndex = 3;
			textBox1.TextAlignment = TextAlignment.GeneralMiddle;
			// 
			// button1
			// 
			button1.Location = new Point(274, 0);
			button1.Margin = new Padding(4, 5, 4, 5);
			button1.Name = "button1";
			button1.Size = new Size(33, 35);
			button1.TabIndex = 2;
			button1.Text = "flatButton1";
			// 
			// DirectoryPickerEditor
			// 
			AutoScaleDimensions = new SizeF(9F, 20F);
			AutoScaleMode = AutoScaleMode.Font;
			Controls.Add(textBox1);
			Controls.Add(button1);
			Margin = new Padding(4, 5, 4, 5);
			Name = "DirectoryPickerEditor";
			Size = new Size(336, 42);
			ResumeLayout(false);
		}

		#endregion

		public class FileDetails {
			public string Name;
			public string FullName;

			public FileDetails(string name, string fullname) {
				Name = name;
				FullName = fullname;
			}

			/// <summary>
			/// Returning Name makes list controls that display items through ToString show the
			/// short name, while FullName is kept alongside it.
			/// </summary>
			public override string ToString() {
				return Name;
			}
		}

		#region Utilities
		/// <summary>
		/// A drawn "..." button with three visual states (normal, highlighted, pressed) driven by
		/// mouse events.
		/// </summary>
		private class PopupButton : System.Windows.Forms.Control {
			private enum ButtonMode { None, ButtonHighlight, ButtonDown }
			private ButtonMode mButtonMode;

			public event EventHandler? ButtonDown;

			#region Control Events

			public PopupButton() {
			}

			protected override void OnMouseEnter(EventArgs e) {
				mButtonMode = ButtonMode.ButtonHighlight;
				Refresh();
			}

			protected override void OnMouseLeave(EventArgs e) {
				mButtonMode = ButtonMode.None;
				Refresh();
			}

			/// <summary>
			/// ButtonDown fires on the press itself, not on release, and only when the pointer is
			/// inside the client area.
			/// </summary>
			protected override void OnMouseDown(MouseEventArgs e) {
				if (ClientRectangle.Contains(e.X, e.Y)) {
					mButtonMode = ButtonMode.ButtonDown;
					if (ButtonDown != null) ButtonDown.Invoke(this, new EventArgs());
				} else {
					mButtonMode = ButtonMode.None;
				}
				Refresh();
				base.OnMouseDown(e);
			}

			protected override void OnMouseUp(MouseEventArgs e) {
				// On release the button returns to highlighted if the pointer is still over it,
				// otherwise to normal.
				if (ClientRectangle.Contains(e.X, e.Y)) {
					mButtonMode = ButtonMode.ButtonHighlight;
				} else {
					mButtonMode = ButtonMode.None;
				}
				Refresh();
				base.OnMouseUp(e);
			}

			protected override void OnPaint(PaintEventArgs e) {
				Pen bdr = Pens.Black;
				Brush bkbrsh = SystemBrushes.Control;
				switch (mButtonMode) {
					case ButtonMode.ButtonHighlight: bkbrsh = SystemBrushes.ControlLightLight; break;
					case ButtonMode.ButtonDown: bkbrsh = SystemBrushes.ControlDark; break;
					default: break;
				}
				e.Graphics.FillRectangle(bkbrsh, ClientRectangle);
				e.Graphics.DrawRectangle(bdr, ClientRectangle.X, ClientRectangle.Y, ClientRectangle.Width - 1, ClientRectangle.Height - 1);
				StringFormat sf = new StringFormat(StringFormat.GenericDefault);
				sf.Alignment = StringAlignment.Center;
				sf.LineAlignment = StringAlignment.Center;
				e.Graphics.DrawString("...", this.Font, Brushes.Black, ClientRectangle, sf);
				sf.Dispose();
			}
			#endregion
		}
		private class PopupTextBox : TextBox {

			public event EventHandler? CancelEditor;
			public event EventHandler? CommitEditor;

			public PopupTextBox() { }

			public string Value {
				get { return this.Text; }
				set { this.Text = value; }
			}

			/// <summary>
			/// Maps Enter to CommitEditor and Escape to CancelEditor, the same way the editor
			/// itself does, then lets the TextBox handle the key.
			/// </summary>
			protected override void OnKeyDown(KeyEventArgs e) {
				if (e.KeyData == Keys.Enter) {
					if (CommitEditor != null) CommitEditor.Invoke(this, new EventArgs());
				} else if (e.KeyData == Keys.Escape) {
					if (CancelEditor != null) CancelEditor.Invoke(this, new EventArgs());
				}
				base.OnKeyDown(e);
			}
		}
		#endregion
	}
}
