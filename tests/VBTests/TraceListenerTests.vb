Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports DALLEDEX.TraceListener
Imports DALLEDEX.TraceListener.Logging
Imports Microsoft.Extensions.Logging
Imports Xunit

''' <summary>
''' T4TraceListener (004 + 011): trace and error logs, rollover with zipping, purge of old logs,
''' the timing file and the ILogger bridge.
''' </summary>
Public Class TraceListenerTests
    Implements IDisposable

    ''' <summary>
    ''' Folder for the current test, set by NewDir and deleted with its contents by Dispose. xUnit
    ''' builds a new instance of the class for each test, so each test gets its own folder. If a
    ''' test never calls NewDir, it stays Nothing and Dispose deletes nothing.
    ''' </summary>
    Private msDir As String

    Private Function NewDir() As String
        ' The GUID in "N" format (32 hex digits, no dashes) gives each test a unique folder, so
        ' file patterns such as "*.T4TraceLog" see only that test's logs.
        msDir = Path.Combine(Path.GetTempPath(), "t4trace_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(msDir)
        Return msDir
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes the zips and CSV files the listener leaves behind
        ' after Close.
        If msDir IsNot Nothing Then Directory.Delete(msDir, True)
    End Sub

    Private Shared Function WaitFor(poCheck As Func(Of Boolean)) As Boolean
        ' Polls every 50 ms for up to 10 seconds. The last check after the loop lets a condition
        ' that turns true right at the deadline still count. On timeout it returns False, and
        ' callers either assert on that or go on with what they last read.
        Dim ldEnd As Date = Date.Now.AddSeconds(10)
        While Date.Now < ldEnd
            If poCheck() Then Return True
            Thread.Sleep(50)
        End While
        Return poCheck()
    End Function

    ''' <summary>Text of a log that the listener may still hold open.</summary>
    Private Shared Function ReadShared(psFile As String) As String
        ' FileShare.ReadWrite Or FileShare.Delete lets the file open while the listener still
        ' holds it for writing. Without it, the open would fail with a sharing violation until the
        ' listener closed the file.
        Using loStream As New FileStream(psFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            Using loReader As New StreamReader(loStream)
                Return loReader.ReadToEnd()
            End Using
        End Using
    End Function

    Private Shared Function ReadZip(psZip As String) As String
        Using loZip As ZipArchive = ZipFile.OpenRead(psZip)
            ' Only the first entry of the archive is read; the tests expect each .t4zip to hold
            ' the log there.
            Using loReader As New StreamReader(loZip.Entries(0).Open())
                Return loReader.ReadToEnd()
            End Using
        End Using
    End Function

    Private Shared Function OneFile(psDir As String, psPattern As String) As String
        ' SingleOrDefault returns Nothing when no file matches and throws when more than one does.
        ' Each pattern must therefore pick out one file in the test's folder.
        Return Directory.GetFiles(psDir, psPattern).SingleOrDefault()
    End Function

    ''' <summary>Text of the only file matching the pattern once it holds psExpected, else "".</summary>
    Private Shared Function WaitForText(psDir As String, psPattern As String, psExpected As String) As String
        Dim lsText As String = ""
        ' The file is read again on every poll because the listener writes in the background.
        ' lsText keeps the last read even on timeout, so the caller's asserts report what the file
        ' held.
        WaitFor(Function()
                    Dim lsFile = OneFile(psDir, psPattern)
                    lsText = If(lsFile Is Nothing, "", ReadShared(lsFile))
                    Return lsText.Contains(psExpected)
                End Function)
        Return lsText
    End Function

    Private Shared Function Entries(psText As String) As List(Of XElement)
        ' Each non-empty line must be one XML element. Splitting on both CR and LF with
        ' RemoveEmptyEntries copes with CRLF endings. A malformed line throws from XElement.Parse
        ' and fails the test.
        Return psText.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) XElement.Parse(l)).ToList()
    End Function

    <Fact>
    Public Sub ListenerWritesTraceLogAndCopiesErrorsToErrorLog()
        Dim lsDir = NewDir()
        ' Log files are named from the path prefix "app", then the process id, then more text, as
        ' the patterns below show.
        Dim loListener As New T4TraceListener(Path.Combine(lsDir, "app") & ",5")
        Trace.Listeners.Add(loListener)
        Try
            ' The embedded newline later comes back as the literal characters \n\r, so the entry
            ' still fits on one physical line.
            Trace.WriteLine("line one" & Environment.NewLine & "line two", "Orders")
            ' The category "ERROR" sends this line to the error log as well as the trace log.
            Trace.WriteLine("disk full", "ERROR")
            ' TraceWarning arrives under the category "Warning" and is copied to the error log
            ' like "ERROR".
            Trace.TraceWarning("slow answer")
            ' Trace.Write with no category is logged under "Data".
            Trace.Write("plain")

            Dim lsPid As String = Process.GetCurrentProcess().Id.ToString()
            ' Waiting for "plain", the last message, is enough, since the asserts below expect all
            ' four messages in the file in the order they were written.
            Dim lsTrace = WaitForText(lsDir, "app_" & lsPid & "_*.T4TraceLog", "plain")
            Dim loLines = Entries(lsTrace)

            ' 8 header lines (sequences 0-7) open the file, then the messages in order
            Assert.Equal(Enumerable.Range(0, 8).Select(Function(i) i.ToString()), loLines.Take(8).Select(Function(e) e.@s))
            Assert.Contains("T4TraceListener version", loLines(0).@m)
            ' (this thread's lines: other tests' background threads may trace meanwhile)
            Dim lsThread As String = Thread.CurrentThread.ManagedThreadId.ToString()
            ' The t attribute holds the managed thread id, which separates this test's lines from
            ' those of other threads.
            Dim loBody = loLines.Skip(8).Where(Function(e) e.@t = lsThread).ToList()
            Assert.Equal({"Orders", "ERROR", "Warning", "Data"}, loBody.Select(Function(e) e.@c))
            ' VB string literals have no escapes, so this is the four characters \ n \ r between
            ' the two lines.
            Assert.Equal("line one\n\rline two", loBody(0).@m)
            Assert.Equal("slow answer", loBody(2).@m)
            ' Header lines use sequences 0 to 7 and messages start at 1000 or above. Other
            ' threads' entries may sit in between, so only increasing order is checked, not
            ' consecutive numbers.
            Assert.True(CLng(loBody(0).@s) >= 1000 AndAlso CLng(loBody(1).@s) > CLng(loBody(0).@s) AndAlso CLng(loBody(3).@s) > CLng(loBody(2).@s))
            ' Date.Parse throws if the d attribute is not a date, which is the whole check.
            Date.Parse(loBody(0).@d)

            ' only the error and warning reach the error log
            Dim lsErrors = WaitForText(lsDir, "app_" & lsPid & "_*.T4TraceErrorLog", "slow answer")
            ' The error log opens with its own 8 header lines, skipped here; "Orders" and "Data"
            ' do not appear in it.
            Assert.Equal({"ERROR", "Warning"}, Entries(lsErrors).Skip(8).Where(Function(e) e.@t = lsThread).Select(Function(e) e.@c))
        Finally
            ' The listener is removed before Close so no later Trace call reaches a closed
            ' listener. Doing this in Finally keeps the shared Trace.Listeners collection from
            ' feeding other tests after a failed assert.
            Trace.Listeners.Remove(loListener)
            loListener.Close()
        End Try

        ' closing zips both logs and removes the plain files
        Assert.Empty(Directory.GetFiles(lsDir, "*.T4TraceLog"))
        ' After Close no plain log remains, only the zipped copies checked next.
        Assert.Empty(Directory.GetFiles(lsDir, "*.T4TraceErrorLog"))
        Assert.Contains("disk full", ReadZip(OneFile(lsDir, "*.T4TraceErrorLog.t4zip")))
        Assert.Contains("line one", ReadZip(OneFile(lsDir, "*.T4TraceLog.t4zip")))
    End Sub

    <Fact>
    Public Sub ListenerWritesAnObjectAsItsText()
        Dim lsDir = NewDir()
        Dim loListener As New T4TraceListener(Path.Combine(lsDir, "obj") & ",5")
        Try
            ' The listener is called directly without joining Trace.Listeners, so no other trace
            ' output reaches it. The exception is written as its text, which starts with the type
            ' name and message.
            loListener.WriteLine(New InvalidOperationException("boom"), "Orders")
            Assert.Contains("InvalidOperationException: boom", WaitForText(lsDir, "obj_*.T4TraceLog", "boom"))
        Finally
            loListener.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ListenerRollsFullLogIntoZipAndPurgesOldLogsAtStart()
        Dim lsDir = NewDir()
        ' Both names carry dates years old, yet only lsOld is purged. The purge therefore goes by
        ' the last write times set below, not by the date in the name.
        Dim lsOld = Path.Combine(lsDir, "roll_1_20200101_000000.T4TraceLog.t4zip")
        Dim lsRecent = Path.Combine(lsDir, "roll_1_20200102_000000.T4TraceLog.t4zip")
        Dim lsOtherApp = Path.Combine(lsDir, "other_1_20200101_000000.T4TraceLog.t4zip")
        For Each lsFile In {lsOld, lsRecent, lsOtherApp}
            File.WriteAllText(lsFile, "x")
        Next
        File.SetLastWriteTime(lsOld, Date.Now.AddDays(-8))
        File.SetLastWriteTime(lsRecent, Date.Now.AddDays(-6))
        ' Same age as lsOld but a different prefix, so the purge leaves it alone: only files of
        ' this listener's prefix are removed.
        File.SetLastWriteTime(lsOtherApp, Date.Now.AddDays(-8))

        ' The purge runs in the constructor: the asserts just below do not wait.
        Dim loListener As New T4TraceListener(Path.Combine(lsDir, "roll") & ",1")
        Try
            ' default KeepDays is 7: only this application's older log goes
            Assert.False(File.Exists(lsOld))
            Assert.True(File.Exists(lsRecent))
            Assert.True(File.Exists(lsOtherApp))

            ' passing MaxFileSize (1 MB) closes the file: it is zipped and the plain file deleted
            For i As Integer = 1 To 10
                loListener.WriteLine("small " & i, "Data")
            Next
            ' The one large message pushes the file past its limit. The rolled zip then holds 8
            ' headers plus 10 small messages plus this one, which is 19 entries.
            loListener.WriteLine("big " & New String("z"c, 1000000), "Data")
            Dim lsRolled As String = Nothing
            Assert.True(WaitFor(Function()
                                    ' Except({lsRecent}) drops the zip that was already there.
                                    ' lsOld was purged, so any other match is the rolled file.
                                    lsRolled = Directory.GetFiles(lsDir, "roll_*.T4TraceLog.t4zip").Except({lsRecent}).FirstOrDefault()
                                    ' The check also waits for the plain file to go, since the zip
                                    ' can appear before the delete.
                                    Return lsRolled IsNot Nothing AndAlso Directory.GetFiles(lsDir, "*.T4TraceLog").Length = 0
                                End Function))
            Dim loZipped = Entries(ReadZip(lsRolled))
            Assert.Equal(8 + 11, loZipped.Count)
            ' The big message is the last entry of the rolled file, so the size is checked after a
            ' write, not before it.
            Assert.StartsWith("big z", loZipped.Last().@m)

            ' the next message starts a new file, headers again
            Thread.Sleep(1100)
            loListener.WriteLine("after roll", "Data")
            ' Only the new plain file matches, because the rolled log now exists only as a zip.
            Dim loNext = Entries(WaitForText(lsDir, "roll_*.T4TraceLog", "after roll"))
            ' The new file starts again at header sequence 0.
            Assert.Equal("0", loNext(0).@s)
            Assert.Equal("after roll", loNext.Last().@m)
        Finally
            loListener.Close()
        End Try
    End Sub

    <Fact>
    Public Sub DeleteOldFilesKeepsYoungFilesAndTrimsOldestOverSizeLimit()
        Dim lsDir = NewDir()
        ' Ages are in days, and each file gets 100 bytes. The four matching files total 400 bytes;
        ' "x.other" does not match the pattern.
        Dim loAges As New Dictionary(Of String, Double) From {
            {"a.T4ConnectionLog", 10}, {"b.T4ConnectionLog", 5}, {"c.T4ConnectionLog", 3},
            {"d.T4ConnectionLog", 0.5}, {"x.other", 10}}
        For Each loAge In loAges
            Dim lsFile = Path.Combine(lsDir, loAge.Key)
            File.WriteAllText(lsFile, New String("x"c, 100))
            File.SetLastWriteTime(lsFile, Date.Now.AddDays(-loAge.Value))
        Next
        ' Names are sorted so the arrays can be compared in a fixed order.
        Dim lsLeft As Func(Of String()) = Function() Directory.GetFiles(lsDir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()

        ' a is past 7 days; then b, the oldest, while the matching files total more than 250 bytes
        FileUtil.DeleteOldFiles(lsDir, "*.T4ConnectionLog*", 1, 7, 250)
        Assert.Equal({"c.T4ConnectionLog", "d.T4ConnectionLog", "x.other"}, lsLeft())

        ' still over the limit, but d is younger than the minimum of 1 day
        FileUtil.DeleteOldFiles(lsDir, "*.T4ConnectionLog*", 1, 7, 50)
        Assert.Equal({"d.T4ConnectionLog", "x.other"}, lsLeft())
    End Sub

    <Fact>
    Public Sub TimingInitDataWritesTimingCsv()
        Dim lsDir = NewDir()
        ' The third field, "Timing", makes the listener also write a "_Timing.csv" file next to
        ' the logs.
        Dim loListener As New T4TraceListener(Path.Combine(lsDir, "tim") & ",5,Timing")
        Try
            loListener.WriteLine("fill took 12 ms", "TIMING")
            Dim lsCsv = WaitForText(lsDir, "tim_*_Timing.csv", "fill")
            ' The message's words become separate CSV fields after the category. The fields before
            ' ",TIMING" are not checked.
            Assert.EndsWith(",TIMING,fill,took,12,ms", lsCsv.Trim())
        Finally
            loListener.Close()
        End Try
    End Sub

    <Fact>
    Public Sub StreamingSendsErrorsAndCloudCategoriesToBroker()
        Dim lsDir = NewDir()
        ' Port 0 lets the operating system pick a free port, which is read back from
        ' LocalEndpoint.
        Dim loBroker As New TcpListener(IPAddress.Loopback, 0)
        loBroker.Start()
        Dim liPort As Integer = CType(loBroker.LocalEndpoint, IPEndPoint).Port

        ' the T4TraceListener section is read from the application's config file: give it its own
        Dim lsConfig = Path.Combine(lsDir, "streaming.config")
        ' The embedded expressions put the broker's port and the log path into the section.
        ' StreamingListenerHost builds its listener with no argument, so it takes its settings
        ' from this section.
        File.WriteAllText(lsConfig,
            <configuration>
                <configSections>
                    <section name="T4TraceListener" type="DALLEDEX.TraceListener.TraceConfigurationSectionHandler, DALLEDEXTraceListener"/>
                </configSections>
                <T4TraceListener Saving="False" Streaming="True" HostAddress=<%= "127.0.0.1:" & liPort %> Timer="1000"
                    CloudLoggingCategories="orders" Path=<%= Path.Combine(lsDir, "stream") %>/>
            </configuration>.ToString())
        ' ApplicationBase is the test assembly's folder so the new domain can load this assembly
        ' and the listener's. ConfigurationFile gives the domain the file above as its
        ' configuration file.
        Dim loSetup As New AppDomainSetup With {
            .ApplicationBase = Path.GetDirectoryName(New Uri(GetType(TraceListenerTests).Assembly.CodeBase).LocalPath),
            .ConfigurationFile = lsConfig}
        Dim loDomain = AppDomain.CreateDomain("streaming", Nothing, loSetup)
        Try
            ' StreamingListenerHost derives from MarshalByRefObject, so this returns a proxy, and
            ' each call runs inside the new domain.
            Dim loHost = CType(loDomain.CreateInstanceAndUnwrap(GetType(StreamingListenerHost).Assembly.FullName, GetType(StreamingListenerHost).FullName), StreamingListenerHost)
            loHost.Start()
            loHost.Write("disk full", "ERROR")
            loHost.Write("placed order", "Orders")
            loHost.Write("noise", "Data")

            ' The listener's connection waits in the backlog, since the broker was started
            ' earlier. Accepting it only after the writes therefore loses nothing.
            Dim loAccept = loBroker.AcceptTcpClientAsync()
            Assert.True(loAccept.Wait(10000))
            Using loClient = loAccept.Result
                loClient.ReceiveTimeout = 10000
                Dim loReader As New BinaryReader(loClient.GetStream(), Text.Encoding.UTF8)
                Dim loReceived As New List(Of (Category As String, Message As String, Cloud As Boolean, File As String))
                Dim llSeq As Long = 0
                While loReceived.Count < 2
                    ' Each frame is an 11-byte ASCII prefix, an Int64 sequence counting from 0, an
                    ' Int16 type, an unchecked Int16, an Int32 payload length, the payload and an
                    ' Int32 checksum.
                    Assert.Equal("8=DALLEDEX|", Text.Encoding.ASCII.GetString(loReader.ReadBytes(11)))
                    Assert.Equal(llSeq, loReader.ReadInt64())
                    llSeq += 1
                    Dim liType = loReader.ReadInt16()
                    loReader.ReadInt16()
                    Dim lbPayload = loReader.ReadBytes(loReader.ReadInt32())
                    Dim lbXor As Byte = 0
                    ' The checksum is the XOR of every payload byte except the last one.
                    For i As Integer = 0 To lbPayload.Length - 2
                        lbXor = lbXor Xor lbPayload(i)
                    Next
                    Assert.Equal(CInt(lbXor), loReader.ReadInt32())
                    ' Frames of other types still have their prefix, sequence and checksum checked
                    ' but are otherwise skipped.
                    If liType <> 50 Then Continue While

                    Dim loItems As New BinaryReader(New MemoryStream(lbPayload), Text.Encoding.UTF8)
                    ' The payload starts with an Int16 item count, read once as the loop bound.
                    ' Each item is then read field by field in this order, and only the file,
                    ' message, category and cloud flag are kept.
                    For liItem As Integer = 1 To loItems.ReadInt16()
                        Assert.Equal(71S, loItems.ReadInt16())
                        loItems.ReadInt16()
                        loItems.ReadInt32()
                        loItems.ReadString() : loItems.ReadString()
                        Dim lsFile = loItems.ReadString()
                        loItems.ReadInt64() : loItems.ReadString()
                        Dim lsMessage = loItems.ReadString()
                        Dim lsCategory = loItems.ReadString()
                        Dim lbCloud = loItems.ReadBoolean()
                        loItems.ReadString()
                        loReceived.Add((lsCategory, lsMessage, lbCloud, lsFile))
                    Next
                End While

                ' errors always, other categories only when named in CloudLoggingCategories
                Assert.Equal({("ERROR", "disk full", False), ("Orders", "placed order", True)},
                             loReceived.Select(Function(m) (m.Category, m.Message, m.Cloud)))
                ' The file field is the configured path plus "_" and the process id. The host's id
                ' equals the test's own, since app domains share one process.
                Assert.Equal(Path.Combine(lsDir, "stream") & "_" & loHost.ProcessId, loReceived(0).File)
            End Using
            ' Stop closes the listener inside its domain before Unload tears the domain down.
            loHost.Stop()
        Finally
            AppDomain.Unload(loDomain)
            loBroker.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub LoggerProviderWritesThroughListener()
        Dim lsDir = NewDir()
        Dim loProvider As New T4LoggerProvider(Path.Combine(lsDir, "bridge") & ",5")
        Try
            ' A Config.Path under this test's folder picks out this provider's listener among any
            ' others in the shared collection.
            Assert.Contains(Trace.Listeners.OfType(Of T4TraceListener)(), Function(l) l.Config.Path.StartsWith(lsDir))

            ' Template values are filled in, so "placed order {Id}" with 7 is logged as "placed
            ' order 7".
            loProvider.CreateLogger("Orders").LogInformation("placed order {Id}", 7)
            ' LogError is logged under the category "Error" rather than the logger's name. The
            ' exception's text follows the message in braces.
            loProvider.CreateLogger("Orders").LogError(New InvalidOperationException("boom"), "order {Id} failed", 8)
            ' LogCritical is logged under the category "Email".
            loProvider.CreateLogger("Orders").LogCritical("server down")
            ' A logger named by an assembly-qualified type name is logged under "VBTests", not the
            ' full name.
            loProvider.CreateLogger(GetType(TraceListenerTests).AssemblyQualifiedName).LogDebug("typed")

            ' (this thread's lines: other tests' background threads may trace meanwhile)
            Dim lsThread As String = Thread.CurrentThread.ManagedThreadId.ToString()
            Dim loLines = Entries(WaitForText(lsDir, "bridge_*.T4TraceLog", "typed")).Skip(8).Where(Function(e) e.@t = lsThread).ToList()
            Assert.Equal({"Orders", "Error", "Email", "VBTests"}, loLines.Select(Function(e) e.@c))
            Assert.Equal("placed order 7", loLines(0).@m)
            Assert.StartsWith("order 8 failed\n\rException: {\n\r", loLines(1).@m)
            Assert.Contains("Message: boom", loLines(1).@m)

            Dim lsErrors = WaitForText(lsDir, "bridge_*.T4TraceErrorLog", "server down")
            ' Only the Error and Critical ("Email") entries reach the error log, not the
            ' Information or Debug ones.
            Assert.Equal({"Error", "Email"}, Entries(lsErrors).Skip(8).Where(Function(e) e.@t = lsThread).Select(Function(e) e.@c))
        Finally
            ' Dispose sits in Finally so the provider's listener leaves the shared Trace.Listeners
            ' even when an assert fails.
            loProvider.Dispose()
        End Try

        ' disposing the provider takes its listener out and closes (zips) its logs
        Assert.DoesNotContain(Trace.Listeners.OfType(Of T4TraceListener)(), Function(l) l.Config.Path.StartsWith(lsDir))
        ' Exactly one zipped trace log is left after Dispose.
        Assert.Single(Directory.GetFiles(lsDir, "bridge_*.T4TraceLog.t4zip"))
    End Sub

End Class

''' <summary>Runs a T4TraceListener in its own application domain, which has its own config file.</summary>
Public Class StreamingListenerHost
    Inherits MarshalByRefObject

    Private moListener As T4TraceListener

    Public Sub Start()
        moListener = New T4TraceListener()
        Trace.Listeners.Add(moListener)
    End Sub

    Public Sub Write(psMessage As String, psCategory As String)
        Trace.WriteLine(psMessage, psCategory)
    End Sub

    Public ReadOnly Property ProcessId As Integer
        Get
            Return Process.GetCurrentProcess().Id
        End Get
    End Property

    Public Sub [Stop]()
        Trace.Listeners.Remove(moListener)
        moListener.Close()
    End Sub

End Class
