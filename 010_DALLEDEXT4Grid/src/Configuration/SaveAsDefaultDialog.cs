/*
 * Borderless, topmost dialog asking whether to save settings as the default. Save closes it with
 * OK and Cancel closes it with Cancel. Dragging the bordered panel moves the whole form.
 */
using DALLEDEX.T4Grid.Controls;

namespace DALLEDEX.T4Grid.Configuration
{
	using System;
	using System.Drawing;
	using System.Windows.Forms;

	internal class SaveAsDefaultDialog : Form
	{
		/// <summary>
		/// Screen point where the current panel drag began; Point.Empty means no drag is active.
		/// </summary>
		private Point mBaseLoc;
		private Point mFormOffset;
		private System.ComponentModel.IContainer components;
		private FlatButton ConfirmSaveButton;
		private FlatButton CancelSaveButton;
		private Panel panel1;
		public Label PromptLabel;

		public SaveAsDefaultDialog()
		{
			InitializeComponent();
			AutoScaleMode = AutoScaleMode.None;
			ControlBox = false;
			MinimizeBox = false;
			MaximizeBox = false;
			ShowInTaskbar = false;
			TopMost = true;
			Text = "";
		}

		private void panel1_MouseDown( object sender, MouseEventArgs e )
		{
			mBaseLoc = panel1.PointToScreen( e.Location );
			// Cursor offset from the form's origin, kept so the grabbed spot stays under the
			// cursor.
			mFormOffset = new Point( mBaseLoc.X - Location.X, mBaseLoc.Y - Location.Y );
		}

		private void panel1_MouseMove( object sender, MouseEventArgs e )
		{
			if ( !mBaseLoc.IsEmpty )
			{
				Point p = panel1.PointToScreen( e.Location );
				// Example: form at (100,100) pressed at screen (130,110) gives offset (30,10);
				// moving to (200,150) places the form at (170,140).
				Point loc = new Point( p.X - mFormOffset.X, p.Y - mFormOffset.Y );
				Location = loc;
			}
		}

		private void panel1_MouseUp( object sender, MouseEventArgs e )
		{
			mBaseLoc = Point.Empty;
		}

		private void ConfirmSaveButton_Click( object sender, EventArgs e )
		{
			// Callers see OK when the user confirms.
			DialogResult = DialogResult.OK;
			Close();
		}

		private void CancelSaveButton_Click( object sender, EventArgs e )
		{
			DialogResult = DialogResult.Cancel;
			Close();
		}
		protected override void Dispose( bool disposing )
		{
			if ( disposing && ( components != null ) )
			{
				components.Dispose();
			}
			base.Dispose( disposing );
		}

		private void InitializeComponent()
		{
			ConfirmSaveButton = new FlatButton();
			CancelSaveButton = new FlatButton();
			PromptLabel = new Label();
			panel1 = new Panel();
			panel1.SuspendLayout();
			SuspendLayout();
			//
			// ConfirmSaveButton
			//
			ConfirmSaveButton.DialogResult = DialogResult.Yes;
			ConfirmSaveButton.Location = new Point( 76, 31 );
			ConfirmSaveButton.Name = "ConfirmSaveButton";
			ConfirmSaveButton.Size = new Size( 75, 23 );
			ConfirmSaveButton.TabIndex = 0;
			ConfirmSaveButton.Text = "Save";
			ConfirmSaveButton.UseVisualStyleBackColor = true;
			ConfirmSaveButton.Click += new EventHandler( ConfirmSaveButton_Click );
			//
			// CancelSaveButton
			//
			CancelSaveButton.DialogResult = DialogResult.Cancel;
			CancelSaveButton.Location = new Point( 157, 31 );
			CancelSaveButton.Name = "CancelSaveButton";
			CancelSaveButton.Size = new Size( 75, 23 );
			CancelSaveButton.TabIndex = 1;
			CancelSaveButton.Text = "Cancel";
			CancelSaveButton.UseVisualStyleBackColor = true;
			CancelSaveButton.Click += new EventHandler( CancelSaveButton_Click );
			//
			// PromptLabel
			//
			PromptLabel.Dock = DockStyle.Top;
			PromptLabel.Location = new Point( 0, 0 );
			PromptLabel.Name = "PromptLabel";
			PromptLabel.Size = new Size( 308, 28 );
			PromptLabel.TabIndex = 2;
			PromptLabel.Text = "Save these settings as the default for Line?";
			PromptLabel.TextAlign = ContentAlignment.MiddleCenter;
			//
			// panel1
			//
			panel1.BorderStyle = BorderStyle.FixedSingle;
			panel1.Controls.Add( CancelSaveButton );
			panel1.Controls.Add( PromptLabel );
			panel1.Controls.Add( ConfirmSaveButton );
			panel1.Location = new Point( 1, 1 );
			panel1.Name = "panel1";
			panel1.Size = new Size( 310, 69 );
			panel1.TabIndex = 3;
			panel1.MouseDown += new MouseEventHandler( panel1_MouseDown );
			panel1.MouseMove += new MouseEventHandler( panel1_MouseMove );
			panel1.MouseUp += new MouseEventHandler( panel1_MouseUp );
			//
			// SaveAsDefaultDialog
			//
			AcceptButton = ConfirmSaveButton;
			AutoScaleMode = AutoScaleMode.None;
			CancelButton = CancelSaveButton;
			ClientSize = new Size( 312, 71 );
			ControlBox = false;
			Controls.Add( panel1 );
			FormBorderStyle = FormBorderStyle.None;
			Name = "SaveAsDefaultDialog";
			ShowIcon = false;
			ShowInTaskbar = false;
			SizeGripStyle = SizeGripStyle.Hide;
			StartPosition = FormStartPosition.Manual;
			Text = "SaveAsDefaultDialog";
			panel1.ResumeLayout( false );
			ResumeLayout( false );
		}

	}
}
