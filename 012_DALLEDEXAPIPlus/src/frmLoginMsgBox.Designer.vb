<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLoginMsgBox
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLoginMsgBox))
        Me.picLockedComputer = New System.Windows.Forms.PictureBox()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.llURL = New System.Windows.Forms.LinkLabel()
        Me.tbMessage = New System.Windows.Forms.TextBox()
        CType(Me.picLockedComputer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picLockedComputer
        '
        Me.picLockedComputer.Image = CType(resources.GetObject("picLockedComputer.Image"), System.Drawing.Image)
        Me.picLockedComputer.Location = New System.Drawing.Point(220, 56)
        Me.picLockedComputer.Name = "picLockedComputer"
        Me.picLockedComputer.Size = New System.Drawing.Size(157, 139)
        Me.picLockedComputer.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.picLockedComputer.TabIndex = 0
        Me.picLockedComputer.TabStop = False
        '
        'lblTitle
        '
        Me.lblTitle.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI Semibold", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.lblTitle.Location = New System.Drawing.Point(24, 198)
        Me.lblTitle.MinimumSize = New System.Drawing.Size(550, 0)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(550, 34)
        Me.lblTitle.TabIndex = 1
        Me.lblTitle.Text = "Login Failed"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnOk
        '
        Me.btnOk.BackColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(166, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.btnOk.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnOk.Font = New System.Drawing.Font("Segoe UI Semibold", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.btnOk.ForeColor = System.Drawing.Color.White
        Me.btnOk.Location = New System.Drawing.Point(199, 333)
        Me.btnOk.MinimumSize = New System.Drawing.Size(188, 34)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(188, 34)
        Me.btnOk.TabIndex = 3
        Me.btnOk.Text = "Ok"
        Me.btnOk.UseVisualStyleBackColor = False
        '
        'llURL
        '
        Me.llURL.ActiveLinkColor = System.Drawing.Color.White
        Me.llURL.AutoSize = True
        Me.llURL.Font = New System.Drawing.Font("Segoe UI Semibold", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.llURL.LinkBehavior = System.Windows.Forms.LinkBehavior.NeverUnderline
        Me.llURL.LinkColor = System.Drawing.Color.FromArgb(CType(CType(46, Byte), Integer), CType(CType(134, Byte), Integer), CType(CType(254, Byte), Integer))
        Me.llURL.Location = New System.Drawing.Point(0, 340)
        Me.llURL.MinimumSize = New System.Drawing.Size(596, 0)
        Me.llURL.Name = "llURL"
        Me.llURL.Size = New System.Drawing.Size(596, 20)
        Me.llURL.TabIndex = 5
        Me.llURL.TabStop = True
        Me.llURL.Text = "URL"
        Me.llURL.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.llURL.Visible = False
        Me.llURL.VisitedLinkColor = System.Drawing.Color.FromArgb(CType(CType(46, Byte), Integer), CType(CType(134, Byte), Integer), CType(CType(254, Byte), Integer))
        '
        'tbMessage
        '
        Me.tbMessage.BackColor = System.Drawing.Color.FromArgb(CType(CType(236, Byte), Integer), CType(CType(239, Byte), Integer), CType(CType(241, Byte), Integer))
        Me.tbMessage.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tbMessage.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
        Me.tbMessage.Location = New System.Drawing.Point(24, 232)
        Me.tbMessage.MaximumSize = New System.Drawing.Size(550, 250)
        Me.tbMessage.MinimumSize = New System.Drawing.Size(550, 20)
        Me.tbMessage.Multiline = True
        Me.tbMessage.Name = "tbMessage"
        Me.tbMessage.ReadOnly = True
        Me.tbMessage.Size = New System.Drawing.Size(550, 85)
        Me.tbMessage.TabIndex = 6
        Me.tbMessage.Text = "Please check that you have entered the correct username and password."
        Me.tbMessage.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'frmLoginMsgBox
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(236, Byte), Integer), CType(CType(239, Byte), Integer), CType(CType(241, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(596, 407)
        Me.Controls.Add(Me.tbMessage)
        Me.Controls.Add(Me.llURL)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.picLockedComputer)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmLoginMsgBox"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "frmLoginMsgBox"
        CType(Me.picLockedComputer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents picLockedComputer As PictureBox
    Friend WithEvents lblTitle As Label
    Friend WithEvents btnOk As Button
    Friend WithEvents llURL As LinkLabel
    Friend WithEvents tbMessage As TextBox
End Class
