' Logout request packet laid out like the goodbye packet: one reason byte, then text running to
' the end of the packet. ReadFields serves both the decoder's reader constructor and ReadBytes, so
' both paths read the body the same way.
Imports System.IO
Imports System.Xml
Imports DALLEDEX.Messages.Miax.SesM.Types

Public Class MsgMiaxSesMLogoutRequest
    Inherits MsgMiaxSesMBase

#Region "Member Variables"

    Public Reason As LogoutReasonType
    Public Text As String
#End Region

#Region "Public Constants"

    Public Const mciMessageVersion As Int16 = 1

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New(MessageType.MiaxSesMLogoutRequest, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(Reader As BinaryReader)
        Me.New()
        ReadFields(Reader)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.MiaxSesMLogoutRequest, MessageCategory.Misc, mciMessageVersion, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Protected Methods"

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        PacketType = Miax.SesM.Types.PacketType.LogoutRequest
    End Sub

    Protected Overrides Sub WriteBytes(Writer As BinaryWriter)
        MyBase.WriteBytes(Writer)
        Writer.Write(CByte(Reason))
        ' Written with no length prefix, so any added field must go before it. An empty Text
        ' leaves a PacketLength of 2.
        WriteVarString(Writer, Text)
    End Sub

    Protected Overrides Sub ReadBytes(Reader As BinaryReader)
        MyBase.ReadBytes(Reader)
        ReadFields(Reader)
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As XmlNode)
        MyBase.WriteXML(Root)
        ' A graceful logout saves its reason as 32, the byte value of the space character.
        XMLUtil.SaveAttribute(Root, "Reason", CByte(Reason))
        XMLUtil.SaveAttribute(Root, "Text", Text)
    End Sub

#End Region

#Region "Private Functions"

    Private Sub ReadFields(Reader As BinaryReader)
        Reason = Reader.ReadByte
        Text = ReadVarString(Reader)
    End Sub

#End Region

End Class
