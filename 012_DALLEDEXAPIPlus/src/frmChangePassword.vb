' A modal dialog takes the current password and a new password typed twice, checks them locally,
' and asks the User object to change the password. Display stores the host and user, sets the
' titles, and blocks in ShowDialog. It returns the flag that only the success branch of the
' response handler sets. ChangePassword runs from the OK button or from Enter in either
' new-password box, and it calls User.ChangePassword only after every local check passes. The
' user's PasswordChangeResponse event is marshalled onto the UI thread, and it either closes the
' form or clears fields and explains the failure.
Imports System.Text.RegularExpressions
Imports DALLEDEX.Core

Friend Class frmChangePassword

	Public Sub New()

		' This call is required by the Windows Form Designer.
		InitializeComponent()

		initializeScreenText()

		Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog

	End Sub
	''' <summary>
	''' Theme colors are read from the shared Theme.Instance after the base layout on every layout
	''' pass, so the text boxes and flat buttons pick up the current styles each time the form lays
	''' out.
	''' </summary>
	Protected Overrides Sub OnLayout(ByVal levent As System.Windows.Forms.LayoutEventArgs)
		MyBase.OnLayout(levent)

		Me.txtCurrentPass.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
		Me.txtCurrentPass.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
		Me.txtNewPass.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
		Me.txtNewPass.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
		Me.txtNewPass2.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
		Me.txtNewPass2.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor

		Me.cmdOK.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
		Me.cmdOK.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
		Me.cmdOK.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
		Me.cmdOK.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
		Me.cmdOK.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
		Me.cmdOK.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
		Me.cmdOK.FlatStyle = FlatStyle.Flat

		Me.cmdCancel.FlatAppearance.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
		Me.cmdCancel.FlatAppearance.CheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
		Me.cmdCancel.FlatAppearance.MouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
		Me.cmdCancel.FlatAppearance.MouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
		Me.cmdCancel.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
		Me.cmdCancel.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
		Me.cmdCancel.FlatStyle = FlatStyle.Flat
	End Sub
	''' <summary>
	''' moHost and moUser must be set before the dialog is shown, because ChangePassword and the
	''' complexity link read moHost.Settings and moUser. If an exception is caught here, nothing is
	''' returned, so the result is the Boolean default, False.
	''' </summary>
	Public Function Display(ByVal poHost As Host, ByVal poUser As User) As Boolean

		Try
			moHost = poHost
			moUser = poUser
			InitDialog()
			Me.ShowDialog()
			' This is True only if a success response arrived while the dialog was open, because
			' that handler sets the flag and then closes the form.
			Return mblnPasswordChanged
		Catch oEx As Exception
			Trace.WriteLine("frmChangePassword::Display Error: " + oEx.ToString, "Error")
		End Try

	End Function
	Private Sub InitDialog()
		Me.Text = ResourceManager.GetResourceString(Me.GetType, "Change Password")
		Me.fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter a new password")
	End Sub
	''' <summary>
	''' This is cleared on the first paint, so focus goes to the current-password box once, and
	''' later repaints never pull focus back from a box the user moved to.
	''' </summary>
	Private mbFirstPaint As Boolean = True
	Private Sub frmChangePassword_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
		If mbFirstPaint Then
			mbFirstPaint = False
			Me.txtCurrentPass.Select()
		End If
	End Sub
	Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
		ChangePassword()
	End Sub
	Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
		' Hiding the modal form ends ShowDialog in Display, which then returns the flag unchanged.
		Me.Hide()
	End Sub
	''' <summary>
	''' Enter submits only from the two new-password boxes. The current-password box is not wired to
	''' this handler.
	''' </summary>
	Private Sub Password_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtNewPass.KeyPress, txtNewPass2.KeyPress
		If e.KeyChar = ControlChars.Cr Then
			ChangePassword()
		End If
	End Sub

#Region "User object events"
	''' <summary>
	''' WithEvents ties the PasswordChangeResponse handler to whichever User Display assigns here.
	''' </summary>
	Private WithEvents moUser As User
	Private Sub moUser_PasswordChangeResponse(ByVal poUser As User, ByVal penResult As LoginResult) Handles moUser.PasswordChangeResponse
		' The event may be raised off the UI thread, so BeginInvoke queues the work onto the
		' form's thread. Without a window handle there is nothing to post to, so the response is
		' handled directly.
		If Me.IsHandleCreated Then
			Me.BeginInvoke(New PasswordChangeResponseDelegate(AddressOf Me.PasswordChangeResponse), New Object() {poUser, penResult})
		Else
			PasswordChangeResponse(poUser, penResult)
		End If
	End Sub
#End Region

	Private Sub PasswordChangeResponse(ByVal poUser As User, ByVal penResult As LoginResult)
		' On success, TopMost is cleared so the message box is not hidden behind the form. Then
		' the flag is set, and Close ends ShowDialog.
		If penResult = LoginResult.LOGIN_RESULT_OK Then
			Me.TopMost = False
			MsgBox(ResourceManager.GetResourceString(Me.GetType, "Your password has been changed") & ".", MsgBoxStyle.Information + MsgBoxStyle.MsgBoxSetForeground, ResourceManager.GetResourceString(Me.GetType, "Password Changed"))
			mblnPasswordChanged = True
			Me.Close()
		Else
			Dim sText As String = ""
			Dim sTitle As String = ""
			Dim oSetFocus As Control = Nothing

			' Layout is suspended while several boxes are cleared, so the panel and form lay out
			' once when resumed.
			Me.SuspendLayout()
			Me.pnlChangePass.SuspendLayout()

			' Any other result leaves sText empty and oSetFocus Nothing. No message is shown, and
			' the typed text stays.
			Select Case penResult
				Case LoginResult.LOGIN_RESULT_PASSWORD_EXPIRED
					sTitle = ResourceManager.GetResourceString(Me.GetType, "Password Expired")
					sText = ResourceManager.GetResourceString(Me.GetType, "Your current password has expired") & "."
					Me.txtCurrentPass.Text = ""
					Me.txtNewPass.Text = ""
					Me.txtNewPass2.Text = ""
					oSetFocus = Me.txtCurrentPass
				Case LoginResult.LOGIN_RESULT_PASSWORD_ALREADY_USED
					sTitle = ResourceManager.GetResourceString(Me.GetType, "Password Change Failed")
					sText = ResourceManager.GetResourceString(Me.GetType, "The new password you have entered has already been used") & "."
					Me.txtNewPass.Text = ""
					Me.txtNewPass2.Text = ""
					oSetFocus = Me.txtNewPass
				Case LoginResult.LOGIN_RESULT_PASSWORD_REQUIREMENTS_NOT_MET
					sTitle = ResourceManager.GetResourceString(Me.GetType, "Password Change Failed")
					' The complexity check is rerun on the trimmed new password before the box is
					' cleared. An empty result means the local rules pass, so the message falls
					' back to a hint about the current password.
					sText = moHost.Settings.CheckPasswordComplexity(poUser.Username, Trim(txtNewPass.Text))
					If sText = "" Then sText = ResourceManager.GetResourceString(Me.GetType, "Be sure you have specified the correct current password") & "."
					Me.txtCurrentPass.Text = ""
					Me.txtNewPass.Text = ""
					Me.txtNewPass2.Text = ""
					oSetFocus = Me.txtCurrentPass
			End Select

			Me.pnlChangePass.ResumeLayout()
			Me.ResumeLayout()

			If sText <> "" Then
				Me.TopMost = False
				' Only this branch puts TopMost back after the message box, so the form returns to
				' the front once the error is dismissed.
				MsgBox(sText, MsgBoxStyle.Critical + MsgBoxStyle.Question + MsgBoxStyle.MsgBoxSetForeground, sTitle)
				Me.TopMost = True
			End If

			If oSetFocus IsNot Nothing Then oSetFocus.Select()

		End If
	End Sub
	Public Delegate Sub PasswordChangeResponseDelegate(ByVal poUser As User, ByVal penResult As LoginResult)
	Private moHost As Host
	Private mblnPasswordChanged As Boolean = False
	''' <summary>
	''' The checks run in a fixed order: current password present, new entries match, new differs
	''' from current, complexity passes. The first failure shows a message, clears boxes and sets
	''' focus, and bChangePass is set only when all four pass. Example: current "abc", new " xyz"
	''' and "xyz " both trim to "xyz", so they match, differ from "abc", and go on to the complexity
	''' check.
	''' </summary>
	Private Sub ChangePassword()

		Try
			Dim bChangePass As Boolean = False
			Dim sCurrentPass As String = ""
			Dim sNewPass As String = ""

			sCurrentPass = Trim(Me.txtCurrentPass.Text)
			If sCurrentPass <> "" Then
				' Both new-password boxes are trimmed here, as the new password is trimmed
				' everywhere else.
				If Trim(Me.txtNewPass.Text) <> Trim(Me.txtNewPass2.Text) Then
					Me.TopMost = False
					MsgBox(ResourceManager.GetResourceString(Me.GetType, "Your new passwords don't match") & ".  " & ResourceManager.GetResourceString(Me.GetType, "Try again."), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType, "Password Change Failed"))
					Me.txtNewPass.Text = ""
					Me.txtNewPass2.Text = ""
					Me.txtNewPass.Select()
				Else
					' Both sides are trimmed, so "pass1 " counts as the same as "pass1" and is
					' rejected.
					If Trim(Me.txtNewPass.Text) = Trim(Me.txtCurrentPass.Text) Then
						MsgBox(ResourceManager.GetResourceString(Me.GetType, "Your new password can not be the same as your current password") & ".  " & ResourceManager.GetResourceString(Me.GetType, "Try again."), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType, "Password Change Failed"))
						Me.txtNewPass.Text = ""
						Me.txtNewPass2.Text = ""
						Me.txtNewPass.Select()
					Else
						Dim sCheck As String
						Dim sNewPassword As String = Trim(Me.txtNewPass.Text)
						sCheck = moHost.Settings.CheckPasswordComplexity(moUser.Username, sNewPassword)
						' An empty string from the complexity check means the password is
						' acceptable. On failure, the host's general requirements description is
						' shown instead of sCheck itself, and an empty description shows nothing.
						If sCheck = "" Then
							sNewPass = sNewPassword
							bChangePass = True
						Else
							Dim sRequirements As String = moHost.Settings.GetPasswordComplexityDescriptionDisplay()
							If sRequirements <> "" Then
								Me.TopMost = False
								MsgBox(sRequirements, MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType, "Password Complexity Requirements"))
							End If
							Me.txtNewPass.Text = ""
							Me.txtNewPass2.Text = ""
							Me.txtNewPass.Select()
						End If
					End If
				End If
			Else
				Me.TopMost = False
				MsgBox(ResourceManager.GetResourceString(Me.GetType, "Please enter your password"), MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType, "Password Change Failed"))
				Me.txtCurrentPass.Select()
			End If

			If bChangePass Then
				' A non-empty return is shown in parentheses after the failure title, and the
				' dialog stays open. With an empty return nothing is shown here, and the form
				' closes only through PasswordChangeResponse.
				Dim sMsg As String = moUser.ChangePassword(sCurrentPass, sNewPass)
				If sMsg <> "" Then
					Me.TopMost = False
					MsgBox(ResourceManager.GetResourceString(Me.GetType, "Password Change Failed") & " (" & sMsg & ")", MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType, "Password Change Failed"))
				End If
			End If
		Catch oEx As Exception
			' Any exception is only written to Trace, and the dialog stays open for another try.
			Trace.WriteLine("frmChangePassword::ChangePassword Error: " + oEx.ToString, "Error")
		End Try

	End Sub

	''' <summary>
	''' Initializes the text on all controls on the screen.  This is done in code, rather 
	''' than in the InitializeComponent() method so it can be done using language-specific 
	''' string tables and localized based on the user's specified language.
	''' </summary>
	Protected Sub initializeScreenText()
		'NOTE:
		'You do not have to add code for every text property for every text control on the screen
		'using this function.  Text properties should only be added to this function if they need
		'to be translated properly using the GetResourceString() method below.  This method is
		'only needed for screens that will be used in other locals using strings that are localized
		'via localized string tables (ie those that need to use the 
		'ResourceManager.GetResourceString() function.

		Me.cmdOK.Text = ResourceManager.GetResourceString(Me.GetType, "OK")
		Me.cmdCancel.Text = ResourceManager.GetResourceString(Me.GetType, "Cancel")
		Me.fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Prompt")
		' The colon is appended after the lookup, so the translated strings carry no punctuation.
		Me.lblNewPass.Text = ResourceManager.GetResourceString(Me.GetType, "New Password") + ":"
		Me.lblNewPass2.Text = ResourceManager.GetResourceString(Me.GetType, "Confirm Password") + ":"
		Me.lblCurrentPass.Text = ResourceManager.GetResourceString(Me.GetType, "Current Password") + ":"

		Me.Text = ResourceManager.GetResourceString(Me.GetType, "Login")
		Me.Text = ResourceManager.GetResourceString(Me.GetType, "Change Password")
		Me.fraPrompt.Text = ResourceManager.GetResourceString(Me.GetType, "Please enter a new password")

	End Sub
	''' <summary>
	''' The same requirements description shown after a failed complexity check is offered on demand
	''' here. An empty description shows nothing, and errors are only traced.
	''' </summary>
	Private Sub llComplexity_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llComplexity.LinkClicked
		Try
			Dim sRequirements As String = moHost.Settings.GetPasswordComplexityDescriptionDisplay()
			If sRequirements <> "" Then
				Me.TopMost = False
				MsgBox(sRequirements, MsgBoxStyle.Exclamation, ResourceManager.GetResourceString(Me.GetType, "Password Complexity Requirements"))
			End If
		Catch oEx As Exception
			Trace.WriteLine("frmLogin::llComplexity_LinkClicked Error: " + oEx.ToString, "Error")
		End Try
	End Sub
End Class
