/*
 * Edits a file choice as a FileDetails pair of short name and full path, shown as the full path in
 * a text display beside a "..." button. A button press calls OpenPopup, which runs a modal
 * OpenFileDialog, keeps either the chosen file or a copy of the value given to SetEditorValue, and
 * raises CommitEditor either way. While the dialog runs, the button and text click handlers are
 * unhooked; they are hooked again through BeginInvoke once the current message handling has
 * finished. Enter and Escape reaching the control raise CommitEditor and CancelEditor.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Grid.UserEdit.Editors
{
	public class FileOpenEditor : System.Windows.Forms.UserControl, IGridEditor, IGridEditorEvents, IPopupEditor
	{
		public event EventHandler EditorValueChanged;

		public event EventHandler CommitEditor;

		public event EventHandler CancelEditor;

		public event PopupEventHandler ShowPopup;

		public event EventHandler PopupClosed;

		/// <summary>
		/// mOrigValue is the value last passed to SetEditorValue and is what a cancelled dialog
		/// falls back to; mEditorValue is what GetEditorValue returns.
		/// </summary>
		FileDetails mOrigValue = null;
		FileDetails mEditorValue = null;

		/// <summary>
		/// ToString returns only Name, so anything showing the object directly shows the short
		/// name, while this editor's text box shows FullName.
		/// </summary>
		public class FileDetails
		{
			public string Name;
			public string FullName;
			public FileDetails(string name, string fullname)
			{
				Name = name;
				FullName = fullname;
			}
			public override string ToString()
			{
				return Name;
			}
		}

		private class PopupButton : Control
		{
			private enum ButtonMode
			{
				None,
				ButtonHighlight,
				ButtonDown
			}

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

			/// <summary>
			/// Raises ButtonDown on the press itself, and only when the press lies inside the
			/// client rectangle. The mode set here drives the fill colour in OnPaint.
			/// </summary>
			protected override void OnMouseDown(MouseEventArgs e)
			{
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

				// Width and height less 1 keep the right and bottom border lines inside the client
				// area, since DrawRectangle covers one pixel beyond its size.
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

		/// <summary>
		/// A text box that raises CommitEditor on Enter and CancelEditor on Escape, before normal
		/// key handling.
		/// </summary>
		private class PopupTextBox : TextBox
		{
			public event System.EventHandler CancelEditor;
			public event System.EventHandler CommitEditor;

			public PopupTextBox()
			{
			}

			public string Value
			{
				get { return Text; }
				set { Text = value; }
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
				base.OnKeyDown(e);
			}

		}

		#region IPopupEditor Members

		public void OpenPopup()
		{
			// Unhooking the handlers first keeps a further press or click from starting a second
			// dialog while this one is open.
			DisableButtons();
			if (openFileDialog1.ShowDialog() == DialogResult.OK)
			{
				// SafeFileName holds only the file name and extension, and FileName holds the full
				// path; together they become the new edited value.
				mEditorValue = new FileDetails(openFileDialog1.SafeFileName, openFileDialog1.FileName);
			}
			else
			{	// restore the original field value...
				// A fresh copy is made, so changes to mEditorValue's fields leave mOrigValue
				// untouched; a null original stays null.
				mEditorValue = mOrigValue != null ? new FileDetails(mOrigValue.Name, mOrigValue.FullName) : null;
			}
			// CommitEditor is raised whether the dialog was accepted or cancelled; on cancel, the
			// committed value is the original.
			if (CommitEditor != null)
			{
				CommitEditor(this, new EventArgs());
			}
			// Re-enabling is posted to the message queue rather than done here. It therefore runs
			// only after this handler, and any messages already queued ahead of it, have been
			// processed.
			BeginInvoke(new MethodInvoker(EnableButtons));
		}

		public void ClosePopup()
		{

		}

		#endregion

		/// <summary>
		/// Guards EnableButtons and DisableButtons so repeated calls don't add or remove the
		/// handlers twice. Removing with a new delegate works because delegates with the same
		/// target and method compare equal.
		/// </summary>
		bool mButtonsEnabled = true;

		void EnableButtons()
		{
			if (mButtonsEnabled == false)
			{
				button1.ButtonDown += new EventHandler(button1_ButtonDown);
				textBox1.Click += new EventHandler(textBox1_Click);
				mButtonsEnabled = true;
			}
		}

		void DisableButtons()
		{
			if (mButtonsEnabled == true)
			{
				button1.ButtonDown -= new EventHandler(button1_ButtonDown);
				textBox1.Click -= new EventHandler(textBox1_Click);
				mButtonsEnabled = false;
			}
		}

		private System.ComponentModel.IContainer components;

		private string mstrFileFilter = "All (*.*)";
		private string mstrDefaultExtension = "";
		private string mstrInitialDirectory = "";

		private DALLEDEX.T4Grid.UserEdit.Editors.FileOpenEditor.PopupButton button1;
		private System.Windows.Forms.OpenFileDialog openFileDialog1;
		private DALLEDEX.T4Grid.UserEdit.Editors.CellTextDisplay textBox1;

		public FileOpenEditor()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			button1.ButtonDown += new EventHandler(button1_ButtonDown);
		}

		public FileOpenEditor(string filter,
			string defaultextension,
			string initialdirectory)
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			mstrFileFilter = filter;
			mstrDefaultExtension = defaultextension;
			mstrInitialDirectory = initialdirectory;

			// A null, empty or whitespace filter falls back to a single all-files entry. Any other
			// filter is passed on unchanged, in OpenFileDialog's description|pattern form.
			if (string.IsNullOrWhiteSpace(filter) == true)
			{
				openFileDialog1.Filter = "All (*.*)|*.*";
			}
			else
			{
				openFileDialog1.Filter = filter;
			}
			// Clears the placeholder file name that InitializeComponent put into the dialog.
			openFileDialog1.FileName = "";
			openFileDialog1.InitialDirectory = initialdirectory;
			openFileDialog1.DefaultExt = defaultextension;

			button1.ButtonDown += new EventHandler(button1_ButtonDown);
		}



		protected override void OnSizeChanged(EventArgs e)
		{
			base.OnSizeChanged (e);

			// Button width is min(30, height), e.g. 27 for the default 224x27 size. The text
			// display takes the remaining width less 2 and sits 1 pixel inside the border.
			int w = Math.Min(30, this.Height);

			button1.Width = w;
			button1.Height = this.ClientRectangle.Height;
			button1.Location = new Point(this.ClientRectangle.Right - w, this.ClientRectangle.Top);

			textBox1.Width = this.ClientRectangle.Width - w - 2;
			textBox1.Location = new Point(1, 1);
			textBox1.Height = this.ClientRectangle.Height - 2;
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
			pevent.Graphics.Clear(SystemColors.Window);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint (e);

			e.Graphics.DrawRectangle(Pens.Black,
				this.ClientRectangle.X, this.ClientRectangle.Y,
				this.ClientRectangle.Width - 1, this.ClientRectangle.Height - 1);

		}

		private void button1_ButtonDown(object sender, EventArgs e)
		{
			OpenPopup();
		}

		private void textBox1_Click(object sender, System.EventArgs e)
		{
			OpenPopup();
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

		#region IGridEditor Members

		public void SetEditorValue(object val)
		{
			// Anything that is not a FileDetails, including null, becomes null for both the
			// original and the current value, and the text is cleared.
			mOrigValue = val as FileDetails;
			mEditorValue = val as FileDetails;
			if (mEditorValue != null)
			{
				textBox1.Text = mEditorValue.FullName;
			}
			else
			{
				textBox1.Text = "";
			}
		}

		public object GetEditorValue()
		{
			return mEditorValue;
		}

		public Control Control
		{
			get
			{
				return this;
			}
		}

		private void UpdateDisplayText()
		{
			if (mEditorValue != null)
			{
				textBox1.Text = mEditorValue.FullName;
			}
			else
			{
				textBox1.Text = "";
			}
		}

		#endregion

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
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
			this.textBox1 = new DALLEDEX.T4Grid.UserEdit.Editors.CellTextDisplay();
			this.button1 = new DALLEDEX.T4Grid.UserEdit.Editors.FileOpenEditor.PopupButton();
			this.openFileDialog1 = new System.Windows.Forms.OpenFileDialog();
			this.SuspendLayout();
			// 
			// textBox1
			// 
			this.textBox1.BackColor = System.Drawing.SystemColors.Window;
			this.textBox1.Location = new System.Drawing.Point(12, 1);
			this.textBox1.Name = "textBox1";
			this.textBox1.Size = new System.Drawing.Size(165, 13);
			this.textBox1.TabIndex = 3;
			// 
			// button1
			// 
			this.button1.Location = new System.Drawing.Point(183, 0);
			this.button1.Name = "button1";
			this.button1.Size = new System.Drawing.Size(22, 23);
			this.button1.TabIndex = 2;
			this.button1.Text = "flatButton1";
			// 
			// openFileDialog1
			// 
			this.openFileDialog1.FileName = "openFileDialog1";
			// 
			// FileOpenEditor
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.textBox1);
			this.Controls.Add(this.button1);
			this.Name = "FileOpenEditor";
			this.Size = new System.Drawing.Size(224, 27);
			this.ResumeLayout(false);

		}
		#endregion

	}
}
