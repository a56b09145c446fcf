' Splits a MACH packet out of a stream. Decode reads the 12-byte header, takes exactly
' PacketLength minus 12 bytes of payload, builds the packet class for the header's type and copies
' header values into it. Application data goes to DecodeApplicationData, which each subclass
' implements for its feed, over a reader limited to that payload.
Imports System.IO
Imports System.Net.Sockets
Imports DALLEDEX.Messages.Miax.Mach.Types

Public MustInherit Class MsgMiaxMachDecoder

    Protected MustOverride Function DecodeApplicationData(Reader As BinaryReader) As MiaxAppBase

    Protected Sub New()
        MyBase.New()
    End Sub

    Public Function Decode(Reader As BinaryReader) As MsgMiaxMachBase

        Dim packetHeader As Header = New Header(Reader)

        ' PacketLength counts the header, so a packet of length 30 has an 18-byte payload. A
        ' length below 12 makes the count negative, and ReadBytes throws.
        Dim payload As Byte() = Reader.ReadBytes(packetHeader.PacketLength - Header.Length)

        ' ReadBytes returns fewer bytes at the end of the stream instead of failing, so this check
        ' catches a truncated packet.
        If (payload.Length + Header.Length <> packetHeader.PacketLength) Then
            Throw New Exception("Not enough bytes to read the packet")
        End If

        ' A separate reader over just the payload keeps application decoding from running into the
        ' next packet, and it makes ReadVarString's read-to-end stop at the payload's end.
        Dim payloadReader As BinaryReader = New BinaryReader(New MemoryStream(payload))

        Dim message As MsgMiaxMachBase = Nothing
        Select Case packetHeader.PacketType

            Case PacketType.ApplicationData
                ' Only application data is decoded from the payload; the other packet types ignore
                ' their payload bytes.
                message = New MsgMiaxMachApplicationData(DecodeApplicationData(payloadReader))
            Case PacketType.Heartbeat
                message = New MsgMiaxMachHeartbeat
            Case PacketType.StartOfSession
                message = New MsgMiaxMachStartOfSession
            Case PacketType.EndOfSession
                message = New MsgMiaxMachEndOfSession
            Case Else
                Throw New Exception("Unknown packet type: " & packetHeader.PacketType)

        End Select

        ' Update the message base
        Call packetHeader.UpdateMessage(message)

        Return message

    End Function

    Private Class Header

        Public SequenceNumber As ULong
        Public PacketLength As UShort
        Public PacketType As PacketType
        Public SessionNumber As Byte

        ''' <summary>
        ''' Size of the header fields below, 8 + 2 + 1 + 1 bytes, matching
        ''' MsgMiaxMachBase.WriteBytes.
        ''' </summary>
        Public Const Length As Integer = 12

        Public Sub New(reader As BinaryReader)
            SequenceNumber = reader.ReadUInt64()
            PacketLength = reader.ReadUInt16()
            PacketType = reader.ReadByte()
            SessionNumber = reader.ReadByte()
        End Sub

        ''' <summary>
        ''' Copies the sequence number, length and session number. PacketType is not copied, because
        ''' each packet class sets its own in InitMessageData.
        ''' </summary>
        Public Sub UpdateMessage(ByRef poMsg As MsgMiaxMachBase)
            poMsg.SequenceNumber = SequenceNumber
            poMsg.PacketLength = PacketLength
            poMsg.SessionNumber = SessionNumber
        End Sub

    End Class

End Class
