Imports System.IO
Imports System.Xml
Imports DALLEDEX.Messages.Miax.SesM.Types

''' <summary>
''' The body is two eight-byte sequence numbers, start then end, 16 bytes in all.
''' </summary>
Public Class MsgMiaxSesMRetransmissionRequest
    Inherits MsgMiaxSesMBase

#Region "Member Variables"

    ''' <summary>
    ''' Both are unsigned 64-bit, so each takes exactly eight bytes on the wire whatever its value.
    ''' </summary>
    Public StartSequenceNumber As UInt64
    Public EndSequenceNumber As UInt64

#End Region

#Region "Public Constants"

    Public Const mciMessageVersion As Int16 = 1

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New(MessageType.MiaxSesMRetransmissionRequest, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Reads only the 16 body bytes after the parameterless constructor has run, so Reader must sit
    ''' at the start of the body.
    ''' </summary>
    Public Sub New(Reader As BinaryReader)
        Me.New()
        ReadFields(Reader)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.MiaxSesMRetransmissionRequest, MessageCategory.Misc, mciMessageVersion, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Protected Methods"

    ''' <summary>
    ''' No body field gets a default here, unlike the login request, so both sequence numbers stay 0
    ''' unless assigned.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        PacketType = Miax.SesM.Types.PacketType.RetransmissionRequest
    End Sub

    Protected Overrides Sub WriteBytes(Writer As BinaryWriter)
        MyBase.WriteBytes(Writer)
        ' Start comes before end, and ReadFields relies on this order.
        Writer.Write(StartSequenceNumber)
        Writer.Write(EndSequenceNumber)
    End Sub

    ''' <summary>
    ''' Base fields are read before the body, matching the order WriteBytes uses.
    ''' </summary>
    Protected Overrides Sub ReadBytes(Reader As BinaryReader)
        MyBase.ReadBytes(Reader)
        ReadFields(Reader)
    End Sub

    ''' <summary>
    ''' Both numbers are added as attributes after whatever the base writes.
    ''' </summary>
    Protected Overrides Sub WriteXML(ByRef Root As XmlNode)
        MyBase.WriteXML(Root)
        XMLUtil.SaveAttribute(Root, "StartSequenceNumber", StartSequenceNumber)
        XMLUtil.SaveAttribute(Root, "EndSequenceNumber", EndSequenceNumber)
    End Sub

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Reads exactly 16 bytes; a shorter stream makes ReadUInt64 fail partway.
    ''' </summary>
    Private Sub ReadFields(Reader As BinaryReader)
        StartSequenceNumber = Reader.ReadUInt64
        EndSequenceNumber = Reader.ReadUInt64
    End Sub

#End Region

End Class
