/*
 * Hosts a configuration grid under a row of category tabs, with an optional hint panel below, and
 * keeps the tabs in step with a ConfigurationGridController. A controller is made either by the
 * host constructor or by InitEditor. Its CategoriesChanged event rebuilds the tabs through
 * CreateTabs, and its CategoryChanged event renames one tab. Each tab's Name holds a category ID,
 * and selecting a tab pushes that ID into the controller's CategoryFilter. Moving the mouse over
 * the grid finds the ConfigParameter in the row under the pointer and shows its description in the
 * hint label, a floating TipWindow, or both, depending on TipDisplayMethod.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Grid.TextRendering;

namespace DALLEDEX.T4Grid.Configuration
{
	public class ConfigEditor : UserControl
	{
        protected TabPage tabPage2;
		protected System.Windows.Forms.SplitContainer splitContainer1;
		protected System.Windows.Forms.TabControl tabControl1;
		protected T4Grid ConfigGrid;
        /// <summary>
        /// Null until a host is supplied by the host constructor or by InitEditor; most members
        /// check for null first, but Filter reads it directly and so needs a host before use.
        /// </summary>
        private ConfigurationGridController mGridController;        
        /// <summary>
        /// Created on first need by GetTipWindow, and disposed by this control's Dispose.
        /// </summary>
        private TipWindow mTipWindow = null;
        /// <summary>
        /// When true, CreateTabs leaves the tab pages as they are, and tab selection clears the
        /// category filter instead of setting it.
        /// </summary>
        private bool mIgnoreCategories = false;
        /// <summary>
        /// A category ID, matched against tab Names, to select once tabs exist; empty means the
        /// first tab is selected.
        /// </summary>
        private string mInitialCategory = string.Empty;
        /// <summary>
        /// Read by ConfigGrid_CustomDrawGroupRow while group rows are drawn.
        /// </summary>
        private bool mShowGroups = true;
        private TipMethod mTipMethod = TipMethod.TipWindow;
        private System.ComponentModel.IContainer components;
        private DALLEDEX.T4Grid.TextRendering.MarkupLabel HintLabel;

        public ConfigEditor()
		{
			InitializeComponent();
		}

        /// <summary>
        /// Builds a controller for a single host right away and keeps the category for the load. The
        /// component argument is not used here, and the tabs are built only when the control loads.
        /// </summary>
        public ConfigEditor(IConfigHost host, string selectedCategory, string selectedComponent, string filter)
		{
			InitializeComponent();

            // Stored rather than applied here, because the tabs exist only after ConfigEditor_Load
            // runs CreateTabs.
            mInitialCategory = selectedCategory;
            mGridController = new ConfigurationGridController(host, ConfigGrid);
            mGridController.Filter = filter;
            // Subscribed before Load so that category changes from the controller rebuild or
            // rename tabs from the start.
            mGridController.CategoriesChanged += new EventHandler<ConfigurationGridController.CategoriesChangedEventArgs>(mGridController_CategoriesChanged);
            mGridController.CategoryChanged += new ConfigurationGridController.CategoryChangedEventHandler(mGridController_CategoryChanged);
            this.HintLabel.AnchorClick += new EventHandler<AnchorClickEventArgs>(HintLabel_AnchorClick);
        }

        protected override void Dispose(bool disposing)
        {
            // Cleanup runs only on the disposing path, in this order: the controller, the tip
            // window, then the designer components. The first two fields are nulled, so a second
            // call skips them.
            if (disposing)
            {
                if (mGridController != null)
                {
                    mGridController.Dispose();
                    mGridController = null;
                }

                if (mTipWindow != null)
                {
                    mTipWindow.Dispose();
                    mTipWindow = null;
                }

				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose(disposing);
        }

        void mGridController_CategoryChanged(object sender, ConfigurationGridController.CategoryChangedEventArgs e)
        {
            // Find the tabpage and update it with the new name and description
            foreach (TabPage page in this.tabControl1.TabPages)
            {
                // Tabs are matched on Name, which holds the category ID; only the first match is
                // updated, and then the loop stops.
                if (page.Name == e.OldCategory.CategoryID)
                {
                    page.Name = e.NewCategory.CategoryID;
                    page.Text = e.NewCategory.Description;
                    return;
                }
            }
        }

        void mGridController_CategoriesChanged(object sender, ConfigurationGridController.CategoriesChangedEventArgs e)
        {
            // The whole tab row is reconciled rather than patched, so added and removed categories
            // are both handled.
            CreateTabs();
        }

        private void HintLabel_AnchorClick(object sender, AnchorClickEventArgs e)
        {
            // Only logs the clicked anchor; nothing else here reacts to it.
            Tracing.InfoTrace("ConfigEditor.HintLabel_AnchorClick(), {0}", e.Anchor);
        }
        #region public methods
        /// <summary>
        /// Call this method after calling the constructor from your designer.
        /// </summary>
        [Obsolete("Use the other InitEditor() overload instead.")]
        public void InitEditor(IConfigHost host, string selectedCategory, string selectedComponent, string filter)
        {
            // Wraps the single host in an array; the component argument is dropped.
            InitEditor(selectedCategory, filter, new IConfigHost[] { host });
        }

        /// <summary>
        /// Call this method after calling the constructor from your designer.
        /// </summary>
        public void InitEditor(string selectedCategory, string filter, params IConfigHost[] hosts)
        {
            mInitialCategory = selectedCategory;

            // Event handlers are detached from any earlier controller so it no longer rebuilds the
            // tabs. The old controller is then disposed.
            if (mGridController != null)
            {
                mGridController.CategoriesChanged -= new EventHandler<ConfigurationGridController.CategoriesChangedEventArgs>(mGridController_CategoriesChanged);
                mGridController.CategoryChanged -= new ConfigurationGridController.CategoryChangedEventHandler(mGridController_CategoryChanged);
                mGridController.Dispose();
                mGridController = null;
            }

            // The cast hands the params array over as a sequence of hosts.
            mGridController = new ConfigurationGridController((IEnumerable<IConfigHost>)hosts, ConfigGrid);
            mGridController.Filter = filter;
            mGridController.CategoriesChanged += new EventHandler<ConfigurationGridController.CategoriesChangedEventArgs>(mGridController_CategoriesChanged);
            mGridController.CategoryChanged += new ConfigurationGridController.CategoryChangedEventHandler(mGridController_CategoryChanged);
            try
            {
                // Repeats the steps of ConfigEditor_Load so that a control that has already loaded
                // gets its tabs now. The direct SelectedIndexChanged call pushes the filter even
                // when SelectTab leaves the index unchanged and raises no event, for example when
                // tab 0 was already selected.
                CreateTabs();

                if (tabControl1.TabCount > 0)
                {
                    if (!string.IsNullOrEmpty(mInitialCategory))
                    {
                        tabControl1.SelectTab(mInitialCategory);
                        tabControl1_SelectedIndexChanged(this, EventArgs.Empty);
                    }
                    else
                    {
                        tabControl1.SelectTab(0);
                        tabControl1_SelectedIndexChanged(this, EventArgs.Empty);
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ConfigEditor.ConfigEditor_Load(), Error: {0}", ex);
            }
        }
        #endregion

        #region public fields and properties

        public T4Grid GridControl
        {
            get { return ConfigGrid; }
        }

        public TipMethod TipDisplayMethod
        {
            get { return mTipMethod; }
            set
            {
                mTipMethod = value;
                // Panel2 holds the hint label, so it is shown only for TipPanel; a tip already on
                // screen is not touched by this setter.
                this.splitContainer1.Panel2Collapsed = (value != TipMethod.TipPanel);
            }
        }

        public bool ShowGroups
        {
            get { return mShowGroups; }
            set 
            {
                mShowGroups = value;

                // Only false changes the grid; setting true records the flag but leaves
                // GroupRowHeight as it is.
                if (value == false)
                {
                    ConfigGrid.GroupRowHeight = 0;
                }
            }
        }

        public bool IgnoreCategories
        {
            get { return mIgnoreCategories; }
            // Changing this does not rebuild the tabs; the new value takes effect the next time
            // CreateTabs or tab selection runs.
            set { mIgnoreCategories = value; }
        }

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string Filter
        {
            get { return mGridController.Filter; }
            set { mGridController.Filter = value; }
        }
        #endregion

        /// <summary>
        /// Used when embedding this control into another control to get the optimal height for the control.
        /// </summary>
        public int GetOptimalHeight()
        {
            // Pending grid changes are committed before the visible rows are counted.
            ConfigGrid.CommitChanges();

            // Starts from 2 pixels and adds each visible part: the tab strip, the hint panel with
            // its splitter, the rows at the default height, and the column header. For example, a
            // 26-pixel tab strip, a collapsed hint panel and 10 visible rows give 2 + 26 + 10 × 17
            // + 17 = 215.
            int rt = 2;

            if (this.tabControl1.Visible)
            {
                rt += this.tabControl1.Height;
            }

            if (!this.splitContainer1.Panel2Collapsed)
            {
                rt += this.splitContainer1.Panel2.Height;
                rt += this.splitContainer1.SplitterWidth;
            }

            rt += (this.ConfigGrid.Rows.VisibleRows.Count * this.ConfigGrid.DefaultRowHeight);
            rt += ConfigGrid.ColumnHeaderHeight;

            return rt;
        }


        /// <summary>
        /// Reconciles the tab pages with the controller's visible categories without recreating
        /// pages that already exist. For example, with tabs A and B and visible categories B and C,
        /// C is added, B is kept and A is removed. The designer's tabPage2 goes the same way unless
        /// some category has that ID.
        /// </summary>
        void CreateTabs()
        {
            if (mGridController != null)
            {
                try
                {
                    if (!mIgnoreCategories)
                    {
                        // Read before the tabs change, because removing the selected page can
                        // raise SelectedIndexChanged, which overwrites CategoryFilter.
                        string previousFilter = mGridController.CategoryFilter;
                        // Keyed and valued by tab Name; the entries left after the next loop are
                        // tabs with no visible category.
                        Dictionary<string, string> existingTabs = new Dictionary<string, string>();

                        foreach (TabPage page in this.tabControl1.TabPages)
                        {
                            existingTabs[page.Name] = page.Name;
                        }
                        
                        foreach (IConfigCategory category in mGridController.GetVisibleCategories())
                        {
                            if (!existingTabs.ContainsKey(category.CategoryID))
                            {
                                tabControl1.TabPages.Add(category.CategoryID, category.Description);
                            }
                            else
                            {
                                // remove the key from the list of existing tabs, unused tabs will be removed
                                existingTabs.Remove(category.CategoryID);
                            }
                        }

                        // Remove any unused tabs
                        foreach (string key in existingTabs.Values)
                        {
                            foreach (TabPage page in this.tabControl1.TabPages)
                            {
                                if (page.Name == key)
                                {
                                    this.tabControl1.TabPages.Remove(page);
                                }
                            }
                        }

                        // See if the previous category filter still exists
                        if (!string.IsNullOrEmpty(previousFilter) && this.tabControl1.TabPages.ContainsKey(previousFilter))
                        {
                            tabControl1.SelectTab(previousFilter);
                        }
                    }

                    // The strip is hidden when there is one tab or none, and GetOptimalHeight then
                    // leaves its height out. This check also runs when IgnoreCategories is set.
                    if (tabControl1.TabCount <= 1)
                    {
                        tabControl1.Visible = false;
                    }
                    else
                    {
                        tabControl1.Visible = true;
                    }
                    
                    this.Refresh();
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("ChartConfigWindow.CreateTabs(), Error: {0}", ex);
                }
            }
        }

        void mConfigHost_ConfigurationChanged(object sender, EventArgs e)
        {
            CreateTabs();
        }

        #region control events

        /// <summary>
        /// On the host constructor path this is where the tabs are first built and the stored
        /// initial category is selected.
        /// </summary>
        private void ConfigEditor_Load(object sender, EventArgs e)
        {
            try
            {
                CreateTabs();

                if (tabControl1.TabCount > 0)
                {
                    if (!string.IsNullOrEmpty(mInitialCategory))
                    {
                        tabControl1.SelectTab(mInitialCategory);
                        tabControl1_SelectedIndexChanged(this, EventArgs.Empty);
                    }
                    else
                    {
                        tabControl1.SelectTab(0);
                        tabControl1_SelectedIndexChanged(this, EventArgs.Empty);
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ConfigEditor.ConfigEditor_Load(), Error: {0}", ex);
            }
        }

        /// <summary>
        /// Turns the selected tab into the controller's CategoryFilter; it is also called directly
        /// after each programmatic SelectTab.
        /// </summary>
        private void tabControl1_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (mGridController != null)
            {
                // Selecting tab 0 may raise this event again, and that call then finds a selection
                // and sets the filter.
                if (tabControl1.SelectedTab == null && tabControl1.TabPages.Count > 0)
                {
                    tabControl1.SelectTab(0);
                }

                if (tabControl1.SelectedTab != null)
                {
                    // NOTE: tabControl1.SelectedTab.Name stores the category id, tabControl1.SelectedTab.Text stores the description
                    if (!mIgnoreCategories)
                    {
                        // The category filter is set from the tab's Name (the category id), not
                        // its Text (the description), so the controller matches on category
                        // ids.
                        mGridController.CategoryFilter = tabControl1.SelectedTab.Name;
                    }
                    else
                    {
                        mGridController.CategoryFilter = string.Empty;
                    }
                }
                else
                {
                    Tracing.ErrorTrace("ConfigEditor.tabControl1_SelectedIndexChanged(), Selected tab is null.");
                }
            }
        }

        /// <summary>
        /// if this method is not handled then some tooltips will appear behind this form and/or be overrun by other processes.
        /// </summary>
        private void ConfigGrid_MouseMove(object sender, MouseEventArgs e)
        {
            // Tips are shown only while the parent form, or the tip window itself, is the active
            // form.
            if (Form.ActiveForm != this.ParentForm && Form.ActiveForm != mTipWindow)
            {
                return;
            }

            // No tip is shown while a cell is being edited or while any mouse button is held down.
            if (mTipMethod != TipMethod.None 
                && !ConfigGrid.IsEditing 
                && MouseButtons == MouseButtons.None)
            {
                string paramDescription = string.Empty;
                HitInfo hit = ConfigGrid.ComputeHitInfo(e.Location);

                if (hit.Column != null && hit.Row != null && !hit.InGroupHeader)
                {
                    // The row's third cell is expected to hold the ConfigParameter; any other
                    // value leaves the description empty, which closes or blanks the tip below.
                    ConfigParameter param = hit.Row[2] as ConfigParameter;

                    if (param != null)
                    {
                        paramDescription = param.ParamDescription;
                    }
                }

                if (mTipMethod == TipMethod.TipPanel)
                {
                    // The description is split into text for the label and optional text for the
                    // floating window, and the label always takes HintText.
                    ConfigHint hint = new ConfigHint(paramDescription);

                    this.HintLabel.Text = hint.HintText;

                    if (!string.IsNullOrEmpty(hint.WindowText))
                    {
                        TipWindow window = GetTipWindow();

                        if (window != null)
                        {
                            GridColumn column = ConfigGrid.Columns["Value"];

                            if (column != null)
                            {
                                Rectangle cellRect = ConfigGrid.GetCellRect(hit.Row, column);
                                // The window is placed at this control's right edge, level with
                                // the row's Value cell.
                                Point p = new Point(this.Bounds.Right, cellRect.Top);
                                p = ConfigGrid.PointToScreen(p);

                                // The row's RowId is passed to Display together with the window
                                // text.
                                window.Display(hit.Row.DataRow.RowId, hint.WindowText, p);
                            }
                        }
                    }
                    else if (mTipWindow != null && mTipWindow.Visible)
                    {
                        mTipWindow.CloseWindow();
                    }

                }
                else if (mTipMethod == TipMethod.TipWindow)
                {
                    if (string.IsNullOrEmpty(paramDescription))
                    {
                        if (mTipWindow != null && mTipWindow.Visible)
                        {
                            mTipWindow.CloseWindow();
                        }
                    }
                    else
                    {
                        TipWindow window = GetTipWindow();

                        if (window != null)
                        {
                            GridColumn column = ConfigGrid.Columns["Value"];
                            if (column != null)
                            {
                                Rectangle cellRect = ConfigGrid.GetCellRect(hit.Row, column);
                                Point p = new Point(this.Bounds.Right, cellRect.Top);
                                // This path converts the point through the parent form when there
                                // is one, whereas the panel path always converts it through the
                                // grid.
                                if (this.ParentForm != null)
                                {
                                    p = this.ParentForm.PointToScreen(p);
                                }
                                else
                                {
                                    p = ConfigGrid.PointToScreen(p);
                                }
                                window.Display(hit.Row.DataRow.RowId, paramDescription, p);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// if this method is not handled then tooltips may flicker as they move behind this window.
        /// </summary>
        private void ConfigGrid_MouseLeave(object sender, EventArgs e)
        {
            // Clears whichever tip the current method uses: the label text for TipPanel, the
            // floating window for TipWindow.
            if (mTipMethod == TipMethod.TipPanel)
            {
                this.HintLabel.Text = string.Empty;
            }
            else if (mTipMethod == TipMethod.TipWindow)
            {
                if (mTipWindow != null && mTipWindow.Visible)
                {
                    mTipWindow.CloseWindow();
                }
            }
        }

        private void ConfigGrid_CustomDrawGroupRow(object sender, CustomDrawGroupRowEventArgs e)
        {
            // Only marks the event handled while ShowGroups is false; this handler draws nothing
            // itself.
            if (!mShowGroups)
            {
                e.Handled = true;
            }
        }
        #endregion

        #region helper methods
        private TipWindow GetTipWindow() 
        {             
            // A disposed window is replaced by a new one owned by ParentForm. ParentForm is null
            // if the control is not yet on a form.
            if (mTipWindow != null && !mTipWindow.IsDisposed)
            { 
                return mTipWindow; 
            }

            mTipWindow = new TipWindow(this.ParentForm); 
            return mTipWindow;
        }
        #endregion

        #region Component Designer generated code
        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            tabPage2 = new System.Windows.Forms.TabPage();
            splitContainer1 = new System.Windows.Forms.SplitContainer();
            ConfigGrid = new DALLEDEX.T4Grid.T4Grid();
            HintLabel = new DALLEDEX.T4Grid.TextRendering.MarkupLabel();
            tabControl1 = new System.Windows.Forms.TabControl();
            ((System.ComponentModel.ISupportInitialize)splitContainer1).BeginInit();
            splitContainer1.Panel1.SuspendLayout();
            splitContainer1.Panel2.SuspendLayout();
            splitContainer1.SuspendLayout();
            tabControl1.SuspendLayout();
            SuspendLayout();
            // 
            // tabPage2
            // 
            tabPage2.Location = new System.Drawing.Point(4, 22);
            tabPage2.Name = "tabPage2";
            tabPage2.Padding = new System.Windows.Forms.Padding(3);
            tabPage2.Size = new System.Drawing.Size(308, 0);
            tabPage2.TabIndex = 1;
            tabPage2.Text = "Category";
            tabPage2.UseVisualStyleBackColor = true;
            // 
            // splitContainer1
            // 
            splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            splitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2;
            splitContainer1.Location = new System.Drawing.Point(0, 26);
            splitContainer1.Name = "splitContainer1";
            splitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // splitContainer1.Panel1
            // 
            splitContainer1.Panel1.Controls.Add(ConfigGrid);
            // 
            // splitContainer1.Panel2
            // 
            splitContainer1.Panel2.Controls.Add(HintLabel);
            splitContainer1.Size = new System.Drawing.Size(316, 471);
            splitContainer1.SplitterDistance = 395;
            splitContainer1.TabIndex = 6;
            // 
            // ConfigGrid
            // 
            ConfigGrid.AdvancedAsyncQueueing = true;
            ConfigGrid.AllColumnsSameWidth = false;
            ConfigGrid.AllowUserSorting = true;
            ConfigGrid.AsyncMode = DALLEDEX.T4Grid.AsyncMode.Asynchronous;
            ConfigGrid.AsyncQueueingInterval = 100;
            ConfigGrid.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None;
            ConfigGrid.AutoSizeRowHeights = false;
            ConfigGrid.BackColor = System.Drawing.SystemColors.AppWorkspace;
            ConfigGrid.BestFitMaxRows = 0;
            ConfigGrid.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray;
            ConfigGrid.ColumnHeaderHeight = 17;
            ConfigGrid.ColumnHeaderVisisble = true;
            ConfigGrid.DefaultRowHeight = 17;
            ConfigGrid.DisplaySortGlyphs = true;
            ConfigGrid.Dock = System.Windows.Forms.DockStyle.Fill;
            ConfigGrid.EditMode = DALLEDEX.T4Grid.EditMode.None;
            ConfigGrid.FocusMode = DALLEDEX.T4Grid.FocusMode.CellFocus;
            ConfigGrid.GridlineColor = System.Drawing.Color.DarkGray;
            ConfigGrid.GridLines = DALLEDEX.T4Grid.GridLines.Horizontal;
            ConfigGrid.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.DefaultExpanded;
            ConfigGrid.GroupMode = DALLEDEX.T4Grid.GroupMode.NoGrouping;
            ConfigGrid.GroupRowHeight = 17;
            ConfigGrid.GroupRowPrefix = "%cap%: ";
            ConfigGrid.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.NoSelection;
            ConfigGrid.HorizontalScrollBarBehavior = DALLEDEX.T4Grid.ScrollBarBehavior.Automatic;
            ConfigGrid.IndentGroups = true;
            ConfigGrid.LimitRows = false;
            ConfigGrid.Location = new System.Drawing.Point(0, 0);
            ConfigGrid.Name = "ConfigGrid";
            ConfigGrid.PruneMethod = DALLEDEX.T4Grid.PruneMethod.LastSorted;
            ConfigGrid.RowLimit = 0;
            ConfigGrid.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.Default;
            ConfigGrid.SelectionMode = DALLEDEX.T4Grid.SelectionMode.SingleRow;
            ConfigGrid.SelectOnRightButton = true;
            ConfigGrid.Size = new System.Drawing.Size(316, 395);
            ConfigGrid.TabIndex = 1;
            ConfigGrid.Text = "t4Grid1";
            ConfigGrid.VerticalScrollBarBehavior = DALLEDEX.T4Grid.ScrollBarBehavior.Automatic;
            ConfigGrid.VisibleRowLimit = -1;
            ConfigGrid.WheelScrollRows = 3;
            ConfigGrid.WrapColumnFocus = true;
            ConfigGrid.WrapRowFocus = false;
            ConfigGrid.CustomDrawGroupRow += new DALLEDEX.T4Grid.T4Grid.CustomDrawGroupRowEventHandler(ConfigGrid_CustomDrawGroupRow);
            ConfigGrid.MouseMove += new System.Windows.Forms.MouseEventHandler(ConfigGrid_MouseMove);
            ConfigGrid.MouseLeave += new System.EventHandler(ConfigGrid_MouseLeave);
            // 
            // HintLabel
            // 
            HintLabel.BackColor = System.Drawing.SystemColors.ButtonFace;
            HintLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            HintLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            HintLabel.ForeColor = System.Drawing.Color.Black;
            HintLabel.InternalMargin = 6;
            HintLabel.Location = new System.Drawing.Point(0, 0);
            HintLabel.Name = "HintLabel";
            HintLabel.Size = new System.Drawing.Size(316, 72);
            HintLabel.TabIndex = 0;
            HintLabel.Text = "Tip Panel";
            // 
            // tabControl1
            // 
            tabControl1.Controls.Add(tabPage2);
            tabControl1.Dock = System.Windows.Forms.DockStyle.Top;
            tabControl1.HotTrack = true;
            tabControl1.Location = new System.Drawing.Point(0, 0);
            tabControl1.Name = "tabControl1";
            tabControl1.SelectedIndex = 0;
            tabControl1.Size = new System.Drawing.Size(316, 26);
            tabControl1.TabIndex = 5;
            tabControl1.SelectedIndexChanged += new System.EventHandler(tabControl1_SelectedIndexChanged);
            // 
            // ConfigEditor
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            Controls.Add(splitContainer1);
            Controls.Add(tabControl1);
            Name = "ConfigEditor";
            Size = new System.Drawing.Size(316, 497);
            Load += new System.EventHandler(ConfigEditor_Load);
            splitContainer1.Panel1.ResumeLayout(false);
            splitContainer1.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)splitContainer1).EndInit();
            splitContainer1.ResumeLayout(false);
            tabControl1.ResumeLayout(false);
            ResumeLayout(false);
        }
        #endregion
    }
}
