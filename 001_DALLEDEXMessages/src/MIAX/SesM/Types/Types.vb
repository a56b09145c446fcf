' Letter codes for SesM session packets and for login, logout and goodbye results, each stored as
' one byte.
Namespace Miax.SesM.Types

    Public Enum PacketType As Byte
        ApplicationData = Asc("U")
        ApplicationDataSequenced = Asc("S")
        LoginRequest = Asc("L")
        LoginResponse = Asc("R")
        SynchronizationComplete = Asc("C")
        RetransmissionRequest = Asc("A")
        LogoutRequest = Asc("X")
        GoodBye = Asc("G")
        EndOfSession = Asc("E")
        ''' <summary>
        ''' The heartbeat codes are the characters "0" and "1", bytes 48 and 49, not the numbers 0
        ''' and 1.
        ''' </summary>
        ServerHeartbeat = Asc("0")
        ClientHeartbeat = Asc("1")
    End Enum
    ''' <summary>
    ''' Success is the space character, byte 32, so a blank status byte means the login was
    ''' accepted.
    ''' </summary>
    Public Enum LoginStatusType As Byte
        Success = Asc(" ") ' Space
        Rejected = Asc("X")
        SessionNotAvailible = Asc("S")
        InvalidStartSeqeunceNumber = Asc("N")
        IncompatiableSessionProtocol = Asc("I")
        IncompatiableApplicationProtocol = Asc("A")
        RejectedAsAlreadyLoggedIn = Asc("L")
    End Enum

    Public Enum LogoutReasonType As Byte
        GracefulLogout = Asc(" ") ' Space
        BadSesMPacket = Asc("B")
        LoginTimeout = Asc("L")
        ApplicationTerminating = Asc("A")
    End Enum

    Public Enum GoodByeReasonType As Byte
        BadSesMPacket = Asc("B")
        LoginTimeout = Asc("L")
        ApplicationTerminating = Asc("A")
    End Enum


End Namespace
