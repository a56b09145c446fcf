' Base for every SesM packet: it holds the 2-byte length and 1-byte type header and drives byte
' and XML conversion through the overridable WriteBytes, ReadBytes and WriteXML. Each subclass
' calls the base version first and then appends its own fields, so the header always comes before
' the payload. BuildMessageBytes writes the whole packet and then patches the length.
' ParseMessageBytes reads a full packet, header included.
Imports System.IO
Imports System.Text
Imports System.Xml

Public MustInherit Class MsgMiaxSesMBase
    Inherits Message

#Region "Member Variables"

    Public PacketLength As UInt16
    Public PacketType As DALLEDEX.Messages.Miax.SesM.Types.PacketType


#End Region

#Region "Constructors"

    Protected Sub New(penMsgType As MessageType, penCatagory As MessageCategory, piLatestMessageVersion As Int16)
        MyBase.New(penMsgType, penCatagory, piLatestMessageVersion)

    End Sub

    Protected Sub New(penMsgType As MessageType, penCatagory As MessageCategory, piLatestMessageVersion As Int16, piMessageVersion As Int16, pbData As Byte())
        MyBase.New(penMsgType, penCatagory, piMessageVersion, piLatestMessageVersion, pbData, True, True)
    End Sub


#End Region

#Region "Protected Methods"


    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New MemoryStream
        Dim Writer As New BinaryWriter(ms)

        WriteBytes(Writer)

        ' Rewinds to overwrite the placeholder with the stream length, less the two
        ' length bytes. A heartbeat gives 1.
        ms.Position = 0
        PacketLength = ms.Length - 2
        Writer.Write(PacketLength)

        Return ms.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        Dim Reader As New BinaryReader(New MemoryStream(pbData))
        ReadBytes(Reader)
    End Sub

    ''' <summary>
    ''' Writes the current PacketLength as a placeholder, which BuildMessageBytes overwrites once
    ''' the full size is known.
    ''' </summary>
    Protected Overridable Sub WriteBytes(Writer As BinaryWriter)
        Writer.Write(PacketLength)
        Writer.Write(CByte(PacketType))
    End Sub

    Protected Overridable Sub ReadBytes(Reader As BinaryReader)
        PacketLength = Reader.ReadUInt16
        PacketType = Reader.ReadByte
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xml As New XmlDocument
        Dim Root As XmlNode

        Root = xml.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        xml.AppendChild(Root)

        WriteXML(Root)

        Return XMLUtil.FormatXML(xml.OuterXml)
    End Function

    Protected Overridable Sub WriteXML(ByRef Root As XmlNode)

        If PacketLength = 0 Then ' If it is not set then set it.
            ' Called only for its side effect of filling PacketLength; the returned bytes are
            ' discarded.
            BuildMessageBytes()
        End If
        XMLUtil.SaveAttribute(Root, "PacketLength", PacketLength)
        XMLUtil.SaveAttribute(Root, "PacketType", Chr(PacketType))
    End Sub

    ''' <summary>
    ''' Pads with spaces to exactly piLength ASCII bytes, so "AB" with a length of 4 becomes "AB  "
    ''' in 4 bytes. Longer strings are rejected rather than cut.
    ''' </summary>
    Protected Sub WritePaddedString(Writer As BinaryWriter, ByRef psString As String, piLength As Integer)
        If psString.Length > piLength Then Throw New ArgumentOutOfRangeException("psString", psString, String.Format("The string length is greater than the specified length ({0}).", piLength))
        Writer.Write(System.Text.ASCIIEncoding.ASCII.GetBytes(psString.PadRight(piLength, " "c)))
    End Sub

    ''' <summary>
    ''' Trailing spaces are trimmed, so a value that really ended in spaces comes back without them.
    ''' </summary>
    Protected Function ReadPaddedString(Reader As BinaryReader, piLength As Integer) As String
        Return System.Text.ASCIIEncoding.ASCII.GetString(Reader.ReadBytes(piLength)).TrimEnd(" "c)
    End Function

    ''' <summary>
    ''' No length or terminator is written, so this must be the last field of a packet.
    ''' ReadVarString finds its end from the stream length.
    ''' </summary>
    Protected Sub WriteVarString(Writer As BinaryWriter, ByRef psString As String)
        Writer.Write(System.Text.ASCIIEncoding.ASCII.GetBytes(psString))
    End Sub

    ''' <summary>
    ''' Reads everything left in the stream, which works because each packet is read from its own
    ''' memory stream holding only that packet's bytes.
    ''' </summary>
    Protected Function ReadVarString(Reader As BinaryReader) As String
        Return System.Text.ASCIIEncoding.ASCII.GetString(Reader.ReadBytes(Reader.BaseStream.Length - Reader.BaseStream.Position))
    End Function

#End Region

End Class
