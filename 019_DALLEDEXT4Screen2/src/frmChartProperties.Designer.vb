<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChartProperties
    Inherits DALLEDEX.APIPlus.frmTheme

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents grdConfigGrid As DALLEDEX.T4Grid.T4Grid
    Friend WithEvents lblBottom As System.Windows.Forms.Label
    Friend WithEvents ceTools As DALLEDEX.T4Grid.Configuration.ConfigEditorTools
    Friend WithEvents ddTabs As DropDownTabStrip2

    Private components As System.ComponentModel.IContainer


        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ddTabs = New DALLEDEX.T4Screen2.DropDownTabStrip2()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.grdConfigGrid = New DALLEDEX.T4Grid.T4Grid()
        Me.lblBottom = New System.Windows.Forms.Label()
        Me.ceTools = New DALLEDEX.T4Grid.Configuration.ConfigEditorTools()
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ddTabs
        '
        Me.ddTabs.AllowNoActiveTab = False
        Me.ddTabs.AutoSize = True
        Me.ddTabs.Dock = System.Windows.Forms.DockStyle.Top
        Me.ddTabs.DockPaddingAll = 0
        Me.ddTabs.FontMaxSize = 20!
        Me.ddTabs.FontMinSize = 6!
        Me.ddTabs.HideScroll = False
        Me.ddTabs.Location = New System.Drawing.Point(1, 26)
        Me.ddTabs.Name = "ddTabs"
        Me.ddTabs.ScaleMode = DALLEDEX.APIPlus.ImageScaleMode.FontScale
        Me.ddTabs.Size = New System.Drawing.Size(307, 20)
        Me.ddTabs.TabIndex = 1
        Me.ddTabs.TabStop = False
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer1.Location = New System.Drawing.Point(1, 46)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.grdConfigGrid)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.lblBottom)
        Me.SplitContainer1.Size = New System.Drawing.Size(307, 354)
        Me.SplitContainer1.SplitterDistance = 287
        Me.SplitContainer1.TabIndex = 57
        '
        'grdConfigGrid
        '
        Me.grdConfigGrid.AdvancedAsyncQueueing = True
        Me.grdConfigGrid.AllColumnsSameWidth = False
        Me.grdConfigGrid.AllowUserSorting = True
        Me.grdConfigGrid.AsyncMode = DALLEDEX.T4Grid.AsyncMode.Synchronous
        Me.grdConfigGrid.AsyncQueueingInterval = 100
        Me.grdConfigGrid.AutoOpenComboEditors = False
        Me.grdConfigGrid.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.grdConfigGrid.AutoSizeRowHeights = False
        Me.grdConfigGrid.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.grdConfigGrid.BestFitMaxRows = 0
        Me.grdConfigGrid.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.grdConfigGrid.ColumnHeaderHeight = 17
        Me.grdConfigGrid.ColumnHeaderVisisble = True
        Me.grdConfigGrid.DefaultRowHeight = 17
        Me.grdConfigGrid.DisplaySortGlyphs = True
        Me.grdConfigGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdConfigGrid.EditMode = DALLEDEX.T4Grid.EditMode.SingleClickEdit
        Me.grdConfigGrid.FocusMode = DALLEDEX.T4Grid.FocusMode.ActiveCell
        Me.grdConfigGrid.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.grdConfigGrid.GridlineColor = System.Drawing.Color.DarkGray
        Me.grdConfigGrid.GridLines = DALLEDEX.T4Grid.GridLines.Horizontal_Vertical
        Me.grdConfigGrid.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.TopLevelOnly
        Me.grdConfigGrid.GroupMode = DALLEDEX.T4Grid.GroupMode.None
        Me.grdConfigGrid.GroupRowHeight = 17
        Me.grdConfigGrid.GroupRowPrefix = "%cap%: "
        Me.grdConfigGrid.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.Mixed
        Me.grdConfigGrid.IndentGroups = True
        Me.grdConfigGrid.LimitRows = False
        Me.grdConfigGrid.Location = New System.Drawing.Point(0, 0)
        Me.grdConfigGrid.ManualSort = False
        Me.grdConfigGrid.Name = "grdConfigGrid"
        Me.grdConfigGrid.PruneMethod = DALLEDEX.T4Grid.PruneMethod.RowLimitAndResort
        Me.grdConfigGrid.RowHeaderVisisble = False
        Me.grdConfigGrid.RowHeaderWidth = 14
        Me.grdConfigGrid.RowIDDataIndex = -1
        Me.grdConfigGrid.RowLimit = 0
        Me.grdConfigGrid.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.ItemScroll
        Me.grdConfigGrid.SelectionMode = DALLEDEX.T4Grid.SelectionMode.Enhanced
        Me.grdConfigGrid.SelectOnRightButton = True
        Me.grdConfigGrid.Size = New System.Drawing.Size(307, 287)
        Me.grdConfigGrid.TabIndex = 2
        Me.grdConfigGrid.TabStop = False
        Me.grdConfigGrid.Text = "T4Grid1"
        Me.grdConfigGrid.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.GDI
        Me.grdConfigGrid.VisibleRowLimit = -1
        Me.grdConfigGrid.WheelScrollRows = 3
        Me.grdConfigGrid.WrapColumnFocus = True
        Me.grdConfigGrid.WrapRowFocus = False
        '
        'lblBottom
        '
        Me.lblBottom.BackColor = System.Drawing.SystemColors.Control
        Me.lblBottom.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblBottom.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblBottom.Location = New System.Drawing.Point(0, 0)
        Me.lblBottom.Name = "lblBottom"
        Me.lblBottom.Size = New System.Drawing.Size(307, 63)
        Me.lblBottom.TabIndex = 3
        '
        'ceTools
        '
        Me.ceTools.Dock = System.Windows.Forms.DockStyle.Top
        Me.ceTools.EditorBackColor = System.Drawing.Color.White
        Me.ceTools.EditorForeColor = System.Drawing.Color.Black
        Me.ceTools.FilterImage = Nothing
        Me.ceTools.LabelForeColor = System.Drawing.Color.Black
        Me.ceTools.Location = New System.Drawing.Point(1, 1)
        Me.ceTools.Margin = New System.Windows.Forms.Padding(4)
        Me.ceTools.Name = "ceTools"
        Me.ceTools.Size = New System.Drawing.Size(307, 25)
        Me.ceTools.TabIndex = 0
        Me.ceTools.Visible = False
        '
        'frmChartProperties
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(309, 401)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.ddTabs)
        Me.Controls.Add(Me.ceTools)
        Me.CustomTitleBar = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmChartProperties"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.ShowIcon = False
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainer1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
