Partial Friend Class frmDisclaimer
	Inherits frmTheme

    ' <summary>
    ' Dispose of the form and all internal references
    ' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents btnDisagree As System.Windows.Forms.Button
	Friend WithEvents btnAgree As System.Windows.Forms.Button
	Friend WithEvents rtfDisclaimer As System.Windows.Forms.RichTextBox
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDisclaimer))
        Me.btnDisagree = New System.Windows.Forms.Button()
        Me.btnAgree = New System.Windows.Forms.Button()
        Me.rtfDisclaimer = New System.Windows.Forms.RichTextBox()
        Me.SuspendLayout()
        '
        'btnDisagree
        '
        Me.btnDisagree.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDisagree.BackColor = System.Drawing.SystemColors.Control
        Me.btnDisagree.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnDisagree.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnDisagree.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDisagree.Location = New System.Drawing.Point(191, 409)
        Me.btnDisagree.Name = "btnDisagree"
        Me.btnDisagree.Size = New System.Drawing.Size(110, 23)
        Me.btnDisagree.TabIndex = 7
        Me.btnDisagree.Text = "No, I Disagree"
        Me.btnDisagree.UseVisualStyleBackColor = False
        '
        'btnAgree
        '
        Me.btnAgree.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAgree.BackColor = System.Drawing.SystemColors.Control
        Me.btnAgree.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnAgree.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAgree.Location = New System.Drawing.Point(323, 409)
        Me.btnAgree.Name = "btnAgree"
        Me.btnAgree.Size = New System.Drawing.Size(110, 23)
        Me.btnAgree.TabIndex = 6
        Me.btnAgree.Text = "Yes, I Agree"
        Me.btnAgree.UseVisualStyleBackColor = False
        '
        'rtfDisclaimer
        '
        Me.rtfDisclaimer.AutoSize = True
        Me.rtfDisclaimer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.rtfDisclaimer.Location = New System.Drawing.Point(4, 4)
        Me.rtfDisclaimer.Name = "rtfDisclaimer"
        Me.rtfDisclaimer.ReadOnly = True
        Me.rtfDisclaimer.Size = New System.Drawing.Size(600, 400)
        Me.rtfDisclaimer.TabIndex = 5
        Me.rtfDisclaimer.Text = ""
        '
        'frmDisclaimer
        '
        Me.AcceptButton = Me.btnAgree
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnDisagree
        Me.ClientSize = New System.Drawing.Size(608, 437)
        Me.Controls.Add(Me.btnDisagree)
        Me.Controls.Add(Me.btnAgree)
        Me.Controls.Add(Me.rtfDisclaimer)
        Me.CustomTitleBar = True
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDisclaimer"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Disclaimer"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
