Namespace OrderTemplateManagement
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTemplateBuilder
    Inherits APIPlus.frmTheme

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
        Dim ToolStripProfessionalRenderer1 As System.Windows.Forms.ToolStripProfessionalRenderer = New System.Windows.Forms.ToolStripProfessionalRenderer
        Me.bbApply = New DALLEDEX.APIPlus.BetterButton2
        Me.bbCancel = New DALLEDEX.APIPlus.BetterButton2
        Me.mgrdPriceLevels = New DALLEDEX.T4Grid.T4Grid
        Me.bbNew = New DALLEDEX.APIPlus.BetterButton2
        Me.bbDelete = New DALLEDEX.APIPlus.BetterButton2
        Me.cboTemplate = New DALLEDEX.APIPlus.BetterCombo2
        Me.lblSelect = New System.Windows.Forms.Label
        Me.lblTypeLabel = New System.Windows.Forms.Label
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
        Me.pnlBottom = New System.Windows.Forms.Panel
        Me.moConfigEditor = New DALLEDEX.T4Grid.Configuration.ConfigEditor2
        Me.pnlBody = New System.Windows.Forms.Panel
        Me.splMiddle = New System.Windows.Forms.SplitContainer
        Me.pnlBottom.SuspendLayout()
        Me.pnlBody.SuspendLayout()
        CType(Me.splMiddle, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splMiddle.Panel1.SuspendLayout()
        Me.splMiddle.Panel2.SuspendLayout()
        Me.splMiddle.SuspendLayout()
        Me.SuspendLayout()
        '
        'bbApply
        '
        Me.bbApply.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbApply.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbApply.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbApply.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbApply.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbApply.CheckedForeColor = System.Drawing.Color.Black
        Me.bbApply.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbApply.FlatAppearance.BorderSize = 0
        Me.bbApply.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbApply.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbApply.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbApply.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbApply.Location = New System.Drawing.Point(191, 16)
        Me.bbApply.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbApply.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbApply.Name = "bbApply"
        Me.bbApply.Size = New System.Drawing.Size(62, 23)
        Me.bbApply.TabIndex = 3
        Me.bbApply.TargetReplaceColor = False
        Me.bbApply.Text = "Ok"
        Me.bbApply.ToolTipText = Nothing
        Me.bbApply.UseVisualStyleBackColor = True
        '
        'bbCancel
        '
        Me.bbCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbCancel.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbCancel.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbCancel.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbCancel.CheckedForeColor = System.Drawing.Color.Black
        Me.bbCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bbCancel.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbCancel.FlatAppearance.BorderSize = 0
        Me.bbCancel.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbCancel.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbCancel.Location = New System.Drawing.Point(259, 16)
        Me.bbCancel.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.Name = "bbCancel"
        Me.bbCancel.Size = New System.Drawing.Size(62, 23)
        Me.bbCancel.TabIndex = 4
        Me.bbCancel.TargetReplaceColor = False
        Me.bbCancel.Text = "Close"
        Me.bbCancel.ToolTipText = Nothing
        Me.bbCancel.UseVisualStyleBackColor = False
        '
        'mgrdPriceLevels
        '
        Me.mgrdPriceLevels.AdvancedAsyncQueueing = True
        Me.mgrdPriceLevels.AllColumnsSameWidth = False
        Me.mgrdPriceLevels.AllowUserSorting = True
        Me.mgrdPriceLevels.AsyncMode = DALLEDEX.T4Grid.AsyncMode.Local
        Me.mgrdPriceLevels.AsyncQueueingInterval = 100
        Me.mgrdPriceLevels.AutoOpenComboEditors = False
        Me.mgrdPriceLevels.AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.None
        Me.mgrdPriceLevels.AutoSizeRowHeights = False
        Me.mgrdPriceLevels.BackColor = System.Drawing.SystemColors.AppWorkspace
        Me.mgrdPriceLevels.BestFitMaxRows = 0
        Me.mgrdPriceLevels.ColumnHeaderBorderColor = System.Drawing.Color.DarkGray
        Me.mgrdPriceLevels.ColumnHeaderHeight = 17
        Me.mgrdPriceLevels.ColumnHeaderVisisble = True
        Me.mgrdPriceLevels.DefaultRowHeight = 17
        Me.mgrdPriceLevels.DisplaySortGlyphs = True
        Me.mgrdPriceLevels.Dock = System.Windows.Forms.DockStyle.Fill
        Me.mgrdPriceLevels.EditMode = DALLEDEX.T4Grid.EditMode.Normal
        Me.mgrdPriceLevels.FocusMode = DALLEDEX.T4Grid.FocusMode.Cell
        Me.mgrdPriceLevels.GridAppWorkspace = System.Drawing.SystemColors.AppWorkspace
        Me.mgrdPriceLevels.GridlineColor = System.Drawing.Color.DarkGray
        Me.mgrdPriceLevels.GridLines = DALLEDEX.T4Grid.GridLines.Horizontal
        Me.mgrdPriceLevels.GroupCollapseMode = DALLEDEX.T4Grid.GroupCollapseMode.Click
        Me.mgrdPriceLevels.GroupMode = DALLEDEX.T4Grid.GroupMode.Highlight
        Me.mgrdPriceLevels.GroupRowHeight = 17
        Me.mgrdPriceLevels.GroupRowPrefix = "%cap%: "
        Me.mgrdPriceLevels.GroupSelectionMode = DALLEDEX.T4Grid.GroupSelectionMode.All
        Me.mgrdPriceLevels.IndentGroups = True
        Me.mgrdPriceLevels.LimitRows = False
        Me.mgrdPriceLevels.Location = New System.Drawing.Point(0, 0)
        Me.mgrdPriceLevels.ManualSort = False
        Me.mgrdPriceLevels.Margin = New System.Windows.Forms.Padding(0)
        Me.mgrdPriceLevels.Name = "mgrdPriceLevels"
        Me.mgrdPriceLevels.PruneMethod = DALLEDEX.T4Grid.PruneMethod.Rows
        Me.mgrdPriceLevels.RowHeaderVisisble = False
        Me.mgrdPriceLevels.RowHeaderWidth = 14
        Me.mgrdPriceLevels.RowIDDataIndex = -1
        Me.mgrdPriceLevels.RowLimit = 0
        Me.mgrdPriceLevels.ScrollBehavior = DALLEDEX.T4Grid.ScrollBehavior.OnKeyDown
        Me.mgrdPriceLevels.SelectionMode = DALLEDEX.T4Grid.SelectionMode.FullRow
        Me.mgrdPriceLevels.SelectOnRightButton = True
        Me.mgrdPriceLevels.Size = New System.Drawing.Size(321, 267)
        Me.mgrdPriceLevels.TabIndex = 2
        Me.mgrdPriceLevels.TabStop = False
        Me.mgrdPriceLevels.Text = "T4Grid2"
        Me.mgrdPriceLevels.TextRenderMode = DALLEDEX.T4Grid.TextRenderMode.TextRenderer
        Me.mgrdPriceLevels.VisibleRowLimit = -1
        Me.mgrdPriceLevels.WheelScrollRows = 3
        Me.mgrdPriceLevels.WrapColumnFocus = True
        Me.mgrdPriceLevels.WrapRowFocus = False
        '
        'bbNew
        '
        Me.bbNew.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbNew.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbNew.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbNew.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbNew.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbNew.CheckedForeColor = System.Drawing.Color.Black
        Me.bbNew.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbNew.FlatAppearance.BorderSize = 0
        Me.bbNew.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbNew.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbNew.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbNew.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbNew.Location = New System.Drawing.Point(300, 14)
        Me.bbNew.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbNew.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbNew.Name = "bbNew"
        Me.bbNew.Size = New System.Drawing.Size(21, 21)
        Me.bbNew.TabIndex = 16
        Me.bbNew.TabStop = False
        Me.bbNew.TargetReplaceColor = False
        Me.bbNew.ToolTipText = Nothing
        Me.bbNew.UseVisualStyleBackColor = True
        '
        'bbDelete
        '
        Me.bbDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbDelete.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbDelete.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbDelete.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbDelete.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbDelete.CheckedForeColor = System.Drawing.Color.Black
        Me.bbDelete.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbDelete.FlatAppearance.BorderSize = 0
        Me.bbDelete.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbDelete.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbDelete.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbDelete.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbDelete.Location = New System.Drawing.Point(279, 14)
        Me.bbDelete.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbDelete.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbDelete.Name = "bbDelete"
        Me.bbDelete.Size = New System.Drawing.Size(21, 21)
        Me.bbDelete.TabIndex = 17
        Me.bbDelete.TabStop = False
        Me.bbDelete.TargetReplaceColor = False
        Me.bbDelete.ToolTipText = Nothing
        Me.bbDelete.UseVisualStyleBackColor = True
        '
        'cboTemplate
        '
        Me.cboTemplate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboTemplate.BorderColor = System.Drawing.Color.Black
        Me.cboTemplate.DropDownBackColor = System.Drawing.SystemColors.Window
        Me.cboTemplate.DropDownDisabledForeColor = System.Drawing.SystemColors.WindowText
        Me.cboTemplate.DropDownDownBackColor = System.Drawing.SystemColors.Window
        Me.cboTemplate.DropDownForeColor = System.Drawing.SystemColors.WindowText
        Me.cboTemplate.DropDownOverBackColor = System.Drawing.SystemColors.Window
        Me.cboTemplate.DropDownWidth = 200
        Me.cboTemplate.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cboTemplate.FormattingEnabled = True
        Me.cboTemplate.Location = New System.Drawing.Point(14, 14)
        Me.cboTemplate.Name = "cboTemplate"
        Me.cboTemplate.Size = New System.Drawing.Size(239, 21)
        Me.cboTemplate.Sorted = True
        Me.cboTemplate.TabIndex = 0
        Me.cboTemplate.TabStop = False
        '
        'lblSelect
        '
        Me.lblSelect.AutoSize = True
        Me.lblSelect.Location = New System.Drawing.Point(-39, 18)
        Me.lblSelect.Name = "lblSelect"
        Me.lblSelect.Size = New System.Drawing.Size(38, 13)
        Me.lblSelect.TabIndex = 20
        Me.lblSelect.Text = "Name:"
        '
        'lblTypeLabel
        '
        Me.lblTypeLabel.AutoSize = True
        Me.lblTypeLabel.Location = New System.Drawing.Point(-34, 40)
        Me.lblTypeLabel.Name = "lblTypeLabel"
        Me.lblTypeLabel.Size = New System.Drawing.Size(34, 13)
        Me.lblTypeLabel.TabIndex = 26
        Me.lblTypeLabel.Text = "Type:"
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.ttTips.InitialDelay = 500
        Me.ttTips.ReshowDelay = 4000
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.bbApply)
        Me.pnlBottom.Controls.Add(Me.bbCancel)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 493)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(336, 47)
        Me.pnlBottom.TabIndex = 33
        '
        'moConfigEditor
        '
        Me.moConfigEditor.Cursor = System.Windows.Forms.Cursors.SizeAll
        Me.moConfigEditor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.moConfigEditor.IgnoreCategories = False
        Me.moConfigEditor.Location = New System.Drawing.Point(0, 0)
        Me.moConfigEditor.Name = "moConfigEditor"
        ToolStripProfessionalRenderer1.RoundedEdges = True
        Me.moConfigEditor.Renderer = ToolStripProfessionalRenderer1
        Me.moConfigEditor.ShowGroups = True
        Me.moConfigEditor.Size = New System.Drawing.Size(321, 172)
        Me.moConfigEditor.TabIndex = 3
        Me.moConfigEditor.TipDisplayMethod = DALLEDEX.T4Grid.Configuration.TipMethod.ConfigEditor
        Me.moConfigEditor.TipPanelHeight = 72
        '
        'pnlBody
        '
        Me.pnlBody.Controls.Add(Me.splMiddle)
        Me.pnlBody.Controls.Add(Me.cboTemplate)
        Me.pnlBody.Controls.Add(Me.bbDelete)
        Me.pnlBody.Controls.Add(Me.bbNew)
        Me.pnlBody.Controls.Add(Me.lblSelect)
        Me.pnlBody.Controls.Add(Me.lblTypeLabel)
        Me.pnlBody.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlBody.Location = New System.Drawing.Point(0, 0)
        Me.pnlBody.Name = "pnlBody"
        Me.pnlBody.Size = New System.Drawing.Size(336, 493)
        Me.pnlBody.TabIndex = 33
        '
        'splMiddle
        '
        Me.splMiddle.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.splMiddle.BackColor = System.Drawing.SystemColors.Control
        Me.splMiddle.Location = New System.Drawing.Point(7, 44)
        Me.splMiddle.Name = "splMiddle"
        Me.splMiddle.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splMiddle.Panel1
        '
        Me.splMiddle.Panel1.Controls.Add(Me.moConfigEditor)
        '
        'splMiddle.Panel2
        '
        Me.splMiddle.Panel2.Controls.Add(Me.mgrdPriceLevels)
        Me.splMiddle.Size = New System.Drawing.Size(321, 443)
        Me.splMiddle.SplitterDistance = 172
        Me.splMiddle.TabIndex = 37
        '
        'frmTemplateBuilder
        '
        Me.AcceptButton = Me.bbApply
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.bbCancel
        Me.ClientSize = New System.Drawing.Size(336, 540)
        Me.Controls.Add(Me.pnlBody)
        Me.Controls.Add(Me.pnlBottom)
        Me.CustomTitleBar = True
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(550, 700)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(250, 450)
        Me.Name = "frmTemplateBuilder"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "Order Template"
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlBody.ResumeLayout(False)
        Me.pnlBody.PerformLayout()
        Me.splMiddle.Panel1.ResumeLayout(False)
        Me.splMiddle.Panel2.ResumeLayout(False)
        CType(Me.splMiddle, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splMiddle.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents bbApply As APIPlus.BetterButton2
    Friend WithEvents bbCancel As APIPlus.BetterButton2
    Friend WithEvents mgrdPriceLevels As T4Grid.T4Grid
    Friend WithEvents bbNew As APIPlus.BetterButton2
    Friend WithEvents bbDelete As APIPlus.BetterButton2
    Friend WithEvents cboTemplate As APIPlus.BetterCombo2
    Friend WithEvents lblSelect As System.Windows.Forms.Label
    Friend WithEvents lblTypeLabel As System.Windows.Forms.Label
    Friend WithEvents ttTips As APIPlus.BetterTip
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents moConfigEditor As T4Grid.Configuration.ConfigEditor2
    Friend WithEvents pnlBody As System.Windows.Forms.Panel
    Friend WithEvents splMiddle As System.Windows.Forms.SplitContainer
End Class
End Namespace
