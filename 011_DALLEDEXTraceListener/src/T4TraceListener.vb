Option Explicit On
Option Strict On

Imports System.IO
Imports System.Threading.Thread
Imports System.Threading
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports Microsoft.Extensions.Configuration

''' <summary>
''' Purpose:    Common Trace file writer based on .Net TraceListener class.
''' </summary>
Public Class T4TraceListener
    Inherits System.Diagnostics.TraceListener

    Private Shared ReadOnly moTimerSyncRoot As New Object()

    Private msPath As String
    Private msFile As String

    Private mbTiming As Boolean = False
    Private mbClosed As Boolean = False

    Private moQueue As New LockFreeQueue
    ''' <summary>
    ''' Performance counter is accurate to a thousand of a second, which means that 
    ''' if we have threads logging at higher frequencies than milliseconds they can't be sorted accurately. 
    ''' To insure the proper order we will create a sequence number to use as a secondary sort field.
    ''' </summary>
    Private mlSequence As Long = 1000
    Private moTimer As Threading.Timer

    Private moConfig As TraceConfiguration
    Private moTraceFile As TraceFile
    Private moErrorFile As TraceFile
    Private moTimingFile As TimingFile
    Private moTraceConnection As TraceConnection

    Private mbDeleteOldFilesRunning As Boolean = False

    Public Sub New()

        CreateListener("")

    End Sub

    Public Sub New(ByVal psInitData As String)

        CreateListener(psInitData)

    End Sub

    ''' <summary>
    ''' Add T4TraceListener if it does not exist.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub AddListener()

        For Each myListener As System.Diagnostics.TraceListener In Trace.Listeners

            ' Only the exact type counts, so a subclass already registered does not stop another
            ' instance being added.
            If GetType(T4TraceListener).Equals(myListener.GetType) = True Then

                Exit Sub

            End If

        Next

        ' With AutoFlush, Trace calls Flush after every write. That only flushes file writers that
        ' are already open.
        Trace.AutoFlush = True
        Trace.IndentSize = 2
        Trace.Listeners.Add(New T4TraceListener)

    End Sub
    ''' <summary>
    ''' Create the writers etc.
    ''' </summary>
    ''' <param name="psInitData"></param>
    ''' <remarks></remarks>
    Private Sub CreateListener(psInitData As String)

        ' With IsThreadSafe returning True, Trace calls this listener without any lock. Concurrent
        ' callers rely on the lock-free queue alone.
        Trace.UseGlobalLock = False

        ' default to the current directory
        Dim moBuilder As New ConfigurationBuilder()
        ' A LogFilePath from appsettings.json replaces the Path from the T4TraceListener section.
        ' It gets a trailing separator added before BuildPath reads it.
        Dim msLogPath As String = moBuilder.SetBasePath(Directory.GetCurrentDirectory()).
            AddJsonFile("appsettings.json", optional:=True, reloadOnChange:=True).
            Build()("T4Logging:LogFilePath")

        Try
            moConfig = CType(System.Configuration.ConfigurationManager.GetSection("T4TraceListener"), TraceConfiguration)
        Catch ex As Exception
            Trace.WriteLine("Error getting T4TraceListener section: " & ex.ToString, "ERROR")
        End Try

        ' The instance always comes from the init data, whether or not a config section was found.
        If moConfig IsNot Nothing Then
            moConfig.Instance = psInitData
        Else
            moConfig = New TraceConfiguration(psInitData)
        End If

        If Not String.IsNullOrEmpty(msLogPath) Then
            moConfig.Path = msLogPath

            If Not moConfig.Path.EndsWith(Path.DirectorySeparatorChar) Then
                moConfig.Path &= Path.DirectorySeparatorChar
            End If
        End If

        ' This must run after moConfig has its final Path, because BuildPath reads poConfig.Path.
        Dim moPathAndFile As (path As String, file As String) = BuildPath(psInitData, moConfig)
        msPath = moPathAndFile.path
        msFile = moPathAndFile.file
        mbTiming = moConfig.Timing

        If moConfig.Streaming = True Then
            moTraceConnection = New TraceConnection(moConfig.Path, moConfig.Instance, moConfig)
            moTraceConnection.ReadyForMessages = True
        End If

        ' The timer starts after 100 ms and then fires every 100 ms. It is created after the
        ' connection so the first tick can already stream.
        moTimer = New Threading.Timer(AddressOf OnTimer, Nothing, 100, 100)

        ' Old log files matching the base name are purged at startup and again on each rollover.
        FileUtil.DeleteOldFiles(msPath, msFile & "*.T4Trace*Log*", 0, moConfig.KeepDays, 2000000000D)

    End Sub

    ''' <summary>
    ''' Dispose only closes the listener. Close may run more than once, since every step is guarded
    ''' by a null check.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Me.Close()
    End Sub
    ''' <summary>
    ''' Write object using Category = "Data"
    ''' </summary>
    ''' <param name="o"></param>
    ''' <remarks></remarks>
    Public Overloads Overrides Sub Write(o As Object)

        If o IsNot Nothing Then

            Write(o.ToString, "Data")

        End If

    End Sub
    ''' <summary>
    ''' Write object with given category
    ''' </summary>
    ''' <param name="o"></param>
    ''' <param name="category"></param>
    ''' <remarks></remarks>
    Public Overloads Overrides Sub Write(o As Object, category As String)

        If o IsNot Nothing Then

            Write(o.ToString, category)

        End If

    End Sub
    ''' <summary>
    ''' Write line to log.
    ''' </summary>
    ''' <param name="message"></param>
    ''' <param name="category"></param>
    ''' <remarks></remarks>
    <Security.SecurityCritical()>
    <HandleProcessCorruptedStateExceptions>
    Public Overloads Overrides Sub WriteLine(message As String, category As String)

        WriteLineImp(message, category)

    End Sub
    ''' <summary>
    ''' Write message.
    ''' </summary>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Overloads Overrides Sub Write(message As String)

        Write(message, "Data")

    End Sub
    ''' <summary>
    ''' Write message using Category = "Data"
    ''' </summary>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Overloads Overrides Sub WriteLine(message As String)

        WriteLine(message, "Data")

    End Sub
    ''' <summary>
    ''' Write with category message Write(message, category)
    ''' </summary>
    ''' <param name="message"></param>
    ''' <param name="category"></param>
    ''' <remarks></remarks>
    Public Overloads Overrides Sub Write(message As String, category As String)

        ' Every Write becomes a complete message of its own. Partial lines are never joined.
        WriteLine(message, category)

    End Sub
    ''' <summary>
    ''' Write message to log.
    ''' </summary>
    ''' <param name="o"></param>
    ''' <remarks></remarks>
    Public Overloads Overrides Sub WriteLine(o As Object)

        If o IsNot Nothing Then

            WriteLine(o.ToString, "Data")

        End If

    End Sub
    ''' <summary>
    ''' Write message to log.
    ''' </summary>
    ''' <param name="o"></param>
    ''' <param name="category"></param>
    ''' <remarks></remarks>
    Public Overloads Overrides Sub WriteLine(o As Object, category As String)

        If o IsNot Nothing Then

            WriteLine(o.ToString, category)

        End If

    End Sub
    ''' <summary>
    ''' Write message as category "FAIL"
    ''' </summary>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Overloads Overrides Sub Fail(message As String)

        WriteLine(message, "FAIL")

    End Sub
    Public Overloads Overrides Sub Fail(message As String, detailMessage As String)
        WriteLine(message & ", " & detailMessage, "FAIL")
    End Sub
    ''' <summary>
    ''' Format Traceevent for use as message.
    ''' </summary>
    ''' <param name="eventCache"></param>
    ''' <param name="source"></param>
    ''' <param name="eventType"></param>
    ''' <param name="id"></param>
    ''' <param name="data"></param>
    ''' <remarks></remarks>
    Public Overloads Overrides Sub TraceData(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer, data As Object)

        ' The event cache goes last in the text even though it is argument {0}.
        WriteLine(String.Format("Source: {1} id: {2} data: {3} eventcache: {0}", eventCache.ToString(), source, id, data), eventType.ToString())

    End Sub
    Public Overloads Overrides Sub TraceData(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer, ParamArray data() As Object)

        WriteLine(String.Format("Source: {1} id: {2} data: {3} eventcache: {0}", eventCache.ToString(), source, id, String.Join(", ", data)), eventType.ToString())

    End Sub
    Public Overloads Overrides Sub TraceEvent(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer)

        WriteLine(String.Format("Source: {1} id: {2} eventcache: {0}", eventCache.ToString(), source, id), eventType.ToString())

    End Sub
    ''' <summary>
    ''' Format Traceevent for use as message.
    ''' </summary>
    ''' <param name="eventCache"></param>
    ''' <param name="source"></param>
    ''' <param name="eventType"></param>
    ''' <param name="id"></param>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Overloads Overrides Sub TraceEvent(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer, message As String)

        ' Source, id and eventCache are not included in this message. The event type name becomes
        ' the category.
        WriteLine(message, eventType.ToString())

    End Sub
    ''' <summary>
    ''' Format Traceevent for use as message.
    ''' </summary>
    ''' <param name="eventCache"></param>
    ''' <param name="source"></param>
    ''' <param name="eventType"></param>
    ''' <param name="id"></param>
    ''' <param name="format"></param>
    ''' <param name="args"></param>
    ''' <remarks></remarks>
    Public Overloads Overrides Sub TraceEvent(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer, format As String, ParamArray args() As Object)

        WriteLine(String.Format(format, args), eventType.ToString())

    End Sub
    ''' <summary>
    ''' Format Traceevent for use as message.
    ''' </summary>
    ''' <param name="eventCache"></param>
    ''' <param name="source"></param>
    ''' <param name="id"></param>
    ''' <param name="message"></param>
    ''' <param name="relatedActivityId"></param>
    ''' <remarks></remarks>
    Public Overloads Overrides Sub TraceTransfer(eventCache As TraceEventCache, source As String, id As Integer, message As String, relatedActivityId As Guid)

        WriteLine(String.Format("Source: {1} id: {2} message: {3} eventcache: {0}, relatedActivityId: {4}", eventCache.ToString(), source, id, message, relatedActivityId), "Transfer")

    End Sub
    ''' <summary>
    ''' Pass this action to the write thread and return immediately.
    ''' </summary>
    ''' <param name="message"></param>
    ''' <param name="category"></param>
    ''' <remarks></remarks>
    Private Sub WriteLineImp(message As String, category As String)

        Try

            ' Messages are dropped without error once Close has run.
            If Not mbClosed AndAlso moTimer IsNot Nothing Then

                Dim miThreadId As Integer = CurrentThread.ManagedThreadId

                Dim moTraceMessage As New MsgTraceMessage
                moTraceMessage.Category = category
                moTraceMessage.Message = message
                moTraceMessage.Thread = miThreadId.ToString
                moTraceMessage.Time = HighResolutionDateTime.UtcNow
                moTraceMessage.IsCloudLogging = IsCloudCategory(category)

                ' Callers only pay for building one message and enqueueing it. All file and
                ' network work happens on the timer thread.
                moQueue.Enqueue(moTraceMessage)

            End If

        Catch ex As Exception
            ' swallow exceptions
        End Try

    End Sub
    ''' <summary>
    ''' Process the error, data, and timing files.
    ''' Note: Trying to use a Timer here to avoid the problem of combining 
    '''       streamwriters from different threads on shutdown
    ''' </summary>
    ''' <param name="state"></param>
    ''' <remarks></remarks>
    Private Sub OnTimer(state As Object)

        ' The lock is Shared, so it covers every listener instance in the process, not just this
        ' one. TryEnter with a zero timeout makes a tick return at once while another pass (a
        ' timer tick or Close) still holds the lock, so passes never overlap and nothing waits.
        If Threading.Monitor.TryEnter(moTimerSyncRoot, 0) Then

            Try

                Dim oTraceFileList As New List(Of MsgTraceMessage)
                Dim oTraceErrorList As New List(Of MsgTraceMessage)
                Dim oTraceTimingList As New List(Of MsgTraceMessage)

                Dim poList As ICollection = moQueue.DequeueAll()

                If poList IsNot Nothing AndAlso poList.Count > 0 Then

                    For Each oMsg As MsgTraceMessage In poList

                        ' Messages are stamped in UTC on the caller's thread and only converted to
                        ' local time here, which keeps the cost off the logging thread.
                        oMsg.Time = oMsg.Time.ToLocalTime()
                        oMsg.Sequence = mlSequence
                        ' This is only incremented while holding moTimerSyncRoot, so no
                        ' interlocked operation is needed. Numbering starts at 1000, which keeps
                        ' every real message after the header lines numbered 0 to 7.
                        mlSequence += 1 ' increment all logging sequences on all threads

                        Dim bError As Boolean = False
                        ' Matching is case-insensitive. Categories built from TraceEventType names
                        ' such as "Error" and "Warning" therefore land in the error list too.
                        Select Case UCase(oMsg.Category)
                            Case "ERROR", "FAIL", "SQLERROR", "EMAIL", "SUPPORT", "TXTMSG"
                                oTraceErrorList.Add(oMsg)
                                bError = True

                            Case "WARNING", "SQLWARNING"
                                oTraceErrorList.Add(oMsg)
                                bError = True

                            Case "TIMING"
                                oTraceTimingList.Add(oMsg)

                        End Select

                        ' Only non-error messages in a cloud category go to this list, and it is
                        ' only used for streaming. TIMING messages that are cloud categories are
                        ' also streamed.
                        If Not bError Then
                            If oMsg.IsCloudLogging Then
                                oTraceFileList.Add(oMsg)
                            End If
                        End If
                    Next
                    ' write out what we fetched
                    If moConfig.Saving AndAlso poList.Count > 0 Then
                        ' The trace file gets the whole batch, including errors and timing lines,
                        ' so the error file holds a second copy of those lines. Saving gates file
                        ' output only, not streaming.
                        moTraceFile = WriteToTraceFile(moTraceFile, False, poList)
                    End If

                    If moConfig.Saving AndAlso oTraceErrorList.Count > 0 Then
                        moErrorFile = WriteToTraceFile(moErrorFile, True, oTraceErrorList)
                    End If

                    If moTraceConnection IsNot Nothing Then
                        ' Within one batch, errors are streamed before the other messages, so the
                        ' stream is not strictly in sequence order.
                        If oTraceErrorList.Count > 0 Then
                            moTraceConnection.WriteLine(oTraceErrorList)
                        End If
                        If oTraceFileList.Count > 0 Then
                            moTraceConnection.WriteLine(oTraceFileList)
                        End If
                    End If

                    If mbTiming AndAlso oTraceTimingList.Count > 0 Then
                        moTimingFile = WriteToTimingFile(moTimingFile, oTraceTimingList)
                    End If

                End If

                ' The writers are disposed inside the same locked pass that wrote the final batch,
                ' so no other thread is using them.
                If mbClosed Then
                    ' close down -  dispose (which closes) any file streamwriter
                    Try
                        If moTraceConnection IsNot Nothing Then
                            moTraceConnection.Dispose()
                            moTraceConnection = Nothing
                        End If

                        If moTraceFile IsNot Nothing Then
                            moTraceFile.Dispose()
                            moTraceFile = Nothing
                        End If

                        If moErrorFile IsNot Nothing Then
                            moErrorFile.Dispose()
                            moErrorFile = Nothing
                        End If

                        If moTimingFile IsNot Nothing Then
                            moTimingFile.Dispose()
                            moTimingFile = Nothing
                        End If

                    Catch ex As Exception
                        ' swallow exceptions - even not sure who hears them
                    End Try

                End If

            Catch ex As Exception
                ' we don't want this sneaking back to any code that may be doing Write/WriteLine
                Try
                    ' Errors from a tick go to the Windows Application event log rather than back
                    ' to callers. Creating the source can fail without sufficient rights, and that
                    ' failure is swallowed too.
                    If Not EventLog.SourceExists("DALLEDEX") Then
                        ' Create the source, if it does not exist.
                        EventLog.CreateEventSource("DALLEDEX", "Application")
                    End If
                    ' write the event.
                    EventLog.WriteEntry("DALLEDEX", "T4TraceListener::OnTimer Error: " & ex.ToString(), EventLogEntryType.Error)
                Catch exx As Exception
                    ' swallow exceptions - even not sure who hears them
                End Try

            Finally
                Threading.Monitor.Exit(moTimerSyncRoot)
            End Try

        Else

            Return

        End If

    End Sub
    ''' <summary>
    ''' Write trace information to file
    ''' </summary>
    ''' <param name="poFile"></param>
    ''' <param name="pbErrorLog"></param>
    ''' <param name="poList"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function WriteToTraceFile(poFile As TraceFile, pbErrorLog As Boolean, poList As ICollection) As TraceFile

        Dim poWriteList As New ArrayList()

        ' The header lines are only added when a new file is opened, so each file starts with the
        ' environment details.
        If poFile Is Nothing Then
            poFile = New TraceFile(Path.Combine(msPath, msFile), moConfig.Instance, pbErrorLog)

            poWriteList.AddRange(TraceInitData())
        End If

        poWriteList.AddRange(poList)
        poFile.WriteLine(poWriteList)

        ' The size is checked after the write, so a file can exceed MaxFileSize by up to one
        ' batch. Setting the writer to Nothing makes the next batch open a new file, and that file
        ' gets the header lines again.
        If poFile.FileSize > moConfig.MaxFileSize Then
            poFile.Dispose()
            poFile = Nothing

            FileUtil.DeleteOldFiles(msPath, msFile & "*.T4Trace*Log*", 0, moConfig.KeepDays, 2000000000D)

        End If

        Return poFile

    End Function
    ''' <summary>
    ''' High level trace data.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function TraceInitData() As ICollection

        Dim oList As New List(Of MsgTraceMessage)

        Dim moTraceMessage As New MsgTraceMessage
        moTraceMessage.Category = "Trace"
        moTraceMessage.Thread = CurrentThread.GetHashCode.ToString
        ' Time zero and sequences 0 to 7 make these header lines sort ahead of all real messages.
        moTraceMessage.Time = New Date(0)
        moTraceMessage.Sequence = CLng(0)
        moTraceMessage.IsCloudLogging = IsCloudCategory("Trace")

        ' Each header value is collected in its own Try, so a failed lookup still yields a line
        ' carrying the error text.
        Try

            Dim curAssembly As Assembly = Assembly.GetExecutingAssembly()
            Dim msVersion As String = "0.0.0.0"

            Dim atList As Attribute() = Attribute.GetCustomAttributes(curAssembly)

            For Each oAttrib As Attribute In atList
                If TypeOf oAttrib Is AssemblyFileVersionAttribute Then
                    msVersion = CType(oAttrib, AssemblyFileVersionAttribute).Version
                    Exit For
                End If
            Next

            moTraceMessage.Message = String.Format("T4TraceListener version: [{0}]", msVersion)

        Catch ex As Exception
            moTraceMessage.Message = "Error getting DALLEDEX version: " & ex.ToString()
        End Try

        oList.Add(moTraceMessage)

        moTraceMessage = New MsgTraceMessage
        moTraceMessage.Category = "Trace"
        moTraceMessage.Thread = CurrentThread.GetHashCode.ToString
        moTraceMessage.Time = New Date(0)
        moTraceMessage.Sequence = CLng(1)
        moTraceMessage.IsCloudLogging = IsCloudCategory("Trace")

        Try

            moTraceMessage.Message = String.Format("Windows version: [{0}]",
                                                   System.Runtime.InteropServices.RuntimeInformation.OSDescription)

        Catch ex As Exception
            moTraceMessage.Message = "Error getting Windows version: " & ex.ToString()
        End Try

        oList.Add(moTraceMessage)

        moTraceMessage = New MsgTraceMessage
        moTraceMessage.Category = "Trace"
        moTraceMessage.Thread = CurrentThread.GetHashCode.ToString
        moTraceMessage.Time = New Date(0)
        moTraceMessage.Sequence = CLng(2)
        moTraceMessage.IsCloudLogging = IsCloudCategory("Trace")

        Try
            ' find "CORRECT" version for the current framework release
            ' https://support.microsoft.com/en-us/kb/3151800#ShowOSVersion
            If IsNewerVersion("4.0.30319.42000", Environment.Version.ToString()) Then
                moTraceMessage.Category = "Warning"
            End If

            Dim sBitness As String
            Select Case IntPtr.Size
                Case 4
                    sBitness = "32bit"
                Case 8
                    sBitness = "64bit"
                Case Else
                    sBitness = "IntPtr.Size=" & IntPtr.Size.ToString
            End Select

            moTraceMessage.Message = String.Format("Microsoft .Net Framework version detected [{0}], expecting [4.0.30319.42000], {1}, {2}",
                                                   Environment.Version.ToString(),
                                                   sBitness,
                                                   Get45PlusFromRegistry())

        Catch ex As Exception
            moTraceMessage.Message = "Error getting .Net Framework version: " & ex.ToString()
        End Try

        oList.Add(moTraceMessage)

        moTraceMessage = New MsgTraceMessage
        moTraceMessage.Category = "Trace"
        moTraceMessage.Thread = CurrentThread.GetHashCode.ToString
        moTraceMessage.Time = New Date(0)
        moTraceMessage.Sequence = CLng(3)
        moTraceMessage.IsCloudLogging = IsCloudCategory("Trace")

        Try

            moTraceMessage.Message = String.Format("GC.IsServerGC: [{0}], GC.LatencyMode: [{1}], Debugger.IsAttached: [{2}]",
                                                   (Runtime.GCSettings.IsServerGC.ToString()),
                                                   Runtime.GCSettings.LatencyMode.ToString(),
                                                   Debugger.IsAttached.ToString())

        Catch ex As Exception
            moTraceMessage.Message = "Error getting GarbageCollection/Debugger settings: " & ex.ToString()
        End Try

        oList.Add(moTraceMessage)

        moTraceMessage = New MsgTraceMessage
        moTraceMessage.Category = "Trace"
        moTraceMessage.Thread = CurrentThread.GetHashCode.ToString
        moTraceMessage.Time = New Date(0)
        moTraceMessage.Sequence = CLng(4)
        moTraceMessage.IsCloudLogging = IsCloudCategory("Trace")

        Try

            moTraceMessage.Message = String.Format("Environment: UserDomainName: [{0}], UserName: [{1}], UserInteractive: [{2}]",
                                                   Environment.UserDomainName,
                                                   Environment.UserName,
                                                   Environment.UserInteractive)

        Catch ex As Exception
            moTraceMessage.Message = "Error getting environment settings: " & ex.ToString()
        End Try

        oList.Add(moTraceMessage)

        moTraceMessage = New MsgTraceMessage
        moTraceMessage.Category = "Trace"
        moTraceMessage.Thread = CurrentThread.GetHashCode.ToString
        moTraceMessage.Time = New Date(0)
        moTraceMessage.Sequence = CLng(5)
        moTraceMessage.IsCloudLogging = IsCloudCategory("Trace")

        Try

            moTraceMessage.Message = String.Format("Processor: [{0}]", GetCPUVersion())

        Catch ex As Exception
            moTraceMessage.Message = "Error getting processor details: " & ex.ToString()
        End Try

        oList.Add(moTraceMessage)

        moTraceMessage = New MsgTraceMessage
        moTraceMessage.Category = "Trace"
        moTraceMessage.Thread = CurrentThread.GetHashCode.ToString
        moTraceMessage.Time = New Date(0)
        moTraceMessage.Sequence = CLng(6)
        moTraceMessage.IsCloudLogging = IsCloudCategory("Trace")

        Try

            moTraceMessage.Message = String.Format("Timezone: [{0}]", TimeZoneInfo.Local.ToString())

        Catch ex As Exception
            moTraceMessage.Message = "Error getting timezone details: " & ex.ToString()
        End Try

        oList.Add(moTraceMessage)

        Dim oStringBuilder As New Text.StringBuilder()
        oStringBuilder.AppendFormat("TraceListeners UseGlobalLock={0}, ", Trace.UseGlobalLock)

        For Each moListener As System.Diagnostics.TraceListener In Trace.Listeners

            oStringBuilder.Append(moListener.GetType.ToString())
            If Not moListener.IsThreadSafe Then oStringBuilder.Append(" (NOT ThreadSafe)")
            oStringBuilder.Append(", ")

        Next

        moTraceMessage = New MsgTraceMessage
        moTraceMessage.Category = "Trace"
        moTraceMessage.Thread = CurrentThread.GetHashCode.ToString
        moTraceMessage.Time = New Date(0)
        moTraceMessage.Sequence = CLng(7)
        ' Trim removes the trailing space and TrimEnd removes the final comma left by the loop.
        moTraceMessage.Message = oStringBuilder.ToString().Trim().TrimEnd(CChar(","))
        moTraceMessage.IsCloudLogging = IsCloudCategory("Trace")
        oList.Add(moTraceMessage)

        Return oList

    End Function

    Private Function IsNewerVersion(psNewer As String, psOlder As String) As Boolean

        ' Exactly three dot-separated parts are compared and any fourth part is ignored. For
        ' example, "4.0.30319.42000" against "4.0.30319.17929" returns False. Fewer than three
        ' parts throws, and the caller's Try turns that into an error line.
        Dim anVersion() As String = Split(psNewer, ".")
        Dim miVersPart1 As Int32 = Convert.ToInt32(anVersion(0))
        Dim miVersPart2 As Int32 = Convert.ToInt32(anVersion(1))
        Dim miVersPart3 As Int32 = Convert.ToInt32(anVersion(2))

        Dim anThisVersion() As String = Split(psOlder, ".")
        Dim miThisVersPart1 As Int32 = Convert.ToInt32(anThisVersion(0))
        Dim miThisVersPart2 As Int32 = Convert.ToInt32(anThisVersion(1))
        Dim miThisVersPart3 As Int32 = Convert.ToInt32(anThisVersion(2))

        If miVersPart1 > miThisVersPart1 Then
            Return True
        ElseIf miVersPart1 = miThisVersPart1 AndAlso miVersPart2 > miThisVersPart2 Then
            Return True
        ElseIf miVersPart1 = miThisVersPart1 AndAlso miVersPart2 = miThisVersPart2 AndAlso miVersPart3 > miThisVersPart3 Then
            Return True
        End If

        Return False

    End Function

    Private Function WriteToTimingFile(poFile As TimingFile, poList As ICollection) As TimingFile

        If poFile Is Nothing Then

            poFile = New TimingFile(Path.Combine(msPath, msFile), moConfig.Instance)

        End If

        poFile.WriteLine(poList)

        If poFile.FileSize > moConfig.MaxFileSize Then

            poFile.Dispose()
            poFile = Nothing

        End If

        Return poFile

    End Function

    ''' <summary>
    ''' Work out the path to the log file from the config file and provided instance config string.
    ''' For example: instance "svc_mis", app.config Path "d:\log\Trace\svc_mis.log"
    ''' returns "d:\log\Trace\" and "svc_mis"
    ''' </summary>
    ''' <param name="psInitData"></param>
    ''' <param name="poConfig"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function BuildPath(psInitData As String,
                                     poConfig As TraceConfiguration) As (path As String, file As String)

        Dim msPath As String = ""
        Dim msFile As String = ""

        If OSUtil.IsWindows Then
            ' When running inside Excel, the configured path is not used. Logs go under the local
            ' application data folder, in CTS\<init data>\Trace.
            If Process.GetCurrentProcess().MainModule.FileName.ToUpper.EndsWith("EXCEL.EXE") Then 'check if the location of the log files was passed in on the initdata
                msPath = String.Format("{0}\CTS\{1}\Trace\", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), psInitData)
                msFile = String.Format("{0}", psInitData)
            Else
                ' Without ":\", the configured path is treated as relative to the application
                ' folder.
                If InStr(poConfig.Path, ":\") = 0 Then ' if the path provided is relative then look in the same directory as the binaries
                    Dim msBinariesPath As String = Path.GetDirectoryName(AppContext.BaseDirectory)

                    'just temporary one liner code to take care of environments that update to the barebones path
                    If Right(msBinariesPath, 1) = "\" Then msBinariesPath = Left(msBinariesPath, Len(msBinariesPath) - 1)
                    ' A trailing "bin" folder is dropped. For example, a base directory of
                    ' "d:\app\bin\" becomes "d:\app", and a relative Path of "svc_mis\svc_mis"
                    ' then gives the folder "d:\app\Trace\svc_mis\" and the file "svc_mis".
                    If UCase(Right(msBinariesPath, 3)) = "BIN" Then msBinariesPath = Left(msBinariesPath, Len(msBinariesPath) - 3)
                    If Right(msBinariesPath, 1) = "\" Then msBinariesPath = Left(msBinariesPath, Len(msBinariesPath) - 1)

                    Dim sSplit() As String = Split(poConfig.Path, "\")
                    ' Only the first two segments are used, as folder and file. Any further
                    ' segments are ignored.
                    If sSplit.Count > 1 Then
                        msPath = sSplit(0)
                        msFile = sSplit(1)
                    Else
                        msPath = sSplit(0)
                        msFile = ""
                    End If

                    msPath = Path.Combine(msBinariesPath, "Trace", msPath) & Path.DirectorySeparatorChar
                Else
                    ' the path is explicit and must contain the file name along with it.
                    Dim miPos As Integer = poConfig.Path.LastIndexOf("\")
                    If miPos > 0 Then
                        msPath = Left(poConfig.Path, miPos)
                        msFile = Mid(poConfig.Path, miPos + 2)
                    Else
                        msPath = poConfig.Path
                        msFile = ""
                    End If

                    If Right(msPath, 1) <> "\" Then
                        msPath &= "\"
                    End If
                End If
                'instance name as a folder under the path
                'ACCPTS MULTIPLE INSTANCES CONCATENATED WITH COMMA(,)        
                If Not String.IsNullOrWhiteSpace(psInitData) Then
                    ' A comma means several instances share this listener, so no instance folder
                    ' is added.
                    If Not psInitData.Contains(",") Then
                        msPath &= psInitData & "\"
                    End If
                End If

                'if we don't have a file name use the executable name
                If msFile = "" Then
                    msFile = Path.GetFileNameWithoutExtension(System.AppDomain.CurrentDomain.BaseDirectory & System.AppDomain.CurrentDomain.FriendlyName)
                End If

            End If

            ' The first three characters, such as "D:\", must match a logical drive. Otherwise the
            ' drive letter is replaced with C, so the application still logs when the configured
            ' drive is missing.
            Dim sDrive As String = Left(msPath, 3).ToUpper
            Dim bValidDrive As Boolean = False
            For Each drive As String In System.IO.Directory.GetLogicalDrives
                If sDrive = drive.ToUpper Then
                    bValidDrive = True
                    Exit For
                End If
            Next

            If bValidDrive = False Then
                'No drive found, need to try something else, perhaps C drive?
                msPath = "C" + msPath.Substring(1)
                '   many apps do not exit if the path is not available, we still want to log in a different path
            End If

            Try

                ' A failure to create the folder is swallowed here. It only shows up later when a
                ' file is opened.
                If Not Directory.Exists(msPath) Then Directory.CreateDirectory(msPath)

            Catch ex As Exception
                ' doh!!!! swallow this exception
            End Try
        Else ' for linux or MacOS
            Dim sAssemblyFullPath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
            Dim fileName As String = System.IO.Path.GetFileName(poConfig.Path)
            ' An empty file name in the config falls back to the assembly name without its
            ' extension.
            msFile = If(String.IsNullOrEmpty(fileName), System.IO.Path.GetFileNameWithoutExtension(sAssemblyFullPath), fileName)

            If System.IO.Path.IsPathRooted(poConfig.Path) Then
                msPath = System.IO.Path.GetDirectoryName(poConfig.Path)
            Else
                Dim binary = System.IO.Path.GetDirectoryName(sAssemblyFullPath)
                Dim paths = binary.Split(System.IO.Path.DirectorySeparatorChar)
                ' Splitting an absolute Unix path leaves an empty first element. Putting "/" there
                ' lets Path.Combine rebuild a rooted path.
                paths(0) = "/"

                ' FindIndex cannot return 0 because paths(0) is now "/". For example,
                ' "/opt/app/bin/Release" gives "/opt/app" and then "/opt/app/Trace/". Without a
                ' "bin" segment, the parent of the binary folder is used.
                Dim i = Array.FindIndex(paths, Function(d) d.Equals("bin", StringComparison.InvariantCultureIgnoreCase))
                If i >= 0 Then
                    msPath = System.IO.Path.Combine(paths.Take(i).ToArray())
                Else
                    msPath = System.IO.Path.GetDirectoryName(binary)
                End If

                msPath = System.IO.Path.Combine(msPath, "Trace/")
            End If

            'ACCPTS MULTIPLE INSTANCES CONCATENATED WITH COMMA(,)
            If Not String.IsNullOrWhiteSpace(psInitData) Then
                If Not psInitData.Contains(",") Then
                    msPath = System.IO.Path.Combine(msPath, psInitData)
                End If
            End If

            Try
                If Not Directory.Exists(msPath) Then Directory.CreateDirectory(msPath)
            Catch ex As Exception
                ' doh!!!! swallow this exception
            End Try
        End If

        Return (msPath, msFile)

    End Function
    ''' <summary>
    ''' Set disposed flag so messages are not written after shutdown.
    ''' Close all files if there is anything to close.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Close()

        ' This flag is set first so WriteLineImp stops enqueueing, and so whichever pass holds the
        ' timer lock next sees it and disposes the writers after its last batch.
        mbClosed = True

        If moTimer IsNot Nothing Then

            moTimer.Dispose()
            moTimer = Nothing

        End If

        ' use the current thread to flush the final messages - either we wait for the thread or the thread synchronises with this after we exit

        SyncLock moTimerSyncRoot
            ' The connection is disposed under the lock, after any running tick has written its
            ' batch, and before the final flush, so OnTimer finds moTraceConnection as Nothing and
            ' the last batch only reaches the files.
            If moTraceConnection IsNot Nothing Then

                moTraceConnection.Dispose()
                moTraceConnection = Nothing

            End If

            OnTimer(Nothing)
        End SyncLock

    End Sub
    ''' <summary>
    ''' Flush the ActionProcess
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub Flush()

        ' The timer thread writes, rolls and disposes the files under this lock. The writers flush
        ' on every write, so while a tick holds the lock the flush is skipped, not waited for.
        If Threading.Monitor.TryEnter(moTimerSyncRoot, 0) Then

            Try
                If moTraceFile IsNot Nothing Then

                    moTraceFile.Flush()

                End If

                If moErrorFile IsNot Nothing Then

                    moErrorFile.Flush()

                End If
            Finally
                Threading.Monitor.Exit(moTimerSyncRoot)
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Set prompt for subsequent writes.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub WriteIndent()
        ' ignore indents
    End Sub
    ''' <summary>
    ''' Convert indent size and level into string.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetIndent() As String

        Return New String(Chr(32), IndentLevel * IndentSize)

    End Function
    ''' <summary>
    ''' Name of Listener.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Property Name As String
        Get
            Return MyBase.Name
        End Get
        Set(value As String)
            MyBase.Name = value
        End Set
    End Property
    ''' <summary>
    ''' Instance config information.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Config As TraceConfiguration
        Get
            Return moConfig
        End Get
    End Property

    ''' <summary>
    ''' This TraceListener is thread safe.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property IsThreadSafe As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Read processor data from the environment
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCPUVersion() As String

        ' http://en.wikipedia.org/wiki/Environment_variable
        ' Number of processors   NUMBER_OF_PROCESSORS	4
        Dim msCpuCount As String = Environment.GetEnvironmentVariable("NUMBER_OF_PROCESSORS")
        ' Architecture   PROCESSOR_ARCHITECTURE	x86
        Dim msArchitecture As String = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE")
        ' Identifier   PROCESSOR_IDENTIFIER	 """Intel64 Family 6 Model 94 Stepping 3, GenuineIntel """
        Dim msIdentifier As String = Environment.GetEnvironmentVariable("PROCESSOR_IDENTIFIER")
        ' Level   PROCESSOR_LEVEL	 Model
        Dim msLevel As String = Environment.GetEnvironmentVariable("PROCESSOR_LEVEL")
        ' Revision   PROCESSOR_REVISION	 5e03
        Dim msRevision As String = Environment.GetEnvironmentVariable("PROCESSOR_REVISION")

        Return String.Format("Architecture: {0}, Level: {1}, Revision: {2}, Identifier: {3}, Cores: {4}", msArchitecture, msLevel, msRevision, msIdentifier, msCpuCount)

    End Function

    ''' <summary>
    ''' This is for the benefit of ApplicationProcessor
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetPath() As String

        ' This default is returned, after the drive check, when no T4TraceListener is registered.
        Dim msTracePath As String = "d:\t4\trace\"

        For Each moListener As System.Diagnostics.TraceListener In Trace.Listeners

            If moListener.GetType Is GetType(T4TraceListener) Then

                ' This reads the private field of the registered instance, which is the folder
                ' BuildPath produced for it.
                msTracePath = CType(moListener, T4TraceListener).msPath

                Exit For

            End If

        Next

        Dim sDrive As String = Left(msTracePath, 3).ToUpper
        Dim bValidDrive As Boolean = False
        For Each drive As String In System.IO.Directory.GetLogicalDrives
            If sDrive = drive.ToUpper Then
                bValidDrive = True
                Exit For
            End If
        Next

        If bValidDrive = False Then
            'No drive found, need to try something else, perhaps C drive?
            msTracePath = "C" + msTracePath.Substring(1)
        End If

        Try

            If Not Directory.Exists(msTracePath) Then Directory.CreateDirectory(msTracePath)

        Catch ex As Exception
            ' swallow exception
        End Try

        Return msTracePath

    End Function

    ''' <summary>
    ''' http://msdn.microsoft.com/en-us/library/hh925567(v=vs.110).aspx
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Get45PlusFromRegistry() As String

        Return System.Runtime.InteropServices.RuntimeInformation.FrameworkDescription

    End Function

    ''' <summary>
    ''' checking the version using >= will enable forward compatibility,  
    ''' however you should always compile your code on newer versions of 
    ''' the framework to ensure your app works the same. 
    ''' http://msdn.microsoft.com/en-us/library/hh925568%28v=vs.110%29.aspx
    ''' </summary>
    ''' <param name="releaseKey"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckFor45PlusVersion(ByVal releaseKey As Integer) As String

        ' Thresholds are checked from the highest down, so the first match is the newest release
        ' that applies.
        If (releaseKey >= 460798) Then

            Return "4.7 or later"

        ElseIf (releaseKey >= 394802) Then

            Return "4.6.2 or later"

        ElseIf (releaseKey >= 394254) Then

            Return "4.6.1"

        ElseIf (releaseKey >= 393295) Then

            Return "4.6"

        ElseIf (releaseKey >= 379893) Then

            Return "4.5.2"

        ElseIf (releaseKey >= 378675) Then

            Return "4.5.1"

        ElseIf (releaseKey >= 378389) Then

            Return "4.5"

        Else

            ' This code should never execute. A non-null release key should mean 
            ' that 4.5 or later is installed.

            Return "No 4.5 or later version detected"

        End If

    End Function


    Private Function IsCloudCategory(category As String) As Boolean

        ' A "-category" entry excludes that category even when "*" or the category itself is also
        ' listed.
        Return (moConfig.CloudLogCategories.Contains("*") OrElse moConfig.CloudLogCategories.Contains(category)) AndAlso Not moConfig.CloudLogCategories.Contains("-" & category)

    End Function

End Class
