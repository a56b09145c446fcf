Imports DALLEDEX.T4Grid.Configuration

Partial Class frmProperties2
    Inherits frmCore

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        bbOK = New APIPlus.BetterButton2()
        bbCancel = New APIPlus.BetterButton2()
        bbApply = New APIPlus.BetterButton2()
        lblBottom = New Label()
        configEditorTree = New ConfigEditorTree()
        sfdSaveFile = New SaveFileDialog()
        ofdOpenFile = New OpenFileDialog()
        ViewMenu = New ContextMenuStrip(components)
        MoveViewUpToolStripMenuItem = New ToolStripMenuItem()
        MoveViewDownToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator2 = New ToolStripSeparator()
        RemoveViewToolStripMenuItem = New ToolStripMenuItem()
        CreateCopyFromExistingViewToolStripMenuItem = New ToolStripMenuItem()
        ViewMenu.SuspendLayout()
        SuspendLayout()
        ' 
        ' bbOK
        ' 
        bbOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        bbOK.BackColor = SystemColors.Control
        bbOK.BackColorDynamic = Color.Empty
        bbOK.BackgroundImageLayout = ImageLayout.Zoom
        bbOK.BorderColor = Color.FromArgb(CByte(128), CByte(128), CByte(128))
        bbOK.CheckedBackColor = SystemColors.Control
        bbOK.CheckedForeColor = Color.Black
        bbOK.FlatAppearance.BorderColor = Color.Gray
        bbOK.FlatAppearance.BorderSize = 0
        bbOK.FlatAppearance.CheckedBackColor = Color.FromArgb(CByte(221), CByte(221), CByte(248))
        bbOK.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(133), CByte(146), CByte(181))
        bbOK.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(182), CByte(189), CByte(210))
        bbOK.FlatStyle = FlatStyle.Flat
        bbOK.ImageIndex = 0
        bbOK.Location = New Point(172, 501)
        bbOK.MouseDownBackcolor = Color.FromArgb(CByte(133), CByte(146), CByte(181))
        bbOK.MouseOverBackcolor = Color.FromArgb(CByte(182), CByte(189), CByte(210))
        bbOK.Name = "bbOK"
        bbOK.Size = New Size(75, 24)
        bbOK.TabIndex = 1
        bbOK.TargetReplaceColor = False
        bbOK.ToolTipText = Nothing
        bbOK.UseVisualStyleBackColor = False
        bbOK.Visible = False
        ' 
        ' bbCancel
        ' 
        bbCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        bbCancel.BackColor = SystemColors.Control
        bbCancel.BackColorDynamic = Color.Empty
        bbCancel.BackgroundImageLayout = ImageLayout.Zoom
        bbCancel.BorderColor = Color.FromArgb(CByte(128), CByte(128), CByte(128))
        bbCancel.CheckedBackColor = SystemColors.Control
        bbCancel.CheckedForeColor = Color.Black
        bbCancel.DialogResult = DialogResult.Cancel
        bbCancel.FlatAppearance.BorderColor = Color.Gray
        bbCancel.FlatAppearance.BorderSize = 0
        bbCancel.FlatAppearance.CheckedBackColor = Color.FromArgb(CByte(221), CByte(221), CByte(248))
        bbCancel.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(133), CByte(146), CByte(181))
        bbCancel.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(182), CByte(189), CByte(210))
        bbCancel.FlatStyle = FlatStyle.Flat
        bbCancel.ImageIndex = 0
        bbCancel.Location = New Point(326, 501)
        bbCancel.MouseDownBackcolor = Color.FromArgb(CByte(133), CByte(146), CByte(181))
        bbCancel.MouseOverBackcolor = Color.FromArgb(CByte(182), CByte(189), CByte(210))
        bbCancel.Name = "bbCancel"
        bbCancel.Size = New Size(75, 24)
        bbCancel.TabIndex = 3
        bbCancel.TargetReplaceColor = False
        bbCancel.ToolTipText = Nothing
        bbCancel.UseVisualStyleBackColor = False
        ' 
        ' bbApply
        ' 
        bbApply.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        bbApply.BackColor = SystemColors.Control
        bbApply.BackColorDynamic = Color.Empty
        bbApply.BackgroundImageLayout = ImageLayout.Zoom
        bbApply.BorderColor = Color.FromArgb(CByte(128), CByte(128), CByte(128))
        bbApply.CheckedBackColor = SystemColors.Control
        bbApply.CheckedForeColor = Color.Black
        bbApply.FlatAppearance.BorderColor = Color.Gray
        bbApply.FlatAppearance.BorderSize = 0
        bbApply.FlatAppearance.CheckedBackColor = Color.FromArgb(CByte(221), CByte(221), CByte(248))
        bbApply.FlatAppearance.MouseDownBackColor = Color.FromArgb(CByte(133), CByte(146), CByte(181))
        bbApply.FlatAppearance.MouseOverBackColor = Color.FromArgb(CByte(182), CByte(189), CByte(210))
        bbApply.FlatStyle = FlatStyle.Flat
        bbApply.ImageIndex = 0
        bbApply.Location = New Point(249, 501)
        bbApply.MouseDownBackcolor = Color.FromArgb(CByte(133), CByte(146), CByte(181))
        bbApply.MouseOverBackcolor = Color.FromArgb(CByte(182), CByte(189), CByte(210))
        bbApply.Name = "bbApply"
        bbApply.Size = New Size(75, 24)
        bbApply.TabIndex = 2
        bbApply.TargetReplaceColor = False
        bbApply.ToolTipText = Nothing
        bbApply.UseVisualStyleBackColor = False
        bbApply.Visible = False
        ' 
        ' lblBottom
        ' 
        lblBottom.BackColor = SystemColors.Control
        lblBottom.Dock = DockStyle.Bottom
        lblBottom.Location = New Point(0, 497)
        lblBottom.Name = "lblBottom"
        lblBottom.Size = New Size(405, 32)
        lblBottom.TabIndex = 1
        ' 
        ' configEditorTree
        ' 
        configEditorTree.Dock = DockStyle.Fill
        configEditorTree.Location = New Point(0, 0)
        configEditorTree.Name = "configEditorTree"
        configEditorTree.ShowGroups = True
        configEditorTree.ShowTools = False
        configEditorTree.Size = New Size(405, 497)
        configEditorTree.TabIndex = 0
        configEditorTree.TipDisplayMethod = TipMethod.[Shared]
        configEditorTree.TipPanelHeight = 72
        ' 
        ' ViewMenu
        ' 
        ViewMenu.Items.AddRange(New ToolStripItem() {MoveViewUpToolStripMenuItem, MoveViewDownToolStripMenuItem, ToolStripSeparator2, RemoveViewToolStripMenuItem, CreateCopyFromExistingViewToolStripMenuItem})
        ViewMenu.Name = "LegMenu"
        ViewMenu.ShowImageMargin = False
        ViewMenu.Size = New Size(142, 98)
        ' 
        ' MoveViewUpToolStripMenuItem
        ' 
        MoveViewUpToolStripMenuItem.Name = "MoveViewUpToolStripMenuItem"
        MoveViewUpToolStripMenuItem.Size = New Size(141, 22)
        MoveViewUpToolStripMenuItem.Text = "Move View Up"
        ' 
        ' MoveViewDownToolStripMenuItem
        ' 
        MoveViewDownToolStripMenuItem.Name = "MoveViewDownToolStripMenuItem"
        MoveViewDownToolStripMenuItem.Size = New Size(141, 22)
        MoveViewDownToolStripMenuItem.Text = "Move View Down"
        ' 
        ' ToolStripSeparator2
        ' 
        ToolStripSeparator2.Name = "ToolStripSeparator2"
        ToolStripSeparator2.Size = New Size(138, 6)
        ' 
        ' RemoveViewToolStripMenuItem
        ' 
        RemoveViewToolStripMenuItem.Name = "RemoveViewToolStripMenuItem"
        RemoveViewToolStripMenuItem.Size = New Size(141, 22)
        RemoveViewToolStripMenuItem.Text = "Remove View"
        ' 
        ' CreateCopyFromExistingViewToolStripMenuItem
        ' 
        CreateCopyFromExistingViewToolStripMenuItem.Name = "CreateCopyFromExistingViewToolStripMenuItem"
        CreateCopyFromExistingViewToolStripMenuItem.Size = New Size(141, 22)
        CreateCopyFromExistingViewToolStripMenuItem.Text = "Copy View"
        ' 
        ' frmProperties2
        ' 
        BackColor = SystemColors.Control
        ClientSize = New Size(405, 529)
        Controls.Add(configEditorTree)
        Controls.Add(bbOK)
        Controls.Add(bbApply)
        Controls.Add(bbCancel)
        Controls.Add(lblBottom)
        CustomTitleBar = True
        Name = "frmProperties2"
        ShowIcon = False
        ShowInTaskbar = False
        Text = "Main Properties"
        ViewMenu.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Friend WithEvents configEditorTree As ConfigEditorTree
    Friend WithEvents ViewMenu As ContextMenuStrip
    Friend WithEvents MoveViewUpToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents MoveViewDownToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents RemoveViewToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents CreateCopyFromExistingViewToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents bbOK As APIPlus.BetterButton2
    Friend WithEvents bbCancel As APIPlus.BetterButton2
    Friend WithEvents bbApply As APIPlus.BetterButton2
    Friend WithEvents lblBottom As Label
    Friend WithEvents sfdSaveFile As SaveFileDialog
    Friend WithEvents ofdOpenFile As OpenFileDialog
End Class
