Partial Class DropDownCheckBox
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            moDropDownItem = Nothing
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents bbDropDown As APIPlus.BetterButton2
    Friend WithEvents bcbCheckBox As APIPlus.BetterCheckboxButton2
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.bcbCheckBox = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.bbDropDown = New DALLEDEX.APIPlus.BetterButton2()
        Me.SuspendLayout()
        '
        'bcbCheckBox
        '
        Me.bcbCheckBox.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbCheckBox.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbCheckBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bcbCheckBox.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbCheckBox.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbCheckBox.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbCheckBox.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbCheckBox.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbCheckBox.Image = Nothing
        Me.bcbCheckBox.Location = New System.Drawing.Point(0, 0)
        Me.bcbCheckBox.Name = "bcbCheckBox"
        Me.bcbCheckBox.Size = New System.Drawing.Size(68, 20)
        Me.bcbCheckBox.TabIndex = 2
        Me.bcbCheckBox.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbCheckBox.TextChecked = Nothing
        '
        'bbDropDown
        '
        Me.bbDropDown.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbDropDown.Dock = System.Windows.Forms.DockStyle.Right
        Me.bbDropDown.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbDropDown.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbDropDown.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbDropDown.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbDropDown.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbDropDown.ForeColor = System.Drawing.Color.Black
        Me.bbDropDown.ImageIndex = 0
        Me.bbDropDown.Location = New System.Drawing.Point(68, 0)
        Me.bbDropDown.Name = "bbDropDown"
        Me.bbDropDown.Size = New System.Drawing.Size(12, 20)
        Me.bbDropDown.SpecialButton = DALLEDEX.APIPlus.SpecialButtonType.DropDown
        Me.bbDropDown.TabIndex = 1
        Me.bbDropDown.Visible = False
        '
        'DropDownCheckBox
        '
        Me.Controls.Add(Me.bcbCheckBox)
        Me.Controls.Add(Me.bbDropDown)
        Me.Name = "DropDownCheckBox"
        Me.Size = New System.Drawing.Size(80, 20)
        Me.ResumeLayout(False)

    End Sub

End Class
