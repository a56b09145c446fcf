' Encodes, decodes and traces a gap-fill notification on top of MsgEurexETIBase. BuildMessageBytes
' and ParseMessageBytes walk the same field order: notification header, ApplIDStatus,
' RefApplSubID, a 16-bit text length, RefApplID, SessionStatus, four pad bytes, then VarText at
' that length. The five public fields are the shared state: InitMessageData clears them, parsing
' fills them, and building and BuildMessageXML read them. Version 1 and the listed later versions
' use one identical layout. Any other MessageVersion matches no Case, so building yields an empty
' array and parsing leaves the fields untouched.
Imports System.IO
Imports System.Xml

<CLSCompliant(False)>
Public Class MsgEurexETIGapFill
    Inherits MsgEurexETIBase

    Public Sub New()
        MyBase.New(MessageType.EurexETIGapFill, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.EurexETIGapFill, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        ' All five message fields restart as Nothing rather than zero.
        ApplIDStatus = Nothing
        RefApplSubID = Nothing
        RefApplID = Nothing
        SessionStatus = Nothing
        VarText = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms, System.Text.Encoding.UTF8)
        Select Case MessageVersion
            Case 1
                WriteNotifHeader(bw)
                ETIWriteUInt32(bw, ApplIDStatus)
                ETIWriteUInt32(bw, RefApplSubID)
                ' The counter stays 0 when VarText is Nothing. Otherwise it is the length rounded
                ' up to a multiple of 8, capped at 2000: 13 characters give 16. Lengths over
                ' 65535 make Convert.ToUInt16 throw OverflowException.
                Dim counter As UInt16 = 0
                If VarText IsNot Nothing Then
                    counter = Convert.ToUInt16(VarText.Length)
                    counter += Convert.ToUInt16((8 - counter Mod 8) Mod 8)
                    counter = Math.Min(counter, Convert.ToUInt16(2000))
                End If
                ' The length goes out ahead of RefApplID, SessionStatus and the pad, while the
                ' text it describes comes last; ParseMessageBytes depends on this exact order.
                ETIWriteCounter16(bw, counter)
                ETIWriteUInt8(bw, RefApplID)
                ETIWriteUInt8(bw, SessionStatus)
                ETIWritePad(bw, 4)
                ' ETIWriteString gets the padded counter, not VarText.Length, so the text field
                ' matches what the counter announces: 13 characters are passed as 16.
                ETIWriteString(bw, VarText, counter)
            ' This branch is identical to version 1, including the counter rounding, the 2000 cap
            ' and the overflow on lengths over 65535.
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                WriteNotifHeader(bw)
                ETIWriteUInt32(bw, ApplIDStatus)
                ETIWriteUInt32(bw, RefApplSubID)
                Dim counter As UInt16 = 0
                If VarText IsNot Nothing Then
                    counter = Convert.ToUInt16(VarText.Length)
                    counter += Convert.ToUInt16((8 - counter Mod 8) Mod 8)
                    counter = Math.Min(counter, Convert.ToUInt16(2000))
                End If
                ETIWriteCounter16(bw, counter)
                ETIWriteUInt8(bw, RefApplID)
                ETIWriteUInt8(bw, SessionStatus)
                ETIWritePad(bw, 4)
                ETIWriteString(bw, VarText, counter)
        End Select
        Return ms.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        Dim ms As New MemoryStream(pbData)
        Dim br As New BinaryReader(ms, System.Text.Encoding.UTF8)
        Select Case MessageVersion
            Case 1
                ReadNotifHeader(br)
                ApplIDStatus = ETIReadUInt32(br)
                RefApplSubID = ETIReadUInt32(br)
                ' The counter is read here but used only after the one-byte fields and the pad,
                ' because the text follows the pad in the byte layout.
                Dim counter As System.Nullable(Of UShort) = ETIReadCounter16(br)
                RefApplID = ETIReadUInt8(br)
                SessionStatus = ETIReadUInt8(br)
                ETIReadPad(br, 4)
                ' A Nothing counter makes this comparison Nothing, which If treats as false, so
                ' VarText becomes Nothing just as for a zero counter; a message built with VarText
                ' Nothing therefore parses back to Nothing.
                If counter > 0 Then
                    ' The full padded length is read, for example 16 for text that was built from
                    ' 13 characters.
                    VarText = ETIReadString(br, Convert.ToInt32(counter))
                Else
                    VarText = Nothing
                End If
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                ReadNotifHeader(br)
                ApplIDStatus = ETIReadUInt32(br)
                RefApplSubID = ETIReadUInt32(br)
                Dim counter As System.Nullable(Of UShort) = ETIReadCounter16(br)
                RefApplID = ETIReadUInt8(br)
                SessionStatus = ETIReadUInt8(br)
                ETIReadPad(br, 4)
                If counter > 0 Then
                    VarText = ETIReadString(br, Convert.ToInt32(counter))
                Else
                    VarText = Nothing
                End If
        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim msgDom As New XmlDocument()
        ' The root element is named after MessageType with no namespace; header attributes go on
        ' first, then this message's fields.
        Dim msgNode As XmlNode = msgDom.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        msgDom.AppendChild(msgNode)

        TraceNotifHeader(msgNode)
        XMLUtil.SaveAttribute(msgNode, "ApplIDStatus", ApplIDStatus)
        XMLUtil.SaveAttribute(msgNode, "RefApplSubID", RefApplSubID)
        XMLUtil.SaveAttribute(msgNode, "RefApplID", RefApplID)
        XMLUtil.SaveAttribute(msgNode, "SessionStatus", SessionStatus)
        XMLUtil.SaveAttribute(msgNode, "VarText", VarText)

        Return msgNode.OuterXml
    End Function


    Public ApplIDStatus As System.Nullable(Of UInteger)
    Public RefApplSubID As System.Nullable(Of UInteger)
    Public RefApplID As System.Nullable(Of Byte)
    Public SessionStatus As System.Nullable(Of Byte)
    Public VarText As System.String
End Class
