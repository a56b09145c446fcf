' Base class for MACH packets. It lays out a 12-byte header (an 8-byte sequence number, a 2-byte
' packet length, a 1-byte packet type and a 1-byte session number), and subclasses append fields
' by overriding WriteBytes and ReadBytes after calling the base. BuildMessageBytes writes
' everything and then patches the length field with the real total. ParseMessageBytes reads from a
' byte array, and BuildMessageXML with WriteXML renders the header as attributes.
Imports System.IO
Imports System.Xml
Imports System.Net.Sockets
Imports DALLEDEX.Messages.Miax.Mach.Types

Public Class MsgMiaxMachBase
    Inherits Message

    Public SequenceNumber As ULong
    Public PacketLength As UShort
    Public PacketType As PacketType
    Public SessionNumber As Byte

    Protected Sub New(penMsgType As MessageType, penCatagory As MessageCategory, piLatestMessageVersion As Int16)
        MyBase.New(penMsgType, penCatagory, piLatestMessageVersion)
    End Sub

    Protected Sub New(penMsgType As MessageType, penCatagory As MessageCategory, piLatestMessageVersion As Int16,
                      piMessageVersion As Int16, pbData() As Byte)
        MyBase.New(penMsgType, penCatagory, piMessageVersion, piLatestMessageVersion, pbData, True, True)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim m As System.IO.MemoryStream
        Dim writer As BinaryWriter

        m = New System.IO.MemoryStream
        writer = New BinaryWriter(m)

        ' Writes the header with the current PacketLength as a placeholder, then every subclass
        ' field.
        WriteBytes(writer)

        ' Go back and write out the length at the front of the message
        m.Position = Len(SequenceNumber)  ' skip past the current sequence
        ' The length counts the whole packet including the header, so a heartbeat with no body
        ' gives 12. The field itself is updated as a side effect. A stream over 65,535 bytes
        ' cannot fit the UShort, and the conversion fails.
        PacketLength = m.Length
        writer.Write(PacketLength)

        ' ToArray returns the whole stream regardless of the position moved above.
        Return m.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim reader As BinaryReader
        Dim m As System.IO.MemoryStream
        m = New System.IO.MemoryStream(pbData)
        reader = New BinaryReader(m)

        ' Reads from offset 0, so pbData must start at the sequence number.
        ReadBytes(reader)
    End Sub

    Protected Overridable Sub WriteBytes(Writer As BinaryWriter)
        Writer.Write(SequenceNumber)
        Writer.Write(PacketLength)
        Writer.Write(PacketType)
        Writer.Write(SessionNumber)
    End Sub

    Protected Overridable Sub ReadBytes(Reader As BinaryReader)
        SequenceNumber = Reader.ReadUInt64
        PacketLength = Reader.ReadUInt16
        PacketType = CType(Reader.ReadByte, PacketType)
        SessionNumber = Reader.ReadByte
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As XmlDocument = New XmlDocument
        ' The root element is named after the MessageType value.
        Dim oXMLNode As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLNode)
        Call WriteXML(oXMLNode)
        Return FormatXML(oXMLDoc.OuterXml)
    End Function

    Protected Overridable Sub WriteXML(ByRef Root As XmlNode)
        If PacketLength = 0 Then
            ' Builds the bytes only to fill in PacketLength, so the XML shows the real size; the
            ' bytes themselves are discarded. Decoded packets already carry the length from the
            ' header.
            Call BuildMessageBytes()
        End If

        Call SaveAttribute(Root, "SequenceNumber", SequenceNumber)
        Call SaveAttribute(Root, "PacketLength", PacketLength)
        Call SaveAttribute(Root, "PacketType", PacketType.ToString)
        Call SaveAttribute(Root, "SessionNumber", SessionNumber)
    End Sub

End Class
