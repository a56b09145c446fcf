<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OrderTagEditorPopupForm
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
    Private Sub InitializeComponent()
        Me.bbCancel = New APIPlus.BetterButton2()
        Me.bbAccept = New APIPlus.BetterButton2()
        Me.txtValues = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'bbCancel
        '
        Me.bbCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbCancel.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbCancel.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbCancel.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbCancel.CheckedForeColor = System.Drawing.Color.Black
        Me.bbCancel.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbCancel.FlatAppearance.BorderSize = 0
        Me.bbCancel.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbCancel.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbCancel.Location = New System.Drawing.Point(92, 142)
        Me.bbCancel.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.Name = "bbCancel"
        Me.bbCancel.Size = New System.Drawing.Size(75, 23)
        Me.bbCancel.TabIndex = 2
        Me.bbCancel.TargetReplaceColor = False
        Me.bbCancel.Text = "Cancel"
        Me.bbCancel.ToolTipText = Nothing
        Me.bbCancel.UseVisualStyleBackColor = True
        '
        'bbAccept
        '
        Me.bbAccept.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbAccept.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbAccept.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbAccept.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbAccept.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbAccept.CheckedForeColor = System.Drawing.Color.Black
        Me.bbAccept.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbAccept.FlatAppearance.BorderSize = 0
        Me.bbAccept.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbAccept.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbAccept.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbAccept.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbAccept.Location = New System.Drawing.Point(11, 142)
        Me.bbAccept.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbAccept.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbAccept.Name = "bbAccept"
        Me.bbAccept.Size = New System.Drawing.Size(75, 23)
        Me.bbAccept.TabIndex = 1
        Me.bbAccept.TargetReplaceColor = False
        Me.bbAccept.Text = "Ok"
        Me.bbAccept.ToolTipText = Nothing
        Me.bbAccept.UseVisualStyleBackColor = True
        '
        'txtValues
        '
        Me.txtValues.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtValues.Location = New System.Drawing.Point(6, 12)
        Me.txtValues.Multiline = True
        Me.txtValues.Name = "txtValues"
        Me.txtValues.Size = New System.Drawing.Size(165, 118)
        Me.txtValues.TabIndex = 5
        '
        'StringListEditorPopupForm
        '
        Me.ClientSize = New System.Drawing.Size(179, 173)
        Me.ControlBox = False
        Me.Controls.Add(Me.txtValues)
        Me.Controls.Add(Me.bbCancel)
        Me.Controls.Add(Me.bbAccept)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "StringListEditorPopupForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents bbAccept As APIPlus.BetterButton2
    Friend WithEvents bbCancel As APIPlus.BetterButton2
    Friend WithEvents txtValues As System.Windows.Forms.TextBox
End Class
