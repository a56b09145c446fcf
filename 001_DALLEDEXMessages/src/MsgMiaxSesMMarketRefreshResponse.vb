' Market refresh response carrying one market application message. After the base fields it writes
' an 8-byte sequence number, then lets the application message write its own bytes. On read,
' MiaxAppMarketDecoder rebuilds the application message from the rest of the stream. Only the
' reader constructor is public, so outside code gets these objects by decoding.
Imports System.IO
Imports System.Xml

Public Class MsgMiaxSesMMarketRefreshResponse
    Inherits MsgMiaxSesMMarketBase

#Region "Member Variables"


    Public SequenceNumber As UInt64
    Public ApplicationData As MiaxAppBase

#End Region

#Region "Public Constants"

    Public Const mciMessageVersion As Int16 = 1

#End Region

#Region "Constructors"

    Protected Sub New()
        MyBase.New(MessageType.MiaxSesMToMMarketRefreshResponse, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(Reader As System.IO.BinaryReader)
        Me.New()
        ReadFields(Reader)
    End Sub

    Protected Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.MiaxSesMToMMarketRefreshResponse, MessageCategory.Misc, mciMessageVersion, piMessageVersion, pbData)

    End Sub


#End Region

#Region "Protected Methods"

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        RequestType = Miax.SesM.Market.Types.RequestResponseType.RefreshResponse
        ' An empty application object is created so WriteBytes and WriteXML have something to call
        ' before a decode replaces it.
        ApplicationData = New MiaxAppBase()

    End Sub

    Protected Overrides Sub WriteBytes(Writer As BinaryWriter)
        MyBase.WriteBytes(Writer)
        Writer.Write(SequenceNumber)
        ApplicationData.WriteBytes(Writer)

    End Sub

    Protected Overrides Sub ReadBytes(Reader As BinaryReader)
        MyBase.ReadBytes(Reader)
        ReadFields(Reader)
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As XmlNode)
        MyBase.WriteXML(Root)
        XMLUtil.SaveAttribute(Root, "SequenceNumber", SequenceNumber)
        ' The application message goes in as a child element rather than an attribute.
        Root.AppendChild(ApplicationData.BuildXML())
    End Sub

#End Region

#Region "Private Methods"

    Private Sub ReadFields(Reader As BinaryReader)
        SequenceNumber = Reader.ReadUInt64()
        ApplicationData = MiaxAppMarketDecoder.Decode(Reader) ' Should be nothing else to decode.

    End Sub

#End Region

End Class
