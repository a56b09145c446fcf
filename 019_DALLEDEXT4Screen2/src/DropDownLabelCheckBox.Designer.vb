<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DropDownLabelCheckBox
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

    Friend WithEvents bbDropDown As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bdlText As DALLEDEX.APIPlus.BetterLeftDocLabel
    Friend WithEvents bcbCheckBox As DALLEDEX.APIPlus.BetterCheckboxButton2
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.bcbCheckBox = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.bbDropDown = New DALLEDEX.APIPlus.BetterButton2()
        Me.bdlText = New DALLEDEX.APIPlus.BetterLeftDocLabel()
        Me.SuspendLayout()
        '
        'bcbCheckBox
        '
        Me.bcbCheckBox.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbCheckBox.AutoSizeIncludeCheckedText = False
        Me.bcbCheckBox.BackColorDynamic = System.Drawing.Color.Empty
        Me.bcbCheckBox.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbCheckBox.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbCheckBox.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbCheckBox.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bcbCheckBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bcbCheckBox.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbCheckBox.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbCheckBox.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbCheckBox.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbCheckBox.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbCheckBox.Location = New System.Drawing.Point(0, 0)
        Me.bcbCheckBox.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbCheckBox.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbCheckBox.Name = "bcbCheckBox"
        Me.bcbCheckBox.Size = New System.Drawing.Size(68, 20)
        Me.bcbCheckBox.TabIndex = 2
        Me.bcbCheckBox.TargetReplaceColor = False
        Me.bcbCheckBox.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbCheckBox.TextChecked = Nothing
        '
        'bbDropDown
        '
        Me.bbDropDown.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbDropDown.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbDropDown.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbDropDown.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbDropDown.CheckedForeColor = System.Drawing.Color.Black
        Me.bbDropDown.Dock = System.Windows.Forms.DockStyle.Right
        Me.bbDropDown.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbDropDown.FlatAppearance.BorderSize = 0
        Me.bbDropDown.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbDropDown.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbDropDown.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbDropDown.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbDropDown.ForeColor = System.Drawing.Color.Black
        Me.bbDropDown.ImageIndex = 0
        Me.bbDropDown.Location = New System.Drawing.Point(68, 0)
        Me.bbDropDown.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbDropDown.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbDropDown.Name = "bbDropDown"
        Me.bbDropDown.Size = New System.Drawing.Size(12, 20)
        Me.bbDropDown.SpecialButton = DALLEDEX.APIPlus.SpecialButtonType.DOWNARROW_GLYPH
        Me.bbDropDown.TabIndex = 1
        Me.bbDropDown.TargetReplaceColor = False
        Me.bbDropDown.ToolTipText = Nothing
        Me.bbDropDown.Visible = False
        '
        'bdlText
        '
        Me.bdlText.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bdlText.Dock = System.Windows.Forms.DockStyle.Left
        Me.bdlText.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bdlText.Location = New System.Drawing.Point(0, 0)
        Me.bdlText.Name = "bdlText"
        Me.bdlText.Size = New System.Drawing.Size(0, 20)
        Me.bdlText.TabIndex = 10
        Me.bdlText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.bdlText.TextPadding = New System.Windows.Forms.Padding(0)
        '
        'DropDownLabelCheckBox
        '
        Me.Controls.Add(Me.bcbCheckBox)
        Me.Controls.Add(Me.bdlText)
        Me.Controls.Add(Me.bbDropDown)
        Me.Name = "DropDownLabelCheckBox"
        Me.Size = New System.Drawing.Size(80, 20)
        Me.ResumeLayout(False)

    End Sub
End Class
