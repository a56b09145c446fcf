Namespace ModelManagement.GridEditors

    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Class StdDevEditorPopupForm
        Inherits APIPlus.frmThemePopup

        'Form overrides dispose to clean up the component list.
        <System.Diagnostics.DebuggerNonUserCode()> _
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If disposing AndAlso components IsNot Nothing Then
                    components.Dispose()
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try
        End Sub

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.grdSlope = New T4Grid.T4Grid()
            Me.pnlBottom = New System.Windows.Forms.Panel()
            Me.btnFloatStrikes = New APIPlus.BetterButton2()
            Me.btnClose = New APIPlus.BetterButton2()
            Me.pnlBottom.SuspendLayout()
            Me.SuspendLayout()
            '
            'grdSlope
            '
            Me.grdSlope.AdvancedAsyncQueueing = True
            Me.grdSlope.AllColumnsSameWidth = False
            Me.grdSlope.AllowUserSorting = False
            Me.grdSlope.AsyncMode = T4Grid.AsyncMode.Asynchronous
            Me.grdSlope.AsyncQueueingInterval = 100
            Me.grdSlope.AutoOpenComboEditors = False
            Me.grdSlope.AutoSizeOnFontChange = T4Grid.BestFitType.Default
            Me.grdSlope.AutoSizeRowHeights = False
            Me.grdSlope.BackColor = System.Drawing.SystemColors.AppWorkspace
            Me.grdSlope.BestFitMaxRows = 0
            Me.grdSlope.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
            Me.grdSlope.ColumnHeaderHeight = 20
            Me.grdSlope.ColumnHeaderVisisble = True
            Me.grdSlope.ColumnSizingEnabled = False
            Me.grdSlope.DefaultRowHeight = 20
            Me.grdSlope.DisplaySortGlyphs = True
            Me.grdSlope.Dock = System.Windows.Forms.DockStyle.Fill
            Me.grdSlope.EditMode = T4Grid.EditMode.OnEditMode
            Me.grdSlope.FocusMode = T4Grid.FocusMode.SingleCell
            Me.grdSlope.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
            Me.grdSlope.GridlineColor = System.Drawing.Color.DarkGray
            Me.grdSlope.GridLines = T4Grid.GridLines.Horizontal
            Me.grdSlope.GroupCollapseMode = T4Grid.GroupCollapseMode.Default
            Me.grdSlope.GroupMode = T4Grid.GroupMode.[Default]
            Me.grdSlope.GroupRowHeight = 20
            Me.grdSlope.GroupRowPrefix = "%cap%: "
            Me.grdSlope.GroupSelectionMode = T4Grid.GroupSelectionMode.One
            Me.grdSlope.HorizontalScrollBarBehavior = T4Grid.ScrollBarBehavior.Automatic
            Me.grdSlope.IndentGroups = True
            Me.grdSlope.LimitRows = False
            Me.grdSlope.Location = New System.Drawing.Point(0, 0)
            Me.grdSlope.ManualSort = False
            Me.grdSlope.Name = "grdSlope"
            Me.grdSlope.PruneMethod = T4Grid.PruneMethod.Safe
            Me.grdSlope.RowHeaderVisisble = False
            Me.grdSlope.RowHeaderWidth = 14
            Me.grdSlope.RowIDDataIndex = -1
            Me.grdSlope.RowLimit = 0
            Me.grdSlope.ScrollBehavior = T4Grid.ScrollBehavior.Fast
            Me.grdSlope.SelectionMode = T4Grid.SelectionMode.Single
            Me.grdSlope.SelectOnRightButton = True
            Me.grdSlope.Size = New System.Drawing.Size(377, 238)
            Me.grdSlope.TabIndex = 0
            Me.grdSlope.Text = "T4Grid1"
            Me.grdSlope.TextRenderMode = T4Grid.TextRenderMode.Default
            Me.grdSlope.VerticalScrollBarBehavior = T4Grid.ScrollBarBehavior.Automatic
            Me.grdSlope.VisibleRowLimit = -1
            Me.grdSlope.WheelScrollRows = 3
            Me.grdSlope.WrapColumnFocus = True
            Me.grdSlope.WrapRowFocus = False
            '
            'pnlBottom
            '
            Me.pnlBottom.Controls.Add(Me.btnFloatStrikes)
            Me.pnlBottom.Controls.Add(Me.btnClose)
            Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
            Me.pnlBottom.Location = New System.Drawing.Point(0, 238)
            Me.pnlBottom.Name = "pnlBottom"
            Me.pnlBottom.Size = New System.Drawing.Size(377, 38)
            Me.pnlBottom.TabIndex = 1
            '
            'btnFloatStrikes
            '
            Me.btnFloatStrikes.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.btnFloatStrikes.AutoSize = True
            Me.btnFloatStrikes.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
            Me.btnFloatStrikes.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
            Me.btnFloatStrikes.FlatAppearance.BorderColor = System.Drawing.Color.Gray
            Me.btnFloatStrikes.FlatAppearance.BorderSize = 0
            Me.btnFloatStrikes.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
            Me.btnFloatStrikes.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
            Me.btnFloatStrikes.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
            Me.btnFloatStrikes.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnFloatStrikes.Location = New System.Drawing.Point(84, 9)
            Me.btnFloatStrikes.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
            Me.btnFloatStrikes.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
            Me.btnFloatStrikes.Name = "btnFloatStrikes"
            Me.btnFloatStrikes.Size = New System.Drawing.Size(95, 25)
            Me.btnFloatStrikes.TabIndex = 1
            Me.btnFloatStrikes.Text = "base"
            Me.btnFloatStrikes.ToolTipText = Nothing
            Me.btnFloatStrikes.UseVisualStyleBackColor = True
            '
            'btnClose
            '
            Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.btnClose.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
            Me.btnClose.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
            Me.btnClose.FlatAppearance.BorderColor = System.Drawing.Color.Gray
            Me.btnClose.FlatAppearance.BorderSize = 0
            Me.btnClose.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
            Me.btnClose.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
            Me.btnClose.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
            Me.btnClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat
            Me.btnClose.Location = New System.Drawing.Point(282, 6)
            Me.btnClose.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
            Me.btnClose.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
            Me.btnClose.Name = "btnClose"
            Me.btnClose.Size = New System.Drawing.Size(91, 28)
            Me.btnClose.TabIndex = 0
            Me.btnClose.Text = "Close"
            Me.btnClose.ToolTipText = Nothing
            Me.btnClose.UseVisualStyleBackColor = True
            '
            'StdDevEditorPopupForm
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.ClientSize = New System.Drawing.Size(377, 276)
            Me.ControlBox = False
            Me.Controls.Add(Me.grdSlope)
            Me.Controls.Add(Me.pnlBottom)
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "StdDevEditorPopupForm"
            Me.Text = "Standard Deviation Builder"
            Me.pnlBottom.ResumeLayout(False)
            Me.pnlBottom.PerformLayout()
            Me.ResumeLayout(False)

        End Sub
        Friend WithEvents grdSlope As T4Grid.T4Grid
        Friend WithEvents pnlBottom As Windows.Forms.Panel
        Friend WithEvents btnClose As APIPlus.BetterButton2
        Friend WithEvents btnFloatStrikes As APIPlus.BetterButton2
    End Class

End Namespace
