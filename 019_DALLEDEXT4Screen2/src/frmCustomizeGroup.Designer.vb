<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCustomizeGroup
    Inherits DALLEDEX.APIPlus.frmTheme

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
        Me.cGroupColor = New DALLEDEX.T4Grid.UserEdit.Editors.ColorEditor()
        Me.Button1 = New DALLEDEX.APIPlus.BetterButton2()
        Me.Button2 = New DALLEDEX.APIPlus.BetterButton2()
        Me.lblGroupName = New System.Windows.Forms.Label()
        Me.lblGroupColor = New System.Windows.Forms.Label()
        Me.txtGroupName = New System.Windows.Forms.TextBox()
        Me.pnlBody = New System.Windows.Forms.Panel()
        Me.pnlBody.SuspendLayout()
        Me.SuspendLayout()
        '
        'cGroupColor
        '
        Me.cGroupColor.Location = New System.Drawing.Point(85, 34)
        Me.cGroupColor.Margin = New System.Windows.Forms.Padding(0)
        Me.cGroupColor.Name = "cGroupColor"
        Me.cGroupColor.Size = New System.Drawing.Size(260, 21)
        Me.cGroupColor.TabIndex = 2
        '
        'Button1
        '
        Me.Button1.BackColorDynamic = System.Drawing.Color.Empty
        Me.Button1.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.Button1.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.Button1.CheckedForeColor = System.Drawing.Color.Black
        Me.Button1.FlatAppearance.BorderSize = 0
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button1.Location = New System.Drawing.Point(188, 63)
        Me.Button1.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.Button1.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 3
        Me.Button1.TargetReplaceColor = False
        Me.Button1.Text = "Ok"
        Me.Button1.ToolTipText = Nothing
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.BackColorDynamic = System.Drawing.Color.Empty
        Me.Button2.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.Button2.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.Button2.CheckedForeColor = System.Drawing.Color.Black
        Me.Button2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button2.FlatAppearance.BorderSize = 0
        Me.Button2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button2.Location = New System.Drawing.Point(269, 63)
        Me.Button2.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.Button2.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 23)
        Me.Button2.TabIndex = 4
        Me.Button2.TargetReplaceColor = False
        Me.Button2.Text = "Cancel"
        Me.Button2.ToolTipText = Nothing
        Me.Button2.UseVisualStyleBackColor = True
        '
        'lblGroupName
        '
        Me.lblGroupName.AutoSize = True
        Me.lblGroupName.Location = New System.Drawing.Point(12, 9)
        Me.lblGroupName.Name = "lblGroupName"
        Me.lblGroupName.Size = New System.Drawing.Size(67, 13)
        Me.lblGroupName.TabIndex = 3
        Me.lblGroupName.Text = "Group Name"
        '
        'lblGroupColor
        '
        Me.lblGroupColor.AutoSize = True
        Me.lblGroupColor.Location = New System.Drawing.Point(16, 39)
        Me.lblGroupColor.Name = "lblGroupColor"
        Me.lblGroupColor.Size = New System.Drawing.Size(63, 13)
        Me.lblGroupColor.TabIndex = 4
        Me.lblGroupColor.Text = "Group Color"
        '
        'txtGroupName
        '
        Me.txtGroupName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtGroupName.Location = New System.Drawing.Point(85, 6)
        Me.txtGroupName.Name = "txtGroupName"
        Me.txtGroupName.Size = New System.Drawing.Size(260, 20)
        Me.txtGroupName.TabIndex = 0
        '
        'pnlBody
        '
        Me.pnlBody.Controls.Add(Me.txtGroupName)
        Me.pnlBody.Controls.Add(Me.lblGroupColor)
        Me.pnlBody.Controls.Add(Me.lblGroupName)
        Me.pnlBody.Controls.Add(Me.Button2)
        Me.pnlBody.Controls.Add(Me.Button1)
        Me.pnlBody.Controls.Add(Me.cGroupColor)
        Me.pnlBody.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlBody.Location = New System.Drawing.Point(0, 0)
        Me.pnlBody.Name = "pnlBody"
        Me.pnlBody.Size = New System.Drawing.Size(364, 97)
        Me.pnlBody.TabIndex = 5
        '
        'frmCustomizeGroup
        '
        Me.AcceptButton = Me.Button1
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Button2
        Me.ClientSize = New System.Drawing.Size(364, 97)
        Me.ControlBox = False
        Me.Controls.Add(Me.pnlBody)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmCustomizeGroup"
        Me.ShowIcon = False
        Me.Text = "Customize Group"
        Me.pnlBody.ResumeLayout(False)
        Me.pnlBody.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cGroupColor As T4Grid.UserEdit.Editors.ColorEditor
    Friend WithEvents Button1 As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents Button2 As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents lblGroupName As System.Windows.Forms.Label
    Friend WithEvents lblGroupColor As System.Windows.Forms.Label
    Friend WithEvents txtGroupName As System.Windows.Forms.TextBox
    Friend WithEvents pnlBody As System.Windows.Forms.Panel
End Class
