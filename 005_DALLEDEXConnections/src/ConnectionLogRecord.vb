Option Explicit On
Imports System.IO
Imports System.IO.Compression
Imports System.Text

''' <summary>
''' One record of a .T4ConnectionLog file, as ConnectionLog writes it and the trace viewer (003)
''' and the replay connection (012) read it back. All integers little-endian (BinaryWriter):
''' <code>
''' Int64  Time            UTC ticks; 0 only in the header record that opens each file
''' Byte   LogMessageType  Send (0), Receive (1), Rename (2), PeerIdentity (3), Identity (4)
''' Int16  MessageType     0 for Rename and identity records
''' Int16  MessageVersion  0 for Rename and identity records
''' Int32  Length
''' Byte() Data            message bytes (scrubbed); the new name in ASCII for Rename; for
'''                        identity records and the header the identity block below
''' </code>
''' Identity block (BinaryWriter strings): SessionID, ConnectionName, Boolean Server, Int32
''' OurApplication, RemoteSessionID, Int32 PeerApplication, PeerHostName, PeerProcessID, Firm,
''' Username. It holds the whole identity after the change, so a reader needs only the last one.
''' The header (Time 0, type Identity) carries the identity when the file was opened.
''' </summary>
Public Class ConnectionLogRecord

    Public Time As Date
    Public Type As LogMessageType
    Public MessageType As Short
    Public MessageVersion As Short
    Public Data As Byte() = New Byte() {}

    ' The identity block, for Identity and PeerIdentity records.
    Public SessionID As String = ""
    Public ConnectionName As String = ""
    Public Server As Boolean
    Public OurApplication As Integer = -1
    Public RemoteSessionID As String = ""
    Public PeerApplication As Integer = -1
    Public PeerHostName As String = ""
    Public PeerProcessID As String = ""
    Public Firm As String = ""
    Public Username As String = ""

    ''' <summary>True for the header record that opens each file.</summary>
    Public ReadOnly Property IsHeader As Boolean
        Get
            Return Time.Ticks = 0
        End Get
    End Property

    ''' <summary>The new name of a Rename record.</summary>
    Public ReadOnly Property Name As String
        Get
            Return Encoding.ASCII.GetString(Data)
        End Get
    End Property

    ''' <summary>
    ''' The logged message of a Send or Receive record, through the Messages factory; Nothing for
    ''' other records.
    ''' </summary>
    Public Function GetMessage() As DALLEDEX.Messages.Message
        If Type <> LogMessageType.Send AndAlso Type <> LogMessageType.Receive Then Return Nothing
        Return DALLEDEX.Messages.Message.GetMessageFromMessageType(MessageType, MessageVersion, Data)
    End Function

    Public Sub Write(ByVal poWriter As BinaryWriter)
        If Type = LogMessageType.Identity OrElse Type = LogMessageType.PeerIdentity Then
            Dim loStream As New MemoryStream
            Dim loWriter As New BinaryWriter(loStream)
            loWriter.Write(If(SessionID, ""))
            loWriter.Write(If(ConnectionName, ""))
            loWriter.Write(Server)
            loWriter.Write(OurApplication)
            loWriter.Write(If(RemoteSessionID, ""))
            loWriter.Write(PeerApplication)
            loWriter.Write(If(PeerHostName, ""))
            loWriter.Write(If(PeerProcessID, ""))
            loWriter.Write(If(Firm, ""))
            loWriter.Write(If(Username, ""))
            Data = loStream.ToArray
        End If
        poWriter.Write(Time.Ticks)
        poWriter.Write(CByte(Type))
        poWriter.Write(MessageType)
        poWriter.Write(MessageVersion)
        poWriter.Write(Data.Length)
        poWriter.Write(Data)
    End Sub

    ''' <summary>
    ''' The next record; Nothing at the end of the stream. A record cut short (a file still being
    ''' written) throws EndOfStreamException.
    ''' </summary>
    Public Shared Function Read(ByVal poReader As BinaryReader) As ConnectionLogRecord
        If poReader.BaseStream.Position >= poReader.BaseStream.Length Then Return Nothing
        Dim loRecord As New ConnectionLogRecord
        With loRecord
            .Time = New Date(poReader.ReadInt64(), DateTimeKind.Utc)
            .Type = CType(poReader.ReadByte(), LogMessageType)
            .MessageType = poReader.ReadInt16()
            .MessageVersion = poReader.ReadInt16()
            Dim liLength As Integer = poReader.ReadInt32()
            .Data = poReader.ReadBytes(liLength)
            If .Data.Length < liLength Then Throw New EndOfStreamException("Connection log record cut short")
            If .Type = LogMessageType.Identity OrElse .Type = LogMessageType.PeerIdentity Then
                Dim loReader As New BinaryReader(New MemoryStream(.Data))
                .SessionID = loReader.ReadString()
                .ConnectionName = loReader.ReadString()
                .Server = loReader.ReadBoolean()
                .OurApplication = loReader.ReadInt32()
                .RemoteSessionID = loReader.ReadString()
                .PeerApplication = loReader.ReadInt32()
                .PeerHostName = loReader.ReadString()
                .PeerProcessID = loReader.ReadString()
                .Firm = loReader.ReadString()
                .Username = loReader.ReadString()
            End If
        End With
        Return loRecord
    End Function

    ''' <summary>
    ''' Every record of a .T4ConnectionLog file, or of the first entry of a .t4zip. A record cut
    ''' short at the end is left out.
    ''' </summary>
    Public Shared Function ReadFile(ByVal psPath As String) As List(Of ConnectionLogRecord)
        Dim loRecords As New List(Of ConnectionLogRecord)
        Using loFile As New FileStream(psPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim loStream As Stream = loFile
            Dim loZip As ZipArchive = Nothing
            If psPath.EndsWith(".t4zip", StringComparison.OrdinalIgnoreCase) Then
                loZip = New ZipArchive(loFile, ZipArchiveMode.Read)
                loStream = New MemoryStream
                Using loEntry As Stream = loZip.Entries(0).Open()
                    loEntry.CopyTo(loStream)
                End Using
                loStream.Position = 0
            End If
            Try
                Dim loReader As New BinaryReader(loStream)
                Do
                    Dim loRecord As ConnectionLogRecord = Read(loReader)
                    If loRecord Is Nothing Then Exit Do
                    loRecords.Add(loRecord)
                Loop
            Catch ex As EndOfStreamException
            Finally
                If loZip IsNot Nothing Then loZip.Dispose()
            End Try
        End Using
        Return loRecords
    End Function

End Class
