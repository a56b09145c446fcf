Namespace OrderTemplates.Templates.Slicer
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SampleHeader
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
        Me.lblLabel = New System.Windows.Forms.Label
        Me.bbRefresh = New DALLEDEX.APIPlus.BetterButton2
        Me.SuspendLayout()
        '
        'lblLabel
        '
        Me.lblLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLabel.AutoEllipsis = True
        Me.lblLabel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblLabel.Location = New System.Drawing.Point(9, 7)
        Me.lblLabel.Name = "lblLabel"
        Me.lblLabel.Size = New System.Drawing.Size(195, 28)
        Me.lblLabel.TabIndex = 1
        Me.lblLabel.Text = "Below are the orders that will be generated."
        '
        'bbRefresh
        '
        Me.bbRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbRefresh.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbRefresh.BorderWidth = 1
        Me.bbRefresh.FlatAppearance.BorderSize = 0
        Me.bbRefresh.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbRefresh.Location = New System.Drawing.Point(210, 10)
        Me.bbRefresh.DownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbRefresh.OverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbRefresh.Name = "bbRefresh"
        Me.bbRefresh.Size = New System.Drawing.Size(66, 23)
        Me.bbRefresh.TabIndex = 0
        Me.bbRefresh.Text = "Refresh"
        Me.bbRefresh.ToolTipText = Nothing
        Me.bbRefresh.UseVisualStyleBackColor = True
        '
        'SampleHeader
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblLabel)
        Me.Controls.Add(Me.bbRefresh)
        Me.Name = "SampleHeader"
        Me.Size = New System.Drawing.Size(283, 42)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents bbRefresh As DALLEDEX.APIPlus.BetterButton2

    Friend WithEvents lblLabel As System.Windows.Forms.Label

End Class
End Namespace
