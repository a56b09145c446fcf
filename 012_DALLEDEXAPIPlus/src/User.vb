''' <summary>
''' Represents one user session on the host: it holds credentials, builds login messages
''' (GetLoginMaster for the master login, InitialiseConnectionData for additional users), and takes
''' server replies through the Process methods, which update its state and raise LoginSuccess,
''' LoginFailure, PasswordChangeResponse or UserSettings. A new password waits in msNewPassword
''' until the server accepts it, and only then replaces the current password. Settings arrive either
''' as one XML document or as a zip of XML files. Zipped settings for this user's own name are also
''' cached for GetInitialSettings. Most requests need the UserID that a successful login response
''' provides.
''' </summary>
Public Class User

  Public Event LoginSuccess(ByVal poUser As User)
  Public Event LoginFailure(ByVal poUser As User, ByVal penReason As LoginResult)

  Public Event PasswordChangeResponse(ByVal poUser As User, ByVal penResult As LoginResult)

  Public Event UserSettings(ByVal poUser As User, ByVal poSettings As Dictionary(Of String, System.Xml.XmlDocument), ByVal psUsername As String)

  Private moHost As Host

  Private msUsername As String
  Private msPassword As String
  Private msNewPassword As String

  Private msUserID As String
  Private msFirmID As String
  Private msFirm As String
  Private msParentFirmID As String
  Private msParentFirm As String

  Private msRoles As String

  ''' <summary>
  ''' Sent with every login message and cleared after the first successful login.
  ''' </summary>
  Private mbFirstLogin As Boolean = True

  ''' <summary>
  ''' -1 marks a login with no reply yet; ResetLoginAttempt restores it. A result of 0 counts as
  ''' success.
  ''' </summary>
  Private menLoginResult As LoginResult = -1
  Private mbMaster As Boolean = False
  Private mdPwdExpiresAt As Date
  Private menAutoPull As AutoPullType

  Public ReadOnly Property Username As String
    Get
      Return msUsername
    End Get
  End Property

  Public ReadOnly Property UserID As String
    Get
      Return msUserID
    End Get
  End Property

  Public ReadOnly Property FirmID As String
    Get
      Return msFirmID
    End Get
  End Property

  Public ReadOnly Property Firm As String
    Get
      Return msFirm
    End Get
  End Property

  Public ReadOnly Property ParentFirmID As String
    Get
      Return msParentFirmID
    End Get
  End Property

  Public ReadOnly Property ParentFirm As String
    Get
      Return msParentFirm
    End Get
  End Property

  ''' <summary>
  ''' Roles form one pipe-delimited string searched case-insensitively for "|role|"; with
  ''' "|Admin|Trader|", "trader" matches but "Trade" does not. Always False until a login response
  ''' sets a user ID.
  ''' </summary>
  Friend Function IsInRole(ByVal psRole As String) As Boolean
    If msUserID <> "" Then
      Return InStr(msRoles, "|" & Trim(psRole) & "|", CompareMethod.Text) > 0
    Else
      Return False
    End If
  End Function

  Public ReadOnly Property LoginResult As LoginResult
    Get
      Return menLoginResult
    End Get
  End Property

  Public ReadOnly Property Master As Boolean
    Get
      Return mbMaster
    End Get
  End Property

  Public ReadOnly Property PwdExpiresAt As Date
    Get
      Return mdPwdExpiresAt
    End Get
  End Property

  Public ReadOnly Property AutoPull As AutoPullType
    Get
      Return menAutoPull
    End Get
  End Property

  Public ReadOnly Property Roles As String
    Get
      Return msRoles
    End Get
  End Property

  ''' <summary>
  ''' Filled only from zipped settings sent for this user's own name, keyed by the reduced entry
  ''' name.
  ''' </summary>
  Private ReadOnly moInitialSettings As New Dictionary(Of String, System.Xml.XmlDocument)
  Private mbInitialSettingsReceived As Boolean = False
  Public ReadOnly Property InitialSettingsReceived As Boolean
    Get
      Return mbInitialSettingsReceived
    End Get
  End Property

  ''' <summary>
  ''' Returns Nothing when no setting of that name was received.
  ''' </summary>
  Public Function GetInitialSettings(ByVal psName As String) As System.Xml.XmlDocument
    Dim oDoc As System.Xml.XmlDocument = Nothing
    moInitialSettings.TryGetValue(psName, oDoc)
    Return oDoc
  End Function

  Friend Sub New(ByVal poHost As Host, ByVal psUsername As String, ByVal psPassword As String, ByVal psNewPassword As String, pbMaster As Boolean)

    moHost = poHost
    msUsername = psUsername
    msPassword = psPassword
    msNewPassword = psNewPassword
    mbMaster = pbMaster

  End Sub

  ''' <summary>
  ''' The new password is sent only when it is non-empty and differs from the current one;
  ''' AdditionalUser False marks this as the master login.
  ''' </summary>
  Friend Function GetLoginMaster() As DALLEDEX.Messages.MsgLogin
    Dim oMsg = moHost.UserData.GenerateLoginMessage
    oMsg.Username = msUsername
    oMsg.Password = msPassword
    If msNewPassword <> "" AndAlso msNewPassword <> msPassword Then
      oMsg.NewPassword = msNewPassword
    Else
      oMsg.NewPassword = ""
    End If
    oMsg.FirstLogin = mbFirstLogin
    oMsg.AdditionalUser = False
    oMsg.APISystem = Messages.APISystem.T4Plus
    Return oMsg
  End Function

  Friend Sub InitialiseConnectionData()

    ' The master logs in through GetLoginMaster, so only additional users send their own login
    ' here, flagged AdditionalUser.
    If Not mbMaster Then

      If modTrace.goSwitchTrace.TraceInfo Then
        Trace.WriteLine(String.Format("User::InitialiseConnectionData Logging in [{0}]", msUsername), "T4APIPlus")
      End If

      Dim oMsg = moHost.UserData.GenerateLoginMessage
      oMsg.Username = msUsername
      oMsg.Password = msPassword
      If msNewPassword <> "" AndAlso msNewPassword <> msPassword Then
        oMsg.NewPassword = msNewPassword
      Else
        oMsg.NewPassword = ""
      End If
      oMsg.FirstLogin = mbFirstLogin
      oMsg.AdditionalUser = True

      moHost.SendMessage(oMsg, False)

    End If

  End Sub

  Friend Sub DeInitialiseConnectionData()

    If Not mbMaster Then


    End If

  End Sub

  ''' <summary>
  ''' Setting the result back to -1 makes LoginResult read as pending until the next response.
  ''' </summary>
  Friend Sub ResetLoginAttempt(ByVal psPassword As String, ByVal psNewPassword As String)
    msPassword = psPassword
    msNewPassword = psNewPassword
    menLoginResult = -1
  End Sub

  Friend Sub ProcessLoginResponse(poMessage As DALLEDEX.Messages.MsgLoginResponse2)

    ' These fields are overwritten before the result is checked, so a failed reply also replaces
    ' UserID and roles; the role cache is cleared because roles may have changed.
    msUserID = poMessage.UserID
    msRoles = poMessage.Roles
    moHost.UserData.ClearRoleCache()

    menLoginResult = poMessage.Result
    mdPwdExpiresAt = poMessage.PwdExpiresAt
    menAutoPull = poMessage.AutoPull

    ' Firm details are replaced only when the reply names a firm; otherwise earlier values stay.
    If Not String.IsNullOrWhiteSpace(poMessage.FirmID) Then

      msFirmID = poMessage.FirmID
      msFirm = poMessage.Firm
      msParentFirmID = poMessage.ParentFirmID
      msParentFirm = poMessage.ParentFirm

    End If

    ' Success needs both a zero result and a non-empty user ID.
    If poMessage.Result = 0 AndAlso msUserID <> "" Then

      If modTrace.goSwitchTrace.TraceInfo Then
        Trace.WriteLine("User::ProcessLoginResponse Login Succeeded for " & msUsername, "T4APIPlus")
      End If

      ' An accepted new password becomes the current one, so later logins send it as the password.
      If msNewPassword <> "" Then
        msPassword = msNewPassword
        msNewPassword = ""
      End If

      moHost.AccountData.ProcessLoginResponse(poMessage)
      moHost.MarketData.ProcessLoginResponse(poMessage)

      RaiseEvent LoginSuccess(Me)
      ' Later login messages for this user then send FirstLogin False.
      mbFirstLogin = False

    Else

      Trace.WriteLine("User::ProcessLoginResponse Login Failed [" & poMessage.Result.ToString & "] for " & msUsername, "T4APIPlus")

      ' A failed master login drops the whole connection; an additional user's failure leaves it
      ' open.
      If mbMaster Then moHost.Disconnect()
      RaiseEvent LoginFailure(Me, poMessage.Result)

    End If

  End Sub

  Friend Sub ProcessUserAccounts(poMessage As DALLEDEX.Messages.MsgUserAccounts)
    moHost.AccountData.ProcessUserAccounts(poMessage)
  End Sub

  Friend Sub ProcessChangePasswordResponse(poMessage As DALLEDEX.Messages.MsgChangePasswordResponse)

    ' The pending password is adopted only on success, but the event is raised for every result.
    If poMessage.Result = 0 Then

      If modTrace.goSwitchTrace.TraceInfo Then
        Trace.WriteLine("User::ProcessChangePasswordResponse Change password Succeeded for " & msUsername, "T4APIPlus")
      End If

      If msNewPassword <> "" Then
        msPassword = msNewPassword
        msNewPassword = ""
      End If
    End If
    RaiseEvent PasswordChangeResponse(Me, poMessage.Result)

  End Sub

  Friend Sub ProcessUserSettings(poMessage As DALLEDEX.Messages.MsgUserSettings)
    Trace.WriteLine(String.Format("User::ProcessUserSettings Received {2} bytes settings for [{0}, {1}]", poMessage.Username, poMessage.Filename, poMessage.Settings.Length + poMessage.FileData.Length), "T4APIPlus")

    Dim oSettings As New Dictionary(Of String, System.Xml.XmlDocument)
    ' Ownership is decided by a case-insensitive username match; only owned zip entries are
    ' cached.
    Dim bMine As Boolean = poMessage.Username.ToUpper = msUsername.ToUpper

    If poMessage.Filename.ToUpper.EndsWith(".ZIP") Then
      Try

        If poMessage.FileData.Length > 0 Then

          Dim msZip As New System.IO.MemoryStream(poMessage.FileData)

          Using oArchive = New System.IO.Compression.ZipArchive(msZip)

            For Each oEntry In oArchive.Entries

              Dim sXml As String = ""
              Dim sName As String = ""

              Try

                sName = System.IO.Path.GetFileNameWithoutExtension(oEntry.Name)
                ' A name like "abc_APP_Layout", where APP is the host's app name, is reduced to
                ' "Layout"; other names are kept whole.
                Dim arr = sName.Split("_"c)
                If arr.Length > 2 AndAlso arr(1).ToUpper = moHost.UserData.AppName.ToUpper Then
                  sName = arr(2)
                End If

                Dim oXml As New System.Xml.XmlDocument

                Using oStream As New System.IO.StreamReader(oEntry.Open)
                  sXml = oStream.ReadToEnd
                End Using
                oXml.LoadXml(sXml)

                oSettings(sName) = oXml

                If bMine Then
                  moInitialSettings(sName) = oXml
                  Trace.WriteLine("User::ProcessUserSettings [" & sName & "] mine, caching", "T4APIPlus")
                Else
                  Trace.WriteLine("User::ProcessUserSettings [" & sName & "] not mine", "T4APIPlus")
                End If

              Catch ex As Exception
                Trace.WriteLine("User::ProcessUserSettings [" & sName & "] Error parsing xml: " & ex.ToString & vbCrLf & sXml, "Error")
              End Try

            Next

          End Using
        End If

      Catch ex As Exception
        Trace.WriteLine("User::ProcessUserSettings Error loading zip settings: " & ex.ToString, "Error")
      End Try
      ' Marked received even when the zip was empty or failed, so waiting code does not wait
      ' forever.
      If bMine Then mbInitialSettingsReceived = True
    Else
      ' A plain document is keyed by its filename and is not cached.
      Try
        Dim oXml As New System.Xml.XmlDocument
        oXml.LoadXml(poMessage.Settings)
        oSettings(poMessage.Filename) = oXml
      Catch ex As Exception
        Trace.WriteLine("User::ProcessUserSettings Error parsing xml: " & ex.ToString & vbCrLf & poMessage.Settings, "Error")
      End Try
    End If

    RaiseEvent UserSettings(Me, oSettings, poMessage.Username)

  End Sub

  ''' <summary>
  ''' An empty username requests this user's own settings; naming another user also requests that
  ''' user's contract data and its history, keeping only the last record per expiry. Always returns
  ''' True.
  ''' </summary>
  Public Function RequestUserSettings(psFilename As String, Optional psUsername As String = "") As Boolean

    If String.IsNullOrWhiteSpace(psUsername) Then
      Trace.WriteLine(String.Format("User::RequestUserSettings Requesting settings for [{0}, {1}]", msUsername, psFilename), "T4APIPlus")
    Else
      Trace.WriteLine(String.Format("User::RequestUserSettings Requesting settings for [{0}, {1}]", psUsername, psFilename), "T4APIPlus")
    End If

    Dim oMessage As New DALLEDEX.Messages.MsgUserSettings
    oMessage.UserID = msUserID
    oMessage.Filename = psFilename
    oMessage.Settings = ""
    oMessage.Username = psUsername

    moHost.SendMessage(oMessage, False)

    ' also request contract data for this user
    If Not String.IsNullOrWhiteSpace(psUsername) Then

      Dim oUCDReq As New DALLEDEX.Messages.MsgUserContractDataRequest
      oUCDReq.UserID = msUserID
      oUCDReq.Username = psUsername
      moHost.SendMessage(oUCDReq, False)

      Dim oUCDHReq As New DALLEDEX.Messages.MsgUserContractDataHistoryRequest
      oUCDHReq.UserID = msUserID
      oUCDHReq.Username = psUsername
      oUCDHReq.LastRecordForEachExpiryOnly = True
      moHost.SendMessage(oUCDHReq, False)

    End If

    Return True

  End Function

  Public Function SaveUserSettings(poUserSettings As System.Xml.XmlDocument, psFilename As String) As Boolean

    ' Settings of 10,000,000 characters or more are not sent and return False.
    If poUserSettings.InnerXml.Length < 10000000 Then

      Dim oMessage As New DALLEDEX.Messages.MsgUserSettings
      oMessage.UserID = msUserID
      oMessage.Filename = psFilename
      oMessage.Settings = poUserSettings.InnerXml
      Return moHost.SendMessage(oMessage, True)

    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Returns an empty string when the request was sent, otherwise the reason. msNewPassword is
  ''' stored before sending so ProcessChangePasswordResponse can promote it on success.
  ''' </summary>
  Public Function ChangePassword(psOldPassword As String, psNewPassword As String) As String

    If Me.LoginResult = 0 Then

      Dim sPwdCheck As String = moHost.Settings.CheckPasswordComplexity(Username, psNewPassword)
      If sPwdCheck = "" Then
        ' Password meets complexity requirement
        msNewPassword = psNewPassword
        Dim oMsg As New DALLEDEX.Messages.MsgChangePassword
        oMsg.UserID = UserID
        oMsg.Password = psOldPassword
        oMsg.NewPassword = psNewPassword
        If moHost.SendMessage(oMsg, False) Then
          Return ""
        Else
          Return "Not connected"
        End If
      Else
        Return sPwdCheck
      End If

    Else

      Return "User not logged in"

    End If

  End Function

End Class
