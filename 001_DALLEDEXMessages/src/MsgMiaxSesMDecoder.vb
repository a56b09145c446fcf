' Splits a SesM byte stream into packets and turns each into a message object. Decode reads the
' 2-byte length, copies that many bytes into a private stream and dispatches on the first byte.
' Session packets are built here, while the two application packet kinds go to the subclass's
' decode methods.
Imports System.IO
Imports DALLEDEX.Messages.Miax.SesM.Types

Public MustInherit Class MsgMiaxSesMDecoder
    ' Expects that any buffer breaks have already been determined.
    Protected MustOverride Function DecodeApplicationData(Reader As BinaryReader) As MsgMiaxSesMBase
    Protected MustOverride Function DecodeApplicationDataSequenced(Reader As BinaryReader) As MsgMiaxSesMBase

    Protected Sub New()
    End Sub

    Public Function Decode(Reader As BinaryReader) As MsgMiaxSesMBase
        Dim iLength As Int16
        Dim bBytes As Byte()
        Dim enPacketType As Miax.SesM.Types.PacketType
        Dim Msg As MsgMiaxSesMBase = Nothing

        iLength = Reader.ReadUInt16
        bBytes = Reader.ReadBytes(iLength)
        ' A stream that ends early yields a shorter array, so a truncated packet is rejected here
        ' rather than parsed with missing fields.
        If bBytes.Length <> iLength Then Throw New Exception("Not enough bytes to read the packet")

        ' Giving the packet its own stream keeps every read inside this packet, which
        ' ReadVarString relies on to find where trailing text ends.
        Dim scrDecoder As New BinaryReader(New MemoryStream(bBytes))

        ' The reader constructors expect the stream to be past this byte and read only the fields
        ' after it.
        enPacketType = scrDecoder.ReadByte()
        Select Case enPacketType

            Case Miax.SesM.Types.PacketType.ApplicationData
                Msg = DecodeApplicationData(scrDecoder)
            Case Miax.SesM.Types.PacketType.ApplicationDataSequenced
                Msg = DecodeApplicationDataSequenced(scrDecoder)

            Case Miax.SesM.Types.PacketType.LoginRequest
                Msg = New MsgMiaxSesMLoginRequest(scrDecoder)
            Case Miax.SesM.Types.PacketType.LoginResponse
                Msg = New MsgMiaxSesMLoginResponse(scrDecoder)

            Case Miax.SesM.Types.PacketType.SynchronizationComplete
                Msg = New MsgMiaxSesMSynchronizationComplete(scrDecoder)
            Case Miax.SesM.Types.PacketType.RetransmissionRequest
                Msg = New MsgMiaxSesMRetransmissionRequest(scrDecoder)

            Case Miax.SesM.Types.PacketType.LogoutRequest
                Msg = New MsgMiaxSesMLogoutRequest(scrDecoder)
            Case Miax.SesM.Types.PacketType.GoodBye
                Msg = New MsgMiaxSesMGoodBye(scrDecoder)

            Case Miax.SesM.Types.PacketType.EndOfSession
                Msg = New MsgMiaxSesMEndOfSession(scrDecoder)

            Case Miax.SesM.Types.PacketType.ServerHeartbeat
                Msg = New MsgMiaxSesMServerHeartbeat(scrDecoder)
            Case Miax.SesM.Types.PacketType.ClientHeartbeat
                Msg = New MsgMiaxSesMClientHeartbeat(scrDecoder)

            Case Else
                Throw New Exception("Unknown packet type: " & CStr(enPacketType))
        End Select
        ' Set here because the reader constructors skip the length header. For a client heartbeat,
        ' the bytes 1, 0, 49 give length 1, type "1" and PacketLength 1.
        Msg.PacketLength = iLength

        Return Msg
    End Function

End Class
