Imports System.IO
Imports System.Configuration
Imports System.Xml
Imports DALLEDEX.APIPlus

''' <summary>
''' The rest of Core: login, the host and its data, the open windows, the user settings (workspace)
''' saved on exit and restored at start, the NewXxxWindow calls every window uses, and order
''' entry shared by the windows.
''' </summary>
Partial Public Class Core

#Region " Settings element names "
    ''' <summary>
    ''' The app name handed to APIPlus.Host.Login in Login.
    ''' </summary>
    Friend Const mcsAppName As String = "T4Screen"
    ''' <summary>
    ''' Also names the workspace auto-save file: GetAutoSaveFile(cstrUSERSETTINGS) gives
    ''' "&lt;user&gt;_" plus this value plus ".xml" in the UserSettings folder.
    ''' </summary>
    Public Const cstrUSERSETTINGS As String = UserSettingsElement
    ''' <summary>
    ''' One name serves four places: the root element of the shared settings document, the suffix of
    ''' its auto-save file, the server layout it is saved under, and the empty root
    ''' LoadSharedUserSettings builds when nothing is found.
    ''' </summary>
    Public Const cstrSHAREDSETTINGS As String = "SharedSettings"
    ''' <summary>
    ''' The element CreateUserSettings writes the main window into; the main window is never saved
    ''' under a window-kind name.
    ''' </summary>
    Public Const cstrMAIN As String = "Main"
    Public Const cstrCONTRACT As String = "Contract"
    Public Const cstrCONTRACTS As String = "Contracts"
    Public Const cstrORDERBOOK As String = "OrderBook"
    Public Const cstrALERTMANAGER As String = "AlertManager"
    Public Const cstrFILLBOOK As String = "FillBook"
    Public Const cstrALERTS As String = "Alerts"
    ''' <summary>
    ''' GetSettingsNodeName maps AccountBoard to cstrACCOUNTBOARD2, so this older name is never
    ''' produced by it.
    ''' </summary>
    Public Const cstrACCOUNTBOARD As String = "AccountBoard"
    Public Const cstrACCOUNTBOARD2 As String = "AccountBoard2"
    ''' <summary>
    ''' Likewise FirmBoard windows are written under cstrFIRMBOARD2, not this name.
    ''' </summary>
    Public Const cstrFIRMBOARD As String = "FirmBoard"
    Public Const cstrFIRMBOARD2 As String = "FirmBoard2"
    Public Const cstrMARKETHISTORY As String = "MarketHistory"
    Public Const cstrOPTIONHISTORY As String = "OptionHistory"
    Public Const cstrQUOTEBOARD As String = "QuoteBoard"
    Public Const cstrOPTIONBOARD As String = "OptionBoard"
    ''' <summary>
    ''' AdvOptionBoard windows are written under cstrOPTIONBOARDCALLPUT, so neither this name nor
    ''' cstrADVOPTIONBOARD2 comes out of GetSettingsNodeName.
    ''' </summary>
    Public Const cstrADVOPTIONBOARD As String = "AdvOptionBoard"
    Public Const cstrADVOPTIONBOARD2 As String = "AdvOptionBoard2"
    Public Const cstrOPTIONBOARDCALLPUT As String = "OptionBoardCallPut"
    Public Const cstrOPTIONSHEET As String = "OptionSheet"
    Public Const cstrOPTIONSTRATEGYSOLVER As String = "OptionStrategySolver"
    Public Const cstrOPTIONSAVEDSTRATEGY As String = "OptionSavedStrategy"
    Public Const cstrOPTIONSTRATEGYSOLVER2 As String = "OptionStrategySolver2"
    ''' <summary>
    ''' CreateUserSettings writes this element only when the ticket controller holds at least one
    ''' ticket.
    ''' </summary>
    Public Const cstrORDERTICKET As String = "OrderTicket"
    Public Const cstrOCOORDERTICKET As String = "OCOOrderTicket"
    Public Const cstrACCOUNTCONTRACT As String = "AccountContract"
    Public Const cstrACCOUNTACTIVITY As String = "AccountActivity"
    Public Const cstrCHART As String = "Chart"
    Public Const cstrMARKETPROFILE As String = "MarketProfile"
    Public Const cstrNews As String = "News"
    Public Const cstrNewsIndicatorCalendar As String = "NewsIndicatorCalendar"
    Public Const cstrWindowManagement As String = "WindowManagement"
    Public Const cstrSPREADERMANAGER As String = "SpreaderManager"
    Public Const cstrSPREADMATRIX As String = "SpreadMatrix"
    Public Const cstrFORWARDCURVES As String = "ForwardCurves"
    Public Const cstrACCOUNTREPORT As String = "AccountReport"
    Public Const cstrOPTIONSANALYZER As String = "OptionsAnalyzer"
    Public Const cstrFASTBOARD As String = "FastBoard"
    Public Const cstrMODELBUILDER As String = "ModelBuilder"
    Public Const cstrOrderDetails As String = "OrderDetails"

    ''' <summary>The element a window of that kind is saved under (the newest name where there are two).</summary>
    Public Shared Function GetSettingsNodeName(ByVal peWindow As T4ClientWindow) As String
        ' A kind with no case here returns "", and CreateUserSettings then leaves that window out
        ' of the workspace; T4ClientWindow.Undefined, the kind the OCO ticket is built with, is
        ' one such case.
        Select Case peWindow
            ' Both kinds share one element, so the element name alone can't tell a Contract window
            ' from a ContractMatrix one.
            Case T4ClientWindow.Contract, T4ClientWindow.ContractMatrix : Return cstrCONTRACT
            Case T4ClientWindow.OrderBook : Return cstrORDERBOOK
            Case T4ClientWindow.AlertManager : Return cstrALERTMANAGER
            Case T4ClientWindow.FillBook : Return cstrFILLBOOK
            Case T4ClientWindow.AccountBoard : Return cstrACCOUNTBOARD2
            Case T4ClientWindow.FirmBoard : Return cstrFIRMBOARD2
            Case T4ClientWindow.MarketHistory : Return cstrMARKETHISTORY
            Case T4ClientWindow.OptionHistory : Return cstrOPTIONHISTORY
            Case T4ClientWindow.QuoteBoard : Return cstrQUOTEBOARD
            Case T4ClientWindow.OptionBoard : Return cstrOPTIONBOARD
            Case T4ClientWindow.AdvOptionBoard : Return cstrOPTIONBOARDCALLPUT
            Case T4ClientWindow.OptionsSheet : Return cstrOPTIONSHEET
            Case T4ClientWindow.OptionStrategySolver : Return cstrOPTIONSTRATEGYSOLVER
            Case T4ClientWindow.OptionSavedStrategy : Return cstrOPTIONSAVEDSTRATEGY
            Case T4ClientWindow.OptionStrategySolver2 : Return cstrOPTIONSTRATEGYSOLVER2
            Case T4ClientWindow.AccountContract : Return cstrACCOUNTCONTRACT
            Case T4ClientWindow.AccountActivity : Return cstrACCOUNTACTIVITY
            Case T4ClientWindow.Chart : Return cstrCHART
            Case T4ClientWindow.MarketProfile : Return cstrMARKETPROFILE
            Case T4ClientWindow.News : Return cstrNews
            Case T4ClientWindow.NewsIndicatorCalendar : Return cstrNewsIndicatorCalendar
            Case T4ClientWindow.WindowManagement : Return cstrWindowManagement
            Case T4ClientWindow.SpreaderManager : Return cstrSPREADERMANAGER
            Case T4ClientWindow.SpreadMatrix : Return cstrSPREADMATRIX
            Case T4ClientWindow.ForwardCurves : Return cstrFORWARDCURVES
            Case T4ClientWindow.AccountReport : Return cstrACCOUNTREPORT
            ' PortfolioAnalyzer windows are saved under the "OptionsAnalyzer" element.
            Case T4ClientWindow.PortfolioAnalyzer : Return cstrOPTIONSANALYZER
            Case T4ClientWindow.FastBoard : Return cstrFASTBOARD
            ' ModelManagement windows are saved under "ModelBuilder".
            Case T4ClientWindow.ModelManagement : Return cstrMODELBUILDER
            Case Else : Return ""
        End Select
    End Function
#End Region

#Region " Fields, events "
    ''' <summary>
    ''' WithEvents fields: assigning them in Login attaches the Handles methods of the host events
    ''' region; while they are Nothing no handler runs.
    ''' </summary>
    Private WithEvents moHost As Host
    Private WithEvents moMarketData As MarketData
    Private WithEvents moAccounts As AccountList
    Private WithEvents moSettings As Settings.Settings
    ''' <summary>
    ''' Created with the core and never replaced; it holds the open windows and the MainForm that
    ''' CloseWindows, CreateUserSettings and NewWindow work on.
    ''' </summary>
    Private ReadOnly moForms As New Forms
    Private moAlerts As Alerts
    Private moOrderTicketControler As OrderTicketControler
    Private moAccount As Account
    Private mbDisposed As Boolean = False
    ''' <summary>
    ''' Set by BeginClosing and by Dispose; once True, BeginClosing does nothing and a model builder
    ''' request opens no window.
    ''' </summary>
    Private mbClosing As Boolean = False
    Private mblnProcessingUserSettings As Boolean = False
    ''' <summary>
    ''' The model builder's start-up settings: passed to every model builder window and read by the
    ''' market loader thread.
    ''' </summary>
    Private mnodeInitBuilderSettings As XmlNode
    Private mnodeOrderDetailsSettings As XmlNode
    Private mdtSuggestedActivationOrder As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Set once by LoadNewModelBuilderMarkets and never cleared in this code, which is what keeps
    ''' the loader to a single start.
    ''' </summary>
    Private moNewModelBuilderMarketsLoader As Threading.Thread
    Private mblnForceRightClick As Boolean = False
    ''' <summary>
    ''' Undefined until a layout is loaded; it decides where SaveAutoSharedUserSettings writes the
    ''' workspace and is stored in the workspace's Mode attribute.
    ''' </summary>
    Private meUserSettingsMode As UserSettingsType = UserSettingsType.Undefined
    ''' <summary>
    ''' Server layout names; SaveUserSettings(Form) replaces them with a non-blank name typed in its
    ''' dialog.
    ''' </summary>
    Private mstrPrimaryName As String = "Primary"
    Private mstrSecondaryName As String = "Secondary"
    ''' <summary>
    ''' Holds the full path of the last local layout file, not only its name; GetLocalName cuts it
    ''' down for the dialogs.
    ''' </summary>
    Private mstrLastLocalName As String = ""
    Private mblnDualLayout As Boolean = False
    ''' <summary>The workspace captured while the main window closes, saved on exit.</summary>
    Private moExitUserSettings As XmlDocument
    ''' <summary>
    ''' Filled under its own lock by DelayedDispose and emptied by Dispose.
    ''' </summary>
    Private ReadOnly moDelayedDispose As New List(Of IDisposable)
    ''' <summary>
    ''' Keyed by AccountID; callers only ever see copies taken under moAccountItemsLock.
    ''' </summary>
    Private ReadOnly moAccountItems As New Dictionary(Of String, AccountItem)
    Private ReadOnly moAccountItemsLock As New Object

    ''' <summary>
    ''' AccountChanged, Notification and WindowInfoChanged are raised only while the core is not
    ''' disposed.
    ''' </summary>
    Public Event AccountChanged As AccountChangedEventHandler
    Public Event AccountDetails As AccountDetailsEventHandler
    Public Event ForceQuit As ForceQuitEventHandler
    Public Event Notification As NotificationEventHandler
    Public Event SpreaderNotification As SpreaderNotificationEventHandler
    Public Event CustomTrategiesNotification As CustomTrategiesNotificationEventHandler
    Public Event SuggestActivationOrder As SuggestActivationOrderEventHandler
    Public Event WindowInfoChanged As WindowInfoChangedEventHandler
#End Region

#Region " Construction, login, disposal "
    ''' <summary>
    ''' Logs in through the host's login window to the server type of the app.config key
    ''' "ServerType". False when the user cancels or the login fails.
    ''' </summary>
    Public Function Login() As Boolean
        ' Simulator is the fallback both for a missing key and for a value that is no member name.
        Dim leServer As APIServerType = APIServerType.Simulator
        Dim lsServer As String = Trim(ConfigurationManager.AppSettings("ServerType"))
        ' TryParse ignores case, so "simulator" gives Simulator; a failed TryParse still writes
        ' into leServer, hence the explicit reset to Simulator.
        If lsServer <> "" AndAlso Not [Enum].TryParse(lsServer, True, leServer) Then
            leServer = APIServerType.Simulator
        End If
        Dim lsLicense As String = Trim(ConfigurationManager.AppSettings("AppLicense"))

        ' The option windows' settings of each series and profile go with them wherever APIPlus makes them.
        Contract.AttachSeriesConfigEx = AddressOf AttachSeriesConfigEx
        Contract.AttachProfileConfigEx = AddressOf AttachProfileConfigEx
        ' A connection keeps a log only when File > Properties' Connection Logs switch (the host's
        ' ConnectionLogsEnable) has put Log=True in its settings; the front-end writes such logs to files.
        DALLEDEX.Connections.ConnectionLogging.FileLoggingEnabled = True
        ' When this returns Nothing, Login returns False and moMarketData, moAccounts, moSettings,
        ' moAlerts and the ticket controller stay Nothing, so Settings is Nothing afterwards.
        moHost = APIPlus.Host.Login(leServer, mcsAppName, lsLicense)
        If moHost Is Nothing Then Return False
        ' The spreader serves the synthetic exchange of this login.
        T4Spreader.Spreader.InitializeSpreader(moHost, CreateBlankUserSettingsDoc().DocumentElement)

        moMarketData = moHost.MarketData
        moAccounts = moHost.AccountData.Accounts
        ' Each account already known gets an item; the first one also becomes Account and raises
        ' AccountChanged.
        For Each loAccount As Account In moAccounts
            UpdateAccountItems(loAccount)
        Next
        ' Made once logged in: the settings, alerts and tickets read the host.
        moSettings = New Settings.Settings
        moAlerts = New Alerts
        moOrderTicketControler = New OrderTicketControler
        Return True
    End Function

    ''' <summary>The series' option settings (made once), loaded from the node when one is given.</summary>
    Private Shared Sub AttachSeriesConfigEx(ByVal poContract As Contract, ByVal poSeries As ModelSeriesBase, ByVal poNode As XmlNode)
        Dim loConfig As OptionSheet.Config.SeriesConfig = Nothing
        ' An existing config on the series is reused, so a second call for the same series loads
        ' the new node into the same object instead of replacing it.
        If Not poSeries.Config.TryGetConfigEx(loConfig) Then
            loConfig = New OptionSheet.Config.SeriesConfig(poSeries.Config)
            poSeries.Config.SetConfigEx(loConfig)
        End If
        ' Without a node the config keeps its current values, which on the first call are whatever
        ' the new config starts with.
        If poNode IsNot Nothing Then loConfig.LoadSettings(poNode)
    End Sub

    ''' <summary>The profile's option settings (made once), loaded from the node when one is given.</summary>
    Private Shared Sub AttachProfileConfigEx(ByVal poContract As Contract, ByVal poProfile As VolatilityProfileBase, ByVal poNode As XmlNode)
        Dim loConfig As OptionSheet.Config.ProfileConfig = Nothing
        If Not poProfile.Config.TryGetConfigEx(loConfig) Then
            ' Unlike the series case, the profile's config is built from the profile itself rather
            ' than from its Config.
            loConfig = New OptionSheet.Config.ProfileConfig(poProfile)
            poProfile.Config.SetConfigEx(loConfig)
        End If
        If poNode IsNot Nothing Then loConfig.LoadSettings(poNode)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second Dispose returns here, so nothing is disposed twice.
        If mbDisposed Then Exit Sub
        ' mbClosing is set as well, so IsClosing reports True and late model builder requests open
        ' nothing.
        mbClosing = True
        mbDisposed = True
        Try
            ' Delayed objects go first, then the settings, then the host, all inside one Try: an
            ' exception from any Dispose is traced and every object after it is left undisposed.
            For Each loDisposable As IDisposable In moDelayedDispose
                loDisposable.Dispose()
            Next
            moDelayedDispose.Clear()
            If moSettings IsNot Nothing Then moSettings.Dispose()
            If moHost IsNot Nothing Then moHost.Dispose()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>Objects disposed with the core, once no window uses them any more.</summary>
    Public Sub DelayedDispose(ByVal poDisposable As IDisposable)
        ' Nothing is ignored rather than stored.
        If poDisposable Is Nothing Then Exit Sub
        ' The list object itself is the lock.
        SyncLock moDelayedDispose
            moDelayedDispose.Add(poDisposable)
        End SyncLock
    End Sub
#End Region

#Region " Properties "
    Public ReadOnly Property Host As Host
        Get
            Return moHost
        End Get
    End Property

    Public ReadOnly Property Settings As Settings.Settings
        Get
            Return moSettings
        End Get
    End Property

    Public ReadOnly Property Forms As Forms
        Get
            Return moForms
        End Get
    End Property

    Public ReadOnly Property Accounts As AccountList
        Get
            Return moAccounts
        End Get
    End Property

    Public ReadOnly Property FirmsUnsorted As FirmList
        Get
            ' Reads through moHost on every call, so it needs a successful Login; with moHost
            ' Nothing it throws a NullReferenceException.
            Return moHost.AccountData.Firms
        End Get
    End Property

    Public ReadOnly Property Alerts As Alerts
        Get
            Return moAlerts
        End Get
    End Property

    Public ReadOnly Property OrderTicketControler As OrderTicketControler
        Get
            Return moOrderTicketControler
        End Get
    End Property

    ''' <summary>The selected account shared by the windows; a change raises AccountChanged.</summary>
    Public Property Account As Account
        Get
            Return moAccount
        End Get
        Set(value As Account)
            ' Reference comparison: setting the same object again raises nothing, while moving
            ' from an account to Nothing does raise AccountChanged.
            If moAccount IsNot value Then
                moAccount = value
                ' After Dispose the field still changes, but no event is raised.
                If Not mbDisposed Then RaiseEvent AccountChanged()
            End If
        End Set
    End Property

    Public ReadOnly Property IsClosing As Boolean
        Get
            Return mbClosing
        End Get
    End Property

    Public ReadOnly Property ProcessingUserSettings As Boolean
        Get
            Return mblnProcessingUserSettings
        End Get
    End Property

    ''' <summary>The order-details window's settings (its grids' layout), saved with the workspace; the window writes them back when it closes.</summary>
    Public Property OrderDetailsSettings As XmlNode
        Get
            Return mnodeOrderDetailsSettings
        End Get
        Set(ByVal value As XmlNode)
            mnodeOrderDetailsSettings = value
        End Set
    End Property

    Public ReadOnly Property UserSettingsMode As UserSettingsType
        Get
            Return meUserSettingsMode
        End Get
    End Property

    Public ReadOnly Property PrimaryName As String
        Get
            Return mstrPrimaryName
        End Get
    End Property

    Public ReadOnly Property SecondaryName As String
        Get
            Return mstrSecondaryName
        End Get
    End Property

    Public ReadOnly Property LastLocalName As String
        Get
            Return mstrLastLocalName
        End Get
    End Property

    ''' <summary>Whether the user keeps two server layouts (Primary and Secondary).</summary>
    Public Property DualLayout As Boolean
        Get
            Return mblnDualLayout
        End Get
        Set(value As Boolean)
            mblnDualLayout = value
        End Set
    End Property

    ''' <summary>Orders go out as the primary user's unless the Secondary layout is loaded.</summary>
    Public ReadOnly Property IsPrimaryUser As Boolean
        Get
            ' Every mode but Secondary (Undefined, Primary, LocalFile, LocalZipFile) counts as the
            ' primary user.
            Return meUserSettingsMode <> UserSettingsType.Secondary
        End Get
    End Property

    ''' <summary>
    ''' The flag is only stored here; the two methods below set and clear it.
    ''' </summary>
    Public Function GetForceRightClick() As Boolean
        Return mblnForceRightClick
    End Function

    Public Sub SetForceRightClickOn()
        mblnForceRightClick = True
    End Sub

    Public Sub SetForceRightClickOff()
        mblnForceRightClick = False
    End Sub

    Public Sub RaiseWindowInfoChanged(ByVal sender As Object, ByVal poConfig As WindowInfoShare.WindowInfoShareConfig, ByVal poShare As WindowInfoShare.WindowInfoShare)
        If Not mbDisposed Then
            ' Packs the config and the share into one event argument for every subscriber.
            RaiseEvent WindowInfoChanged(sender, New WindowInfoShare.WindowInfoShareEventArgs(poConfig, poShare))
        End If
    End Sub
#End Region

#Region " Accounts "
    Public ReadOnly Property AccountItems As Dictionary(Of String, AccountItem)
        Get
            SyncLock moAccountItemsLock
                ' The copy is made under the lock, so callers can enumerate it while
                ' UpdateAccountItems writes; changes made to the copy never reach the core.
                Return New Dictionary(Of String, AccountItem)(moAccountItems)
            End SyncLock
        End Get
    End Property

    ''' <summary>The account groups among the account items.</summary>
    Public ReadOnly Property AccountItemsGroup As Dictionary(Of String, AccountItem)
        Get
            Return FilterAccountItems(True)
        End Get
    End Property

    ''' <summary>The accounts the server holds (every item but the groups).</summary>
    Public ReadOnly Property AccountItemsHost As Dictionary(Of String, AccountItem)
        Get
            Return FilterAccountItems(False)
        End Get
    End Property

    Private Function FilterAccountItems(ByVal pbGroups As Boolean) As Dictionary(Of String, AccountItem)
        Dim loResult As New Dictionary(Of String, AccountItem)
        SyncLock moAccountItemsLock
            For Each loPair In moAccountItems
                ' pbGroups True keeps only Group items, False keeps every other type; with three
                ' items of which one is a group, AccountItemsGroup holds 1 and AccountItemsHost
                ' holds 2.
                If (loPair.Value.Type = Account.AccountType.Group) = pbGroups Then loResult.Add(loPair.Key, loPair.Value)
            Next
        End SyncLock
        Return loResult
    End Function

    Private Sub UpdateAccountItems(ByVal poAccount As Account)
        If poAccount Is Nothing Then Exit Sub
        SyncLock moAccountItemsLock
            ' A second call with the same AccountID replaces that item instead of adding a
            ' duplicate.
            moAccountItems(poAccount.AccountID) = New AccountItem(poAccount)
        End SyncLock
        ' The first account seen becomes the selected one.
        If moAccount Is Nothing Then Me.Account = poAccount
    End Sub
#End Region

#Region " Host events "
    Private Sub OnHostLoginFailure(penReason As LoginResult) Handles moHost.LoginFailure
        ' The host event handlers only forward to the matching moHost_, moMarketData_, moAccounts_
        ' and moSettings_ methods with the same arguments.
        moHost_LoginFailure(penReason)
    End Sub

    Private Sub OnHostLoginSuccess() Handles moHost.LoginSuccess
        moHost_LoginSuccess()
    End Sub

    Private Sub OnHostNotification(psText As String, pbImportant As Boolean, psExchangeID As String, psMarketID As String) Handles moHost.Notification
        moHost_Notification(psText, pbImportant, psExchangeID, psMarketID)
    End Sub

    Private Sub OnMarketRFQ(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal psID As String, ByVal pdTime As DateTime) Handles moMarketData.MarketRFQ
        moMarketData_MarketRFQ(poMarket, penBuySell, piVolume, psID, pdTime)
    End Sub

    Private Sub OnAccountDetails(ByVal poAccount As Account) Handles moAccounts.AccountDetails
        moAccounts_AccountDetails(poAccount)
    End Sub

    Private Sub OnAccountNotify(ByVal poAccount As Account, ByVal psText As String, ByVal pbImportant As Boolean) Handles moAccounts.AccountNotify
        moAccounts_AccountNotify(poAccount, psText, pbImportant)
    End Sub

    Private Sub OnOrderUpdate(ByVal sender As Object, ByVal e As OrderUpdateEventArgs) Handles moAccounts.OrderUpdate
        moAccounts_OrderUpdate(sender, e)
    End Sub

    Private Sub OnSettingsChanged(ByVal SettingType As Settings.DefaultSettings.SettingType) Handles moSettings.SettingsChanged
        moSettings_SettingsChanged(SettingType)
    End Sub
#End Region

#Region " Chart sharing "
    ''' <summary>
    ''' Shares a chart: its settings node is saved with the user's settings on the server under
    ''' "ChartShare_" and the share id (a new one when psShareID is empty); the link names that id.
    ''' </summary>
    Public Function ShareChart(ByVal poNode As XmlNode, ByVal psShareID As String) As Task(Of ShareChartArgs)
        ' Runs on a thread-pool task, so the server save doesn't hold up the caller; the result
        ' arrives through the Task.
        Return Task.Run(Function()
                            Dim loArgs As New ShareChartArgs
                            ' In VB a Nothing string compares equal to "", so both give a new id;
                            ' the "N" format is 32 hex digits without hyphens.
                            loArgs.ShareID = If(psShareID <> "", psShareID, Guid.NewGuid().ToString("N"))
                            loArgs.OwnerID = moHost.UserData.Username
                            Dim loDoc As New XmlDocument
                            ' ImportNode deep-copies the node into the new document, because a
                            ' node can only be appended to the document that owns it; the caller's
                            ' node stays where it was.
                            loDoc.AppendChild(loDoc.ImportNode(poNode, True))
                            ' The server key is the prefix plus the id, e.g. "ChartShare_"
                            ' followed by the 32 hex digits of a new id.
                            loArgs.Sharing = moHost.UserData.MasterUser.SaveUserSettings(loDoc, "ChartShare_" & loArgs.ShareID)
                            Return loArgs
                        End Function)
    End Function
#End Region

#Region " User settings (workspace) "
    ''' <summary>The folder of the named local layouts.</summary>
    Private Function GetCacheFolder() As String
        ' A data path of "D:\Data" gives "D:\Data\Cache".
        Return moHost.GetDataPath() & "\Cache"
    End Function

    ''' <summary>The folder of the files saved automatically on exit.</summary>
    Private Function GetAutoSaveFolder() As String
        Return moHost.GetDataPath() & "\UserSettings"
    End Function

    Private Function GetAutoSaveFile(ByVal psName As String) As String
        Dim lsUser As String = If(moHost.UserData IsNot Nothing, moHost.UserData.Username, "")
        ' User "trader1" and name "SharedSettings" give
        ' "<data>\UserSettings\trader1_SharedSettings.xml"; without user data the file name starts
        ' with "_".
        Return String.Format("{0}\{1}_{2}.xml", GetAutoSaveFolder(), lsUser, psName)
    End Function

    ''' <summary>The layout name of a local settings file ("...\Cache\Name.xml" gives "Name").</summary>
    Private Shared Function GetLocalName(ByVal psFileName As String) As String
        ' Backslashes become the platform separator so the file name is split correctly anywhere;
        ' "...\Cache\Desk 1.xml" gives "Desk 1", and "" gives "".
        Return Path.GetFileNameWithoutExtension(psFileName.Replace("\"c, Path.DirectorySeparatorChar))
    End Function

    Public Sub CheckCacheFolder()
        Try
            ' CreateDirectory does nothing when the folder already exists, so this is called
            ' freely before each use.
            Directory.CreateDirectory(GetCacheFolder())
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>The names of the local layouts (files in the Cache folder, without ".xml").</summary>
    Public Function GetLocalSettingsFileNames() As String()
        Dim loNames As New List(Of String)
        Try
            ' Creating the folder first keeps GetFiles from throwing on a first run.
            CheckCacheFolder()
            For Each lsFile As String In Directory.GetFiles(GetCacheFolder(), "*.xml")
                loNames.Add(GetLocalName(lsFile))
            Next
        Catch ex As Exception
            ' A failure part way through returns the names collected so far.
            TraceException(TraceLevel.Error, ex)
        End Try
        Return loNames.ToArray()
    End Function

    ''' <summary>
    ''' Loads a workspace. Undefined (start-up) restores what the last exit saved on this machine,
    ''' else the Primary layout the server sent at login; Primary/Secondary ask the server; the
    ''' local types read the file. The windows open now are closed first, except the main window.
    ''' </summary>
    Public Sub LoadUserSettings(ByVal penType As UserSettingsType, ByVal psFileName As String, Optional ByVal poOwner As Form = Nothing)
        Dim loDoc As XmlDocument = Nothing
        Try
            Select Case penType
                ' The start-up path: no window is closed and no message is shown when nothing is
                ' found.
                Case UserSettingsType.Undefined
                    ' Shared settings that fail to load leave the workspace's windows to load still.
                    Try
                        ' Shared settings load first, so themes, views and account groups are in
                        ' place before any window is built.
                        LoadSharedUserSettings()
                    Catch ex As Exception
                        TraceException(TraceLevel.Error, ex)
                    End Try
                    ' The machine's own exit save takes priority over the server layout.
                    loDoc = ReadXmlFile(GetAutoSaveFile(cstrUSERSETTINGS))
                    If loDoc IsNot Nothing Then
                        Dim lsMode As String = GetAttribute(loDoc.DocumentElement, "Mode", "")
                        ' Restoring the Mode of the last exit makes the next exit save back to the
                        ' same place.
                        [Enum].TryParse(lsMode, meUserSettingsMode)
                        mstrLastLocalName = GetAttribute(loDoc.DocumentElement, "LocalName", "")
                    Else
                        ' Only the Primary server layout is tried here, waiting up to 5 s for the
                        ' login's settings.
                        loDoc = GetServerSettings(mstrPrimaryName)
                        If loDoc IsNot Nothing Then meUserSettingsMode = UserSettingsType.Primary
                    End If
                Case UserSettingsType.Primary
                    ' Blocks for up to 10 s while the server answers.
                    loDoc = RequestServerSettings(mstrPrimaryName)
                Case UserSettingsType.Secondary
                    loDoc = RequestServerSettings(mstrSecondaryName)
                Case UserSettingsType.LocalFile
                    loDoc = ReadXmlFile(psFileName)
                    ' The full path is stored, so the exit save can write back to the same file.
                    If loDoc IsNot Nothing Then mstrLastLocalName = psFileName
                Case UserSettingsType.LocalZipFile
                    ' Zip files do their own closing and processing, so nothing below runs for
                    ' them.
                    LoadZipFileSettings(psFileName)
                    Exit Sub
            End Select

            ' Explicit loads close the open windows and report a missing layout; the start-up path
            ' does neither.
            If penType <> UserSettingsType.Undefined Then
                If loDoc Is Nothing Then
                    MsgBox(GetResourceString(GetType(Core), "No user settings were found."), MsgBoxStyle.Information, GetResourceString(GetType(Core), "Load User Settings"))
                    ' Returning before CloseWindows keeps the current workspace intact when no
                    ' layout was found.
                    Exit Sub
                End If
                ' The mode changes only once a document was actually found.
                meUserSettingsMode = penType
                CloseWindows()
            End If

            ' Without saved settings an empty workspace still builds the main window and enables it.
            ProcessUserSettings(If(loDoc, CreateBlankUserSettingsDoc()).DocumentElement)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        ' Without any settings the main window still has to exist.
        If moForms.MainForm Is Nothing Then NewMainWindow(Nothing)
    End Sub

    ''' <summary>Loads the first .xml entry of a zip file of user settings.</summary>
    Public Sub LoadZipFileSettings(ByVal psFileName As String)
        Try
            ' Using closes the archive even when Exit Sub leaves the loop early.
            Using loArchive = Compression.ZipFile.OpenRead(psFileName)
                For Each loEntry In loArchive.Entries
                    ' The match ignores case, so "Layout.XML" counts; entries are checked in
                    ' archive order and only the first match is loaded.
                    If loEntry.Name.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then
                        Dim loDoc As New XmlDocument
                        Using loStream = loEntry.Open()
                            loDoc.Load(loStream)
                        End Using
                        ' Windows close only after the XML parsed, so an unreadable entry leaves
                        ' the current workspace open.
                        CloseWindows()
                        ' mstrLastLocalName is not changed here, and on exit this mode falls into
                        ' the Primary branch of SaveAutoSharedUserSettings.
                        meUserSettingsMode = UserSettingsType.LocalZipFile
                        ProcessUserSettings(loDoc.DocumentElement)
                        Exit Sub
                    End If
                Next
            End Using
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>Asks the server for another user's Primary layout and loads it when it arrives.</summary>
    Public Sub RequestExUserSettings(ByVal psUserName As String)
        ' meUserSettingsMode is left as it was, so the exit save goes wherever the previous mode
        ' points.
        Dim loDoc As XmlDocument = RequestServerSettings(mstrPrimaryName, psUserName)
        ' Nothing (no answer within 10 s) closes no window.
        If loDoc IsNot Nothing Then
            CloseWindows()
            ProcessUserSettings(loDoc.DocumentElement)
        End If
    End Sub

    ''' <summary>Closes every window but the main one before another workspace is loaded.</summary>
    Private Sub CloseWindows()
        ' A copy taken through ArrayList is iterated, so the loop doesn't enumerate moForms itself
        ' while windows close.
        For Each loForm As frmCore In New ArrayList(moForms).ToArray()
            ' The main window stays open while the new workspace loads into it.
            If loForm IsNot moForms.MainForm Then loForm.Close()
        Next
    End Sub

    Private Function ReadXmlFile(ByVal psFileName As String) As XmlDocument
        Try
            ' An empty name or a missing file returns Nothing without a trace; only an unreadable
            ' or malformed file is traced.
            If psFileName <> "" AndAlso File.Exists(psFileName) Then
                Dim loDoc As New XmlDocument
                loDoc.Load(psFileName)
                Return loDoc
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>A layout the server sent with the login (waits up to 5 s for it).</summary>
    Private Function GetServerSettings(ByVal psName As String) As XmlDocument
        Dim loUser As User = moHost.UserData.MasterUser
        Dim ldtUntil As DateTime = DateTime.Now.AddSeconds(5)
        ' Polls every 50 ms without pumping messages, so the calling thread is held for up to 5 s.
        While Not loUser.InitialSettingsReceived AndAlso DateTime.Now < ldtUntil
            Threading.Thread.Sleep(50)
        End While
        ' Called after a timeout too, returning whatever the user object holds for that name at
        ' that point.
        Return loUser.GetInitialSettings(psName)
    End Function

    ''' <summary>Requests a layout file from the server and waits up to 10 s for the answer.</summary>
    Private Function RequestServerSettings(ByVal psName As String, Optional ByVal psUserName As String = "") As XmlDocument
        Dim loUser As User = moHost.UserData.MasterUser
        Dim loResult As XmlDocument = Nothing
        Dim loDone As New Threading.ManualResetEvent(False)
        ' The handler sees every settings answer and matches it by layout name only; the first
        ' answer holding psName completes the wait.
        Dim loHandler As User.UserSettingsEventHandler =
            Sub(poUser As User, poSettings As Dictionary(Of String, XmlDocument), psUsername2 As String)
                Dim loDoc As XmlDocument = Nothing
                If poSettings.TryGetValue(psName, loDoc) Then
                    loResult = loDoc
                    loDone.Set()
                End If
            End Sub
        ' Attached before the request is sent, so an answer that arrives at once is not missed.
        AddHandler loUser.UserSettings, loHandler
        Try
            loUser.RequestUserSettings(psName, psUserName)
            Dim ldtUntil As DateTime = DateTime.Now.AddSeconds(10)
            ' Waits in 50 ms slices, up to about 200 of them, and DoEvents between slices keeps
            ' the window painting and lets other queued messages run during the wait.
            While Not loDone.WaitOne(50) AndAlso DateTime.Now < ldtUntil
                Application.DoEvents()
            End While
        Finally
            ' Removed in Finally, so an answer arriving after the timeout no longer writes
            ' loResult.
            RemoveHandler loUser.UserSettings, loHandler
        End Try
        ' Nothing on a timeout; LoadUserSettings then shows its "No user settings were found."
        ' message.
        Return loResult
    End Function

    ''' <summary>The shared settings (themes, views, account groups, the spreader's strategies, the charts' custom study scripts): saved locally and on the server.</summary>
    Private Sub LoadSharedUserSettings()
        Dim loDoc As XmlDocument = ReadXmlFile(GetAutoSaveFile(cstrSHAREDSETTINGS))
        ' The local file is tried first, the server's login settings second.
        If loDoc Is Nothing Then loDoc = GetServerSettings(cstrSHAREDSETTINGS)
        ' With neither found, an empty SharedSettings element is used so each loader below still
        ' runs.
        Dim loNode As XmlNode = If(loDoc IsNot Nothing, loDoc.DocumentElement, New XmlDocument().CreateElement(cstrSHAREDSETTINGS))
        T4Screen2.Settings.SharedSettingsHost.Instance.LoadSettings(loNode)
        ' The spreader, already initialised in Login with a blank node, is initialised again with
        ' the loaded settings.
        T4Spreader.Spreader.InitializeSpreader(moHost, loNode, False)
        T4Chart.Scripting.ScriptRegistry.Instance.LoadFromXML(loNode)
        If loNode IsNot Nothing Then
            ' Account groups are read from the "AGL" child of the shared settings.
            Dim loGroups As XmlNode = loNode.SelectSingleNode("AGL")
            If loGroups IsNot Nothing Then moAccounts.GroupsFromXML(loGroups)
        End If
    End Sub

    ''' <summary>The whole workspace: settings sections, the main window, every open window.</summary>
    Public Function CreateUserSettings() As XmlDocument
        Dim loDoc As XmlDocument = CreateBlankUserSettingsDoc()
        Dim loRoot As XmlNode = loDoc.DocumentElement
        ' Mode and LocalName are what LoadUserSettings reads back at start-up to restore where the
        ' workspace came from.
        SaveAttribute(loRoot, "Mode", meUserSettingsMode.ToString)
        SaveAttribute(loRoot, "LocalName", mstrLastLocalName)
        ' Settings sections are written before any window element.
        moSettings.SaveSettings(loRoot)

        If moForms.MainForm IsNot Nothing Then
            Dim loMain As XmlNode = loDoc.CreateElement(cstrMAIN)
            moForms.MainForm.SaveSettings(loMain)
            loRoot.AppendChild(loMain)
        End If
        ' Bottom of the stack first, so the restore activates the top window last.
        Dim loForms As Object() = New ArrayList(moForms).ToArray()
        ' With windows [A, B, C] in moForms, C is written first and A last.
        For liIndex As Integer = loForms.Length - 1 To 0 Step -1
            Dim loForm As frmCore = TryCast(loForms(liIndex), frmCore)
            ' Disposed windows and the main window (already written under Main) are skipped.
            If loForm Is Nothing OrElse loForm.IsDisposed OrElse loForm Is moForms.MainForm Then Continue For
            Dim lsName As String = GetSettingsNodeName(loForm.ClientWindow)
            ' Kinds for which GetSettingsNodeName has no element are left out of the workspace.
            If lsName = "" Then Continue For
            ' The node is appended only after the window saved into it, so a window that throws
            ' leaves no element and the rest are still saved.
            Try
                Dim loNode As XmlNode = loDoc.CreateElement(lsName)
                loForm.SaveSettings(loNode)
                loRoot.AppendChild(loNode)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        Next
        If moAlerts IsNot Nothing Then
            Dim loNode As XmlNode = loDoc.CreateElement(cstrALERTS)
            moAlerts.SaveSettings(loNode)
            loRoot.AppendChild(loNode)
        End If
        ' With no tickets held no OrderTicket element is written.
        If moOrderTicketControler IsNot Nothing AndAlso moOrderTicketControler.Count > 0 Then
            Dim loNode As XmlNode = loDoc.CreateElement(cstrORDERTICKET)
            moOrderTicketControler.SaveSettings(loNode)
            loRoot.AppendChild(loNode)
        End If
        If mnodeOrderDetailsSettings IsNot Nothing Then
            ' Imported because the stored node belongs to another document; it is appended under
            ' its own element name.
            loRoot.AppendChild(loDoc.ImportNode(mnodeOrderDetailsSettings, True))
        End If
        Return loDoc
    End Function

    Private Function CreateSharedUserSettings() As XmlDocument
        Dim loDoc As XmlDocument = CreateBlankUserSettingsDoc()
        Dim loRoot As XmlNode = loDoc.CreateElement(cstrSHAREDSETTINGS)
        ' The blank root is swapped for SharedSettings, so the saved file's DocumentElement is the
        ' node LoadSharedUserSettings hands to its loaders.
        loDoc.ReplaceChild(loRoot, loDoc.DocumentElement)
        T4Screen2.Settings.SharedSettingsHost.Instance.SaveSettings(loRoot)
        moAccounts.SaveSettings(loRoot)
        T4Spreader.Spreader.SaveSpreaderSettings(loRoot)
        T4Chart.Scripting.ScriptRegistry.Instance.SaveToXML(loRoot, False)
        Return loDoc
    End Function

    ''' <summary>
    ''' Called while the main window closes, before the other windows go: keeps the workspace for
    ''' SaveAutoSharedUserSettings.
    ''' </summary>
    Public Sub BeginClosing()
        ' A second call, or a call after Dispose, returns here and keeps the snapshot of the first
        ' call.
        If mbClosing Then Exit Sub
        Try
            ' Taken while the windows are still open; if it throws, the field stays Nothing and
            ' SaveAutoSharedUserSettings builds the workspace itself.
            moExitUserSettings = CreateUserSettings()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        ' Set even when the snapshot failed, so closing goes ahead.
        mbClosing = True
    End Sub

    ''' <summary>
    ''' Saves on exit: the workspace to this machine and to where it was loaded from (the server
    ''' layout or the local file), and the shared settings to this machine and the server.
    ''' </summary>
    Public Sub SaveAutoSharedUserSettings()
        ' Without a host (failed login) nothing at all is saved.
        If moHost Is Nothing Then Exit Sub
        Try
            ' The snapshot from BeginClosing is preferred over a workspace built now.
            Dim loDoc As XmlDocument = If(moExitUserSettings, CreateUserSettings())
            Directory.CreateDirectory(GetAutoSaveFolder())
            ' The local auto-save is written in every mode, before the mode-specific save.
            loDoc.Save(GetAutoSaveFile(cstrUSERSETTINGS))
            Select Case meUserSettingsMode
                Case UserSettingsType.Secondary
                    moHost.UserData.MasterUser.SaveUserSettings(loDoc, mstrSecondaryName)
                Case UserSettingsType.LocalFile
                    ' LocalFile with an empty name writes only the auto-save file.
                    If mstrLastLocalName <> "" Then loDoc.Save(mstrLastLocalName)
                ' Undefined, Primary and LocalZipFile all save to the Primary server layout.
                Case Else
                    moHost.UserData.MasterUser.SaveUserSettings(loDoc, mstrPrimaryName)
            End Select
            ' Last in the Try, so an exception in any earlier save skips the shared settings.
            SaveSharedUserSettings()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    Private Sub SaveSharedUserSettings()
        Dim loShared As XmlDocument = CreateSharedUserSettings()
        Directory.CreateDirectory(GetAutoSaveFolder())
        loShared.Save(GetAutoSaveFile(cstrSHAREDSETTINGS))
        ' The local copy is always written; the server copy only while the host is connected.
        If moHost.IsConnected Then moHost.UserData.MasterUser.SaveUserSettings(loShared, cstrSHAREDSETTINGS)
    End Sub

    ''' <summary>
    ''' Saves a part of the shared settings (account groups, scripts, spreader) at once; the shared
    ''' file holds them all, so the whole file is written.
    ''' </summary>
    Public Sub SaveUserSettings(ByVal penType As SharedUserSettingsType, ByVal pbAuto As Boolean)
        Try
            ' Every call writes the whole shared file, whichever part changed.
            SaveSharedUserSettings()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>Asks where to save (Primary, Secondary, a local file) and saves the workspace there.</summary>
    Public Sub SaveUserSettings(ByVal poOwner As Form)
        Dim lfrm As New frmUserSettings
        ' The dialog is given the last local layout's name without its folder.
        Dim leType As UserSettingsType = lfrm.DisplaySave(poOwner, mstrPrimaryName, mstrSecondaryName, GetLocalName(mstrLastLocalName))
        Select Case leType
            Case UserSettingsType.Primary
                ' A blank or whitespace-only name keeps the previous Primary name.
                mstrPrimaryName = If(Trim(lfrm.PrimaryName) = "", mstrPrimaryName, Trim(lfrm.PrimaryName))
                meUserSettingsMode = leType
                moHost.UserData.MasterUser.SaveUserSettings(CreateUserSettings(), mstrPrimaryName)
            Case UserSettingsType.Secondary
                mstrSecondaryName = If(Trim(lfrm.SecondaryName) = "", mstrSecondaryName, Trim(lfrm.SecondaryName))
                meUserSettingsMode = leType
                ' Saving a Secondary layout marks the user as keeping two layouts.
                mblnDualLayout = True
                moHost.UserData.MasterUser.SaveUserSettings(CreateUserSettings(), mstrSecondaryName)
            Case UserSettingsType.LocalFile
                ' A blank local name saves nothing and leaves the mode unchanged.
                If Trim(lfrm.LocalFileName) <> "" Then
                    CheckCacheFolder()
                    SaveLocalUserSettings(lfrm.LocalFileName)
                End If
        End Select
        ' For any other answer of the dialog nothing is saved, and the dialog is released either
        ' way.
        lfrm.Dispose()
    End Sub

    ''' <summary>Asks which layout to load (Primary, Secondary, a local one) and loads it.</summary>
    Public Sub LoadUserSettings(ByVal poOwner As Form)
        Dim lfrm As New frmUserSettings
        Dim lsLast As String = GetLocalName(mstrLastLocalName)
        Dim leType As UserSettingsType = lfrm.DisplayLoad(poOwner, GetResourceString(GetType(Core), "Load User Settings"), lsLast, GetLocalSettingsFileNames())
        Dim lsFile As String = ""
        ' A file name is taken only for a local layout; the server layouts need none.
        If leType = UserSettingsType.LocalFile Then lsFile = lfrm.LocalFileName
        ' The dialog is released before loading, so it is gone before the windows close.
        lfrm.Dispose()
        ' Undefined means nothing was chosen; passing it on would run the start-up path, so it is
        ' skipped.
        If leType <> UserSettingsType.Undefined Then LoadUserSettings(leType, lsFile, poOwner)
    End Sub

    Public Sub SaveLocalUserSettings(ByVal psFileName As String)
        Try
            ' Name and mode are set before writing, so they stay changed even when the write
            ' fails.
            mstrLastLocalName = psFileName
            meUserSettingsMode = UserSettingsType.LocalFile
            ' The path is used as given, so its folder has to exist for Save to succeed.
            CreateUserSettings().Save(psFileName)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>Deletes the files matching the pattern in the folder; errors go to the owner window.</summary>
    Public Sub DeleteFiles(ByVal psFolder As String, ByVal psPattern As String, ByVal poOwner As Form)
        Try
            If Directory.Exists(psFolder) Then
                For Each lsFile As String In Directory.GetFiles(psFolder, psPattern)
                    Try
                        ' An IOException on one file (such as a file in use) is logged as a
                        ' warning and the loop goes on.
                        File.Delete(lsFile)
                    Catch ex As IOException
                        Trace.WriteLine("Core::DeleteFiles " & lsFile & " " & ex.Message, "Warning")
                    End Try
                Next
            End If
        Catch ex As Exception
            ' Other exceptions, such as UnauthorizedAccessException, which is not an IOException,
            ' end the whole loop; the message box appears only when an owner was given.
            TraceException(TraceLevel.Error, ex)
            If poOwner IsNot Nothing Then MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>Deletes the cached data, the saved settings and the trace logs after asking.</summary>
    Public Sub DeleteFiles(ByVal poOwner As Form)
        ' Any answer but Yes deletes nothing.
        If MsgBox(GetResourceString(GetType(Core), "Delete the cached data, saved settings and logs on this computer?"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Exit Sub
        ' Everything in Cache goes, but only the .xml files of UserSettings and the .zip files of
        ' Support.
        DeleteFiles(GetCacheFolder(), "*.*", poOwner)
        DeleteFiles(GetAutoSaveFolder(), "*.xml", poOwner)
        DeleteFiles(moHost.GetDataPath() & "\Support", "*.zip", poOwner)
    End Sub

    Public Sub ShowHelp()
        Try
            ' UseShellExecute True lets the shell open the address in the default browser instead
            ' of trying to start it as a program.
            Process.Start(New ProcessStartInfo("https://wiki.example/T4%20Client%20FAQ.ashx") With {.UseShellExecute = True})
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub
#End Region

#Region " Windows "
    Private Sub NewWindow(ByVal poParams As WindowStartupParams, Optional ByVal pbSingleInstance As Boolean = False)
        ' Called off the UI thread, the work is queued on the main form's thread and this returns
        ' before the window exists; with no main form yet it runs on the calling thread.
        If moForms.MainForm IsNot Nothing AndAlso moForms.MainForm.InvokeRequired Then
            moForms.MainForm.BeginInvoke(New Action(Of WindowStartupParams, Boolean)(AddressOf moForms.NewWindow), poParams, pbSingleInstance)
        Else
            moForms.NewWindow(poParams, pbSingleInstance)
        End If
    End Sub

    Public Sub NewWindow(ByVal peWindow As T4ClientWindow, ByVal poContract As Contract, ByVal psMarketID As String, ByVal poSettings As XmlNode, ByVal poAccount As Account)
        Dim loParams As New WindowStartupParams(peWindow, poSettings, poContract, poAccount)
        ' A Nothing market id becomes "".
        loParams.MarketID = If(psMarketID, "")
        NewWindow(loParams)
    End Sub

    Private Sub NewMainWindow(ByVal poSettings As XmlNode)
        Dim lfrm As New frmMain
        ' MainForm is set before LoadNewSettings, so code reached from the settings load already
        ' finds the main form.
        moForms.MainForm = lfrm
        lfrm.LoadNewSettings(poSettings)
        ' Its handle now, before Application.Run shows it: the restore invokes on it at once (a saved order ticket).
        Dim lhWnd As IntPtr = lfrm.Handle
    End Sub

    Private Sub NewWindowManager(ByVal poSettings As XmlNode)
        ' Single instance: only one window manager is kept.
        NewWindow(New WindowStartupParams(T4ClientWindow.WindowManagement, poSettings), True)
    End Sub

    Private Sub NewSpreaderManager(ByVal poSettings As XmlNode)
        NewWindow(New WindowStartupParams(T4ClientWindow.SpreaderManager, poSettings), True)
    End Sub

    Public Sub NewContractWindow(ByVal poSettings As XmlNode, ByVal poContract As Contract, Optional ByVal psMarketID As String = "", Optional ByVal psAccountID As String = "", Optional ByVal piVolume As Integer? = Nothing, Optional ByVal psExpiryMonth As String = "")
        Dim loParams As New WindowStartupParams(T4ClientWindow.Contract, poContract, poSettings)
        loParams.MarketID = If(psMarketID, "")
        loParams.AccountID = If(psAccountID, "")
        ' The volume is passed through as given, including Nothing.
        loParams.VolumeOverride = piVolume
        loParams.ExpiryMonth = If(psExpiryMonth, "")
        NewWindow(loParams)
    End Sub

    Public Sub NewChartWindow(ByVal poSettings As XmlNode, ByVal poContract As Contract, ByVal psMarketID As String)
        Dim loParams As New WindowStartupParams(T4ClientWindow.Chart, poContract, poSettings)
        loParams.MarketID = If(psMarketID, "")
        NewWindow(loParams)
    End Sub

    Public Sub NewMarketProfileWindow(ByVal poSettings As XmlNode, ByVal poContract As Contract, ByVal psMarketID As String)
        Dim loParams As New WindowStartupParams(T4ClientWindow.MarketProfile, poContract, poSettings)
        loParams.MarketID = If(psMarketID, "")
        NewWindow(loParams)
    End Sub

    Public Sub NewMarketHistoryWindow(ByVal poSettings As XmlNode, ByVal poContract As Contract, ByVal psMarketID As String)
        Dim loParams As New WindowStartupParams(T4ClientWindow.MarketHistory, poContract, poSettings)
        loParams.MarketID = If(psMarketID, "")
        NewWindow(loParams)
    End Sub

    Public Sub NewSpreadMatrixWindow(ByVal poSettings As XmlNode, ByVal poContract As Contract, ByVal psMarketID As String)
        Dim loParams As New WindowStartupParams(T4ClientWindow.SpreadMatrix, poContract, poSettings)
        loParams.MarketID = If(psMarketID, "")
        NewWindow(loParams)
    End Sub

    Public Sub NewForwardCurvesWindow(ByVal poSettings As XmlNode, ByVal poContract As Contract, ByVal psMarketID As String)
        Dim loParams As New WindowStartupParams(T4ClientWindow.ForwardCurves, poContract, poSettings)
        loParams.MarketID = If(psMarketID, "")
        NewWindow(loParams)
    End Sub

    Public Sub NewOptionBoardWindow(ByVal poSettings As XmlNode, ByVal poContract As Contract)
        NewWindow(New WindowStartupParams(T4ClientWindow.OptionBoard, poContract, poSettings))
    End Sub

    ''' <summary>The call/put board, on the expiry given (the tab name when no expiry is given).</summary>
    Public Sub NewAdvancedOptionBoardWindow(ByVal poSettings As XmlNode, ByVal poContract As Contract, ByVal psTab As String, Optional ByVal psExpiry As String = "")
        Dim loParams As New WindowStartupParams(T4ClientWindow.AdvOptionBoard, poContract, poSettings)
        ' psExpiry "" with psTab "Mar" gives "Mar"; psExpiry "Jun" wins over any tab; both Nothing
        ' give "".
        loParams.ExpiryMonth = If(String.IsNullOrEmpty(psExpiry), If(psTab, ""), psExpiry)
        NewWindow(loParams)
    End Sub

    Public Sub NewOptionHistoryWindow(ByVal poSettings As XmlNode, Optional ByVal poContract As Contract = Nothing, Optional ByVal psTab As String = "")
        Dim loParams As New WindowStartupParams(T4ClientWindow.OptionHistory, poContract, poSettings)
        loParams.ExpiryMonth = If(psTab, "")
        ' The history window reads its contracts from ContractList.
        If poContract IsNot Nothing Then loParams.ContractList = New List(Of Contract) From {poContract}
        NewWindow(loParams)
    End Sub

    Public Sub NewFastBoardWindow(ByVal poSettings As XmlNode, ByVal poContract As Contract)
        NewWindow(New WindowStartupParams(T4ClientWindow.FastBoard, poContract, poSettings))
    End Sub

    Public Sub NewOptionSheetWindow(ByVal poSettings As XmlNode, Optional ByVal poExpiries As List(Of ContractExpiry) = Nothing)
        Dim loParams As New WindowStartupParams(T4ClientWindow.OptionsSheet, poSettings)
        ' Nothing is passed through as given.
        loParams.ContractExpiryList = poExpiries
        NewWindow(loParams)
    End Sub

    Public Sub NewQuoteBoardWindow(ByVal poSettings As XmlNode)
        NewWindow(New WindowStartupParams(T4ClientWindow.QuoteBoard, poSettings))
    End Sub

    Public Sub NewQuoteBoardWindow(ByVal poMarkets As List(Of Market), ByVal poSettings As XmlNode)
        NewWindow(New WindowStartupParams(T4ClientWindow.QuoteBoard, poMarkets, poSettings))
    End Sub

    Public Sub NewQuoteBoardWindow(ByVal poMarkets As List(Of Market), ByVal psAccountID As String, ByVal poSettings As XmlNode)
        Dim loParams As New WindowStartupParams(T4ClientWindow.QuoteBoard, poMarkets, poSettings)
        loParams.AccountID = If(psAccountID, "")
        NewWindow(loParams)
    End Sub

    Public Sub NewOrderbookWindow(ByVal poSettings As XmlNode, ByVal psAccountID As String, ByVal peView As OrderBook.OrderBookGrid.OrderViewType)
        ' A Nothing account id becomes "".
        NewWindow(New WindowStartupParams(T4ClientWindow.OrderBook, poSettings, If(psAccountID, ""), peView))
    End Sub

    Public Sub NewOrderbookWindow(ByVal poSettings As XmlNode, ByVal psAccountID As String, ByVal psMarketID As String, ByVal peView As OrderBook.OrderBookGrid.OrderViewType)
        Dim loParams As New WindowStartupParams(T4ClientWindow.OrderBook, poSettings, If(psAccountID, ""), peView)
        loParams.MarketID = If(psMarketID, "")
        NewWindow(loParams)
    End Sub

    Public Sub NewFillbookWindow(ByVal poSettings As XmlNode, ByVal psAccountID As String)
        NewWindow(New WindowStartupParams(T4ClientWindow.FillBook, poSettings, If(psAccountID, "")))
    End Sub

    Public Sub NewAccountBoardWindow(ByVal poSettings As XmlNode, ByVal peView As AccountBoard.Definitions.AccountViewType)
        NewWindow(New WindowStartupParams(T4ClientWindow.AccountBoard, poSettings, peView))
    End Sub

    Public Sub NewFirmBoardWindow(ByVal poSettings As XmlNode, ByVal peView As Definitions.FirmViewType)
        NewWindow(New WindowStartupParams(T4ClientWindow.FirmBoard, poSettings, peView))
    End Sub

    Public Sub NewAccountContractWindow(ByVal poSettings As XmlNode, ByVal poContract As Contract, ByVal poAccount As Account)
        NewWindow(New WindowStartupParams(T4ClientWindow.AccountContract, poSettings, poContract, poAccount))
    End Sub

    Public Sub NewAccountActivityWindow(ByVal poSettings As XmlNode, ByVal poAccount As Account, ByVal peView As AccountActivity.AccountActivityGrid.ActivityViewType)
        NewWindow(New WindowStartupParams(T4ClientWindow.AccountActivity, poSettings, poAccount, peView))
    End Sub

    Public Sub NewAccountReport(ByVal poSettings As XmlNode, ByVal poAccount As Account)
        NewWindow(New WindowStartupParams(T4ClientWindow.AccountReport, poSettings, poAccount))
    End Sub

    Public Sub NewPortfolioAnalyzerWindow(ByVal poSettings As XmlNode, ByVal poAccount As Account)
        NewWindow(New WindowStartupParams(T4ClientWindow.PortfolioAnalyzer, poSettings, poAccount))
    End Sub

    Public Sub NewAlertManagerWindow(ByVal poSettings As XmlNode)
        NewWindow(New WindowStartupParams(T4ClientWindow.AlertManager, poSettings), True)
    End Sub

    Public Sub NewNewsWindow(ByVal poSettings As XmlNode)
        NewWindow(New WindowStartupParams(T4ClientWindow.News, poSettings))
    End Sub

    Public Sub NewNewsIndicatorCalendarWindow(ByVal poSettings As XmlNode)
        NewWindow(New WindowStartupParams(T4ClientWindow.NewsIndicatorCalendar, poSettings))
    End Sub

    Public Sub NewOptionSavedStrategyWindow(ByVal poSettings As XmlNode)
        NewWindow(New WindowStartupParams(T4ClientWindow.OptionSavedStrategy, poSettings), True)
    End Sub

    Public Sub NewOptionStrategySolver2(ByVal poSettings As XmlNode)
        NewWindow(New WindowStartupParams(T4ClientWindow.OptionStrategySolver2, poSettings))
    End Sub

    ''' <summary>The model builder is one window: a second request shows it on the new contract.</summary>
    Public Sub NewModelBuilder(ByVal poContract As Contract, ByVal piExpiryDate As Integer?, ByVal peProfileUse As ProfileUseType)
        ' Single instance, so a second request goes to the one model builder window.
        NewWindow(New WindowStartupParams(T4ClientWindow.ModelManagement, poContract, piExpiryDate, peProfileUse, mnodeInitBuilderSettings), True)
    End Sub

    ''' <summary>Starts the loader of the markets the model builder works on (once).</summary>
    Private Sub LoadNewModelBuilderMarkets()
        ' The field is never cleared, so even after the thread has finished a second call does
        ' nothing.
        If moNewModelBuilderMarketsLoader IsNot Nothing Then Exit Sub
        moNewModelBuilderMarketsLoader = New Threading.Thread(
            Sub()
                Try
                    ' With no start-up settings the thread ends at once.
                    If mnodeInitBuilderSettings IsNot Nothing Then PreLoadMarkets(mnodeInitBuilderSettings)
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex)
                End Try
            End Sub) With {.IsBackground = True, .Name = "ModelBuilderMarketsLoader"}
        ' The thread is a background thread, so it doesn't keep the process alive at exit.
        moNewModelBuilderMarketsLoader.Start()
    End Sub

    Public Sub NewOrderDialog(ByVal poOrderSubmit As OrderSubmit, Optional ByVal pbForceNew As Boolean = False)
        moOrderTicketControler.NewOrderDialog(poOrderSubmit, pbForceNew)
    End Sub

    ''' <summary>Linked orders (OCO, AutoOCO) are revised in the OCO ticket with the orders linked to them; others in the order ticket.</summary>
    Public Sub ReviseOrderDialog(ByVal poOrderRevise As OrderRevise)
        ' Only the first order's OrderLink decides, and the whole revise goes to one ticket.
        If poOrderRevise IsNot Nothing AndAlso poOrderRevise.Count > 0 AndAlso poOrderRevise(0).Order.OrderLink <> OrderLink.None AndAlso
            moOCOOrderTicket IsNot Nothing AndAlso Not moOCOOrderTicket.IsDisposed Then
            moOCOOrderTicket.ReviseOrder(poOrderRevise)
            Return
        End If
        ' Linked orders also land here when no OCO ticket is open.
        moOrderTicketControler.ReviseOrderDialog(poOrderRevise)
    End Sub

    Public Function TryCenterTicketsIfOffScreen() As Boolean
        Return moOrderTicketControler.TryCenterIfOffScreen()
    End Function

    ''' <summary>Print Screen in any window copies that window's image to the clipboard.</summary>
    Private Sub InitPrintScreen()
        HotKeyController.PrintScreenEnabled = True
    End Sub

    Private moOCOOrderTicket As frmOCOOrderTicket

    Private Sub InitOCOOrderTicket(ByVal peMode As OrderTicketMode, ByVal peOrderLink As OrderLink, ByVal pbShow As Boolean, ByVal poSettings As XmlNode)
        Try
            ' The OCO ticket is made once and reused; poSettings only counts when it is built.
            If moOCOOrderTicket Is Nothing OrElse moOCOOrderTicket.IsDisposed Then
                moOCOOrderTicket = New frmOCOOrderTicket(New WindowStartupParams(T4ClientWindow.Undefined, poSettings))
            End If
            ' Reset on every call with the mode and link, owned by the main form.
            moOCOOrderTicket.Reset(peMode, peOrderLink, moForms.MainForm)
            If pbShow Then moOCOOrderTicket.Show()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    Private moOptionStrategySolver As OptionStrategySolver.frmOptionStrategySolver
    Private mnodeOptionStrategySolver As XmlNode

    Private Sub InitOptionStrategySolver(ByVal pbShow As Boolean, ByVal poSettings As XmlNode)
        ' Stored for a later creation; a solver already open keeps its own settings.
        mnodeOptionStrategySolver = poSettings
        If pbShow Then OptionStrategySolverShow(True)
    End Sub

    ''' <summary>The one strategy solver window, made on first use.</summary>
    Private Function GetOptionStrategySolver() As OptionStrategySolver.frmOptionStrategySolver
        ' Rebuilt from the stored node after it was closed and disposed.
        If moOptionStrategySolver Is Nothing OrElse moOptionStrategySolver.IsDisposed Then
            moOptionStrategySolver = New OptionStrategySolver.frmOptionStrategySolver(New WindowStartupParams(T4ClientWindow.OptionStrategySolver, mnodeOptionStrategySolver))
        End If
        Return moOptionStrategySolver
    End Function

    Public Sub OptionStrategySolverShow(ByVal pbActivate As Boolean)
        Dim lfrm = GetOptionStrategySolver()
        lfrm.Show()
        ' Activated only when asked; otherwise it is just shown.
        If pbActivate Then lfrm.ActivateWindow(True)
    End Sub

    Public Sub OptionStrategySolverDialog(ByVal poMarket As Market)
        OptionStrategySolverAddStrategyItem(OptionStrategies.StrategyItem.FromMarket(poMarket))
    End Sub

    Friend Sub OptionStrategySolverAddStrategyItem(ByVal poItem As OptionStrategies.StrategyItem)
        Dim lfrm = GetOptionStrategySolver()
        ' The item is added before the window is shown and activated.
        lfrm.AddStrategyItem(poItem)
        OptionStrategySolverShow(True)
    End Sub

    ''' <summary>An option (pressed on a sheet) added to the one strategy solver as a leg on the side given.</summary>
    Friend Sub OptionStrategySolverAddLeg(ByVal poMarket As Market, ByVal peBuySell As BuySell)
        GetOptionStrategySolver().AddLeg(poMarket, Nothing, "", peBuySell)
        OptionStrategySolverShow(True)
    End Sub
#End Region

#Region " Menu items "
    Public Sub SetupChartMenuitem(ByVal poItem As ToolStripItem)
        ' Visible with either charting role.
        poItem.Visible = moHost.UserData.InRoleCharting OrElse moHost.UserData.InRoleBasicCharting
    End Sub

    Public Sub SetupMarketProfileMenuitem(ByVal poItem As ToolStripItem, ByVal psText As String)
        poItem.Text = GetResourceString(GetType(Core), psText)
        poItem.Visible = moHost.UserData.InRoleMarketProfile
    End Sub

    Public Sub SetupSaveStrategyMenuitem(ByVal poItem As ToolStripItem)
        poItem.Visible = moHost.UserData.InRoleStrategy
    End Sub

    Public Sub SetupSpreadMatrixMenuitem(ByVal poItem As ToolStripItem)
        poItem.Visible = moHost.UserData.InRoleStrategy
    End Sub

    ''' <summary>RFQ is offered for strategy markets to users allowed strategy quotes.</summary>
    Public Function SetupRFQMenuitem(ByVal poItem As ToolStripItem, ByVal poMarket As Market) As Boolean
        ' A strategy market for a user without the strategy quote role hides the item and returns
        ' False.
        poItem.Visible = poMarket IsNot Nothing AndAlso moHost.UserData.InRoleStrategyQuotes AndAlso poMarket.StrategyType <> StrategyType.None
        Return poItem.Visible
    End Function

    ''' <summary>Send to Solver is offered for option markets to users of the option tools.</summary>
    Public Function SetupSendToSolverMenuitem(ByVal poItem As ToolStripItem, ByVal poMarket As Market) As Boolean
        ' An option contract's market for a user with only InRoleANTSAuto1 shows the item.
        poItem.Visible = poMarket IsNot Nothing AndAlso (moHost.UserData.InRoleANTS1 OrElse moHost.UserData.InRoleANTSAuto1) AndAlso poMarket.Contract IsNot Nothing AndAlso poMarket.Contract.ContractType = ContractType.Option
        Return poItem.Visible
    End Function
#End Region

#Region " Orders "
    Public Function SubmitOrder(ByVal poOwner As Form, ByVal poSubmit As OrderSubmit, Optional ByVal poLocation As Object = Nothing, Optional ByVal pbConfirm As Boolean = False) As OrderSendResult
        ' Only the owner, the submit and pbConfirm reach SubmitOrderImp.
        Return SubmitOrderImp(poOwner, poSubmit, pbConfirm)
    End Function

    Public Function SubmitOrder(ByVal poOwner As Form, ByVal poSubmit As OrderSubmit, ByVal poLocation As Object, ByVal poRect As Rectangle, ByVal pbConfirm As Boolean, ByVal piPromptLevels As Integer, ByVal poFont As Font, ByVal peConfirm As TradeConfirm, ByVal pbSelectBest As Boolean) As OrderSendResult
        ' As above: only the owner, the submit and pbConfirm are passed on.
        Return SubmitOrderImp(poOwner, poSubmit, pbConfirm)
    End Function

    ''' <summary>Sends the orders (after asking when pbConfirm); a failure is told in a notification.</summary>
    Private Function SubmitOrderImp(ByVal poOwner As Form, ByVal poSubmit As OrderSubmit, ByVal pbConfirm As Boolean) As OrderSendResult
        ' An empty submit returns NoChanges without any dialog or notification.
        If poSubmit Is Nothing OrElse poSubmit.Count = 0 Then Return OrderSendResult.NoChanges
        If pbConfirm AndAlso Not APIPlus.Dialogs.Confirm(poOwner, Cursor.Position, GetResourceString(GetType(Core), "Submit the order?"), GetResourceString(GetType(Core), "Submit")) Then
            ' A declined confirmation returns NotSent and raises no notification.
            Return OrderSendResult.NotSent
        End If
        Dim leResult As OrderSendResult = poSubmit.Submit()
        ReportSendResult("Submit", leResult)
        ' The API answers Successfull for orders sent; the windows read a sent order as Sent (the tickets clear on it).
        If leResult = OrderSendResult.Success Then Return OrderSendResult.Sent
        Return leResult
    End Function

    Public Function ReviseOrder(ByVal poOwner As Form, ByVal poRevise As OrderRevise, ByVal poRect As Rectangle, ByVal peToolTip As Object, ByVal poFont As Font, ByVal pbSell As Boolean, ByVal pbConfirm As Boolean, ByVal peConfirm As TradeConfirm) As OrderSendResult
        ' Revises at once with no confirmation; an empty revise gives NoChanges.
        If poRevise Is Nothing OrElse poRevise.Count = 0 Then Return OrderSendResult.NoChanges
        Dim leResult As OrderSendResult = poRevise.Revise()
        ReportSendResult("Revise", leResult)
        Return leResult
    End Function

    Public Function PullOrders(ByVal poOwner As Form, ByVal poRevise As OrderRevise, ByVal psText As String) As OrderSendResult
        ' An empty revise gives NoChanges and raises no notification.
        If poRevise Is Nothing OrElse poRevise.Count = 0 Then Return OrderSendResult.NoChanges
        Dim leResult As OrderSendResult = poRevise.Pull()
        ReportSendResult("Pull", leResult)
        Return leResult
    End Function

    ''' <summary>Pulls the position's working orders, only those at the price and on the side given.</summary>
    Public Function PullOrders(ByVal poOwner As Form, ByVal poPosition As Position, ByVal poPrice As Price?, ByVal peBuySell As BuySell, ByVal psText As String) As OrderSendResult
        If poPosition Is Nothing Then Return OrderSendResult.NoChanges
        ' Price 100 with Sell pulls only the working sells whose current limit is 100.
        Return PullOrders(poOwner, WorkingOrders(poPosition, poPrice, peBuySell), psText)
    End Function

    ''' <summary>The position's working orders, only those at the price (if given) and on the side (if given), in a revise.</summary>
    Public Function WorkingOrders(ByVal poPosition As Position, ByVal poPrice As Price?, ByVal peBuySell As BuySell) As OrderRevise
        ' A new revise from the host on each call, so every caller gets its own list.
        Dim loRevise As OrderRevise = moHost.AccountData.OrderRevise()
        For Each loOrder As Order In poPosition.Orders
            If Not loOrder.IsWorking Then Continue For
            ' Unknown keeps both sides.
            If peBuySell <> BuySell.Unknown AndAlso loOrder.BuySell <> peBuySell Then Continue For
            ' With a price given, orders without a current limit price are dropped along with
            ' those at other prices.
            If poPrice.HasValue AndAlso Not (loOrder.CurrentLimitPrice.HasValue AndAlso loOrder.CurrentLimitPrice.Value = poPrice.Value) Then Continue For
            loRevise.Add(loOrder)
        Next
        Return loRevise
    End Function

    Private Sub ReportSendResult(ByVal psAction As String, ByVal peResult As OrderSendResult)
        Select Case peResult
            ' These results count as success and raise nothing.
            Case OrderSendResult.Success, OrderSendResult.Sent, OrderSendResult.Submitted, OrderSendResult.Queued, OrderSendResult.SentPendingNotification, OrderSendResult.Complete
            Case Else
                ' Any other result is raised as an important notification, e.g. "Pull: NotSent".
                If Not mbDisposed Then RaiseEvent Notification(String.Format("{0}: {1}", psAction, peResult), True)
        End Select
    End Sub
#End Region

End Class
