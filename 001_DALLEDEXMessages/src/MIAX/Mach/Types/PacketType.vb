' Numeric packet type codes, separate from the letter-coded SesM PacketType.
Namespace MIAX.Mach.Types

    Public Enum PacketType As Byte
        Heartbeat = 0
        StartOfSession = 1
        EndOfSession = 2
        ApplicationData = 3
    End Enum

End Namespace
