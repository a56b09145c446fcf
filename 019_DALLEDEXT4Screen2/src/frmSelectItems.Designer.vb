<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSelectItems
    Inherits DALLEDEX.APIPlus.frmTheme

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents pnlBody As System.Windows.Forms.Panel
    Friend WithEvents bbClear As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents clbItems As System.Windows.Forms.CheckedListBox
    Friend WithEvents bbOK As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbCancel As DALLEDEX.APIPlus.BetterButton2

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlBody = New System.Windows.Forms.Panel
        Me.bbClear = New DALLEDEX.APIPlus.BetterButton2
        Me.clbItems = New System.Windows.Forms.CheckedListBox
        Me.bbOK = New DALLEDEX.APIPlus.BetterButton2
        Me.bbCancel = New DALLEDEX.APIPlus.BetterButton2
        Me.pnlBody.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlBody
        '
        Me.pnlBody.Controls.Add(Me.bbClear)
        Me.pnlBody.Controls.Add(Me.clbItems)
        Me.pnlBody.Controls.Add(Me.bbOK)
        Me.pnlBody.Controls.Add(Me.bbCancel)
        Me.pnlBody.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlBody.Location = New System.Drawing.Point(1, 1)
        Me.pnlBody.Name = "pnlBody"
        Me.pnlBody.Size = New System.Drawing.Size(236, 230)
        Me.pnlBody.TabIndex = 5
        '
        'bbClear
        '
        Me.bbClear.BackColor = System.Drawing.SystemColors.Control
        Me.bbClear.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbClear.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbClear.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbClear.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbClear.CheckedForeColor = System.Drawing.Color.Black
        Me.bbClear.FlatAppearance.BorderSize = 0
        Me.bbClear.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbClear.ImageIndex = 0
        Me.bbClear.Location = New System.Drawing.Point(9, 7)
        Me.bbClear.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbClear.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbClear.Name = "bbClear"
        Me.bbClear.Size = New System.Drawing.Size(100, 24)
        Me.bbClear.TabIndex = 8
        Me.bbClear.TargetReplaceColor = False
        Me.bbClear.Text = "Clear Selections"
        Me.bbClear.ToolTipText = Nothing
        Me.bbClear.UseVisualStyleBackColor = False
        '
        'clbItems
        '
        Me.clbItems.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.clbItems.CheckOnClick = True
        Me.clbItems.Location = New System.Drawing.Point(8, 41)
        Me.clbItems.Name = "clbItems"
        Me.clbItems.Size = New System.Drawing.Size(220, 152)
        Me.clbItems.TabIndex = 7
        Me.clbItems.TabStop = False
        '
        'bbOK
        '
        Me.bbOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbOK.BackColor = System.Drawing.SystemColors.Control
        Me.bbOK.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbOK.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbOK.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbOK.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbOK.CheckedForeColor = System.Drawing.Color.Black
        Me.bbOK.FlatAppearance.BorderSize = 0
        Me.bbOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbOK.ImageIndex = 0
        Me.bbOK.Location = New System.Drawing.Point(71, 199)
        Me.bbOK.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbOK.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbOK.Name = "bbOK"
        Me.bbOK.Size = New System.Drawing.Size(75, 24)
        Me.bbOK.TabIndex = 5
        Me.bbOK.TargetReplaceColor = False
        Me.bbOK.Text = "OK"
        Me.bbOK.ToolTipText = Nothing
        Me.bbOK.UseVisualStyleBackColor = False
        '
        'bbCancel
        '
        Me.bbCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbCancel.BackColor = System.Drawing.SystemColors.Control
        Me.bbCancel.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbCancel.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbCancel.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbCancel.CheckedForeColor = System.Drawing.Color.Black
        Me.bbCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bbCancel.FlatAppearance.BorderSize = 0
        Me.bbCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbCancel.ImageIndex = 0
        Me.bbCancel.Location = New System.Drawing.Point(151, 199)
        Me.bbCancel.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.Name = "bbCancel"
        Me.bbCancel.Size = New System.Drawing.Size(75, 24)
        Me.bbCancel.TabIndex = 6
        Me.bbCancel.TargetReplaceColor = False
        Me.bbCancel.Text = "Cancel"
        Me.bbCancel.ToolTipText = Nothing
        Me.bbCancel.UseVisualStyleBackColor = False
        '
        'frmSelectItems
        '
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(238, 232)
        Me.Controls.Add(Me.pnlBody)
        Me.CustomTitleBar = True
        Me.Name = "frmSelectItems"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.pnlBody.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
