<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OrderParameterButtons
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
        Me.bbEditOrderParameters = New DALLEDEX.APIPlus.BetterButton2()
        Me.ddcbOCOs = New DALLEDEX.T4Screen2.DropDownCheckBox()
        Me.bcbTrail = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.ddcbActivation = New DALLEDEX.T4Screen2.DropDownCheckBox()
        Me.bcbMX = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.bcbGTC = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.ddOrderTypes = New DALLEDEX.T4Screen2.DropDownTabStrip2()
        Me.bcbAlert = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.SuspendLayout()
        '
        'bbEditOrderParameters
        '
        Me.bbEditOrderParameters.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbEditOrderParameters.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbEditOrderParameters.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbEditOrderParameters.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbEditOrderParameters.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bbEditOrderParameters.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbEditOrderParameters.FlatAppearance.BorderSize = 0
        Me.bbEditOrderParameters.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbEditOrderParameters.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbEditOrderParameters.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbEditOrderParameters.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbEditOrderParameters.Location = New System.Drawing.Point(190, 0)
        Me.bbEditOrderParameters.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbEditOrderParameters.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbEditOrderParameters.Name = "bbEditOrderParameters"
        Me.bbEditOrderParameters.Size = New System.Drawing.Size(12, 24)
        Me.bbEditOrderParameters.TabIndex = 52
        Me.bbEditOrderParameters.TabStop = False
        Me.bbEditOrderParameters.TargetReplaceColor = False
        Me.bbEditOrderParameters.Text = "..."
        Me.bbEditOrderParameters.ToolTipText = Nothing
        Me.bbEditOrderParameters.UseVisualStyleBackColor = True
        '
        'ddcbOCOs
        '
        Me.ddcbOCOs.Checked = False
        Me.ddcbOCOs.DisplayCount = 8
        Me.ddcbOCOs.DropDownTextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ddcbOCOs.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ddcbOCOs.FontMaxSize = 20.0!
        Me.ddcbOCOs.FontMinSize = 6.0!
        Me.ddcbOCOs.Index = 0
        Me.ddcbOCOs.Location = New System.Drawing.Point(80, 0)
        Me.ddcbOCOs.Name = "ddcbOCOs"
        Me.ddcbOCOs.Size = New System.Drawing.Size(32, 24)
        Me.ddcbOCOs.TabIndex = 47
        Me.ddcbOCOs.TabStop = False
        Me.ddcbOCOs.TextChecked = Nothing
        Me.ddcbOCOs.UncheckItem = False
        Me.ddcbOCOs.UncheckItemText = "(All)"
        '
        'bcbTrail
        '
        Me.bcbTrail.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbTrail.BackColorDynamic = System.Drawing.Color.Empty
        Me.bcbTrail.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbTrail.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbTrail.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbTrail.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bcbTrail.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbTrail.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbTrail.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbTrail.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbTrail.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbTrail.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bcbTrail.Location = New System.Drawing.Point(0, 0)
        Me.bcbTrail.Margin = New System.Windows.Forms.Padding(0)
        Me.bcbTrail.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbTrail.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbTrail.Name = "bcbTrail"
        Me.bcbTrail.Size = New System.Drawing.Size(24, 24)
        Me.bcbTrail.TabIndex = 45
        Me.bcbTrail.TabStop = False
        Me.bcbTrail.TargetReplaceColor = False
        Me.bcbTrail.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbTrail.TextChecked = Nothing
        '
        'ddcbActivation
        '
        Me.ddcbActivation.Checked = False
        Me.ddcbActivation.DisplayCount = 8
        Me.ddcbActivation.DropDownTextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ddcbActivation.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ddcbActivation.FontMaxSize = 20.0!
        Me.ddcbActivation.FontMinSize = 6.0!
        Me.ddcbActivation.Index = 0
        Me.ddcbActivation.Location = New System.Drawing.Point(136, 0)
        Me.ddcbActivation.Name = "ddcbActivation"
        Me.ddcbActivation.Size = New System.Drawing.Size(32, 24)
        Me.ddcbActivation.TabIndex = 50
        Me.ddcbActivation.TabStop = False
        Me.ddcbActivation.TextChecked = Nothing
        Me.ddcbActivation.UncheckItem = False
        Me.ddcbActivation.UncheckItemText = "(All)"
        '
        'bcbMX
        '
        Me.bcbMX.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbMX.BackColorDynamic = System.Drawing.Color.Empty
        Me.bcbMX.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbMX.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbMX.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbMX.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bcbMX.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbMX.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbMX.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbMX.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbMX.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbMX.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bcbMX.Location = New System.Drawing.Point(24, 0)
        Me.bcbMX.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbMX.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbMX.Name = "bcbMX"
        Me.bcbMX.Size = New System.Drawing.Size(24, 24)
        Me.bcbMX.TabIndex = 46
        Me.bcbMX.TabStop = False
        Me.bcbMX.TargetReplaceColor = False
        Me.bcbMX.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbMX.TextChecked = Nothing
        '
        'bcbGTC
        '
        Me.bcbGTC.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbGTC.BackColorDynamic = System.Drawing.Color.Empty
        Me.bcbGTC.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbGTC.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbGTC.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbGTC.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bcbGTC.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbGTC.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbGTC.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbGTC.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbGTC.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbGTC.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bcbGTC.Location = New System.Drawing.Point(112, 0)
        Me.bcbGTC.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbGTC.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbGTC.Name = "bcbGTC"
        Me.bcbGTC.Size = New System.Drawing.Size(24, 24)
        Me.bcbGTC.TabIndex = 48
        Me.bcbGTC.TabStop = False
        Me.bcbGTC.TargetReplaceColor = False
        Me.bcbGTC.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbGTC.TextChecked = Nothing
        '
        'ddOrderTypes
        '
        Me.ddOrderTypes.AllowNoActiveTab = True
        Me.ddOrderTypes.DockPaddingAll = 0
        Me.ddOrderTypes.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ddOrderTypes.FontMaxSize = 20.0!
        Me.ddOrderTypes.FontMinSize = 6.0!
        Me.ddOrderTypes.HideScroll = True
        Me.ddOrderTypes.Location = New System.Drawing.Point(48, 0)
        Me.ddOrderTypes.Name = "ddOrderTypes"
        Me.ddOrderTypes.ScaleMode = DALLEDEX.APIPlus.ImageScaleMode.FitToHeight
        Me.ddOrderTypes.Size = New System.Drawing.Size(32, 20)
        Me.ddOrderTypes.TabIndex = 49
        Me.ddOrderTypes.TabStop = False
        '
        'bcbAlert
        '
        Me.bcbAlert.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbAlert.BackColorDynamic = System.Drawing.Color.Empty
        Me.bcbAlert.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbAlert.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.bcbAlert.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbAlert.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bcbAlert.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbAlert.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbAlert.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbAlert.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbAlert.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbAlert.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bcbAlert.Location = New System.Drawing.Point(167, 0)
        Me.bcbAlert.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbAlert.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbAlert.Name = "bcbAlert"
        Me.bcbAlert.Size = New System.Drawing.Size(24, 24)
        Me.bcbAlert.TabIndex = 51
        Me.bcbAlert.TabStop = False
        Me.bcbAlert.TargetReplaceColor = False
        Me.bcbAlert.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbAlert.TextChecked = Nothing
        '
        'OrderParameterButtons
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.bbEditOrderParameters)
        Me.Controls.Add(Me.ddcbOCOs)
        Me.Controls.Add(Me.bcbTrail)
        Me.Controls.Add(Me.ddcbActivation)
        Me.Controls.Add(Me.bcbMX)
        Me.Controls.Add(Me.bcbGTC)
        Me.Controls.Add(Me.ddOrderTypes)
        Me.Controls.Add(Me.bcbAlert)
        Me.Name = "OrderParameterButtons"
        Me.Size = New System.Drawing.Size(300, 26)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents bbEditOrderParameters As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents ddcbOCOs As DropDownCheckBox
    Friend WithEvents bcbTrail As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents ddcbActivation As DropDownCheckBox
    Friend WithEvents bcbMX As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents bcbGTC As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents ddOrderTypes As DropDownTabStrip2
    Friend WithEvents bcbAlert As DALLEDEX.APIPlus.BetterCheckboxButton2

End Class
