Namespace OrderTemplateManagement.GridEditors
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ClearHeader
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
        Me.bbClear = New DALLEDEX.APIPlus.BetterButton2()
        Me.SuspendLayout()
        '
        'bbClear
        '
        Me.bbClear.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbClear.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbClear.BorderWidth = 1
        Me.bbClear.FlatAppearance.BorderSize = 0
        Me.bbClear.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbClear.Location = New System.Drawing.Point(210, 10)
        Me.bbClear.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbClear.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbClear.Name = "bbClear"
        Me.bbClear.Size = New System.Drawing.Size(66, 23)
        Me.bbClear.TabIndex = 0
        Me.bbClear.Text = "Clear"
        Me.bbClear.ToolTipText = Nothing
        Me.bbClear.UseVisualStyleBackColor = True
        '
        'ClearHeader
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.bbClear)
        Me.Name = "ClearHeader"
        Me.Size = New System.Drawing.Size(283, 42)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents bbClear As APIPlus.BetterButton2
End Class
End Namespace
