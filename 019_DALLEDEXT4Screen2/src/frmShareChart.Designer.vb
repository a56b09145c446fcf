<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmShareChart
    Inherits DALLEDEX.APIPlus.frmTheme

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.bbOk = New DALLEDEX.APIPlus.BetterButton2()
        Me.bbCopy = New DALLEDEX.APIPlus.BetterButton2()
        Me.toggleSharing = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.txtLink = New System.Windows.Forms.TextBox()
        Me.bbCancel = New DALLEDEX.APIPlus.BetterButton2()
        Me.lblUnfollow = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'bbOk
        '
        Me.bbOk.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbOk.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbOk.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbOk.CheckedForeColor = System.Drawing.Color.Black
        Me.bbOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.bbOk.FlatAppearance.BorderSize = 0
        Me.bbOk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbOk.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.bbOk.Location = New System.Drawing.Point(260, 182)
        Me.bbOk.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbOk.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbOk.Name = "bbOk"
        Me.bbOk.Size = New System.Drawing.Size(110, 31)
        Me.bbOk.TabIndex = 1
        Me.bbOk.TargetReplaceColor = False
        Me.bbOk.Text = "Ok"
        Me.bbOk.ToolTipText = Nothing
        Me.bbOk.UseVisualStyleBackColor = True
        '
        'bbCopy
        '
        Me.bbCopy.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbCopy.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbCopy.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbCopy.CheckedForeColor = System.Drawing.Color.Black
        Me.bbCopy.FlatAppearance.BorderSize = 0
        Me.bbCopy.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbCopy.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.bbCopy.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bbCopy.ImageResource = Global.DALLEDEX.APIPlus.PngResource.CopyIcon
        Me.bbCopy.Location = New System.Drawing.Point(482, 78)
        Me.bbCopy.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCopy.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCopy.Name = "bbCopy"
        Me.bbCopy.Size = New System.Drawing.Size(35, 35)
        Me.bbCopy.TabIndex = 2
        Me.bbCopy.TargetReplaceColor = False
        Me.bbCopy.ToolTipText = Nothing
        Me.bbCopy.UseVisualStyleBackColor = True
        '
        'toggleSharing
        '
        Me.toggleSharing.Appearance = System.Windows.Forms.Appearance.Button
        Me.toggleSharing.AutoSize = True
        Me.toggleSharing.AutoSizeIncludeCheckedText = False
        Me.toggleSharing.BackColorDynamic = System.Drawing.Color.Empty
        Me.toggleSharing.BackgroundCheckedColor = System.Drawing.Color.Purple
        Me.toggleSharing.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.toggleSharing.Checked = True
        Me.toggleSharing.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.toggleSharing.CheckState = System.Windows.Forms.CheckState.Checked
        Me.toggleSharing.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.toggleSharing.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.toggleSharing.Location = New System.Drawing.Point(95, 115)
        Me.toggleSharing.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.toggleSharing.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.toggleSharing.Name = "toggleSharing"
        Me.toggleSharing.Size = New System.Drawing.Size(77, 31)
        Me.toggleSharing.TabIndex = 4
        Me.toggleSharing.TargetReplaceColor = False
        Me.toggleSharing.Text = "On / Off"
        Me.toggleSharing.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.toggleSharing.TextChecked = Nothing
        Me.toggleSharing.UseVisualStyleBackColor = True
        '
        'txtLink
        '
        Me.txtLink.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtLink.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.txtLink.Location = New System.Drawing.Point(95, 80)
        Me.txtLink.Name = "txtLink"
        Me.txtLink.ReadOnly = True
        Me.txtLink.Size = New System.Drawing.Size(381, 29)
        Me.txtLink.TabIndex = 5
        '
        'bbCancel
        '
        Me.bbCancel.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbCancel.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbCancel.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbCancel.CheckedForeColor = System.Drawing.Color.Black
        Me.bbCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bbCancel.FlatAppearance.BorderSize = 0
        Me.bbCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbCancel.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.bbCancel.Location = New System.Drawing.Point(304, 182)
        Me.bbCancel.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.Name = "bbCancel"
        Me.bbCancel.Size = New System.Drawing.Size(110, 31)
        Me.bbCancel.TabIndex = 6
        Me.bbCancel.TargetReplaceColor = False
        Me.bbCancel.Text = "Cancel"
        Me.bbCancel.ToolTipText = Nothing
        Me.bbCancel.UseVisualStyleBackColor = True
        Me.bbCancel.Visible = False
        '
        'lblUnfollow
        '
        Me.lblUnfollow.AutoSize = True
        Me.lblUnfollow.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.lblUnfollow.Location = New System.Drawing.Point(178, 125)
        Me.lblUnfollow.Name = "lblUnfollow"
        Me.lblUnfollow.Size = New System.Drawing.Size(271, 21)
        Me.lblUnfollow.TabIndex = 7
        Me.lblUnfollow.Text = "Would you like to unfollow this chart?"
        Me.lblUnfollow.Visible = False
        '
        'frmShareChart
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(608, 235)
        Me.Controls.Add(Me.lblUnfollow)
        Me.Controls.Add(Me.bbCancel)
        Me.Controls.Add(Me.txtLink)
        Me.Controls.Add(Me.toggleSharing)
        Me.Controls.Add(Me.bbCopy)
        Me.Controls.Add(Me.bbOk)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmShareChart"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Share Chart"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents bbOk As APIPlus.BetterButton2
    Friend WithEvents bbCopy As APIPlus.BetterButton2
    Friend WithEvents toggleSharing As APIPlus.BetterCheckboxButton2
    Friend WithEvents txtLink As TextBox
    Friend WithEvents bbCancel As APIPlus.BetterButton2
    Friend WithEvents lblUnfollow As Label
End Class
