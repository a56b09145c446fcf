Imports System.Windows.Forms
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2
Imports Xunit

''' <summary>
''' The front-end as Client.Main joins it, for the tests: a Core logged in to the stand-in trading server
''' (started here on 127.0.0.1:8088 unless one already listens there) through its login window, made the
''' program's GlobalCore, with its workspace loaded (the main window open). The windows live on one UI
''' thread (STA, with its message loop); run every call that touches them through OnUi.
''' </summary>
Public NotInheritable Class FrontEndSession

    Private Shared ReadOnly moLock As New Object
    Private Shared moInvoker As Control
    Private Shared moServer As Object
    Private Shared moCore As Core
    Private Shared mbDataEmptied As Boolean

    ''' <summary>The session's Core (user trader, firm STANDIN), logged in and with its workspace loaded at first use.</summary>
    Public Shared ReadOnly Property Core As Core
        Get
            SyncLock moLock
                If moCore Is Nothing OrElse moCore.IsClosing Then
                    moCore = Login("trader", {"trade123"}, Nothing)
                    OnUi(Sub() moCore.LoadUserSettings(UserSettingsType.Undefined, "", Nothing))
                End If
                Return moCore
            End SyncLock
        End Get
    End Property

    ''' <summary>Runs the work on the UI thread and waits for it.</summary>
    Public Shared Sub OnUi(ByVal poWork As Action)
        StartUiThread()
        moInvoker.Invoke(poWork)
    End Sub

    Public Shared Function OnUi(Of T)(ByVal poWork As Func(Of T)) As T
        StartUiThread()
        Return CType(moInvoker.Invoke(poWork), T)
    End Function

    ''' <summary>Waits (off the UI thread) until the check, run on the UI thread, holds.</summary>
    Public Shared Function WaitFor(ByVal poCheck As Func(Of Boolean), Optional ByVal piMilliseconds As Integer = 20000) As Boolean
        Dim ldEnd As Date = Date.UtcNow.AddMilliseconds(piMilliseconds)
        Do Until OnUi(poCheck)
            If Date.UtcNow > ldEnd Then Return False
            Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function

    ''' <summary>The open windows of a class (by name: most window classes are Friend to the program).</summary>
    Public Shared Function OpenForms(ByVal psClassName As String) As List(Of Form)
        Return OnUi(Function() Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = psClassName AndAlso Not f.IsDisposed).ToList())
    End Function

    ''' <summary>
    ''' Logs a new Core in as Client.Main does (Core.Login shows the login window), typing the firm, the user and
    ''' each password in turn into the login window; the text of every message window shown meanwhile (a refused
    ''' login) goes to poMessages and the window is closed as its OK would. The Core becomes GlobalCore.
    ''' Returns Nothing when the login window was left without a login.
    ''' </summary>
    Public Shared Function Login(ByVal psUser As String, ByVal pasPasswords() As String, ByVal poMessages As List(Of String)) As Core
        StartServer()
        ' The front-end's data folder (its workspace, shared settings and logs) is one of this run's own, emptied at the
        ' run's first start: with no DataPath it is the machine's common one (/usr/share under Mono), which every test
        ' run on the machine shares, and the user's one its App.config names holds what a user's tries kept there (open
        ' windows, the order toolbar, scripts); a start reads either back. The DataPath is in the configuration Mono has
        ' read for the login only (the trace listener and connection tests write where their own settings say, which a
        ' DataPath overrides); the Host keeps the folder it found.
        Dim lsData As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FrontEndData")
        SyncLock moLock
            If Not mbDataEmptied AndAlso IO.Directory.Exists(lsData) Then IO.Directory.Delete(lsData, True)
            mbDataEmptied = True
        End SyncLock
        Dim loSettings As Configuration.KeyValueConfigurationCollection = AppSettings()
        Dim lbDataPath As Boolean = loSettings("DataPath") Is Nothing
        If lbDataPath Then loSettings.Add("DataPath", lsData)
        Try
            Return LoginCore(psUser, pasPasswords, poMessages)
        Finally
            If lbDataPath Then loSettings.Remove("DataPath")
        End Try
    End Function

    Private Shared Function LoginCore(ByVal psUser As String, ByVal pasPasswords() As String, ByVal poMessages As List(Of String)) As Core
        Return OnUi(Function()
                        Dim loCore As New Core
                        GetType(Client).GetField("moCore", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, loCore)
                        Dim liNext As Integer = 0
                        ' Set from a click until the login's answer (a message, or the window closing).
                        Dim lbWaiting As Boolean = False
                        Dim loTimer As New Timer With {.Interval = 200}
                        AddHandler loTimer.Tick, Sub()
                                                     For Each loForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                                         If loForm.GetType().Name = "frmLogin" OrElse Not loForm.Visible OrElse loForm.IsDisposed OrElse Not loForm.Modal Then Continue For
                                                         ' A message over the login window: keep its text and close it.
                                                         If poMessages IsNot Nothing Then poMessages.Add(String.Join(" ", AllTexts(loForm)))
                                                         loForm.DialogResult = DialogResult.OK
                                                         loForm.Close()
                                                         lbWaiting = False
                                                         Exit Sub
                                                     Next
                                                     Dim loLogin As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "frmLogin" AndAlso f.Visible AndAlso f.Enabled)
                                                     If loLogin Is Nothing OrElse lbWaiting Then Exit Sub
                                                     Dim loOK As Button = CType(loLogin.Controls.Find("cmdOK", True).FirstOrDefault(), Button)
                                                     If loOK Is Nothing OrElse Not loOK.Enabled Then Exit Sub
                                                     If liNext >= pasPasswords.Length Then
                                                         loLogin.DialogResult = DialogResult.Cancel
                                                         loLogin.Close()
                                                         Exit Sub
                                                     End If
                                                     loLogin.Controls.Find("txtFirm", True)(0).Text = "STANDIN"
                                                     loLogin.Controls.Find("txtUsername", True)(0).Text = psUser
                                                     loLogin.Controls.Find("txtPassword", True)(0).Text = pasPasswords(liNext)
                                                     liNext += 1
                                                     lbWaiting = True
                                                     ' Clicked after this tick: the login (and a message it shows) runs its own message loop.
                                                     loLogin.BeginInvoke(New Action(AddressOf loOK.PerformClick))
                                                 End Sub
                        loTimer.Start()
                        Try
                            If Not loCore.Login() Then Return Nothing
                        Finally
                            loTimer.Stop()
                            loTimer.Dispose()
                        End Try
                        loCore.Host.GetDataPath()
                        Return loCore
                    End Function)
    End Function

    ''' <summary>Closes every window of the Core and disposes it (the end of Client.Main); the session makes a new one when asked.</summary>
    Public Shared Sub Close(ByVal poCore As Core)
        OnUi(Sub()
                 ' The program ends here (End): its windows go with it.
                 For Each loForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                     loForm.Dispose()
                 Next
                 poCore.Dispose()
                 ' The process ends too, and the spreader's static host with it: the next start's login hands it its own.
                 GetType(DALLEDEX.T4Spreader.Spreader).GetField("_Host", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
             End Sub)
        SyncLock moLock
            If poCore Is moCore Then moCore = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Ends the session (its windows, its Core and the stand-in it started), for a test that needs the server
    ''' port to itself or a start of its own; the next use of Core starts a new session.
    ''' </summary>
    Public Shared Sub Shutdown()
        Dim loCore As Core
        Dim loServer As Object
        SyncLock moLock
            loCore = moCore
            loServer = moServer
            moCore = Nothing
            moServer = Nothing
        End SyncLock
        If loCore IsNot Nothing Then Close(loCore)
        If TypeOf loServer Is IDisposable Then CType(loServer, IDisposable).Dispose()
    End Sub

    ''' <summary>The ES Jun27 market, loaded.</summary>
    Public Shared Function GetES(ByVal poCore As Core) As Market
        Dim loLoader As MarketLoader = FrontEndSession.OnUi(Function() poCore.Host.MarketData.GetMarket("CME_Eq", "ES", "XCME_Eq ES (M27)", False))
        Assert.True(FrontEndSession.WaitFor(Function() loLoader.Complete AndAlso loLoader.Market IsNot Nothing), "ES not loaded")
        Return loLoader.Market
    End Function

    ''' <summary>The one open window of the class that the call opens (a window already open is closed first).</summary>
    Public Shared Function OpenWindow(ByVal psClassName As String, ByVal poOpen As Action) As Form
        For Each loOld As Form In FrontEndSession.OpenForms(psClassName)
            FrontEndSession.OnUi(Sub() loOld.Close())
        Next
        FrontEndSession.OnUi(poOpen)
        Dim loForm As Form = Nothing
        Assert.True(FrontEndSession.WaitFor(Function()
                                                loForm = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = psClassName AndAlso f.Visible AndAlso Not f.IsDisposed)
                                                Return loForm IsNot Nothing
                                            End Function), psClassName & " not open")
        Return loForm
    End Function

    ''' <summary>
    ''' Whether the X server shows the window (Mono's X11 driver: the window and each of its parents mapped); Mono keeps
    ''' Visible True for a window it moved off the screen.
    ''' </summary>
    Public Shared Function IsViewable(ByVal poForm As Control) As Boolean
        Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic
        Dim loX11 As Type = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUIX11")
        Dim laArgs() As Object = {loX11.GetField("DisplayHandle", Flags).GetValue(Nothing), poForm.Handle,
                                  Activator.CreateInstance(GetType(Form).Assembly.GetType("System.Windows.Forms.XWindowAttributes"))}
        loX11.GetMethod("XGetWindowAttributes", Flags).Invoke(Nothing, laArgs)
        Return laArgs(2).GetType().GetField("map_state", Flags).GetValue(laArgs(2)).ToString() = "IsViewable"
    End Function

    ''' <summary>
    ''' Clicks OK (cmdOK) of the window of the class once it shows: call on the UI thread before the call that
    ''' opens it (a modal picker).
    ''' </summary>
    Public Shared Sub ClickOKWhenShown(ByVal psClassName As String)
        Dim loTimer As New Timer With {.Interval = 200}
        AddHandler loTimer.Tick, Sub()
                                     Dim loPicker As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = psClassName AndAlso f.Visible)
                                     If loPicker Is Nothing Then Exit Sub
                                     loTimer.Stop()
                                     CType(loPicker.Controls.Find("cmdOK", True)(0), Button).PerformClick()
                                 End Sub
        loTimer.Start()
    End Sub

    ''' <summary>The control of the name inside the parent.</summary>
    Public Shared Function Find(Of T As Control)(ByVal poParent As Control, ByVal psName As String) As T
        Return FrontEndSession.OnUi(Function() CType(poParent.Controls.Find(psName, True).First(), T))
    End Function

    ''' <summary>A member of a window (most are Friend to the program), by name, from its class or a base class.</summary>
    Public Shared Function Member(ByVal poObject As Object, ByVal psName As String) As Object
        Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.DeclaredOnly
        Dim loType As Type = poObject.GetType()
        Do While loType IsNot Nothing
            Dim loProperty = loType.GetProperty(psName, Flags)
            If loProperty IsNot Nothing Then Return loProperty.GetValue(poObject)
            Dim loField = loType.GetField(psName, Flags)
            If loField IsNot Nothing Then Return loField.GetValue(poObject)
            Dim loMethod = loType.GetMethod(psName, Flags)
            If loMethod IsNot Nothing Then Return loMethod
            loType = loType.BaseType
        Loop
        Throw New MissingMemberException(poObject.GetType().Name, psName)
    End Function

    ''' <summary>Raises an event of a control or tool strip item through its own On… method (as a click of the user does), on the UI thread.</summary>
    Public Shared Sub Raise(ByVal poTarget As Object, ByVal psOnMethod As String, ByVal poArgs As EventArgs)
        OnUi(Sub() CType(Member(poTarget, psOnMethod), Reflection.MethodInfo).Invoke(poTarget, New Object() {poArgs}))
    End Sub

    ''' <summary>
    ''' Types the text into the box key by key over its whole text, as the keyboard does: each key goes to the box's
    ''' KeyPress handlers and, unless they swallow it, in at the caret.
    ''' </summary>
    Public Shared Sub TypeInto(ByVal poBox As TextBoxBase, ByVal psText As String)
        OnUi(Sub()
                 poBox.SelectAll()
                 For Each lcKey As Char In psText
                     Dim loKey As New KeyPressEventArgs(lcKey)
                     Raise(poBox, "OnKeyPress", loKey)
                     If Not loKey.Handled Then poBox.SelectedText = lcKey
                 Next
             End Sub)
    End Sub

    Private Shared Function AllTexts(ByVal poControl As Control) As IEnumerable(Of String)
        Return {poControl.Text}.Concat(poControl.Controls.Cast(Of Control).SelectMany(Function(c) AllTexts(c)))
    End Function

    Private Shared Sub StartUiThread()
        SyncLock moLock
            If moInvoker IsNot Nothing Then Exit Sub
            Dim loReady As New Threading.ManualResetEvent(False)
            Dim loThread As New Threading.Thread(Sub()
                                                     moInvoker = New Control
                                                     moInvoker.CreateControl()
                                                     Dim lh = moInvoker.Handle
                                                     loReady.Set()
                                                     Application.Run()
                                                 End Sub)
            loThread.SetApartmentState(Threading.ApartmentState.STA)
            loThread.IsBackground = True
            loThread.Start()
            loReady.WaitOne()
            AddHandler AppDomain.CurrentDomain.DomainUnload, AddressOf EndAtUnload
        End SyncLock
    End Sub

    ''' <summary>
    ''' When the test run unloads its domain, the session's windows are disposed and its UI thread leaves its loop:
    ''' windows left to the finalizers after the X connection has gone threw there and ended the runner.
    ''' </summary>
    Private Shared Sub EndAtUnload(ByVal sender As Object, ByVal e As EventArgs)
        Dim loEnded As IAsyncResult = moInvoker.BeginInvoke(New Action(Sub()
                                                                          Try
                                                                              Shutdown()
                                                                          Catch ex As Exception
                                                                              ' (the run is ending: what is left goes with the domain)
                                                                          End Try
                                                                          moInvoker.Dispose()
                                                                          Application.ExitThread()
                                                                      End Sub))
        loEnded.AsyncWaitHandle.WaitOne(10000)
    End Sub

    ''' <summary>
    ''' The orders of an account's position in a market, read under the API's lock as the program's windows read them (its
    ''' receive thread adds them under that lock). Not on the UI thread.
    ''' </summary>
    Public Shared Function OrdersOf(ByVal poAccount As DALLEDEX.APIPlus.Account, ByVal poMarket As DALLEDEX.APIPlus.Market) As List(Of DALLEDEX.APIPlus.Order)
        poAccount.Host.EnterReadLock("FrontEndSession::OrdersOf")
        Try
            If poAccount.Positions(poMarket) Is Nothing Then Return New List(Of DALLEDEX.APIPlus.Order)
            Return poAccount.Positions(poMarket).Orders.Cast(Of DALLEDEX.APIPlus.Order).ToList()
        Finally
            poAccount.Host.ExitLock("FrontEndSession::OrdersOf")
        End Try
    End Function

    ''' <summary>The application settings Mono has read (its ConfigurationManager.AppSettings hands out a copy on each read).</summary>
    Private Shared Function AppSettings() As Configuration.KeyValueConfigurationCollection
        Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance
        Dim loSystem As Object = GetType(Configuration.ConfigurationManager).GetField("configSystem", Flags).GetValue(Nothing)
        Return CType(loSystem.GetType().GetProperty("Configuration", Flags).GetValue(loSystem), Configuration.Configuration).AppSettings.Settings
    End Function

    ''' <summary>The stand-in trading server on 8088, unless one listens there already.</summary>
    Private Shared Sub StartServer()
        SyncLock moLock
            If moServer IsNot Nothing Then Exit Sub
            Try
                Using loProbe As New Net.Sockets.TcpClient("127.0.0.1", 8088)
                    moServer = loProbe.Connected
                    Exit Sub
                End Using
            Catch ex As Net.Sockets.SocketException
            End Try
            moServer = APIPlusTests.StartStandInServer()
        End SyncLock
    End Sub

End Class
