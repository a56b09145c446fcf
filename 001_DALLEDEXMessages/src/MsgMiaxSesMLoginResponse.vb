' Login response packet with a fixed body: a status byte, a session ID byte and an 8-byte highest
' sequence number, in that order. The decoder's reader constructor and ReadBytes both parse the
' body through ReadFields, so a change to the field order there affects both paths.
Imports System.IO
Imports System.Xml
Imports DALLEDEX.Messages.Miax.SesM.Types

Public Class MsgMiaxSesMLoginResponse
    Inherits MsgMiaxSesMBase

#Region "Member Variables"

    Public LoginStatus As LoginStatusType
    Public SessionID As Byte
    Public HighestSequenceNumber As UInt64

#End Region

#Region "Public Constants"

    Public Const mciMessageVersion As Int16 = 1

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New(MessageType.MiaxSesMLoginResponse, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(Reader As BinaryReader)
        Me.New()
        ReadFields(Reader)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.MiaxSesMLoginResponse, MessageCategory.Misc, mciMessageVersion, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Protected Methods"

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        PacketType = Miax.SesM.Types.PacketType.LoginResponse
    End Sub

    ''' <summary>
    ''' The body is always 10 bytes, so the packet is 13 bytes and BuildMessageBytes sets
    ''' PacketLength to 11.
    ''' </summary>
    Protected Overrides Sub WriteBytes(Writer As BinaryWriter)
        MyBase.WriteBytes(Writer)
        Writer.Write(CByte(LoginStatus))
        Writer.Write(SessionID)
        Writer.Write(HighestSequenceNumber)
    End Sub

    Protected Overrides Sub ReadBytes(Reader As BinaryReader)
        MyBase.ReadBytes(Reader)
        ReadFields(Reader)
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As XmlNode)
        MyBase.WriteXML(Root)
        ' The attribute name differs from the field name, and the status is saved as a number, so
        ' Success shows as 32.
        XMLUtil.SaveAttribute(Root, "LoginStatusType", CByte(LoginStatus))
        XMLUtil.SaveAttribute(Root, "SessionID", SessionID)
        XMLUtil.SaveAttribute(Root, "HighestSequenceNumber", HighestSequenceNumber)
    End Sub

#End Region

#Region "Private Functions"

    Private Sub ReadFields(Reader As BinaryReader)
        LoginStatus = Reader.ReadByte
        SessionID = Reader.ReadByte
        HighestSequenceNumber = Reader.ReadUInt64
    End Sub

#End Region

End Class
