Partial Class NumPicker2
    Inherits ctlCoreBase

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the component designer
    'It can be modified using the component designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.txtValue = New System.Windows.Forms.TextBox
        Me.mbArrows = New DALLEDEX.T4Screen2.MultiButton
        Me.SuspendLayout()
        '
        'txtValue
        '
        Me.txtValue.BackColor = System.Drawing.SystemColors.Window
        Me.txtValue.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtValue.Location = New System.Drawing.Point(0, 0)
        Me.txtValue.Margin = New System.Windows.Forms.Padding(0)
        Me.txtValue.MaxLength = 32767
        Me.txtValue.Multiline = True
        Me.txtValue.Name = "txtValue"
        Me.txtValue.Size = New System.Drawing.Size(282, 27)
        Me.txtValue.TabIndex = 0
        Me.txtValue.TabStop = False
        Me.txtValue.Text = "0"
        Me.txtValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.txtValue.WordWrap = False
        '
        'mbArrows
        '
        Me.mbArrows.AutoScaleImage = False
        Me.mbArrows.AutoScaleText = False
        Me.mbArrows.BackColor = System.Drawing.SystemColors.Control
        Me.mbArrows.Border = False
        Me.mbArrows.BorderColor = System.Drawing.Color.Gray
        Me.mbArrows.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.mbArrows.Dock = System.Windows.Forms.DockStyle.Right
        Me.mbArrows.Location = New System.Drawing.Point(282, 0)
        Me.mbArrows.Margin = New System.Windows.Forms.Padding(0)
        Me.mbArrows.MinimumSize = New System.Drawing.Size(5, 5)
        Me.mbArrows.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.mbArrows.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.mbArrows.Name = "mbArrows"
        Me.mbArrows.Size = New System.Drawing.Size(DEF_HEIGHT, 27)
        Me.mbArrows.TabIndex = 1
        Me.mbArrows.TabStop = False
        Me.mbArrows.Text = "MultiButton1"
        Me.mbArrows.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.mbArrows.OverrideGlobalFlatStyle = True
        '
        'NumberUpDown
        '
        Me.Controls.Add(Me.txtValue)
        Me.Controls.Add(Me.mbArrows)
        Me.Name = "NumberUpDown"
        Me.Size = New System.Drawing.Size(302, 27)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtValue As TextBox
    Friend WithEvents mbArrows As DALLEDEX.T4Screen2.MultiButton

End Class
