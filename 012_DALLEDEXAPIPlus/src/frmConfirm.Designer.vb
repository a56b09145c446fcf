Partial Class frmConfirm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents bbYes As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbNo As DALLEDEX.APIPlus.BetterButton2

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.bbNo = New DALLEDEX.APIPlus.BetterButton2
        Me.bbYes = New DALLEDEX.APIPlus.BetterButton2
        Me.chkSuppress = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'bbNo
        '
        Me.bbNo.BackColor = System.Drawing.SystemColors.Control
        Me.bbNo.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbNo.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbNo.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbNo.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bbNo.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bbNo.FlatAppearance.BorderSize = 0
        Me.bbNo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbNo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbNo.ImageIndex = 0
        Me.bbNo.Location = New System.Drawing.Point(194, 68)
        Me.bbNo.DownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbNo.OverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbNo.Name = "bbNo"
        Me.bbNo.Size = New System.Drawing.Size(75, 23)
        Me.bbNo.TabIndex = 55
        Me.bbNo.TargetReplaceColor = False
        Me.bbNo.Text = "No"
        Me.bbNo.ToolTipText = Nothing
        Me.bbNo.UseVisualStyleBackColor = False
        '
        'bbYes
        '
        Me.bbYes.BackColor = System.Drawing.SystemColors.Control
        Me.bbYes.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbYes.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbYes.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbYes.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bbYes.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.bbYes.FlatAppearance.BorderSize = 0
        Me.bbYes.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbYes.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbYes.ImageIndex = 0
        Me.bbYes.Location = New System.Drawing.Point(112, 68)
        Me.bbYes.DownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbYes.OverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbYes.Name = "bbYes"
        Me.bbYes.Size = New System.Drawing.Size(75, 23)
        Me.bbYes.TabIndex = 54
        Me.bbYes.TargetReplaceColor = False
        Me.bbYes.Text = "Yes"
        Me.bbYes.ToolTipText = Nothing
        Me.bbYes.UseVisualStyleBackColor = False
        '
        'chkSuppress
        '
        Me.chkSuppress.AutoSize = True
        Me.chkSuppress.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.chkSuppress.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkSuppress.Location = New System.Drawing.Point(41, 43)
        Me.chkSuppress.Name = "chkSuppress"
        Me.chkSuppress.Size = New System.Drawing.Size(68, 19)
        Me.chkSuppress.TabIndex = 56
        Me.chkSuppress.Text = "Supress"
        Me.chkSuppress.UseVisualStyleBackColor = True
        Me.chkSuppress.Visible = False
        '
        'frmConfirm
        '
        Me.AcceptButton = Me.bbYes
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.CancelButton = Me.bbNo
        Me.ClientSize = New System.Drawing.Size(342, 94)
        Me.ControlBox = False
        Me.Controls.Add(Me.chkSuppress)
        Me.Controls.Add(Me.bbNo)
        Me.Controls.Add(Me.bbYes)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfirm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkSuppress As System.Windows.Forms.CheckBox
End Class
