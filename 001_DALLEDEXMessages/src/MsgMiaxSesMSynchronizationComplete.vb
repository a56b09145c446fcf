' Synchronization-complete packet with no body, so building it yields only the length and the "C"
' type byte, and PacketLength comes out as 1.
Imports System.IO
Imports DALLEDEX.Messages.Miax.SesM.Types

Public Class MsgMiaxSesMSynchronizationComplete
    Inherits MsgMiaxSesMBase

#Region "Public Constants"

    Public Const mciMessageVersion As Int16 = 1

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New(MessageType.MiaxSesMSynchronizationComplete, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Nothing is read, since the decoder has taken the type byte and this packet has no fields
    ''' after it.
    ''' </summary>
    Public Sub New(Reader As BinaryReader)
        Me.New()
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.MiaxSesMSynchronizationComplete, MessageCategory.Misc, mciMessageVersion, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Protected Methods"

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        PacketType = Miax.SesM.Types.PacketType.SynchronizationComplete
    End Sub


#End Region

End Class
