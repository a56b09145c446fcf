Partial Class frmLogin
    Inherits frmTheme

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If

        moHost = Nothing
        moAccounts = Nothing

        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents fraPrompt As System.Windows.Forms.GroupBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents lblUserName As System.Windows.Forms.Label
    Friend WithEvents txtFirm As System.Windows.Forms.TextBox
    Friend WithEvents lblFirm As System.Windows.Forms.Label
    Friend WithEvents fraProgress As System.Windows.Forms.GroupBox
    Friend WithEvents prgProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Friend WithEvents tmrTimer As System.Windows.Forms.Timer
    Friend WithEvents lblSystem As System.Windows.Forms.Label
    Friend WithEvents cboServer As FlatCombo
    Friend WithEvents pnlLogin As System.Windows.Forms.Panel
    Friend WithEvents pnlServer As System.Windows.Forms.Panel
    Friend WithEvents tmrAccountLoad As System.Windows.Forms.Timer
    Friend WithEvents pnlChangePass As System.Windows.Forms.Panel
    Friend WithEvents lblNewPassword As System.Windows.Forms.Label
    Friend WithEvents lblConfirmPassword As System.Windows.Forms.Label
    Friend WithEvents lblCurrentPassword As System.Windows.Forms.Label
    Friend WithEvents txtNewPass As System.Windows.Forms.TextBox
    Friend WithEvents txtOldPass As System.Windows.Forms.TextBox
    Friend WithEvents txtNewPass2 As System.Windows.Forms.TextBox
    Friend WithEvents cmdSkip As System.Windows.Forms.Button
    Friend WithEvents llComplexity As System.Windows.Forms.LinkLabel
    Friend WithEvents cmdCultureName As System.Windows.Forms.Button
    Friend WithEvents cboCultureName As FlatCombo
    Friend WithEvents lblLocks As System.Windows.Forms.Label
    Friend WithEvents pnl2FactorAuthentication As System.Windows.Forms.Panel
    Friend WithEvents llSend2FAViaEmail As System.Windows.Forms.LinkLabel
    Friend WithEvents txtAuthCode As System.Windows.Forms.TextBox
    Friend WithEvents lblAuthCode As System.Windows.Forms.Label
    Friend WithEvents lblDelivery As System.Windows.Forms.Label
    Friend WithEvents lbl2FANotReceived As System.Windows.Forms.Label
    Friend WithEvents tmr2FA As System.Windows.Forms.Timer
    Friend WithEvents llForgotPassword As System.Windows.Forms.LinkLabel
    Friend WithEvents pnlPrompt As System.Windows.Forms.Panel

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmLogin))
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.fraPrompt = New System.Windows.Forms.GroupBox()
        Me.pnlPrompt = New System.Windows.Forms.Panel()
        Me.pnl2FactorAuthentication = New System.Windows.Forms.Panel()
        Me.lbl2FANotReceived = New System.Windows.Forms.Label()
        Me.lblDelivery = New System.Windows.Forms.Label()
        Me.llSend2FAViaEmail = New System.Windows.Forms.LinkLabel()
        Me.txtAuthCode = New System.Windows.Forms.TextBox()
        Me.lblAuthCode = New System.Windows.Forms.Label()
        Me.pnlChangePass = New System.Windows.Forms.Panel()
        Me.llComplexity = New System.Windows.Forms.LinkLabel()
        Me.txtNewPass = New System.Windows.Forms.TextBox()
        Me.txtOldPass = New System.Windows.Forms.TextBox()
        Me.txtNewPass2 = New System.Windows.Forms.TextBox()
        Me.lblNewPassword = New System.Windows.Forms.Label()
        Me.lblConfirmPassword = New System.Windows.Forms.Label()
        Me.lblCurrentPassword = New System.Windows.Forms.Label()
        Me.pnlLogin = New System.Windows.Forms.Panel()
        Me.llForgotPassword = New System.Windows.Forms.LinkLabel()
        Me.lblLocks = New System.Windows.Forms.Label()
        Me.cboCultureName = New DALLEDEX.APIPlus.FlatCombo()
        Me.cmdCultureName = New System.Windows.Forms.Button()
        Me.lblUserName = New System.Windows.Forms.Label()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.txtFirm = New System.Windows.Forms.TextBox()
        Me.lblFirm = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.pnlServer = New System.Windows.Forms.Panel()
        Me.cboServer = New DALLEDEX.APIPlus.FlatCombo()
        Me.lblSystem = New System.Windows.Forms.Label()
        Me.fraProgress = New System.Windows.Forms.GroupBox()
        Me.prgProgress = New System.Windows.Forms.ProgressBar()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.tmrTimer = New System.Windows.Forms.Timer(Me.components)
        Me.tmrAccountLoad = New System.Windows.Forms.Timer(Me.components)
        Me.cmdSkip = New System.Windows.Forms.Button()
        Me.tmr2FA = New System.Windows.Forms.Timer(Me.components)
        Me.fraPrompt.SuspendLayout()
        Me.pnlPrompt.SuspendLayout()
        Me.pnl2FactorAuthentication.SuspendLayout()
        Me.pnlChangePass.SuspendLayout()
        Me.pnlLogin.SuspendLayout()
        Me.pnlServer.SuspendLayout()
        Me.fraProgress.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.Location = New System.Drawing.Point(176, 702)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 9
        Me.cmdOK.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.Location = New System.Drawing.Point(257, 702)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 10
        Me.cmdCancel.Text = "Cancel"
        '
        'fraPrompt
        '
        Me.fraPrompt.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
        Or System.Windows.Forms.AnchorStyles.Left) _
        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraPrompt.Controls.Add(Me.pnlPrompt)
        Me.fraPrompt.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraPrompt.Location = New System.Drawing.Point(8, 8)
        Me.fraPrompt.Name = "fraPrompt"
        Me.fraPrompt.Size = New System.Drawing.Size(320, 688)
        Me.fraPrompt.TabIndex = 0
        Me.fraPrompt.TabStop = False
        Me.fraPrompt.Text = "Prompt"
        '
        'pnlPrompt
        '
        Me.pnlPrompt.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
        Or System.Windows.Forms.AnchorStyles.Left) _
        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlPrompt.Controls.Add(Me.pnl2FactorAuthentication)
        Me.pnlPrompt.Controls.Add(Me.pnlChangePass)
        Me.pnlPrompt.Controls.Add(Me.pnlLogin)
        Me.pnlPrompt.Controls.Add(Me.pnlServer)
        Me.pnlPrompt.Location = New System.Drawing.Point(15, 50)
        Me.pnlPrompt.Name = "pnlPrompt"
        Me.pnlPrompt.Size = New System.Drawing.Size(289, 632)
        Me.pnlPrompt.TabIndex = 11
        '
        'pnl2FactorAuthentication
        '
        Me.pnl2FactorAuthentication.Controls.Add(Me.lbl2FANotReceived)
        Me.pnl2FactorAuthentication.Controls.Add(Me.lblDelivery)
        Me.pnl2FactorAuthentication.Controls.Add(Me.llSend2FAViaEmail)
        Me.pnl2FactorAuthentication.Controls.Add(Me.txtAuthCode)
        Me.pnl2FactorAuthentication.Controls.Add(Me.lblAuthCode)
        Me.pnl2FactorAuthentication.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnl2FactorAuthentication.Location = New System.Drawing.Point(0, 333)
        Me.pnl2FactorAuthentication.Name = "pnl2FactorAuthentication"
        Me.pnl2FactorAuthentication.Size = New System.Drawing.Size(289, 140)
        Me.pnl2FactorAuthentication.TabIndex = 12
        '
        'lbl2FANotReceived
        '
        Me.lbl2FANotReceived.AutoSize = True
        Me.lbl2FANotReceived.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl2FANotReceived.Location = New System.Drawing.Point(73, 107)
        Me.lbl2FANotReceived.Name = "lbl2FANotReceived"
        Me.lbl2FANotReceived.Size = New System.Drawing.Size(112, 15)
        Me.lbl2FANotReceived.TabIndex = 12
        Me.lbl2FANotReceived.Text = "Code not recieved?"
        '
        'lblDelivery
        '
        Me.lblDelivery.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDelivery.Location = New System.Drawing.Point(8, 19)
        Me.lblDelivery.Name = "lblDelivery"
        Me.lblDelivery.Size = New System.Drawing.Size(264, 37)
        Me.lblDelivery.TabIndex = 11
        Me.lblDelivery.Text = "Enter the 6-digit authorization code sent to your mobile phone."
        Me.lblDelivery.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'llSend2FAViaEmail
        '
        Me.llSend2FAViaEmail.AutoSize = True
        Me.llSend2FAViaEmail.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.llSend2FAViaEmail.Location = New System.Drawing.Point(191, 107)
        Me.llSend2FAViaEmail.Name = "llSend2FAViaEmail"
        Me.llSend2FAViaEmail.Size = New System.Drawing.Size(81, 15)
        Me.llSend2FAViaEmail.TabIndex = 10
        Me.llSend2FAViaEmail.TabStop = True
        Me.llSend2FAViaEmail.Text = "send to email"
        '
        'txtAuthCode
        '
        Me.txtAuthCode.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtAuthCode.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtAuthCode.Location = New System.Drawing.Point(149, 72)
        Me.txtAuthCode.MaxLength = 6
        Me.txtAuthCode.Name = "txtAuthCode"
        Me.txtAuthCode.Size = New System.Drawing.Size(122, 22)
        Me.txtAuthCode.TabIndex = 2
        '
        'lblAuthCode
        '
        Me.lblAuthCode.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAuthCode.Location = New System.Drawing.Point(5, 75)
        Me.lblAuthCode.Name = "lblAuthCode"
        Me.lblAuthCode.Size = New System.Drawing.Size(133, 29)
        Me.lblAuthCode.TabIndex = 8
        Me.lblAuthCode.Text = "Authorization Code:"
        '
        'pnlChangePass
        '
        Me.pnlChangePass.Controls.Add(Me.llComplexity)
        Me.pnlChangePass.Controls.Add(Me.txtNewPass)
        Me.pnlChangePass.Controls.Add(Me.txtOldPass)
        Me.pnlChangePass.Controls.Add(Me.txtNewPass2)
        Me.pnlChangePass.Controls.Add(Me.lblNewPassword)
        Me.pnlChangePass.Controls.Add(Me.lblConfirmPassword)
        Me.pnlChangePass.Controls.Add(Me.lblCurrentPassword)
        Me.pnlChangePass.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlChangePass.Location = New System.Drawing.Point(0, 196)
        Me.pnlChangePass.Name = "pnlChangePass"
        Me.pnlChangePass.Size = New System.Drawing.Size(289, 137)
        Me.pnlChangePass.TabIndex = 11
        '
        'llComplexity
        '
        Me.llComplexity.AutoSize = True
        Me.llComplexity.Location = New System.Drawing.Point(21, 106)
        Me.llComplexity.Name = "llComplexity"
        Me.llComplexity.Size = New System.Drawing.Size(215, 16)
        Me.llComplexity.TabIndex = 10
        Me.llComplexity.TabStop = True
        Me.llComplexity.Text = "password complexity requirements"
        '
        'txtNewPass
        '
        Me.txtNewPass.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtNewPass.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtNewPass.Location = New System.Drawing.Point(149, 40)
        Me.txtNewPass.Name = "txtNewPass"
        Me.txtNewPass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtNewPass.Size = New System.Drawing.Size(122, 22)
        Me.txtNewPass.TabIndex = 1
        '
        'txtOldPass
        '
        Me.txtOldPass.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtOldPass.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtOldPass.Location = New System.Drawing.Point(149, 8)
        Me.txtOldPass.Name = "txtOldPass"
        Me.txtOldPass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtOldPass.Size = New System.Drawing.Size(122, 22)
        Me.txtOldPass.TabIndex = 0
        '
        'txtNewPass2
        '
        Me.txtNewPass2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtNewPass2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtNewPass2.Location = New System.Drawing.Point(149, 72)
        Me.txtNewPass2.Name = "txtNewPass2"
        Me.txtNewPass2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtNewPass2.Size = New System.Drawing.Size(122, 22)
        Me.txtNewPass2.TabIndex = 2
        '
        'lblNewPassword
        '
        Me.lblNewPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNewPassword.Location = New System.Drawing.Point(5, 40)
        Me.lblNewPassword.Name = "lblNewPassword"
        Me.lblNewPassword.Size = New System.Drawing.Size(133, 29)
        Me.lblNewPassword.TabIndex = 4
        Me.lblNewPassword.Text = "New Password:"
        '
        'lblConfirmPassword
        '
        Me.lblConfirmPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblConfirmPassword.Location = New System.Drawing.Point(5, 72)
        Me.lblConfirmPassword.Name = "lblConfirmPassword"
        Me.lblConfirmPassword.Size = New System.Drawing.Size(133, 28)
        Me.lblConfirmPassword.TabIndex = 6
        Me.lblConfirmPassword.Text = "Confirm Password:"
        '
        'lblCurrentPassword
        '
        Me.lblCurrentPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCurrentPassword.Location = New System.Drawing.Point(5, 8)
        Me.lblCurrentPassword.Name = "lblCurrentPassword"
        Me.lblCurrentPassword.Size = New System.Drawing.Size(133, 29)
        Me.lblCurrentPassword.TabIndex = 8
        Me.lblCurrentPassword.Text = "Current Password:"
        '
        'pnlLogin
        '
        Me.pnlLogin.Controls.Add(Me.llForgotPassword)
        Me.pnlLogin.Controls.Add(Me.lblLocks)
        Me.pnlLogin.Controls.Add(Me.cboCultureName)
        Me.pnlLogin.Controls.Add(Me.cmdCultureName)
        Me.pnlLogin.Controls.Add(Me.lblUserName)
        Me.pnlLogin.Controls.Add(Me.lblPassword)
        Me.pnlLogin.Controls.Add(Me.txtUsername)
        Me.pnlLogin.Controls.Add(Me.txtFirm)
        Me.pnlLogin.Controls.Add(Me.lblFirm)
        Me.pnlLogin.Controls.Add(Me.txtPassword)
        Me.pnlLogin.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlLogin.Location = New System.Drawing.Point(0, 33)
        Me.pnlLogin.Name = "pnlLogin"
        Me.pnlLogin.Size = New System.Drawing.Size(289, 163)
        Me.pnlLogin.TabIndex = 2
        Me.pnlLogin.TabStop = True
        '
        'llForgotPassword
        '
        Me.llForgotPassword.AutoSize = True
        Me.llForgotPassword.Location = New System.Drawing.Point(160, 97)
        Me.llForgotPassword.Name = "llForgotPassword"
        Me.llForgotPassword.Size = New System.Drawing.Size(111, 16)
        Me.llForgotPassword.TabIndex = 15
        Me.llForgotPassword.TabStop = True
        Me.llForgotPassword.Text = "forgot password?"
        Me.llForgotPassword.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblLocks
        '
        Me.lblLocks.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLocks.ForeColor = System.Drawing.Color.Red
        Me.lblLocks.Location = New System.Drawing.Point(9, 120)
        Me.lblLocks.Name = "lblLocks"
        Me.lblLocks.Size = New System.Drawing.Size(93, 29)
        Me.lblLocks.TabIndex = 14
        '
        'cboCultureName
        '
        Me.cboCultureName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCultureName.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cboCultureName.Location = New System.Drawing.Point(108, 125)
        Me.cboCultureName.Name = "cboCultureName"
        Me.cboCultureName.Size = New System.Drawing.Size(141, 24)
        Me.cboCultureName.TabIndex = 6
        Me.cboCultureName.Visible = False
        '
        'cmdCultureName
        '
        Me.cmdCultureName.BackgroundImage = My.Resources.Resources.World_16
        Me.cmdCultureName.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdCultureName.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCultureName.Location = New System.Drawing.Point(252, 125)
        Me.cmdCultureName.Margin = New System.Windows.Forms.Padding(0)
        Me.cmdCultureName.Name = "cmdCultureName"
        Me.cmdCultureName.Size = New System.Drawing.Size(24, 24)
        Me.cmdCultureName.TabIndex = 7
        Me.cmdCultureName.TabStop = False
        Me.cmdCultureName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdCultureName.UseVisualStyleBackColor = True
        '
        'lblUserName
        '
        Me.lblUserName.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUserName.Location = New System.Drawing.Point(5, 40)
        Me.lblUserName.Name = "lblUserName"
        Me.lblUserName.Size = New System.Drawing.Size(93, 29)
        Me.lblUserName.TabIndex = 4
        Me.lblUserName.Text = "Username:"
        '
        'lblPassword
        '
        Me.lblPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPassword.Location = New System.Drawing.Point(5, 72)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(93, 29)
        Me.lblPassword.TabIndex = 6
        Me.lblPassword.Text = "Password:"
        '
        'txtUsername
        '
        Me.txtUsername.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtUsername.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtUsername.Location = New System.Drawing.Point(104, 40)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(168, 22)
        Me.txtUsername.TabIndex = 4
        '
        'txtFirm
        '
        Me.txtFirm.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtFirm.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFirm.Location = New System.Drawing.Point(104, 8)
        Me.txtFirm.Name = "txtFirm"
        Me.txtFirm.Size = New System.Drawing.Size(168, 22)
        Me.txtFirm.TabIndex = 3
        '
        'lblFirm
        '
        Me.lblFirm.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFirm.Location = New System.Drawing.Point(5, 8)
        Me.lblFirm.Name = "lblFirm"
        Me.lblFirm.Size = New System.Drawing.Size(93, 29)
        Me.lblFirm.TabIndex = 8
        Me.lblFirm.Text = "Firm:"
        '
        'txtPassword
        '
        Me.txtPassword.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPassword.Location = New System.Drawing.Point(104, 72)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(168, 22)
        Me.txtPassword.TabIndex = 5
        '
        'pnlServer
        '
        Me.pnlServer.Controls.Add(Me.cboServer)
        Me.pnlServer.Controls.Add(Me.lblSystem)
        Me.pnlServer.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlServer.Location = New System.Drawing.Point(0, 0)
        Me.pnlServer.Name = "pnlServer"
        Me.pnlServer.Size = New System.Drawing.Size(289, 33)
        Me.pnlServer.TabIndex = 0
        Me.pnlServer.TabStop = True
        '
        'cboServer
        '
        Me.cboServer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboServer.Location = New System.Drawing.Point(104, 8)
        Me.cboServer.Name = "cboServer"
        Me.cboServer.Size = New System.Drawing.Size(168, 24)
        Me.cboServer.TabIndex = 1
        '
        'lblSystem
        '
        Me.lblSystem.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSystem.Location = New System.Drawing.Point(8, 8)
        Me.lblSystem.Name = "lblSystem"
        Me.lblSystem.Size = New System.Drawing.Size(85, 24)
        Me.lblSystem.TabIndex = 9
        Me.lblSystem.Text = "System:"
        '
        'fraProgress
        '
        Me.fraProgress.Controls.Add(Me.prgProgress)
        Me.fraProgress.Controls.Add(Me.lblProgress)
        Me.fraProgress.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fraProgress.Location = New System.Drawing.Point(8, 8)
        Me.fraProgress.Name = "fraProgress"
        Me.fraProgress.Size = New System.Drawing.Size(320, 192)
        Me.fraProgress.TabIndex = 6
        Me.fraProgress.TabStop = False
        Me.fraProgress.Text = "Progress:"
        Me.fraProgress.Visible = False
        '
        'prgProgress
        '
        Me.prgProgress.Location = New System.Drawing.Point(40, 96)
        Me.prgProgress.Maximum = 30
        Me.prgProgress.Name = "prgProgress"
        Me.prgProgress.Size = New System.Drawing.Size(240, 24)
        Me.prgProgress.Step = 1
        Me.prgProgress.TabIndex = 5
        '
        'lblProgress
        '
        Me.lblProgress.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgress.Location = New System.Drawing.Point(40, 56)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(224, 40)
        Me.lblProgress.TabIndex = 4
        Me.lblProgress.Text = "Connecting..."
        '
        'tmrTimer
        '
        Me.tmrTimer.Interval = 1000
        '
        'tmrAccountLoad
        '
        Me.tmrAccountLoad.Interval = 250
        '
        'cmdSkip
        '
        Me.cmdSkip.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdSkip.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdSkip.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdSkip.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSkip.Location = New System.Drawing.Point(8, 702)
        Me.cmdSkip.Name = "cmdSkip"
        Me.cmdSkip.Size = New System.Drawing.Size(160, 23)
        Me.cmdSkip.TabIndex = 8
        Me.cmdSkip.Text = "Change Password Later"
        Me.cmdSkip.Visible = False
        '
        'tmr2FA
        '
        Me.tmr2FA.Interval = 25000
        '
        'frmLogin
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleBaseSize = New System.Drawing.Size(7, 18)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(338, 731)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.fraPrompt)
        Me.Controls.Add(Me.fraProgress)
        Me.Controls.Add(Me.cmdSkip)
        Me.CustomTitleBar = True
        Me.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmLogin"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Login"
        Me.TopMost = True
        Me.fraPrompt.ResumeLayout(False)
        Me.pnlPrompt.ResumeLayout(False)
        Me.pnl2FactorAuthentication.ResumeLayout(False)
        Me.pnl2FactorAuthentication.PerformLayout()
        Me.pnlChangePass.ResumeLayout(False)
        Me.pnlChangePass.PerformLayout()
        Me.pnlLogin.ResumeLayout(False)
        Me.pnlLogin.PerformLayout()
        Me.pnlServer.ResumeLayout(False)
        Me.fraProgress.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
