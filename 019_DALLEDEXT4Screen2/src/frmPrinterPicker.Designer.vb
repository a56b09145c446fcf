<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPrinterPicker
    Inherits DALLEDEX.APIPlus.frmThemePopup

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents cboPrinterPicker As DALLEDEX.APIPlus.BetterCombo2
    Friend WithEvents bbOK As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbCancel As DALLEDEX.APIPlus.BetterButton2
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cboPrinterPicker = New DALLEDEX.APIPlus.BetterCombo2
        Me.bbOK = New DALLEDEX.APIPlus.BetterButton2
        Me.bbCancel = New DALLEDEX.APIPlus.BetterButton2
        Me.SuspendLayout()
        '
        'cboPrinterPicker
        '
        Me.cboPrinterPicker.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboPrinterPicker.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cboPrinterPicker.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboPrinterPicker.Location = New System.Drawing.Point(8, 8)
        Me.cboPrinterPicker.Name = "cboPrinterPicker"
        Me.cboPrinterPicker.Size = New System.Drawing.Size(330, 24)
        Me.cboPrinterPicker.Sorted = True
        Me.cboPrinterPicker.TabIndex = 0
        '
        'bbOK
        '
        Me.bbOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbOK.BackColor = System.Drawing.SystemColors.Control
        Me.bbOK.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbOK.BorderWidth = 1
        Me.bbOK.FlatAppearance.BorderSize = 0
        Me.bbOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbOK.ImageIndex = 0
        Me.bbOK.Location = New System.Drawing.Point(180, 38)
        Me.bbOK.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbOK.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbOK.Name = "bbOK"
        Me.bbOK.Size = New System.Drawing.Size(75, 24)
        Me.bbOK.TabIndex = 1
        Me.bbOK.Text = "OK"
        Me.bbOK.ToolTipText = Nothing
        Me.bbOK.UseVisualStyleBackColor = False
        '
        'bbCancel
        '
        Me.bbCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbCancel.BackColor = System.Drawing.SystemColors.Control
        Me.bbCancel.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbCancel.BorderWidth = 1
        Me.bbCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bbCancel.FlatAppearance.BorderSize = 0
        Me.bbCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbCancel.Location = New System.Drawing.Point(260, 38)
        Me.bbCancel.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.Name = "bbCancel"
        Me.bbCancel.Size = New System.Drawing.Size(75, 24)
        Me.bbCancel.TabIndex = 2
        Me.bbCancel.Text = "Cancel"
        Me.bbCancel.ToolTipText = Nothing
        Me.bbCancel.UseVisualStyleBackColor = False
        '
        'frmPrinterPicker
        '
        Me.AcceptButton = Me.bbOK
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.CancelButton = Me.bbCancel
        Me.ClientSize = New System.Drawing.Size(346, 70)
        Me.Controls.Add(Me.bbOK)
        Me.Controls.Add(Me.bbCancel)
        Me.Controls.Add(Me.cboPrinterPicker)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmPrinterPicker"
        Me.ShowInTaskbar = False
        Me.ResumeLayout(False)

    End Sub
End Class
