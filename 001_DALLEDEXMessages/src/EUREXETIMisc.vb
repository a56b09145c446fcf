' Three ETI message classes, each converting between nullable typed fields and a fixed binary
' layout chosen by protocol version, plus an XML rendering for tracing. Every class follows the
' same cycle. InitMessageData clears the fields. BuildMessageBytes writes a header and then the
' body fields in wire order, and ParseMessageBytes reads the same fields in the same order.
' BuildMessageXML writes the header trace followed by one attribute per field. Within a class, the
' header kind (response, RBC or NRBC) used by the write, read and trace methods must be the same.
Imports System.Xml

Imports T4.Utils

''' <summary>
''' Reply carrying a retransmission range after the response header: two sequence numbers and a
''' message count.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIRetransmitResponse
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Nullable so an unset value is distinct from zero; InitMessageData returns all three to
    ''' Nothing.
    ''' </summary>
    Public ApplEndSeqNum As ULong?
    Public RefApplLastSeqNum As ULong?
    Public ApplTotalMessageCount As UShort?

    ''' <summary>
    ''' Creates a message of this type in the Misc category with no data; BuildMessageBytes only
    ''' produces bytes when MessageVersion matches one of its listed cases.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETIRetransmitResponse, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Takes a version number and raw bytes and passes them to the base class with this message's
    ''' type and category; ParseMessageBytes selects its layout by MessageVersion, so only listed
    ''' versions yield field values.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIRetransmitResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets the base state first, then clears this message's own fields so nothing from an
    ''' earlier value remains.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        ApplEndSeqNum = Nothing
        Me.RefApplLastSeqNum = Nothing
        Me.ApplTotalMessageCount = Nothing
    End Sub

    ''' <summary>
    ''' Serializes the fields in wire order into a fresh memory stream. Version 1 and every later
    ''' listed version share one layout: response header, two sequence numbers, the count, then 6
    ''' pad bytes. A version in neither list matches no case, so nothing is written and an empty
    ''' array is returned.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim streamMessage As New IO.MemoryStream
        ' The UTF8 encoding only governs character and string writes made through this writer.
        Dim BinWriter As New IO.BinaryWriter(streamMessage, Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteResponseHeader(BinWriter)
                ETIWriteSeqNum(BinWriter, Me.ApplEndSeqNum)
                ETIWriteSeqNum(BinWriter, Me.RefApplLastSeqNum)
                ETIWriteUInt16(BinWriter, Me.ApplTotalMessageCount)
                ' The padding belongs to the fixed layout; ParseMessageBytes skips the same 6
                ' bytes, so changing one count means changing the other.
                ETIWritePad(BinWriter, 6)
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                WriteResponseHeader(BinWriter)
                ETIWriteSeqNum(BinWriter, Me.ApplEndSeqNum)
                ETIWriteSeqNum(BinWriter, Me.RefApplLastSeqNum)
                ETIWriteUInt16(BinWriter, Me.ApplTotalMessageCount)
                ETIWritePad(BinWriter, 6)
                'the most current messages
        End Select

        Return streamMessage.ToArray()
    End Function

    ''' <summary>
    ''' Reads fields in exactly the order BuildMessageBytes writes them; reordering either side
    ''' shifts every later field on the other. For a version in neither list nothing is read and the
    ''' fields keep their current values.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim streamMessage As New IO.MemoryStream(pbData)
        Dim BinReader As New IO.BinaryReader(streamMessage, Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                ReadResponseHeader(BinReader)
                Me.ApplEndSeqNum = ETIReadSeqNum(BinReader)
                Me.RefApplLastSeqNum = ETIReadSeqNum(BinReader)
                Me.ApplTotalMessageCount = ETIReadUInt16(BinReader)
                ETIReadPad(BinReader, 6)
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                ReadResponseHeader(BinReader)
                Me.ApplEndSeqNum = ETIReadSeqNum(BinReader)
                Me.RefApplLastSeqNum = ETIReadSeqNum(BinReader)
                Me.ApplTotalMessageCount = ETIReadUInt16(BinReader)
                ETIReadPad(BinReader, 6)
                'the most current messages
        End Select
    End Sub

    ''' <summary>
    ''' Builds a trace element named after the message type: the response header trace, then one
    ''' attribute per field. The output does not depend on MessageVersion.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDocument As New XmlDocument
        Dim xmlNodeMessage As XmlNode

        xmlNodeMessage = xmlDocument.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        xmlDocument.AppendChild(xmlNodeMessage)

        TraceResponseHeader(xmlNodeMessage)

        XMLUtil.SaveAttribute(xmlNodeMessage, "ApplEndSeqNum", Me.ApplEndSeqNum)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RefApplLastSeqNum", Me.RefApplLastSeqNum)
        XMLUtil.SaveAttribute(xmlNodeMessage, "ApplTotalMessageCount", Me.ApplTotalMessageCount)

        Return xmlNodeMessage.OuterXml
    End Function

    ''' <summary>
    ''' Returns True for this message type; the two classes below do not override this property.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property

End Class

''' <summary>
''' Notification sent after the RBC header with a transaction time, a trade date, party identifiers,
''' a market ID, an action character, an action byte and two firm strings of fixed width 9.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIRiskNotification
    Inherits MsgEurexETIBase

    Public TransactTime As DateTime?
    Public TradeDate As UInteger?
    Public PartyDetailIDExecutingUnit As UInteger?
    Public RequestingPartyIDExecutingSystem As UInteger?
    Public MarketID As UShort?
    Public ListUpdateAction As Char?
    Public RiskLimitAction As Byte?
    Public RequestingPartyEnteringFirm As String
    Public RequestingPartyClearingFirm As String
    ''' <summary>
    ''' Only version 150 carries this field on the wire. Other versions neither write nor read it,
    ''' yet BuildMessageXML still emits it.
    ''' </summary>
    Public TargetPartyIDExecutingUnit As UInteger?

    Public Sub New()
        MyBase.New(MessageType.EurexETIRiskNotification, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIRiskNotification, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        TransactTime = Nothing
        TradeDate = Nothing
        PartyDetailIDExecutingUnit = Nothing
        RequestingPartyIDExecutingSystem = Nothing
        MarketID = Nothing
        ListUpdateAction = Nothing
        RiskLimitAction = Nothing
        RequestingPartyEnteringFirm = Nothing
        RequestingPartyClearingFirm = Nothing
        TargetPartyIDExecutingUnit = Nothing
    End Sub

    ''' <summary>
    ''' Versions 1 and 2 through 141 share one layout. Version 150 inserts
    ''' TargetPartyIDExecutingUnit between PartyDetailIDExecutingUnit and
    ''' RequestingPartyIDExecutingSystem and cuts the trailing padding from 6 bytes to 1.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim streamMessage As New IO.MemoryStream
        Dim BinWriter As New IO.BinaryWriter(streamMessage, Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteRBCHeader(BinWriter)
                ETIWriteUTCTimestamp(BinWriter, Me.TransactTime)
                ETIWriteLocalMktDate(BinWriter, Me.TradeDate)
                ETIWriteUInt32(BinWriter, Me.PartyDetailIDExecutingUnit)
                ETIWriteUInt32(BinWriter, Me.RequestingPartyIDExecutingSystem)
                ETIWriteUInt16(BinWriter, Me.MarketID)
                ETIWriteChar(BinWriter, Me.ListUpdateAction)
                ETIWriteUInt8(BinWriter, Me.RiskLimitAction)
                ' Both firm strings take a fixed width of 9 whatever their length, and
                ' ParseMessageBytes reads the same width back.
                ETIWriteString(BinWriter, Me.RequestingPartyEnteringFirm, 9)
                ETIWriteString(BinWriter, Me.RequestingPartyClearingFirm, 9)
                ETIWritePad(BinWriter, 6)
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141
                WriteRBCHeader(BinWriter)
                ETIWriteUTCTimestamp(BinWriter, Me.TransactTime)
                ETIWriteLocalMktDate(BinWriter, Me.TradeDate)
                ETIWriteUInt32(BinWriter, Me.PartyDetailIDExecutingUnit)
                ETIWriteUInt32(BinWriter, Me.RequestingPartyIDExecutingSystem)
                ETIWriteUInt16(BinWriter, Me.MarketID)
                ETIWriteChar(BinWriter, Me.ListUpdateAction)
                ETIWriteUInt8(BinWriter, Me.RiskLimitAction)
                ETIWriteString(BinWriter, Me.RequestingPartyEnteringFirm, 9)
                ETIWriteString(BinWriter, Me.RequestingPartyClearingFirm, 9)
                ETIWritePad(BinWriter, 6)
            Case 150
                WriteRBCHeader(BinWriter)
                ETIWriteUTCTimestamp(BinWriter, Me.TransactTime)
                ETIWriteLocalMktDate(BinWriter, Me.TradeDate)
                ETIWriteUInt32(BinWriter, Me.PartyDetailIDExecutingUnit)
                ' The extra identifier sits before RequestingPartyIDExecutingSystem, so the
                ' version 150 layout is not the older one with a field appended at the end.
                ETIWriteUInt32(BinWriter, Me.TargetPartyIDExecutingUnit)
                ETIWriteUInt32(BinWriter, Me.RequestingPartyIDExecutingSystem)
                ETIWriteUInt16(BinWriter, Me.MarketID)
                ETIWriteChar(BinWriter, Me.ListUpdateAction)
                ETIWriteUInt8(BinWriter, Me.RiskLimitAction)
                ETIWriteString(BinWriter, Me.RequestingPartyEnteringFirm, 9)
                ETIWriteString(BinWriter, Me.RequestingPartyClearingFirm, 9)
                ' Only 1 pad byte here against 6 in the other layouts; the reader skips the same
                ' count for this version.
                ETIWritePad(BinWriter, 1)
        End Select

        Return streamMessage.ToArray()
    End Function

    ''' <summary>
    ''' Mirrors BuildMessageBytes version by version. For any version other than 150,
    ''' TargetPartyIDExecutingUnit is not read and keeps its prior value.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim streamMessage As New IO.MemoryStream(pbData)
        Dim BinReader As New IO.BinaryReader(streamMessage, Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                ReadRBCHeader(BinReader)
                Me.TransactTime = ETIReadUTCTimestamp(BinReader)
                Me.TradeDate = ETIReadLocalMktDate(BinReader)
                Me.PartyDetailIDExecutingUnit = ETIReadUInt32(BinReader)
                Me.RequestingPartyIDExecutingSystem = ETIReadUInt32(BinReader)
                Me.MarketID = ETIReadUInt16(BinReader)
                Me.ListUpdateAction = ETIReadChar(BinReader)
                Me.RiskLimitAction = ETIReadUInt8(BinReader)
                Me.RequestingPartyEnteringFirm = ETIReadString(BinReader, 9)
                Me.RequestingPartyClearingFirm = ETIReadString(BinReader, 9)
                ETIReadPad(BinReader, 6)
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141
                ReadRBCHeader(BinReader)
                Me.TransactTime = ETIReadUTCTimestamp(BinReader)
                Me.TradeDate = ETIReadLocalMktDate(BinReader)
                Me.PartyDetailIDExecutingUnit = ETIReadUInt32(BinReader)
                Me.RequestingPartyIDExecutingSystem = ETIReadUInt32(BinReader)
                Me.MarketID = ETIReadUInt16(BinReader)
                Me.ListUpdateAction = ETIReadChar(BinReader)
                Me.RiskLimitAction = ETIReadUInt8(BinReader)
                Me.RequestingPartyEnteringFirm = ETIReadString(BinReader, 9)
                Me.RequestingPartyClearingFirm = ETIReadString(BinReader, 9)
                ETIReadPad(BinReader, 6)
            Case 150
                ReadRBCHeader(BinReader)
                Me.TransactTime = ETIReadUTCTimestamp(BinReader)
                Me.TradeDate = ETIReadLocalMktDate(BinReader)
                Me.PartyDetailIDExecutingUnit = ETIReadUInt32(BinReader)
                ' Read before RequestingPartyIDExecutingSystem, matching the version 150 write
                ' order.
                Me.TargetPartyIDExecutingUnit = ETIReadUInt32(BinReader)
                Me.RequestingPartyIDExecutingSystem = ETIReadUInt32(BinReader)
                Me.MarketID = ETIReadUInt16(BinReader)
                Me.ListUpdateAction = ETIReadChar(BinReader)
                Me.RiskLimitAction = ETIReadUInt8(BinReader)
                Me.RequestingPartyEnteringFirm = ETIReadString(BinReader, 9)
                Me.RequestingPartyClearingFirm = ETIReadString(BinReader, 9)
                ETIReadPad(BinReader, 1)
                'the most current messages
        End Select
    End Sub

    ''' <summary>
    ''' Emits every field after the RBC header trace, including TargetPartyIDExecutingUnit for
    ''' versions that do not carry it.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDocument As New XmlDocument
        Dim xmlNodeMessage As XmlNode

        xmlNodeMessage = xmlDocument.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        xmlDocument.AppendChild(xmlNodeMessage)
        TraceRBCHeader(xmlNodeMessage)
        XMLUtil.SaveAttribute(xmlNodeMessage, "TransactTime", TransactTime)
        XMLUtil.SaveAttribute(xmlNodeMessage, "TradeDate", TradeDate)
        XMLUtil.SaveAttribute(xmlNodeMessage, "PartyDetailIDExecutingUnit", PartyDetailIDExecutingUnit)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RequestingPartyIDExecutingSystem", RequestingPartyIDExecutingSystem)
        XMLUtil.SaveAttribute(xmlNodeMessage, "MarketID", MarketID)
        XMLUtil.SaveAttribute(xmlNodeMessage, "ListUpdateAction", ListUpdateAction)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RiskLimitAction", RiskLimitAction)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RequestingPartyEnteringFirm", RequestingPartyEnteringFirm)
        XMLUtil.SaveAttribute(xmlNodeMessage, "RequestingPartyClearingFirm", RequestingPartyClearingFirm)
        XMLUtil.SaveAttribute(xmlNodeMessage, "TargetPartyIDExecutingUnit", TargetPartyIDExecutingUnit)

        Return xmlNodeMessage.OuterXml
    End Function

End Class

''' <summary>
''' Status and trade-date report sent after the NRBC header, with three layouts. Version 1 carries
''' PartitionID and three status bytes. Versions 2, 25 and 30 put three trade dates in front.
''' Versions 40 through 150 carry five trade dates and five status bytes.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIServiceAvailability
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Statuses are single-byte values and trade dates are UInteger values passed through the local
    ''' market date helpers; the two TradeEntryService pairs only appear in the layouts from version
    ''' 40.
    ''' </summary>
    Public MatchingEngineStatus As Byte?
    Public TradeManagerStatus As Byte?
    Public ApplSeqStatus As Byte?
    Public MatchingEngineTradeDate As UInteger?
    Public TradeManagerTradeDate As UInteger?
    Public ApplSeqTradeDate As UInteger?
    Public TradeEntryServiceTradeDate As UInteger?
    Public TradeEntryServiceRtmTradeDate As UInteger?
    Public TradeEntryServiceStatus As Byte?
    Public TradeEntryServiceRtmStatus As Byte?


    Public Sub New()
        MyBase.New(MessageType.EurexETIServiceAvailability, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIServiceAvailability, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        Me.MatchingEngineStatus = Nothing
        Me.TradeManagerStatus = Nothing
        Me.ApplSeqStatus = Nothing
        Me.MatchingEngineTradeDate = Nothing
        Me.TradeManagerTradeDate = Nothing
        Me.ApplSeqTradeDate = Nothing
        Me.TradeEntryServiceTradeDate = Nothing
        Me.TradeEntryServiceRtmTradeDate = Nothing
        Me.TradeEntryServiceStatus = Nothing
        Me.TradeEntryServiceRtmStatus = Nothing
    End Sub

    ''' <summary>
    ''' In every layout that has dates, the dates come before PartitionID and the status bytes.
    ''' Example: version 25 writes header, three dates, PartitionID, three statuses and 7 pad bytes;
    ''' version 40 writes header, five dates, PartitionID, five statuses and 5 pad bytes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim streamMessage As New IO.MemoryStream
        Dim BinWriter As New IO.BinaryWriter(streamMessage, Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteNRBCHeader(BinWriter)
                ' PartitionID is not declared in this class; the inherited member is written here.
                ETIWriteUInt16(BinWriter, Me.PartitionID)
                ETIWriteUInt8(BinWriter, Me.MatchingEngineStatus)
                ETIWriteUInt8(BinWriter, Me.TradeManagerStatus)
                ETIWriteUInt8(BinWriter, Me.ApplSeqStatus)
                ETIWritePad(BinWriter, 3)
            Case 2, 25, 30
                WriteNRBCHeader(BinWriter)
                ETIWriteLocalMktDate(BinWriter, Me.MatchingEngineTradeDate)
                ETIWriteLocalMktDate(BinWriter, Me.TradeManagerTradeDate)
                ETIWriteLocalMktDate(BinWriter, Me.ApplSeqTradeDate)
                ETIWriteUInt16(BinWriter, Me.PartitionID)
                ETIWriteUInt8(BinWriter, Me.MatchingEngineStatus)
                ETIWriteUInt8(BinWriter, Me.TradeManagerStatus)
                ETIWriteUInt8(BinWriter, Me.ApplSeqStatus)
                ' Pad length differs by layout (3 for version 1, 7 here, 5 from version 40). Each
                ' count must match what ParseMessageBytes skips for that version.
                ETIWritePad(BinWriter, 7)
            Case 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                WriteNRBCHeader(BinWriter)
                ETIWriteLocalMktDate(BinWriter, Me.MatchingEngineTradeDate)
                ETIWriteLocalMktDate(BinWriter, Me.TradeManagerTradeDate)
                ETIWriteLocalMktDate(BinWriter, Me.ApplSeqTradeDate)
                ETIWriteLocalMktDate(BinWriter, Me.TradeEntryServiceTradeDate)
                ETIWriteLocalMktDate(BinWriter, Me.TradeEntryServiceRtmTradeDate)
                ETIWriteUInt16(BinWriter, Me.PartitionID)
                ETIWriteUInt8(BinWriter, Me.MatchingEngineStatus)
                ETIWriteUInt8(BinWriter, Me.TradeManagerStatus)
                ETIWriteUInt8(BinWriter, Me.ApplSeqStatus)
                ETIWriteUInt8(BinWriter, Me.TradeEntryServiceStatus)
                ETIWriteUInt8(BinWriter, Me.TradeEntryServiceRtmStatus)
                ' This layout has two more status fields than the previous one and two fewer pad
                ' bytes.
                ETIWritePad(BinWriter, 5)
        End Select

        Return streamMessage.ToArray()
    End Function

    ''' <summary>
    ''' Under version 1 no dates are read, and under 2, 25 and 30 the TradeEntryService fields are
    ''' not read. Fields that are not read keep their prior values.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim streamMessage As New IO.MemoryStream(pbData)
        Dim BinReader As New IO.BinaryReader(streamMessage, Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                ReadNRBCHeader(BinReader)
                ' Sets the inherited PartitionID from the message body.
                Me.PartitionID = ETIReadUInt16(BinReader)
                Me.MatchingEngineStatus = ETIReadUInt8(BinReader)
                Me.TradeManagerStatus = ETIReadUInt8(BinReader)
                Me.ApplSeqStatus = ETIReadUInt8(BinReader)
                ETIReadPad(BinReader, 3)
            Case 2, 25, 30
                ReadNRBCHeader(BinReader)
                Me.MatchingEngineTradeDate = ETIReadLocalMktDate(BinReader)
                Me.TradeManagerTradeDate = ETIReadLocalMktDate(BinReader)
                Me.ApplSeqTradeDate = ETIReadLocalMktDate(BinReader)
                Me.PartitionID = ETIReadUInt16(BinReader)
                Me.MatchingEngineStatus = ETIReadUInt8(BinReader)
                Me.TradeManagerStatus = ETIReadUInt8(BinReader)
                Me.ApplSeqStatus = ETIReadUInt8(BinReader)
                ETIReadPad(BinReader, 7)
            Case 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                ReadNRBCHeader(BinReader)
                Me.MatchingEngineTradeDate = ETIReadLocalMktDate(BinReader)
                Me.TradeManagerTradeDate = ETIReadLocalMktDate(BinReader)
                Me.ApplSeqTradeDate = ETIReadLocalMktDate(BinReader)
                Me.TradeEntryServiceTradeDate = ETIReadLocalMktDate(BinReader)
                Me.TradeEntryServiceRtmTradeDate = ETIReadLocalMktDate(BinReader)
                Me.PartitionID = ETIReadUInt16(BinReader)
                Me.MatchingEngineStatus = ETIReadUInt8(BinReader)
                Me.TradeManagerStatus = ETIReadUInt8(BinReader)
                Me.ApplSeqStatus = ETIReadUInt8(BinReader)
                Me.TradeEntryServiceStatus = ETIReadUInt8(BinReader)
                Me.TradeEntryServiceRtmStatus = ETIReadUInt8(BinReader)
                ETIReadPad(BinReader, 5)
        End Select
    End Sub

    ''' <summary>
    ''' Writes every date and status attribute whatever the version, plus the inherited PartitionID,
    ''' after the NRBC header trace.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDocument As New XmlDocument
        Dim xmlNodeMessage As XmlNode

        xmlNodeMessage = xmlDocument.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        xmlDocument.AppendChild(xmlNodeMessage)

        TraceNRBCHeader(xmlNodeMessage)

        XMLUtil.SaveAttribute(xmlNodeMessage, "MatchingEngineTradeDate", Me.MatchingEngineTradeDate)
        XMLUtil.SaveAttribute(xmlNodeMessage, "TradeManagerTradeDate", Me.TradeManagerTradeDate)
        XMLUtil.SaveAttribute(xmlNodeMessage, "ApplSeqTradeDate", Me.ApplSeqTradeDate)
        XMLUtil.SaveAttribute(xmlNodeMessage, "TradeEntryServiceTradeDate", Me.TradeEntryServiceTradeDate)
        XMLUtil.SaveAttribute(xmlNodeMessage, "TradeEntryServiceRtmTradeDate", Me.TradeEntryServiceRtmTradeDate)
        XMLUtil.SaveAttribute(xmlNodeMessage, "PartitionID", Me.PartitionID)
        XMLUtil.SaveAttribute(xmlNodeMessage, "MatchingEngineStatus", Me.MatchingEngineStatus)
        XMLUtil.SaveAttribute(xmlNodeMessage, "TradeManagerStatus", Me.TradeManagerStatus)
        XMLUtil.SaveAttribute(xmlNodeMessage, "ApplSeqStatus", Me.ApplSeqStatus)
        XMLUtil.SaveAttribute(xmlNodeMessage, "TradeEntryServiceStatus", Me.TradeEntryServiceStatus)
        XMLUtil.SaveAttribute(xmlNodeMessage, "TradeEntryServiceRtmStatus", Me.TradeEntryServiceRtmStatus)

        Return xmlNodeMessage.OuterXml
    End Function

End Class
