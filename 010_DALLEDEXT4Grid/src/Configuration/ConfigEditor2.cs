/*
 * A user control that lists configuration parameters from one or more hosts in a grid, with a
 * strip of toggle buttons acting as category tabs, an optional search toolbar, and parameter tips
 * shown in a bottom panel or a floating window. A ConfigurationGridController, made by the host
 * constructor or by InitEditor, fills the grid; the control listens to its CategoriesChanged and
 * CategoryChanged events to rebuild or rename the tab buttons. Checking a tab pushes its name into
 * the controller's CategoryFilter and unchecks every other tab. Tabs are built on Load and again
 * by InitEditor, and the initial category is then checked by matching button names. Mouse movement
 * over the grid reads the hovered row's parameter description and routes it according to
 * TipDisplayMethod.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Grid.TextRendering;

namespace DALLEDEX.T4Grid.Configuration
{
    public partial class ConfigEditor2 : UserControl
    {
        /// <summary>
        /// Created by the host constructor or by InitEditor; with the parameterless constructor it
        /// stays null until InitEditor runs, and CreateTabs and the search handler skip their work
        /// while it is null.
        /// </summary>
        private ConfigurationGridController mGridController = null;
        /// <summary>
        /// Category ID matched against button Names after tabs are built in Load and InitEditor; an
        /// empty value means the first tab is checked instead.
        /// </summary>
        private string mInitialCategory = String.Empty;
        private bool mShowGroups = true;
        /// <summary>
        /// Setting only this field does not collapse the tip panel; the TipDisplayMethod setter is
        /// what collapses or shows Panel2.
        /// </summary>
        private TipMethod mTipMethod = TipMethod.TipWindow;
        /// <summary>
        /// Matches the 72-pixel HintLabel height set in the designer, and is applied to HintLabel
        /// by the host constructor and the TipPanelHeight setter.
        /// </summary>
        private int mTipPanelHeight = 72;
        /// <summary>
        /// Created lazily by GetTipWindow and disposed in Dispose.
        /// </summary>
        private TipWindow mTipWindow = null;
        /// <summary>
        /// When true, CreateTabs leaves the tab buttons untouched and checking a tab clears the
        /// controller's category filter rather than setting it.
        /// </summary>
        private bool mIgnoreCategories;
        /// <summary>
        /// Mirrored onto ToolBar.Visible by ShowTools; the designer starts the toolbar hidden,
        /// matching the false default.
        /// </summary>
        private bool mblnShowToolBar;

        /// <summary>
        /// Leaves the controller null; InitEditor supplies the hosts and the controller afterwards.
        /// </summary>
        public ConfigEditor2()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// This constructor wires a single host and keeps selectedCategory for Load. It does not use
        /// selectedComponent, and it does not build the tabs. CreateTabs runs on Load.
        /// </summary>
        public ConfigEditor2(IConfigHost host, string selectedCategory, string selectedComponent, string filter)
        {
            this.InitializeComponent();
            this.mInitialCategory = selectedCategory;
            // The controller binds the single host to ConfigGrid; the grid's contents come from it
            // from here on.
            this.mGridController = new ConfigurationGridController(host, this.ConfigGrid);
            this.mGridController.Filter = filter;
            // Subscribing here means a change in the set of categories rebuilds the tabs, and a
            // renamed category updates its button text.
            this.mGridController.CategoriesChanged += new EventHandler<ConfigurationGridController.CategoriesChangedEventArgs>(this.mGridController_CategoriesChanged);
            this.mGridController.CategoryChanged += new ConfigurationGridController.CategoryChangedEventHandler(this.mGridController_CategoryChanged);
            this.HintLabel.AnchorClick += new EventHandler<TextRendering.AnchorClickEventArgs>(this.HintLabel_AnchorClick);
            this.HintLabel.Height = this.mTipPanelHeight;
        }

        /// <summary>
        /// Disposes the controller and tip window before the base class and nulls them, so a second
        /// call does nothing more for them.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (this.mGridController != null)
                {
                    this.mGridController.Dispose();
                    this.mGridController = null;
                }
                if (this.mTipWindow != null)
                {
                    this.mTipWindow.Dispose();
                    this.mTipWindow = null;
                }
                if (this.components != null)
                {
                    this.components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Finds the button whose Name equals the old CategoryID and replaces its text with the new
        /// description, stopping at the first match. Only the text changes; the button's Name keeps
        /// the old CategoryID.
        /// </summary>
        private void mGridController_CategoryChanged(object sender, ConfigurationGridController.CategoryChangedEventArgs e)
        {
            foreach (ToolStripItem item in this.tsTabs.Items)
            {
                if (item.Name == e.OldCategory.CategoryID)
                {
                    item.Text = e.NewCategory.Description;
                    return;
                }
            }
        }

        private void mGridController_CategoriesChanged(object sender, ConfigurationGridController.CategoriesChangedEventArgs e)
        {
            this.CreateTabs();
        }

        /// <summary>
        /// Anchor clicks in the tip panel are only traced.
        /// </summary>
        private void HintLabel_AnchorClick(object sender, TextRendering.AnchorClickEventArgs e)
        {
            Tracing.InfoTrace("ConfigEditor.HintLabel_AnchorClick(), {0}", e.Anchor);
        }

        /// <summary>
        /// Wraps the single host in a one-element array for the newer overload; selectedComponent
        /// is not passed on.
        /// </summary>
        [Obsolete("Use the other InitEditor() overload instead.")]
        public void InitEditor(IConfigHost host, string selectedCategory, string selectedComponent, string filter)
        {
            this.InitEditor(selectedCategory, filter, new IConfigHost[1] { host });
        }

        /// <summary>
        /// Replaces any existing controller, builds the tabs at once rather than waiting for Load,
        /// and checks the initial tab. Checking a button raises CheckedChanged, so the controller's
        /// CategoryFilter is set and the other buttons unchecked through
        /// OnToolStripButton_CheckedChanged. Exceptions are traced and not rethrown.
        /// </summary>
        public void InitEditor(string selectedCategory, string filter, params IConfigHost[] hosts)
        {
            this.mInitialCategory = selectedCategory;
            // Re-initialising drops the old controller's event hookups so that its events no
            // longer rebuild the tabs. The old controller is then disposed.
            if (this.mGridController != null)
            {
                this.mGridController.CategoriesChanged -= new EventHandler<ConfigurationGridController.CategoriesChangedEventArgs>(this.mGridController_CategoriesChanged);
                this.mGridController.CategoryChanged -= new ConfigurationGridController.CategoryChangedEventHandler(this.mGridController_CategoryChanged);
                this.mGridController.Dispose();
                this.mGridController = null;
            }
            // The old controller was unhooked and disposed above, so only this new one can rebuild
            // the tabs.
            this.mGridController = new ConfigurationGridController(hosts, this.ConfigGrid);
            this.mGridController.Filter = filter;
            this.mGridController.CategoriesChanged += new EventHandler<ConfigurationGridController.CategoriesChangedEventArgs>(this.mGridController_CategoriesChanged);
            this.mGridController.CategoryChanged += new ConfigurationGridController.CategoryChangedEventHandler(this.mGridController_CategoryChanged);
            try
            {
                this.CreateTabs();
                // With IgnoreCategories set, CreateTabs adds no buttons, so this count stays at
                // whatever buttons already existed and may be zero, in which case nothing is
                // checked.
                if (this.tsTabs.Items.Count > 0)
                {
                    if (!String.IsNullOrEmpty(this.mInitialCategory))
                    {
                        // The initial tab is checked only when exactly one item has that Name; no
                        // match or several matches leave the selection as it is.
                        ToolStripItem[] itemArray = this.tsTabs.Items.Find(this.mInitialCategory, true);
                        if (itemArray.Length == 1)
                        {
                            ToolStripButton button = itemArray[0] as ToolStripButton;
                            if (button != null)
                            {
                                button.Checked = true;
                            }
                        }
                    }
                    else
                    {
                        ToolStripButton button2 = this.tsTabs.Items[0] as ToolStripButton;
                        if (button2 != null)
                        {
                            button2.Checked = true;
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                Tracing.ErrorTrace("ConfigEditor.ConfigEditor_Load(), Error: {0}", exception);
            }
        }

        public T4Grid GridControl
        {
            get { return this.ConfigGrid; }
        }

        /// <summary>
        /// Every method other than TipPanel collapses Panel2, so TipWindow and NoTips give the grid
        /// the full height.
        /// </summary>
        public TipMethod TipDisplayMethod
        {
            get
            {
                return this.mTipMethod;
            }
            set
            {
                this.mTipMethod = value;
                this.splitContainer1.Panel2Collapsed = (value != TipMethod.TipPanel);
            }
        }

        /// <summary>
        /// HintLabel is docked to fill Panel2, so once layout runs the panel's size, not this
        /// value, decides the label's final height.
        /// </summary>
        public int TipPanelHeight
        {
            get
            {
                return this.mTipPanelHeight;
            }
            set
            {
                this.mTipPanelHeight = value;
                this.HintLabel.Height = this.mTipPanelHeight;
            }
        }

        /// <summary>
        /// Hiding groups sets GroupRowHeight to zero and, through ConfigGrid_CustomDrawGroupRow,
        /// marks group-row drawing handled. Setting the property back to true leaves GroupRowHeight
        /// as it is.
        /// </summary>
        public bool ShowGroups
        {
            get
            {
                return this.mShowGroups;
            }
            set
            {
                this.mShowGroups = value;
                if (!value)
                {
                    this.ConfigGrid.GroupRowHeight = 0;
                }
            }
        }

        /// <summary>
        /// Read only by CreateTabs and the tab checked handler; changing it does not rebuild the
        /// tabs by itself.
        /// </summary>
        public bool IgnoreCategories
        {
            get { return mIgnoreCategories; }
            set { mIgnoreCategories = value; }
        }

        public ToolStripRenderer Renderer
        {
            get
            {
                return this.tsTabs.Renderer;
            }
            set
            {
                this.tsTabs.Renderer = value;
            }
        }

        /// <summary>
		/// Filter for ConfigParameters.
		/// </summary>
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public string Filter
		{
            // Reads and writes go straight to the controller, so one must exist, from the host
            // constructor or InitEditor, before this property is used.
            get { return this.mGridController.Filter; }
			set { this.mGridController.Filter = value; }
		}

        /// <summary>
        /// Commits pending cell edits first so TotalDisplayHeight reflects the committed rows, then
        /// adds a 2-pixel base, the tab strip height when visible, Panel2 plus the splitter width
        /// when the tip panel is expanded, and the grid's display height. Example: tabs visible at
        /// 25, panel collapsed, grid height 340 gives 2 + 25 + 340 = 367; with a 72-pixel panel and
        /// the default 4-pixel splitter it becomes 443.
        /// </summary>
        public int GetOptimalHeight()
        {
            this.ConfigGrid.CommitChanges();

            int scoreBuild = 2;
            if (this.tsTabs.Visible)
            {
                scoreBuild += this.tsTabs.Height;
            }
            if (!this.splitContainer1.Panel2Collapsed)
            {
                scoreBuild += this.splitContainer1.Panel2.Height;
                scoreBuild += this.splitContainer1.SplitterWidth;
            }
            scoreBuild += this.ConfigGrid.TotalDisplayHeight;

            return scoreBuild;
        }

        /// <summary>
        /// Keeps the tab buttons in step with the controller's visible categories: it adds buttons
        /// for new categories, keeps existing ones, removes stale ones, re-checks the current
        /// category filter, and shows the strip only when it holds more than one item. Existing
        /// buttons are reused, so repeated calls from Load, InitEditor and CategoriesChanged do not
        /// duplicate tabs.
        /// </summary>
        private void CreateTabs()
        {
            if (this.mGridController != null)
            {
                try
                {
                    if (!this.mIgnoreCategories)
                    {
                        string blnLabelName = this.mGridController.CategoryFilter;
                        // Starts as every existing item Name; names of visible categories that
                        // already have a button are taken out below, leaving only stale tabs.
                        // Keying by name folds duplicate names into one entry.
                        Dictionary<string, string> removeList = new Dictionary<string, string>();

                        foreach (ToolStripItem scan in this.tsTabs.Items)
                        {
                            removeList[scan.Name] = scan.Name;
                        }

                        foreach (IConfigCategory category in this.mGridController.GetVisibleCategories())
                        {
                            // Find with searchAllChildren true matches items by Name.
                            ToolStripItem[] items = this.tsTabs.Items.Find(category.CategoryID, true);
                            if (items.Length == 0)
                            {
                                // The description becomes the button text and the CategoryID its
                                // Name, which is the key every later lookup uses. CheckOnClick
                                // makes a click toggle Checked and raise CheckedChanged.
                                ToolStripButton reduction = new ToolStripButton(category.Description);
                                reduction.Name = category.CategoryID;
                                reduction.CheckOnClick = true;
                                this.tsTabs.Items.Add(reduction);
                                reduction.CheckedChanged += new EventHandler(this.OnToolStripButton_CheckedChanged);
                            }
                            else if (items[0] is ToolStripButton)
                            {
                                // A category that already has a button keeps it, provided the
                                // first match is a ToolStripButton.
                                removeList.Remove(category.CategoryID);	// ignore same ones
                            }
                        }

                        // Matching buttons are collected first and removed afterwards so
                        // tsTabs.Items is not changed while it is being enumerated; each button's
                        // handler is detached before removal.
                        foreach (string removeCatId in removeList.Values)
                        {
                            List<string> removeItems = new List<string>();
                            foreach (ToolStripItem item in this.tsTabs.Items)
                            {
                                if (item.Name == removeCatId)
                                {
                                    ToolStripButton button = item as ToolStripButton;
                                    if (button != null)
                                    {
                                        removeItems.Add(removeCatId);
                                        button.CheckedChanged -= new EventHandler(this.OnToolStripButton_CheckedChanged);
                                    }
                                }
                            }

                            foreach (string removeItem in removeItems)
                            {
                                // RemoveByKey removes the first item with that Name, once for each
                                // collected entry.
                                this.tsTabs.Items.RemoveByKey(removeItem);
                            }
                        }

                        // Re-checks the button for the controller's current CategoryFilter so the
                        // selection survives a rebuild; checking it raises the handler, which sets
                        // the same filter again.
                        if (!String.IsNullOrEmpty(blnLabelName))
                        {
                            if (this.tsTabs.Items.ContainsKey(blnLabelName))
                            {
                                ToolStripItem[] itemArray = this.tsTabs.Items.Find(blnLabelName, true);
                                if (itemArray.Length == 1)
                                {
                                    ToolStripButton button = itemArray[0] as ToolStripButton;
                                    if (button != null)
                                    {
                                        button.Checked = true;
                                    }
                                }
                            }
                        }
                    }
                    // Applies even when IgnoreCategories skipped the sync above, so the strip
                    // follows whatever items it already holds.
                    if (this.tsTabs.Items.Count > 1)
                    {
                        this.tsTabs.Visible = true;
                    }
                    else
                    {
                        // only have one tab, hide the tab selection ribbon
                        this.tsTabs.Visible = false;
                    }
                    this.Refresh();
                }
                catch (Exception exception)
                {
                    Tracing.ErrorTrace("ChartConfigWindow.CreateTabs(), Error: {0}", exception);
                }
            }
        }

        private void mConfigHost_ConfigurationChanged(object sender, EventArgs e)
        {
            this.CreateTabs();
        }

        /// <summary>
        /// With the host constructor this is the first CreateTabs call; after InitEditor it reuses
        /// the buttons already built. The tip panel and toolbar then take their colours from
        /// T4Grid.EditorThemeStyles before the initial tab is checked.
        /// </summary>
        private void ConfigEditor_Load(object sender, EventArgs e)
        {
            try
            {
                this.CreateTabs();
                this.HintLabel.BackColor = T4Grid.EditorThemeStyles.ControlBackColor;
                this.HintLabel.ForeColor = T4Grid.EditorThemeStyles.ControlTextColor;
                // Clears the placeholder text the designer puts in the tip panel.
                this.HintLabel.Text = "";
                this.splitContainer1.BackColor = T4Grid.EditorThemeStyles.SplitterColor;

                this.ToolBar.LabelForeColor = T4Grid.EditorThemeStyles.ControlTextColor;
                this.ToolBar.BackColor = T4Grid.EditorThemeStyles.FormBackColor;
                this.ToolBar.EditorBackColor = T4Grid.EditorThemeStyles.EditorBackColor;
                this.ToolBar.EditorForeColor = T4Grid.EditorThemeStyles.EditorTextColor;

                if (this.tsTabs.Items.Count > 0)
                {
                    if (!String.IsNullOrEmpty(this.mInitialCategory))
                    {
                        ToolStripItem[] itemArray = this.tsTabs.Items.Find(this.mInitialCategory, true);
                        if (itemArray.Length == 1)
                        {
                            ToolStripButton button = itemArray[0] as ToolStripButton;
                            if (button != null)
                            {
                                button.Checked = true;
                            }
                        }
                    }
                    else
                    {
                        ToolStripButton button2 = this.tsTabs.Items[0] as ToolStripButton;
                        if (button2 != null)
                        {
                            button2.Checked = true;
                        }
                    }
                }

                // Puts focus in the search toolbar when it is shown.
                if (this.ShowTools)
                {
                    this.ToolBar.Focus();
                }
            }
            catch (Exception exception)
            {
                Tracing.ErrorTrace("ConfigEditor.ConfigEditor_Load(), Error: {0}", exception);
            }
        }

        /// <summary>
        /// Only a button that becomes checked changes the filter; unchecking the current tab by
        /// clicking it leaves the filter as it was and no tab checked. Every other button is then
        /// unchecked with this handler detached, so those changes do not re-enter this method.
        /// </summary>
        private void OnToolStripButton_CheckedChanged(object sender, EventArgs e)
        {
            ToolStripButton button = sender as ToolStripButton;
            if ((button != null) && (button.Checked))
            {
                if (!this.mIgnoreCategories)
                {
                    this.mGridController.CategoryFilter = button.Name;
                }
                else
                {
                    this.mGridController.CategoryFilter = "";
                }
            }
            // The loop casts every item to ToolStripButton; CreateTabs adds only ToolStripButtons.
            foreach (ToolStripButton scan in this.tsTabs.Items)
            {
                if (!object.ReferenceEquals(scan, button))
                {
                    scan.CheckedChanged -= new EventHandler(this.OnToolStripButton_CheckedChanged);
                    scan.Checked = false;
                    scan.CheckedChanged += new EventHandler(this.OnToolStripButton_CheckedChanged);
                }
            }
        }

        /// <summary>
        /// Grid layout and invalidation also repaint the tip panel and splitter so they stay in
        /// step with the grid.
        /// </summary>
        private void ConfigGrid_Layout(object sender, LayoutEventArgs e)
        {
            this.HintLabel.Invalidate();
            this.splitContainer1.Invalidate();
        }

        private void ConfigGrid_Invalidated(object sender, InvalidateEventArgs e)
        {
            this.HintLabel.Invalidate();
            this.splitContainer1.Invalidate();
        }

        private void ConfigGrid_MouseMove(object sender, MouseEventArgs e)
        {
            // Early out so that a tip with an open dropdown doesn't spawn stealing
            // focus away from the user.
            if (Form.ActiveForm != this.ParentForm && Form.ActiveForm != this.mTipWindow)
            {
                return;
            }

            // No tip is produced while tips are off, while a cell is being edited, or while any
            // mouse button is held.
            if (this.mTipMethod != TipMethod.NoTips)
            {
                if (!this.ConfigGrid.IsEditing && (MouseButtons == MouseButtons.None))
                {
                    string label = string.Empty;
                    // The hovered row's item at index 2 is read as a ConfigParameter; a miss, a
                    // group header or any other value leaves the label empty, which clears the
                    // panel or closes the window below.
                    HitInfo hit = this.ConfigGrid.ComputeHitInfo(e.Location);
                    if ((hit.Column != null) && (hit.Row != null) && (!hit.InGroupHeader))
                    {
                        ConfigParameter param = hit.Row[2] as ConfigParameter;
                        if (param != null)
                        {
                            label = param.ParamDescription;
                        }
                    }

                    if (this.mTipMethod == TipMethod.TipPanel)
                    {
                        // The description is wrapped in a ConfigHint: HintText goes to the panel,
                        // and a non-empty WindowText is also shown in the floating window;
                        // otherwise an open window is closed.
                        ConfigHint hint = new ConfigHint(label);
                        this.HintLabel.Text = hint.HintText;
                        if (!String.IsNullOrEmpty(hint.WindowText))
                        {
                            TipWindow window = this.GetTipWindow();
                            if (window != null)
                            {
                                // The window is placed at the editor's right edge, level with the
                                // hovered row's Value cell, and keyed by the row's RowId; without
                                // a Value column no window is shown.
                                GridColumn valueCol = this.ConfigGrid.Columns["Value"];
                                if(null != valueCol)
                                {
                                    Rectangle valueCell = this.ConfigGrid.GetCellRect(hit.Row, valueCol);
                                    Point screen = new Point(this.Bounds.Right, valueCell.Top);
                                    screen = this.ConfigGrid.PointToScreen(screen);
                                    window.Display(hit.Row.DataRow.RowId, hint.WindowText, screen);
                                }
                            }
                        }
                        else
                        {
                            if ((this.mTipWindow != null) && this.mTipWindow.Visible)
                            {
                                this.mTipWindow.CloseWindow();
                            }
                        }
                    }
                    else if (this.mTipMethod == TipMethod.TipWindow)
                    {
                        if (String.IsNullOrEmpty(label))
                        {
                            if ((this.mTipWindow != null) && this.mTipWindow.Visible)
                            {
                                this.mTipWindow.CloseWindow();
                            }
                        }
                        else
                        {
                            TipWindow window = this.GetTipWindow();
                            if (window != null)
                            {
                                GridColumn valueCol = this.ConfigGrid.Columns["Value"];
                                if(null != valueCol)
                                {
                                    Rectangle valueCell = this.ConfigGrid.GetCellRect(hit.Row, valueCol);
                                    Point screen = new Point(this.Bounds.Right, valueCell.Top);
                                    // In TipWindow mode the point is converted through the parent
                                    // form when there is one, and through the grid otherwise.
                                    if (this.ParentForm != null)
                                    {
                                        screen = this.ParentForm.PointToScreen(screen);
                                    }
                                    else
                                    {
                                        screen = this.ConfigGrid.PointToScreen(screen);
                                    }
                                    window.Display(hit.Row.DataRow.RowId, label, screen);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Leaving the grid clears the panel text or closes the floating window, according to the
        /// current tip method.
        /// </summary>
        private void ConfigGrid_MouseLeave(object sender, EventArgs e)
        {
            if (this.mTipMethod == TipMethod.TipPanel)
            {
                this.HintLabel.Text = String.Empty;
            }
            else if (this.mTipMethod == TipMethod.TipWindow)
            {
                if ((this.mTipWindow != null) && this.mTipWindow.Visible)
                {
                    this.mTipWindow.CloseWindow();
                }
            }
        }

        /// <summary>
        /// Group rows are marked handled only while groups are hidden; ShowGroups has also set
        /// their height to zero by then.
        /// </summary>
        private void ConfigGrid_CustomDrawGroupRow(object sender, CustomDrawGroupRowEventArgs e)
        {
            if (!this.mShowGroups)
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Creates the window on first use and again after it has been disposed; the owner is
        /// ParentForm as it stands at creation time.
        /// </summary>
        private TipWindow GetTipWindow()
        {
            if ((this.mTipWindow == null) || this.mTipWindow.IsDisposed)
            {
                this.mTipWindow = new TipWindow(this.ParentForm);
            }

            return this.mTipWindow;
        }

        /// <summary>
        /// Changes toolbar visibility only when the value actually changes.
        /// </summary>
        public bool ShowTools
        {
            get
            {
                return this.mblnShowToolBar;
            }
            set
            {
                if (this.mblnShowToolBar != value)
                {
                    this.mblnShowToolBar = value;
                    this.ToolBar.Visible = value;
                }
            }
        }

        /// <summary>
        /// Forwards the search text to the controller. The tab strip is hidden while the text is
        /// non-blank and shown again when it is blank or whitespace, regardless of how many tabs
        /// CreateTabs left.
        /// </summary>
        private void ToolBar_SearchTextChanged(object sender, ConfigEditorTools.SearchEventArgs e)
        {
            if (this.mGridController != null)
            {
                this.mGridController.SearchText = e.SearchText;
                if (string.IsNullOrWhiteSpace(e.SearchText))
                {
                    this.tsTabs.Visible = true;
                }
                else
                {
                    this.tsTabs.Visible = false;
                }
            }
        }

        public Image FilterImage
        {
            get
            {
                return this.ToolBar.FilterImage;
            }
            set
            {
                this.ToolBar.FilterImage = value;
            }
        }
    }
}
