' Holds the session data for one master user on a host connection: it builds the login request,
' feeds login, password, settings and account replies into the master user, and answers role
' questions for the rest of the code. The constructor normalises the application and firm inputs,
' picks the firm admin address by server type and creates the master user. ProcessLoginResponse
' reads a login reply into that user and reports success or failure to the host, while Message
' routes the later reply types. Role properties ask MasterUser.IsInRole once and keep the answer
' in nullable fields until ClearRoleCache empties them.
Imports DALLEDEX.Connection
Imports DALLEDEX.Messages

Public Class UserData
  Public Event LoginSuccess(ByVal poUser As User)
  Public Event LoginFailure(ByVal poUser As User, ByVal penReason As LoginResult)
  ''' <summary>
  ''' Raised once for each order/trade history reply routed through Message, carrying an
  ''' OrderTradeHistory built from the host and that reply.
  ''' </summary>
  Public Event OrderTradeHistory(ByVal poHistory As OrderTradeHistory)

  ''' <summary>
  ''' Set once in the constructor and used for server settings, login notifications and sending
  ''' requests.
  ''' </summary>
  Private moHost As Host

  ''' <summary>
  ''' Assigned once, at the end of the constructor, from CreateMasterUser, which always returns a
  ''' new User, so it is not Nothing once construction finishes.
  ''' </summary>
  Public ReadOnly MasterUser As User
  Public ReadOnly Firm As String
  ''' <summary>
  ''' Chosen in the constructor from the server type, with the truncated firm name appended as the
  ''' firm query value.
  ''' </summary>
  Public ReadOnly FirmAdminURL As String
  Public ReadOnly AppName As String
  ''' <summary>
  ''' Holds the licence as the standard hyphenated lowercase GUID text, whatever GUID format the
  ''' caller passed.
  ''' </summary>
  Public ReadOnly AppLicense As String

  ''' <summary>
  ''' Role cache: Nothing means "not yet asked"; a getter fills its field on first read and keeps
  ''' returning it until ClearRoleCache sets it back to Nothing.
  ''' </summary>
  Private mblnInRoleAdministrator As Boolean?
  Private mblnInRoleCTSAdmin As Boolean?
  Private mblnInRoleRiskOrAdministrator As Boolean?
  Private mblnInRoleAllAccounts As Boolean?
  Private mblnInRoleParentFirm As Boolean?
  Private mblnInRoleTimeEntry As Boolean?
  Private mblnInRoleMBO As Boolean?
  Private mblnInRolePitTrades As Boolean?
  Private mblnInRoleBasicCharting As Boolean?
  Private mblnInRoleCharting As Boolean?
  Private mblnInRoleMarketProfile As Boolean?
  Private mblnInRoleNews As Boolean?
  Private mblnInRoleStrategy As Boolean?
  Private mblnInRoleStrategyQuotes As Boolean?
  Private mblnInRoleANTSAccountNet As Boolean?
  Private mblnInRoleANTSFastBoard As Boolean?
  Private mblnInRoleANTS1 As Boolean?
  Private mblnInRoleANTS2 As Boolean?
  Private mblnInRoleANTS3 As Boolean?
  Private mblnInRoleANTSAuto1 As Boolean?
  Private mblnInRoleANTSAuto2 As Boolean?
  Private mblnInRoleANTSAuto3 As Boolean?
  Private mblnInRoleANTSEditor As Boolean?
  Private mblnInRoleQueueOrders As Boolean?
  Private mblnIsSimOver2Weeks As Boolean?
  Private mblnInRoleAlerts As Boolean?
  Private mblnInRoleSimSubscriber As Boolean?
  Private mblnInRoleTrading As Boolean?
  ''' <summary>
  ''' Starts as Decimal and falls back to Decimal whenever the setter receives an undefined value.
  ''' </summary>
  Private mePriceFormat As PriceFormatType = PriceFormatType.Decimal

  Public ReadOnly Property Host As Host
    Get
      Return moHost
    End Get
  End Property

  Public ReadOnly Property Username As String
    Get
      Return MasterUser.Username
    End Get
  End Property

  Public ReadOnly Property UserID As String
    Get
      Return MasterUser.UserID
    End Get
  End Property

  ''' <summary>
  ''' Returns False while the master user's UserID is empty or Nothing (VB compares Nothing equal to
  ''' ""), so roles read at that point are cached as False until ClearRoleCache runs.
  ''' </summary>
  Private Function IsInRole(ByVal psRole As String) As Boolean
    If MasterUser.UserID <> "" Then
      Return MasterUser.IsInRole(psRole)
    End If

    Return False
  End Function

  ''' <summary>
  ''' Not cached: every read asks the master user again, so ClearRoleCache has no effect on it.
  ''' </summary>
  Public ReadOnly Property InRoleQuoteStreaming As Boolean
    Get
      Return IsInRole("QuoteStreaming")
    End Get
  End Property

  ''' <summary>
  ''' First read asks for the role and stores the Boolean; later reads return the stored value
  ''' without consulting the master user.
  ''' </summary>
  Public ReadOnly Property InRoleAdministrator As Boolean
    Get
      If Not mblnInRoleAdministrator.HasValue Then
        mblnInRoleAdministrator = IsInRole("Administrator")
        If Not mblnInRoleAdministrator.HasValue Then
          mblnInRoleAdministrator = False
        End If
      End If
      Return mblnInRoleAdministrator.Value
    End Get
  End Property

  Public ReadOnly Property InRoleCTSAdmin As Boolean
    Get
      If Not mblnInRoleCTSAdmin.HasValue Then
        mblnInRoleCTSAdmin = IsInRole("CTSAdmin")
        If Not mblnInRoleCTSAdmin.HasValue Then
          mblnInRoleCTSAdmin = False
        End If
      End If
      Return mblnInRoleCTSAdmin.Value
    End Get
  End Property

  Public ReadOnly Property InRoleRiskOrAdministrator As Boolean
    Get
      If Not mblnInRoleRiskOrAdministrator.HasValue Then
        ' Asks for the Administrator role directly rather than through InRoleAdministrator, so
        ' this cache and that one are filled independently; OrElse skips the second check when
        ' RiskManager is held.
        mblnInRoleRiskOrAdministrator = IsInRole("RiskManager") OrElse IsInRole("Administrator")
        If Not mblnInRoleRiskOrAdministrator.HasValue Then
          mblnInRoleRiskOrAdministrator = False
        End If
      End If
      Return mblnInRoleRiskOrAdministrator.Value
    End Get
  End Property

  Public ReadOnly Property InRoleAllAccounts As Boolean
    Get
      If Not mblnInRoleAllAccounts.HasValue Then
        ' Granted by its own role or implied by risk/administrator rights; reading it also fills
        ' mblnInRoleRiskOrAdministrator when the first check is False.
        mblnInRoleAllAccounts = IsInRole("AllAccounts") OrElse InRoleRiskOrAdministrator
        If Not mblnInRoleAllAccounts.HasValue Then
          mblnInRoleAllAccounts = False
        End If
      End If
      Return mblnInRoleAllAccounts.Value
    End Get
  End Property

  Public ReadOnly Property InRoleParentFirm As Boolean
    Get
      If Not mblnInRoleParentFirm.HasValue Then
        ' Needs both the ParentFirm role and risk/administrator rights; with AndAlso, lacking
        ' ParentFirm means InRoleRiskOrAdministrator is not read and its cache stays empty.
        mblnInRoleParentFirm = IsInRole("ParentFirm") AndAlso InRoleRiskOrAdministrator
        If Not mblnInRoleParentFirm.HasValue Then
          mblnInRoleParentFirm = False
        End If
      End If
      Return mblnInRoleParentFirm.Value
    End Get
  End Property

  Public ReadOnly Property InRoleTimeEntry As Boolean
    Get
      If Not mblnInRoleTimeEntry.HasValue Then
        mblnInRoleTimeEntry = IsInRole("TimeEntry")
        If Not mblnInRoleTimeEntry.HasValue Then
          mblnInRoleTimeEntry = False
        End If
      End If
      Return mblnInRoleTimeEntry.Value
    End Get
  End Property

  Public ReadOnly Property InRoleMBO As Boolean
    Get
      If Not mblnInRoleMBO.HasValue Then
        mblnInRoleMBO = IsInRole("MarketByOrder")
        If Not mblnInRoleMBO.HasValue Then
          mblnInRoleMBO = False
        End If
      End If
      Return mblnInRoleMBO.Value
    End Get
  End Property

  Public ReadOnly Property InRolePitTrades As Boolean
    Get
      If Not mblnInRolePitTrades.HasValue Then
        mblnInRolePitTrades = IsInRole("PitTrades")
        If Not mblnInRolePitTrades.HasValue Then
          mblnInRolePitTrades = False
        End If
      End If
      Return mblnInRolePitTrades.Value
    End Get
  End Property

  Public ReadOnly Property InRoleBasicCharting As Boolean
    Get
      If Not mblnInRoleBasicCharting.HasValue Then
        ' Full charting implies basic charting, so a user with only the Charting role gets True
        ' here and both caches are filled.
        mblnInRoleBasicCharting = IsInRole("BasicCharting") OrElse InRoleCharting
        If Not mblnInRoleBasicCharting.HasValue Then
          mblnInRoleBasicCharting = False
        End If
      End If
      Return mblnInRoleBasicCharting.Value
    End Get
  End Property

  Public ReadOnly Property InRoleCharting As Boolean
    Get
      If Not mblnInRoleCharting.HasValue Then
        mblnInRoleCharting = IsInRole("Charting")
        If Not mblnInRoleCharting.HasValue Then
          mblnInRoleCharting = False
        End If
      End If
      Return mblnInRoleCharting.Value
    End Get
  End Property

  Public ReadOnly Property InRoleAlerts As Boolean
    Get
      If Not mblnInRoleAlerts.HasValue Then
        mblnInRoleAlerts = IsInRole("Alerts")
        If Not mblnInRoleAlerts.HasValue Then
          mblnInRoleAlerts = False
        End If
      End If
      Return mblnInRoleAlerts.Value
    End Get
  End Property

  Public ReadOnly Property InRoleMarketProfile As Boolean
    Get
      If Not mblnInRoleMarketProfile.HasValue Then
        mblnInRoleMarketProfile = IsInRole("MarketProfile")
        If Not mblnInRoleMarketProfile.HasValue Then
          mblnInRoleMarketProfile = False
        End If
      End If
      Return mblnInRoleMarketProfile.Value
    End Get
  End Property

  Public ReadOnly Property InRoleNews As Boolean
    Get
      If Not mblnInRoleNews.HasValue Then
        mblnInRoleNews = IsInRole("News")
        If Not mblnInRoleNews.HasValue Then
          mblnInRoleNews = False
        End If
      End If
      Return mblnInRoleNews.Value
    End Get
  End Property

  Public ReadOnly Property InRoleStrategy As Boolean
    Get
      If Not mblnInRoleStrategy.HasValue Then
        mblnInRoleStrategy = IsInRole("Strategy")
        If Not mblnInRoleStrategy.HasValue Then
          mblnInRoleStrategy = False
        End If
      End If
      Return mblnInRoleStrategy.Value
    End Get
  End Property

  Public ReadOnly Property InRoleStrategyQuotes As Boolean
    Get
      If Not mblnInRoleStrategyQuotes.HasValue Then
        ' True for either Strategy or StrategyQuotes; it queries the Strategy role itself instead
        ' of reading InRoleStrategy, so the two caches stay independent.
        mblnInRoleStrategyQuotes = IsInRole("Strategy") OrElse IsInRole("StrategyQuotes")
        If Not mblnInRoleStrategyQuotes.HasValue Then
          mblnInRoleStrategyQuotes = False
        End If
      End If
      Return mblnInRoleStrategyQuotes.Value
    End Get
  End Property

  Public ReadOnly Property InRoleANTSAccountNet As Boolean
    Get
      If Not mblnInRoleANTSAccountNet.HasValue Then
        ' Needs its own role plus InRoleANTS1, which is also True for ANTS2 or ANTS3 holders.
        mblnInRoleANTSAccountNet = IsInRole("ANTSAccountNet") AndAlso InRoleANTS1
        If Not mblnInRoleANTSAccountNet.HasValue Then
          mblnInRoleANTSAccountNet = False
        End If
      End If
      Return mblnInRoleANTSAccountNet.Value
    End Get
  End Property

  Public ReadOnly Property InRoleANTSFastBoard As Boolean
    Get
      If Not mblnInRoleANTSFastBoard.HasValue Then
        ' Same rule as InRoleANTSAccountNet: its own role and InRoleANTS1 must both hold.
        mblnInRoleANTSFastBoard = IsInRole("ANTSFastBoard") AndAlso InRoleANTS1
        If Not mblnInRoleANTSFastBoard.HasValue Then
          mblnInRoleANTSFastBoard = False
        End If
      End If
      Return mblnInRoleANTSFastBoard.Value
    End Get
  End Property

  Public ReadOnly Property InRoleANTS1 As Boolean
    Get
      If Not mblnInRoleANTS1.HasValue Then
        ' Levels nest downward: on an alpha build a user holding only ANTS3 reads False for ANTS1,
        ' falls to InRoleANTS2, then InRoleANTS3 returns True, and all three caches end up True.
        mblnInRoleANTS1 = IsInRole("ANTS1") OrElse InRoleANTS2
        If Not mblnInRoleANTS1.HasValue Then
          mblnInRoleANTS1 = False
        End If
      End If
      Return mblnInRoleANTS1.Value
    End Get
  End Property

  Public ReadOnly Property InRoleANTS2 As Boolean
    Get
      If Not mblnInRoleANTS2.HasValue Then
        mblnInRoleANTS2 = IsInRole("ANTS2") OrElse InRoleANTS3
        If Not mblnInRoleANTS2.HasValue Then
          mblnInRoleANTS2 = False
        End If
      End If
      Return mblnInRoleANTS2.Value
    End Get
  End Property

  Public ReadOnly Property InRoleANTS3 As Boolean
    Get
      ' Outside alpha builds this returns False on every read without touching the cache, so the
      ' top level never grants the lower ones there.
      If Settings.IsAlpha Then
        If Not mblnInRoleANTS3.HasValue Then
          mblnInRoleANTS3 = IsInRole("ANTS3")
          If Not mblnInRoleANTS3.HasValue Then
            mblnInRoleANTS3 = False
          End If
        End If
        Return mblnInRoleANTS3.Value
      Else
        Return False
      End If
    End Get
  End Property

  Public ReadOnly Property InRoleANTSAuto1 As Boolean
    Get
      If Not mblnInRoleANTSAuto1.HasValue Then
        ' Same nesting as the ANTS levels: ANTSAuto2 or ANTSAuto3 (alpha only) also grants this
        ' level.
        mblnInRoleANTSAuto1 = IsInRole("ANTSAuto1") OrElse InRoleANTSAuto2
        If Not mblnInRoleANTSAuto1.HasValue Then
          mblnInRoleANTSAuto1 = False
        End If
      End If
      Return mblnInRoleANTSAuto1.Value
    End Get
  End Property

  Public ReadOnly Property InRoleANTSAuto2 As Boolean
    Get
      If Not mblnInRoleANTSAuto2.HasValue Then
        mblnInRoleANTSAuto2 = IsInRole("ANTSAuto2") OrElse InRoleANTSAuto3
        If Not mblnInRoleANTSAuto2.HasValue Then
          mblnInRoleANTSAuto2 = False
        End If
      End If
      Return mblnInRoleANTSAuto2.Value
    End Get
  End Property

  Public ReadOnly Property InRoleANTSAuto3 As Boolean
    Get
      ' Like InRoleANTS3, outside alpha builds this returns False and leaves its field Nothing.
      If Settings.IsAlpha Then
        If Not mblnInRoleANTSAuto3.HasValue Then
          mblnInRoleANTSAuto3 = IsInRole("ANTSAuto3")
          If Not mblnInRoleANTSAuto3.HasValue Then
            mblnInRoleANTSAuto3 = False
          End If
        End If
        Return mblnInRoleANTSAuto3.Value
      Else
        Return False
      End If
    End Get
  End Property

  Public ReadOnly Property InRoleANTSEditor As Boolean
    Get
      If Not mblnInRoleANTSEditor.HasValue Then
        mblnInRoleANTSEditor = IsInRole("ANTSEditor")
        If Not mblnInRoleANTSEditor.HasValue Then
          mblnInRoleANTSEditor = False
        End If
      End If
      Return mblnInRoleANTSEditor.Value
    End Get
  End Property

  Public ReadOnly Property InRoleTrading As Boolean
    Get
      If Not mblnInRoleTrading.HasValue Then
        mblnInRoleTrading = IsInRole("Trading")
        If Not mblnInRoleTrading.HasValue Then
          mblnInRoleTrading = False
        End If
      End If
      Return mblnInRoleTrading.Value
    End Get
  End Property

  Public ReadOnly Property InRoleQueueOrders As Boolean
    Get
      If Not mblnInRoleQueueOrders.HasValue Then
        mblnInRoleQueueOrders = IsInRole("QueueOrders")
        If Not mblnInRoleQueueOrders.HasValue Then
          mblnInRoleQueueOrders = False
        End If
      End If
      Return mblnInRoleQueueOrders.Value
    End Get
  End Property

  Public ReadOnly Property InRoleSimSubscriber As Boolean
    Get
      If Not mblnInRoleSimSubscriber.HasValue Then
        mblnInRoleSimSubscriber = IsInRole("SimSubscriber")
        If Not mblnInRoleSimSubscriber.HasValue Then
          mblnInRoleSimSubscriber = False
        End If
      End If
      Return mblnInRoleSimSubscriber.Value
    End Get
  End Property

  Public ReadOnly Property IsSimOver2Weeks As Boolean
    Get
      If Not mblnIsSimOver2Weeks.HasValue Then
        ' True only on the simulator server for a user holding Over2Weeks and not LinkedToLive;
        ' AndAlso means no role is checked on any other server type.
        mblnIsSimOver2Weeks = (moHost.Settings.ServerType = APIServerType.Simulator) AndAlso IsInRole("Over2Weeks") AndAlso Not IsInRole("LinkedToLive")
        If Not mblnIsSimOver2Weeks.HasValue Then
          mblnIsSimOver2Weeks = False
        End If
      End If
      Return mblnIsSimOver2Weeks.Value
    End Get
  End Property

  Public Property PriceFormatType As PriceFormatType
    Get
      Return mePriceFormat
    End Get
    Set(value As PriceFormatType)
      ' Rejects integers cast to the enum that match no named member, storing Decimal instead, so
      ' the getter always returns a defined value.
      If [Enum].IsDefined(GetType(PriceFormatType), value) Then
        mePriceFormat = value
      Else
        mePriceFormat = PriceFormatType.Decimal
      End If
    End Set
  End Property

  ''' <summary>
  ''' Resets every cached role so the next read asks the master user again; call it when roles may
  ''' have changed, or if any role was read while UserID was still empty.
  ''' </summary>
  Public Sub ClearRoleCache()
    mblnInRoleAdministrator = Nothing
    mblnInRoleCTSAdmin = Nothing
    mblnInRoleRiskOrAdministrator = Nothing
    mblnInRoleAllAccounts = Nothing
    mblnInRoleParentFirm = Nothing
    mblnInRoleTimeEntry = Nothing
    mblnInRoleMBO = Nothing
    mblnInRolePitTrades = Nothing
    mblnInRoleBasicCharting = Nothing
    mblnInRoleCharting = Nothing
    mblnInRoleMarketProfile = Nothing
    mblnInRoleNews = Nothing
    mblnInRoleStrategy = Nothing
    mblnInRoleStrategyQuotes = Nothing
    mblnInRoleANTSAccountNet = Nothing
    mblnInRoleANTSFastBoard = Nothing
    mblnInRoleANTS1 = Nothing
    mblnInRoleANTS2 = Nothing
    mblnInRoleANTS3 = Nothing
    mblnInRoleANTSAuto1 = Nothing
    mblnInRoleANTSAuto2 = Nothing
    mblnInRoleANTSAuto3 = Nothing
    mblnInRoleANTSEditor = Nothing
    mblnInRoleQueueOrders = Nothing
    mblnIsSimOver2Weeks = Nothing
    mblnInRoleAlerts = Nothing
    mblnInRoleSimSubscriber = Nothing
    mblnInRoleTrading = Nothing
  End Sub

  Friend Sub New(ByVal poHost As Host, ByVal penServer As APIServerType, ByVal psAppName As String, ByVal psAppLicense As String, ByVal psFirm As String, ByVal psUsername As String, ByVal psPassword As String, ByVal psNewPassword As String)
    moHost = poHost
    ' Left caps the application name at 30 characters; shorter strings pass unchanged.
    AppName = Left(psAppName, 30)
    ' The Guid constructor throws for text that is not a GUID, so a malformed licence stops
    ' construction before the master user exists.
    AppLicense = New System.Guid(psAppLicense).ToString()
    Firm = Left(psFirm, 30)

    ' Simulator, LiveMirror and LiveTest each get their own admin address; Case Else sends every
    ' other server type to the main live address.
    Select Case penServer
      Case APIServerType.Simulator
        FirmAdminURL = String.Format("https://sim.trading.example/SimAdmin/Login.aspx?firm={0}", Firm)
      Case APIServerType.LiveMirror
        FirmAdminURL = String.Format("https://mirror.trading.example/Live/Login.aspx?firm={0}", Firm)
      Case APIServerType.LiveTest
        FirmAdminURL = String.Format("https://test.trading.example/Live/Login.aspx?firm={0}", Firm)
      Case Else
        FirmAdminURL = String.Format("https://www.trading.example/LIVE/Login.aspx?firm={0}", Firm)
    End Select

    ' Created last, after the firm and application fields are set, using the truncating helper
    ' below.
    MasterUser = CreateMasterUser(psUsername, psPassword, psNewPassword)
  End Sub

  ''' <summary>
  ''' Loads the login reply into the master user, then reports to the host: success passes the whole
  ''' message, failure passes only the LoginResult. The master user is returned in both cases.
  ''' </summary>
  Friend Function ProcessLoginResponse(ByVal poMessage As Message) As User
    ' Implicit conversion from Message; a message of another type fails here with an invalid cast
    ' before the master user is touched.
    Dim oLoginResponse2 As MsgLoginResponse2 = poMessage
    MasterUser.ProcessLoginResponse(oLoginResponse2)

    If MasterUser.LoginResult = LoginResult.Success Then
      moHost.OnMasterLoginSuccess(poMessage)
    Else
      moHost.OnMasterLoginFailure(MasterUser.LoginResult)
    End If

    Return MasterUser
  End Function

  ''' <summary>
  ''' Hands a password-change reply to the master user; no host notification or event is raised
  ''' here.
  ''' </summary>
  Friend Sub ProcessChangePasswordResponse(ByVal poMessage As Message)
    Dim oChangePasswordResponse As MsgChangePasswordResponse = poMessage
    MasterUser.ProcessChangePasswordResponse(oChangePasswordResponse)
  End Sub

  Private Sub ProcessUserSettings(ByVal poMessage As Message)
    Dim oUserSettings As MsgUserSettings = poMessage
    MasterUser.ProcessUserSettings(oUserSettings)
  End Sub

  Private Sub ProcessUserAccounts(ByVal poMessage As Message)
    Dim oUserAccounts As MsgUserAccounts = poMessage

    MasterUser.ProcessUserAccounts(oUserAccounts)
  End Sub

  ''' <summary>
  ''' Wraps the reply in an OrderTradeHistory and raises the event; nothing is stored on this
  ''' object.
  ''' </summary>
  Private Sub ProcessOrderTradeHistoryResponse(ByVal poMessage As Message)
    Dim oOrderTradeHistory As MsgOrderTradeHistoryResponse = poMessage

    RaiseEvent OrderTradeHistory(New OrderTradeHistory(Host, oOrderTradeHistory))
  End Sub

  ''' <summary>
  ''' Exceptions from the master user are caught and traced, so a failure here never reaches the
  ''' caller.
  ''' </summary>
  Friend Sub InitialiseConnectionData()
    Try
      If goSwitchTrace.TraceInfo Then
        Trace.WriteLine("UserList::InitialiseConnectionData Requesting User details", "T4APIPlus")
      End If

      MasterUser.InitialiseConnectionData()
    Catch ex As Exception
      Trace.WriteLine(String.Format("UserData::InitialiseConnectionData Error: {0}", ex.ToString), "Error")
    End Try
  End Sub

  ''' <summary>
  ''' Same pattern as InitialiseConnectionData: errors are traced under the Error category and
  ''' swallowed.
  ''' </summary>
  Friend Sub DeInitialiseConnectionData()
    Try
      MasterUser.DeInitialiseConnectionData()
    Catch ex As Exception
      Trace.WriteLine(String.Format("UserData::DeInitialiseConnectionData Error: {0}", ex.ToString), "Error")
    End Try
  End Sub

  ''' <summary>
  ''' Only settings, accounts and order/trade history replies are handled; any other message type
  ''' falls through the Select and is ignored.
  ''' </summary>
  Friend Sub Message(ByVal poMessage As Message)
    Select Case poMessage.MessageType
      Case MessageType.UserSettings
        ProcessUserSettings(poMessage)
      Case MessageType.UserAccounts
        ProcessUserAccounts(poMessage)
      Case MessageType.OrderTradeHistoryResponse
        ProcessOrderTradeHistoryResponse(poMessage)
    End Select
  End Sub

  ''' <summary>
  ''' Caps the username at 90 characters and both passwords at 500 before building the User with the
  ''' host and a True flag.
  ''' </summary>
  Friend Function CreateMasterUser(ByVal psUsername As String, ByVal psPassword As String, ByVal psNewPassword As String) As User
    Dim oUser As User
    Dim sUsername As String
    Dim sPassword As String
    Dim sNewPassword As String

    sUsername = Left(psUsername, 90)
    sPassword = Left(psPassword, 500)
    sNewPassword = Left(psNewPassword, 500)

    oUser = New User(moHost, sUsername, sPassword, sNewPassword, True)

    Return oUser
  End Function

  ''' <summary>
  ''' Fills the login request from this object's firm and application fields, the current culture,
  ''' OS details and this assembly's file version, then adds network details and the build suffix.
  ''' </summary>
  Friend Function GenerateLoginMessage() As MsgLogin
    Dim oMessage As New MsgLogin
    Dim oComputerInfo As New Microsoft.VisualBasic.Devices.ComputerInfo

    oMessage.Firm = Firm
    oMessage.AppName = AppName
    oMessage.AppLicense = AppLicense
    oMessage.Culture = ResourceManager.CurrentCulture
    oMessage.OSPlatform = oComputerInfo.OSFullName
    oMessage.OSVersion = oComputerInfo.OSVersion
    oMessage.Version = GetAssemblyVersion()
    oMessage.AutoAccountSubscribe = True
    oMessage.UserSettingsFile = ".ZIP"

    ' Sets client IP, MAC address, virtual-machine flag and provider pings on the message; see
    ' GetClientIPAndMacAddress.
    GetClientIPAndMacAddress(oMessage)

    ' Alpha is checked first, so a build flagged as both alpha and beta gets ".a" appended to the
    ' version.
    If Settings.IsAlpha Then
      oMessage.Version &= ".a"
    ElseIf Settings.IsBeta Then
      oMessage.Version &= ".b"
    End If

    Return oMessage
  End Function

  ''' <summary>
  ''' Returns the first AssemblyFileVersionAttribute on the assembly that contains this code (not
  ''' the calling application), or an empty string when none is present.
  ''' </summary>
  Private Function GetAssemblyVersion() As String
    Dim oAssembly As System.Reflection.Assembly
    Dim oAttributes() As Attribute
    Dim oAttribute As Attribute
    Dim oAttributeAsFileVersion As System.Reflection.AssemblyFileVersionAttribute

    oAssembly = Reflection.Assembly.GetExecutingAssembly()
    oAttributes = Attribute.GetCustomAttributes(oAssembly)
    For Each oAttribute In oAttributes
      If TypeOf (oAttribute) Is System.Reflection.AssemblyFileVersionAttribute Then
        oAttributeAsFileVersion = oAttribute
        Return oAttributeAsFileVersion.Version
      End If
    Next

    Return ""
  End Function

  ''' <summary>
  ''' Each lookup is guarded on its own, so a failed adapter query still lets the fingerprint run;
  ''' fields left empty become "&lt;unknown&gt;" further down.
  ''' </summary>
  Private Sub GetClientIPAndMacAddress(ByVal poMessage As MsgLogin)
    ' Blank first so a failed or empty lookup leaves a known value for the later "<unknown>"
    ' checks.
    poMessage.MACAddress = ""
    poMessage.ClientIP = ""

    Try
      Dim moc As System.Management.ManagementObjectCollection
      Dim mc As System.Management.ManagementClass

      mc = New System.Management.ManagementClass("Win32_NetworkAdapterConfiguration")
      moc = mc.GetInstances

      ' Takes the first IP-enabled adapter that has a default gateway and uses its first listed
      ' address.
      For Each mo As System.Management.ManagementObject In moc
        If CBool(mo("ipEnabled")) Then
          Dim oDefaultIPGateway() As String = CType(mo("DefaultIPGateway"), String())
          If oDefaultIPGateway IsNot Nothing AndAlso oDefaultIPGateway.Length > 0 Then
            Dim oIPAddress() As String = CType(mo("IPAddress"), String())
            If oIPAddress.Length > 0 Then
              poMessage.ClientIP = oIPAddress(0)
            End If
            ' Stops at the first adapter with a gateway even when it lists no addresses, leaving
            ' ClientIP empty.
            Exit For
          End If
        End If
      Next
    Catch ex As Exception
      Trace.WriteLine("UserData::GetClientIPAndMacAddress ManagementClass Error: " & ex.ToString, "T4APIPlus")
    End Try

    Try
      poMessage.MACAddress = FingerPrint.FingerPrint()
    Catch ex As Exception
      Trace.WriteLine("UserData::GetClientIPAndMacAddress FingerPrint Error: " & ex.ToString, "T4APIPlus")
    End Try

    ' The virtual-machine flag is filled only for the simulator; other server types leave the
    ' message's default.
    If moHost.Settings.ServerType = APIServerType.Simulator Then
      poMessage.VirtualMachine = FingerPrint.IsVirtualMachine()
    End If

    If String.IsNullOrEmpty(poMessage.ClientIP) Then
      poMessage.ClientIP = "<unknown>"
    End If

    If String.IsNullOrEmpty(poMessage.MACAddress) Then
      poMessage.MACAddress = "<unknown>"
    End If

    ' Records a ping result for each of four named providers; these run after the fallbacks and
    ' are unguarded, so an exception here leaves this method.
    poMessage.InternetProviders.Internap = BestInternetProvider.GetPing("Internap")
    poMessage.InternetProviders.Level3 = BestInternetProvider.GetPing("Level3")
    poMessage.InternetProviders.Yipes = BestInternetProvider.GetPing("Yipes")
    poMessage.InternetProviders.ATT = BestInternetProvider.GetPing("ATT")
  End Sub

  ''' <summary>
  ''' Shows the change-password dialog for the given user, or for the master user when none is
  ''' passed, and returns the dialog's result. On an exception it shows a localised critical message
  ''' box and returns False, the function's default value.
  ''' </summary>
  Public Function ChangePassword(Optional ByVal poUser As User = Nothing) As Boolean
    Try
      Dim oUser As User
      Dim blnOK As Boolean = False

      If poUser Is Nothing Then
        oUser = MasterUser
      Else
        oUser = poUser
      End If

      If oUser IsNot Nothing Then
        Dim oChangePassword As New frmChangePassword

        blnOK = oChangePassword.Display(moHost, oUser)
        ' The dialog is disposed right after Display returns, whether or not the change succeeded.
        oChangePassword.Dispose()
        oChangePassword = Nothing

        Return blnOK
      End If
    Catch ex As Exception
      MsgBox(ResourceManager.GetResourceString(Me.GetType(), "Error occurred while changing password") & ": " & ex.ToString, MsgBoxStyle.Critical, ResourceManager.GetResourceString(Me.GetType(), "Password Change Error"))
    End Try
  End Function

  ''' <summary>
  ''' Sends a history request for the given trade date with an empty AccountID and returns whatever
  ''' Host.SendMessage reports; the reply comes back through Message and raises OrderTradeHistory.
  ''' </summary>
  Public Function RequestTradeHistory(ByVal pdTradeDate As Date) As Boolean
    Dim oOrderTradeHistoryRequest As New MsgOrderTradeHistoryRequest

    oOrderTradeHistoryRequest.AccountID = ""
    oOrderTradeHistoryRequest.TradeDate = pdTradeDate
    Return Host.SendMessage(oOrderTradeHistoryRequest, False)
  End Function
End Class
