/*
 * A borderless, topmost form whose only control is a docked ConfigEditor2 showing the
 * configuration of a single host. The host constructor hands the category, filter and host to that
 * editor. The Popup properties pass straight through to the editor, except auto-size, which is
 * kept on the form. On load the form fits its height to the editor's content within the screen
 * working area and paints the grid with ConfigGridTheme.Default colors, while DropDownRect exposes
 * the list of a combo open inside the grid.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using DALLEDEX.T4Grid.Controls.Themes;
using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.UserEdit.Editors;


namespace DALLEDEX.T4Grid.Configuration.GridEditors
{
	/// <summary>
	/// Summary description for ConfigurablePopupForm.
	/// </summary>
	internal class ConfigurablePopupForm : Form, IComboStyleEditor
	{
		private System.ComponentModel.Container components = null;
		private ConfigEditor2 configEditor;
        /// <summary>
        /// Defaults to true; when false, AutoSizeForm leaves the size unchanged.
        /// </summary>
        private bool mPopupAutoSizeForm = true;

		public ConfigurablePopupForm()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}

        public ConfigurablePopupForm(IConfigHost host, string selectedCategory, string selectedComponent, string filter)
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

            // The host is wrapped in a one-element array, so the editor shows only that host's
            // parameters.
            this.configEditor.InitEditor(selectedCategory, filter, new IConfigHost[] { host });
		}

        /// <summary>
        /// These two properties read and write the inner editor, so they work only after
        /// InitializeComponent has created it, which both constructors do first.
        /// </summary>
        public TipMethod PopupTipMethod
        {
            get { return this.configEditor.TipDisplayMethod; }
            set { this.configEditor.TipDisplayMethod = value; }
        }

        public bool PopupShowGroups
        {
            get { return this.configEditor.ShowGroups; }
            set { this.configEditor.ShowGroups = value; }
        }

        public bool PopupAutoSizeForm
        {
            get { return this.mPopupAutoSizeForm; }
            set { this.mPopupAutoSizeForm = value; }
        }
        public void AutoSizeForm()
        {
            if(this.mPopupAutoSizeForm)
            {
                // Example: working-area bottom 1000, form top 800, optimal height 300. Since 800 +
                // 300 exceeds 1000 and the 200 pixels of room exceed 60, height becomes 200.
                // Because 200 is at least 100, the client height is set to 202. With the top at
                // 950 only 50 pixels remain, so height stays 300 and the form extends below the
                // working area.
                int height = configEditor.GetOptimalHeight();

                Rectangle scnScreen = Screen.GetWorkingArea(this);

                // Clipping is considered only when the form's top lies above the bottom of the
                // working area.
                if (scnScreen.Bottom > this.Location.Y)
                {
                    if (this.Location.Y + height > scnScreen.Bottom)
                    {
                        if ((scnScreen.Bottom - this.Location.Y) > 60)
                        {
                            height = scnScreen.Bottom - this.Location.Y;
                       }                    
                    }
                }

                //don't size the height if the height would shrink the form to narrow
                if (height >= 100)
                {
                    this.ClientSize = new Size(this.ClientSize.Width, height + 2);                    
                }
            }
        }


        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // The form is sized before the theme is applied. ConfigurablePopupEditor.PostConfig
            // sizes it again later when its auto-size option is on.
            this.AutoSizeForm();

            //change the colors
            this.configEditor.GridControl.BackColor = ConfigGridTheme.Default.BackColor;
            this.configEditor.GridControl.ForeColor = ConfigGridTheme.Default.ForeColor;

            this.configEditor.GridControl.DefaultGridStyles.ColumnHeader.BackColor = ConfigGridTheme.Default.HeaderBackColor;
            this.configEditor.GridControl.DefaultGridStyles.ColumnHeader.ForeColor = ConfigGridTheme.Default.HeaderForeColor;
            this.configEditor.GridControl.ColumnHeaderBorderColor = ConfigGridTheme.Default.HeaderLineColor;

            this.configEditor.GridControl.DefaultGridStyles.RowHeader.ForeColor = ConfigGridTheme.Default.HeaderForeColor;
            this.configEditor.GridControl.DefaultGridStyles.RowHeader.BackColor = ConfigGridTheme.Default.HeaderBackColor;


            this.configEditor.GridControl.DefaultGridStyles.Row.BackColor = ConfigGridTheme.Default.RowBackColor;
            this.configEditor.GridControl.DefaultGridStyles.Row.ForeColor = ConfigGridTheme.Default.RowForeColor;

            this.configEditor.GridControl.DefaultGridStyles.GroupHeader.ForeColor = ConfigGridTheme.Default.GroupHeaderForeColor;
            this.configEditor.GridControl.DefaultGridStyles.GroupHeader.BackColor = ConfigGridTheme.Default.GroupHeaderBackColor;

            this.configEditor.GridControl.DefaultGridStyles.SelectedRow.BackColor = ConfigGridTheme.Default.RowSelectedBackColor;


            this.configEditor.GridControl.GridAppWorkspace = ConfigGridTheme.Default.AppWorkspace;
            this.configEditor.GridControl.GridlineColor = ConfigGridTheme.Default.LineColor;
        }

        private void AutoResizeForm()
        {

        }

        #region IComboStyleEditor Members

        public Rectangle DropDownRect
        {
            get
            {
                // A rectangle is returned only while the grid is editing, its active editor's
                // control is a ComboBoxEditor, and that combo's list is dropped down; every other
                // case gives Rectangle.Empty.
                if (this.configEditor.GridControl.IsEditing && this.configEditor.GridControl.ActiveEditor != null)
                {
                    ComboBoxEditor cbx = this.configEditor.GridControl.ActiveEditor.Control as ComboBoxEditor;

                    if (cbx != null)
                    {
                        if (cbx.DroppedDown)
                        {
                            return cbx.DropDownRect;
                        }
                    }
                }

                return Rectangle.Empty ;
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
					components.Dispose();
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.configEditor = new ConfigEditor2();
			this.SuspendLayout();
			// 
			// configEditor
			// 
            this.configEditor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.configEditor.Dock = System.Windows.Forms.DockStyle.Fill;
			this.configEditor.Location = new System.Drawing.Point(0, 0);
			this.configEditor.Name = "configEditor";
            this.configEditor.ShowGroups = true;
			this.configEditor.Size = new System.Drawing.Size(313, 298);
			this.configEditor.TabIndex = 0;
			// 
			// ConfigurablePopupForm
			// 
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
			this.ClientSize = new System.Drawing.Size(313, 298);
			this.Controls.Add(this.configEditor);
			this.ControlBox = false;
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "ConfigurablePopupForm";
			this.ShowInTaskbar = false;
			this.TopMost = true;
			this.ResumeLayout(false);

		}
		#endregion
	}//EoC
}
