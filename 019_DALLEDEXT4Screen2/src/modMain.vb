' Reports an unhandled exception in one of two ways: by guiding the user through a message box, or
' by posting an XML crash report to the server. DisplayCrashDialog and ReportCrash are separate
' entry points. Both read host settings and user data through GlobalCore, which forwards to
' Client.GlobalCore, and both trace their own failures instead of passing them on. ReportCrash
' builds the whole report in memory first, using GetOSVersion and GetCPUVersion for the
' environment details, and sends it only after that, so a failure while building means nothing is
' sent.
Imports T4.Api
Imports System.Net
Imports DALLEDEX

Module modMain
    Public ReadOnly Property GlobalCore() As Core
        Get
            Return Client.GlobalCore
        End Get
    End Property
    ''' <summary>
    ''' Picks its guidance from the exception's full ToString text, which includes the type name and
    ''' stack trace, so the check matches the type and stack frames as well as the message.
    ''' </summary>
    Public Sub DisplayCrashDialog(ByVal poException As Exception)
        Try
            Dim lsError As String = poException.ToString
            ' Both substrings must appear, meaning a Win32Exception raised while a window handle
            ' was being created. Any other exception, including a Win32Exception from elsewhere,
            ' takes the message-box branch.
            If lsError.Contains("System.ComponentModel.Win32Exception") AndAlso lsError.Contains(".CreateHandle(") Then
                Dim lsUrl As String
                lsUrl = "https://wiki.example/T4%20Client%20FAQ.Windows-Resources-Crash.ashx"
                Dim oProcess As New Process()
                oProcess.StartInfo.FileName = lsUrl
                ' UseShellExecute lets the shell open the address with the user's default handler.
                ' Without it, Process would try to run the address as an executable file.
                oProcess.StartInfo.UseShellExecute = True
                oProcess.Start()
            Else
                Dim sDataPath As String = ""
                ' Stays empty when the core or host is not yet available, so the message still
                ' shows, just without a path.
                If GlobalCore IsNot Nothing AndAlso GlobalCore.Host IsNot Nothing Then sDataPath = GlobalCore.Host.GetDataPath
                MsgBox("Please locate the T4 trace logs (" & sDataPath & ").  Send an email to support@helpdesk.example containing the following:" & ControlChars.NewLine & _
                       ControlChars.NewLine & _
                       "1) Firm" & ControlChars.NewLine & _
                       "2) UserID" & ControlChars.NewLine & _
                       "3) DO NOT INCLUDE PASSWORD" & ControlChars.NewLine & _
                       "4) Description of the problem" & ControlChars.NewLine & _
                       "5) Attach Trace logs" & ControlChars.NewLine & _
                       ControlChars.NewLine & _
                       "Please zip the trace logs when possible.  Reducing the number of logs to just those covering the period of time at which the error occured is also helpful.", , "T4 Exception")

                ' Explorer is opened on the trace folder only when a path was found, so an empty
                ' path never launches a bare Explorer window.
                If Not String.IsNullOrEmpty(sDataPath) Then
                    Process.Start("Explorer.exe", sDataPath)
                End If
            End If
        Catch ex As Exception
            ' Any failure here, such as the launch of the browser or Explorer, is traced rather
            ' than rethrown, so the crash handler never raises an exception of its own.
            TraceException(TraceLevel.Error, ex, "EMail", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a CrashReport document with T4, Environment and Process child elements and an Error
    ''' attribute holding the exception text, then posts it as ASCII to the server URL from the host
    ''' settings.
    ''' </summary>
    Public Sub ReportCrash(ByVal poException As Exception)
        Try
            Dim loDocument As New Xml.XmlDocument
            Try
                Dim loRoot As Xml.XmlNode
                loRoot = loDocument.CreateNode(Xml.XmlNodeType.Element, "CrashReport", "")
                loDocument.AppendChild(loRoot)

                'Application Data
                Dim loApp As Xml.XmlNode = loDocument.CreateNode(Xml.XmlNodeType.Element, "T4", "")
                loRoot.AppendChild(loApp)
                XMLUtil.SaveAttribute(loApp, "AppName", "T4Screen")
                ' Each application field has its own Try, so a missing host, settings or user
                ' object drops only that attribute instead of abandoning the whole report.
                Try
                    XMLUtil.SaveAttribute(loApp, "Version", GlobalCore.Host.Settings.Version)
                Catch
                End Try
                Try
                    XMLUtil.SaveAttribute(loApp, "System", GlobalCore.Host.Settings.ServerType.ToString)
                Catch
                End Try

                Try
                    XMLUtil.SaveAttribute(loApp, "Firm", GlobalCore.Host.UserData.Firm)
                Catch
                End Try
                Try
                    XMLUtil.SaveAttribute(loApp, "User", GlobalCore.Host.UserData.Username)
                Catch
                End Try
                Try
                    XMLUtil.SaveAttribute(loApp, "Roles", GlobalCore.Host.UserData.MasterUser.Roles)
                Catch
                End Try
                Try
                    XMLUtil.SaveAttribute(loApp, "LoginResult", GlobalCore.Host.UserData.MasterUser.LoginResult.ToString)
                Catch
                End Try
                Try
                    XMLUtil.SaveAttribute(loApp, "IsConnected", GlobalCore.Host.IsConnected.ToString)
                Catch
                End Try
                Try
                    XMLUtil.SaveAttribute(loApp, "FormCount", GlobalCore.Forms.Count)
                Catch
                End Try

                'Environment
                Dim loEnvironment As Xml.XmlNode
                loEnvironment = loDocument.CreateNode(Xml.XmlNodeType.Element, "Environment", "")
                loRoot.AppendChild(loEnvironment)

                ' Unlike the application fields, the environment attributes have no Try of their
                ' own. An exception here reaches the outer Catch at 127, which returns without
                ' sending or tracing anything.
                XMLUtil.SaveAttribute(loEnvironment, "OS", GetOSVersion())
                XMLUtil.SaveAttribute(loEnvironment, "CPU", GetCPUVersion())
                XMLUtil.SaveAttribute(loEnvironment, "ProcessorCount", Environment.ProcessorCount)
                XMLUtil.SaveAttribute(loEnvironment, "Is64BitProcess", Environment.Is64BitProcess)
                ' The exponent binds tighter than the division, so bytes are divided by 1048576;
                ' for example, 209715200 bytes is saved as 200.
                XMLUtil.SaveAttribute(loEnvironment, "WorkingSetMB", Environment.WorkingSet / 1024.0 ^ 2)
                ' Passing True makes the call wait for a garbage collection before it reads the
                ' total, so the figure reflects live memory at the cost of a pause.
                XMLUtil.SaveAttribute(loEnvironment, "GCTotalMemory", GC.GetTotalMemory(True) / 1024.0 ^ 2)

                ' A failure partway through the process statistics keeps the Process element and
                ' whatever attributes were already added, then moves on to the Error attribute.
                Try
                    Dim loProcess As Xml.XmlNode
                    loProcess = loDocument.CreateNode(Xml.XmlNodeType.Element, "Process", "")
                    loRoot.AppendChild(loProcess)

                    Dim CurrentProcess As Process = Process.GetCurrentProcess
                    XMLUtil.SaveAttribute(loProcess, "HandleCount", CurrentProcess.HandleCount)
                    XMLUtil.SaveAttribute(loProcess, "NonpagedSystemMemorySizeMB", CurrentProcess.NonpagedSystemMemorySize64 / 1024.0 ^ 2)
                    XMLUtil.SaveAttribute(loProcess, "PagedMemorySizeMB", CurrentProcess.PagedMemorySize64 / 1024.0 ^ 2)
                    XMLUtil.SaveAttribute(loProcess, "PagedSystemMemorySizeMB", CurrentProcess.PagedSystemMemorySize64 / 1024.0 ^ 2)
                    XMLUtil.SaveAttribute(loProcess, "PeakPagedMemorySizeMB", CurrentProcess.PeakPagedMemorySize64 / 1024.0 ^ 2)
                    XMLUtil.SaveAttribute(loProcess, "PeakVirtualMemorySizeMB", CurrentProcess.PeakVirtualMemorySize64 / 1024.0 ^ 2)
                    XMLUtil.SaveAttribute(loProcess, "PeakWorkingSetMB", CurrentProcess.PeakWorkingSet64 / 1024.0 ^ 2)
                    XMLUtil.SaveAttribute(loProcess, "PrivateMemorySizeMB", CurrentProcess.PrivateMemorySize64 / 1024.0 ^ 2)
                    XMLUtil.SaveAttribute(loProcess, "Responding", CurrentProcess.Responding)
                    XMLUtil.SaveAttribute(loProcess, "StartTime", CurrentProcess.StartTime)
                    XMLUtil.SaveAttribute(loProcess, "ThreadCount", CurrentProcess.Threads.Count)
                    XMLUtil.SaveAttribute(loProcess, "TotalProcessorTime", CurrentProcess.TotalProcessorTime)
                    XMLUtil.SaveAttribute(loProcess, "UserProcessorTime", CurrentProcess.UserProcessorTime)
                    XMLUtil.SaveAttribute(loProcess, "VirtualMemorySizeMB", CurrentProcess.VirtualMemorySize64 / 1024.0 ^ 2)
                    XMLUtil.SaveAttribute(loProcess, "WorkingSetMB", CurrentProcess.WorkingSet64 / 1024.0 ^ 2)
                Catch
                End Try

                ' The error text goes on the root element, so it is kept even when some child
                ' elements or attributes could not be filled.
                XMLUtil.SaveAttribute(loRoot, "Error", poException.ToString)
            Catch ex As Exception
                ' A failure while building the document ends the method silently, without sending
                ' anything and without a trace entry.
                Return
            End Try

            ' The bytes come from ASCII encoding, so any character outside ASCII in the report,
            ' such as in the exception text, is replaced before sending.
            Dim data() As Byte = System.Text.Encoding.ASCII.GetBytes(loDocument.OuterXml)
            ' A missing core or host throws here, and the outer Catch traces it, so no request is
            ' made.
            Dim EmailServer As String = GlobalCore.Host.Settings.ServerURL
            EmailServer += "/servers/acra.aspx"

            ' Prepare web request...
            Dim myRequest As WebRequest = WebRequest.Create(EmailServer)
            myRequest.Method = "POST"
            ' The timeout is in milliseconds, so the request waits at most ten seconds.
            myRequest.Timeout = 10000
            ' ContentLength must be set before GetRequestStream is called; it matches the byte
            ' count written below.
            myRequest.ContentLength = data.Length
            myRequest.ContentType = "application/x-www-form-urlencoded"
            Dim newStream As System.IO.Stream = myRequest.GetRequestStream
            Try
                newStream.Write(data, 0, data.Length)
            Finally
                ' Closing the stream in Finally releases the request stream even when Write fails;
                ' that failure still reaches the outer Catch.
                newStream.Close()
            End Try

            ' The response is read only to complete the exchange and is closed at once. Its
            ' content and status are not checked, though an error status raised as an exception is
            ' traced.
            Dim response As WebResponse = myRequest.GetResponse
            response.Close()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "EMail", "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the runtime's own OS description joined to a friendlier name, for example "Microsoft
    ''' Windows NT 6.1.7601 Service Pack 1 - Windows 7".
    ''' </summary>
    Public Function GetOSVersion() As String
        Dim sVersion As String
        Try
            Dim ver As String = "Unrecognised"
            Dim os As OperatingSystem = System.Environment.OSVersion
            ' A platform other than the two handled below, or a major/minor pair not listed,
            ' leaves the name as "Unrecognised" rather than falling back to the raw version.
            Select Case os.Platform
                Case PlatformID.Win32Windows
                    Select Case os.Version.Minor
                        Case 0
                            ver = "Windows 95"
                        Case 10
                            If os.Version.Revision.ToString = "2222A" Then
                                ver = "Windows 98SE"
                            Else
                                ver = "Windows 98"
                            End If
                        Case 90
                            ver = "Windows Me"
                        Case Else
                            ver = os.Version.ToString
                    End Select
                Case PlatformID.Win32NT
                    Select Case os.Version.Major
                        Case 3
                            ver = "Windows NT 3.51"
                        Case 4
                            ver = "Windows NT 4.0"
                        Case 5
                            ' A major version of 5 with a minor above 2, or 6 with a minor above
                            ' 4, has no Case Else, so the name stays "Unrecognised".
                            Select Case os.Version.Minor
                                Case 0
                                    ver = "Windows 2000"
                                Case 1
                                    ver = "Windows XP"
                                Case 2
                                    ver = "Windows Server 2003"
                            End Select
                        Case 6
                            Select Case os.Version.Minor
                                Case 0
                                    ver = "Windows Vista/Server 2008"
                                Case 1
                                    ver = "Windows 7"
                                Case 2
                                    ver = "Windows 8, 8.1 or 10/Server 2012"
                                Case 3
                                    ver = "Windows 8.1 or 10/Server 2012"
                                Case 4
                                    ver = "Windows 10"
                            End Select
                        Case 10
                            ' A major version of 10 uses the minor number directly, so 10.0 gives
                            ' "Windows 10.0".
                            ver = "Windows 10." & os.Version.Minor
                        Case Else
                            ver = os.Version.ToString
                    End Select
            End Select
            ' Any exception while reading the OS details replaces the whole result with a fixed
            ' message, so callers always get a string back.
            sVersion = String.Format("{0} - {1}", os.ToString, ver)
        Catch ex As Exception
            sVersion = "Unable to get O/S details"
        End Try
        Return sVersion
    End Function
    ''' <summary>
    ''' Reads the processor details from environment variables rather than querying the hardware.
    ''' </summary>
    Public Function GetCPUVersion() As String
        Dim sCPUText As String
        Try
            Dim sCores As String = Environment.GetEnvironmentVariable("NUMBER_OF_PROCESSORS") ' i.e., 2
            Dim sType As String = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") ' i.e., x86
            Dim sIdentifier As String = Environment.GetEnvironmentVariable("PROCESSOR_IDENTIFIER") ' i.e., x86 Family 15 Model 4 Stepping 1, GenuineIntel
            Dim sLevel As String = Environment.GetEnvironmentVariable("PROCESSOR_LEVEL") ' i.e., 15
            Dim sRevision As String = Environment.GetEnvironmentVariable("PROCESSOR_REVISION") ' i.e., 0401
            ' A missing variable is Nothing and formats as empty text, so the label still appears
            ' with no value after it.
            sCPUText = String.Format("Architecture: {0}, Level: {1}, Revision: {2}, Identifier: {3}, Cores: {4}", sType, sLevel, sRevision, sIdentifier, sCores)
        Catch ex As Exception
            sCPUText = "Unable to get CPU details"
        End Try
        Return sCPUText
    End Function
End Module
