Imports System.IO
Imports System.Threading
Imports DALLEDEX.Connections
Imports DALLEDEX.Messages
Imports DALLEDEX.TraceListener
Imports T4TraceViewer
Imports Xunit

''' <summary>
''' Trace viewer (003): the logs it opens (trace logs written by the trace listener, connection logs
''' written by Connections), the connection-log export and the command line.
''' </summary>
Public Class TraceViewerTests
    Implements IDisposable

    ''' <summary>
    ''' The folder is created in the constructor. xUnit builds one instance per test, so each test
    ''' has its own folder.
    ''' </summary>
    Private ReadOnly msDir As String = Path.Combine(Path.GetTempPath(), "t4viewer_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(msDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' FileLoggingEnabled is set on the ConnectionLogging class, not on an instance.
        ' WriteConnectionLog turns it on, so it is turned off here before other tests run.
        ConnectionLogging.FileLoggingEnabled = False
        Directory.Delete(msDir, True)
    End Sub

    ''' <summary>Loads the file through Log as the window does and returns the items it raised.</summary>
    Private Shared Function LoadItems(psFile As String, Optional ByRef poLog As Log = Nothing) As List(Of LogItem)
        ' Both handlers are attached before Load, so no item or completion event is missed. The
        ' test waits up to 10 seconds for OnLogComplete before returning the collected items.
        ' poLog is ByRef so callers can also check the Log's Type and Failed.
        Dim loItems As New List(Of LogItem)
        Dim loDone As New ManualResetEventSlim
        poLog = New Log(psFile)
        AddHandler poLog.OnLogItem, Sub(i, b, n) loItems.Add(i)
        AddHandler poLog.OnLogComplete, Sub(b, n) loDone.Set()
        poLog.Load()
        Assert.True(loDone.Wait(10000), "the log did not finish loading")
        Return loItems
    End Function

    Private Shared Function Settings(psName As String) As MsgConnectionSettings
        Return New MsgConnectionSettings With {.ServerName = psName, .ProcessID = "42", .Application = Application.Unknown}
    End Function

    ''' <summary>A closed connection log (zipped) holding a message sent and an array received.</summary>
    Private Function WriteConnectionLog() As String
        ' Logging is switched on before the ConnectionLog is created. Disposing it at End Using
        ' closes and zips the file, which is why Single finds exactly one zip.
        ConnectionLogging.FileLoggingEnabled = True
        Using loLog As New ConnectionLog("viewer", msDir & Path.DirectorySeparatorChar, 7)
            loLog.LogMessage(Settings("out-1"), LogMessageType.Send, Nothing)
            Dim loArray As New MessageArray
            loArray.Add(Settings("in-1"))
            loArray.Add(Settings("in-2"))
            ' The array is logged as one record. The viewer unpacks it into two items that share
            ' one sequence, as asserted later.
            loLog.LogMessage(loArray, LogMessageType.Receive, Nothing)
        End Using
        Return Directory.GetFiles(msDir, "*.T4ConnectionLog.t4zip").Single()
    End Function

    <Fact>
    Public Sub OpensTraceLogWrittenByTheTraceListener()
        Dim loListener As New T4TraceListener(Path.Combine(msDir, "app") & ",5")
        Trace.Listeners.Add(loListener)
        Try
            Trace.WriteLine("Order rejected", "Error")
            Trace.WriteLine("socket_connect done", "Info")
        Finally
            ' Removing and closing the listener before loading means the log is already zipped,
            ' and the viewer opens the .t4zip directly.
            Trace.Listeners.Remove(loListener)
            loListener.Close()
        End Try
        Dim lsFile As String = Directory.GetFiles(msDir, "*.T4TraceLog.t4zip").Single()

        Dim loLog As Log = Nothing
        Dim loItems As List(Of LogItem) = LoadItems(lsFile, loLog)

        Assert.Equal(Log.FileType.XMLTrace, loLog.Type)
        Dim loError As LogItem = loItems.Single(Function(i) i.XML = "Order rejected")
        Assert.Equal("Error", loError.TypeCategory)
        Assert.Equal(CStr(Thread.CurrentThread.ManagedThreadId), loError.DirThread)
        ' A line without "socket_connect" gets -1. The line containing it gets a value of zero or
        ' more.
        Assert.Equal(-1, loError.SocketConnect)
        Assert.True(loItems.Single(Function(i) i.XML = "socket_connect done").SocketConnect >= 0)
        Assert.Contains("Error", loLog.TypeCategorys)
    End Sub

    <Fact>
    Public Sub BadTraceLineBecomesAnErrorRowAndLoadingGoesOn()
        Dim lsFile As String = Path.Combine(msDir, "bad.T4TraceLog")
        ' The lines are, in order, valid, broken, empty and valid. The literal \n\r in m comes
        ' back from the viewer as CRLF.
        File.WriteAllLines(lsFile, {"<i d=""2024-05-01T10:15:30"" t=""12"" c=""Info"" m=""first\n\rsecond"" s=""1"" />",
                                    "<i d=""broken",
                                    "",
                                    "<i d=""2024-05-01T10:15:31"" t=""13"" c=""Warning"" m=""last"" s=""3"" />"})

        Dim loLog As Log = Nothing
        Dim loItems As List(Of LogItem) = LoadItems(lsFile, loLog)

        ' The broken line becomes one "<Log Error>" item and the empty line none. Loading goes on,
        ' and Failed stays False.
        Assert.Equal({"Info", "<Log Error>", "Warning"}, loItems.Select(Function(i) i.TypeCategory).ToArray)
        Assert.Equal("first" & vbCrLf & "second", loItems(0).XML)
        Assert.Equal(3L, loItems(2).Sequence)
        Assert.False(loLog.Failed)
    End Sub

    <Fact>
    Public Sub OpensConnectionLogWrittenByConnections()
        Dim loLog As Log = Nothing
        Dim loItems As List(Of LogItem) = LoadItems(WriteConnectionLog(), loLog)

        Assert.Equal(Log.FileType.Connection, loLog.Type)
        ' The header opens the file with time 0; the array is unpacked into its two messages.
        Assert.Equal("Header", loItems(0).TypeCategory)
        ' The header item has a time of 0 ticks.
        Assert.Equal(0L, loItems(0).Time.Ticks)
        Dim loMessages = loItems.Skip(1).ToList
        Assert.Equal({"out-1", "in-1", "in-2"}, loMessages.Select(Function(i) CType(i.Message, MsgConnectionSettings).ServerName).ToArray)
        Assert.Equal({"Send", "Receive", "Receive"}, loMessages.Select(Function(i) i.DirThread).ToArray)
        Assert.All(loMessages, Sub(i) Assert.StartsWith("ConnectionSettings v", i.TypeCategory))
        ' The two messages unpacked from the array share the record's sequence; the separately
        ' sent message has its own.
        Assert.Equal(loMessages(1).Sequence, loMessages(2).Sequence)
        Assert.NotEqual(loMessages(0).Sequence, loMessages(1).Sequence)
    End Sub

    <Fact>
    Public Sub ExportedItemsOpenAgainAsAConnectionLog()
        ' Skip(2) drops the header and the sent message, so only the two received items are
        ' exported. The export file has no header, and it still loads.
        Dim loItems As List(Of LogItem) = LoadItems(WriteConnectionLog())
        Dim lsExport As String = Path.Combine(msDir, "export.T4ConnectionLog")
        Using loWriter As New BinaryWriter(File.Create(lsExport))
            For Each loItem In loItems.Skip(2)
                ' FileType.Connection makes each item write itself in the connection-log layout
                ' that LoadItems reads back below.
                loItem.Write(loWriter, Log.FileType.Connection)
            Next
        End Using

        Dim loAgain As List(Of LogItem) = LoadItems(lsExport)

        Assert.Equal({"in-1", "in-2"}, loAgain.Select(Function(i) CType(i.Message, MsgConnectionSettings).ServerName).ToArray)
        ' Each item's time survives the round trip.
        Assert.Equal(loItems.Skip(2).Select(Function(i) i.Time).ToArray, loAgain.Select(Function(i) i.Time).ToArray)
        Assert.All(loAgain, Sub(i) Assert.Equal("Receive", i.DirThread))
    End Sub

    <Fact>
    Public Sub UnknownMessageTypeIsShownAndCutRecordEndsTheLoadWithAnError()
        Dim lsFile As String = Path.Combine(msDir, "odd.T4ConnectionLog")
        Using loWriter As New BinaryWriter(File.Create(lsFile))
            ' The message type 9999 is not one the viewer knows, so it falls back to showing the
            ' type, version and raw bytes.
            Dim loRecord As New ConnectionLogRecord With {.Time = New Date(2024, 5, 1, 10, 0, 0, DateTimeKind.Utc), .Type = LogMessageType.Receive,
                .MessageType = 9999, .MessageVersion = 1, .Data = New Byte() {1, 2}}
            loRecord.Write(loWriter)
            ' The same record is written twice so that cutting the file's last byte damages only
            ' the second one.
            loRecord.Write(loWriter)
        End Using
        ' The second record loses its last byte.
        Using loStream As New FileStream(lsFile, FileMode.Open)
            loStream.SetLength(loStream.Length - 1)
        End Using

        Dim loLog As Log = Nothing
        Dim loItems As List(Of LogItem) = LoadItems(lsFile, loLog)

        ' The unknown record is shown as "9999 v1" with its bytes as "01-02". The cut record
        ' becomes a "<Log Error>" item, ends the load and sets Failed, unlike the bad trace line
        ' above.
        Assert.Equal({"9999 v1", "<Log Error>"}, loItems.Select(Function(i) i.TypeCategory).ToArray)
        Assert.Equal("Unknown message: 01-02", loItems(0).XML)
        Assert.True(loLog.Failed)
    End Sub

    <Fact>
    Public Sub CommandLineReadsFileFindAndSelect()
        ' The first argument is the executable and the first bare one the file. -find gives the
        ' search text, and -select gives the item's sequence, parsed as a Long.
        Dim loArgs As New CommandLineArgs({"viewer.exe", "a.T4TraceLog", "-find", "order", "-x", "-select", "42"})
        Assert.Equal("a.T4TraceLog", loArgs.FilePath)
        Assert.Equal("order", loArgs.SearchText)
        Assert.False(loArgs.SearchWithRegex)
        Assert.Equal(42L, loArgs.SelectItemSequence.Value)

        Assert.True(New CommandLineArgs({"viewer.exe", "a", "-regex", "o.*r"}).SearchWithRegex)
        ' -select with no value after it throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() New CommandLineArgs({"viewer.exe", "a", "-select"}))
    End Sub

End Class
