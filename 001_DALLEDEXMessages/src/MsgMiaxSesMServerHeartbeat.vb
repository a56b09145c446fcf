' Server heartbeat packet with nothing beyond the header: the length 1 and the "0" type byte,
' three bytes in all.
Imports System.IO
Imports DALLEDEX.Messages.Miax.SesM.Types

Public Class MsgMiaxSesMServerHeartbeat
    Inherits MsgMiaxSesMBase

#Region "Public Constants"

    Public Const mciMessageVersion As Int16 = 1

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New(MessageType.MiaxSesMServerHeartbeat, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' The reader is ignored because the packet ends at the type byte, which the decoder has
    ''' already consumed.
    ''' </summary>
    Public Sub New(Reader As BinaryReader)
        Me.New()
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.MiaxSesMServerHeartbeat, MessageCategory.Misc, mciMessageVersion, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Protected Methods"

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        PacketType = Miax.SesM.Types.PacketType.ServerHeartbeat
    End Sub


#End Region

End Class
