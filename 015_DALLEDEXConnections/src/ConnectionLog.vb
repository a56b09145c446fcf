Option Strict Off
Option Explicit On

Imports System
Imports System.Runtime
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports System.Collections.Concurrent
Imports System.threading
Imports System.IO.Compression
Imports System.IO
Imports System.Configuration
Imports DALLEDEX.Messages
Imports System.Windows.Forms

''' -----------------------------------------------------------------------------
''' Scope:  Public
''' 
''' Description:  
''' Writes the messages of a connection to trace log files
''' </summary>
''' -----------------------------------------------------------------------------
Partial Public Class ConnectionLog
    Implements IDisposable
    Private moFileStream As FileStream
    Private msPath As String = ""
    Private mlMaxFileSize As Long
    Private mbLogOrders As Boolean
    Private mbLogDepth As Boolean
    Private mbLogAccounts As Boolean
    Private mbLogMisc As Boolean
    Private mlFileSize As Long
    Private msName As String = ""
    Private msGUID As String = ""
    Private msFilename As String = ""
    Private mbServer As Boolean
    Private mlLastTicks As Long = 0
    Private moQueue As EventQueue
    ''' <summary>
    ''' The configuration constructor sets only the minimum, so the maximum stays at 7 there.
    ''' </summary>
    Private miKeepOldFilesMinDays As Integer = 7
    Private miKeepOldFilesMaxDays As Integer = 7
    Private mbInvalidPath As Boolean = False
    ''' <summary>
    ''' CreationTime is fixed at construction and uses local time.
    ''' </summary>
    Public ReadOnly CreationTime As Date = HighResolutionDateTime.Now

    ' -----------------------------------------------------------------------------
    ' Name:   Sub New  
    '
    ' Description:  
    'Initialise Log object
    '</summary>
    '
    '<remarks>
    ' Step 1:   Initialise log file details
    ' Step 2:   Determine whether T4 listener is acting as a server or a client
    ' Step 3:   Get log file path
    ' Step 4:   Create path as necessary
    '           (- Use default if path was not specified
    '           - If path is absolute (d:\, e:\ etc), validate disk
    '           - If path is relative, then use applicaiton directory as root)
    ' Step 6:   Determine maximum file Size
    ' -----------------------------------------------------------------------------
    Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal psGUID As String, ByVal psName As String, ByVal pbServer As Boolean, piKeepOldFilesMinDays As Integer)
        ' Closed logs are zipped by default.
        Me.New(poConfig, psGUID, psName, pbServer, piKeepOldFilesMinDays, False)
    End Sub
    ''' <summary>
    ''' ReadOnly fields can be set only in a constructor, so the zip choice is fixed for the life of
    ''' the object.
    ''' </summary>
    Private ReadOnly mbLogNoZip As Boolean
    Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal psGUID As String, ByVal psName As String, ByVal pbServer As Boolean, piKeepOldFilesMinDays As Integer, pbLogNoZip As Boolean)
        Dim sPath As String
        Dim bLogDefault As Boolean = False

        ' Step 1:   Initialise log file details
        If ConfigurationManager.AppSettings("ConnectionLog") = "-1" OrElse poConfig("Log") Then
            bLogDefault = True
        End If
        msGUID = psGUID
        msName = psName
        ' Each category is on if its own setting is true. Otherwise it follows bLogDefault, which
        ' is set by the app-wide ConnectionLog "-1" or this server's Log setting.
        mbLogOrders = If(CBool(poConfig("LogOrders")), True, bLogDefault)
        mbLogAccounts = If(CBool(poConfig("LogAccounts")), True, bLogDefault)
        mbLogDepth = If(CBool(poConfig("LogDepth")), True, bLogDefault)
        mbLogMisc = If(CBool(poConfig("LogMisc")), True, bLogDefault)
        mbLogNoZip = pbLogNoZip

        mbServer = pbServer
        miKeepOldFilesMinDays = piKeepOldFilesMinDays

        ' Step 3:   Get log file path
        sPath = poConfig("LogPath")

        ' Step 4:   Create path as necessary
        Try
            Dim sDataPath As String = ConfigurationManager.AppSettings("DataPath")
            Dim sDataPathAbsolute As String = ConfigurationManager.AppSettings("DataPathAbsolute")
            ' DataPath takes precedence over DataPathAbsolute. If neither is set, the server's own
            ' LogPath is used.
            If sDataPath <> "" Then
                ' Trailing backslashes are trimmed so that appending "\Trace\" gives no doubled
                ' separator.
                sDataPath = sDataPath.Replace("%CommonApplicationData%", System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).TrimEnd(New Char() {"\"c}))
                sDataPath = sDataPath.Replace("%LocalApplicationData%", System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).TrimEnd(New Char() {"\"c}))
                Dim sServerType As String = ConfigurationManager.AppSettings("ServerType")
                sServerType = Trim(sServerType)
                sDataPath = sDataPath.Replace("%ServerType%", sServerType)
                If Not OSUtil.IsWindows() Then
                    sPath = System.IO.Path.Combine(sDataPath, "Trace")
                Else
                    sPath = sDataPath.TrimEnd(New Char() {"\"c}) + "\Trace\"
                End If
            ElseIf sDataPathAbsolute <> "" Then
                sPath = sDataPathAbsolute
            End If
        Catch ex As Exception
        End Try
        ' This is the path before Construct resolves it. Construct still turns a relative path
        ' into one under the application folder.
        Tracing.WarnTrace(String.Format("ConnectionLog::New  Connection Log Path: {0}", sPath))

        ' Step 6:   Determine maximum file Size
        Construct(sPath, System.Convert.ToInt64(poConfig("LogMaxFileSize")))
    End Sub
    Sub New(ByVal psName As String, ByVal psLogPath As String, piKeepOldFilesMinDays As Integer)
        ' The preset logs orders, accounts and misc but not depth, with size 5, which becomes
        ' 5,000,000 bytes. Old files are kept for at most 7 days, and closed logs are zipped.
        Me.New(psName, psLogPath, True, True, False, True, 5, piKeepOldFilesMinDays, 7)
    End Sub
    Sub New(ByVal psName As String, ByVal psLogPath As String, ByVal pbLogOrders As Boolean, ByVal pbLogAccounts As Boolean, ByVal pbLogDepth As _
                Boolean, ByVal pbLogMisc As Boolean, ByVal plLogMaxFileSize As Long, piKeepOldFilesMinDays As Integer, Optional piKeepOldFilesMaxDays As Integer = 7)
        Me.New(psName, psLogPath, pbLogOrders, pbLogAccounts, pbLogDepth, pbLogMisc, plLogMaxFileSize, piKeepOldFilesMinDays, piKeepOldFilesMaxDays, False)
    End Sub
    Sub New(ByVal psName As String, ByVal psLogPath As String, ByVal pbLogOrders As Boolean, ByVal pbLogAccounts As Boolean, ByVal pbLogDepth As _
                Boolean, ByVal pbLogMisc As Boolean, ByVal plLogMaxFileSize As Long, piKeepOldFilesMinDays As Integer, piKeepOldFilesMaxDays As Integer, pbNoLogZip As Boolean)
        ' Sets message log to some pre-determined levels.
        ' Could add mechanism to vary these by subscriber...
        msGUID = ""
        msName = psName
        ' ConnectionLog "-1" in app settings turns on every category, whatever the arguments say.
        mbLogOrders = pbLogOrders OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"
        mbLogAccounts = pbLogAccounts OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"
        mbLogDepth = pbLogDepth OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"
        mbLogMisc = pbLogMisc OrElse ConfigurationManager.AppSettings("ConnectionLog") = "-1"

        mbLogNoZip = pbNoLogZip
        ' This construction path is always labelled client, and the empty GUID selects the short
        ' file name form.
        mbServer = False
        miKeepOldFilesMinDays = piKeepOldFilesMinDays
        miKeepOldFilesMaxDays = piKeepOldFilesMaxDays

        ' Do rest of construction
        Construct(psLogPath, plLogMaxFileSize)
    End Sub
    Private Sub Construct(ByVal psLogPath As String, ByVal plLogMaxFileSize As Long)
        Dim sPath As String

        If OSUtil.IsWindows() Then
            Try
                ' Step 4:   Check to see whether path string is an absolute one 'c:\....'
                If InStr(psLogPath, ":\") = 0 Then
                    ' Step 4A:  Path string does not contain disk details
                    ' The string in the config file contains the sub directory from application root.
                    ' Append this to the current location of the .exe file to obtain it's absolute path

                    sPath = System.IO.Path.GetDirectoryName((System.AppContext.BaseDirectory))
                    ' Remove trailing backslash
                    If Right(sPath, 1) = "\" Then sPath = Left(sPath, Len(sPath) - 1)

                    ' Remove trailing "BIN" if necessary
                    If UCase(Right(sPath, 3)) = "BIN" Then sPath = Left(sPath, Len(sPath) - 3)
                    ' For example, a base directory of C:\App\bin\ becomes C:\App. With LogPath
                    ' "Conn", msPath becomes C:\App\Trace\Conn\.
                    If Right(sPath, 1) = "\" Then sPath = Left(sPath, Len(sPath) - 1)

                    ' Get absolute path
                    msPath = sPath & "\Trace\"

                    ' Append extra sub directory if required
                    If Trim(psLogPath) <> "" Then
                        msPath &= psLogPath & "\"
                    End If

                Else
                    ' Step 4A:  Path string contains disk dtails
                    ' Path is absolute.  No need to do much
                    msPath = psLogPath
                    ' NewStream concatenates msPath and the file name directly, so msPath must end
                    ' in a backslash.
                    If Right(msPath, 1) <> "\" Then msPath &= "\"
                End If
            Catch ex As Exception
                ' Step 4B:  Carry on regardless
            End Try

            Try
                ' Step 4:   Attempt to create the specified path 
                If Not Directory.Exists(msPath) Then Directory.CreateDirectory(msPath)

            Catch e1 As Exception
                ' If the directory cannot be created on D:, the same path on C: is tried by the
                ' next block.
                If msPath.ToLower().StartsWith("d:") Then
                    msPath = "c" & msPath.Substring(1)
                End If
            End Try
            Try
                ' Step 4:   Attempt to create the specified path in case it's have been defaulted to different disk/drive
                If Not Directory.Exists(msPath) Then Directory.CreateDirectory(msPath)
            Catch e2 As Exception
                ' Step 4F:  Carry on regardless

            End Try
        Else
            If OSUtil.IsWindowsPath(psLogPath) Then
                psLogPath = OSUtil.ToLinuxPath(psLogPath)
            End If
            If Not Path.IsPathRooted(psLogPath) Then
                Dim temp = System.IO.Path.GetDirectoryName((System.AppContext.BaseDirectory))
                Dim dir As DirectoryInfo
                dir = New DirectoryInfo(temp)
                ' A trailing bin folder is dropped so that Trace sits beside it rather than inside
                ' it.
                If dir.Name.Equals("bin", StringComparison.InvariantCultureIgnoreCase) Then
                    temp = dir.Parent.ToString
                End If
                msPath = Path.Combine(temp, "Trace")
                If Trim(psLogPath) <> "" Then msPath = Path.Combine(msPath, psLogPath)
            Else
                msPath = psLogPath
            End If
            If Right(msPath, 1) <> Path.DirectorySeparatorChar Then msPath &= Path.DirectorySeparatorChar
            Try
                If Not Directory.Exists(msPath) Then Directory.CreateDirectory(msPath)
            Catch e As Exception

            End Try
        End If

        ' Assume value of a few Meg
        mlMaxFileSize = plLogMaxFileSize * 1000000


        ' The queue is created last. Until it exists, LogMessage and Rename drop their items.
        ' Writes and renames run on the queue's thread through OnMessages, in the order they were
        ' queued.
        moQueue = New EventQueueLockFreeThread("ConnectionLog", New EventQueue.OnMessages(AddressOf OnMessages))
    End Sub
    ''' <summary>
    ''' Join the queue first so items still waiting are written before Close zips the file. Setting
    ''' it to Nothing makes later LogMessage and Rename calls do nothing.
    ''' </summary>
    Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not moQueue Is Nothing Then
                moQueue.JoinAndDispose()
                moQueue = Nothing
            End If
            Close()
        Catch ex As Exception
            ' Nothing for now
        End Try
    End Sub
    Private Sub NewStream()
        ' Step 1:   Close the current log file
        ' Step 2:   Get new filename
        ' Step 3:   Open new fileStream
        ' Step 4:   Reset file size counter
        If Not mbInvalidPath Then
            Try
                ' Close zips the previous file, unless zipping is off, before the new name is
                ' chosen.
                Close()
                msFilename = GetFileName()
                ' Append continues an existing file of the same name. FileShare.Read lets other
                ' processes read the log while it is being written.
                moFileStream = New FileStream(msPath & msFilename, FileMode.Append, FileAccess.Write, FileShare.Read)
                mlFileSize = 0
                ' Step 5:   Clean up the old Trace files
                FileUtil.DeleteOldFiles(msPath, "*.T4ConnectionLog*", miKeepOldFilesMinDays, miKeepOldFilesMaxDays, 2000000000)
            Catch ex As UnauthorizedAccessException
                mbInvalidPath = True
                If msPath.Contains("IIS Express") Then
                    Trace.WriteLine("ConnectionLog::NewStream Error: " & ex.ToString, "Warning")
                Else
                    Trace.WriteLine("ConnectionLog::NewStream Error: " & ex.ToString, "Error")
                End If
            Catch ex2 As DirectoryNotFoundException
                mbInvalidPath = True
                If msPath.Contains("IIS Express") Then
                    Trace.WriteLine("ConnectionLog::NewStream Error: " & ex2.ToString, "Warning")
                Else
                    Trace.WriteLine("ConnectionLog::NewStream Error: " & ex2.ToString, "Error")
                End If
            Catch ex As Exception
                Trace.WriteLine("ConnectionLog::NewStream Error: " & ex.ToString, "Error")
            End Try
        End If
    End Sub

    Private Class LogItem
        Public ReadOnly Message As DALLEDEX.Messages.Message
        Public ReadOnly Type As LogMessageType
        Public ReadOnly Data() As Byte
        Public ReadOnly Time As Date

        Public Sub New(ByVal poMessage As DALLEDEX.Messages.Message, ByVal penType As LogMessageType, ByVal pbData() As Byte)
            ' Time is taken in UTC on the caller's thread when the item is queued, not when the
            ' queue thread writes it.
            Time = HighResolutionDateTime.UtcNow
            Message = poMessage
            Type = penType
            If poMessage IsNot Nothing Then
                ' Bytes are scrubbed before queueing. Items without a message, such as renames
                ' carrying the new name, keep their raw bytes.
                Data = poMessage.GetScrubbedBytes(pbData)
            Else
                Data = pbData
            End If
        End Sub
    End Class

    Public Sub LogMessage(ByVal poMessage As DALLEDEX.Messages.Message, ByVal penType As LogMessageType, ByVal pbData() As Byte)
        If moQueue IsNot Nothing Then
            moQueue.Enqueue(New LogItem(poMessage, penType, pbData))
        End If
    End Sub
    Private Sub OnMessages(ByVal poMsgs As ICollection)
        For Each oItem As LogItem In poMsgs
            ' Renames are processed in order with messages, so items queued before Rename go to
            ' the old file and items queued after go to the new one.
            If oItem.Type = LogMessageType.Rename Then
                RenameImp(oItem)
            ElseIf LogType(oItem.Message) Then
                WriteItem(oItem)
            End If
        Next

        ' Flush once per batch rather than after every message.
        If moFileStream IsNot Nothing Then
            moFileStream.Flush()
        End If

    End Sub
    ''' <summary>
    ''' A message is logged if any of its categories is enabled. A category message whose own flag
    ''' is off still falls through to LogMisc, so with LogMisc on, every message is logged.
    ''' </summary>
    Private Function LogType(ByVal poMessage As DALLEDEX.Messages.Message) As Boolean
        ' Step 1: Determine whether this message belongs to one of the log streams

        Try
            ' 1A:   Account messages
            ' Log it if the message contains accounts info and user has asked us to log it
            If (poMessage.MessageCategory And MessageCategories.Account) = MessageCategories.Account AndAlso mbLogAccounts = True Then
                Return True
            End If

            ' 1B:   Log it if the message contains order details and user has asked us to log it
            If (poMessage.MessageCategory And MessageCategories.Orders) = MessageCategories.Orders AndAlso mbLogOrders = True Then
                Return True
            End If

            ' 1C:   Log it if the message contains depth details and user has asked us to log it
            If (poMessage.MessageCategory And MessageCategories.Depth) = MessageCategories.Depth AndAlso mbLogDepth = True Then
                Return True
            End If

            ' 1D:   Otherwise whether we log this is defined in the config file
            Return mbLogMisc
        Catch e As Exception
            Trace.WriteLine("ConnectionLog::LogType Error: " & e.ToString, "Error")
        End Try
    End Function

    Public Sub Rename(ByVal psName As String)
        ' Queue the new name; the file is renamed on the log thread
        If moQueue IsNot Nothing Then
            ' Encoding.ASCII turns any non-ASCII character in the name into "?". RenameImp decodes
            ' with the same encoding.
            moQueue.Enqueue(New LogItem(Nothing, LogMessageType.Rename, System.Text.Encoding.ASCII.GetBytes(psName)))
        End If
    End Sub
    Private Sub RenameImp(ByVal poItem As LogItem)
        msName = System.Text.Encoding.ASCII.GetString(poItem.Data)

        ' GetFileName stamps the current local time, so a renamed file gets a new timestamp as
        ' well as the new name.
        Dim sNewFile As String = GetFileName()

        Try
            ' With no stream open, only msName changes, and the next file opened uses it.
            If Not moFileStream Is Nothing Then
                moFileStream.Flush()
                ' The stream must be closed before File.Move, because the file cannot be moved
                ' while this stream holds it open.
                moFileStream.Close()
                If msFilename <> "" Then
                    Try
                        File.Move(msPath & msFilename, msPath & sNewFile)
                        msFilename = sNewFile
                    Catch eMove As Exception
                        Trace.WriteLine("ConnectionLog::Rename Error: " & eMove.ToString, "Error")
                    End Try
                Else
                    msFilename = sNewFile
                End If
                moFileStream = New FileStream(msPath & msFilename, FileMode.Append, FileAccess.Write, FileShare.Read)
            End If
        Catch e As Exception
            Trace.WriteLine("ConnectionLog::Rename Error: " & e.ToString, "Error")

        End Try

    End Sub

    Private Function GetFileName() As String
        ' A name that already ends in .t4connectionlog is used exactly, without a timestamp.
        ' Reopening it appends to the same file.
        If msName.ToLower().EndsWith(".t4connectionlog") Then
            Return msName
        ElseIf msGUID <> "" Then
            Return String.Format("{0}_{1}_{2:yyyyMMdd}_{2:HHmmss}_{3}.T4ConnectionLog", msName, IIf(mbServer, "Server", "Client"), HighResolutionDateTime.Now, msGUID)
        End If
        Return String.Format("{0}_{1:yyyyMMdd}_{1:HHmmss}.T4ConnectionLog", msName, HighResolutionDateTime.Now)
    End Function

    Public Sub Close()
        Try
            If moFileStream IsNot Nothing Then
                moFileStream.Flush()
                moFileStream.Close()
                moFileStream = Nothing

                ' The zip goes beside the log as name.T4ConnectionLog.t4zip and holds one entry
                ' named after the log. If a zip of that name already exists, a timestamp is added to the new zip's name.
                If Not mbLogNoZip Then
                    Dim filePath As String = Path.Combine(msPath, msFilename)
                    Dim zipPath As String = filePath + ".t4zip"
                    If File.Exists(zipPath) Then zipPath = String.Format("{0}_{1:yyyyMMdd}_{1:HHmmssfff}.t4zip", filePath, HighResolutionDateTime.Now)
                    Using archive As New ZipArchive(New FileStream(zipPath, FileMode.Create, FileAccess.Write, FileShare.None), ZipArchiveMode.Create)
                        archive.CreateEntryFromFile(filePath, Path.GetFileName(msFilename))
                    End Using  ' Automatically saves (on Dispose)
                    ' The plain log is deleted only once the zip file exists. If zipping throws,
                    ' the error is swallowed and the plain log remains.
                    If File.Exists(zipPath) Then File.Delete(filePath)
                End If
            End If
        Catch e As Exception

        End Try
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return msName
        End Get
    End Property
End Class
