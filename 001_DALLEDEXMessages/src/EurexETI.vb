''' <summary>
''' Three message types move between typed fields, a packed binary body and an XML trace: a
''' subscription request, its response and a throttle update notification. To build bytes, each one
''' writes a header through the base type and then its own fields in a fixed order. To parse, it
''' reads the same header and fields back in that same order, so the two methods must change
''' together. MessageVersion picks the layout: version 1 and each listed later version share one
''' layout here, and any other version writes or reads nothing. Fields are nullable so an unset
''' value stays distinct from zero, and BuildMessageXML renders the header and fields as attributes.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETISubscribe
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Nullable so a request built without a scope can be told apart from one whose scope is zero;
    ''' it is the first body field after the header.
    ''' </summary>
    Public SubscriptionScope As UInteger?
    Public RefApplID As Byte?

    Public Sub New()
        MyBase.New(DALLEDEX.Messages.MessageType.EurexETISubscribe, DALLEDEX.Messages.MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(DALLEDEX.Messages.MessageType.EurexETISubscribe, DALLEDEX.Messages.MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Runs the base reset first, then sets this type's own fields to Nothing so each starts with
    ''' no value rather than zero.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        SubscriptionScope = Nothing
        RefApplID = Nothing
    End Sub

    ''' <summary>
    ''' Writes the request header, then the scope, then the application id, then three pad bytes.
    ''' ParseMessageBytes reads back exactly this sequence, so adding, removing or reordering a
    ''' field here needs the same change there.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New System.IO.MemoryStream()
        Dim bw As New System.IO.BinaryWriter(ms, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteRequestHeader(bw)
                ETIWriteUInt32(bw, SubscriptionScope)
                ETIWriteUInt8(bw, RefApplID)
                ETIWritePad(bw, 3)
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                WriteRequestHeader(bw)
                ETIWriteUInt32(bw, SubscriptionScope)
                ETIWriteUInt8(bw, RefApplID)
                ETIWritePad(bw, 3)
        End Select

        ' ToArray returns only the bytes written, so a version matching no Case yields a
        ' zero-length array rather than an error.
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Mirrors BuildMessageBytes step for step. The trailing pad read keeps the reader's position
    ''' in step with the written length, and the MemoryStream constructor rejects a null array.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        Dim ms As New System.IO.MemoryStream(pbData)
        Dim br As New System.IO.BinaryReader(ms, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                ReadRequestHeader(br)
                SubscriptionScope = ETIReadUInt32(br)
                RefApplID = ETIReadUInt8(br)
                ETIReadPad(br, 3)
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                ReadRequestHeader(br)
                SubscriptionScope = ETIReadUInt32(br)
                RefApplID = ETIReadUInt8(br)
                ETIReadPad(br, 3)
        End Select
    End Sub

    ''' <summary>
    ''' Creates a fresh document whose root element is named after MessageType, adds the request
    ''' header attributes, then the body fields, and returns only that element's markup.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New System.Xml.XmlDocument()
        Dim xmlNode As System.Xml.XmlNode = xmlDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDoc.AppendChild(xmlNode)

        TraceRequestHeader(xmlNode)

        XMLUtil.SaveAttribute(xmlNode, "SubscriptionScope", SubscriptionScope)
        XMLUtil.SaveAttribute(xmlNode, "RefApplID", RefApplID)

        Return xmlNode.OuterXml
    End Function

    ''' <summary>
    ''' Marks the request as carrying a message sequence number. The throttle notification below
    ''' does not override this and keeps the base value.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property
End Class

''' <summary>
''' Reply to the subscription request. Its only body field, ApplSubID, is not declared in this class
''' and so comes from the base type.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETISubscribeResponse
    Inherits MsgEurexETIBase

    Public Sub New()
        MyBase.New(DALLEDEX.Messages.MessageType.EurexETISubscribeResponse, DALLEDEX.Messages.MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(DALLEDEX.Messages.MessageType.EurexETISubscribeResponse, DALLEDEX.Messages.MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' This type declares no fields of its own, so only the base reset runs.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
    End Sub

    ''' <summary>
    ''' Writes the response header, ApplSubID and four pad bytes, again in the order
    ''' ParseMessageBytes expects.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New System.IO.MemoryStream()
        Dim bw As New System.IO.BinaryWriter(ms, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteResponseHeader(bw)
                ETIWriteUInt32(bw, ApplSubID)
                ETIWritePad(bw, 4)
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                WriteResponseHeader(bw)
                ETIWriteUInt32(bw, ApplSubID)
                ETIWritePad(bw, 4)
        End Select

        Return ms.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        Dim ms As New System.IO.MemoryStream(pbData)
        Dim br As New System.IO.BinaryReader(ms, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                ReadResponseHeader(br)
                ApplSubID = ETIReadUInt32(br)
                ETIReadPad(br, 4)
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                ReadResponseHeader(br)
                ApplSubID = ETIReadUInt32(br)
                ETIReadPad(br, 4)
        End Select
    End Sub

    ''' <summary>
    ''' Traces the response header rather than the request header, matching the header kind written
    ''' in BuildMessageBytes, and then adds ApplSubID.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New System.Xml.XmlDocument()
        Dim xmlNode As System.Xml.XmlNode = xmlDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDoc.AppendChild(xmlNode)

        TraceResponseHeader(xmlNode)

        XMLUtil.SaveAttribute(xmlNode, "ApplSubID", ApplSubID)

        Return xmlNode.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            Return True
        End Get
    End Property
End Class

''' <summary>
''' Notification carrying throttle settings: a time interval, a message count and a disconnect
''' limit. Unlike the two classes above, it has no pad bytes and does not override UsesMsgSeqNum.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETIThrottleUpdateNotification
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Held as Long? to match the signed 64-bit write and read used for this field, while the other
    ''' two fields are unsigned 32-bit.
    ''' </summary>
    Public ThrottleTimeInterval As Long?
    Public ThrottleNoMsgs As UInteger?
    Public ThrottleDisconnectLimit As UInteger?

    Public Sub New()
        MyBase.New(DALLEDEX.Messages.MessageType.EurexETIThrottleUpdateNotification, DALLEDEX.Messages.MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(DALLEDEX.Messages.MessageType.EurexETIThrottleUpdateNotification, DALLEDEX.Messages.MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        ThrottleTimeInterval = Nothing
        ThrottleNoMsgs = Nothing
        ThrottleDisconnectLimit = Nothing
    End Sub

    ''' <summary>
    ''' Writes the notification header, then the interval, the message count and the disconnect
    ''' limit with no padding. This order is the order ParseMessageBytes reads.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim ms As New System.IO.MemoryStream()
        Dim bw As New System.IO.BinaryWriter(ms, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteNotifHeader(bw)
                ETIWriteInt64(bw, ThrottleTimeInterval)
                ETIWriteUInt32(bw, ThrottleNoMsgs)
                ETIWriteUInt32(bw, ThrottleDisconnectLimit)
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                WriteNotifHeader(bw)
                ETIWriteInt64(bw, ThrottleTimeInterval)
                ETIWriteUInt32(bw, ThrottleNoMsgs)
                ETIWriteUInt32(bw, ThrottleDisconnectLimit)
        End Select

        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Reading in any other order would swap the message count and the disconnect limit, because
    ''' both share the same type and nothing in the bytes marks which is which.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        Dim ms As New System.IO.MemoryStream(pbData)
        Dim br As New System.IO.BinaryReader(ms, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                ReadNotifHeader(br)
                ThrottleTimeInterval = ETIReadInt64(br)
                ThrottleNoMsgs = ETIReadUInt32(br)
                ThrottleDisconnectLimit = ETIReadUInt32(br)
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140, 141, 150
                ReadNotifHeader(br)
                ThrottleTimeInterval = ETIReadInt64(br)
                ThrottleNoMsgs = ETIReadUInt32(br)
                ThrottleDisconnectLimit = ETIReadUInt32(br)
        End Select
    End Sub

    ''' <summary>
    ''' Uses the notification header trace to match the header written in BuildMessageBytes, then
    ''' lists the three throttle fields as attributes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New System.Xml.XmlDocument()
        Dim xmlNode As System.Xml.XmlNode = xmlDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDoc.AppendChild(xmlNode)

        TraceNotifHeader(xmlNode)

        XMLUtil.SaveAttribute(xmlNode, "ThrottleTimeInterval", ThrottleTimeInterval)
        XMLUtil.SaveAttribute(xmlNode, "ThrottleNoMsgs", ThrottleNoMsgs)
        XMLUtil.SaveAttribute(xmlNode, "ThrottleDisconnectLimit", ThrottleDisconnectLimit)

        Return xmlNode.OuterXml
    End Function
End Class
