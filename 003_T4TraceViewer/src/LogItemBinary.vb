Imports System.Threading
Imports DALLEDEX.Connections
Imports DALLEDEX.Messages

''' <summary>
''' Reading and writing of the binary logs. A connection log is a run of the records Connections
''' writes (ConnectionLogRecord: the one layout the writer, this viewer and the replay share). A
''' binary trace is a run of trace messages in the field order of TraceListener's trace message:
''' MessageID, MachineName, TraceFile, Int64 time ticks, Thread, Message, Category, Boolean
''' IsCloudLogging, ServerType (BinaryWriter strings).
''' </summary>
Partial Public Class LogItem

    ''' <summary>The record of an identity or rename row, written back as it was read.</summary>
    Private moRecord As ConnectionLogRecord

    ''' <summary>
    ''' The items of the next record. A connection log's header record (time 0, which sets
    ''' pbDateTimeZeroStart for the rest of the file) and its identity and rename records give one
    ''' row each; a message gives a row per message it holds (arrays and compressed messages are
    ''' unpacked). Every item of one record shares one sequence number.
    ''' </summary>
    Public Shared Function Load(poReader As IO.BinaryReader, penLogType As Log.FileType, pbDateTimeZeroStart As Boolean) As List(Of LogItem)
        Dim loList As New List(Of LogItem)
        Dim llSequence As Long = Interlocked.Increment(mlSequence)
        Dim loMain As New LogItem
        loMain.LogType = penLogType
        loMain.Sequence = llSequence

        If penLogType = Log.FileType.Connection Then
            Dim loRecord As ConnectionLogRecord = ConnectionLogRecord.Read(poReader)
            If loRecord Is Nothing Then Throw New IO.EndOfStreamException()
            With loMain
                .Time = loRecord.Time
                .DirThread = loRecord.Type.ToString
                .Length = loRecord.Data.Length
            End With
            Select Case loRecord.Type
                Case LogMessageType.Send, LogMessageType.Receive
                    loMain.Message = loRecord.GetMessage()
                    If loMain.Message Is Nothing Then
                        ' A type the message factory does not know is shown by its number.
                        loMain.TypeCategory = String.Format("{0} v{1}", CType(loRecord.MessageType, MessageType), loRecord.MessageVersion)
                        loMain.XML = "Unknown message: " & BitConverter.ToString(loRecord.Data)
                        loList.Add(loMain)
                    Else
                        loMain.TypeCategory = String.Format("{0} v{1}", loMain.Message.MessageType.ToString, loMain.Message.MessageVersion)
                        UnpackLogitems(loMain, llSequence, loList)
                    End If
                Case LogMessageType.Rename
                    loMain.moRecord = loRecord
                    loMain.TypeCategory = "Rename"
                    loMain.XML = loRecord.Name
                    loList.Add(loMain)
                Case Else
                    loMain.moRecord = loRecord
                    loMain.TypeCategory = If(loRecord.IsHeader, "Header", loRecord.Type.ToString)
                    loMain.XML = String.Format("Session {0}, connection {1}, server {2}, application {3}, peer session {4}, peer application {5}, peer host {6}, peer process {7}, firm {8}, user {9}",
                                               loRecord.SessionID, loRecord.ConnectionName, loRecord.Server, loRecord.OurApplication, loRecord.RemoteSessionID,
                                               loRecord.PeerApplication, loRecord.PeerHostName, loRecord.PeerProcessID, loRecord.Firm, loRecord.Username)
                    loList.Add(loMain)
            End Select
        Else
            With loMain
                poReader.ReadString() ' MessageID
                poReader.ReadString() ' MachineName
                poReader.ReadString() ' TraceFile
                .Time = New DateTime(poReader.ReadInt64())
                .DirThread = poReader.ReadString()
                .XML = poReader.ReadString().Replace("\n\r", vbCrLf).Replace("/n/r", vbCrLf)
                .TypeCategory = poReader.ReadString()
                poReader.ReadBoolean() ' IsCloudLogging
                poReader.ReadString() ' ServerType
                .Length = .XML.Length
                .SocketConnect = .XML.IndexOf("socket_connect", StringComparison.InvariantCultureIgnoreCase)
                .Duration = .XML.IndexOf("duration", StringComparison.InvariantCultureIgnoreCase)
                .SyncController = .XML.IndexOf("SyncController", StringComparison.InvariantCultureIgnoreCase)
            End With
            loList.Add(loMain)
        End If

        Return loList
    End Function

    ''' <summary>
    ''' Writes the item as one connection log record: a message row as a Send or Receive record of
    ''' its own message, an identity or rename row as the record it came from. Rows that are no
    ''' record (errors) are left out.
    ''' </summary>
    Public Sub Write(poWriter As IO.BinaryWriter, penLogType As Log.FileType)
        If moRecord IsNot Nothing Then
            moRecord.Write(poWriter)
        ElseIf Message IsNot Nothing Then
            ' Bytes first: an unprepared message (a masked login) is rebuilt at its latest version.
            Dim lbData As Byte() = Message.Bytes
            Dim loRecord As New ConnectionLogRecord With {.Time = Time, .Type = CType([Enum].Parse(GetType(LogMessageType), DirThread), LogMessageType),
                .MessageType = CShort(Message.MessageType), .MessageVersion = Message.MessageVersion, .Data = lbData}
            loRecord.Write(poWriter)
        End If
    End Sub

End Class
