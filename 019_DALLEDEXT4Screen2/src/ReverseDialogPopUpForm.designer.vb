<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReverseDialogPopUpForm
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
        Me.ReverseStrategyDetails = New System.Windows.Forms.Label()
        Me.btnLegContracts = New DALLEDEX.APIPlus.BetterButton2()
        Me.btnOk = New DALLEDEX.APIPlus.BetterButton2()
        Me.SuspendLayout()
        '
        'ReverseStrategyDetails
        '
        Me.ReverseStrategyDetails.ForeColor = System.Drawing.SystemColors.WindowText
        Me.ReverseStrategyDetails.Location = New System.Drawing.Point(12, 19)
        Me.ReverseStrategyDetails.Name = "ReverseStrategyDetails"
        Me.ReverseStrategyDetails.Size = New System.Drawing.Size(576, 178)
        Me.ReverseStrategyDetails.TabIndex = 0
        '
        'btnLegContracts
        '
        Me.btnLegContracts.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnLegContracts.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnLegContracts.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.btnLegContracts.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.btnLegContracts.FlatAppearance.BorderSize = 0
        Me.btnLegContracts.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.btnLegContracts.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.btnLegContracts.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.btnLegContracts.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnLegContracts.Location = New System.Drawing.Point(315, 217)
        Me.btnLegContracts.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.btnLegContracts.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.btnLegContracts.Name = "btnLegContracts"
        Me.btnLegContracts.Size = New System.Drawing.Size(97, 30)
        Me.btnLegContracts.TabIndex = 2
        Me.btnLegContracts.Text = "Leg Contracts"
        Me.btnLegContracts.ToolTipText = Nothing
        Me.btnLegContracts.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnOk.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.btnOk.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.btnOk.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.btnOk.FlatAppearance.BorderSize = 0
        Me.btnOk.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.btnOk.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.btnOk.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.btnOk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnOk.Location = New System.Drawing.Point(197, 217)
        Me.btnOk.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.btnOk.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(97, 30)
        Me.btnOk.TabIndex = 1
        Me.btnOk.Text = "OK"
        Me.btnOk.ToolTipText = Nothing
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'ReverseDialogPopUpForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(600, 259)
        Me.Controls.Add(Me.btnLegContracts)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.ReverseStrategyDetails)
        Me.CustomTitleBar = True
        Me.Name = "ReverseDialogPopUpForm"
        Me.Text = "Custom Strategies Reverse Strategy"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ReverseStrategyDetails As System.Windows.Forms.Label
    Friend WithEvents btnOk As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents btnLegContracts As DALLEDEX.APIPlus.BetterButton2
End Class
