' Appends batches of trace messages as one-line XML elements to a per-process log file; on
' disposal it zips the file and deletes the plain copy. The constructor names the file from a path
' prefix, instance, process ID and current time, then opens it for appending through a
' synchronized, auto-flushing writer. If opening fails, the error goes to the Application event
' log and moWriter stays Nothing, which WriteLine and Close check, so both then do nothing.
' FileSize counts characters handed to the writer, not bytes on disk.
Option Strict On
Option Explicit On

Imports System.Diagnostics
Imports System.IO

Friend Class TraceFile
  Implements IDisposable

  Private moWriter As TextWriter
  Private msFilename As String
  Private mlFileSize As Long

  Public Sub New(psPathFile As String, psInstance As String, pbErrorLog As Boolean)
    Try
      Dim lCurrentProcess As Integer = Process.GetCurrentProcess.Id
      Dim lsInstance As String = ""
      If psInstance <> "" Then
        lsInstance = psInstance & "_"
      End If
      Dim lsLogFileExt = If(pbErrorLog, "T4TraceErrorLog", "T4TraceLog")
      'If the file already exists we should open it and write to it.
      'This protects us (for a little while at least) from massive
      'swap usage if our logging fills the disk.
      msFilename = String.Format("{0}_{1}{2}_{3:yyyyMMdd}_{3:HHmmss}.{4}", psPathFile, lsInstance, lCurrentProcess, HighResolutionDateTime.Now, lsLogFileExt)
      ' Append creates the file if it is missing; FileShare.Read lets other readers open it during
      ' writing.
      Dim fsLog As New FileStream(msFilename, FileMode.Append, FileAccess.Write, FileShare.Read)
      Dim lStream As StreamWriter = New StreamWriter(fsLog, Text.Encoding.UTF8)
      lStream.AutoFlush = True
      ' The synchronized wrapper serializes calls from several threads, so one batch's Write is
      ' not interleaved with another's.
      moWriter = TextWriter.Synchronized(lStream)
      mlFileSize = 0
    Catch ex As Exception
      Try
        ' Event log failures are swallowed, so the constructor never throws.
        If Not EventLog.SourceExists("T4") Then EventLog.CreateEventSource("T4", "Application")
        EventLog.WriteEntry("T4", "TraceFile::New Error: " + ex.ToString, EventLogEntryType.Error)
      Catch ex2 As Exception
      End Try
    End Try

  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Close()
  End Sub

  ''' <summary>
  ''' The writer is closed first to release the file before CreateEntryFromFile reads it. moWriter
  ''' is cleared even if zipping fails, so a second Dispose does nothing.
  ''' </summary>
  Private Sub Close()
    If moWriter IsNot Nothing Then
      Try
        moWriter.Flush()
        moWriter.Close()

        ' The zip sits beside the log, with .t4zip appended to the full name.
        Dim targetZip As String = msFilename & ".t4zip"

        Using archive As System.IO.Compression.ZipArchive = New System.IO.Compression.ZipArchive(New FileStream(targetZip, FileMode.Create, FileAccess.Write, FileShare.None), System.IO.Compression.ZipArchiveMode.Create)
          System.IO.Compression.ZipFileExtensions.CreateEntryFromFile(archive, msFilename, System.IO.Path.GetFileName(msFilename))
        End Using

        If System.IO.File.Exists(targetZip) Then
          'then delete the original file
          System.IO.File.Delete(msFilename)
        End If
      Catch ex As Exception
      End Try
      moWriter = Nothing
    End If
  End Sub

  Public Sub Flush()
    ' Any exception is ignored, including the one raised when moWriter is Nothing.
    Try
      moWriter.Flush()
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' The whole batch is built as text and written in one Write call, so a failure part-way through
  ''' writes nothing from that batch. Each item must be a MsgTraceMessage, or the For Each cast
  ''' throws and the error goes to the event log. Time uses the round-trip "o" format.
  ''' </summary>
  Public Sub WriteLine(poList As ICollection)
    If moWriter IsNot Nothing Then

      Try
        Dim xmlDoc As New Xml.XmlDocument
        Dim StringData As New Text.StringBuilder
        For Each Message As MsgTraceMessage In poList
          Dim Node As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "i", "")
          SaveAttribute(Node, "d", String.Format("{0:o}", Message.Time), True)
          SaveAttribute(Node, "t", Message.Thread, True)
          SaveAttribute(Node, "c", Message.Category, True)
          If Message.Message IsNot Nothing Then
            ' Newlines become the literal text \n\r, so each element stays on one line.
            SaveAttribute(Node, "m", Message.Message.Replace(Environment.NewLine, "\n\r"), True)
          Else
            SaveAttribute(Node, "m", "Message Nothing \n\r", True)
          End If
          SaveAttribute(Node, "s", Message.Sequence.ToString, True)
          StringData.Append(Node.OuterXml)
          StringData.Append(Environment.NewLine)
        Next
        moWriter.Write(StringData.ToString())
        ' Counts characters, which differ from UTF-8 bytes for non-ASCII text.
        mlFileSize += StringData.ToString.Length
      Catch ex As Exception
        Try
          If Not EventLog.SourceExists("T4") Then EventLog.CreateEventSource("T4", "Application")
          EventLog.WriteEntry("T4", "TraceFile::WriteLine Error: " + ex.ToString, EventLogEntryType.Error)
        Catch ex2 As Exception
        End Try
      End Try
    End If
  End Sub

  Public ReadOnly Property FileSize As Long
    Get
      Return mlFileSize
    End Get
  End Property

  Private Sub SaveAttribute(poNode As Xml.XmlNode, psName As String, psValue As String, pbAlwaysAdd As Boolean)
    ' Every caller passes True, so the attribute is added even when the value is empty.
    If Not String.IsNullOrEmpty(psValue) OrElse pbAlwaysAdd Then
      Dim loAttribute As Xml.XmlAttribute = poNode.OwnerDocument.CreateAttribute(psName)
      loAttribute.Value = psValue
      poNode.Attributes.Append(loAttribute)
    End If
  End Sub

End Class
