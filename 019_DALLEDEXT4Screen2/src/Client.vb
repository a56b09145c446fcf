Imports System.Runtime.ExceptionServices
Imports System.Security


''' <summary>
''' The shared Core is created in Main and exposed through GlobalCore for the rest of the
''' program.
''' </summary>
Public Class Client
    Private Shared moCore As Core
    Private Shared mstrBrandName As String = "DALLEDEX"
    Shared ReadOnly Property GlobalCore() As Core
        Get
            Return moCore
        End Get
    End Property
    ''' <summary>
    ''' The main entry point for the DALLEDEX Screen application.
    ''' </summary>
    ''' <remarks></remarks>
    <STAThread()>
    Shared Sub Main()
        Try
            ' A failure here is only traced, so a screen query that throws never stops
            ' startup.
            Dim oScreens() As Screen = Screen.AllScreens
            For Each oScreen As Screen In oScreens
                Trace.WriteLine(oScreen.ToString)
            Next
        Catch oEx As Exception
            Trace.WriteLine("modMain::Main Error retriving screen details.")
        End Try
        Try
            ' First thing we do here is add a UI error trap
            Trace.Listeners.Add(New TraceListener.T4TraceListener)
            ' UI-thread exceptions go to ThreadUnhandledExceptionHandler and exceptions on
            ' other threads go to DomainUnhandledExceptionHandler; both report, show the crash
            ' dialog and end the process.
            AddHandler Application.ThreadException, AddressOf ThreadUnhandledExceptionHandler
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf DomainUnhandledExceptionHandler
            ' CatchException routes UI-thread exceptions to Application.ThreadException
            ' instead of the default dialog, and Windows Forms requires this call before any
            ' control is created.
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
            ' moCore must be set before CoreLogin, which uses it directly.
            moCore = New Core
            If CoreLogin() Then
                ' Well, we're logged in.

                ' Set up our time provider.
                Plugin.PluginHost.Instance.TimeProvider = New HostTimeProvider

                ' These do one-time things.
                T4Chart.Studies.Plugin.PluginStudyLoader.Initialize()

                ' Call up the disclaimer form.  We don't display it if we haven't logged in yet.
                ' Once the disclaimer form has executed, run the main form's event loop.
                If moCore.Host.ShowDisclaimer("Disclaimer") Then
                    ' The disclaimer form needs to display before the main form, because it contains a GIF
                    ' animation.  That's pretty resource intensive, and other stuff can delay the appearance
                    ' of the form.  We don't want to delay the appearance of the disclaimer form.

                    ' We also need to load shared settings before instantiating the forms.  This is because
                    ' the forms inspect various global settings.

                    ' Load default settings.
                    moCore.LoadUserSettings(UserSettingsType.Undefined, "", Nothing)

                    ' With no main form the message loop is skipped and settings are not
                    ' saved; execution falls through to shutdown.
                    If moCore.Forms.MainForm IsNot Nothing Then
                        Application.Run(moCore.Forms.MainForm)
                        ' Application.Run returns only after the main form closes, so shared
                        ' settings are saved on exit.
                        GlobalCore.SaveAutoSharedUserSettings()
                    End If
                End If
            End If
        Catch oEx As System.Exception
            ' A crash report and dialog follow only when the core is not already closing.
            TraceException(TraceLevel.Error, oEx, "EMail", "")

            ' Assume we don't want to email the developers about a login crash
            If GlobalCore.IsClosing = False Then
                modMain.ReportCrash(oEx)
                modMain.DisplayCrashDialog(oEx)
            End If
        End Try
        Try
            Trace.WriteLine("modMain::Main Shutting down")
            ' End terminates the process at once, so the Catch below only sees failures from
            ' these two shutdown calls.
            ThreadUtil.StopAllThreads()
            ThreadUtil.ShutdownTrace()
            End ' This was added to force the application to quit
        Catch oEx As System.Exception
            TraceException(TraceLevel.Error, oEx, "", "")
        End Try
    End Sub
    ''' <summary>
    ''' Host logon.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Function CoreLogin() As Boolean
        Trace.WriteLineIf(goSwitchTrace.TraceVerbose, "modMain::CoreLogin", "T4Screen")
        Try
            Dim bSuccess As Boolean = moCore.Login()
            If bSuccess Then
                ' Login successful!
                mstrBrandName = moCore.Host.Settings.BrandName
                CoreLogin = True
            Else
                ' If we pass back false and display nothing, the host automatically displays
                ' the existing Auto Logon GUI.  We're done.
                CoreLogin = False
            End If
            Return bSuccess
        Catch oEx As System.Exception
            ' Any exception during login counts as a failed login, so Main skips the
            ' disclaimer and main form.
            CoreLogin = False
            Trace.WriteLine("modMain::CoreLogin Error: " & oEx.ToString, "Error")
            MsgBox("Error while logging into " & mstrBrandName & ": " & _
                   oEx.Message & vbNewLine & vbNewLine & _
                   oEx.ToString, MsgBoxStyle.Exclamation, "Error Logging In")
        End Try
    End Function
    ''' <summary>
    ''' HandleProcessCorruptedStateExceptions lets this handler receive corrupted-state
    ''' exceptions such as access violations, and it requires SecurityCritical.
    ''' </summary>
    <SecurityCritical(), HandleProcessCorruptedStateExceptions()> _
    Private Shared Sub DomainUnhandledExceptionHandler(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Dim oEx As Exception = CType(e.ExceptionObject, Exception)
        TraceException(TraceLevel.Error, oEx, "EMail", "DomainUnhandledExceptionHandler")
        ' Report and dialog come before End, because End terminates the process and nothing
        ' after it runs.
        modMain.ReportCrash(oEx)
        modMain.DisplayCrashDialog(oEx)
        ThreadUtil.StopAllThreads()
        ThreadUtil.ShutdownTrace()
        End
    End Sub
    <SecurityCritical(), HandleProcessCorruptedStateExceptions()> _
    Private Shared Sub ThreadUnhandledExceptionHandler(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        ' With CatchException mode, UI-thread exceptions arrive here, and the process is ended
        ' instead of resuming the message loop.
        Dim oEx As Exception = e.Exception
        TraceException(TraceLevel.Error, oEx, "EMail", "ThreadUnhandledExceptionHandler")
        modMain.ReportCrash(oEx)
        modMain.DisplayCrashDialog(oEx)
        ThreadUtil.StopAllThreads()
        ThreadUtil.ShutdownTrace()
        End
    End Sub

End Class
