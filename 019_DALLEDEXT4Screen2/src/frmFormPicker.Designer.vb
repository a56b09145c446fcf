Partial Class frmFormPicker
    Inherits DALLEDEX.APIPlus.frmTheme

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        'Clean up any resources being used.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub

    ' required designer variable
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents bbOk As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbCancel As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents tvForms As System.Windows.Forms.TreeView
    Friend WithEvents lblForm As System.Windows.Forms.Label
    Friend WithEvents pnlBody As System.Windows.Forms.Panel
    Friend WithEvents lblMessage As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.bbOk = New DALLEDEX.APIPlus.BetterButton2
        Me.bbCancel = New DALLEDEX.APIPlus.BetterButton2
        Me.txtName = New System.Windows.Forms.TextBox
        Me.lblName = New System.Windows.Forms.Label
        Me.tvForms = New System.Windows.Forms.TreeView
        Me.lblForm = New System.Windows.Forms.Label
        Me.lblMessage = New System.Windows.Forms.Label
        Me.pnlBody = New System.Windows.Forms.Panel
        Me.pnlBody.SuspendLayout()
        Me.SuspendLayout()
        '
        'bbOk
        '
        Me.bbOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbOk.BackColor = System.Drawing.SystemColors.Control
        Me.bbOk.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbOk.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbOk.BorderWidth = 1
        Me.bbOk.Enabled = False
        Me.bbOk.FlatAppearance.BorderSize = 0
        Me.bbOk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbOk.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbOk.ImageIndex = 0
        Me.bbOk.Location = New System.Drawing.Point(103, 206)
        Me.bbOk.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbOk.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbOk.Name = "bbOk"
        Me.bbOk.Size = New System.Drawing.Size(56, 24)
        Me.bbOk.TabIndex = 36
        Me.bbOk.TabStop = False
        Me.bbOk.Text = "OK"
        Me.bbOk.ToolTipText = Nothing
        Me.bbOk.UseVisualStyleBackColor = False
        '
        'bbCancel
        '
        Me.bbCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbCancel.BackColor = System.Drawing.SystemColors.Control
        Me.bbCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbCancel.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbCancel.BorderWidth = 1
        Me.bbCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bbCancel.FlatAppearance.BorderSize = 0
        Me.bbCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbCancel.ImageIndex = 0
        Me.bbCancel.Location = New System.Drawing.Point(167, 206)
        Me.bbCancel.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbCancel.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbCancel.Name = "bbCancel"
        Me.bbCancel.Size = New System.Drawing.Size(56, 24)
        Me.bbCancel.TabIndex = 38
        Me.bbCancel.TabStop = False
        Me.bbCancel.Text = "Cancel"
        Me.bbCancel.ToolTipText = Nothing
        Me.bbCancel.UseVisualStyleBackColor = False
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(13, 177)
        Me.txtName.MaxLength = 40
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(208, 20)
        Me.txtName.TabIndex = 39
        Me.txtName.TabStop = False
        '
        'lblName
        '
        Me.lblName.Location = New System.Drawing.Point(13, 154)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(131, 24)
        Me.lblName.TabIndex = 40
        Me.lblName.Text = "Provide a description:"
        Me.lblName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tvForms
        '
        Me.tvForms.HideSelection = False
        Me.tvForms.Location = New System.Drawing.Point(13, 36)
        Me.tvForms.Name = "tvForms"
        Me.tvForms.Size = New System.Drawing.Size(208, 102)
        Me.tvForms.TabIndex = 41
        Me.tvForms.TabStop = False
        '
        'lblForm
        '
        Me.lblForm.Location = New System.Drawing.Point(13, 11)
        Me.lblForm.Name = "lblForm"
        Me.lblForm.Size = New System.Drawing.Size(176, 24)
        Me.lblForm.TabIndex = 42
        Me.lblForm.Text = "Choose one existing Form:"
        Me.lblForm.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblMessage
        '
        Me.lblMessage.Location = New System.Drawing.Point(3, 9)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(228, 194)
        Me.lblMessage.TabIndex = 43
        Me.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblMessage.Visible = False
        '
        'pnlBody
        '
        Me.pnlBody.Controls.Add(Me.lblForm)
        Me.pnlBody.Controls.Add(Me.bbOk)
        Me.pnlBody.Controls.Add(Me.tvForms)
        Me.pnlBody.Controls.Add(Me.bbCancel)
        Me.pnlBody.Controls.Add(Me.txtName)
        Me.pnlBody.Controls.Add(Me.lblName)
        Me.pnlBody.Controls.Add(Me.lblMessage)
        Me.pnlBody.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlBody.Location = New System.Drawing.Point(0, 0)
        Me.pnlBody.Name = "pnlBody"
        Me.pnlBody.Size = New System.Drawing.Size(234, 239)
        Me.pnlBody.TabIndex = 44
        '
        'frmFormPicker
        '
        Me.AcceptButton = Me.bbOk
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.CancelButton = Me.bbCancel
        Me.ClientSize = New System.Drawing.Size(234, 239)
        Me.Controls.Add(Me.pnlBody)
        Me.CustomTitleBar = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFormPicker"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select Window"
        Me.pnlBody.ResumeLayout(False)
        Me.pnlBody.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
