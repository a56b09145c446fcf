Option Explicit On
Imports System.IO

Partial Public Class ConnectionLog

    ''' <summary>
    ''' The form 012's account stream uses: all four categories as given, 5 MB files kept for
    ''' 7 days. The three batch settings are named for a batching log queue; the queue here
    ''' (EventQueueLockFreeThread) writes every batch it is handed, so they are accepted and not
    ''' applied.
    ''' </summary>
    Public Sub New(ByVal psName As String, ByVal psLogPath As String, ByVal pbLogOrders As Boolean, ByVal pbLogAccounts As Boolean, ByVal pbLogDepth As Boolean, ByVal pbLogMisc As Boolean, ByVal connectionLogBatchWaitTime As Integer, ByVal connectionLogBatchMinimum As Integer, ByVal connectionLogWatchdogWaitSeconds As Integer)
        Me.New(psName:=psName, psLogPath:=psLogPath, pbLogOrders:=pbLogOrders, pbLogAccounts:=pbLogAccounts, pbLogDepth:=pbLogDepth, pbLogMisc:=pbLogMisc, plLogMaxFileSize:=5, piKeepOldFilesMinDays:=7, piKeepOldFilesMaxDays:=7)
    End Sub

    ''' <summary>
    ''' Writes one entry as a ConnectionLogRecord. The first write opens the file (and a file past
    ''' LogMaxFileSize is rolled over), each file starting with a header record. Rename and
    ''' identity entries are written only into an open file, since the header of a later file
    ''' carries them anyway.
    ''' </summary>
    Private Sub WriteItem(ByVal poItem As LogItem)
        Try
            Dim lbMessage As Boolean = (poItem.Type <> LogMessageType.Rename AndAlso poItem.Type <> LogMessageType.PeerIdentity AndAlso poItem.Type <> LogMessageType.Identity)
            If moFileStream Is Nothing OrElse (mlMaxFileSize > 0 AndAlso mlFileSize >= mlMaxFileSize) Then
                If Not lbMessage Then Exit Sub
                NewStream()
                If moFileStream Is Nothing Then Exit Sub
                WriteRecord(CreateIdentityRecord(New Date(0), LogMessageType.Identity))
            End If

            If poItem.Type = LogMessageType.Rename Then
                WriteRecord(New ConnectionLogRecord With {.Time = poItem.Time, .Type = poItem.Type, .Data = poItem.Data})
            ElseIf Not lbMessage Then
                WriteRecord(CreateIdentityRecord(poItem.Time, poItem.Type))
            Else
                WriteRecord(New ConnectionLogRecord With {.Time = poItem.Time, .Type = poItem.Type, .MessageType = CShort(poItem.Message.MessageType), .MessageVersion = poItem.MessageVersion, .Data = If(poItem.Data, New Byte() {})})
            End If
        Catch ex As Exception
            Trace.WriteLine("ConnectionLog::WriteItem Error: " & ex.ToString, "Error")
        End Try
    End Sub

    Private Sub WriteRecord(ByVal poRecord As ConnectionLogRecord)
        Dim loStream As New MemoryStream
        poRecord.Write(New BinaryWriter(loStream))
        moFileStream.Write(loStream.GetBuffer(), 0, CInt(loStream.Length))
        mlFileSize += loStream.Length
    End Sub

    Private Function CreateIdentityRecord(ByVal pdTime As Date, ByVal penType As LogMessageType) As ConnectionLogRecord
        Return New ConnectionLogRecord With {.Time = pdTime, .Type = penType,
            .SessionID = msGUID, .ConnectionName = msName, .Server = mbServer, .OurApplication = meOurApplication,
            .RemoteSessionID = msRemoteSessionID, .PeerApplication = menPeerApplication, .PeerHostName = msPeerHostName,
            .PeerProcessID = msPeerProcessID, .Firm = msFirm, .Username = msUsername}
    End Function

End Class
