' Client heartbeat packet with no fields beyond the header, so its bytes are the length 1 followed
' by the "1" type byte, three bytes in all.
Imports System.IO
Imports DALLEDEX.Messages.Miax.SesM.Types

Public Class MsgMiaxSesMClientHeartbeat
    Inherits MsgMiaxSesMBase

#Region "Public Constants"

    Public Const mciMessageVersion As Int16 = 1

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New(MessageType.MiaxSesMClientHeartbeat, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Ignores the reader because the decoder has already consumed the type byte and nothing
    ''' follows it.
    ''' </summary>
    Public Sub New(Reader As BinaryReader)
        Me.New()
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.MiaxSesMClientHeartbeat, MessageCategory.Misc, mciMessageVersion, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Protected Methods"

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        PacketType = Miax.SesM.Types.PacketType.ClientHeartbeat
    End Sub


#End Region

End Class
