' ConnectionLog records one connection's message traffic, either to a rolling .T4ConnectionLog
' file, to the shared ConnectionLogging.Writer, or to both. Callers never write directly:
' LogMessage, Rename, SetPeerIdentity and SetUserIdentity each wrap their input in a LogItem and
' enqueue it. OnMessages receives batches from the queue and filters each message by category. It
' passes the message to the file, to the structured writer, or to both. Because identity changes
' travel through that same queue, the peer and user fields that WriteStructuredItem stamps onto
' events change only as the handler reaches them. Close flushes the file and, unless zipping is
' turned off, replaces it with a .t4zip archive.
Imports System
Imports System.IO
Imports System.Text
Imports System.IO.Compression
Imports System.Configuration

Imports DALLEDEX.Messages

''' <summary>
''' This class logs message traffic and connection activity.
''' </summary>
Partial Public Class ConnectionLog
	Implements IDisposable


    ''' <summary>
    ''' Carries either peer details (session, application, host, process) or user details (firm,
    ''' username); ApplyIdentity reads only the half that matches the item's type.
    ''' </summary>
    Private Class IdentityUpdate
        Public RemoteSessionID As String
        Public PeerApplication As Application
        Public PeerHostName As String
        Public PeerProcessID As String
        Public Firm As String
        Public Username As String
    End Class
	''' <summary>
	''' One queued unit of work: a message with its bytes, a rename whose new name is carried in
	''' Data, or an identity update. Time is stamped when the item is created, not when the handler
	''' writes it.
	''' </summary>
	Private Class LogItem
        Public ReadOnly Message As Message
		Public ReadOnly Type As LogMessageType
		Public ReadOnly Data As Byte()
		Public ReadOnly MessageVersion As Short
        Public ReadOnly Time As Date
        Public ReadOnly Identity As IdentityUpdate

		''' <summary>
		''' The caller's bytes are passed through the message's GetScrubbedBytes before being
		''' stored. With no message, the bytes are stored unchanged, which is how a rename carries
		''' its name.
		''' </summary>
		Public Sub New(ByVal poMessage As Message, ByVal penType As LogMessageType, ByVal pbData As Byte(), ByVal piMessageVersion As Short)
			Time = HighResolutionDateTime.UtcNow

			Message = poMessage
			Type = penType
			MessageVersion = piMessageVersion

            If poMessage IsNot Nothing Then
                Data = poMessage.GetScrubbedBytes(pbData)
                ' When scrubbing hands back a different array, the stored version becomes the
                ' message's own MessageVersion rather than the one passed in; when the same array
                ' comes back, the caller's version stands.
                If Data IsNot pbData Then
                    MessageVersion = poMessage.MessageVersion
                End If
            Else
                Data = pbData
            End If
		End Sub

        ''' <summary>
        ''' Identity items carry no Message or Data, so OnMessages must route them before anything
        ''' dereferences Message.
        ''' </summary>
        Public Sub New(ByVal penType As LogMessageType, ByVal poIdentity As IdentityUpdate)
            Time = HighResolutionDateTime.UtcNow
            Type = penType
            Identity = poIdentity
		End Sub
	End Class

	Private moFileStream As FileStream
	Private msPath As String = ""
    Private mlMaxFileSize As Long
    Private mbLogOrders As Boolean
    Private mbLogDepth As Boolean
    Private mbLogAccounts As Boolean
    Private mbLogMisc As Boolean
	Private mlFileSize As Long
	Private msName As String = ""
    ''' <summary>
    ''' Starts at -1 and keeps that value only when the config-driven constructor, the one place
    ''' that assigns it, is not used.
    ''' </summary>
    Private meOurApplication As Application = -1
	Private msGUID As String = ""
    Private msFilename As String = ""
    Private mbServer As Boolean
    Private mlLastTicks As Long = 0
    Private ReadOnly moWriter As IConnectionLogWriter
    ''' <summary>
    ''' When False, no folder is created and no file is opened; Construct creates only the queue, so
    ''' messages can still reach the structured writer.
    ''' </summary>
    Private ReadOnly mbFileLogging As Boolean
    Private mbLogHeartbeats As Boolean

    ''' <summary>
    ''' Identity state used only for structured events; it is written by ApplyIdentity on the queue
    ''' handler and read by WriteStructuredItem, and each field defaults to "" so events never carry
    ''' Nothing.
    ''' </summary>
    Private msRemoteSessionID As String = ""
    Private menPeerApplication As Application = -1
    Private msPeerHostName As String = ""
    Private msPeerProcessID As String = ""
    Private msFirm As String = ""
    Private msUsername As String = ""

    Private moQueue As EventQueue
    Private miKeepOldFilesMinDays As Integer = 7
    Private miKeepOldFilesMaxDays As Integer = 7
    ''' <summary>
    ''' A latch set by NewStream after an access or missing-directory failure; once set, NewStream
    ''' returns at once and no new file is attempted for this instance.
    ''' </summary>
    Private mbInvalidPath As Boolean = False

    ''' <summary>
    ''' Taken when the instance is built and never changed, unlike the file name's timestamp, which
    ''' is taken each time a file is named.
    ''' </summary>
    Public ReadOnly CreationTime As DateTime = HighResolutionDateTime.Now

    ''' <summary>
    ''' Shorthand for the config-driven constructor with zipping left on.
    ''' </summary>
    Public Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal psGUID As String, ByVal psName As String, ByVal pbServer As Boolean, ByVal piKeepOldFilesMinDays As Integer)
        Me.New(poConfig:=poConfig, psGUID:=psGUID, psName:=psName, pbServer:=pbServer, piKeepOldFilesMinDays:=piKeepOldFilesMinDays, pbLogNoZip:=False)
    End Sub

	''' <summary>
	''' Builds a log from the connection-server configuration. The category flags and size limit
	''' come from that config, and the folder is taken from DataPath, DataPathAbsolute or the
	''' config's LogPath, in that order of preference.
	''' </summary>
	Public Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal psGUID As String, ByVal psName As String, ByVal pbServer As Boolean, ByVal piKeepOldFilesMinDays As Integer, ByVal pbLogNoZip As Boolean)
		Dim lbDefault As Boolean = False

		' An app setting of "-1" turns on every category below, even where the config says False.
		If ConfigurationManager.AppSettings("ConnectionLog") = "-1" Then
			lbDefault = True
		End If

		msGUID = psGUID
		msName = psName

		meOurApplication = poConfig.OurApplication
        ' CBool of the config value decides the flag. For example, "False" with ConnectionLog="-1"
        ' still gives True, and "True" gives True whatever the setting is.
        mbLogOrders = If(CBool(poConfig("LogOrders")), True, lbDefault)
        mbLogAccounts = If(CBool(poConfig("LogAccounts")), True, lbDefault)
        mbLogDepth = If(CBool(poConfig("LogDepth")), True, lbDefault)
        mbLogMisc = If(CBool(poConfig("LogMisc")), True, lbDefault)
        ' Heartbeat logging is off unless the value parses as a Boolean True; a missing or
        ' malformed value leaves it False.
        Boolean.TryParse(poConfig("LogHeartbeats"), mbLogHeartbeats)

        moWriter = ConnectionLogging.Writer
        mbFileLogging = ConnectionLogging.FileLoggingEnabled
        mbLogNoZip = pbLogNoZip
		mbServer = pbServer

        miKeepOldFilesMinDays = piKeepOldFilesMinDays

        ' The config's LogPath is the fallback, used only when neither DataPath nor
        ' DataPathAbsolute is set or when reading them throws.
        Dim lsLogPath As String = poConfig("LogPath")

        Try
            Dim datapath As String = ConfigurationManager.AppSettings("DataPath")

            Dim datapathAbs As String = ConfigurationManager.AppSettings("DataPathAbsolute")
            ' DataPath may hold the tokens %CommonApplicationData%, %LocalApplicationData% and
            ' %ServerType%. Each is replaced before "Trace" is appended, so the log lives in
            ' DataPath's Trace folder.
            If datapath <> "" Then
                datapath = datapath.Replace("%CommonApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).TrimEnd("\"c))
                datapath = datapath.Replace("%LocalApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).TrimEnd("\"c))
                Dim servertype As String = Trim(ConfigurationManager.AppSettings("ServerType"))
                datapath = datapath.Replace("%ServerType%", servertype)

                ' Off Windows the path is DataPath's Trace folder too, with "/" separators.
                If ((Not OSUtil.IsWindows())) Then
                    lsLogPath = IO.Path.Combine(datapath.Replace("\"c, "/"c), "Trace")
                Else
                    lsLogPath = datapath.TrimEnd("\"c) & "\Trace" & "\"
                End If
            ElseIf datapathAbs <> "" Then
                ' DataPathAbsolute is used exactly as given, without appending Trace.
                lsLogPath = datapathAbs
            End If
        Catch x As Exception

        End Try

        If mbFileLogging Then
            Tracing.WarnTrace(String.Format("ConnectionLog::New  Connection Log Path: {0}", lsLogPath))
        End If
        ' LogMaxFileSize is in millions of bytes; Construct scales it.
        Construct(lsLogPath, Convert.ToInt64(poConfig("LogMaxFileSize")))
    End Sub

    ''' <summary>
    ''' Defaults for callers outside the connection server: orders, accounts and misc messages on,
    ''' depth off, 5 (million bytes) size limit, and old files kept for up to 7 days.
    ''' </summary>
    Public Sub New(ByVal psName As String, ByVal psLogPath As String, ByVal piKeepOldFilesMinDays As Integer)
        Me.New(psName:=psName, psLogPath:=psLogPath, pbLogOrders:=True, pbLogAccounts:=True, pbLogDepth:=False, pbLogMisc:=True, plLogMaxFileSize:=5, piKeepOldFilesMinDays:=piKeepOldFilesMinDays, piKeepOldFilesMaxDays:=7)
    End Sub

	Public Sub New(ByVal psName As String, ByVal psLogPath As String, ByVal pbLogOrders As Boolean, ByVal pbLogAccounts As Boolean, ByVal pbLogDepth As Boolean, ByVal pbLogMisc As Boolean, ByVal plLogMaxFileSize As Long, ByVal piKeepOldFilesMinDays As Integer, Optional piKeepOldFilesMaxDays As Integer = 7)
        Me.New(psName:=psName, psLogPath:=psLogPath, pbLogOrders:=pbLogOrders, pbLogAccounts:=pbLogAccounts, pbLogDepth:=pbLogDepth, pbLogMisc:=pbLogMisc, plLogMaxFileSize:=plLogMaxFileSize, piKeepOldFilesMinDays:=piKeepOldFilesMinDays, piKeepOldFilesMaxDays:=piKeepOldFilesMaxDays, pbNoLogZip:=False)
    End Sub

    Public Sub New(ByVal psName As String, ByVal psLogPath As String, ByVal pbLogOrders As Boolean, ByVal pbLogAccounts As Boolean, ByVal pbLogDepth As Boolean, ByVal pbLogMisc As Boolean, ByVal plLogMaxFileSize As Long, ByVal piKeepOldFilesMinDays As Integer, ByVal piKeepOldFilesMaxDays As Integer, ByVal pbNoLogZip As Boolean)
        Me.New(psName:=psName, psLogPath:=psLogPath, pbLogOrders:=pbLogOrders, pbLogAccounts:=pbLogAccounts, pbLogDepth:=pbLogDepth, pbLogMisc:=pbLogMisc, plLogMaxFileSize:=plLogMaxFileSize, piKeepOldFilesMinDays:=piKeepOldFilesMinDays, piKeepOldFilesMaxDays:=piKeepOldFilesMaxDays, pbNoLogZip:=pbNoLogZip, pbDataFile:=False)
    End Sub

    ''' <summary>
    ''' Builds a log that always writes its file, even when global file logging is off, and that
    ''' uses psPath exactly as given instead of looking for a DataPath override.
    ''' </summary>
    Public Shared Function CreateDataFile(ByVal psName As String, ByVal psPath As String, ByVal pbLogOrders As Boolean, ByVal pbLogAccounts As Boolean, ByVal pbLogDepth As Boolean, ByVal pbLogMisc As Boolean, ByVal plLogMaxFileSize As Long, ByVal piKeepOldFilesMinDays As Integer, ByVal piKeepOldFilesMaxDays As Integer, ByVal pbNoLogZip As Boolean) As ConnectionLog
        Return New ConnectionLog(psName:=psName,
                                 psLogPath:=psPath,
                                 pbLogOrders:=pbLogOrders,
                                 pbLogAccounts:=pbLogAccounts,
                                 pbLogDepth:=pbLogDepth,
                                 pbLogMisc:=pbLogMisc,
                                 plLogMaxFileSize:=plLogMaxFileSize,
                                 piKeepOldFilesMinDays:=piKeepOldFilesMinDays,
                                 piKeepOldFilesMaxDays:=piKeepOldFilesMaxDays,
                                 pbNoLogZip:=pbNoLogZip,
                                 pbDataFile:=True)
    End Function

    ''' <summary>
    ''' Shared end point for the name-and-path constructors. msGUID stays "" and mbServer stays
    ''' False, which selects the short file name format in GetFileName.
    ''' </summary>
    Private Sub New(ByVal psName As String, ByVal psLogPath As String, ByVal pbLogOrders As Boolean, ByVal pbLogAccounts As Boolean, ByVal pbLogDepth As Boolean, ByVal pbLogMisc As Boolean, ByVal plLogMaxFileSize As Long, ByVal piKeepOldFilesMinDays As Integer, ByVal piKeepOldFilesMaxDays As Integer, ByVal pbNoLogZip As Boolean, ByVal pbDataFile As Boolean)
        Dim lbDefault As Boolean = False

        If System.Configuration.ConfigurationManager.AppSettings("ConnectionLog") = "-1" Then
            lbDefault = True
        End If

        msGUID = ""
        msName = psName
        mbLogOrders = If(pbLogOrders, True, lbDefault)
        mbLogAccounts = If(pbLogAccounts, True, lbDefault)
        mbLogDepth = If(pbLogDepth, True, lbDefault)
        mbLogMisc = If(pbLogMisc, True, lbDefault)

        ' A data file forces file logging on; otherwise the global ConnectionLogging switch
        ' decides.
        mbFileLogging = (pbDataFile OrElse ConnectionLogging.FileLoggingEnabled)
        mbLogNoZip = pbNoLogZip
        mbServer = False

        miKeepOldFilesMinDays = piKeepOldFilesMinDays
        miKeepOldFilesMaxDays = piKeepOldFilesMaxDays

        Dim lsLogPath As String = psLogPath

        ' Ordinary logs still let DataPath or DataPathAbsolute override psLogPath, just as the
        ' config constructor does.
        If ((Not pbDataFile)) Then
            Try
                Dim datapath As String = ConfigurationManager.AppSettings("DataPath")
                Dim datapathAbs As String = ConfigurationManager.AppSettings("DataPathAbsolute")

                If datapath <> "" Then
                    datapath = datapath.Replace("%CommonApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData).TrimEnd("\"c))
                    datapath = datapath.Replace("%LocalApplicationData%", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).TrimEnd("\"c))
                    Dim servertype As String = Trim(ConfigurationManager.AppSettings("ServerType"))
                    datapath = datapath.Replace("%ServerType%", servertype)

                    If ((Not OSUtil.IsWindows())) Then
                        lsLogPath = IO.Path.Combine(datapath.Replace("\"c, "/"c), "Trace")
                    Else
                        lsLogPath = datapath.TrimEnd("\"c) & "\Trace" & "\"
                    End If
                ElseIf datapathAbs <> "" Then
                    lsLogPath = datapathAbs
                End If
            Catch x As Exception

            End Try
        End If

        Construct(lsLogPath, plLogMaxFileSize)
    End Sub

	''' <summary>
	''' Resolves msPath into a folder path that ends in a separator, creates that folder if it can,
	''' and then creates the event queue. The queue must exist before LogMessage, Rename or the
	''' identity setters have any effect.
	''' </summary>
	Private Sub Construct(ByVal psLogPath As String, ByVal plLogMaxFileSize As Long)
        ' Without file logging, msPath stays "" and only the queue is created.
        If Not mbFileLogging Then
            moQueue = New EventQueueLockFreeThread("ConnectionLog", AddressOf OnMessages)
            Exit Sub
        End If

		If OSUtil.IsWindows() Then
			Try
				' A Windows path with no drive (no ":\") is placed under the install root. For
				' example, a base of "C:\x\t4\bin" with psLogPath "Feeds" becomes
				' "C:\x\t4\Trace\Feeds\".
				If (InStr(psLogPath, ":\") = 0) Then
                    Dim lsLogPath As String = System.IO.Path.GetDirectoryName(AppContext.BaseDirectory)
					Dim llPos As Integer = InStr(lsLogPath, "t4\bin", CompareMethod.Text)

					If (llPos = 0) Then
						llPos = InStr(lsLogPath, "t4\services", CompareMethod.Text)
					End If

					If (llPos > 0) Then
						' InStr is 1-based, so Left(llPos + 2) keeps everything up to and
						' including the backslash after "t4". In "C:\x\t4\bin", "t4" starts at 6
						' and Left(…, 8) gives "C:\x\t4\".
						lsLogPath = Left(lsLogPath, llPos + 2)
					Else
						If (Right(lsLogPath, 1) <> "\") Then
							lsLogPath = lsLogPath & "\"
						End If
					End If

					lsLogPath = lsLogPath & "Trace" & "\"

					If (Trim(psLogPath) <> "") Then
						lsLogPath = lsLogPath & psLogPath

						If (Right(lsLogPath, 1) <> "\") Then
							lsLogPath = lsLogPath & "\"
						End If
					End If

					' Any exception while building the path leaves msPath at its previous value,
					' "" unless set before.
					msPath = lsLogPath
				Else
					msPath = psLogPath

					If (Right(msPath, 1) <> "\") Then
						msPath &= "\"
					End If
				End If
			Catch x As Exception
			End Try

			Try
				If (Directory.Exists(msPath) = False) Then
					Directory.CreateDirectory(msPath)
				End If
			Catch x As Exception
				' If the folder cannot be created on a D: drive, the same path is retried on C:;
				' the second attempt below runs whether or not the drive letter changed.
				If (msPath.ToLower().StartsWith("d:")) Then
					msPath = "c" + msPath.Substring(1)
				End If
			End Try

			Try
				If (Directory.Exists(msPath) = False) Then
					Directory.CreateDirectory(msPath)
				End If
			Catch x As Exception
			End Try
		Else
			' Windows-style paths are converted to Linux form first, so the rooted test below sees
			' "/" separators.
			If (OSUtil.IsWindowsPath(psLogPath)) Then
				psLogPath = OSUtil.ToLinuxPath(psLogPath)
			End If

			' A relative psLogPath becomes a subfolder of Trace under the app folder, or under its
			' parent when the app folder is "bin".
			If (IO.Path.IsPathRooted(psLogPath) = False) Then
                Dim lsLogPath = System.IO.Path.GetDirectoryName(AppContext.BaseDirectory)

                Dim loDirInfo As New System.IO.DirectoryInfo(lsLogPath)
                ' When the app runs from a "bin" folder, Trace goes beside bin rather than inside
                ' it.
                If (loDirInfo.Name.Equals("bin", StringComparison.InvariantCultureIgnoreCase)) Then
                    lsLogPath = loDirInfo.Parent.ToString()
                End If

                msPath = IO.Path.Combine(lsLogPath, "Trace")
                If (Trim(psLogPath) <> "") Then msPath = IO.Path.Combine(msPath, psLogPath)
            Else
				msPath = psLogPath
			End If
			' NewStream and RenameImp join msPath and the file name directly.
			If Not msPath.EndsWith("/") Then msPath &= "/"

			Try
				If (Directory.Exists(msPath) = False) Then
					Directory.CreateDirectory(msPath)
				End If
			Catch x As Exception
			End Try
		End If

		' Converts the configured size to bytes: 5 becomes 5,000,000.
		mlMaxFileSize = (plLogMaxFileSize * 1000000)
        moQueue = New EventQueueLockFreeThread("ConnectionLog", AddressOf OnMessages)
	End Sub

	''' <summary>
	''' The queue is disposed before Close, so the file is flushed and zipped only after the queue
	''' handler has been stopped; every exception is swallowed.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		Try
			If (moQueue IsNot Nothing) Then
                moQueue.JoinAndDispose()
                moQueue = Nothing
            End If

			Close()
		Catch x As Exception
		End Try
	End Sub

	''' <summary>
	''' Closes the current file, which zips it unless zipping is off, and then opens a new file
	''' named by GetFileName in append mode. Other processes may read the file while it is open. The
	''' size counter restarts at 0.
	''' </summary>
	Private Sub NewStream()
        ' Once the path has failed, no more attempts are made, so a bad folder does not cost a
        ' failed open on every call.
        If mbInvalidPath Then
            Return
        End If

        Try
            Close()
            msFilename = GetFileName()

            moFileStream = New FileStream(msPath & msFilename, FileMode.Append, FileAccess.Write, FileShare.Read)
            mlFileSize = 0

            ' Each time a file opens, old "*.T4ConnectionLog*" files in the same folder (zipped
            ' ones included, through the wildcard) are pruned according to the min/max day
            ' settings.
            FileUtil.DeleteOldFiles(msPath, "*.T4ConnectionLog*", miKeepOldFilesMinDays, miKeepOldFilesMaxDays, 2000000000)
        Catch ex As UnauthorizedAccessException
            ' Access and missing-folder errors set the latch. They are traced as warnings under an
            ' "IIS Express" path and as errors elsewhere. Any other exception is traced but does
            ' not set the latch.
            mbInvalidPath = True

            If msPath.Contains("IIS Express") Then
                Trace.WriteLine("ConnectionLog::NewStream" + " Error: " + ex.ToString(), "Warning")

            Else
                Trace.WriteLine("ConnectionLog::NewStream" + " Error: " + ex.ToString(), "Error")

            End If
        Catch ex As DirectoryNotFoundException
            mbInvalidPath = True

            If msPath.Contains("IIS Express") Then
                Trace.WriteLine("ConnectionLog::NewStream" + " Error: " + ex.ToString(), "Warning")

            Else
                Trace.WriteLine("ConnectionLog::NewStream" + " Error: " + ex.ToString(), "Error")

            End If
        Catch x As Exception
            Trace.WriteLine("ConnectionLog::NewStream" + " Error: " + x.ToString(), "Error")
		End Try
	End Sub

    ''' <summary>
    ''' Passing 0 as the version lets the overload below take the message's own version.
    ''' </summary>
    Public Sub LogMessage(ByVal poMessage As Message, ByVal penType As LogMessageType, ByVal pbData As Byte())
		Me.LogMessage(poMessage, penType, pbData, 0)
	End Sub

	''' <summary>
	''' With no bytes given, the message's own Bytes are logged; a version of zero or less is
	''' replaced by the message's MessageVersion.
	''' </summary>
	Public Sub LogMessage(ByVal poMessage As Message, ByVal penType As LogMessageType, ByVal pbData As Byte(), ByVal piMessageVersion As Short)
        If pbData Is Nothing Then
            pbData = poMessage.Bytes
        End If

		If (piMessageVersion <= 0) AndAlso (poMessage IsNot Nothing) Then
			piMessageVersion = poMessage.MessageVersion
		End If

        ' Before Construct has created the queue, messages are silently dropped.
        If moQueue IsNot Nothing Then
            moQueue.Enqueue(New LogItem(poMessage, penType, pbData, piMessageVersion))
        End If
	End Sub

	''' <summary>
	''' Queue handler: processes a batch in order, then flushes the file once for the whole batch
	''' rather than once per item.
	''' </summary>
	Private Sub OnMessages(ByVal poMsgs As System.Collections.ICollection)
		For Each loItem As LogItem In poMsgs
            ' Renames touch only the file, so they are skipped entirely when file logging is off;
            ' the rename item is itself written after the file has been moved.
            If (loItem.Type = LogMessageType.Rename) Then
                If mbFileLogging Then
                    RenameImp(loItem)
                    WriteItem(loItem)
                End If
            ElseIf ((loItem.Type = LogMessageType.PeerIdentity) OrElse (loItem.Type = LogMessageType.Identity)) Then
                ' Identity is applied whether or not file logging is on, because structured events
                ' need it.
                ApplyIdentity(loItem)
                If mbFileLogging Then
                    WriteItem(loItem)
                End If
            Else
                ' Only ordinary messages are filtered by category, and only they go to the
                ' structured writer.
                If LogType(loItem.Message) Then
                    If mbFileLogging Then
                        WriteItem(loItem)
                    End If

                    If moWriter IsNot Nothing Then
                        WriteStructuredItem(loItem)
                    End If
                End If
            End If
		Next

		' Flushing once here means a batch of many items costs a single flush.
		If (moFileStream IsNot Nothing) Then
			moFileStream.Flush()
		End If
	End Sub

    ''' <summary>
    ''' Turns one message item into a ConnectionLogEvent stamped with the current session and
    ''' identity fields and hands it to the shared writer; any exception is swallowed so one bad
    ''' event cannot stop the batch.
    ''' </summary>
    Private Sub WriteStructuredItem(ByVal poItem As LogItem)
        Try
            ' Unless heartbeats are enabled, every message type ordered at or below Ack, and
            ' MsgHeartbeat itself, is left out of structured logging.
            If (Not mbLogHeartbeats) AndAlso ((poItem.Message.MessageType <= MessageType.Ack) OrElse (poItem.Message.MessageType = MessageType.MsgHeartbeat)) Then
                Exit Sub
            End If

            ' Direction is "OUT" only for Sent items; every other type is labelled "IN".
            Dim loEvent As New ConnectionLogEvent With {.Time = poItem.Time,
                                  .SessionID = msGUID,
                                  .RemoteSessionID = msRemoteSessionID,
                                  .ConnectionName = msName,
                                  .Server = mbServer,
                                  .Direction = CStr(IIf(poItem.Type = LogMessageType.Sent, "OUT", "IN")),
                                  .MessageType = poItem.Message.MessageType,
                                  .MessageVersion = poItem.MessageVersion,
                                  .Data = poItem.Data,
                                  .IsFIX = TypeOf poItem.Message Is MsgFIXRoot,
                                  .OurApplication = meOurApplication,
                                  .PeerApplication = menPeerApplication,
                                  .PeerHostName = msPeerHostName,
                                  .PeerProcessID = msPeerProcessID,
                                  .Firm = msFirm,
                                  .Username = msUsername}
            moWriter.Write(loEvent)
        Catch x As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Peer items update the four peer fields and user items update firm and username; a null
    ''' identity changes nothing. Nothing values are stored as "".
    ''' </summary>
    Private Sub ApplyIdentity(ByVal poItem As LogItem)
        If poItem.Identity IsNot Nothing Then
            If poItem.Type = LogMessageType.PeerIdentity Then
                ' Fields not present in an update are reset to "" rather than kept, so a peer
                ' update with no host name clears the previous host name.
                msRemoteSessionID = If((poItem.Identity.RemoteSessionID), "")
                menPeerApplication = poItem.Identity.PeerApplication
                msPeerHostName = If(poItem.Identity.PeerHostName, "")
                msPeerProcessID = If(poItem.Identity.PeerProcessID, "")
            Else
                msFirm = If(poItem.Identity.Firm, "")
                msUsername = If(poItem.Identity.Username, "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Queued rather than applied at once, so events for messages already queued keep the identity
    ''' that was in force when they were queued.
    ''' </summary>
    Friend Sub SetPeerIdentity(ByVal psRemoteSessionID As String, ByVal penApplication As Application, ByVal psHostName As String, ByVal psProcessID As String)
        If Me.moQueue IsNot Nothing Then
            Me.moQueue.Enqueue(New LogItem(LogMessageType.PeerIdentity, New IdentityUpdate With {.RemoteSessionID = psRemoteSessionID, .PeerApplication = penApplication, .PeerHostName = psHostName, .PeerProcessID = psProcessID}))
        End If
    End Sub

    Friend Sub SetUserIdentity(ByVal psFirm As String, ByVal psUsername As String)
        If Me.moQueue IsNot Nothing Then
            Me.moQueue.Enqueue(New LogItem(LogMessageType.Identity, New IdentityUpdate With {.Firm = psFirm, .Username = psUsername}))
        End If
    End Sub

	''' <summary>
	''' Categories are tested in a fixed order: accounts, then orders, then depth, then misc. A
	''' message flagged both Order and AccountVenue is governed by the accounts flag. On an
	''' exception the function traces it and returns False, so the item is skipped.
	''' </summary>
	Private Function LogType(ByVal poMessage As Message) As Boolean
		Try
            ' MessageCategory is a bit set; the AND tests whether every bit of the category is
            ' present.
            If ((poMessage.MessageCategory And MessageCategory.AccountVenue) = MessageCategory.AccountVenue) Then
                Return mbLogAccounts
            End If

            If ((poMessage.MessageCategory And MessageCategory.Order) = MessageCategory.Order) Then
                Return mbLogOrders
            End If

            If ((poMessage.MessageCategory And MessageCategory.Depth) = MessageCategory.Depth) Then
                Return mbLogDepth
            End If

            ' Messages with none of the three categories fall under the misc flag.
            Return mbLogMisc
        Catch x As Exception
            Trace.WriteLine("ConnectionLog::LogType" + " Error: " + x.ToString(), "Error")

        End Try
	End Function

	''' <summary>
	''' The new name is carried as ASCII bytes in the item's Data, so characters outside ASCII
	''' become "?" in the name and the file name.
	''' </summary>
	Public Sub Rename(ByVal psName As String)
        If moQueue IsNot Nothing Then
            moQueue.Enqueue(New LogItem(Nothing, LogMessageType.Rename, Encoding.ASCII.GetBytes(psName), 0))
        End If
	End Sub

	''' <summary>
	''' Applies the queued name. If a file is open it is closed, moved to the new name and reopened
	''' for append. With no open file, only msName changes, and the next file opened takes the new
	''' name.
	''' </summary>
	Private Sub RenameImp(ByVal poItem As LogItem)
		msName = Encoding.ASCII.GetString(poItem.Data)
		Dim lsFilename As String = GetFileName()

		Try
			' The Name property already reports the new name even if the move below fails, because
			' msName is set before the try block.
			If (moFileStream IsNot Nothing) Then
				moFileStream.Flush()
				moFileStream.Close()
				moFileStream = Nothing

				' The move keeps everything written so far under the new file name, and appending
				' continues in that same file.
				If (msFilename <> "") Then
					File.Move(msPath & msFilename, msPath & lsFilename)
				End If

				msFilename = lsFilename
                moFileStream = New FileStream(msPath & msFilename, FileMode.Append, FileAccess.Write, FileShare.Read)
            End If
        Catch x As Exception
            Trace.WriteLine("ConnectionLog::Rename" + " Error: " + x.ToString(), "Error")

        End Try
	End Sub

    ''' <summary>
    ''' Set only by the constructors. When True, Close leaves the plain log file in place instead of
    ''' zipping it.
    ''' </summary>
    Private ReadOnly mbLogNoZip As Boolean

    ''' <summary>
    ''' Builds the log file name from msName, the local time and, for connection-server logs, the
    ''' role and GUID.
    ''' </summary>
    Private Function GetFileName() As String
        ' Custom file name specification
        If msName.ToLower().EndsWith(".t4connectionlog") Then
            ' A name already ending in ".t4connectionlog" (any case) is used unchanged, so
            ' repeated opens and renames all reuse that file.
            Return msName
        End If

        ' Default file naming
        If (msGUID <> "") Then
            ' With a GUID the name is, for example,
            ' "Feed_Server_<yyyyMMdd>_<HHmmss>_abc.T4ConnectionLog" for name "Feed" and GUID
            ' "abc"; "Client" replaces "Server" when mbServer is False.
            Return String.Format("{0}_{1}_{2:yyyyMMdd}_{2:HHmmss}_{3}.T4ConnectionLog", msName, CStr(IIf(mbServer, "Server", "Client")), HighResolutionDateTime.Now, msGUID)
        End If

        ' Without a GUID, the role and GUID are left out:
        ' "Feed_<yyyyMMdd>_<HHmmss>.T4ConnectionLog".
        Return String.Format("{0}_{1:yyyyMMdd}_{1:HHmmss}.T4ConnectionLog", msName, HighResolutionDateTime.Now)
    End Function

    Public Sub Close()
        Try
            If moFileStream IsNot Nothing Then
                moFileStream.Flush()
                moFileStream.Close()
                moFileStream = Nothing

                ' The zip holds a single entry named after the log file.
                If Not mbLogNoZip Then
                    Dim msSourceFile As String = Path.Combine(msPath, msFilename)
                    Dim msDestinationFile = msSourceFile & ".t4zip"

                    ' A zip of the same name already there is kept: the new one gets a timestamp.
                    If File.Exists(msDestinationFile) Then msDestinationFile = String.Format("{0}_{1:yyyyMMdd}_{1:HHmmssfff}.t4zip", msSourceFile, HighResolutionDateTime.Now)
                    Using zip As ZipArchive = New ZipArchive(New FileStream(msDestinationFile, FileMode.Create, FileAccess.Write, FileShare.None), ZipArchiveMode.Create)
                        zip.CreateEntryFromFile(msSourceFile, Path.GetFileName(msFilename))
                    End Using

                    ' The source is deleted only when the archive file exists afterwards; if the
                    ' archive could not be created, the exception skips the delete and the plain
                    ' log remains.
                    If File.Exists(msDestinationFile) Then
                        File.Delete(msSourceFile)
                    End If
                End If
            End If
        Catch x As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reflects a rename only after the queue handler has processed it, so right after Rename it
    ''' may still return the old name.
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return msName
        End Get
    End Property

End Class
