<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AccountComboSearch
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.cboAccount = New DALLEDEX.APIPlus.BetterCombo2()
        Me.btnSearch = New DALLEDEX.APIPlus.ListSearch()
        Me.SuspendLayout()
        '
        'cboAccount
        '
        Me.cboAccount.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboAccount.BorderColor = System.Drawing.Color.Black
        Me.cboAccount.DropDownBackColor = System.Drawing.SystemColors.Window
        Me.cboAccount.DropDownDownBackColor = System.Drawing.SystemColors.Window
        Me.cboAccount.DropDownForeColor = System.Drawing.SystemColors.WindowText
        Me.cboAccount.DropDownOverBackColor = System.Drawing.SystemColors.Window
        Me.cboAccount.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cboAccount.FormattingEnabled = True
        Me.cboAccount.Location = New System.Drawing.Point(0, 0)
        Me.cboAccount.Name = "cboAccount"
        Me.cboAccount.Size = New System.Drawing.Size(82, 21)
        Me.cboAccount.TabIndex = 0
        '
        'btnSearch
        '
        Me.btnSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSearch.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.btnSearch.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.btnSearch.Config = Nothing
        Me.btnSearch.FlatAppearance.BorderSize = 0
        Me.btnSearch.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSearch.ItemGroupDescription = "All"
        Me.btnSearch.Location = New System.Drawing.Point(82, 0)
        Me.btnSearch.DownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.btnSearch.OverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.btnSearch.Name = "btnSearch"
        Me.btnSearch.Size = New System.Drawing.Size(18, 21)
        Me.btnSearch.TabIndex = 1
        Me.btnSearch.ToolTipText = Nothing
        Me.btnSearch.UseVisualStyleBackColor = True
        '
        'AccountComboSearch
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cboAccount)
        Me.Controls.Add(Me.btnSearch)
        Me.Name = "AccountComboSearch"
        Me.Size = New System.Drawing.Size(100, 21)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cboAccount As BetterCombo2
    Friend WithEvents btnSearch As ListSearch

End Class
