/*
 * A borderless popup that edits an enum value as a set of flags in a checked list, with Ok and
 * Cancel buttons. SetValue fills the list with the enum's members whose value is above zero,
 * stores the enum type in the list's Tag and checks every member fully contained in the value.
 * GetValue ORs the checked members back together and converts the result to the type in Tag. The
 * buttons and the Enter and Escape keys record PopupResult and close the form, and each click in
 * the list raises ValueUpdated.
 */
using static DALLEDEX.T4Grid.T4Grid;
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;

using DALLEDEX.T4Grid.UserEdit.Editors;
using DALLEDEX.T4Grid.UserEdit;


namespace DALLEDEX.T4Grid.Configuration.GridEditors
{
	/// <summary>
	/// Summary description for FlagsEnumEditorPopupForm.
	/// </summary>
	internal class FlagsEnumEditorPopupForm : System.Windows.Forms.Form , IComboStyleEditor, IPopupEditorForm
	{
        #region Private Fields

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.CheckedListBox checkedListBox1;
        private System.Windows.Forms.Panel panel1;
        private DALLEDEX.T4Grid.Controls.FlatButton CancelDialogButton;
        private DALLEDEX.T4Grid.Controls.FlatButton AcceptDialogButton;

        #endregion

        #region Event

        
        [Category("Action")]
        [Description("Fires after the user has changed the value")]
		public event EventHandler ValueUpdated;


        #endregion

        /// <summary>
        /// Starts false, and while false WndProc passes every message straight to the base.
        /// </summary>
        bool mSizeable = false;
        const int GripSize = 9;

        const int HTCAPTION = 2;
        const int HTLEFT = 10;
        const int HTRIGHT = 11;
        const int HTTOP = 12;
        const int HTTOPLEFT = 13;
        const int HTTOPRIGHT = 14;
        const int HTBOTTOM = 15;
        const int HTBOTTOMLEFT = 16;
        const int HTBOTTOMRIGHT = 17;
        const int WM_NCHITTEST = 0x84;
        protected override void WndProc(ref Message m)
        {

            if (mSizeable)
            {
                if (m.Msg == 0x84)  // Trap WM_NCHITTEST
                {
                    // The message carries the cursor in screen coordinates, so it is converted to
                    // client coordinates before testing a 5-pixel border band. Corners are tested
                    // before edges so they win: on a 200x100 form, (2, 2) reports top-left, (198,
                    // 2) top-right and (100, 2) top.
                    Point pos = new Point(m.LParam.ToInt32());
                    pos = this.PointToClient(pos);
                    if (pos.X < 5 && pos.Y < 5)
                    {
                        m.Result = (IntPtr)HTTOPLEFT;
                        return;
                    }

                    if (pos.X > this.Width - 5 && pos.Y < 5)
                    {
                        m.Result = (IntPtr)HTTOPRIGHT;
                        return;
                    }

                    if (pos.Y < 5)
                    {
                        m.Result = (IntPtr)HTTOP;
                        return;
                    }


                    if (pos.X < 5 && pos.Y > this.Height - 5)
                    {
                        m.Result = (IntPtr)HTBOTTOMLEFT;
                        return;
                    }

                    if (pos.X > this.Width - 5 && pos.Y > this.Height - 5)
                    {
                        m.Result = (IntPtr)HTBOTTOMRIGHT;
                        return;
                    }

                    if (pos.Y > this.Height - 5)
                    {
                        m.Result = (IntPtr)HTBOTTOM;
                        return;
                    }

                    if (pos.X < 5)
                    {
                        m.Result = (IntPtr)HTLEFT;
                        return;
                    }

                    if (pos.X > this.Width - 5)
                    {
                        m.Result = (IntPtr)HTRIGHT;
                        return;
                    }

                    // Points outside the border band fall through to the default handling.
                    base.WndProc(ref m);
                    return;
                }

                // For message 0x85, the default handling runs first and a 9-pixel size grip is
                // then drawn in the bottom-right corner of the client area.
                if (m.Msg == 0x85)
                {
                    base.WndProc(ref m);
                    Rectangle rc = new Rectangle(ClientRectangle.Right - 9 - 1, ClientRectangle.Bottom - 9, 9, 9);
                    ControlPaint.DrawSizeGrip(CreateGraphics(), this.BackColor, rc);
                    return;
                }

                base.WndProc(ref m);
                return;
            }

            base.WndProc(ref m);
        }

        public FlagsEnumEditorPopupForm()
		{
            // User painting and double buffering are enabled before the designer code runs. The
            // theme colors and font are applied afterwards, replacing the font InitializeComponent
            // set.
            this.SetStyle(
                ControlStyles.UserPaint |
                ControlStyles.OptimizedDoubleBuffer |
                ControlStyles.AllPaintingInWmPaint,
                true);

            this.DoubleBuffered = true;

			InitializeComponent();

            this.checkedListBox1.BackColor = EditorThemeStyles.EditorBackColor;
            this.checkedListBox1.ForeColor = EditorThemeStyles.EditorTextColor;

            this.checkedListBox1.Font = new Font(EditorThemeStyles.EditorFontFamily, EditorThemeStyles.EditorFontSize, EditorThemeStyles.EditorFontStyle);
        }

        #region IPopupEditorForm Members

        /// <summary>
        /// Holds its default value until a button or key handler records Accepted or Cancel.
        /// </summary>
        PopupResult mResult;
        
        public PopupResult PopupResult
        {
            get { return this.mResult; }
        }

        public object GetValue()
        {
            // Example: with members 1 and 4 checked the result is 5, converted by Enum.ToObject to
            // the type in Tag; with nothing checked it is the zero value. The int cast requires
            // members whose boxed value unboxes as int.
            int iVal = 0;

            foreach (EnumValue ev in this.checkedListBox1.CheckedItems)
            {
                iVal |= (int)ev.Value;
            }

            return Enum.ToObject(this.checkedListBox1.Tag as Type, iVal);
        }

        public void SetValue(object val)
        {
            // A null or non-enum value empties the list and returns without touching Tag, so the
            // type from an earlier call stays there.
            if (val == null || !val.GetType().IsEnum)
            {
                this.checkedListBox1.Items.Clear();
                Tracing.ErrorTrace("FlagEnumEditorPopupForm.SetValue(), val is null or not a valid enum type: [{0}]", val);             
                return;
            }          

            this.checkedListBox1.BeginUpdate();
            
            try
            {
                EnumValue[] vals = ConfigUtil.GetEnumValues(val.GetType());

                if (this.checkedListBox1.Tag == null || !val.GetType().Equals(this.checkedListBox1.Tag.GetType()))
                {
                    this.checkedListBox1.Items.Clear();

                    // Members with a value of zero or less are left out, so a zero "none" member
                    // never gets a checkbox.
                    foreach (EnumValue ev in vals)
                    {
                        if ((int)ev.Value > 0)
                        {
                            this.checkedListBox1.Items.Add(ev);
                        }
                    }

                    this.checkedListBox1.Tag = val.GetType();
                }
                
                // Runs inside BeginUpdate so the list redraws once. The finally block keeps
                // EndUpdate paired with it even when an error is traced and rethrown.
                this.RefreshCheckListValues(val);
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("FlagEnumEditorPopupForm.SetValue(), Error: {0}", e);
                throw e;
            }
            finally
            {           
                this.checkedListBox1.EndUpdate();
            }
        }


        public bool ContainsExPoint(Point pt)
        {
            return false;
        }

        #endregion

        private void checkedListBox1_Click(object sender, EventArgs e)
		{
			if(this.ValueUpdated != null)
			{
				this.ValueUpdated(this, EventArgs.Empty);
			}
		}

		/// <summary>
		/// Draws a one-pixel black frame just inside the client area. The form's one-pixel Padding
		/// keeps the docked list and button panel off that frame.
		/// </summary>
		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint (e);

			e.Graphics.DrawRectangle(Pens.Black, new Rectangle(this.ClientRectangle.X, this.ClientRectangle.Y, 
				this.ClientRectangle.Width - 1, this.ClientRectangle.Height - 1));
		}

		/// <summary>
		/// A boxed enum does not match the int pattern, so for enum values every item is first
		/// unchecked, and a value of zero then leaves them all clear.
		/// </summary>
		private void RefreshCheckListValues(object val)
		{
			if(!(val is int))
			{
				for(int i = 0; i < checkedListBox1.Items.Count; i++)
				{
					this.checkedListBox1.SetItemChecked(i, false);
				}
			}

			if((int)val != 0)
			{
				for(int i = 0; i < checkedListBox1.Items.Count; i++)
				{
                    EnumValue ev = checkedListBox1.Items[i] as EnumValue;

					if (ev != null)
                    {
                        // An item is checked only when all of its bits are in the value. Example:
                        // value 5 checks items 1 and 4, leaves 2 clear, and leaves a combined item
                        // 3 clear because 3 & 5 is 1.
                        if ((((int)ev.Value & (int)val)) == (int)ev.Value)
                        {
                            this.checkedListBox1.SetItemChecked(i, true);
                        }
                        else
                        {
                            this.checkedListBox1.SetItemChecked(i, false);
                        }
                    }
				}
			}
		}

		#region IComboStyleEditor Members

		public System.Drawing.Rectangle DropDownRect
		{
			get
			{
				return Rectangle.Empty;
			}
		}

		#endregion
      
        #region Event Handlers
        private void AcceptDialogButton_Click(object sender, System.EventArgs e)
        {
            this.mResult = PopupResult.Accepted;
            this.Close();
        }

        private void CancelDialogButton_Click(object sender, System.EventArgs e)
        {
            this.mResult = PopupResult.Cancel;
            this.Close();
        }

		/// <summary>
		/// KeyPreview is set in the designer code, so these keys reach the form even while the
		/// checked list has focus.
		/// </summary>
		private void FlagsEnumEditorPopupForm_KeyDown(object sender, KeyEventArgs e)
		{
			if(e.KeyCode == Keys.Escape)
			{
                this.mResult = PopupResult.Cancel;
                this.Close();
			}
			else if(e.KeyCode == Keys.Enter)
			{
                mResult = PopupResult.Accepted;
                this.Close();
			}
		}
	     
        #endregion     

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.checkedListBox1 = new System.Windows.Forms.CheckedListBox();
            this.panel1 = new System.Windows.Forms.Panel();
            this.CancelDialogButton = new DALLEDEX.T4Grid.Controls.FlatButton();
            this.AcceptDialogButton = new DALLEDEX.T4Grid.Controls.FlatButton();
            this.panel1.SuspendLayout();
            this.SuspendLayout();
            // 
            // checkedListBox1
            // 
            this.checkedListBox1.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.checkedListBox1.CheckOnClick = true;
            this.checkedListBox1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.checkedListBox1.Font = new System.Drawing.Font("Microsoft Sans Serif", 16.2F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.checkedListBox1.FormattingEnabled = true;
            this.checkedListBox1.IntegralHeight = false;
            this.checkedListBox1.Location = new System.Drawing.Point(1, 1);
            this.checkedListBox1.Name = "checkedListBox1";
            this.checkedListBox1.Size = new System.Drawing.Size(223, 258);
            this.checkedListBox1.TabIndex = 9;
            this.checkedListBox1.Click += new System.EventHandler(this.checkedListBox1_Click);
            // 
            // panel1
            // 
            this.panel1.BackColor = System.Drawing.SystemColors.ControlLight;
            this.panel1.Controls.Add(this.CancelDialogButton);
            this.panel1.Controls.Add(this.AcceptDialogButton);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panel1.Location = new System.Drawing.Point(1, 259);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(223, 22);
            this.panel1.TabIndex = 10;
            // 
            // CancelDialogButton
            // 
            this.CancelDialogButton.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.CancelDialogButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.CancelDialogButton.DrawCloseSymbol = false;
            this.CancelDialogButton.Location = new System.Drawing.Point(114, 3);
            this.CancelDialogButton.Name = "CancelDialogButton";
            this.CancelDialogButton.Size = new System.Drawing.Size(48, 17);
            this.CancelDialogButton.TabIndex = 1;
            this.CancelDialogButton.Text = "Cancel";
            this.CancelDialogButton.UseVisualStyleBackColor = true;
            this.CancelDialogButton.Click += new System.EventHandler(this.CancelDialogButton_Click);
            // 
            // AcceptDialogButton
            // 
            this.AcceptDialogButton.Anchor = System.Windows.Forms.AnchorStyles.Top;
            this.AcceptDialogButton.DrawCloseSymbol = false;
            this.AcceptDialogButton.Location = new System.Drawing.Point(60, 3);
            this.AcceptDialogButton.Name = "AcceptDialogButton";
            this.AcceptDialogButton.Size = new System.Drawing.Size(48, 17);
            this.AcceptDialogButton.TabIndex = 0;
            this.AcceptDialogButton.Text = "Ok";
            this.AcceptDialogButton.UseVisualStyleBackColor = true;
            this.AcceptDialogButton.Click += new System.EventHandler(this.AcceptDialogButton_Click);
            // 
            // FlagsEnumEditorPopupForm
            // 
            this.AcceptButton = this.AcceptDialogButton;
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.BackColor = System.Drawing.SystemColors.ControlLight;
            this.CancelButton = this.CancelDialogButton;
            this.ClientSize = new System.Drawing.Size(225, 282);
            this.ControlBox = false;
            this.Controls.Add(this.checkedListBox1);
            this.Controls.Add(this.panel1);
            this.DoubleBuffered = true;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.KeyPreview = true;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FlagsEnumEditorPopupForm";
            this.Padding = new System.Windows.Forms.Padding(1);
            this.ShowInTaskbar = false;
            this.Text = "FlagsEnumEditorPopupForm";
            this.TopMost = true;
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.FlagsEnumEditorPopupForm_KeyDown);
            this.panel1.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion
       
	}//eoc
}
