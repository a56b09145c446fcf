<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AltAccount
    Inherits ctlCoreBase

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If moAccountComboController IsNot Nothing Then
                    moAccountComboController.Dispose()
                    moAccountComboController = Nothing
                End If
                If components IsNot Nothing Then
                    components.Dispose()
                End If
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
        Me.acctSearch = New DALLEDEX.APIPlus.ListSearch
        Me.cboAccount = New DALLEDEX.APIPlus.BetterCombo2
        Me.lblAltAccount = New DALLEDEX.APIPlus.BetterLabel2
        Me.SuspendLayout()
        '
        'acctSearch
        '
        Me.acctSearch.BackColorDynamic = System.Drawing.Color.Empty
        Me.acctSearch.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.acctSearch.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.acctSearch.CheckedForeColor = System.Drawing.Color.Black
        Me.acctSearch.Config = Nothing
        Me.acctSearch.Dock = System.Windows.Forms.DockStyle.Right
        Me.acctSearch.FlatAppearance.BorderSize = 0
        Me.acctSearch.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.acctSearch.ItemGroupDescription = "All"
        Me.acctSearch.Location = New System.Drawing.Point(177, 0)
        Me.acctSearch.MaximumSize = New System.Drawing.Size(18, 26)
        Me.acctSearch.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.acctSearch.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.acctSearch.Name = "acctSearch"
        Me.acctSearch.Size = New System.Drawing.Size(18, 25)
        Me.acctSearch.TabIndex = 59
        Me.acctSearch.TargetReplaceColor = False
        Me.acctSearch.ToolTipText = Nothing
        Me.acctSearch.UseVisualStyleBackColor = True
        '
        'cboAccount
        '
        Me.cboAccount.BackColor = System.Drawing.SystemColors.Window
        Me.cboAccount.BorderColor = System.Drawing.Color.Black
        Me.cboAccount.Dock = System.Windows.Forms.DockStyle.Top
        Me.cboAccount.DropDownBackColor = System.Drawing.SystemColors.Window
        Me.cboAccount.DropDownDisabledForeColor = System.Drawing.SystemColors.WindowText
        Me.cboAccount.DropDownDownBackColor = System.Drawing.SystemColors.Window
        Me.cboAccount.DropDownForeColor = System.Drawing.SystemColors.WindowText
        Me.cboAccount.DropDownOverBackColor = System.Drawing.SystemColors.Window
        Me.cboAccount.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cboAccount.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cboAccount.ItemHeight = 13
        Me.cboAccount.Location = New System.Drawing.Point(49, 0)
        Me.cboAccount.Margin = New System.Windows.Forms.Padding(0)
        Me.cboAccount.MaxDropDownItems = 10
        Me.cboAccount.MaxLength = 20
        Me.cboAccount.Name = "cboAccount"
        Me.cboAccount.Size = New System.Drawing.Size(128, 21)
        Me.cboAccount.TabIndex = 58
        Me.cboAccount.TabStop = False
        '
        'lblAltAccount
        '
        Me.lblAltAccount.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblAltAccount.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblAltAccount.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblAltAccount.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAltAccount.Location = New System.Drawing.Point(0, 0)
        Me.lblAltAccount.Name = "lblAltAccount"
        Me.lblAltAccount.Size = New System.Drawing.Size(49, 25)
        Me.lblAltAccount.TabIndex = 57
        Me.lblAltAccount.Text = "Account:"
        Me.lblAltAccount.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'AltAccount
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cboAccount)
        Me.Controls.Add(Me.acctSearch)
        Me.Controls.Add(Me.lblAltAccount)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Margin = New System.Windows.Forms.Padding(0)
        Me.Name = "AltAccount"
        Me.Size = New System.Drawing.Size(195, 25)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents acctSearch As DALLEDEX.APIPlus.ListSearch
    Friend WithEvents cboAccount As DALLEDEX.APIPlus.BetterCombo2
    Friend WithEvents lblAltAccount As DALLEDEX.APIPlus.BetterLabel2

End Class
