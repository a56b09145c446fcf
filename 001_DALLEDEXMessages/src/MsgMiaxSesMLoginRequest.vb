Imports System.IO
Imports System.Xml
Imports DALLEDEX.Messages.Miax.SesM.Types

''' <summary>
''' Fixed 35-byte body: version 5, username 5, computer ID 8, protocol 8, session 1, sequence
''' number 8.
''' </summary>
Public Class MsgMiaxSesMLoginRequest
    Inherits MsgMiaxSesMBase

#Region "Member Variables"

    Public SesMVersion As String
    Public Username As String
    Public ComputerID As String

    Public ApplicationProtocol As String
    Public RequestedSession As Byte
    Public RequestedSequenceNumber As UInt64

#End Region

#Region "Public Constants"

    Public Const mciMessageVersion As Int16 = 1

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New(MessageType.MiaxSesMLoginRequest, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Calls the parameterless constructor first, then reads only the 35 body bytes, so Reader must
    ''' already be positioned past any base fields; ReadBytes is the path that reads both.
    ''' </summary>
    Public Sub New(Reader As BinaryReader)
        Me.New()
        ReadFields(Reader)
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.MiaxSesMLoginRequest, MessageCategory.Misc, mciMessageVersion, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Protected Methods"

    ''' <summary>
    ''' The packet type and defaults are assigned after the base initialization, so they take the
    ''' place of anything the base set for them.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        PacketType = Miax.SesM.Types.PacketType.LoginRequest
        ' Both defaults fit their fields, using 3 of 5 bytes and 6 of 8 bytes.
        SesMVersion = "1.1"
        ApplicationProtocol = "FE|1.0"
    End Sub

    ''' <summary>
    ''' Base bytes go out first, then the body: 5+5+8+8 string bytes, 1 session byte and 8 sequence
    ''' bytes, 35 in all.
    ''' </summary>
    Protected Overrides Sub WriteBytes(Writer As BinaryWriter)
        MyBase.WriteBytes(Writer)
        WritePaddedString(Writer, SesMVersion, 5)
        ' A username longer than 5 characters throws here, and so does one left unset.
        WritePaddedString(Writer, Username, 5)
        WritePaddedString(Writer, ComputerID, 8)

        WritePaddedString(Writer, ApplicationProtocol, 8)
        ' Exactly one byte is written, so the session value ranges from 0 to 255.
        Writer.Write(RequestedSession)
        ' BinaryWriter writes the UInt64 as eight little-endian bytes, and ReadUInt64 in
        ' ReadFields reads it back the same way.
        Writer.Write(RequestedSequenceNumber)
    End Sub

    Protected Overrides Sub ReadBytes(Reader As BinaryReader)
        ' Base fields are consumed before the body, in the same order WriteBytes emits them.
        MyBase.ReadBytes(Reader)
        ReadFields(Reader)
    End Sub

    ''' <summary>
    ''' Each field becomes an attribute named after it, holding the same value WriteBytes packs.
    ''' </summary>
    Protected Overrides Sub WriteXML(ByRef Root As XmlNode)
        MyBase.WriteXML(Root)
        XMLUtil.SaveAttribute(Root, "SesMVersion", SesMVersion)
        XMLUtil.SaveAttribute(Root, "Username", Username)
        XMLUtil.SaveAttribute(Root, "ComputerID", ComputerID)

        XMLUtil.SaveAttribute(Root, "ApplicationProtocol", ApplicationProtocol)
        XMLUtil.SaveAttribute(Root, "RequestedSession", RequestedSession)
        XMLUtil.SaveAttribute(Root, "RequestedSequenceNumber", RequestedSequenceNumber)

    End Sub

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Widths and order must match WriteBytes exactly, or every later field shifts.
    ''' </summary>
    Private Sub ReadFields(Reader As BinaryReader)
        SesMVersion = ReadPaddedString(Reader, 5)
        Username = ReadPaddedString(Reader, 5)
        ComputerID = ReadPaddedString(Reader, 8)

        ApplicationProtocol = ReadPaddedString(Reader, 8)
        RequestedSession = Reader.ReadByte
        RequestedSequenceNumber = Reader.ReadUInt64
    End Sub

#End Region

End Class
