' Adds a request/response type to SesM application data. WriteBytes appends it right after the
' base fields, ReadBytes consumes it at the same point, and WriteXML adds it as a numeric
' attribute. Subclasses must add their own fields after this one, in the same order on both sides.
Imports System.IO
Imports System.Xml
Imports System.Net.Sockets

Public MustInherit Class MsgMiaxSesMMarketBase
    Inherits MsgMiaxSesMApplicationData

    Public RequestType As Miax.SesM.Market.Types.RequestResponseType

    Protected Sub New(penMsgType As MessageType, penCatagory As MessageCategory,
                      piLatestMessageVersion As Int16)
        MyBase.New(penMsgType, penCatagory, piLatestMessageVersion)
    End Sub

    Protected Sub New(penMsgType As MessageType, penCatagory As MessageCategory, piLatestMessageVersion As Int16,
                      piMessageVersion As Int16, pbData() As Byte)
        MyBase.New(penMsgType, penCatagory, piLatestMessageVersion, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub WriteBytes(Writer As BinaryWriter)
        MyBase.WriteBytes(Writer)
        Writer.Write(RequestType)
    End Sub

    Protected Overrides Sub ReadBytes(Reader As BinaryReader)
        MyBase.ReadBytes(Reader)
        ' A single byte is read and widened to the enum.
        RequestType = Reader.ReadByte
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As XmlNode)
        MyBase.WriteXML(Root)
        ' Stored as its byte value rather than the enum name.
        Call SaveAttribute(Root, "RequestType", CByte(RequestType))
    End Sub

End Class
