' Wraps an application payload in a MACH packet of type ApplicationData. Writing emits the packet
' header from the base class and then the payload's own bytes. Reading parses the header and hands
' the rest of the stream to MiaxAppMarketDecoder.Decode, and XML nests the payload's element under
' the packet element.
Imports System.IO
Imports System.Xml
Imports System.Net.Sockets
Imports DALLEDEX.Messages.Miax.Mach.Types

Public Class MsgMiaxMachApplicationData
    Inherits MsgMiaxMachBase

    Public Const mciMessageVersion As Int16 = 1
    Public ApplicationData As MiaxAppBase

    Public Sub New(ApplicationData As MiaxAppBase)
        MyBase.New(MessageType.MiaxMachApplicationData, MessageCategory.Misc, mciMessageVersion)
        ' Assigned after the base constructor returns, so the given payload replaces whatever
        ' InitMessageData may have set.
        Me.ApplicationData = ApplicationData
    End Sub

    Public Sub New(piMessageVersion As Int16, pbData() As Byte)
        MyBase.New(MessageType.MiaxMachApplicationData, MessageCategory.Misc, mciMessageVersion, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        MyBase.PacketType = PacketType.ApplicationData
        ' Empty default payload: MiaxAppBase writes no bytes, so the packet is header only until a
        ' real payload is set.
        ApplicationData = New MiaxAppBase
    End Sub

    Protected Overrides Sub WriteBytes(Writer As BinaryWriter)
        MyBase.WriteBytes(Writer)
        ' Payload bytes follow the 12 header bytes directly, so BuildMessageBytes counts them in
        ' PacketLength.
        ApplicationData.WriteBytes(Writer)
    End Sub

    Protected Overrides Sub ReadBytes(Reader As BinaryReader)
        MyBase.ReadBytes(Reader)
        ApplicationData = MiaxAppMarketDecoder.Decode(Reader)
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As XmlNode)
        MyBase.WriteXML(Root)
        Root.AppendChild(ApplicationData.BuildXML)
    End Sub

End Class
