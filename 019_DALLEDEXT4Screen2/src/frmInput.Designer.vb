Partial Public Class frmInput
    Inherits DALLEDEX.APIPlus.frmTheme

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (Me.components Is Nothing) Then
                Me.components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents bbOK As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbCancel As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents txtInput As DALLEDEX.APIPlus.ThemeEditorTextbox
    Friend WithEvents lblMessage As DALLEDEX.APIPlus.BetterLabel2
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.bbOK = New DALLEDEX.APIPlus.BetterButton2
        Me.bbCancel = New DALLEDEX.APIPlus.BetterButton2
        Me.txtInput = New DALLEDEX.APIPlus.ThemeEditorTextbox
        Me.lblMessage = New DALLEDEX.APIPlus.BetterLabel2
        Me.SuspendLayout()
        '
        'bbOK
        '
        Me.bbOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbOK.BackColor = System.Drawing.SystemColors.Control
        Me.bbOK.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbOK.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbOK.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbOK.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbOK.CheckedForeColor = System.Drawing.Color.Black
        Me.bbOK.FlatAppearance.BorderSize = 0
        Me.bbOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbOK.ImageIndex = 0
        Me.bbOK.Location = New System.Drawing.Point(132, 70)
        Me.bbOK.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbOK.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbOK.Name = "bbOK"
        Me.bbOK.Size = New System.Drawing.Size(75, 24)
        Me.bbOK.TabIndex = 2
        Me.bbOK.TargetReplaceColor = False
        Me.bbOK.Text = "OK"
        Me.bbOK.ToolTipText = Nothing
        Me.bbOK.UseVisualStyleBackColor = False
        '
        'bbCancel
        '
        Me.bbCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbCancel.BackColor = System.Drawing.SystemColors.Control
        Me.bbCancel.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbCancel.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbCancel.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbCancel.CheckedForeColor = System.Drawing.Color.Black
        Me.bbCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bbCancel.FlatAppearance.BorderSize = 0
        Me.bbCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbCancel.ImageIndex = 0
        Me.bbCancel.Location = New System.Drawing.Point(213, 70)
        Me.bbCancel.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.Name = "bbCancel"
        Me.bbCancel.Size = New System.Drawing.Size(75, 24)
        Me.bbCancel.TabIndex = 3
        Me.bbCancel.TargetReplaceColor = False
        Me.bbCancel.Text = "Cancel"
        Me.bbCancel.ToolTipText = Nothing
        Me.bbCancel.UseVisualStyleBackColor = False
        '
        'txtInput
        '
        Me.txtInput.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtInput.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtInput.Location = New System.Drawing.Point(7, 37)
        Me.txtInput.Name = "txtInput"
        Me.txtInput.Size = New System.Drawing.Size(281, 20)
        Me.txtInput.TabIndex = 1
        '
        'lblMessage
        '
        Me.lblMessage.AutoSize = True
        Me.lblMessage.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblMessage.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblMessage.Location = New System.Drawing.Point(7, 16)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(50, 14)
        Me.lblMessage.TabIndex = 0
        Me.lblMessage.Text = "Message"
        '
        'frmInput
        '
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(297, 104)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.txtInput)
        Me.Controls.Add(Me.bbOK)
        Me.Controls.Add(Me.bbCancel)
        Me.CustomTitleBar = True
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(313, 143)
        Me.Name = "frmInput"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
