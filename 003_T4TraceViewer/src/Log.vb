' Reads a T4 log or chart data file on a thread-pool thread and raises one OnLogItem event per
' decoded item, then OnLogComplete when a pass ends. The constructor picks a file type from the
' extension, looking past a ".T4Zip" wrapper. Load resets the counters and queues LoadImp, which
' copies the whole file (or the zip's first entry) into a MemoryStream and hands it to the binary,
' XML or chart loader. Each loader disposes the stream and reader it used. For a file another
' process holds open, a timer re-runs LoadImp every ten seconds, and the binary and XML loaders
' resume from mlFileLocation. Both events fire on pool threads.
Imports System.Threading
Imports System.Xml
Imports System.IO.Compression

Imports DALLEDEX

Public Class Log
   Implements IDisposable

   ''' <summary>
   ''' Trace is provisional: LoadImp replaces it with XMLTrace or BinaryTrace after looking at the
   ''' first character, so reloads skip the detection.
   ''' </summary>
   Enum FileType
      Unknown
      Trace
      XMLTrace
      BinaryTrace
      Connection
      T4C
      CSV
      T4Bin
      IncomingOrders
      OutgoingOrders
      AccountStatistics
   End Enum

   ''' <summary>
   ''' plBytesRead is the stream position after the item was read, and piItems is the running count;
   ''' error items pass -1 for both.
   ''' </summary>
   Public Event OnLogItem(poLogItem As LogItem, plBytesRead As Long, piItems As Integer)
   Public Event OnLogComplete(plBytesRead As Long, piItems As Integer)

   ''' <summary>
   ''' Distinct categories of every item raised, including "&lt;Log Error&gt;" whenever an error
   ''' item is emitted; Load clears it but Reload does not.
   ''' </summary>
   Public ReadOnly TypeCategorys As New SortedSet(Of String)
   Public ReadOnly PathFile As String

   Private LogType As FileType = FileType.Unknown
   Private mbFailed As Boolean = False
   ''' <summary>
   ''' Set when the file could not be opened exclusively; it enables the reload timer and makes a
   ''' truncated last record silent instead of an error.
   ''' </summary>
   Private mbSharedFile As Boolean = False

   Private miItems As Integer = 0
   Private moStream As IO.MemoryStream
   Private moBinaryReader As IO.BinaryReader
   Private moStreamReader As IO.StreamReader
   Private moChartReader As ChartDataReader

   Private moLastItem As LogItem = Nothing
   ''' <summary>
   ''' Offset in the file data where the next binary or XML pass starts reading; chart loads never
   ''' advance it, so they never start the timer.
   ''' </summary>
   Private mlFileLocation As Long = 0
   Private WithEvents moTimer As System.Threading.Timer
   Private ReadOnly SyncCtrl As New SyncController("Log")

   ''' <summary>
   ''' Market IDs the chart loader keeps; an empty list keeps every market.
   ''' </summary>
   Private moMarketIDs As New List(Of String)

#Region " IDisposable Support "
   Private disposedValue As Boolean ' To detect redundant calls
   Protected Overridable Overloads Sub Dispose(disposing As Boolean)
      If Not Me.disposedValue Then
         If disposing Then
            ' The timer goes first so no further reload can be queued while the readers and stream
            ' are released.
            If moTimer IsNot Nothing Then
               moTimer.Dispose()
               moTimer = Nothing
            End If
            If moChartReader IsNot Nothing Then
               moChartReader.Dispose()
               moChartReader = Nothing
            End If
            If moBinaryReader IsNot Nothing Then
               moBinaryReader.Dispose()
               moBinaryReader = Nothing
            End If
            If moStreamReader IsNot Nothing Then
               moStreamReader.Dispose()
               moStreamReader = Nothing
            End If
            If moStream IsNot Nothing Then
               moStream.Dispose()
               moStream = Nothing
            End If

         End If
      End If

      Me.disposedValue = True
   End Sub

   Public Overloads Sub Dispose() Implements IDisposable.Dispose
      ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
      Dispose(True)
      GC.SuppressFinalize(Me)
   End Sub
#End Region

   Sub New(psPathFile As String)
      PathFile = psPathFile

      ' Example: "a.T4ConnectionLog.T4Zip" gives ".T4ZIP", so the inner extension
      ' ".T4CONNECTIONLOG" is used instead; unmatched extensions leave the type Unknown, which no
      ' loader handles.
      Dim sExt As String = IO.Path.GetExtension(psPathFile).ToUpper()
      If sExt = ".T4ZIP" Then
         sExt = IO.Path.GetExtension(IO.Path.GetFileNameWithoutExtension(psPathFile)).ToUpper()
      End If

      Select Case UCase(sExt)
         Case ".T4TRACELOG", ".T4TRACEERRORLOG"
            LogType = FileType.Trace
         Case ".T4CONNECTIONLOG"
            LogType = FileType.Connection
         Case ".T4C"
            LogType = FileType.T4C
         Case ".CSV"
            LogType = FileType.CSV
         Case ".T4BIN"
            LogType = FileType.T4Bin
         Case Else
      End Select

   End Sub

   ReadOnly Property Type As FileType
      Get
         Return LogType
      End Get
   End Property

   ReadOnly Property Failed As Boolean
      Get
         Return mbFailed
      End Get
   End Property

   ReadOnly Property SharedFile As Boolean
      Get
         Return mbSharedFile
      End Get
   End Property

   ''' <summary>
   ''' Full load: counters, categories, flags and the resume offset are reset before the work is
   ''' queued, so events restart at item 1.
   ''' </summary>
   Sub Load()
      miItems = 0
      moLastItem = Nothing
      TypeCategorys.Clear()
      mbSharedFile = False
      mbFailed = False
      mlFileLocation = 0
      ThreadPool.QueueUserWorkItem(AddressOf LoadImp)
   End Sub

   ''' <summary>
   ''' Keeps the item count and resume offset, so only data appended since the last pass is reported
   ''' and numbering continues.
   ''' </summary>
   Sub Reload()
      ThreadPool.QueueUserWorkItem(AddressOf LoadImp)
   End Sub

   Private Sub LoadImp(state As Object)
      ' When TryEnterLock returns False this pass ends without reading anything and is not
      ' retried.
      If Not SyncCtrl.TryEnterLock("LoadImp") Then Return

      Try
         Dim moFile As IO.FileStream = Nothing
         Try
            ' An exclusive open fails while another process has the file open; the fallback open
            ' with ReadWrite sharing marks the file as shared.
            moFile = New IO.FileStream(PathFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
         Catch ex As Exception
            mbSharedFile = True
            moFile = New IO.FileStream(PathFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
         End Try

         If PathFile.ToLower().EndsWith(".T4Zip", StringComparison.OrdinalIgnoreCase) Then
            Using ziparchive As ZipArchive = New ZipArchive(moFile, ZipArchiveMode.Read)
               ' Only the first entry of the archive is read.
               Using ent As IO.Stream = ziparchive.Entries(0).Open
                  moStream = New IO.MemoryStream
                  ent.CopyTo(moStream)
                  moStream.Position = 0
               End Using
            End Using
         Else
            moStream = New IO.MemoryStream
            moFile.CopyTo(moStream)
            moStream.Position = 0
            moFile.Dispose()
         End If

         Select Case LogType
            Case FileType.Connection
               LoadBinaryTrace()
            Case FileType.Trace ' Unknown trace type at this stage (might be text/xml or binary)
               Dim aStreamReader As New IO.StreamReader(moStream)
               Dim piChar As Int32 = aStreamReader.Peek()
               ' Peek makes the StreamReader fill its buffer from the stream, which moves the
               ' stream position past the first character.
               moStream.Seek(0, IO.SeekOrigin.Begin) ' must reset the stream for use to work
               If piChar = Asc("<"c) Then ' XML starts with <
                  LogType = FileType.XMLTrace ' DO NOT SET IT UNTIL NOW!
                  LoadXMLTrace()
               Else ' Binary, no ? (just use similar detection method, rather than the extension)
                  ' On this first pass LoadBinaryTrace still sees LogType as Trace; only later
                  ' reloads pass BinaryTrace to LogItem.Load.
                  LoadBinaryTrace()
                  LogType = FileType.BinaryTrace
               End If
            Case FileType.XMLTrace
               LoadXMLTrace()
            Case FileType.BinaryTrace
               LoadBinaryTrace()
            Case FileType.T4C, FileType.CSV, FileType.T4Bin
               LoadChartFile()
         End Select

         ' A single timer is created, only when something was read from a shared file; it first
         ' fires after ten seconds, then every ten seconds.
         If mlFileLocation > 0 AndAlso SharedFile AndAlso moTimer Is Nothing Then
            moTimer = New System.Threading.Timer(AddressOf OnTimer, Nothing, New TimeSpan(0, 0, 10), New TimeSpan(0, 0, 10))
         End If
      Catch ex As Exception
         ' A failure here (open, unzip, detection) is reported as an error item and a completion
         ' event with zero bytes.
         RaiseEvent OnLogItem(LogItem.Load(moLastItem, "Error loading log file [" & PathFile & "]: " & ex.ToString(), "<Log Error>"), -1, -1)
         TypeCategorys.Add("<Log Error>")
         mbFailed = True
         RaiseEvent OnLogComplete(0, miItems)
      Finally
         SyncCtrl.ExitLock("LoadImp")
      End Try
   End Sub

   Private Sub LoadBinaryTrace()
      ' Start of the record being read; after a truncated record in a shared file the next pass
      ' resumes here rather than at the end.
      Dim lRecordStart As Long = mlFileLocation
      Dim lResume As Long = -1
      Try
         moStream.Seek(mlFileLocation, IO.SeekOrigin.Begin)
         moBinaryReader = New IO.BinaryReader(moStream)

         Dim bFirst As Boolean = True
         Dim bDateTimeZeroStart As Boolean = False
         ' Stops when fewer than three bytes remain: with Length 100, position 97 continues (99 <
         ' 100) but position 98 stops.
         While moBinaryReader.BaseStream.Position + 2 < moBinaryReader.BaseStream.Length
            lRecordStart = moBinaryReader.BaseStream.Position
            ' One record can yield several items; all of them report the same position, the one
            ' after the record.
            Dim oLogItems As List(Of LogItem) = LogItem.Load(moBinaryReader, LogType, bDateTimeZeroStart)
            For Each oItem In oLogItems

               If bFirst = True Then
                  bFirst = False
                  ' Whether the first item's time is zero decides how every later record in this
                  ' pass is decoded; each pass decides again from its own first item.
                  bDateTimeZeroStart = oItem.Time.Ticks = 0
               End If

               miItems += 1
               RaiseEvent OnLogItem(oItem, moBinaryReader.BaseStream.Position, miItems)
               TypeCategorys.Add(oItem.TypeCategory)

               moLastItem = oItem
            Next
         End While

      Catch ex As IO.EndOfStreamException
         ' A shared file is still being written, so a partial last record is expected. It is
         ' neither reported nor counted as a failure, and the next re-read starts at that record.
         If mbSharedFile Then lResume = lRecordStart
         If mbSharedFile = False Then
            RaiseEvent OnLogItem(LogItem.Load(moLastItem, "Error loading log file: " & ex.ToString(), "<Log Error>"), -1, -1)
            TypeCategorys.Add("<Log Error>")
         End If
         mbFailed = Not mbSharedFile

      Catch ex As Exception
         RaiseEvent OnLogItem(LogItem.Load(moLastItem, "Error loading log file [" & PathFile & "]: " & ex.ToString(), "<Log Error>"), -1, -1)
         TypeCategorys.Add("<Log Error>")
         mbFailed = True

      Finally
         ' Example: a 1000-byte shared file whose record at 960 is cut short resumes at 960;
         ' otherwise the next pass starts at 1000.
         mlFileLocation = If(lResume >= 0, lResume, moStream.Length)
         RaiseEvent OnLogComplete(moBinaryReader.BaseStream.Position, miItems)
         If moBinaryReader IsNot Nothing Then
            moBinaryReader.Dispose()
            moBinaryReader = Nothing
         End If
         If moStream IsNot Nothing Then
            moStream.Dispose()
            moStream = Nothing
         End If
      End Try
   End Sub

   Private Sub LoadXMLTrace()
      Dim oDoc As New XmlDocument()

      Try
         moStream.Seek(mlFileLocation, IO.SeekOrigin.Begin)
         moStreamReader = New IO.StreamReader(moStream)

         Do
            Dim sLine As String = moStreamReader.ReadLine()
            If sLine Is Nothing Then Exit Do

            ' Lines that are empty, whitespace or only NUL characters are skipped.
            If String.IsNullOrWhiteSpace(sLine.Trim(ControlChars.NullChar)) = False Then
               ' Each line is wrapped in a root element so it parses as one document;
               ' FirstChild.FirstChild is then the line's first element.
               Dim sLogEntry As String = "<log>" & sLine & "</log>"
               Try
                  oDoc.LoadXml(sLogEntry)
                  Dim oItem As LogItem = LogItem.Load(oDoc.FirstChild.FirstChild, LogType)
                  miItems += 1
                  ' StreamReader reads ahead in blocks, so this position is the end of the
                  ' buffered data, not the end of this line.
                  RaiseEvent OnLogItem(oItem, moStreamReader.BaseStream.Position, miItems)
                  TypeCategorys.Add(oItem.TypeCategory)

                  moLastItem = oItem

               Catch ex As Exception
                  ' A bad line becomes an error item and reading goes on; it does not mark the log
                  ' as failed.
                  RaiseEvent OnLogItem(LogItem.Load(moLastItem, "Error loading log item [" & sLine & "]: " & ex.ToString(), "<Log Error>"), -1, -1)
                  TypeCategorys.Add("<Log Error>")
               End Try
            End If
         Loop

      Catch ex As IO.EndOfStreamException
         If mbSharedFile = False Then
            RaiseEvent OnLogItem(LogItem.Load(moLastItem, "Error loading log file: " & ex.ToString(), "<Log Error>"), -1, -1)
            TypeCategorys.Add("<Log Error>")
         End If
         mbFailed = Not mbSharedFile

      Catch ex As Exception
         RaiseEvent OnLogItem(LogItem.Load(moLastItem, "Error loading log file [" & PathFile & "]: " & ex.ToString(), "<Log Error>"), -1, -1)
         TypeCategorys.Add("<Log Error>")
         mbFailed = True

      Finally
         ' The next pass starts at the end of the data read now.
         mlFileLocation = moStream.Length
         RaiseEvent OnLogComplete(moStreamReader.BaseStream.Position, miItems)
         If moStreamReader IsNot Nothing Then
            moStreamReader.Dispose()
            moStreamReader = Nothing
         End If
         If moStream IsNot Nothing Then
            moStream.Dispose()
            moStream = Nothing
         End If
      End Try
   End Sub

   ''' <summary>
   ''' T4C, CSV, or T4Bin chart data file
   ''' </summary>
   Private Sub LoadChartFile()
      ' Chart files are always read from the start, so the count restarts even on Reload.
      miItems = 0
      moLastItem = Nothing

      Try
         'FORMAT: "[excahnge]-[symbol]-[yyyymmdd]-[datatype].[T4C|CSV]"
         Dim asPath As String() = PathFile.Split("\")
         Dim sName As String = asPath(asPath.GetUpperBound(0))
         If sName.EndsWith(".T4Zip", StringComparison.OrdinalIgnoreCase) Then sName = IO.Path.GetFileNameWithoutExtension(sName)
         ' Five parts are exchange, contract, market, yyyymmdd date and data type; four parts omit
         ' the market. Other counts keep a MinValue date and Price data, and fewer than two parts
         ' throws and fails the load.
         Dim sParts As String() = IO.Path.GetFileNameWithoutExtension(sName).Split("-")
         Dim sExchangeID As String = sParts(0)
         Dim sContractID As String = ChartFormat.SafeToContractID(sParts(1))
         Dim sMarketID As String = ""
         Dim oDate As DateTime = DateTime.MinValue
         Dim oDataType As ChartDataType = ChartDataType.Price

         If sParts.Length = 5 Then
            sMarketID = ChartFormat.SafeToMarketID(sParts(2))
            ' The substrings are converted to Integer year, month and day; a malformed date throws
            ' and the load is marked failed.
            oDate = New DateTime(sParts(3).Substring(0, 4), sParts(3).Substring(4, 2), sParts(3).Substring(6, 2))
            oDataType = System.Enum.Parse(GetType(ChartDataType), sParts(4))
         ElseIf sParts.Length = 4 Then
            oDate = New DateTime(sParts(2).Substring(0, 4), sParts(2).Substring(4, 2), sParts(2).Substring(6, 2))
            oDataType = System.Enum.Parse(GetType(ChartDataType), sParts(3))
         End If

         Dim oFormat As ChartDataFormat = ChartDataFormat.Binary
         If LogType = FileType.T4Bin Then
            oFormat = ChartDataFormat.Binary
         ElseIf LogType = FileType.T4C Then
            oFormat = ChartDataFormat.Text
         ElseIf LogType = FileType.CSV Then
            oFormat = ChartDataFormat.CSV
         Else
            Throw New ApplicationException($"LogFormatType [{oFormat}] not supported.")
         End If

         moChartReader = ChartDataReader.GetChartDataReader(moStream, oDate, sMarketID, oFormat, oDataType)

         Dim lMarketSourceIndex As Long = 0
         Dim sMarketID_Current As String = sMarketID

         While moChartReader.Read()

            ' The reader flags a market switch inside the data, so the current market follows the
            ' file rather than the name.
            If moChartReader.Change = ChartDataChange.MarketID Then sMarketID_Current = moChartReader.MarketID

            ' lMarketSourceIndex counts only the items kept, so filtered-out rows leave no gaps in
            ' it.
            If moMarketIDs.Count = 0 OrElse moMarketIDs.Contains(sMarketID_Current) Then
               Dim oLogItem As LogItem = LogItem.Load(moChartReader, lMarketSourceIndex)
               lMarketSourceIndex += 1

               miItems += 1
               RaiseEvent OnLogItem(oLogItem, moStream.Position, miItems)
               TypeCategorys.Add(oLogItem.TypeCategory)

               moLastItem = oLogItem
            End If

         End While

      Catch ex As IO.EndOfStreamException
         ' End of stream here is not counted as a failure, and for a shared file it is not
         ' reported either.
         If mbSharedFile = False Then
            RaiseEvent OnLogItem(LogItem.Load(moLastItem, "Error loading chart data file: " & ex.ToString(), "<Log Error>"), -1, -1)
            TypeCategorys.Add("<Log Error>")
         End If

      Catch ex As Exception
         RaiseEvent OnLogItem(LogItem.Load(moLastItem, "Error loading chart data file [" & PathFile & "]: " & ex.ToString(), "<Log Error>"), -1, -1)
         TypeCategorys.Add("<Log Error>")
         mbFailed = True

      Finally
         RaiseEvent OnLogComplete(moStream.Position, miItems)
         If moChartReader IsNot Nothing Then
            moChartReader.Dispose()
            moChartReader = Nothing
         End If
         If moStream IsNot Nothing Then
            moStream.Dispose()
            moStream = Nothing
         End If
      End Try
   End Sub

   ''' <summary>
   ''' Runs on a timer thread and only queues another pass; the lock in LoadImp stops passes from
   ''' overlapping.
   ''' </summary>
   Private Sub OnTimer(state As Object)
      Reload()
   End Sub

   ''' <summary>
   ''' Entries are split on commas, trimmed, and blanks skipped; calls add to the list and never
   ''' clear it, so the filter must be set before Load.
   ''' </summary>
   Sub SetMarketIDFilter(psMarkets As String)
      Dim sMarketID As String() = psMarkets.Split(",")
      For Each sMktID In sMarketID
         If String.IsNullOrWhiteSpace(sMktID) = False Then
            moMarketIDs.Add(sMktID.Trim())
         End If
      Next
   End Sub

   Sub ExportLogItems(poItems As List(Of LogItem))
      If LogType <> FileType.Connection Then
         MessageBox.Show(Text:="Export is only supported for .T4ConnectionLog at the moment (feel free to add more support.)", Caption:="Not Supported")
      Else
         ' Drops the six-character ".T4Zip" suffix so the export uses the inner log name and
         ' extension.
         Dim sPathFile As String = If(PathFile.EndsWith(".T4Zip", StringComparison.OrdinalIgnoreCase), PathFile.Substring(0, PathFile.Length - 6), PathFile)
         Dim sDir As String = IO.Path.GetDirectoryName(sPathFile)
         Dim sExt As String = IO.Path.GetExtension(sPathFile)

         Dim iNum As Integer = 1
         ' Example: "x.T4ConnectionLog" proposes "x-1.T4ConnectionLog", then "x-2", and so on
         ' until the name is unused in that folder.
         Dim sFile As String = String.Format("{0}-{1}{2}", IO.Path.GetFileName(sPathFile).Replace(sExt, ""), iNum, sExt)
         While IO.File.Exists(String.Format("{0}{1}{2}", sDir, IO.Path.DirectorySeparatorChar, sFile))
            iNum += 1
            sFile = String.Format("{0}-{1}{2}", IO.Path.GetFileName(sPathFile).Replace(sExt, ""), iNum, sExt)
         End While

         Dim oDialog As New SaveFileDialog
         oDialog.Filter = String.Format("T4 Log File (*{0})|*{1}|All files (*.*)|*.*", sExt, sExt)
         ' FilterIndex is one-based, so 2 preselects the "All files" entry.
         oDialog.FilterIndex = 2
         oDialog.InitialDirectory = sDir
         oDialog.FileName = sFile

         If oDialog.ShowDialog() = DialogResult.OK Then
            Dim oStream As IO.Stream = oDialog.OpenFile()
            If oStream IsNot Nothing Then
               Dim oBinaryWriter As New IO.BinaryWriter(oStream)
               ' Items are written in list order with the connection-log binary layout, producing
               ' a file this class can load again.
               For Each oItem In poItems
                  oItem.Write(oBinaryWriter, LogType)
               Next
               oBinaryWriter.Close()
               oStream.Close()
            End If
         End If
      End If
   End Sub

End Class
