namespace DALLEDEX.T4Grid.Configuration
{
    partial class ConfigEditor2
    {
        private System.ComponentModel.IContainer components = null;
        protected System.Windows.Forms.SplitContainer splitContainer1;
        protected T4Grid ConfigGrid;
        private TextRendering.MarkupLabel HintLabel;
        private System.Windows.Forms.ToolStrip tsTabs;
        private ConfigEditorTools ToolBar;

        private void InitializeComponent()
        {
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.ConfigGrid = new T4Grid();
            this.tsTabs = new System.Windows.Forms.ToolStrip();
            this.ToolBar = new ConfigEditorTools();
            this.HintLabel = new TextRendering.MarkupLabel();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).BeginInit();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            this.SuspendLayout();
            // 
            // splitContainer1
            // 
            this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2;
            this.splitContainer1.Location = new System.Drawing.Point(0, 0);
            this.splitContainer1.Name = "splitContainer1";
            this.splitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // splitContainer1.Panel1
            // 
            this.splitContainer1.Panel1.Controls.Add(this.ConfigGrid);
            this.splitContainer1.Panel1.Controls.Add(this.tsTabs);
            this.splitContainer1.Panel1.Controls.Add(this.ToolBar);
            // 
            // splitContainer1.Panel2
            // 
            this.splitContainer1.Panel2.Controls.Add(this.HintLabel);
            this.splitContainer1.Size = new System.Drawing.Size(316, 497);
            this.splitContainer1.SplitterDistance = 421;
            this.splitContainer1.TabIndex = 6;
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
            this.ConfigGrid.BackColor = System.Drawing.SystemColors.AppWorkspace;
            this.ConfigGrid.BestFitMaxRows = 0;
            this.ConfigGrid.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray;
            this.ConfigGrid.ColumnHeaderHeight = 17;
            this.ConfigGrid.ColumnHeaderVisisble = true;
            this.ConfigGrid.DefaultRowHeight = 17;
            this.ConfigGrid.DisplaySortGlyphs = true;
            this.ConfigGrid.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ConfigGrid.EditMode = EditMode.None;
            this.ConfigGrid.FocusMode = FocusMode.CellFocus;
            this.ConfigGrid.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace;
            this.ConfigGrid.GridlineColor = System.Drawing.Color.DarkGray;
            this.ConfigGrid.GridLines = GridLines.Horizontal;
            this.ConfigGrid.GroupCollapseMode = GroupCollapseMode.DefaultExpanded;
            this.ConfigGrid.GroupMode = GroupMode.NoGrouping;
            this.ConfigGrid.GroupRowHeight = 17;
            this.ConfigGrid.GroupRowPrefix = "%cap%: ";
            this.ConfigGrid.GroupSelectionMode = GroupSelectionMode.NoSelection;
            this.ConfigGrid.IndentGroups = true;
            this.ConfigGrid.LimitRows = false;
            this.ConfigGrid.Location = new System.Drawing.Point(0, 50);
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
            this.ConfigGrid.Size = new System.Drawing.Size(316, 371);
            this.ConfigGrid.TabIndex = 2;
            this.ConfigGrid.Text = "t4Grid1";
            this.ConfigGrid.TextRenderMode = TextRenderMode.PerfectMeasureGDIPlus;
            this.ConfigGrid.VisibleRowLimit = -1;
            this.ConfigGrid.WheelScrollRows = 3;
            this.ConfigGrid.WrapColumnFocus = true;
            this.ConfigGrid.WrapRowFocus = false;
            this.ConfigGrid.CustomDrawGroupRow += new T4Grid.CustomDrawGroupRowEventHandler(this.ConfigGrid_CustomDrawGroupRow);
            this.ConfigGrid.Invalidated += new System.Windows.Forms.InvalidateEventHandler(this.ConfigGrid_Invalidated);
            this.ConfigGrid.Layout += new System.Windows.Forms.LayoutEventHandler(this.ConfigGrid_Layout);
            this.ConfigGrid.MouseLeave += new System.EventHandler(this.ConfigGrid_MouseLeave);
            this.ConfigGrid.MouseMove += new System.Windows.Forms.MouseEventHandler(this.ConfigGrid_MouseMove);
            // 
            // tsTabs
            // 
            this.tsTabs.CanOverflow = false;
            this.tsTabs.GripMargin = new System.Windows.Forms.Padding(0);
            this.tsTabs.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden;
            this.tsTabs.Location = new System.Drawing.Point(0, 25);
            this.tsTabs.MinimumSize = new System.Drawing.Size(500, 0);
            this.tsTabs.Name = "tsTabs";
            this.tsTabs.ShowItemToolTips = false;
            this.tsTabs.Size = new System.Drawing.Size(500, 25);
            this.tsTabs.TabIndex = 1;
            this.tsTabs.Text = "toolStrip1";
            // 
            // ToolBar
            // 
            this.ToolBar.Dock = System.Windows.Forms.DockStyle.Top;
            this.ToolBar.EditorBackColor = System.Drawing.SystemColors.Window;
            this.ToolBar.EditorForeColor = System.Drawing.SystemColors.WindowText;
            this.ToolBar.LabelForeColor = System.Drawing.SystemColors.ControlText;
            this.ToolBar.Location = new System.Drawing.Point(0, 0);
            this.ToolBar.Name = "ToolBar";
            this.ToolBar.Size = new System.Drawing.Size(316, 25);
            this.ToolBar.TabIndex = 0;
            this.ToolBar.Visible = false;
            this.ToolBar.SearchTextChanged += new System.EventHandler<ConfigEditorTools.SearchEventArgs>(this.ToolBar_SearchTextChanged);
            // 
            // HintLabel
            // 
            this.HintLabel.AnchorForeColor = System.Drawing.Color.Blue;
            this.HintLabel.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.HintLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.HintLabel.Font = new System.Drawing.Font("Microsoft Sans Serif", 9.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.HintLabel.ForeColor = System.Drawing.Color.Black;
            this.HintLabel.InternalMargin = 6;
            this.HintLabel.Location = new System.Drawing.Point(0, 0);
            this.HintLabel.MarkBackColor = System.Drawing.Color.Yellow;
            this.HintLabel.Name = "HintLabel";
            this.HintLabel.Size = new System.Drawing.Size(316, 72);
            this.HintLabel.TabIndex = 3;
            this.HintLabel.TabStop = false;
            this.HintLabel.Text = "Tip Panel";
            // 
            // ConfigEditor2
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.splitContainer1);
            this.Name = "ConfigEditor2";
            this.Size = new System.Drawing.Size(316, 497);
            this.Load += new System.EventHandler(this.ConfigEditor_Load);
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel1.PerformLayout();
            this.splitContainer1.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).EndInit();
            this.splitContainer1.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
