' Runs a modal login dialog that builds a Host connection from firm, username and password, takes
' the user through password-change and two-factor steps, waits for account data, then hands the
' connected Host back to the caller. Display fills the form through InitDialog and blocks in
' ShowDialog. Login creates the Host, whose LoginSuccess, LoginFailure, TwoFactorAuthentication
' and Notification events are marshalled onto the UI thread with BeginInvoke. An accepted login
' flows through LoginSuccess and ProcessLogin into SubscribeAccounts, and tmrAccountLoad hides the
' form once accounts and user settings arrive or time runs out. meLoginMode decides what OK does,
' and tmrTimer with prgProgress bounds each connection attempt.
Imports System.Globalization
Imports Microsoft.Win32
Imports DALLEDEX.Messages

Partial Friend Class frmLogin

#Region "Local Variables"

#Region "Public Enumerations"
    ''' <summary>
    ''' Selects what OK does and which panel shows: Login sends credentials, ChangePassword sends
    ''' the old and new password through a new Host, and TwoFactorAuthentication sends the code from
    ''' txtAuthCode instead of connecting again.
    ''' </summary>
    Enum LoginMode
        Login
        TwoFactorAuthentication
        ChangePassword
    End Enum
#End Region

    ''' <summary>
    ''' Connection being built. Each Login attempt creates a new one, and failures or timeouts
    ''' dispose it. Display returns it and then clears this field, so the caller owns it from then
    ''' on.
    ''' </summary>
    Private WithEvents moHost As Host
    ''' <summary>
    ''' Account list of the accepted host. Its AccountComplete event feeds miAccountsLoadedCount
    ''' while tmrAccountLoad polls.
    ''' </summary>
    Private WithEvents moAccounts As AccountList

    Private msTitle As String
    Private msAppName As String
    Private msAppLicense As String
    ''' <summary>
    ''' Server to connect to. It is Unknown when the caller leaves the choice to the user;
    ''' InitDialog then fills cboServer, and Login reads the choice back into this field.
    ''' </summary>
    Private menServer As APIServerType
    ''' <summary>
    ''' Lets frmLogin_Paint place the initial focus once, on the first paint only.
    ''' </summary>
    Private mbFirstPaint As Boolean = True
    ''' <summary>
    ''' Set once a failure has been reported for the current attempt, so ConnectFailed and
    ''' LoginFailed show a single message. Login and SendTwoFactorAuthenticationToken clear it
    ''' before each new attempt.
    ''' </summary>
    Private mbFailed As Boolean = False
    Private miAccountsLoadedCount As Integer

    ''' <summary>
    ''' Account count seen on the previous tmrAccountLoad tick, and the number of consecutive ticks
    ''' it has stayed unchanged; together they detect stalled loading.
    ''' </summary>
    Private miLastAccountsLoadedCount As Integer
    Private miAccountLoadPass As Integer

    Private meLoginMode As LoginMode = LoginMode.Login
    ''' <summary>
    ''' Set by ProcessLogin once the login is accepted. frmLogin_FormClosing then leaves moHost
    ''' alone so Display can return it.
    ''' </summary>
    Private mblnProcessLogin As Boolean = False
    ''' <summary>
    ''' Deadline for the initial user settings. A zero-tick date means it is not set yet;
    ''' tmrAccountLoad_Tick fills it on its first tick.
    ''' </summary>
    Private mdWaitForSettingsUntil As Date = New Date

    ''' <summary>
    ''' Last two-factor request from the host, kept so the entered code or a resend can go back on
    ''' the same message.
    ''' </summary>
    Private moMsg2FA As Msg2FactorAuthentication

#End Region

#Region "Events"

#Region "Events - Constructor/Destructor"

    ''' <summary>
    ''' Fixes the dialog layout in code after InitializeComponent, so these sizes and positions
    ''' replace the designer values. ApplyCulture runs before cboCultureName has items, so here it
    ''' only loads the screen text in the current resource culture.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        InitializeComponent()

        'Prevent Maximize
        FormBorderStyle = FormBorderStyle.FixedDialog

        ApplyCulture()

        pnlLogin.Size = New Size(289, 167)

        pnl2FactorAuthentication.Location = New Point(0, 337)
        pnlChangePass.Location = New Point(0, 210)
        lblLocks.Location = New Point(5, 107)

        cboCultureName.Location = New Point(104, 122)
        cmdCultureName.Location = New Point(248, 122)

        pnlChangePass.Height = 124
        pnl2FactorAuthentication.Height = 140
    End Sub

    ''' <summary>
    ''' Reapplies the theme colours and flat button styles on every layout pass, after the base
    ''' layout, so the edit boxes, culture combo and both buttons take the current Theme.Instance
    ''' styles.
    ''' </summary>
    Protected Overrides Sub OnLayout(ByVal levent As System.Windows.Forms.LayoutEventArgs)
        MyBase.OnLayout(levent)

        txtFirm.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
        txtFirm.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
        txtUsername.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
        txtUsername.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
        txtPassword.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
        txtPassword.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor

        txtOldPass.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
        txtOldPass.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
        txtNewPass.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
        txtNewPass.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
        txtNewPass2.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
        txtNewPass2.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor

        txtAuthCode.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
        txtAuthCode.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor

        cboCultureName.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
        cboCultureName.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor

        cmdOK.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
        cmdOK.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
        cmdOK.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
        cmdOK.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
        cmdOK.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
        cmdOK.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
        cmdOK.FlatStyle = Windows.Forms.FlatStyle.Flat

        cmdCancel.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
        cmdCancel.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
        cmdCancel.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
        cmdCancel.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
        cmdCancel.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
        cmdCancel.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
        cmdCancel.FlatStyle = Windows.Forms.FlatStyle.Flat
    End Sub

#End Region

#Region "Events - Public"

    ''' <summary>
    ''' Shows the dialog modally and returns the connected Host, or Nothing when the login was
    ''' cancelled or never completed. Server, application name and licence go into fields because
    ''' Login needs them later to build the Host. ShowDialog blocks until a handler hides the form.
    ''' The field is then cleared so this form no longer disposes or reuses the returned connection.
    ''' </summary>
    Public Function Display(ByVal penServer As APIServerType,
                            ByVal psAppName As String, ByVal psAppLicense As String,
                            ByVal psTitle As String, ByVal psPrompt As String,
                            ByVal psFirm As String, ByVal psUsername As String,
                            ByVal pbIncludeTestEnvironments As Boolean) As Host
        ' Caps Lock is checked once on opening and again on every key press in frmLogin_KeyDown.
        If Control.IsKeyLocked(System.Windows.Forms.Keys.Capital) Then

            lblLocks.Text = ResourceManager.GetResourceString(Me.GetType, "CapsLock on")
        Else

            lblLocks.Text = ""
        End If

        'store our server for later
        msTitle = psTitle
        msAppName = psAppName
        msAppLicense = psAppLicense
        menServer = penServer
        'enable proper dialog
        InitDialog(psAppName, psTitle, psPrompt, psFirm, psUsername, pbIncludeTestEnvironments)

        ShowDialog()

        If moHost Is Nothing Then
            Display = Nothing
        Else
            Display = moHost
        End If

        moHost = Nothing 'moving connection to calling app, so clear it here
    End Function

    ''' <summary>
    ''' Resets the form to the login panel for a fresh Display call. The server is settled first
    ''' because GetLastFirm and GetLastUsername pass menServer along, so the remembered values they
    ''' read depend on it. When the caller fixed the server, the server panel is hidden and the form
    ''' shrinks by that panel's height.
    ''' </summary>
    Private Sub InitDialog(ByVal psAppName As String, ByVal psTitle As String, ByVal psPrompt As String, ByVal psFirm As String, ByVal psUsername As String, ByVal pbIncludeTestEnvironments As Boolean)
        Size = New Size(354, 326)
        ' A blank or whitespace-only title or prompt falls back to the localized default text.
        If Trim(psTitle) <> "" Then
            Text = psTitle
        Else
            Text = ResourceManager.GetResourceString(Me.GetType, "Login")
        End If
        If Trim(psPrompt) <> "" Then
            fraPrompt.Text = psPrompt
        Else
            fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter your username and password")
        End If

        ' Runs only when no server was passed. The last saved server type is preselected if it
        ' parses; otherwise the first entry, Live, is selected. The two test environments are
        ' listed only when the caller asks for them.
        If menServer = APIServerType.Unknown Then 'hasn't yet been set programmatically
            Dim leServerType As APIServerType = GetLastServerType()
            If leServerType <> APIServerType.Unknown Then
                menServer = leServerType
            End If
            cboServer.Items.Add(APIServerType.Live.ToString)
            cboServer.Items.Add(APIServerType.Simulation.ToString)
            If pbIncludeTestEnvironments Then
                cboServer.Items.Add(APIServerType.ApiTest.ToString)
                cboServer.Items.Add(APIServerType.ApiSimulation.ToString)
            End If
            If menServer <> APIServerType.Unknown Then
                cboServer.SelectedItem = menServer.ToString
                txtFirm.Focus()
            Else
                cboServer.SelectedIndex = 0
            End If
        Else 'explicitly set
            pnlServer.Visible = False

            Height = Height - pnlServer.Height
        End If

        pnlLogin.Visible = True
        meLoginMode = LoginMode.Login
        pnlChangePass.Visible = False
        pnl2FactorAuthentication.Visible = False

        ' An explicit firm or username wins over the remembered one, and both are trimmed.
        If psFirm <> "" Then
            txtFirm.Text = Trim(psFirm)
        Else
            txtFirm.Text = Trim(GetLastFirm())
        End If

        If psUsername <> "" Then
            txtUsername.Text = Trim(psUsername)
        Else
            txtUsername.Text = Trim(GetLastUsername())
        End If

        ' The culture list is sorted and filled from the supported cultures. The combo becomes
        ' visible only when the remembered culture differs from the current one and appears in the
        ' list. Selecting it raises SelectedIndexChanged, which applies that culture immediately.
        ' Errors are only traced, so the dialog still opens.
        Try
            cboCultureName.Sorted = True
            cboCultureName.Items.AddRange(ResourceManager.GetSupportedCultures)

            Dim lsLastCultureName As String = GetLastCultureName()
            Dim loCurrentCulture As CultureInfo = CultureInfo.CurrentCulture
            If (loCurrentCulture.Name <> lsLastCultureName) Then
                Dim leEvent As CultureItem
                For Each leEvent In cboCultureName.Items
                    If (lsLastCultureName = leEvent.Name) Then
                        cboCultureName.SelectedItem = leEvent
                        cboCultureName.Visible = True
                        Exit For
                    End If
                Next leEvent
            End If
        Catch ex As Exception
            Trace.WriteLine("frmLogin::InitDialog Culture Error: " & ex.ToString(), "Error")
        End Try
        ' The password box is always cleared, so a reused form never shows an earlier password.
        txtPassword.Text = ""
    End Sub

    ''' <summary>
    ''' Until the login reaches ProcessLogin, closing stops the connection timer and disposes any
    ''' half-built Host, so Display returns Nothing. After ProcessLogin the Host is kept for the
    ''' caller.
    ''' </summary>
    Private Sub frmLogin_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If Not (mblnProcessLogin) Then
            tmrTimer.Stop()
            Cursor = Cursors.Default
            If Not (moHost Is Nothing) Then
                moHost.Dispose()
                moHost = Nothing
            End If
        End If
    End Sub

    Private Sub frmLogin_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If Control.IsKeyLocked(System.Windows.Forms.Keys.Capital) Then

            lblLocks.Text = ResourceManager.GetResourceString(Me.GetType, "CapsLock on")
        Else

            lblLocks.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Focus is set on the first paint rather than in InitDialog because Focus has no effect on a
    ''' control that is not yet visible. It goes to the first empty field in the order firm, then
    ''' username, else password.
    ''' </summary>
    Private Sub frmLogin_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        If mbFirstPaint Then
            mbFirstPaint = False

            If txtFirm.Text <> "" Then
                If txtUsername.Text <> "" Then
                    txtPassword.Focus()
                Else
                    txtUsername.Focus()
                End If
            Else
                txtFirm.Focus()
            End If
        End If
    End Sub

#Region "Events - Controls"

    ''' <summary>
    ''' In two-factor mode OK sends the authentication code. In login and change-password modes
    ''' Login validates the fields and connects.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        If (meLoginMode = LoginMode.TwoFactorAuthentication) Then
            SendTwoFactorAuthenticationToken()
        Else
            Login()
        End If
    End Sub

    ''' <summary>
    ''' Hiding the form ends the modal ShowDialog in Display.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Hide()
    End Sub

    ''' <summary>
    ''' Skip is made visible only by the early-expiry warning in LoginSuccess. It continues the
    ''' accepted login without changing the password.
    ''' </summary>
    Private Sub cmdSkip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSkip.Click
        ProcessLogin()
    End Sub

    ''' <summary>
    ''' Enter in any of the three password boxes submits through Login, the same path OK takes
    ''' outside two-factor mode.
    ''' </summary>
    Private Sub Password_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPassword.KeyPress, txtNewPass.KeyPress, txtNewPass2.KeyPress
        If e.KeyChar = ChrW(Keys.Enter) Then
            Login()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Shows only important notifications that name no exchange and no market. Once the window
    ''' handle exists, host events are queued onto the UI thread with BeginInvoke. Before that the
    ''' call runs directly, because BeginInvoke needs a handle.
    ''' </summary>
    Private Sub moHost_Notification(ByVal psText As String, ByVal pbImportant As Boolean, ByVal psExchangeID As String, ByVal psMarketID As String) Handles moHost.Notification
        If (pbImportant AndAlso String.IsNullOrEmpty(psExchangeID) AndAlso String.IsNullOrEmpty(psMarketID)) Then
            If (IsHandleCreated) Then
                BeginInvoke(New OnNotificationDelegate(AddressOf OnNotification), psText)
            Else
                OnNotification(psText)
            End If
        End If
    End Sub

    ''' <summary>
    ''' TopMost is dropped while the modal box is up, so the box is not hidden behind this form, and
    ''' set again afterwards.
    ''' </summary>
    Private Sub OnNotification(ByVal psText As String)
        TopMost = False
        MsgBox(psText, MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.SystemModal, ResourceManager.GetResourceString(Me.GetType, "Notification"))
        TopMost = True
    End Sub

    ''' <summary>
    ''' Marshals login failures to the UI thread in the same way as moHost_Notification.
    ''' </summary>
    Private Sub moHost_LoginFailure(ByVal penReason As LoginResult) Handles moHost.LoginFailure
        If Me.IsHandleCreated Then
            BeginInvoke(New LoginFailureDelegate(AddressOf LoginFailure), penReason)
        Else
            LoginFailure(penReason)
        End If
    End Sub

    ''' <summary>
    ''' An incorrect version ends the dialog after offering the download. The beta or release URL
    ''' from the host settings is opened through the shell, and a missing URL gets a plain message
    ''' instead. Every other reason goes to LoginFailed, which keeps the dialog open for another
    ''' try.
    ''' </summary>
    Private Sub LoginFailure(ByVal penReason As LoginResult)
        TopMost = False
        Select Case penReason
            Case LoginResult.IncorrectVersion
                tmrTimer.Stop()
                Cursor = Cursors.Default

                Dim lsAppVersion As String = Environment.CommandLine

                If Settings.IsBeta() Then
                    If Not (moHost.Settings.NewVersionBetaURL = "") Then
                        If MsgBox(ResourceManager.GetResourceString(Me.GetType, "Login failed due to an incorrect beta version of the software, would you like to install the latest version now") & "?", MsgBoxStyle.Question Or MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.YesNo, ResourceManager.GetResourceString(Me.GetType, "Incorrect Version")) = MsgBoxResult.Yes Then
                            Try
                                Dim newProcess As New Process()
                                newProcess.StartInfo.FileName = moHost.Settings.NewVersionBetaURL
                                ' UseShellExecute makes the shell open the URL with its default
                                ' handler instead of treating it as an executable path.
                                newProcess.StartInfo.UseShellExecute = True
                                newProcess.Start()
                            Catch
                                MsgBox(ResourceManager.GetResourceString(Me.GetType, "Unable to get the latest beta version of the software"), MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Question, ResourceManager.GetResourceString(Me.GetType, "Incorrect Version"))
                            End Try
                        End If
                    Else
                        MsgBox(ResourceManager.GetResourceString(Me.GetType, "Login failed due to an incorrect beta version of the software, please install the latest version"), MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Question, ResourceManager.GetResourceString(Me.GetType, "Incorrect Version"))
                    End If
                Else
                    If Not (moHost.Settings.NewVersionURL = "") Then
                        If MsgBox(ResourceManager.GetResourceString(Me.GetType, "Login failed due to an incorrect version of the software, would you like to install the latest version now") & "?", MsgBoxStyle.Question Or MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.YesNo, ResourceManager.GetResourceString(Me.GetType, "Incorrect Version")) = MsgBoxResult.Yes Then
                            Try
                                Dim newProcess As New Process()
                                newProcess.StartInfo.FileName = moHost.Settings.NewVersionURL
                                newProcess.StartInfo.UseShellExecute = True
                                newProcess.Start()
                            Catch
                                MsgBox(ResourceManager.GetResourceString(Me.GetType, "Unable to get the latest version of the software"), MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Question, ResourceManager.GetResourceString(Me.GetType, "Incorrect Version"))
                            End Try
                        End If
                    Else
                        MsgBox(ResourceManager.GetResourceString(Me.GetType, "Login failed due to an incorrect version of the software, please install the latest version"), MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Question, ResourceManager.GetResourceString(Me.GetType, "Incorrect Version"))
                    End If
                End If
                Hide()
            Case Else
                LoginFailed(penReason)
        End Select
    End Sub

    ''' <summary>
    ''' Marshals the success event to the UI thread, or runs it directly when no handle exists yet.
    ''' </summary>
    Private Sub moHost_LoginSuccess() Handles moHost.LoginSuccess
        If (IsHandleCreated) Then
            BeginInvoke(New System.Windows.Forms.MethodInvoker(AddressOf LoginSuccess))
        Else
            LoginSuccess()
        End If
    End Sub

    ''' <summary>
    ''' Runs after the host accepts the credentials. It remembers the inputs, then either asks for
    ''' an early password change or continues to ProcessLogin. Any error is traced and the dialog is
    ''' hidden.
    ''' </summary>
    Private Sub LoginSuccess()
        Try
            tmrTimer.Stop()

            Try
                ' Failures while saving are only traced so they cannot block the login. The server
                ' type is saved only when cboServer was filled, that is when the user chose the
                ' server rather than the caller.
                SaveUsername(moHost.UserData.Username)
                SaveFirm(moHost.UserData.Firm)
                If cboServer.Items.Count > 0 Then SaveLastServerType(menServer)
                If Not (cboCultureName.SelectedItem Is Nothing) Then
                    Dim loEvent As CultureItem = CType(Me.cboCultureName.SelectedItem, CultureItem)
                    SaveLastCultureName(loEvent.Name)
                End If
            Catch ex As Exception
                Trace.WriteLine("frmLogin::LoginSuccess Registry Error: " & ex.ToString, "Error")
            End Try

            Cursor = Cursors.Default

            Dim liDaysUntilPwdChangeRequired As Integer
            ' TimeSpan.Days drops the partial day, so one is added to count today. For example, an
            ' expiry 2 days and 5 hours away gives Days = 2 and is shown as 3 days.
            liDaysUntilPwdChangeRequired = (moHost.UserData.MasterUser.PwdExpiresAt - HighResolutionDateTime.Now).Days
            liDaysUntilPwdChangeRequired = liDaysUntilPwdChangeRequired + 1 'should include today

            ' Reaching this point in ChangePassword mode means the host accepted the new password.
            If meLoginMode = LoginMode.ChangePassword Then
                TopMost = False
                MsgBox(ResourceManager.GetResourceString(Me.GetType, "Your password has been changed") & ".", MsgBoxStyle.Information, ResourceManager.GetResourceString(Me.GetType, "Password Changed"))
                TopMost = True
            End If

            'check if password is about to expire
            If (moHost.UserData.MasterUser.PwdExpiresAt.Ticks > 0 AndAlso liDaysUntilPwdChangeRequired <= 7) Then

                ' A zero-tick expiry date counts as no expiry. Within seven days the form switches
                ' to the change-password panel with Skip visible and returns without calling
                ' ProcessLogin. Skip, or the LoginSuccess that follows a successful change,
                ' continues the login. After a change, this check runs again against the new
                ' expiry date.
                Dim lsPasswordChangeTitle As String = ResourceManager.GetResourceString(Me.GetType, "Change Password")
                Dim lsPasswordChangePrompt As String = ResourceManager.GetResourceString(Me.GetType, "Your current password will expire in") & String.Format(" {0} ", liDaysUntilPwdChangeRequired) & ResourceManager.GetResourceString(Me.GetType, "days") & "."
                'Prompt user to change password only if password is going to expire in next 7 days
                'Reset controls before change password 
                txtOldPass.Text = ""
                txtNewPass.Text = ""
                txtNewPass2.Text = ""
                fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter a new password")

                pnlLogin.Visible = False
                pnlChangePass.Visible = True
                meLoginMode = LoginMode.ChangePassword
                cmdSkip.Visible = True

                'Reset Login Controls

                Dim loControl As Control = Me.txtOldPass

                ' Panels go to the back and Skip to the front, so Skip is drawn above them.
                pnlLogin.SendToBack()
                pnlChangePass.SendToBack()
                pnlServer.SendToBack()
                cmdSkip.BringToFront()

                fraProgress.Visible = False
                fraPrompt.Visible = True

                cmdOK.Enabled = True

                pnlPrompt.ResumeLayout()
                ResumeLayout()

                If lsPasswordChangePrompt <> "" Then
                    TopMost = False
                    MsgBox(lsPasswordChangePrompt, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Question, lsPasswordChangeTitle)
                    TopMost = True
                End If

                ' Focus moves to the current-password box only after the warning box closes.
                If Not (loControl Is Nothing) Then
                    loControl.Select()
                End If

                Exit Sub
            End If

            ProcessLogin()
        Catch ex As Exception
            Trace.WriteLine("frmLogin::LoginSuccess Error: " & ex.ToString, "Error")
            Hide()
        End Try
    End Sub

    ''' <summary>
    ''' SetUp requests are ignored. Any other two-factor request switches the dialog to code entry
    ''' on the UI thread, or directly when no handle exists.
    ''' </summary>
    Private Sub moHost_TwoFactorAuthentication(ByVal poMsg As Msg2FactorAuthentication) Handles moHost.TwoFactorAuthentication
        If Me.IsHandleCreated Then
            If (poMsg.RequestType = TwoFactorTokenRequestType.SetUp) Then
                ' Ignore. The software vendor is responsible for warning the user that he/she is still 
                '  using an old username and password to login and needs to upgrade to a two-factor
                '  authentication login.
            ElseIf poMsg.RequestType <> TwoFactorTokenRequestType.SetUp Then
                BeginInvoke(Sub() TwoFactorAuthenticate(poMsg))
            End If
        Else
            If (poMsg.RequestType = TwoFactorTokenRequestType.SetUp) Then
                ' Ignore. The software vendor is responsible for warning the user that he/she is still 
                '  using an old username and password to login and needs to upgrade to a two-factor
                '  authentication login.
            ElseIf poMsg.RequestType <> TwoFactorTokenRequestType.SetUp Then
                TwoFactorAuthenticate(poMsg)
            End If
        End If
    End Sub

    Private Sub WarnTwoFactorNotConfigured()
        Dim lsTitle As String = ResourceManager.GetResourceString(Me.GetType, "Two-Factor Authentication Not Set Up")
        Dim lsText As String = ResourceManager.GetResourceString(Me.GetType, "DALLEDEX now supports two-factor authentication.")
        Dim lsPleaseLogin As String = ResourceManager.GetResourceString(Me.GetType, "Please login to")
        Dim lsFirmUrl As String = Replace(moHost.Settings.FirmURL, "https://", "")
        Dim lsCompleteUserSecuritySetup As String = ResourceManager.GetResourceString(Me.GetType, "and complete the user security setup.")

        Dim lsFirmNotSetupMessage As String = String.Format("<p>{0}</p><p>{1} <a href=""{2}"">{3}</a> {4}</p>", lsText, lsPleaseLogin, moHost.UserData.FirmAdminURL, lsFirmUrl, lsCompleteUserSecuritySetup)

        TopMost = False
        Try
            Dim loDetailsForm As Windows.Forms.Form
            loDetailsForm = New frmSupportDetail()
            CType(loDetailsForm, frmSupportDetail).Display(lsTitle, lsFirmNotSetupMessage, moHost, Me)
        Catch ex As Exception
            Dim lsDetails As String
            lsDetails = ResourceManager.GetResourceString(Me.GetType, "DALLEDEX now supports two-factor authentication.")
            lsDetails &= " " & ResourceManager.GetResourceString(Me.GetType, "Please login to")
            lsDetails &= " " & Replace(moHost.Settings.FirmURL, "https://", "")
            lsDetails &= " " & ResourceManager.GetResourceString(Me.GetType, "and complete the user security setup.")
            MsgBox(lsDetails, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Question, lsTitle)
            Trace.WriteLine("frmLogin::WarnTwoFactorNotConfigured Error: " & ex.ToString, "Error")
        End Try
        TopMost = True
    End Sub

    ''' <summary>
    ''' Switches the dialog to code entry for a host two-factor request. The connection timer stops
    ''' because the host has answered. In ChangePassword mode a confirmation appears first, since
    ''' reaching here means the new password was accepted. The label explains the request type, and
    ''' only an expired token shows the resend link.
    ''' </summary>
    Private Sub TwoFactorAuthenticate(ByVal poMsg As Msg2FactorAuthentication)
        tmrTimer.Stop()
        Cursor = Cursors.Default

        If meLoginMode = LoginMode.ChangePassword Then
            TopMost = False
            MsgBox(ResourceManager.GetResourceString(Me.GetType, "Your password has been changed") & ".", MsgBoxStyle.Information, ResourceManager.GetResourceString(Me.GetType, "Password Changed"))
            TopMost = True
        End If

        fraProgress.Visible = False
        fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Authentication Code")
        llSend2FAViaEmail.Visible = False
        lbl2FANotReceived.Visible = False
        If poMsg.RequestType = TwoFactorTokenRequestType.UserProvidedATokenAndAuthorizationType Then
            lblDelivery.ForeColor = Drawing.Color.Black
            lblDelivery.TextAlign = ContentAlignment.MiddleLeft
            If poMsg.DeliveryMethod = TwoFactorAuthTokenDeliveryMethod.SMS Then
                lblDelivery.Text = ResourceManager.GetResourceString(Me.GetType, "Enter the 6-digit authorization code sent to your mobile phone.")
            ElseIf poMsg.DeliveryMethod = TwoFactorAuthTokenDeliveryMethod.Email Then
                lblDelivery.Text = ResourceManager.GetResourceString(Me.GetType, "Enter the 6-digit authorization code sent to your email.")
            Else
                lblDelivery.Text = ResourceManager.GetResourceString(Me.GetType, "Enter the 6-digit authorization code sent to you.")
            End If
        ElseIf poMsg.RequestType = TwoFactorTokenRequestType.TokenIsInvalid Then
            lblDelivery.ForeColor = Drawing.Color.Red
            lblDelivery.TextAlign = ContentAlignment.MiddleCenter
            lblDelivery.Text = ResourceManager.GetResourceString(Me.GetType, "Token was invalid. Please try again.")
        ElseIf poMsg.RequestType = TwoFactorTokenRequestType.TokenIsExpired Then
            lblDelivery.ForeColor = Drawing.Color.Red
            lblDelivery.TextAlign = ContentAlignment.MiddleCenter
            lblDelivery.Text = ResourceManager.GetResourceString(Me.GetType, "Token was expired. Click below to send a new token.")
            llSend2FAViaEmail.Visible = True
        End If

        pnlLogin.Visible = False
        pnlChangePass.Visible = False
        fraProgress.Visible = False
        fraPrompt.Visible = True
        pnl2FactorAuthentication.Visible = True

        pnlPrompt.ResumeLayout()
        ResumeLayout()

        ' The request is kept so that SendTwoFactorAuthenticationToken and the resend link reply
        ' on the same message.
        meLoginMode = LoginMode.TwoFactorAuthentication
        moMsg2FA = poMsg

        txtAuthCode.Text = ""
        txtAuthCode.Focus()
        ' For SMS delivery, tmr2FA fires once after 25 seconds and offers to send the code by
        ' email instead.
        If poMsg.DeliveryMethod = TwoFactorAuthTokenDeliveryMethod.SMS Then
            tmr2FA.Interval = 25000
            tmr2FA.Start()
        End If
        cmdOK.Enabled = True
    End Sub

    ''' <summary>
    ''' Finishes an accepted login: it marks the host as the caller's, shows release notes, checks
    ''' for a newer version, then starts waiting for accounts. mblnProcessLogin is set first so that
    ''' frmLogin_FormClosing no longer disposes the host.
    ''' </summary>
    Private Sub ProcessLogin()
        mblnProcessLogin = True
        ShowReleaseNotes(moHost, True)

        ' For beta builds with a newer beta available, the user is asked to install it, and the
        ' host is disposed and the dialog hidden whatever the answer. For release builds only a
        ' Yes ends the login; No continues with the current version. Neither prompt appears while
        ' a debugger is attached.
        If Settings.IsBeta() Then
            If moHost.Settings.NewVersionBetaLatestAvailable Then
                If Not (moHost.Settings.NewVersionBetaURL = "") Then
                    If Not (Debugger.IsAttached) Then
                        TopMost = False
                        Dim liResult As MsgBoxResult
                        liResult = MsgBox(ResourceManager.GetResourceString(Me.GetType, "Login failed due to an incorrect beta version of the software, would you like to install the latest version now") & "?", MsgBoxStyle.Question Or MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.YesNo, ResourceManager.GetResourceString(Me.GetType, "Incorrect Version"))
                        TopMost = True
                        If liResult = MsgBoxResult.Yes Then
                            TopMost = False
                            Try
                                Dim newProcess As New Process()
                                newProcess.StartInfo.FileName = moHost.Settings.NewVersionBetaURL
                                newProcess.StartInfo.UseShellExecute = True
                                newProcess.Start()
                            Catch
                                MsgBox(ResourceManager.GetResourceString(Me.GetType, "Unable to get the latest beta version of the software"), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType, "New Version"))
                            End Try
                        End If
                        If Not (moHost Is Nothing) Then
                            moHost.Dispose()
                            moHost = Nothing
                        End If
                        Hide()
                    End If
                End If
            End If
        Else
            If moHost.Settings.NewVersionAvailable Then
                If Not (moHost.Settings.NewVersionURL = "") Then
                    If Not (Debugger.IsAttached) Then
                        TopMost = False
                        Dim liResult As MsgBoxResult
                        liResult = MsgBox(ResourceManager.GetResourceString(Me.GetType, "There is a new version of the software available, you do not have to install it now but it is recommended that you do so soon") & ". " & ResourceManager.GetResourceString(Me.GetType, "Would you like to install the latest version now?"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, ResourceManager.GetResourceString(Me.GetType, "New Version"))
                        TopMost = True
                        If liResult = MsgBoxResult.Yes Then
                            TopMost = False
                            Try
                                Dim newProcess As New Process()
                                newProcess.StartInfo.FileName = moHost.Settings.NewVersionURL
                                newProcess.StartInfo.UseShellExecute = True
                                newProcess.Start()
                            Catch
                                MsgBox(ResourceManager.GetResourceString(Me.GetType, "Unable to get the latest version of the software"), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType, "New Version"))
                            End Try
                            If Not (moHost Is Nothing) Then
                                moHost.Dispose()
                                moHost = Nothing
                            End If
                            Hide()
                        End If
                    End If
                End If
            End If
        End If

        ' A host disposed above is Nothing here, so account loading is skipped and Display returns
        ' Nothing.
        If Not (moHost Is Nothing) Then
            moAccounts = moHost.AccountData.Accounts

            SubscribeAccounts()
        End If
    End Sub

    ''' <summary>
    ''' Reports a connection failure once per attempt. It puts the prompt frame back in place of the
    ''' progress frame and enables OK again so the user can retry.
    ''' </summary>
    Private Sub ConnectFailed(ByVal psPrompt As String)
        tmrTimer.Stop()
        Cursor = Cursors.Default

        If Not (mbFailed) Then
            mbFailed = True

            SuspendLayout()
            pnlPrompt.SuspendLayout()

            pnlLogin.SendToBack()
            pnlChangePass.SendToBack()
            pnlServer.SendToBack()
            fraProgress.Visible = False
            fraPrompt.Visible = True
            cmdOK.Enabled = True

            pnlPrompt.ResumeLayout()
            ResumeLayout()

            TopMost = False
            MsgBox(psPrompt, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Question, ResourceManager.GetResourceString(Me.GetType, "Login Failed"))
            TopMost = True

            txtUsername.Select()
        End If
    End Sub

    ''' <summary>
    ''' Maps a failure reason to a title, message, mode and focus target. The three password-change
    ''' reasons keep the change-password panel with Skip hidden. All other reasons return to the
    ''' login panel with the password cleared.
    ''' </summary>
    Private Sub LoginFailed(ByVal penReason As LoginResult)
        Dim lsPrompt As String
        Dim lsTitle As String
        Dim loCtl As Control
        Dim lbExcludeFirmUrl As Boolean = False

        tmrTimer.Stop()
        Cursor = Cursors.Default

        If Not (mbFailed) Then
            mbFailed = True

            SuspendLayout()
            pnlPrompt.SuspendLayout()

            Select Case penReason
                Case LoginResult.PasswordExpired
                    lsTitle = ResourceManager.GetResourceString(Me.GetType, "Password Expired")
                    lsPrompt = ResourceManager.GetResourceString(Me.GetType, "Your current password has expired") & "."
                    'Reset controls before change password 
                    txtOldPass.Text = ""
                    txtNewPass.Text = ""
                    txtNewPass2.Text = ""
                    fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter a new password")

                    pnlLogin.Visible = False
                    pnlChangePass.Visible = True
                    meLoginMode = LoginMode.ChangePassword
                    cmdSkip.Visible = False

                    'Reset Login Controls
                    loCtl = Me.txtOldPass

                Case LoginResult.UnacceptablePwdMatchOldPwd
                    lsTitle = ResourceManager.GetResourceString(Me.GetType, "Password Change Failed")
                    lsPrompt = ResourceManager.GetResourceString(Me.GetType, "The new password you have entered has already been used") & "."
                    txtNewPass.Text = ""
                    txtNewPass2.Text = ""
                    fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter a new password")

                    pnlLogin.Visible = False
                    pnlChangePass.Visible = True
                    meLoginMode = LoginMode.ChangePassword
                    cmdSkip.Visible = False

                    'Reset Login Controls
                    loCtl = Me.txtNewPass

                ' The complexity check reads txtNewPass before it is cleared below. When the new
                ' password passes that check, the message points the user at the current password
                ' instead.
                Case LoginResult.UnacceptablePwdFormat
                    lsTitle = ResourceManager.GetResourceString(Me.GetType, "Password Change Failed")

                    lsPrompt = moHost.Settings.CheckPasswordComplexity(Trim(txtUsername.Text), Trim(txtNewPass.Text))

                    If lsPrompt = "" Then
                        lsPrompt = ResourceManager.GetResourceString(Me.GetType, "Be sure you have specified the correct current password") & "."
                    End If

                    txtOldPass.Text = ""
                    txtNewPass.Text = ""
                    txtNewPass2.Text = ""
                    fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter a new password")

                    pnlLogin.Visible = False
                    pnlChangePass.Visible = True
                    meLoginMode = LoginMode.ChangePassword
                    cmdSkip.Visible = False

                    'Reset Login Controls
                    loCtl = Me.txtOldPass

                Case LoginResult.UserLockedOut
                    lbExcludeFirmUrl = True
                    lsPrompt = ResourceManager.GetResourceString(Me.GetType, "You have been locked out because of too many failed login attempts. Please contact your administrator to have them reset your user.")
                    lsTitle = ResourceManager.GetResourceString(Me.GetType, "Login Failed")
                    fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter your username and password")
                    pnlChangePass.Visible = False
                    pnlLogin.Visible = True
                    meLoginMode = LoginMode.Login
                    cmdSkip.Visible = False
                    'Reset Login Controlls
                    txtPassword.Text = ""
                    loCtl = Me.txtPassword

                Case LoginResult.FirmNotConfigured
                    lbExcludeFirmUrl = True
                    Dim lsTitle1 As String = ResourceManager.GetResourceString(Me.GetType, "Login Failed")
                    Dim lsPleaseLogin As String = ResourceManager.GetResourceString(Me.GetType, "Please login to the CTS")
                    Dim lsFirmUrl As String = Replace(moHost.Settings.FirmURL, "https://", "")
                    Dim lsCompleteUserSecuritySetup As String = ResourceManager.GetResourceString(Me.GetType, "and complete the market data setup page.")
                    lsPrompt = $"<p>{lsTitle1} ({penReason.ToString}).</p><p>{lsPleaseLogin} <a href=""{moHost.UserData.FirmAdminURL}"">{lsFirmUrl}</a> {lsCompleteUserSecuritySetup}</p>"
                    lsTitle = ResourceManager.GetResourceString(Me.GetType, "Login Failed")
                    fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter your username and password")
                    pnlChangePass.Visible = False
                    pnlLogin.Visible = True
                    meLoginMode = LoginMode.Login
                    cmdSkip.Visible = False
                    'Reset Login Controlls
                    txtPassword.Text = ""
                    loCtl = Me.txtPassword

                Case LoginResult.TwoFactorAuthCodeNotEntered
                    lbExcludeFirmUrl = True
                    Dim lsTitle1 As String = ResourceManager.GetResourceString(Me.GetType, "Login Failed")
                    Dim lsPleaseLogin As String = ResourceManager.GetResourceString(Me.GetType, "Please login to the CTS")
                    Dim lsFirmUrl As String = Replace(moHost.Settings.FirmURL, "https://", "")
                    Dim lsCompleteUserSecuritySetup As String = ResourceManager.GetResourceString(Me.GetType, "and complete the security setup to configure your two-factor authentication.")
                    lsPrompt = $"<p>{lsTitle1} ({penReason.ToString}).</p><p>{lsPleaseLogin} <a href=""{moHost.UserData.FirmAdminURL}"">{lsFirmUrl}</a> {lsCompleteUserSecuritySetup}</p>"
                    lsTitle = ResourceManager.GetResourceString(Me.GetType, "Login Failed")
                    fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter your username and password")
                    pnlChangePass.Visible = False
                    pnlLogin.Visible = True
                    meLoginMode = LoginMode.Login
                    cmdSkip.Visible = False
                    'Reset Login Controlls
                    txtPassword.Text = ""
                    loCtl = Me.txtPassword

                Case Else
                    lbExcludeFirmUrl = True
                    ' Every remaining reason names its enum value in the message. Only an invalid
                    ' two-factor code gets its own wording.
                    If penReason = LoginResult.TwoFactorAuthCodeInvalid Then
                        lsPrompt = ResourceManager.GetResourceString(Me.GetType, "Login Failed") & " (" & penReason.ToString & "). " & ResourceManager.GetResourceString(Me.GetType, "Two-factor authentication failed.")
                    Else
                        lsPrompt = ResourceManager.GetResourceString(Me.GetType, "Login Failed") & " (" & penReason.ToString & "). " & ResourceManager.GetResourceString(Me.GetType, "Please check that you have entered the correct username and password.")
                    End If
                    lsTitle = ResourceManager.GetResourceString(Me.GetType, "Login Failed")
                    fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter your username and password")
                    pnlChangePass.Visible = False
                    pnlLogin.Visible = True
                    meLoginMode = LoginMode.Login
                    cmdSkip.Visible = False

                    'Reset Login Controlls
                    txtPassword.Text = ""
                    loCtl = Me.txtPassword
            End Select

            pnlLogin.SendToBack()
            pnlChangePass.SendToBack()
            pnlServer.SendToBack()
            fraProgress.Visible = False
            fraPrompt.Visible = True
            cmdOK.Enabled = True

            pnlPrompt.ResumeLayout()
            ResumeLayout()

            ' Reasons that set lbExcludeFirmUrl are shown in frmSupportDetail, which receives the
            ' two HTML setup messages. The password-change reasons use a plain message box. If
            ' frmSupportDetail throws, the same text falls back to a message box and the error is
            ' traced.
            If lsPrompt <> "" Then
                TopMost = False
                Try
                    If lbExcludeFirmUrl Then
                        Dim loDetailsForm As Windows.Forms.Form
                        loDetailsForm = New frmSupportDetail()
                        CType(loDetailsForm, frmSupportDetail).Display(lsTitle, lsPrompt, moHost, Me)
                    Else
                        MsgBox(lsPrompt, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Question, lsTitle)
                    End If
                Catch ex As Exception
                    MsgBox(lsPrompt, MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Question, lsTitle)
                    Trace.WriteLine("frmLogin::LoginFailed Error: " & ex.ToString, "Error")
                End Try
                TopMost = True
            End If

            ' Focus moves only after the message closes, to the field the chosen case picked.
            If Not (loCtl Is Nothing) Then
                loCtl.Select()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts completed accounts; tmrAccountLoad_Tick compares this count with the list size.
    ''' </summary>
    Private Sub moAccounts_AccountComplete(ByVal poAccount As Account) Handles moAccounts.AccountComplete
        miAccountsLoadedCount += 1
    End Sub

    ''' <summary>
    ''' The remembered-value helpers return an empty string or Unknown on any error, and the savers
    ''' swallow errors, so remembered values never stop the dialog. The user, firm and culture
    ''' helpers pass menServer to GetRegString and SetRegString.
    ''' </summary>
    Private Function GetLastUsername() As String
        Try
            Return GetRegString("LastUser", menServer)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Sub SaveUsername(ByVal psUsername As String)
        Try
            SetRegString("LastUser", psUsername, menServer)
        Catch ex As Exception
        End Try
    End Sub

    Private Function GetLastCultureName() As String
        Try
            Return GetRegString("LastCultureName", menServer)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Sub SaveLastCultureName(ByVal psLanguage As String)
        Try
            SetRegString("LastCultureName", psLanguage, menServer)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads LastServerType from the current user's common key. A missing key makes OpenSubKey
    ''' return Nothing and GetValue throw, which lands in the catch. An empty or unknown name fails
    ''' TryParse. Both cases give Unknown. Enum.TryParse also accepts numeric strings.
    ''' </summary>
    Private Function GetLastServerType() As APIServerType
        Dim lePrevServer As APIServerType = APIServerType.Unknown
        Try 'to get from registry
            Dim loReg As RegistryKey = Registry.CurrentUser
            Dim loRegKey As RegistryKey = Nothing
            Dim lsLastServerType As String

            loRegKey = loReg.OpenSubKey(gcsRegCommonKeyPath)
            Using loRegKey
                lsLastServerType = CStr(loRegKey.GetValue("LastServerType", ""))
            End Using
            If Not System.Enum.TryParse(Of APIServerType)(lsLastServerType, lePrevServer) Then
                lePrevServer = APIServerType.Unknown
            End If

        Catch ex As Exception
            lePrevServer = APIServerType.Unknown
        End Try

        Return lePrevServer
    End Function

    ''' <summary>
    ''' Opens the key for writing, creates it when absent, and stores the enum name so that
    ''' GetLastServerType can parse it back.
    ''' </summary>
    Private Sub SaveLastServerType(ByVal peServerType As APIServerType)
        Try
            Dim loReg As RegistryKey = Registry.CurrentUser
            Dim loRegKey As RegistryKey = Nothing

            loRegKey = loReg.OpenSubKey(gcsRegCommonKeyPath, True)
            If (loRegKey Is Nothing) Then
                loRegKey = loReg.CreateSubKey(gcsRegCommonKeyPath)
            End If
            Using loRegKey
                loRegKey.SetValue("LastServerType", peServerType.ToString)
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Private Function GetLastFirm() As String
        Try
            Return GetRegString("LastFirm", menServer)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Sub SaveFirm(ByVal psFirm As String)
        Try
            SetRegString("LastFirm", psFirm, menServer)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The progress bar doubles as the connection timeout: each tick adds one, and at Maximum the
    ''' attempt is abandoned. The host is disposed, two-factor mode goes back to the login panel,
    ''' and ConnectFailed reports the failure.
    ''' </summary>
    Private Sub tmrTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrTimer.Tick
        If prgProgress.Value = prgProgress.Maximum Then
            tmrTimer.Stop()
            tmrTimer.Enabled = False

            If Not (moHost Is Nothing) Then
                moHost.Dispose()
                moHost = Nothing
            End If

            If meLoginMode = LoginMode.TwoFactorAuthentication Then
                meLoginMode = LoginMode.Login
                pnl2FactorAuthentication.Visible = False
                pnlLogin.Visible = True
                fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter your username and password")
            End If

            ConnectFailed("Connection Failed")
        Else
            prgProgress.Value += 1
        End If
    End Sub

    ''' <summary>
    ''' Polls account loading. The timer is stopped while a tick runs and restarted only when more
    ''' waiting is needed, so ticks never overlap. The dialog hides when all accounts are in, or
    ''' when none has arrived for 15 seconds, and in addition the user settings have arrived or the
    ''' settings deadline has passed.
    ''' </summary>
    Private Sub tmrAccountLoad_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrAccountLoad.Tick
        Dim llAllAccountsLoaded As Boolean
        Try
            tmrAccountLoad.Stop()

            ' The settings deadline is fixed on the first tick, 15 seconds after polling starts.
            If mdWaitForSettingsUntil.Ticks = 0 Then
                mdWaitForSettingsUntil = HighResolutionDateTime.Now.AddSeconds(15)
            End If

            ' Clamped so a count above Maximum never reaches the Value setter, which rejects
            ' out-of-range values.
            prgProgress.Value = Math.Min(miAccountsLoadedCount, prgProgress.Maximum)

            ' The label is updated only while it still shows the loading text, so the settings
            ' countdown written below is not overwritten.
            If lblProgress.Text.StartsWith(ResourceManager.GetResourceString(Me.GetType, "Loading Account Data")) Then

                lblProgress.Text = String.Format(ResourceManager.GetResourceString(Me.GetType, "Loading Account Data") & "... {0} of {1}", miAccountsLoadedCount, moAccounts.Count)
                lblProgress.Refresh()
            End If

            If Not (moAccounts Is Nothing) Then
                ' miAccountLoadPass counts consecutive ticks without progress. With the 250 ms
                ' interval, 15000 / 250 = 60 unchanged ticks mean 15 seconds without a new
                ' account, and loading is then treated as done.
                If miLastAccountsLoadedCount = miAccountsLoadedCount Then
                    miAccountLoadPass += 1
                Else
                    miAccountLoadPass = 0
                    miLastAccountsLoadedCount = miAccountsLoadedCount
                End If

                'check 15 sec timeout
                If miAccountLoadPass >= (15000 / tmrAccountLoad.Interval) Then
                    llAllAccountsLoaded = True
                ElseIf miAccountsLoadedCount >= moAccounts.Count Then
                    llAllAccountsLoaded = True
                End If

                If llAllAccountsLoaded Then
                    'End login process if all accts loaded and received initial settings OR we've exceeded 15 seconds.
                    'always wait to receive setting or until timeout is exceeded
                    If (moHost.UserData.MasterUser.InitialSettingsReceived = True) OrElse
                       (Date.Compare(mdWaitForSettingsUntil, HighResolutionDateTime.Now)) < 0 Then

                        tmrAccountLoad.Enabled = False
                        Me.Cursor = Cursors.Default

                        Me.Hide()
                        Exit Sub

                    Else
                        ' Shows whole seconds left; for example, 7.6 seconds formats with {0:0} as
                        ' 8.
                        Dim loRemainingWaitTime As TimeSpan
                        loRemainingWaitTime = mdWaitForSettingsUntil.Subtract(HighResolutionDateTime.Now)

                        lblProgress.Text =
                            String.Format(ResourceManager.GetResourceString(Me.GetType, "Waiting for user settings") & "... {0:0}",
                                          loRemainingWaitTime.TotalSeconds)
                        lblProgress.Refresh()
                        tmrAccountLoad.Start()
                    End If
                Else
                    tmrAccountLoad.Start()
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine("tmrAccountLoad_Tick Error: " & ex.ToString, "Error")
        End Try
    End Sub

#End Region

#Region "Events - Other"

    ''' <summary>
    ''' Validates the fields for the current mode and starts a connection attempt with a new Host.
    ''' In change-password mode the old password goes as the password argument and the new one as
    ''' the last argument. In login mode that last argument is empty.
    ''' </summary>
    Private Sub Login()
        Dim llOK As Boolean = False
        Dim lsPassword As String = ""
        Dim lsNewPassword As String = ""

        'determine which system we are using
        If pnlServer.Visible Then
            Dim lsValue As String
            Dim llResponse As Boolean

            ' Maps the combo text back to the enum. Unmatched text leaves menServer as it was.
            lsValue = CType(cboServer.SelectedItem, String)

            llResponse = lsValue = APIServerType.Live.ToString
            If (llResponse) Then
                menServer = APIServerType.Live
            Else
                llResponse = lsValue = APIServerType.Simulation.ToString
                If (llResponse) Then
                    menServer = APIServerType.Simulation
                Else
                    llResponse = lsValue = APIServerType.ApiTest.ToString
                    If (llResponse) Then
                        menServer = APIServerType.ApiTest
                    Else
                        llResponse = lsValue = APIServerType.ApiSimulation.ToString
                        If (llResponse) Then
                            menServer = APIServerType.ApiSimulation
                        End If
                    End If
                End If
            End If
        End If

        'see if we have everything
        If Trim(txtFirm.Text) <> "" Then
            If Trim(txtUsername.Text) <> "" Then
                If meLoginMode = LoginMode.Login Then
                    ' Passwords are trimmed before they are checked and sent, so surrounding
                    ' spaces never become part of them.
                    lsPassword = Trim(txtPassword.Text)

                    If lsPassword <> "" Then
                        llOK = True
                    Else
                        TopMost = False
                        MsgBox(ResourceManager.GetResourceString(Me.GetType, "Please enter your password"), MsgBoxStyle.Exclamation, Text)
                        TopMost = True
                        txtPassword.Select()
                    End If
                ElseIf meLoginMode = LoginMode.ChangePassword Then
                    'check if user entered current password
                    lsPassword = Trim(txtOldPass.Text)

                    ' Change-password checks run in order: a current password is given, both new
                    ' entries match, the new one differs from the current one, and it passes the
                    ' host's complexity rules. Any failed check clears both new boxes and selects
                    ' the first.
                    If lsPassword <> "" Then
                        'check if user entered two match  new passwords
                        If Trim(txtNewPass.Text) <> Trim(txtNewPass2.Text) Then
                            TopMost = False
                            MsgBox(ResourceManager.GetResourceString(Me.GetType, "Your new passwords don't match") & ".  " & ResourceManager.GetResourceString(Me.GetType, "Try again."), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType, "Password Change Failed"))
                            TopMost = True
                            txtNewPass.Text = ""
                            txtNewPass2.Text = ""
                            txtNewPass.Select()
                        Else
                            'check if new pass same as current
                            If Trim(txtNewPass.Text) = Trim(txtOldPass.Text) Then
                                TopMost = False
                                MsgBox(ResourceManager.GetResourceString(Me.GetType, "Your new password can not be the same as your current password") & ".  " & ResourceManager.GetResourceString(Me.GetType, "Try again."), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType, "Password Change Failed"))
                                TopMost = True
                                txtNewPass.Text = ""
                                txtNewPass2.Text = ""
                                txtNewPass.Select()
                            Else

                                'check if new password meets complexity requirements
                                Dim lsPrompt As String = ""
                                Dim lsNewPass As String = Trim(txtNewPass.Text)

                                ' Complexity is checked only when a host exists from an earlier
                                ' attempt. Without one, this local check is skipped.
                                If Not moHost Is Nothing Then
                                    lsPrompt = moHost.Settings.CheckPasswordComplexity(Trim(txtUsername.Text), lsNewPass)
                                End If

                                If lsPrompt = "" Then
                                    lsNewPassword = lsNewPass
                                    llOK = True
                                Else
                                    Dim lsComplexityDesc As String = moHost.Settings.GetPasswordComplexityDescriptionDisplay()

                                    If lsComplexityDesc <> "" Then
                                        TopMost = False
                                        MsgBox(lsComplexityDesc, MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType, "Password Complexity Requirements"))
                                        TopMost = True
                                    End If

                                    txtNewPass.Text = ""
                                    txtNewPass2.Text = ""
                                    txtNewPass.Select()
                                End If
                            End If
                        End If
                    Else
                        TopMost = False
                        MsgBox(ResourceManager.GetResourceString(Me.GetType, "Please enter your password"), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType, "Password Change Failed"))
                        txtOldPass.Select()
                    End If
                End If

                If llOK Then
                    Try
                        ' The progress frame replaces the prompt while connecting. mbFailed is
                        ' cleared so that this attempt's failure can be reported.
                        Cursor = Cursors.AppStarting
                        lblProgress.Text = ResourceManager.GetResourceString(Me.GetType, "Connecting") & "..."
                        prgProgress.Value = 0
                        cmdOK.Enabled = False
                        fraPrompt.Visible = False
                        fraProgress.Visible = True
                        Me.Refresh()
                        mbFailed = False

                        'try to connect
                        tmrTimer.Start()
                        ' The timeout starts before the Host is built. Any previous Host is
                        ' disposed, so the form holds at most one.
                        If Not (moHost Is Nothing) Then
                            moHost.Dispose()
                            moHost = Nothing
                        End If

                        If meLoginMode = LoginMode.Login Then
                            moHost = New Host(menServer, msAppName, msAppLicense, Trim(txtFirm.Text), Trim(txtUsername.Text), lsPassword, "")
                        Else
                            moHost = New Host(menServer, msAppName, msAppLicense, Trim(txtFirm.Text), Trim(txtUsername.Text), lsPassword, lsNewPassword)
                        End If
                    Catch oException As Exception
                        ' An exception from the constructor undoes the attempt: the timer stops,
                        ' the host is disposed, and the form returns to the prompt state with OK
                        ' enabled. The exception message is used as a resource key for the text
                        ' shown.
                        tmrTimer.Stop()
                        tmrTimer.Enabled = False
                        If Not (moHost Is Nothing) Then
                            moHost.Dispose()
                            moHost = Nothing
                        End If
                        TopMost = False
                        MsgBox(ResourceManager.GetResourceString(Me.GetType, oException.Message), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType, "Connection Failed"))
                        Me.Cursor = Cursors.Default
                        mbFailed = True
                        txtFirm.Focus()
                        txtFirm.SelectAll()
                        cmdOK.Enabled = True
                        fraPrompt.Visible = True
                        fraProgress.Visible = False
                        Me.Refresh()
                    End Try
                End If
            Else
                TopMost = False
                MsgBox(ResourceManager.GetResourceString(Me.GetType, "Please enter a username"), MsgBoxStyle.Exclamation, Text)
                txtUsername.Select()
            End If
        Else
            TopMost = False
            MsgBox(ResourceManager.GetResourceString(Me.GetType, "Please enter a firm"), MsgBoxStyle.Exclamation, Text)
            txtFirm.Select()
        End If
    End Sub

    ''' <summary>
    ''' The code must be exactly six characters, each a decimal digit as Char.IsDigit defines it.
    ''' For example, 12a456 fails at index 2 and 12345 fails on length. A valid code is put on the
    ''' stored request and sent back through the host. The connection timer restarts, so a host that
    ''' does not answer still times out.
    ''' </summary>
    Private Sub SendTwoFactorAuthenticationToken()
        Dim lsToken As String = txtAuthCode.Text
        Dim lbOK As Boolean = True

        If lsToken.Length <> 6 Then
            lbOK = False
        Else
            For liCtr As Integer = 0 To lsToken.Length - 1
                If Not Char.IsDigit(lsToken, liCtr) Then
                    lbOK = False
                    Exit For
                End If
            Next
        End If

        If lbOK Then
            moMsg2FA.AuthorizationToken = lsToken
            moMsg2FA.AuthorizationType = TwoFactorAuthorizationType.Email
            Cursor = Cursors.AppStarting
            lblProgress.Text = ResourceManager.GetResourceString(Me.GetType, "Authenticating") & "..."
            prgProgress.Value = 0
            cmdOK.Enabled = False
            fraPrompt.Visible = False
            fraProgress.Visible = True
            Me.Refresh()
            mbFailed = False
            tmrTimer.Start()
            moMsg2FA.Unprepared()
            moHost.SendMessage(moMsg2FA, False)
        Else
            MsgBox(ResourceManager.GetResourceString(Me.GetType, "Invalid Authorization Token"), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType, "Please enter the 6-digit authorization token."))
            txtAuthCode.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Starts polling every 250 ms; tmrAccountLoad_Tick divides its stall limit by this interval.
    ''' The progress Maximum is the account count, so with no accounts the first tick already sees
    ''' everything loaded.
    ''' </summary>
    Private Sub SubscribeAccounts()
        With tmrAccountLoad
            .Interval = 250
            .Enabled = True
        End With

        With prgProgress
            .Minimum = 0
            .Maximum = moAccounts.Count
            .Value = 0
        End With

        lblProgress.Text = ResourceManager.GetResourceString(Me.GetType, "Loading Account Data") & "..."
        lblProgress.Refresh()
        tmrAccountLoad.Start()
    End Sub

    'InitializeScreenText 
    Protected Sub InitializeScreenText()
        ' Reloads every fixed caption from the current resource culture. It runs on each culture
        ' change and resets the form caption and prompt to their default texts.
        Try
            cmdOK.Text = ResourceManager.GetResourceString(Me.GetType, "OK")

            cmdCancel.Text = ResourceManager.GetResourceString(Me.GetType, "Cancel")

            'change password
            lblNewPassword.Text = ResourceManager.GetResourceString(Me.GetType, "New Password", ResourceStringFormatType.Colon)
            lblConfirmPassword.Text = ResourceManager.GetResourceString(Me.GetType, "Confirm Password", ResourceStringFormatType.Colon)
            lblCurrentPassword.Text = ResourceManager.GetResourceString(Me.GetType, "Current Password", ResourceStringFormatType.Colon)

            lblUserName.Text = ResourceManager.GetResourceString(Me.GetType, "User Name", ResourceStringFormatType.Colon)
            lblPassword.Text = ResourceManager.GetResourceString(Me.GetType, "Password", ResourceStringFormatType.Colon)
            lblFirm.Text = ResourceManager.GetResourceString(Me.GetType, "Firm", ResourceStringFormatType.Colon)
            lblSystem.Text = ResourceManager.GetResourceString(Me.GetType, "System", ResourceStringFormatType.Colon)

            fraProgress.Text = ResourceManager.GetResourceString(Me.GetType, "Progress", ResourceStringFormatType.Colon)
            lblProgress.Text = ResourceManager.GetResourceString(Me.GetType, "Connecting", ResourceStringFormatType.Ellipsis)

            Me.Text = ResourceManager.GetResourceString(Me.GetType, "Login")
            fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter your username and password")

        Catch ex As Exception
            Trace.WriteLine("InitializeScreenText Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the host's password rules when the host returns a non-empty description; any error is
    ''' only traced.
    ''' </summary>
    Private Sub llComplexity_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llComplexity.LinkClicked
        Try
            Dim lsComplexityDesc As String

            lsComplexityDesc = moHost.Settings.GetPasswordComplexityDescriptionDisplay()

            If lsComplexityDesc <> "" Then
                TopMost = False
                MsgBox(lsComplexityDesc, MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType, "Password Complexity Requirements"))
            End If
        Catch ex As Exception
            Trace.WriteLine("frmLogin::llComplexity_LinkClicked Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' A new culture selection reloads the screen text at once.
    ''' </summary>
    Private Sub cboLanguages_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboCultureName.SelectedIndexChanged
        Try
            Me.ApplyCulture()

        Catch ex As Exception
            Trace.WriteLine("cboLanguages_SelectedIndexChanged Error: " & ex.ToString, "Error")
        End Try

    End Sub

    ''' <summary>
    ''' Sets the resource culture from the selected item, if there is one, before reloading the
    ''' text, so the captions come out in that culture.
    ''' </summary>
    Private Sub ApplyCulture()
        Try
            If Not (Me.cboCultureName.SelectedItem Is Nothing) Then
                Dim loEvent As CultureItem = CType(Me.cboCultureName.SelectedItem, CultureItem)
                ResourceManager.CurrentCulture = loEvent.Name
            End If
            Me.InitializeScreenText()

        Catch ex As Exception
            Trace.WriteLine("frmLogin::ApplyCulture Error: " & ex.ToString, "Error")

        End Try
    End Sub

    ''' <summary>
    ''' The culture button and the combo exclude each other: the button is enabled only while the
    ''' combo is hidden.
    ''' </summary>
    Private Sub cboCultureName_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboCultureName.VisibleChanged
        Me.cmdCultureName.Enabled = Not Me.cboCultureName.Visible
    End Sub

    ''' <summary>
    ''' Shows the combo with its first entry selected. The selection applies that culture, and
    ''' VisibleChanged then disables this button.
    ''' </summary>
    Private Sub cmdCultureName_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCultureName.Click
        Me.cboCultureName.SelectedIndex = 0
        Me.cboCultureName.Visible = True
    End Sub

    ''' <summary>
    ''' Focus that lands on the culture button is passed straight on to OK.
    ''' </summary>
    Private Sub cmdCultureName_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCultureName.GotFocus
        Me.cmdOK.Focus()
    End Sub

    ''' <summary>
    ''' Asks for the code again by email. This happens only in two-factor mode and only when the
    ''' current request was for SMS, and the token is cleared before the request is sent again.
    ''' </summary>
    Private Sub llSend2FAViaEmail_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles llSend2FAViaEmail.LinkClicked
        If (meLoginMode = LoginMode.TwoFactorAuthentication) Then
            If (moMsg2FA IsNot Nothing) Then
                If (moMsg2FA.DeliveryMethod = TwoFactorAuthTokenDeliveryMethod.SMS) Then
                    moMsg2FA.AuthorizationToken = ""
                    moMsg2FA.DeliveryMethod = TwoFactorAuthTokenDeliveryMethod.Email
                    moMsg2FA.Unprepared()
                    moHost.SendMessage(moMsg2FA, False)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fires once, because it stops itself on the first tick. It aligns the resend link with the
    ''' right edge of the code box and places the prompt label 6 pixels to its left.
    ''' </summary>
    Private Sub tmr2FA_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmr2FA.Tick
        tmr2FA.Stop()
        If (meLoginMode = LoginMode.TwoFactorAuthentication) Then
            If (moMsg2FA IsNot Nothing) Then
                If (moMsg2FA.DeliveryMethod = TwoFactorAuthTokenDeliveryMethod.SMS) Then
                    lbl2FANotReceived.Text = ResourceManager.GetResourceString(Me.GetType, "Code not recieved?")
                    llSend2FAViaEmail.Text = ResourceManager.GetResourceString(Me.GetType, "send to email")

                    llSend2FAViaEmail.Left = txtAuthCode.Right - llSend2FAViaEmail.Width
                    lbl2FANotReceived.Left = llSend2FAViaEmail.Left - lbl2FANotReceived.Width - 6
                    lbl2FANotReceived.Visible = True
                    llSend2FAViaEmail.Visible = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the password-reset page for the selected server in the default browser. The server is
    ''' read from the combo as in Login, and a fixed base address is chosen per server type. A type
    ''' with no base address opens nothing.
    ''' </summary>
    Private Sub llForgotPassword_Click(ByVal sender As Object, ByVal e As EventArgs) Handles llForgotPassword.Click
        Try

            'determine which system we are using
            If pnlServer.Visible Then
                Dim lsValue As String
                Dim llResponse As Boolean

                lsValue = CType(cboServer.SelectedItem, String)

                llResponse = lsValue = APIServerType.Live.ToString
                If (llResponse) Then
                    menServer = APIServerType.Live
                Else
                    llResponse = lsValue = APIServerType.Simulation.ToString
                    If (llResponse) Then
                        menServer = APIServerType.Simulation
                    Else
                        llResponse = lsValue = APIServerType.ApiTest.ToString
                        If (llResponse) Then
                            menServer = APIServerType.ApiTest
                        Else
                            llResponse = lsValue = APIServerType.ApiSimulation.ToString
                            If (llResponse) Then
                                menServer = APIServerType.ApiSimulation
                            End If
                        End If
                    End If
                End If
            End If

            Dim ubBuilder As UriBuilder = Nothing
            Select Case menServer
                Case APIServerType.Live
                    ubBuilder = New UriBuilder("https://www.tradeportal.example/Live")
                Case APIServerType.Simulation
                    ubBuilder = New UriBuilder("https://admin.sim.tradeportal.example/SimAdmin")
                Case APIServerType.ApiTest
                    ubBuilder = New UriBuilder("https://www-test.tradeportal.example/Live")
            End Select

            If ubBuilder IsNot Nothing Then
                ' The reset page path is appended to the base path. Forcing https, an empty query
                ' and port -1 makes UriBuilder use the scheme's default port with no extra parts.
                ubBuilder.Path &= "/Help/PasswordResetRequest.aspx"
                ubBuilder.Scheme = "https"
                ubBuilder.Query = ""
                ubBuilder.Port = -1
                Dim psiInfo As New ProcessStartInfo(ubBuilder.ToString)
                Process.Start(psiInfo)
            End If
        Catch ex As Exception
            Trace.WriteLine($"frmLogin::llForgotPassword_Click Error: {ex.ToString}", "Error")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Delegate shapes used by the BeginInvoke calls in the host event handlers.
    ''' </summary>
    Private Delegate Sub OnNotificationDelegate(ByVal psText As String)
    Private Delegate Sub LoginFailureDelegate(ByVal penReason As LoginResult)
    Private Delegate Sub AccountCompleteDelegate(ByVal poAccount As Account)
#End Region

End Class
