' Converts the Eurex ETI connection gateway request and its response between public fields and a
' binary layout that depends on the version, and renders each one as an XML trace. Each class
' overrides the same base hooks. InitMessageData clears the fields, and BuildMessageBytes writes
' the header and then the body. ParseMessageBytes reads them back in the same order, and
' BuildMessageXML writes the fields out for logging. MessageVersion picks the layout, and versions
' that share a Case share one wire format.
Imports System.IO
Imports System.Text
Imports System.Xml
''' <summary>
''' Request message: it carries the session ID, the application version ID and the password.
''' PartitionID comes from the base class and is on the wire only from version 60 on.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETIConnectionGatewayRequest
    Inherits MsgEurexETIBase

    Public PartyIDSessionID As UInt32?
    Public DefaultCstmApplVerID As String
    Public Password As String
    Sub New()
        MyBase.New(MessageType.EurexETIConnectionGatewayRequest, MessageCategory.Misc)
    End Sub
    ''' <summary>
    ''' The version passed here picks which Case BuildMessageBytes and ParseMessageBytes take.
    ''' </summary>
    Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.EurexETIConnectionGatewayRequest, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Sets every field this class adds to Nothing after the base reset, so a reused instance keeps
    ''' no value from a previous message.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        PartyIDSessionID = Nothing
        DefaultCstmApplVerID = Nothing
        Password = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim stream As New IO.MemoryStream()
        Dim writer As New BinaryWriter(stream, System.Text.Encoding.UTF8)
        ' The header is written before the version switch, so for a version not listed below the
        ' result holds only the header.
        WriteRequestHeader(writer)

        ' If each UInt32 takes four bytes and each string takes its stated length, the version 1
        ' body after the header is 4+32+4 = 40 bytes.
        Select Case MessageVersion
            Case 1
                ETIWriteUInt32(writer, PartyIDSessionID)
                ETIWriteTerminableString(writer, Password, 32)
                ETIWritePad(writer, 4)
            ' Versions 2 to 50 put the 30-character DefaultCstmApplVerID before the password and
            ' widen the trailing pad from 4 to 6, giving 4+30+32+6 = 72 body bytes.
            Case 2, 25, 30, 40, 50
                ETIWriteUInt32(writer, PartyIDSessionID)
                ETIWriteTerminableString(writer, DefaultCstmApplVerID, 30)
                ETIWriteTerminableString(writer, Password, 32)
                ETIWritePad(writer, 6)
            ' From version 60 on, a 2-byte PartitionID follows the session ID and the pad shrinks
            ' back to 4, so the body stays at 4+2+30+32+4 = 72 bytes.
            Case 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                ETIWriteUInt32(writer, PartyIDSessionID)
                ETIWriteUInt16(writer, PartitionID)
                ETIWriteTerminableString(writer, DefaultCstmApplVerID, 30)
                ETIWriteTerminableString(writer, Password, 32)
                ETIWritePad(writer, 4)
        End Select

        Return stream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim stream As New IO.MemoryStream(pbData)
        Dim reader As New BinaryReader(stream, System.Text.Encoding.UTF8)

        ' Each branch must read the fields in exactly the order BuildMessageBytes writes them for
        ' the same version. An unlisted version reads nothing, not even the header, and leaves the
        ' fields as they were.
        Select Case MessageVersion
            Case 1
                ReadRequestHeader(reader)
                PartyIDSessionID = ETIReadUInt32(reader)
                Password = ETIReadTerminableString(reader, 32)
                ETIReadPad(reader, 4)
            Case 2, 25, 30, 40, 50
                ReadRequestHeader(reader)
                PartyIDSessionID = ETIReadUInt32(reader)
                DefaultCstmApplVerID = ETIReadTerminableString(reader, 30)
                Password = ETIReadTerminableString(reader, 32)
                ETIReadPad(reader, 6)
            Case 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                ReadRequestHeader(reader)
                PartyIDSessionID = ETIReadUInt32(reader)
                PartitionID = ETIReadUInt16(reader)
                DefaultCstmApplVerID = ETIReadTerminableString(reader, 30)
                Password = ETIReadTerminableString(reader, 32)
                ETIReadPad(reader, 4)
        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim XmlDoc As New XmlDocument
        Dim XmlMsg As XmlNode = XmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        XmlDoc.AppendChild(XmlMsg)

        TraceRequestHeader(XmlMsg)

        XMLUtil.SaveAttribute(XmlMsg, "PartyIDSessionID", PartyIDSessionID)
        ' PartitionID is traced for every version, even those whose layout does not contain it.
        XMLUtil.SaveAttribute(XmlMsg, "PartitionID", PartitionID)
        XMLUtil.SaveAttribute(XmlMsg, "DefaultCstmApplVerID", DefaultCstmApplVerID)
        ' The password never reaches the trace: a fixed mask is written instead, and only when a
        ' password is set.
        If Password IsNot Nothing Then
            XMLUtil.SaveAttribute(XmlMsg, "Password", "********")
        End If

        Return XmlMsg.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

''' <summary>
''' Response message: primary and secondary gateway IDs and sub-IDs as four UInt32 values, then
''' one-byte mode fields. The two status bytes exist only from version 60 on.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETIConnectionGatewayResponse
    Inherits MsgEurexETIBase

    Public GatewayID As UInt32?
    Public GatewaySubID As UInt32?
    Public SecondaryGatewayID As UInt32?
    Public SecondaryGatewaySubID As UInt32?
    Public GatewayStatus As Byte?
    Public SecondaryGatewayStatus As Byte?
    Public SessionMode As Byte?
    Public TradSesMode As Byte?

    Sub New()
        MyBase.New(MessageType.EurexETIConnectionGatewayResponse, MessageCategory.Misc)
    End Sub
    Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.EurexETIConnectionGatewayResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        GatewayID = Nothing
        GatewaySubID = Nothing
        SecondaryGatewayID = Nothing
        SecondaryGatewaySubID = Nothing
        GatewayStatus = Nothing
        SecondaryGatewayStatus = Nothing
        SessionMode = Nothing
        TradSesMode = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim stream As New IO.MemoryStream()
        Dim writer As New BinaryWriter(stream, System.Text.Encoding.UTF8)
        ' Unlike in the request, the header is written inside each branch, so an unlisted version
        ' produces an empty array.
        Select Case MessageVersion
            ' With the same width assumptions as the request, the version 1 body is 4×4 + 1 + 1 +
            ' 6 = 24 bytes.
            Case 1
                WriteResponseHeader(writer)
                ETIWriteUInt32(writer, GatewayID)
                ETIWriteUInt32(writer, GatewaySubID)
                ETIWriteUInt32(writer, SecondaryGatewayID)
                ETIWriteUInt32(writer, SecondaryGatewaySubID)
                ETIWriteUInt8(writer, SessionMode)
                ETIWriteUInt8(writer, TradSesMode)
                ETIWritePad(writer, 6)
            ' Byte for byte the same layout as version 1.
            Case 2, 25, 30, 40, 50
                WriteResponseHeader(writer)
                ETIWriteUInt32(writer, GatewayID)
                ETIWriteUInt32(writer, GatewaySubID)
                ETIWriteUInt32(writer, SecondaryGatewayID)
                ETIWriteUInt32(writer, SecondaryGatewaySubID)
                ETIWriteUInt8(writer, SessionMode)
                ETIWriteUInt8(writer, TradSesMode)
                ETIWritePad(writer, 6)
            ' GatewayStatus and SecondaryGatewayStatus come before SessionMode and the pad drops
            ' from 6 to 4, so the body stays at 16+4+4 = 24 bytes.
            Case 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                WriteResponseHeader(writer)
                ETIWriteUInt32(writer, GatewayID)
                ETIWriteUInt32(writer, GatewaySubID)
                ETIWriteUInt32(writer, SecondaryGatewayID)
                ETIWriteUInt32(writer, SecondaryGatewaySubID)
                ETIWriteUInt8(writer, GatewayStatus)
                ETIWriteUInt8(writer, SecondaryGatewayStatus)
                ETIWriteUInt8(writer, SessionMode)
                ETIWriteUInt8(writer, TradSesMode)
                ETIWritePad(writer, 4)
        End Select

        Return stream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim stream As New IO.MemoryStream(pbData)
        Dim reader As New BinaryReader(stream, System.Text.Encoding.UTF8)
        ' These reads mirror the writes in BuildMessageBytes. For versions below 60 the two status
        ' fields are not read and keep whatever value they held.
        Select Case MessageVersion
            Case 1
                ReadResponseHeader(reader)
                GatewayID = ETIReadUInt32(reader)
                GatewaySubID = ETIReadUInt32(reader)
                SecondaryGatewayID = ETIReadUInt32(reader)
                SecondaryGatewaySubID = ETIReadUInt32(reader)
                SessionMode = ETIReadUInt8(reader)
                TradSesMode = ETIReadUInt8(reader)
                ETIReadPad(reader, 6)
            Case 2, 25, 30, 40, 50
                ReadResponseHeader(reader)
                GatewayID = ETIReadUInt32(reader)
                GatewaySubID = ETIReadUInt32(reader)
                SecondaryGatewayID = ETIReadUInt32(reader)
                SecondaryGatewaySubID = ETIReadUInt32(reader)
                SessionMode = ETIReadUInt8(reader)
                TradSesMode = ETIReadUInt8(reader)
                ETIReadPad(reader, 6)
            Case 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                ReadResponseHeader(reader)
                GatewayID = ETIReadUInt32(reader)
                GatewaySubID = ETIReadUInt32(reader)
                SecondaryGatewayID = ETIReadUInt32(reader)
                SecondaryGatewaySubID = ETIReadUInt32(reader)
                GatewayStatus = ETIReadUInt8(reader)
                SecondaryGatewayStatus = ETIReadUInt8(reader)
                SessionMode = ETIReadUInt8(reader)
                TradSesMode = ETIReadUInt8(reader)
                ETIReadPad(reader, 4)
        End Select
    End Sub

    ''' <summary>
    ''' All eight fields are traced whatever the version, including the status fields that versions
    ''' below 60 never read.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim XmlDoc As New XmlDocument
        Dim XmlMsg As XmlNode = XmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        XmlDoc.AppendChild(XmlMsg)

        TraceResponseHeader(XmlMsg)
        XMLUtil.SaveAttribute(XmlMsg, "GatewayID", GatewayID)
        XMLUtil.SaveAttribute(XmlMsg, "GatewaySubID", GatewaySubID)
        XMLUtil.SaveAttribute(XmlMsg, "SecondaryGatewayID", SecondaryGatewayID)
        XMLUtil.SaveAttribute(XmlMsg, "SecondaryGatewaySubID", SecondaryGatewaySubID)
        XMLUtil.SaveAttribute(XmlMsg, "GatewayStatus", GatewayStatus)
        XMLUtil.SaveAttribute(XmlMsg, "SecondaryGatewayStatus", SecondaryGatewayStatus)
        XMLUtil.SaveAttribute(XmlMsg, "SessionMode", SessionMode)
        XMLUtil.SaveAttribute(XmlMsg, "TradSesMode", TradSesMode)

        Return XmlMsg.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
