/*
 * Shows configuration parameters as a WinForms control, with a category tree on the left and a
 * grid on the right. A ConfigurationGridController fills the grid from an IConfigHost. CreateTabs
 * keeps the tree in step with the controller's visible categories and runs on load, on InitEditor,
 * on the controller's CategoriesChanged and on the host's ConfigurationChanged. Selecting a tree
 * node pushes its key into the controller's CategoryFilter, and hovering a grid row shows that
 * parameter's description in the hint panel or a floating TipWindow, depending on
 * TipDisplayMethod. The host event subscription is removed in Dispose and before InitEditor swaps
 * hosts, and ConfigHint splits a description at its <window> tags into panel text and window text.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

using DALLEDEX.T4Grid.TextRendering;

namespace DALLEDEX.T4Grid.Configuration
{
    public class ConfigEditorTree : UserControl
    {
        /// <summary>
        /// Stays null after the parameterless constructor until InitEditor runs, which is why
        /// CreateTabs, AfterSelect and the search handler check it first.
        /// </summary>
        private ConfigurationGridController mGridController;
        /// <summary>
        /// The host whose ConfigurationChanged event this control listens to; the handler is
        /// removed before the field is cleared or replaced.
        /// </summary>
        private IConfigHost mConfigHost;
        /// <summary>
        /// Created on first use by GetTipWindow and reused across hovers; closing it only hides it.
        /// </summary>
        private TipWindow mTipWindow;
        /// <summary>
        /// Starts false to match the designer, which creates ToolBar hidden.
        /// </summary>
        private bool mblnShowToolBar;
        private IContainer components;
        private SplitContainer splitContainer1;
        private TreeView CategoryTree;
        protected SplitContainer splitContainer2;
        protected T4Grid ConfigGrid;
        private MarkupLabel HintLabel;
        private ConfigEditorTools ToolBar;
        /// <summary>
        /// Node key (a dotted category ID) to select once the tree is built; an empty or unmatched
        /// value selects the first root node instead.
        /// </summary>
        private string mInitialCategory = string.Empty;
        private bool mShowGroups = true;
        private TipMethod mTipMethod = TipMethod.TipWindow;
        /// <summary>
        /// Height of the hint panel, which is the fixed bottom panel of splitContainer2; 72 matches
        /// HintLabel's designer height.
        /// </summary>
        private int mTipPanelHeight = 72;
        /// <summary>
        /// Tree pane width saved when a search collapses the pane and restored when the search text
        /// is cleared; 192 matches the designer's splitter distance.
        /// </summary>
        private int miLastSplitterDistance = 192;

        /// <summary>
        /// Used by the designer; the tree stays empty until InitEditor supplies a host, because
        /// CreateTabs does nothing without a controller.
        /// </summary>
        public ConfigEditorTree()
        {
            InitializeComponent();
        }
        public ConfigEditorTree(IConfigHost host, string selectedCategory, string selectedComponent, string filter)
        {
            InitializeComponent();
            mInitialCategory = selectedCategory;
            mGridController = new ConfigurationGridController(host, ConfigGrid);
            mGridController.Filter = filter;
            mGridController.CategoriesChanged += mGridController_CategoriesChanged;
            // The bottom panel is fixed, so the splitter is placed from the bottom, e.g. a height
            // of 407 minus 72 gives a distance of 335.
            splitContainer2.SplitterDistance = splitContainer2.Height - mTipPanelHeight;
            mConfigHost = host;
            mConfigHost.ConfigurationChanged += mConfigHost_ConfigurationChanged;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            // The host's event holds a reference to this control until the handler is removed, so
            // it is unhooked here along with the components.
            if (disposing && mConfigHost != null)
            {
                mConfigHost.ConfigurationChanged -= mConfigHost_ConfigurationChanged;
                mConfigHost = null;
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Binds the editor to a host after construction or rebinds it to another one; an existing
        /// controller is reused by swapping its host components rather than being rebuilt.
        /// </summary>
        public void InitEditor(IConfigHost host, string selectedCategory, string selectedComponent, string filter)
        {
            mInitialCategory = selectedCategory ;
            // Unhook the previous host first so it no longer triggers CreateTabs on this control.
            if (mConfigHost != null)
            {
                mConfigHost.ConfigurationChanged -= mConfigHost_ConfigurationChanged;
                mConfigHost = null;
            }
            if (mGridController == null)
            {
                mGridController = new ConfigurationGridController(host, ConfigGrid);
                mGridController.Filter = filter;
                mGridController.CategoriesChanged += mGridController_CategoriesChanged;
            }
            else
            {
                mGridController.RemoveAllHostComponents();
                mGridController.AddHostComponent(host);
                mGridController.Filter = filter;
            }
            mConfigHost = host;
            mConfigHost.ConfigurationChanged += mConfigHost_ConfigurationChanged;
            // The tree must be built before a node can be selected below.
            CreateTabs();
            try
            {
                // The designer sets this to false; from here on the selection is hidden while the
                // tree lacks focus.
                CategoryTree.HideSelection = true;
                if (CategoryTree.Nodes.Count > 0)
                {
                    // The string indexer looks up keys only among root nodes, so a nested initial
                    // category is not found here and the first root is selected instead.
                    if (!String.IsNullOrEmpty(mInitialCategory) && CategoryTree.Nodes[mInitialCategory] != null)
                    {
                        CategoryTree.SelectedNode = CategoryTree.Nodes[mInitialCategory];
                    }
                    else
                    {
                        CategoryTree.SelectedNode = CategoryTree.Nodes[0];
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ConfigEditor.InitEditor(), Error: {0}", ex);
            }
        }
        public T4Grid GridControl
        {
            get { return ConfigGrid; }
        }
        public TreeView TreeViewControl
        {
            get { return CategoryTree; }
        }

        public Image FilterImage
        {
            get { return ToolBar.FilterImage; }
            set { ToolBar.FilterImage = value; }
        }
        /// <summary>
        /// The hint panel is shown only for TipPanel; TipWindow and None collapse it.
        /// </summary>
        public TipMethod TipDisplayMethod
        {
            get { return mTipMethod; }
            set
            {
                mTipMethod = value;
                splitContainer2.Panel2Collapsed = (value != TipMethod.TipPanel);
            }
        }
        /// <summary>
        /// Moves the splitter so the bottom panel gets exactly this height, e.g. 100 on a 407-pixel
        /// container gives a distance of 307.
        /// </summary>
        public int TipPanelHeight
        {
            get { return mTipPanelHeight; }
            set
            {
                mTipPanelHeight = value;
                splitContainer2.SplitterDistance = splitContainer2.Height - mTipPanelHeight;
            }
        }
        /// <summary>
        /// When false, group rows get zero height and ConfigGrid_CustomDrawGroupRow marks their
        /// drawing as handled.
        /// </summary>
        public bool ShowGroups
        {
            get { return mShowGroups; }
            set
            {
                mShowGroups = value;
                if(!value)
                    ConfigGrid.GroupRowHeight = 0;
            }
        }
        /// <summary>
        /// Reads and writes the controller directly, so it is usable only after the host
        /// constructor or InitEditor has created one.
        /// </summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public String Filter
        {
            get { return mGridController.Filter; }
            set { mGridController.Filter = value; }
        }
        private void mGridController_CategoriesChanged(object sender, ConfigurationGridController.CategoriesChangedEventArgs e)
        {
            CreateTabs();
        }
        /// <summary>
        /// Rebuilds the tree and reapplies the current theme colours, the same steps the Load
        /// handler performs.
        /// </summary>
        private void mConfigHost_ConfigurationChanged(object sender, EventArgs e)
        {
            CreateTabs();

            HintLabel.BackColor = T4Grid.EditorThemeStyles.ControlBackColor;
            HintLabel.ForeColor = T4Grid.EditorThemeStyles.ControlTextColor;
            splitContainer1.BackColor = T4Grid.EditorThemeStyles.SplitterColor;
            ToolBar.LabelForeColor = T4Grid.EditorThemeStyles.ControlTextColor;
            ToolBar.BackColor = T4Grid.EditorThemeStyles.FormBackColor;
            ToolBar.EditorBackColor = T4Grid.EditorThemeStyles.EditorBackColor;
            ToolBar.EditorForeColor = T4Grid.EditorThemeStyles.EditorTextColor;
        }

        /// <summary>
        /// Builds the tree, applies theme colours, expands every node and selects the initial or
        /// first root category.
        /// </summary>
        private void ConfigEditorTree_Load(object sender, EventArgs e)
        {
            try
            {
                CreateTabs();

                HintLabel.BackColor = T4Grid.EditorThemeStyles.ControlBackColor;
                HintLabel.ForeColor = T4Grid.EditorThemeStyles.ControlTextColor;
                // Clears the designer's placeholder text.
                HintLabel.Text = "";

                splitContainer1.BackColor = T4Grid.EditorThemeStyles.SplitterColor;
                ToolBar.LabelForeColor = T4Grid.EditorThemeStyles.ControlTextColor;
                ToolBar.BackColor = T4Grid.EditorThemeStyles.FormBackColor;
                ToolBar.EditorBackColor = T4Grid.EditorThemeStyles.EditorBackColor;
                ToolBar.EditorForeColor = T4Grid.EditorThemeStyles.EditorTextColor;

                CategoryTree.ExpandAll();
                if (CategoryTree.Nodes.Count > 0)
                {
                    if (!String.IsNullOrEmpty(mInitialCategory) && CategoryTree.Nodes[mInitialCategory] != null)
                    {
                        CategoryTree.SelectedNode = CategoryTree.Nodes[mInitialCategory];
                    }
                    else
                    {
                        CategoryTree.SelectedNode = CategoryTree.Nodes[0];
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ConfigEditor.ConfigEditor_Load(), Error: {0}", ex);
            }
        }
        /// <summary>
        /// Node keys are the dotted category IDs, so the selected node's Name serves directly as
        /// the controller's category filter.
        /// </summary>
        private void CategoryTree_AfterSelect(object sender, TreeViewEventArgs e)
        {
            if (mGridController != null)
            {
                // Falls back to the first root node when nothing is selected.
                if (CategoryTree.SelectedNode == null && CategoryTree.GetNodeCount(false) > 0)
                {
                    CategoryTree.SelectedNode = CategoryTree.Nodes[0];
                }
                if (CategoryTree.SelectedNode != null)
                {
                    mGridController.CategoryFilter = CategoryTree.SelectedNode.Name;
                }
                else
                {
                    Tracing.ErrorTrace("ConfigEditor.CategoryTree_AfterSelect(), Selected tab is null.");
                }
            }
        }
        private void ConfigGrid_MouseMove(object sender, MouseEventArgs e)
        {
            // Tips are skipped while a cell is being edited or a mouse button is held, so dragging
            // and editing do not flash hints.
            if (mTipMethod != TipMethod.None && !ConfigGrid.IsEditing && Control.MouseButtons == MouseButtons.None)
            {
                string strDescription = String.Empty;
                HitInfo hit = ConfigGrid.ComputeHitInfo(e.Location);
                if (hit.Column != null && hit.Row != null && !hit.InGroupHeader)
                {
                    // Column 2 of a grid row holds the ConfigParameter; any other hit (header,
                    // group row, empty area) leaves the description empty.
                    ConfigParameter param = hit.Row[2] as ConfigParameter;
                    if (param != null)
                    {
                        strDescription = param.ParamDescription;
                    }
                }
                // In panel mode the plain hint goes to the label and only a <window> section, if
                // present, opens the floating window.
                if (mTipMethod == TipMethod.TipPanel)
                {
                    ConfigHint hint = new ConfigHint(strDescription);
                    HintLabel.Text = hint.HintText;
                    if (!string.IsNullOrEmpty(hint.WindowText))
                    {
                        TipWindow window = GetTipWindow();
                        if (window != null)
                        {
                            // The window is anchored at the grid's right edge, level with the top
                            // of the hovered row's Value cell, and converted to screen coordinates
                            // because it is a separate window.
                            GridColumn column = ConfigGrid.Columns["Value"];
                            if (column != null)
                            {
                                Rectangle cellRect = ConfigGrid.GetCellRect(hit.Row, column);
                                Point gridRightPoint = new Point(ConfigGrid.Right, cellRect.Top);
                                gridRightPoint = ConfigGrid.PointToScreen(gridRightPoint);
                                window.Display(hit.Row.DataRow.RowId, hint.WindowText, gridRightPoint);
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
                    // In window mode the whole description goes to the floating window; an empty
                    // description closes it.
                    if (string.IsNullOrEmpty(strDescription))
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
                                Point gridRightPoint = new Point(ConfigGrid.Right, cellRect.Top);
                                gridRightPoint = ConfigGrid.PointToScreen(gridRightPoint);
                                window.Display(hit.Row.DataRow.RowId, strDescription, gridRightPoint);
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Clears whatever the current tip method showed once the mouse leaves the grid.
        /// </summary>
        private void ConfigGrid_MouseLeave(object sender, EventArgs e)
        {
            if (mTipMethod == TipMethod.TipPanel)
            {
                HintLabel.Text = string.Empty;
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
            if (!mShowGroups) e.Handled = true ;
        }
        /// <summary>
        /// Returns the cached window unless it has been disposed, in which case a new one is made
        /// for the parent form.
        /// </summary>
        private TipWindow GetTipWindow()
        {
            if (mTipWindow != null && !mTipWindow.IsDisposed)
            {
                return mTipWindow;
            }
            else
            {
                // pass the owner form so the tip window will close
                // when the owner form is closed since we don't want
                // to dispose the tip window when the configuration form is closed;
                // note, closing tip window simply hides it, it does not dispose it
                mTipWindow = new TipWindow(this.ParentForm);
                return mTipWindow;
            }
        }
        /// <summary>
        /// Only toggles the toolbar when the value actually changes.
        /// </summary>
        public bool ShowTools
        {
            get { return mblnShowToolBar; }
            set
            {
                if (mblnShowToolBar != value)
                {
                    mblnShowToolBar = value;
                    ToolBar.Visible = value;
                }
            }
        }
        #region Internal implementation
        /// <summary>
        /// Brings the tree in line with the controller's visible categories: adds missing nodes,
        /// removes nodes with no visible category below them, then reselects the current filter.
        /// </summary>
        private void CreateTabs()
        {
            if (mGridController != null)
            {
                try
                {
                    // remove the invisible categories, add visible categories that are missing
                    string filter = mGridController.CategoryFilter;

                    // Starts with every node key and strikes out each visible category and all its
                    // ancestors; what remains is deleted below. E.g. with visible
                    // "Display.Colors", AddNode ensures "Display" and "Display.Colors" exist, both
                    // are struck out, and a stale "Audio" node stays in the set and is removed.
                    HashSet<string> treeList = new HashSet<string>(GetTreeCategories());
                    foreach (IConfigCategory category in mGridController.GetVisibleCategories())
                    {
                        TreeNode node = AddNode(category.CategoryID);
                        if (node != null)
                        {
                            List<string> nodeNames = new List<string>();
                            while (node != null)
                            {
                                nodeNames.Add(node.Name);
                                node = node.Parent;    // walk up the tree
                            }
                            foreach (string nodeName in nodeNames)
                            {
                                if (treeList.Contains(nodeName))
                                {
                                    treeList.Remove(nodeName);
                                }
                            }
                        }
                    }
                    // remove any tree nodes that did not validate,
                    // that do not have a corresponding visible parameter category
                    foreach (var nodeName in treeList)
                    {
                        // treeList holds node keys, which are dotted category IDs, and Find
                        // matches those keys.
                        foreach (TreeNode node in CategoryTree.Nodes.Find(nodeName,true))
                        {
                            // Root nodes live in the tree's own collection, and children in their
                            // parent's.
                            if (node.Parent != null)
                            {
                                node.Parent.Nodes.Remove(node);
                            }
                            else
                            {
                                CategoryTree.Nodes.Remove(node);
                            }
                        }
                    }
                    // select current category
                    if (!string.IsNullOrEmpty(filter))
                    {
                        TreeNode[] matches = CategoryTree.Nodes.Find(filter,true);
                        if ( matches.Length > 0)
                        {
                            CategoryTree.SelectedNode = matches[0];
                        }
                        else if (CategoryTree.Nodes.Count > 0)
                        {
                            CategoryTree.SelectedNode = CategoryTree.Nodes[0];
                        }
                    }
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("ChartConfigWindow.CreateTabs(), Error: {0}", ex);
                }
            }
        }
        /// <summary>
        /// Finds or creates the node for a dotted category ID, creating missing ancestors by
        /// recursion first. Each node's key is the full ID and its text is the localized last
        /// segment, e.g. "Display.Colors.Text" creates "Display", then "Display.Colors", then the
        /// node shown as the localized "Text".
        /// </summary>
        private TreeNode AddNode(string category)
        {
            // The search is recursive, so an existing node is found at any depth and is never
            // duplicated.
            TreeNode[] matches = CategoryTree.Nodes.Find(category, true);
            if (matches.Length > 0)
            {
                return matches[0];
            }

            string[] components = category.Split('.');  // split path into components

            if (components.Length == 1)
            {
                // at root
                return CategoryTree.Nodes.Add(category, mConfigHost.ConfigContext.Localize(category));
            }
            else
            {
                // add parent path
                string parentCategory = string.Join(".", components, 0, components.Length - 1);
                TreeNode parent = AddNode(parentCategory); // recursion
                if (parent != null)
                {
                    // add the node under the parent
                    return parent.Nodes.Add(category, mConfigHost.ConfigContext.Localize(components[components.Length - 1]));
                }
            }
            // Reached only when creating the parent failed.
            return null;
        }
        /// <summary>
        /// Collects the key of every node, depth-first, by recursing through GetNodes from each
        /// root.
        /// </summary>
        private List<string> GetTreeCategories()
        {
            List<string> result = new List<string>();
            foreach (TreeNode node in CategoryTree.Nodes)
            {
                GetNodes(node, result);
            }
            return result;
        }
        private void GetNodes(TreeNode node, List<string> categories)
        {
            categories.Add(node.Name) ;
            foreach (TreeNode child in node.Nodes)
            {
                GetNodes(child, categories);
            }
        }

        /// <summary>
        /// Nodes whose key is not among the controller's categories exist only as ancestors and
        /// cannot be selected. Selection is redirected to the first child, e.g. clicking "Display"
        /// selects "Display.Colors". The redirect is posted with BeginInvoke so it runs after this
        /// cancelled selection has finished.
        /// </summary>
        private void CategoryTree_BeforeSelect(object sender, TreeViewCancelEventArgs e)
        {
            HashSet<string> categories = new HashSet<string>(mGridController.Categories.Select(c => c.CategoryID));
            if (!categories.Contains(e.Node.Name))
            {
                e.Cancel = true;
                if (e.Node.FirstNode != null)
                {
                    BeginInvoke((Action)(() =>
                    {
                        CategoryTree.SelectedNode = e.Node.FirstNode;
                    }));
                }
            }
        }
        /// <summary>
        /// A non-empty search collapses the tree pane to zero width and saves its width, and
        /// clearing the search restores it. The Panel1MinSize checks make each step happen once per
        /// transition, e.g. width 192 is saved on the first keystroke and restored only when the
        /// text becomes blank.
        /// </summary>
        private void ToolBar_SearchTextchanged(object sender, ConfigEditorTools.SearchEventArgs e)
        {
            if (mGridController != null)
            {
                mGridController.SearchText = e.SearchText;
                if (String.IsNullOrWhiteSpace(e.SearchText))
                {
                    if (splitContainer1.Panel1MinSize != 25)
                    {
                        splitContainer1.Panel1MinSize = 25;
                        splitContainer1.SplitterDistance = miLastSplitterDistance;
                    }
                }
                else
                {
                    if (splitContainer1.Panel1MinSize != 0)
                    {
                        miLastSplitterDistance = splitContainer1.SplitterDistance;
                        splitContainer1.Panel1MinSize = 0;
                        splitContainer1.SplitterDistance = 0;
                    }
                }
            }
        }

        /// <summary>
        /// Keeps the toolbar's background in step with the control's.
        /// </summary>
        public override Color BackColor
        {
            get
            {
                return base.BackColor;
            }
            set
            {
                base.BackColor = value;
                ToolBar.BackColor = value;
            }
        }
        #endregion

        #region Component Designer generated code
        /// <summary>
        /// Lays out the tree in the left pane of splitContainer1, and splitContainer2 in the right
        /// pane with the grid on top and the hint label below; the toolbar is docked at the top and
        /// starts hidden.
        /// </summary>
        private void InitializeComponent()
        {
            this.splitContainer1 = new SplitContainer();
            this.CategoryTree = new TreeView();
            this.splitContainer2 = new SplitContainer();
            this.ConfigGrid = new T4Grid();
            this.HintLabel = new MarkupLabel();
            this.ToolBar = new ConfigEditorTools();
            ((ISupportInitialize)(this.splitContainer1)).BeginInit();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            ((ISupportInitialize)(this.splitContainer2)).BeginInit();
            this.splitContainer2.Panel1.SuspendLayout();
            this.splitContainer2.Panel2.SuspendLayout();
            this.splitContainer2.SuspendLayout();
            this.SuspendLayout();
            // 
            // splitContainer1
            // 
            this.splitContainer1.Dock = DockStyle.Fill;
            this.splitContainer1.FixedPanel = FixedPanel.Panel1;
            this.splitContainer1.Location = new Point(0, 25);
            this.splitContainer1.Name = "splitContainer1";
            this.splitContainer1.Panel1.Controls.Add(this.CategoryTree);
            this.splitContainer1.Panel2.Controls.Add(this.splitContainer2);
            this.splitContainer1.Size = new Size(501, 407);
            this.splitContainer1.SplitterDistance = 192;
            this.splitContainer1.TabIndex = 4;
            this.splitContainer1.TabStop = false;
            // 
            // CategoryTree
            // 
            this.CategoryTree.BorderStyle = BorderStyle.None;
            this.CategoryTree.Dock = DockStyle.Fill;
            this.CategoryTree.FullRowSelect = true;
            this.CategoryTree.HideSelection = false;
            this.CategoryTree.Location = new Point(0, 0);
            this.CategoryTree.Name = "CategoryTree";
            this.CategoryTree.PathSeparator = ".";
            this.CategoryTree.Size = new Size(192, 407);
            this.CategoryTree.TabIndex = 1;
            this.CategoryTree.TabStop = false;
            this.CategoryTree.BeforeSelect += new TreeViewCancelEventHandler(this.CategoryTree_BeforeSelect);
            this.CategoryTree.AfterSelect += new TreeViewEventHandler(this.CategoryTree_AfterSelect);
            // 
            // splitContainer2
            // 
            this.splitContainer2.Dock = DockStyle.Fill;
            this.splitContainer2.FixedPanel = FixedPanel.Panel2;
            this.splitContainer2.Location = new Point(0, 0);
            this.splitContainer2.Name = "splitContainer2";
            this.splitContainer2.Orientation = Orientation.Horizontal;
            this.splitContainer2.Panel1.Controls.Add(this.ConfigGrid);
            this.splitContainer2.Panel2.Controls.Add(this.HintLabel);
            this.splitContainer2.Size = new Size(305, 407);
            this.splitContainer2.SplitterDistance = 331;
            this.splitContainer2.TabIndex = 5;
            this.splitContainer2.TabStop = false;
            // 
            // ConfigGrid
            // 
            this.ConfigGrid.AdvancedAsyncQueueing = true;
            this.ConfigGrid.AllColumnsSameWidth = false;
            this.ConfigGrid.AllowUserSorting = true;
            this.ConfigGrid.AsyncMode = AsyncMode.Asynchronous;
            this.ConfigGrid.AsyncQueueingInterval = 100;
            this.ConfigGrid.AutoOpenComboEditors = false;
            this.ConfigGrid.AutoSizeOnFontChange = BestFitType.None;
            this.ConfigGrid.AutoSizeRowHeights = false;
            this.ConfigGrid.BackColor = SystemColors.AppWorkspace;
            this.ConfigGrid.BestFitMaxRows = 0;
            this.ConfigGrid.ColumnHeaderBorderColor = Color.DarkGray;
            this.ConfigGrid.ColumnHeaderHeight = 17;
            this.ConfigGrid.ColumnHeaderVisisble = true;
            this.ConfigGrid.DefaultRowHeight = 17;
            this.ConfigGrid.DisplaySortGlyphs = true;
            this.ConfigGrid.Dock = DockStyle.Fill;
            this.ConfigGrid.EditMode = EditMode.None;
            this.ConfigGrid.FocusMode = FocusMode.CellFocus;
            this.ConfigGrid.GridAppWorkspace = SystemColors.AppWorkspace;
            this.ConfigGrid.GridlineColor = Color.DarkGray;
            this.ConfigGrid.GridLines = GridLines.Horizontal;
            this.ConfigGrid.GroupCollapseMode = GroupCollapseMode.DefaultExpanded;
            this.ConfigGrid.GroupMode = GroupMode.NoGrouping;
            this.ConfigGrid.GroupRowHeight = 17;
            this.ConfigGrid.GroupRowPrefix = "%cap%: ";
            this.ConfigGrid.GroupSelectionMode = GroupSelectionMode.NoSelection;
            this.ConfigGrid.IndentGroups = true;
            this.ConfigGrid.LimitRows = false;
            this.ConfigGrid.Location = new Point(0, 0);
            this.ConfigGrid.ManualSort = false;
            this.ConfigGrid.Name = "ConfigGrid";
            this.ConfigGrid.PruneMethod = PruneMethod.LastSorted;
            this.ConfigGrid.RowHeaderVisisble = false;
            this.ConfigGrid.RowHeaderWidth = 14;
            this.ConfigGrid.RowIDDataIndex = -1;
            this.ConfigGrid.RowLimit = 0;
            this.ConfigGrid.ScrollBehavior = ScrollBehavior.Default;
            this.ConfigGrid.SelectionMode = SelectionMode.SingleRow;
            this.ConfigGrid.SelectOnRightButton = true;
            this.ConfigGrid.Size = new Size(305, 331);
            this.ConfigGrid.TabIndex = 2;
            this.ConfigGrid.TabStop = false;
            this.ConfigGrid.Text = "t4Grid1";
            this.ConfigGrid.TextRenderMode = TextRenderMode.PerfectMeasureGDIPlus;
            this.ConfigGrid.VisibleRowLimit = -1;
            this.ConfigGrid.WheelScrollRows = 3;
            this.ConfigGrid.WrapColumnFocus = true;
            this.ConfigGrid.WrapRowFocus = false;
            this.ConfigGrid.CustomDrawGroupRow += new T4Grid.CustomDrawGroupRowEventHandler(this.ConfigGrid_CustomDrawGroupRow);
            this.ConfigGrid.MouseLeave += new EventHandler(this.ConfigGrid_MouseLeave);
            this.ConfigGrid.MouseMove += new MouseEventHandler(this.ConfigGrid_MouseMove);
            // 
            // HintLabel
            // 
            this.HintLabel.AnchorForeColor = Color.Blue;
            this.HintLabel.BackColor = SystemColors.ButtonFace;
            this.HintLabel.Dock = DockStyle.Fill;
            this.HintLabel.Font = new Font("Microsoft Sans Serif", 9.75F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(0)));
            this.HintLabel.ForeColor = Color.Black;
            this.HintLabel.InternalMargin = 6;
            this.HintLabel.Location = new Point(0, 0);
            this.HintLabel.MarkBackColor = Color.Yellow;
            this.HintLabel.Name = "HintLabel";
            this.HintLabel.Size = new Size(305, 72);
            this.HintLabel.TabIndex = 3;
            this.HintLabel.TabStop = false;
            this.HintLabel.Text = "Tip Panel";
            // 
            // ToolBar
            // 
            this.ToolBar.Dock = DockStyle.Top;
            this.ToolBar.Location = new Point(0, 0);
            this.ToolBar.Name = "ToolBar";
            this.ToolBar.Size = new Size(501, 25);
            this.ToolBar.TabIndex = 0;
            this.ToolBar.Visible = false;
            this.ToolBar.SearchTextChanged += new EventHandler<ConfigEditorTools.SearchEventArgs>(this.ToolBar_SearchTextchanged);
            // 
            // ConfigEditorTree
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(this.splitContainer1);
            this.Controls.Add(this.ToolBar);
            this.Name = "ConfigEditorTree";
            this.Size = new Size(501, 432);
            this.Load += new EventHandler(this.ConfigEditorTree_Load);
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            ((ISupportInitialize)(this.splitContainer1)).EndInit();
            this.splitContainer1.ResumeLayout(false);
            this.splitContainer2.Panel1.ResumeLayout(false);
            this.splitContainer2.Panel2.ResumeLayout(false);
            ((ISupportInitialize)(this.splitContainer2)).EndInit();
            this.splitContainer2.ResumeLayout(false);
            this.ResumeLayout(false);
        }
        #endregion
    }
    /// <summary>
    /// Splits a parameter description into the text for the hint panel and the text inside the
    /// first &lt;window&gt;…&lt;/window&gt; pair, which is shown in the floating window.
    /// </summary>
    internal class ConfigHint
    {
        public readonly string mHintText;
        public readonly string mWindowText;
        public ConfigHint(string hinttext)
        {
            if (hinttext.Contains("<window>"))
            {
                int start = hinttext.IndexOf("<window>", StringComparison.InvariantCultureIgnoreCase);
                int end = hinttext.IndexOf("</window>", StringComparison.InvariantCultureIgnoreCase);

                // Both tags must be found with the opening tag first; otherwise the whole text
                // stays as hint text and WindowText stays null.
                if ((start < end) && (start >= 0) && (end >= 0) )
                {
                    // Takes the section including both tags, with 9 being the length of
                    // "</window>". E.g. "Size of font.<window>Details</window>" gives start 13 and
                    // end 28, so length 24, hint text "Size of font." and window text "Details".
                    mWindowText = hinttext.Substring(start, (end - start) + 9);
                    // Replace removes every occurrence of the section, not only the first.
                    mHintText = hinttext.Replace(mWindowText, "");
                    mWindowText = mWindowText.Replace("<window>", "");
                    mWindowText = mWindowText.Replace("</window>", "");
                }
                else
                {
                    mHintText = hinttext;
                }
            }
            else
            {
                // Without an opening tag WindowText stays null, which MouseMove treats the same as
                // empty.
                mHintText = hinttext;
            }
        }
        public string HintText
        {
            get { return mHintText; }
        }
        public string WindowText
        {
            get { return mWindowText; }
        }
    }
}
