' Base for sequenced SesM application packets, which carry an 8-byte sequence number right after
' the 2-byte length and 1-byte type written by MsgMiaxSesMBase. A subclass that calls
' MyBase.WriteBytes and MyBase.ReadBytes first puts its payload after that number. The field order
' is then length, type, sequence number, payload.
Imports System.IO
Imports System.Xml

Public MustInherit Class MsgMiaxSesMApplicationDataSequenced
    Inherits MsgMiaxSesMBase

#Region "Member Variables"

    ''' <summary>
    ''' Written and read as an unsigned 64-bit value, in the little-endian order BinaryWriter uses.
    ''' InitMessageData resets it to 0.
    ''' </summary>
    Public SequenceNumber As UInt64

#End Region

#Region "Constructors"

    Protected Sub New(penMsgType As MessageType, penCatagory As MessageCategory, piLatestMessageVersion As Int16)
        MyBase.New(penMsgType, penCatagory, piLatestMessageVersion)

    End Sub

    Protected Sub New(penMsgType As MessageType, penCatagory As MessageCategory, piLatestMessageVersion As Int16, piMessageVersion As Int16, pbData As Byte())
        MyBase.New(penMsgType, penCatagory, piLatestMessageVersion, piMessageVersion, pbData)

    End Sub

#End Region

#Region "Protected Methods"

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        PacketType = Miax.SesM.Types.PacketType.ApplicationDataSequenced
        SequenceNumber = 0
    End Sub

    Protected Overrides Sub WriteBytes(Writer As BinaryWriter)
        MyBase.WriteBytes(Writer)
        Writer.Write(SequenceNumber)
    End Sub

    Protected Overrides Sub ReadBytes(Reader As BinaryReader)
        MyBase.ReadBytes(Reader)
        SequenceNumber = Reader.ReadUInt64
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As XmlNode)
        MyBase.WriteXML(Root)
        XMLUtil.SaveAttribute(Root, "SequenceNumber", SequenceNumber)
    End Sub

#End Region


End Class
