' Start-of-session MACH packet with no body: it is only the 12-byte header, with PacketType set to
' StartOfSession in InitMessageData.
Imports System.Net.Sockets
Imports DALLEDEX.Messages.Miax.Mach.Types

Public Class MsgMiaxMachStartOfSession
    Inherits MsgMiaxMachBase

    Public Const mciMessageVersion As Int16 = 1

    Public Sub New()
        MyBase.New(MessageType.MiaxMachStartOfSession, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData() As Byte)
        ' Builds the packet from received bytes together with the message version they carry.
        MyBase.New(MessageType.MiaxMachStartOfSession, MessageCategory.Misc,
                   mciMessageVersion, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        MyBase.PacketType = PacketType.StartOfSession
    End Sub

End Class
