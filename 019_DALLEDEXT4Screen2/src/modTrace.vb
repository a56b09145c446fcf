' Writes exceptions to the diagnostics trace and reports them to a server. TraceException checks
' the severity against two trace switches, names the throwing type and method, and writes the
' message under a category, tracing its own failures instead of throwing. ReportException traces
' first, then builds an XML report of application, user, environment and process details and posts
' it to the configured server. Both return at once when given Nothing.
Imports System.Net
Imports System.Xml
Imports T4.Utilities
Imports System.Text
Imports System.IO

Module modTrace

    ''' <summary>
    ''' gcsCatagory is also written as the AppName of each report, and gcsSysCatagory names the
    ''' attribute that holds the server type.
    ''' </summary>
    Friend Const gcsCatagory As String = "T4Screen"
    Friend Const gcsWarningCatagory As String = "Warning"
    Friend Const gcsErrorCatagory As String = "Error"
    Friend Const gcsTimingCatagory As String = "Timing"
    Friend Const gcsClientCatagory As String = "Client"
    Friend Const gcsSysCatagory As String = "System"
    Friend Const gcsEMailCatagory As String = "EMail"
    ''' <summary>
    ''' Both switches read their level from the application configuration by these names, and either
    ''' one can enable Information or Verbose output.
    ''' </summary>
    Friend goSwitchTrace As TraceSwitch = New TraceSwitch("TraceLevelSwitch", "Trace data")
    Friend goSwitchTrace_FrontendOnly As TraceSwitch = New TraceSwitch("FrontEnd_TraceLevelSwitch", "Trace Data")
    Public Sub TraceException(poTraceLevel As TraceLevel, ex As Exception, Optional pstrCustomTraceCatagory As String = "", Optional psComment As String = "")

        Const lcsTestClass As String = "modTrace"
        Const lcsTestMethod As String = "TraceException"
        Try
            'ts = 0 off, 1=err, 2=warn, 3=info, 4=verbose
            If ex Is Nothing Then Exit Sub

            Dim lbTrace As Boolean

            ' Error and Warning are always written, and any other level, including Off, writes
            ' nothing. With TraceLevelSwitch at Warning and FrontEnd_TraceLevelSwitch at Off, an
            ' Information call is dropped.
            Select Case poTraceLevel
                Case TraceLevel.Error
                    lbTrace = True
                Case TraceLevel.Information
                    If goSwitchTrace_FrontendOnly.TraceInfo Or goSwitchTrace.TraceInfo Then lbTrace = True
                Case TraceLevel.Verbose
                    If goSwitchTrace_FrontendOnly.TraceVerbose Or goSwitchTrace.TraceVerbose Then lbTrace = True
                Case TraceLevel.Warning
                    lbTrace = True
            End Select
            If lbTrace Then
                'get the Exception information and write it to the trace
                Dim lsCategory As String
                Dim lsMessage As String
                Dim lsDeclaringType As String = ""
                Dim lsMethodName As String = ""
                Dim loException As Exception
                Dim lnDepth As Integer

                ' An empty custom category falls back to the level name, such as "Error".
                If pstrCustomTraceCatagory = "" Then
                    lsCategory = poTraceLevel.ToString
                Else
                    lsCategory = pstrCustomTraceCatagory
                End If

                loException = ex

                ' The first pass reads the method of ex itself, and later passes read the
                ' innermost exception from GetBaseException. That exception's names replace those
                ' of ex when it has a TargetSite; the type is replaced only when DeclaringType is
                ' set.
                Const lcnDepthMax As Integer = 2
                For lnDepth = 0 To lcnDepthMax
                    If loException.TargetSite IsNot Nothing Then
                        If (loException.TargetSite.DeclaringType IsNot Nothing) Then
                            lsDeclaringType = loException.TargetSite.DeclaringType.Name
                        End If
                        lsMethodName = loException.TargetSite.Name
                    End If
                    If ex.GetBaseException IsNot Nothing Then
                        loException = ex.GetBaseException
                    End If
                Next
                ' With neither name found the message is only ex.ToString. Otherwise it reads
                ' "Form1::Load", a line break, then the exception text. A psComment of "On save"
                ' becomes its prefix.
                If String.IsNullOrEmpty(lsMethodName) AndAlso String.IsNullOrEmpty(lsDeclaringType) Then
                    lsMessage = String.Format("{0}", ex.ToString)
                Else
                    lsMessage = String.Format("{0}::{1}{2}: {3}", lsDeclaringType, lsMethodName, vbNewLine, ex.ToString)
                End If
                If Not String.IsNullOrWhiteSpace(psComment) Then
                    lsMessage = String.Format("{0} {1}", psComment, lsMessage)
                End If
                ' An exception that was never thrown has no stack trace, so the current call stack
                ' is appended to show where it was reported.
                Try
                    If String.IsNullOrWhiteSpace(ex.StackTrace) Then
                        lsMessage = lsMessage & Environment.NewLine & Environment.StackTrace
                    End If
                Catch
                    'don't annoy over stack traces
                End Try

                System.Diagnostics.Trace.WriteLine(lsMessage, lsCategory)
            End If
        Catch loError As Exception
            ' A failure while tracing is written under the Error category instead of being
            ' rethrown, so logging never breaks the caller.
            System.Diagnostics.Trace.WriteLine(lcsTestClass & "::" & lcsTestMethod & " Error: " & loError.ToString, gcsErrorCatagory)

        End Try

    End Sub

    ''' <summary>
    ''' The exception is traced before any report work, so the local trace is kept even if the
    ''' report fails.
    ''' </summary>
    Public Sub ReportException(ex As Exception)
        If ex Is Nothing Then
            Exit Sub
        Else
            TraceException(TraceLevel.Error, ex, gcsEMailCatagory)
        End If
        Try
            'Also post an exception report to the server
            Dim loExceptionDocument As New XmlDocument
            Dim loExceptionElement As XmlElement
            Dim loAssemblyNodeRoot As XmlAttribute
            Dim loEnvironmentNode As XmlNode
            Dim loAppDataNode As XmlNode

            ' A failure while building the document ends the method without posting anything.
            Try

                loExceptionElement = loExceptionDocument.CreateElement("ExceptionReport")
                loExceptionDocument.AppendChild(loExceptionElement)

                ' Each host or user value is read inside its own Try, so a missing setting drops
                ' only that attribute.
                loAppDataNode = loExceptionDocument.CreateNode(XmlNodeType.Element, "T4", "")
                loExceptionElement.AppendChild(loAppDataNode)
                XMLUtil.SaveAttribute(loAppDataNode, "AppName", gcsCatagory)
                Try
                    XMLUtil.SaveAttribute(loAppDataNode, "Version", GlobalCore.Host.Settings.Version)
                Catch
                End Try
                Try
                    XMLUtil.SaveAttribute(loAppDataNode, gcsSysCatagory, GlobalCore.Host.Settings.ServerType.ToString)
                Catch
                End Try
                Try
                    XMLUtil.SaveAttribute(loAppDataNode, "Firm", GlobalCore.Host.UserData.Firm)
                Catch
                End Try
                Try
                    XMLUtil.SaveAttribute(loAppDataNode, "User", GlobalCore.Host.UserData.Username)
                Catch
                End Try
                Try
                    XMLUtil.SaveAttribute(loAppDataNode, "Roles", GlobalCore.Host.UserData.MasterUser.Roles)
                Catch
                End Try
                Try
                    XMLUtil.SaveAttribute(loAppDataNode, "LoginResult", GlobalCore.Host.UserData.MasterUser.LoginResult.ToString)
                Catch
                End Try
                Try
                    XMLUtil.SaveAttribute(loAppDataNode, "IsConnected", GlobalCore.Host.IsConnected.ToString)
                Catch
                End Try
                Try
                    XMLUtil.SaveAttribute(loAppDataNode, "FormCount", GlobalCore.Forms.Count)
                Catch
                End Try

                ' Environment values have no guard of their own, so a failure here skips the whole
                ' report.
                loEnvironmentNode = loExceptionDocument.CreateNode(XmlNodeType.Element, "Environment", "")
                loExceptionElement.AppendChild(loEnvironmentNode)
                XMLUtil.SaveAttribute(loEnvironmentNode, "OS", GetOSVersion())
                XMLUtil.SaveAttribute(loEnvironmentNode, "CPU", GetCPUVersion())
                XMLUtil.SaveAttribute(loEnvironmentNode, "ProcessorCount", System.Environment.ProcessorCount)
                XMLUtil.SaveAttribute(loEnvironmentNode, "Is64BitProcess", System.Environment.Is64BitProcess)
                ' The / operator divides in floating point, so 10,000,000 bytes is written as
                ' about 9.54 MB and not truncated.
                XMLUtil.SaveAttribute(loEnvironmentNode, "WorkingSetMB", System.Environment.WorkingSet / 1024 / 1024)
                ' GetTotalMemory(True) forces a garbage collection before it measures.
                XMLUtil.SaveAttribute(loEnvironmentNode, "GCTotalMemory", System.GC.GetTotalMemory(True) / 1024 / 1024)

                ' Process details are optional: a failure keeps the attributes already added and
                ' goes on to the Error attribute.
                Try
                    Dim loProcessNode As XmlNode
                    loProcessNode = loExceptionDocument.CreateNode(XmlNodeType.Element, "Process", "")
                    loExceptionElement.AppendChild(loProcessNode)
                    Dim loCurrentProcess As Process
                    loCurrentProcess = Process.GetCurrentProcess()

                    XMLUtil.SaveAttribute(loProcessNode, "HandleCount", loCurrentProcess.HandleCount)
                    XMLUtil.SaveAttribute(loProcessNode, "NonpagedSystemMemorySizeMB", loCurrentProcess.NonpagedSystemMemorySize64 / 1024 / 1024)
                    XMLUtil.SaveAttribute(loProcessNode, "PagedMemorySizeMB", loCurrentProcess.PagedMemorySize64 / 1024 / 1024)
                    XMLUtil.SaveAttribute(loProcessNode, "PagedSystemMemorySizeMB", loCurrentProcess.PagedSystemMemorySize64 / 1024 / 1024)
                    XMLUtil.SaveAttribute(loProcessNode, "PeakPagedMemorySizeMB", loCurrentProcess.PeakPagedMemorySize64 / 1024 / 1024)
                    XMLUtil.SaveAttribute(loProcessNode, "PeakVirtualMemorySizeMB", loCurrentProcess.PeakVirtualMemorySize64 / 1024 / 1024)
                    XMLUtil.SaveAttribute(loProcessNode, "PeakWorkingSetMB", loCurrentProcess.PeakWorkingSet64 / 1024 / 1024)
                    XMLUtil.SaveAttribute(loProcessNode, "PrivateMemorySizeMB", loCurrentProcess.PrivateMemorySize64 / 1024 / 1024)

                    XMLUtil.SaveAttribute(loProcessNode, "Responding", loCurrentProcess.Responding)
                    XMLUtil.SaveAttribute(loProcessNode, "StartTime", loCurrentProcess.StartTime)
                    XMLUtil.SaveAttribute(loProcessNode, "ThreadCount", loCurrentProcess.Threads.Count)
                    XMLUtil.SaveAttribute(loProcessNode, "TotalProcessorTime", loCurrentProcess.TotalProcessorTime)
                    XMLUtil.SaveAttribute(loProcessNode, "UserProcessorTime", loCurrentProcess.UserProcessorTime)
                    XMLUtil.SaveAttribute(loProcessNode, "VirtualMemorySizeMB", loCurrentProcess.VirtualMemorySize64 / 1024 / 1024)
                    XMLUtil.SaveAttribute(loProcessNode, "WorkingSetMB", loCurrentProcess.WorkingSet64 / 1024 / 1024)

                Catch
                    'don't bother if there's a problem since this is not critical
                End Try

                XMLUtil.SaveAttribute(loExceptionElement, gcsErrorCatagory, ex.ToString)

            Catch eX2 As Exception
                Exit Sub
            End Try

            Dim lsBody(0) As Byte

            ' ASCII encoding writes any non-ASCII character, such as an accented user name, as a
            ' question mark.
            lsBody = (New System.Text.ASCIIEncoding).GetBytes(loExceptionDocument.OuterXml)

            ' Connect to the Web server.
            Dim lsUrl As String = GlobalCore.Host.Settings.ServerURL
            lsUrl = lsUrl & "/servers/acra.aspx"
            Dim loWebRequest As WebRequest = WebRequest.Create(lsUrl)
            ' Set the HttpWebRequestobject to POST, allows sending Output stream.
            loWebRequest.Method = "POST"
            ' Set Timeout to 10 seconds.
            loWebRequest.Timeout = 10000
            ' ContentLength must be set before GetRequestStream, and exactly that many bytes are
            ' then written.
            loWebRequest.ContentLength = lsBody.Length
            'Set ContentType property of the HttpWebRequest.
            loWebRequest.ContentType = "application/x-www-form-urlencoded"
            'Get the request stream.
            Dim loRequestStream As Stream = loWebRequest.GetRequestStream()
            ' Closing in Finally releases the request stream even if the write fails.
            Try
                'Write data to the request stream.
                loRequestStream.Write(lsBody, 0, lsBody.Length)
            Finally
                'Close the Stream object.
                loRequestStream.Close()
            End Try
            ' Get response from the Web server.
            Dim loWebResponse As WebResponse = loWebRequest.GetResponse()
            ' Close response and free resources
            loWebResponse.Close()

        Catch ex2 As Exception
            ' Posting failures, including the 10-second timeout, go to TraceException and not to
            ' ReportException, so a failed report never reports itself.
            TraceException(TraceLevel.Error, ex2, gcsEMailCatagory)

        End Try
    End Sub

End Module
