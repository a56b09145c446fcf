' Models the response to an order or quote retransmission request in the Order category. After the
' response header it carries a message count and two 16-byte message IDs. BuildMessageBytes and
' ParseMessageBytes use one layout, in the same field order, for version 1 and every later listed
' version. BuildMessageXML traces the header and the three fields, and UsesMsgSeqNum reports True.
Imports System.Xml

Imports T4.Utils

<CLSCompliant(False)> _
Public Class MsgEurexETIRetransmitOrderQuoteResponse
    Inherits MsgEurexETIBase

    Public ApplTotalMessageCount As UShort?
    ''' <summary>
    ''' The message IDs are raw byte arrays rather than numbers, and each takes a fixed 16-byte slot
    ''' on the wire.
    ''' </summary>
    Public ApplEndMsgID() As Byte
    Public RefApplLastMsgID() As Byte

    Public Sub New()
        MyBase.New(MessageType.EurexETIRetransmitOrderQuoteResponse, MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIRetransmitOrderQuoteResponse, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        ApplTotalMessageCount = Nothing
        ApplEndMsgID = Nothing
        RefApplLastMsgID = Nothing
    End Sub

    ''' <summary>
    ''' A version in neither list matches no case, so nothing is written and an empty array is
    ''' returned.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim streamMessage As New IO.MemoryStream
        Dim BinWriter As New IO.BinaryWriter(streamMessage, Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteResponseHeader(BinWriter)
                ETIWriteUInt16(BinWriter, Me.ApplTotalMessageCount)
                ' Both IDs are written with width 16, the same width ParseMessageBytes reads back.
                ETIWriteData(BinWriter, Me.ApplEndMsgID, 16)
                ETIWriteData(BinWriter, Me.RefApplLastMsgID, 16)
                ETIWritePad(BinWriter, 6)
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                WriteResponseHeader(BinWriter)
                ETIWriteUInt16(BinWriter, Me.ApplTotalMessageCount)
                ETIWriteData(BinWriter, Me.ApplEndMsgID, 16)
                ETIWriteData(BinWriter, Me.RefApplLastMsgID, 16)
                ETIWritePad(BinWriter, 6)
                'the most current messages
        End Select

        Return streamMessage.ToArray()
    End Function

    ''' <summary>
    ''' Reads the count before the two IDs, matching the write order, and then skips the same 6
    ''' trailing pad bytes.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim streamMessage As New IO.MemoryStream(pbData)
        Dim BinReader As New IO.BinaryReader(streamMessage, Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                ReadResponseHeader(BinReader)
                Me.ApplTotalMessageCount = ETIReadUInt16(BinReader)
                Me.ApplEndMsgID = ETIReadData(BinReader, 16)
                Me.RefApplLastMsgID = ETIReadData(BinReader, 16)
                ETIReadPad(BinReader, 6)
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                ReadResponseHeader(BinReader)
                Me.ApplTotalMessageCount = ETIReadUInt16(BinReader)
                Me.ApplEndMsgID = ETIReadData(BinReader, 16)
                Me.RefApplLastMsgID = ETIReadData(BinReader, 16)
                ETIReadPad(BinReader, 6)
                'the most current messages
        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDocument As New XmlDocument
        Dim xmlNodeMessage As XmlNode

        xmlNodeMessage = xmlDocument.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        xmlDocument.AppendChild(xmlNodeMessage)

        TraceResponseHeader(xmlNodeMessage)
        XMLUtil.SaveAttribute(xmlNodeMessage, "ApplTotalMessageCount", Me.ApplTotalMessageCount)
        ' The byte-array IDs go to the same SaveAttribute helper as the numeric count.
        XMLUtil.SaveAttribute(xmlNodeMessage, "ApplEndMsgID", Me.ApplEndMsgID)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RefApplLastMsgID", Me.RefApplLastMsgID)

        Return xmlNodeMessage.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property

End Class
