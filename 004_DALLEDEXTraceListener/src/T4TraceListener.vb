' Collects trace output from many threads cheaply and writes it to disk and an optional stream on
' one background timer. Every Write, WriteLine, Fail, TraceData, TraceEvent and TraceTransfer
' overload ends in WriteLineImp, which only stamps the message and puts it on a lock-free queue.
' Every 100 ms OnTimer drains the queue and numbers the messages. It then routes them by category
' to a main trace file, an error file, a streaming connection and a timing file. Files are created
' lazily with a header of environment details and rolled over once they pass the configured size.
' Close stops the timer and runs one last OnTimer under the shared lock to drain the queue and
' dispose every output.
Imports System.IO
Imports System.Configuration
Imports System.ComponentModel.Design
Imports System.Reflection
Imports System.Threading
''' <summary>
''' A TraceListener whose callers never do file or network I/O themselves; that work happens only on
''' the timer thread, guarded by moTimerSyncRoot.
''' </summary>
Public Class T4TraceListener
    Inherits System.Diagnostics.TraceListener

    ''' <summary>
    ''' Folder for trace files, set by BuildPath; on Windows it ends with a backslash so file names
    ''' can be appended directly.
    ''' </summary>
    Private msPath As String
    ''' <summary>
    ''' Base file name shared by the trace, error and timing files, and also the prefix used when
    ''' pruning old files.
    ''' </summary>
    Private msFile As String
    Private mbTiming As Boolean = False
    ''' <summary>
    ''' Set by Close; once true, WriteLineImp drops new messages and the next OnTimer disposes all
    ''' outputs.
    ''' </summary>
    Private mbClosed As Boolean = False
    ''' <summary>
    ''' Hand-off point between the calling threads (Enqueue) and the timer thread (DequeueAll).
    ''' </summary>
    Private moQueue As New LockFreeQueue
    ''' <summary>
    ''' Next sequence number, touched only inside OnTimer under the lock; it starts at 1000, while
    ''' the header lines from TraceInitData use 0 to 7.
    ''' </summary>
    Private mlSequence As Long = 1000

    Private moTimer As System.Threading.Timer
    Private moConfig As TraceConfiguration
    Private moTraceFile As TraceFile
    Private moErrorFile As TraceFile
    Private moTimingFile As TimingFile
    Private moTraceConnection As TraceConnection
    Private mbDeleteOldFilesRunning As Boolean = False
    ''' <summary>
    ''' Shared, so ticks, Flush and Close of all instances in the process exclude one another, not
    ''' just those of one listener.
    ''' </summary>
    Private Shared ReadOnly moTimerSyncRoot As New Object


#Region " Constructors "

    Public Sub New()
        Call CreateListener("")

    End Sub

    Public Sub New(ByVal psInitData As String)
        Call CreateListener(psInitData)
    End Sub

#End Region

    ''' <summary>
    ''' Registers a single instance with Trace; the check uses exact type equality, so a subclass
    ''' already in the list does not stop a second registration.
    ''' </summary>
    Public Shared Sub AddListener()
        For Each loListener As System.Diagnostics.TraceListener In Trace.Listeners
            If GetType(T4TraceListener).Equals(loListener.GetType) Then
                ' It's already in here!
                Exit Sub
            End If
        Next

        Trace.AutoFlush = True
        Trace.IndentSize = 2
        Trace.Listeners.Add(New T4TraceListener)

    End Sub

    ''' <summary>
    ''' Loads the "T4TraceListener" config section, or builds a configuration from psInitData if the
    ''' section is missing or unreadable; psInitData becomes the instance name either way.
    ''' </summary>
    Private Sub CreateListener(ByVal psInitData As String)
        ' Trace will not serialize calls into listeners; this relies on IsThreadSafe returning
        ' True and on the queue taking concurrent Enqueue calls.
        Trace.UseGlobalLock = False

        Try
            moConfig = ConfigurationManager.GetSection("T4TraceListener")

        Catch ex As Exception
            ' Oh well, no showing in this case..
        End Try

        If moConfig IsNot Nothing Then
            moConfig.Instance = psInitData
        Else
            moConfig = New TraceConfiguration(psInitData)
        End If

        ' BuildPath must run before the connection, the timer and the pruning below, because they
        ' use msPath and msFile.
        BuildPath(psInitData)


        ' Interval set to 0.1 second...

        If moConfig.Streaming Then
            moTraceConnection = New TraceConnection(moConfig.Path, moConfig.Instance, moConfig)
            moTraceConnection.ReadyForMessages = True
        End If

        ' First tick after 100 ms and then every 100 ms; ticks run on thread-pool threads and can
        ' overlap, which OnTimer handles with TryEnter.
        moTimer = New System.Threading.Timer(AddressOf OnTimer, Nothing, 100, 100)

        ' Prunes old files matching the base name at startup; the same call is repeated whenever a
        ' trace file rolls over.
        Call FileUtil.DeleteOldFiles(msPath, msFile & "*.T4Trace*Log*", 0, 7, 2000000000D)

    End Sub

    ''' <summary>
    ''' Closes whatever the disposing flag is, so both disposal paths drain the queue and release
    ''' the files.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Close()
    End Sub

    ''' <summary>
    ''' Nothing objects are ignored rather than written as empty lines; plain Write calls use the
    ''' category "Data".
    ''' </summary>
    Public Overloads Overrides Sub Write(ByVal o As Object)
        If o IsNot Nothing Then
            Call Write(o.ToString, "Data")
        End If
    End Sub

    Public Overloads Overrides Sub Write(ByVal o As Object, ByVal category As String)
        If o IsNot Nothing Then
            Call Write(o.ToString, category)
        End If
    End Sub

    <System.Security.SecurityCritical>
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions>
    Public Overloads Overrides Sub WriteLine(ByVal message As String, ByVal category As String)
        WriteLineImp(message, category)
    End Sub

    Public Overloads Overrides Sub Write(ByVal message As String)
        Call Write(message, "Data")
    End Sub

    Public Overloads Overrides Sub WriteLine(ByVal message As String)
        Call WriteLine(message, "Data")
    End Sub

    ''' <summary>
    ''' Write is routed to WriteLine, so each Write call becomes its own message instead of being
    ''' joined to the next one.
    ''' </summary>
    Public Overloads Overrides Sub Write(ByVal message As String, ByVal category As String)
        Call WriteLine(message, category)
    End Sub

    Public Overloads Overrides Sub WriteLine(ByVal o As Object)
        If o IsNot Nothing Then
            Call WriteLine(o.ToString, "Data")
        End If
    End Sub

    Public Overloads Overrides Sub WriteLine(ByVal o As Object, ByVal category As String)
        If o IsNot Nothing Then
            Call WriteLine(o.ToString, category)
        End If
    End Sub

    Public Overloads Overrides Sub Fail(ByVal message As String)
        Call WriteLine(message, "FAIL")
    End Sub

    Public Overloads Overrides Sub Fail(ByVal message As String, ByVal detailMessage As String)
        Call WriteLine(message & ", " & detailMessage, "FAIL")
    End Sub

    ' The following Trace Event methods route all incoming message to the WriteLine handler regardless of message type.  If required
    ' these events could preocess specific eventtypes differently (i.e. detect and process exceptions differently)

    Public Overloads Overrides Sub TraceData(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer, data As Object)
        ' The placeholders reorder the arguments so the event cache text comes last, e.g. "Source:
        ' App id: 5 data: x eventcache: ...". The category is the event type name, so
        ' TraceEventType.Error becomes "Error" and goes to the error file in OnTimer.
        Call WriteLine(String.Format("Source: {1} id: {2} data: {3} eventcache: {0}", eventCache.ToString, source, id, data), eventType.ToString)
    End Sub

    Public Overloads Overrides Sub TraceData(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer, ParamArray data() As Object)
        Call WriteLine(String.Format("Source: {1} id: {2} data: {3} eventcache: {0}", eventCache.ToString, source, id, String.Join(", ", data)), eventType.ToString)
    End Sub

    Public Overloads Overrides Sub TraceEvent(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer)
        Call WriteLine(String.Format("Source: {1} id: {2} eventcache: {0}", eventCache.ToString, source, id), eventType.ToString)
    End Sub

    Public Overloads Overrides Sub TraceEvent(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer, message As String)
        ' source and id are dropped here; only the message text and the event type name as
        ' category are kept.
        Call WriteLine(message, eventType.ToString)
    End Sub

    Public Overloads Overrides Sub TraceEvent(eventCache As TraceEventCache, source As String, eventType As TraceEventType, id As Integer, format As String, ParamArray args() As Object)
        Call WriteLine(String.Format(format, args), eventType.ToString)
    End Sub

    Public Overloads Overrides Sub TraceTransfer(eventCache As TraceEventCache, source As String, id As Integer, message As String, relatedActivityId As Guid)
        Call WriteLine(String.Format("Source: {1} id: {2} message: {3} eventcache: {0}, relatedActivityId: {4}", eventCache.ToString, source, id, message, relatedActivityId), "Transfer")
    End Sub

    ''' <summary>
    ''' Runs on the caller's thread, so it only captures the thread id and UTC time and enqueues.
    ''' Conversion to local time and sequencing wait for OnTimer. Any exception is swallowed so
    ''' tracing never breaks the caller.
    ''' </summary>
    Private Sub WriteLineImp(ByVal message As String, ByVal category As String)
        Try
            ' A Nothing timer means the listener has been closed, so later messages are dropped.
            If Not mbClosed AndAlso moTimer IsNot Nothing Then

                Dim liThread As Integer = Thread.CurrentThread.ManagedThreadId

                Dim loMessage As New MsgTraceMessage
                loMessage.Category = category
                loMessage.Message = message
                loMessage.Thread = liThread.ToString
                loMessage.Time = HighResolutionDateTime.UtcNow
                ' Cloud membership is decided now, while the category is at hand, and then carried
                ' on the message for OnTimer.
                loMessage.IsCloudLogging = Me.IsCloudCategory(category)

                Me.moQueue.Enqueue(loMessage)
            End If
        Catch ex As Exception
            ' Catch exceptions, since we do not want
            ' the ASP.NET application progress to be
            ' stalled due to the exception in WriteLine
        End Try
    End Sub

    ''' <summary>
    ''' Drains the queue and sends each batch to its outputs. It is called by the timer and once
    ''' more by Close, which already holds the lock.
    ''' </summary>
    Private Sub OnTimer(ByVal state As Object)
        ' A zero timeout makes a tick give up at once if another tick, Flush or Close holds the
        ' lock; the queued messages wait for the next tick. In Close this succeeds because Monitor
        ' is re-entrant on the same thread.
        If Monitor.TryEnter(moTimerSyncRoot, 0) Then
            Try
                Dim loCloudBuffer = New List(Of MsgTraceMessage)
                Dim loTraceBuffer = New List(Of MsgTraceMessage)
                Dim loTimingBuffer = New List(Of MsgTraceMessage)

                Dim loList As ICollection = Me.moQueue.DequeueAll

                If loList IsNot Nothing AndAlso loList.Count > 0 Then
                    For Each loMessage As MsgTraceMessage In loList
                        ' UTC from WriteLineImp is turned into local time here, off the caller's
                        ' thread.
                        loMessage.Time = loMessage.Time.ToLocalTime
                        loMessage.Sequence = Me.mlSequence
                        Me.mlSequence += 1
                        Dim lbProcessed As Boolean = False
                        ' Matching is case-insensitive, e.g. "Error" and "error" both hit the
                        ' first case. Error-like and warning categories go to the error buffer and
                        ' count as processed. TIMING goes to the timing buffer but stays
                        ' unprocessed, so it can still reach the cloud buffer.
                        Select Case UCase(loMessage.Category)
                            Case "ERROR", "FAIL", "SQLERROR", "EMAIL", "SUPPORT", "TXTMSG"
                                loTraceBuffer.Add(loMessage)
                                lbProcessed = True

                            Case "WARNING", "SQLWARNING"
                                loTraceBuffer.Add(loMessage)
                                lbProcessed = True

                            Case "TIMING"
                                loTimingBuffer.Add(loMessage)

                        End Select
                        ' Only unprocessed messages are streamed through the cloud buffer; errors
                        ' and warnings are streamed through loTraceBuffer instead, so none is sent
                        ' twice.
                        If lbProcessed = False Then
                            'streaming trace log
                            If loMessage.IsCloudLogging Then
                                loCloudBuffer.Add(loMessage)
                            End If
                        End If
                    Next

                    ' The main file gets the whole batch, errors and warnings included, so the
                    ' error file holds a copy of those lines.
                    If Me.moConfig.Saving AndAlso loList.Count > 0 Then
                        ' The returned reference replaces the field because WriteToTraceFile can
                        ' create a new file or return Nothing after a rollover.
                        Me.moTraceFile = Me.WriteToTraceFile(Me.moTraceFile, False, loList)
                    End If

                    If Me.moConfig.Saving AndAlso loTraceBuffer.Count > 0 Then
                        Me.moErrorFile = Me.WriteToTraceFile(Me.moErrorFile, True, loTraceBuffer)
                    End If

                    If Me.moTraceConnection IsNot Nothing AndAlso loTraceBuffer.Count > 0 Then
                        Me.moTraceConnection.WriteLine(loTraceBuffer)
                    End If

                    If Me.moTraceConnection IsNot Nothing AndAlso loCloudBuffer.Count > 0 Then
                        Me.moTraceConnection.WriteLine(loCloudBuffer)
                    End If

                    If Me.mbTiming AndAlso loTimingBuffer.Count > 0 Then
                        Me.moTimingFile = Me.WriteToTimingFile(Me.moTimingFile, loTimingBuffer)
                    End If
                End If

                ' After Close has set mbClosed, the batch above was the last one, so every output
                ' is disposed and cleared. One failure skips the disposals that follow it.
                If mbClosed Then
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
                    Catch
                        ' no op
                    End Try
                End If

            Catch ex As Exception
                ' Errors are reported to the Application event log under "DALLEDEX", creating the
                ' source if needed. That needs rights the process may lack, so failures here are
                ' ignored too.
                Try
                    If Not EventLog.SourceExists("DALLEDEX") Then
                        EventLog.CreateEventSource("DALLEDEX", "Application")
                    End If
                    EventLog.WriteEntry("DALLEDEX", "T4TraceListener::OnTimer Error: " + ex.ToString(), EventLogEntryType.Error)
                Catch
                    ' we are unable to create an event source such as when not admin or ASP.NET
                End Try
            Finally
                ' Always releases the lock, even after an error, so later ticks and Close are not
                ' blocked.
                Monitor.Exit(moTimerSyncRoot)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes a batch to the given file, or to a new one if poFile is Nothing. A new file first
    ''' gets the TraceInitData header lines. Once the file passes MaxFileSize it is disposed and
    ''' Nothing is returned. The next call then starts a new file with a fresh header, and old files
    ''' are pruned.
    ''' </summary>
    Private Function WriteToTraceFile(ByVal poFile As TraceFile, ByVal pbErrorLog As Boolean, ByVal poList As ICollection) As TraceFile
        Dim loFile As TraceFile = poFile
        Dim loList As ArrayList = New ArrayList

        If loFile Is Nothing Then
            ' pbErrorLog tells TraceFile whether this is the error log or the main log; both use
            ' the same path and base name.
            loFile = New TraceFile(Path.Combine(Me.msPath, Me.msFile), Me.moConfig.Instance, pbErrorLog)
            loList.AddRange(TraceInitData)
        End If

        loList.AddRange(poList)

        loFile.WriteLine(loList)

        If loFile.FileSize > Me.moConfig.MaxFileSize Then
            loFile.Dispose()
            loFile = Nothing

            Call FileUtil.DeleteOldFiles(Me.msPath, Me.msFile & "*.T4Trace*Log*", 0, 7, 2000000000D)
        End If
        Return loFile
    End Function

    ''' <summary>
    ''' Builds eight header lines with sequence 0 to 7 and time DateTime(0). Each detail sits in its
    ''' own Try, so one failing lookup gives an error line instead of losing the header.
    ''' </summary>
    Private Function TraceInitData() As ICollection
        Dim loNewList As New List(Of MsgTraceMessage)
        Dim loTraceMessage As New MsgTraceMessage
        loTraceMessage.Category = "Trace"
        ' Uses the thread's hash code rather than ManagedThreadId as in WriteLineImp.
        loTraceMessage.Thread = (Thread.CurrentThread.GetHashCode).ToString
        loTraceMessage.Time = New DateTime(0)
        loTraceMessage.Sequence = 0
        loTraceMessage.IsCloudLogging = Me.IsCloudCategory("Trace")
        Try
            Dim T4Assembly As Assembly = Assembly.GetExecutingAssembly()

            Dim T4Version As String = "0.0.0.0"
            For Each loAttribute As Attribute In Attribute.GetCustomAttributes(T4Assembly)
                If TypeOf loAttribute Is AssemblyFileVersionAttribute Then
                    T4Version = DirectCast(loAttribute, AssemblyFileVersionAttribute).Version
                    Exit For
                End If
            Next

            loTraceMessage.Message = String.Format("T4TraceListener version: [{0}]", T4Version)
        Catch ex As Exception
            loTraceMessage.Message = "Error getting DALLEDEX version: " & ex.ToString
        End Try

        loNewList.Add(loTraceMessage)

        loTraceMessage = New MsgTraceMessage
        loTraceMessage.Category = "Trace"
        loTraceMessage.Thread = (Thread.CurrentThread.GetHashCode).ToString
        loTraceMessage.Time = New DateTime(0)
        loTraceMessage.Sequence = 1
        loTraceMessage.IsCloudLogging = Me.IsCloudCategory("Trace")
        Try
            loTraceMessage.Message = String.Format("Windows version: [{0} - {1}]", My.Computer.Info.OSFullName, My.Computer.Info.OSVersion)
        Catch ex As Exception
            loTraceMessage.Message = "Error getting Windows version: " & ex.ToString
        End Try

        loNewList.Add(loTraceMessage)


        loTraceMessage = New MsgTraceMessage
        loTraceMessage.Category = "Trace"
        loTraceMessage.Thread = (Thread.CurrentThread.GetHashCode).ToString
        loTraceMessage.Time = New DateTime(0)
        loTraceMessage.Sequence = 2
        loTraceMessage.IsCloudLogging = Me.IsCloudCategory("Trace")
        Dim lsBitString As String
        Try
            ' Marks the line as a warning when the running runtime is older than 4.0.30319.42000
            ' in its first three parts; the revision is never compared.
            If IsNewerVersion("4.0.30319.42000", Environment.Version.ToString) Then
                loTraceMessage.Category = "Warning"
            End If
            ' IntPtr.Size gives pointer width: 4 bytes for a 32-bit process, 8 for 64-bit;
            ' anything else is reported as the raw size.
            Select Case IntPtr.Size
                Case 4
                    lsBitString = "32bit"
                Case 8
                    lsBitString = "64bit"
                Case Else
                    lsBitString = "IntPtr.Size=" & IntPtr.Size.ToString
            End Select
            loTraceMessage.Message = String.Format("Microsoft .Net Framework version detected [{0}], expecting [4.0.30319.42000], {1}, {2}", Environment.Version.ToString, lsBitString, Get45PlusFromRegistry())
        Catch ex As Exception
            loTraceMessage.Message = "Error getting .Net Framework version: " & ex.ToString
        End Try
        loNewList.Add(loTraceMessage)


        loTraceMessage = New MsgTraceMessage
        loTraceMessage.Category = "Trace"
        loTraceMessage.Thread = (Thread.CurrentThread.GetHashCode).ToString
        loTraceMessage.Time = New DateTime(0)
        loTraceMessage.Sequence = 3
        loTraceMessage.IsCloudLogging = Me.IsCloudCategory("Trace")
        Try
            loTraceMessage.Message = String.Format("GC.IsServerGC: [{0}], GC.LatencyMode: [{1}], Debugger.IsAttached: [{2}]",
                                        System.Runtime.GCSettings.IsServerGC.ToString,
                                        System.Runtime.GCSettings.LatencyMode.ToString,
                                        System.Diagnostics.Debugger.IsAttached.ToString)
        Catch ex As Exception
            loTraceMessage.Message = "Error getting GarbageCollection/Debugger settings: " & ex.ToString
        End Try
        loNewList.Add(loTraceMessage)


        loTraceMessage = New MsgTraceMessage
        loTraceMessage.Category = "Trace"
        loTraceMessage.Thread = (Thread.CurrentThread.GetHashCode).ToString
        loTraceMessage.Time = New DateTime(0)
        loTraceMessage.Sequence = 4
        loTraceMessage.IsCloudLogging = Me.IsCloudCategory("Trace")
        Try
            loTraceMessage.Message = String.Format("Environment: UserDomainName: [{0}], UserName: [{1}], UserInteractive: [{2}]", Environment.UserDomainName, Environment.UserName, Environment.UserInteractive)
        Catch ex As Exception
            loTraceMessage.Message = "Error getting environment settings: " & ex.ToString
        End Try
        loNewList.Add(loTraceMessage)

        loTraceMessage = New MsgTraceMessage
        loTraceMessage.Category = "Trace"
        loTraceMessage.Thread = (Thread.CurrentThread.GetHashCode).ToString
        loTraceMessage.Time = New DateTime(0)
        loTraceMessage.Sequence = 5
        loTraceMessage.IsCloudLogging = Me.IsCloudCategory("Trace")
        Try
            loTraceMessage.Message = String.Format("Processor: [{0}]", GetCPUVersion)
        Catch ex As Exception
            loTraceMessage.Message = "Error getting processor details: " & ex.ToString
        End Try
        loNewList.Add(loTraceMessage)

        loTraceMessage = New MsgTraceMessage
        loTraceMessage.Category = "Trace"
        loTraceMessage.Thread = (Thread.CurrentThread.GetHashCode).ToString
        loTraceMessage.Time = New DateTime(0)
        loTraceMessage.Sequence = 6
        loTraceMessage.IsCloudLogging = Me.IsCloudCategory("Trace")
        Try
            loTraceMessage.Message = String.Format("Timezone: [{0}]", TimeZoneInfo.Local.ToString)
        Catch ex As Exception
            loTraceMessage.Message = "Error getting timezone details: " & ex.ToString
        End Try
        loNewList.Add(loTraceMessage)

        Dim tsb As New Text.StringBuilder
        tsb.AppendFormat("TraceListeners UseGlobalLock={0}, ", Trace.UseGlobalLock)

        ' Lists every registered listener type, flagging those that report themselves as not
        ' thread-safe.
        For Each t As System.Diagnostics.TraceListener In Trace.Listeners
            tsb.Append(t.GetType().ToString())
            If t.IsThreadSafe = False Then
                tsb.Append(" (NOT ThreadSafe)")
            End If
            tsb.Append(", ")
        Next

        loTraceMessage = New MsgTraceMessage
        loTraceMessage.Category = "Trace"
        loTraceMessage.Thread = (Thread.CurrentThread.GetHashCode).ToString
        loTraceMessage.Time = New DateTime(0)
        loTraceMessage.Sequence = 7
        ' Trims the trailing ", " left by the loop, e.g. "..., T4TraceListener, " becomes "...,
        ' T4TraceListener".
        loTraceMessage.Message = tsb.ToString.Trim().TrimEnd(","c)
        loTraceMessage.IsCloudLogging = Me.IsCloudCategory("Trace")
        loNewList.Add(loTraceMessage)

        Return loNewList
    End Function

    ''' <summary>
    ''' Compares only major, minor and build; both strings need at least three dot-separated numeric
    ''' parts, or the conversion throws. Example: ("4.0.30319.42000", "4.0.30319.34209") has equal
    ''' first three parts, so it returns False.
    ''' </summary>
    Private Function IsNewerVersion(ByVal psNewer As String, ByVal psOlder As String) As Boolean
        Dim lsNewerBits() As String = Split(psNewer, ".")
        Dim lbReturn As Boolean
        Dim liNewerMajor As Integer = Convert.ToInt32(lsNewerBits(0))
        Dim liNewerMinor As Integer = Convert.ToInt32(lsNewerBits(1))
        Dim liNewerBuild As Integer = Convert.ToInt32(lsNewerBits(2))

        Dim lsOlderBits() As String = Split(psOlder, ".")
        Dim liOlderMajor As Integer = Convert.ToInt32(lsOlderBits(0))
        Dim liOlderMinor As Integer = Convert.ToInt32(lsOlderBits(1))
        Dim liOlderBuild As Integer = Convert.ToInt32(lsOlderBits(2))

        If liNewerMajor > liOlderMajor Then
            lbReturn = True
        ElseIf liNewerMajor = liOlderMajor AndAlso liNewerMinor > liOlderMinor Then
            lbReturn = True
        ElseIf liNewerMajor = liOlderMajor AndAlso liNewerMinor = liOlderMinor AndAlso liNewerBuild > liOlderBuild Then
            lbReturn = True
        Else
            lbReturn = False
        End If

        Return lbReturn
    End Function

    ''' <summary>
    ''' Same lazy-create and roll-over pattern as WriteToTraceFile, but without a header and without
    ''' pruning old files.
    ''' </summary>
    Private Function WriteToTimingFile(ByVal poFile As TimingFile, ByVal poList As ICollection) As TimingFile
        If poFile Is Nothing Then
            poFile = New TimingFile(Me.msPath & Me.msFile, Me.moConfig.Instance)
        End If

        poFile.WriteLine(poList)

        If poFile.FileSize > Me.moConfig.MaxFileSize Then
            poFile.Dispose()
            poFile = Nothing
        End If
        Return poFile
    End Function

    ''' <summary>
    ''' Sets msPath and msFile from the configured path, the app location and psInitData, then
    ''' creates the folder. Windows and other systems take separate branches.
    ''' </summary>
    Private Sub BuildPath(ByVal psInitData As String)

        If OSUtil.IsWindows() Then
            ' No ":\" means a relative path, which is resolved against the application folder.
            If InStr(moConfig.Path, ":\") = 0 Then
                Dim lsTemp As String = Path.GetDirectoryName(AppContext.BaseDirectory)
                ' Trims a trailing backslash, a trailing "bin" and another backslash. Example: a
                ' base directory of "C:\App\bin\" gives "C:\App".
                If Right(lsTemp, 1) = "\" Then lsTemp = Left(lsTemp, Len(lsTemp) - 1)
                If UCase(Right(lsTemp, 3)) = "BIN" Then lsTemp = Left(lsTemp, Len(lsTemp) - 3)
                If Right(lsTemp, 1) = "\" Then lsTemp = Left(lsTemp, Len(lsTemp) - 1)

                ' The first segment of the relative path is a folder under Trace and the second is
                ' the file name. Example: "Logs\Service" gives msPath "C:\App\Trace\Logs\" and
                ' msFile "Service". Any further segments are ignored.
                Dim lsTemp2 As String() = Split(moConfig.Path, "\")
                If lsTemp2.Length > 1 Then
                    Me.msPath = lsTemp2(0)
                    Me.msFile = lsTemp2(1)
                Else
                    Me.msPath = lsTemp2(0)
                    Me.msFile = ""
                End If

                Me.msPath = lsTemp & "\Trace\" & Me.msPath & "\"

            Else
                ' Full path given in app.config
                Dim liPos As Integer = moConfig.Path.LastIndexOf("\")
                ' liPos is zero-based while Mid is one-based, so liPos + 2 starts just after the
                ' last backslash. Example: "D:\Logs\app" gives msPath "D:\Logs" and msFile "app".
                If liPos > 0 Then
                    Me.msPath = Left(moConfig.Path, liPos)
                    Me.msFile = Mid(moConfig.Path, liPos + 2)
                Else
                    Me.msPath = moConfig.Path
                    Me.msFile = ""
                End If
                If Right(msPath, 1) <> "\" Then msPath &= "\"
            End If

            ' Init data without a comma is taken as an extra subfolder; with a comma it only
            ' serves as the instance name.
            If Not String.IsNullOrWhiteSpace(psInitData) AndAlso Not psInitData.Contains(",") Then
                Me.msPath &= psInitData & "\"
            End If

            ' No file name? Use EXE file without extension..
            If msFile = "" Then
                Me.msFile = Path.GetFileNameWithoutExtension(System.Windows.Forms.Application.ExecutablePath)
            End If

            ' Ensure we have a drive that actually exists, otherwise use C instead
            Dim lsDrive As String = Microsoft.VisualBasic.Left(Me.msPath, 3).ToUpper
            Dim lbFound As Boolean = False
            For Each drive In Directory.GetLogicalDrives
                If lsDrive = drive.ToUpper Then
                    lbFound = True
                    Exit For
                End If
            Next

            If lbFound = False Then
                Me.msPath = "C" & Me.msPath.Substring(1)
            End If

            ' Folder creation failures are ignored; the file classes then meet the missing folder
            ' when they write.
            Try
                If Not Directory.Exists(Me.msPath) Then
                    Directory.CreateDirectory(Me.msPath)
                End If
            Catch ex As Exception
                ' Oh dear...  Who cares...
            End Try

        Else

            Dim assembly_path = Assembly.GetExecutingAssembly().Location
            Dim configured_file = Path.GetFileName(Me.moConfig.Path)
            ' Takes the file name from the configured path, or else from the assembly name without
            ' its extension.
            Me.msFile = If(String.IsNullOrEmpty(configured_file), Path.GetFileNameWithoutExtension(assembly_path), configured_file)

            If Not Path.IsPathRooted(Me.moConfig.Path) Then
                Dim assembly_dir = Path.GetDirectoryName(assembly_path)

                ' Splitting an absolute Unix path leaves an empty first element, so it is replaced
                ' by "/" to keep the rebuilt path rooted. Example: "/opt/app/bin/Debug" finds
                ' "bin" at index 3, and Path.Combine("/", "opt", "app") gives "/opt/app", then
                ' "/opt/app/Trace/".
                Dim parts = assembly_dir.Split(Path.DirectorySeparatorChar)
                parts(0) = "/"
                Dim bin_idx = Array.FindIndex(parts, Function(d) d.Equals("bin", StringComparison.InvariantCultureIgnoreCase))
                If bin_idx >= 0 Then
                    Me.msPath = Path.Combine(parts.Take(bin_idx).ToArray)
                Else
                    ' Without a "bin" segment the parent of the assembly folder is used.
                    Me.msPath = Path.GetDirectoryName(assembly_dir)
                End If
                Me.msPath = Path.Combine(Me.msPath, "Trace/")
            Else
                Me.msPath = Path.GetDirectoryName(Me.moConfig.Path)
            End If

            If Not String.IsNullOrWhiteSpace(psInitData) AndAlso Not psInitData.Contains(",") Then
                Me.msPath = Path.Combine(Me.msPath, psInitData)
            End If

            Try
                If Not Directory.Exists(Me.msPath) Then
                    Directory.CreateDirectory(Me.msPath)
                End If
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Setting mbClosed first stops new messages at once. Disposing the timer prevents new ticks.
    ''' Monitor.Enter, unlike TryEnter elsewhere, blocks until any running tick ends. The connection
    ''' is disposed before the final drain, so the last batch goes only to files.
    ''' </summary>
    Public Overrides Sub Close()
        Me.mbClosed = True

        If moTimer IsNot Nothing Then
            moTimer.Dispose()
            moTimer = Nothing
        End If

        Monitor.Enter(moTimerSyncRoot)
        Try
            If moTraceConnection IsNot Nothing Then
                moTraceConnection.Dispose()
                moTraceConnection = Nothing
            End If

            ' The lock is already held, and Monitor is re-entrant, so this OnTimer call does run.
            ' It writes the remaining messages and then disposes the files because mbClosed is
            ' set.
            OnTimer(Nothing)
        Finally
            Monitor.Exit(moTimerSyncRoot)
        End Try
    End Sub

    Public Overrides Sub Flush()

        ' Skips the flush, instead of waiting, while a tick holds the lock; only the trace and
        ' error files are flushed.
        If Monitor.TryEnter(moTimerSyncRoot, 0) Then
            Try
                If moTraceFile IsNot Nothing Then
                    moTraceFile.Flush()
                End If
                If moErrorFile IsNot Nothing Then
                    moErrorFile.Flush()
                End If
            Finally
                Monitor.Exit(moTimerSyncRoot)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Left empty so the base class never writes indent text of its own between messages.
    ''' </summary>
    Protected Overrides Sub WriteIndent()
    End Sub

    Private Function GetIndent() As String
        ' Example: IndentLevel 3 with IndentSize 2 (the size AddListener sets) gives 6 spaces.
        Return New String(" "c, Me.IndentLevel * Me.IndentSize)
    End Function

    Public Overrides Property Name() As String
        Get
            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            MyBase.Name = value
        End Set
    End Property

    ''' <summary>
    ''' Reports thread safety to Trace, which together with UseGlobalLock = False allows concurrent
    ''' calls into WriteLineImp.
    ''' </summary>
    Public Overrides ReadOnly Property IsThreadSafe() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Reads the processor details from environment variables; a missing variable appears as an
    ''' empty field in the result.
    ''' </summary>
    Public Function GetCPUVersion() As String
        Dim lsCores As String = System.Environment.GetEnvironmentVariable("NUMBER_OF_PROCESSORS")
        Dim lsArch As String = System.Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE")
        Dim lsId As String = System.Environment.GetEnvironmentVariable("PROCESSOR_IDENTIFIER")
        Dim lsLevel As String = System.Environment.GetEnvironmentVariable("PROCESSOR_LEVEL")
        Dim lsRevision As String = System.Environment.GetEnvironmentVariable("PROCESSOR_REVISION")

        Return String.Format("Architecture: {0}, Level: {1}, Revision: {2}, Identifier: {3}, Cores: {4}", lsArch, lsLevel, lsRevision, lsId, lsCores)
    End Function

    ''' <summary>
    ''' Returns the folder of the first registered instance, or the built-in default when none is
    ''' registered. It applies the same drive-exists check and folder creation as BuildPath.
    ''' </summary>
    Public Shared Function GetPath() As String
        Dim lsTrace As String = "d:\t4\trace\"

        For Each loListener As System.Diagnostics.TraceListener In Trace.Listeners
            If loListener.GetType Is GetType(T4TraceListener) Then
                lsTrace = CType(loListener, T4TraceListener).msPath
                ' Assume just the first...
                Exit For
            End If
        Next

        ' Ensure we have a drive that actually exists, otherwise use C instead
        Dim lsDrive As String = Microsoft.VisualBasic.Left(lsTrace, 3).ToUpper
        Dim lbFound As Boolean = False
        For Each drive In Directory.GetLogicalDrives
            If lsDrive = drive.ToUpper Then
                lbFound = True
                Exit For
            End If
        Next

        If lbFound = False Then
            lsTrace = "C" & lsTrace.Substring(1)
        End If

        Try
            If Not Directory.Exists(lsTrace) Then
                Directory.CreateDirectory(lsTrace)
            End If
        Catch ex As Exception
            ' Oh well, try without appending anything new...
        End Try

        Return lsTrace
    End Function

    Private Function Get45PlusFromRegistry() As String
        Const subkey As String = "SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\"

        ' Opens the 32-bit registry view of HKEY_LOCAL_MACHINE; a missing key or Release value
        ' gives the "not detected" text.
        Using ndpKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32).OpenSubKey(subkey)
            If ndpKey IsNot Nothing AndAlso ndpKey.GetValue("Release") IsNot Nothing Then
                Return ".NET Framework Version " & CheckFor45PlusVersion(CInt(ndpKey.GetValue("Release")))
            Else
                Return ".NET Framework Version 4.5 or later is not detected."
            End If
            ' Checking the version using >= will enable forward compatibility, 
            ' However, you should always compile your code on newer versions of the framework to ensure your app works the same.
        End Using
    End Function

    ''' <summary>
    ''' Checks thresholds from the highest down, so the first one that matches wins. Example: 394802
    ''' passes the second test and returns "4.6.2 or later".
    ''' </summary>
    Private Function CheckFor45PlusVersion(ByVal releaseKey As Integer) As String
        If releaseKey >= 460798 Then
            Return "4.7 or later"
        ElseIf releaseKey >= 394802 Then
            Return "4.6.2 or later"
        ElseIf releaseKey >= 394254 Then
            Return "4.6.1"
        ElseIf releaseKey >= 393295 Then
            Return "4.6"
        ElseIf releaseKey >= 379893 Then
            Return "4.5.2"
        ElseIf releaseKey >= 378675 Then
            Return "4.5.1"
        ElseIf releaseKey >= 378389 Then
            Return "4.5"
        End If
        Return "No 4.5 or later version detected"
    End Function

    Private Function IsCloudCategory(category As String) As Boolean
        ' The category is upper-cased before the lookup, so "Error" and "error" both look up
        ' "ERROR" in the configured list.
        Return moConfig.CloudLogCategories.Contains(category.ToUpper)
    End Function
End Class
