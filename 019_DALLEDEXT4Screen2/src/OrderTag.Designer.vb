<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OrderTag
    Inherits ctlCoreBase

    '   THE FOLLOWING CODE WAS ADDED BY WINDOWS FORM DESIGNER
    '   NOTE : THE FOLLOWING PROCEDURE IS REQUIRED BY THE WINDOWS FORM DESIGNER.
    '          IT CAN BE MODIFIED USING CODE EDITOR.
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If (disposing) Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
     Private Sub InitializeComponent()
        Me.cboOrderTag = New DALLEDEX.APIPlus.BetterCombo2()
        Me.lblOrderTag = New System.Windows.Forms.Label()
        Me.bbEdit = New DALLEDEX.APIPlus.BetterButton2()
        Me.SuspendLayout()
        '
        'cboOrderTag
        '
        Me.cboOrderTag.BackColor = System.Drawing.SystemColors.Window
        Me.cboOrderTag.BorderColor = System.Drawing.Color.Black
        Me.cboOrderTag.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cboOrderTag.DropDownBackColor = System.Drawing.SystemColors.Window
        Me.cboOrderTag.DropDownDownBackColor = System.Drawing.SystemColors.Window
        Me.cboOrderTag.DropDownForeColor = System.Drawing.SystemColors.WindowText
        Me.cboOrderTag.DropDownOverBackColor = System.Drawing.SystemColors.Window
        Me.cboOrderTag.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cboOrderTag.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cboOrderTag.ItemHeight = 13
        Me.cboOrderTag.Location = New System.Drawing.Point(61, 0)
        Me.cboOrderTag.MaxDropDownItems = 10
        Me.cboOrderTag.MaxLength = 20
        Me.cboOrderTag.Name = "cboOrderTag"
        Me.cboOrderTag.Size = New System.Drawing.Size(367, 21)
        Me.cboOrderTag.TabIndex = 58
        Me.cboOrderTag.TabStop = False
        '
        'lblOrderTag
        '
        Me.lblOrderTag.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblOrderTag.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOrderTag.Location = New System.Drawing.Point(0, 0)
        Me.lblOrderTag.Name = "lblOrderTag"
        Me.lblOrderTag.Size = New System.Drawing.Size(61, 25)
        Me.lblOrderTag.TabIndex = 57
        Me.lblOrderTag.Text = "Tag:"
        Me.lblOrderTag.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'bbEdit
        '
        Me.bbEdit.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbEdit.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbEdit.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbEdit.CheckedForeColor = System.Drawing.Color.Black
        Me.bbEdit.Dock = System.Windows.Forms.DockStyle.Right
        Me.bbEdit.FlatAppearance.BorderSize = 0
        Me.bbEdit.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbEdit.Location = New System.Drawing.Point(428, 0)
        Me.bbEdit.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbEdit.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbEdit.Name = "bbEdit"
        Me.bbEdit.Size = New System.Drawing.Size(18, 25)
        Me.bbEdit.TabIndex = 59
        Me.bbEdit.TargetReplaceColor = False
        Me.bbEdit.Text = "..."
        Me.bbEdit.ToolTipText = Nothing
        Me.bbEdit.UseVisualStyleBackColor = True
        '
        'OrderTag
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cboOrderTag)
        Me.Controls.Add(Me.bbEdit)
        Me.Controls.Add(Me.lblOrderTag)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "OrderTag"
        Me.Size = New System.Drawing.Size(446, 25)
        Me.ResumeLayout(False)

    End Sub

    '   CONTROLS
    Friend WithEvents cboOrderTag As APIPlus.BetterCombo2
    Friend WithEvents lblOrderTag As System.Windows.Forms.Label
    Friend WithEvents bbEdit As APIPlus.BetterButton2
End Class
