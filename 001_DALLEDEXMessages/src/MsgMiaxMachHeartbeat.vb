' Heartbeat MACH packet with no body: it is only the 12-byte header, with PacketType set to
' Heartbeat in InitMessageData.
Imports System.Net.Sockets
Imports DALLEDEX.Messages.Miax.Mach.Types

Public Class MsgMiaxMachHeartbeat
    Inherits MsgMiaxMachBase

    Public Const mciMessageVersion As Int16 = 1

    Public Sub New()
        MyBase.New(MessageType.MiaxMachHeartbeat, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData() As Byte)
        ' Builds the packet from received bytes together with their message version.
        MyBase.New(MessageType.MiaxMachHeartbeat, MessageCategory.Misc, mciMessageVersion, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        MyBase.PacketType = PacketType.Heartbeat
    End Sub

End Class
