Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Base of the Eurex ETI messages: the ETI binary field forms (little-endian, fixed width, a
''' reserved "no value" per type, which Nothing stands for) and the request, response,
''' notification and broadcast headers. The frame (body length and template ID) is written by
''' the ETI connection.
''' </summary>
<CLSCompliant(False)>
Public MustInherit Class MsgEurexETIBase
  Inherits Message

  ''' <summary>
  ''' Each ETIRead* method turns its type's reserved marker into Nothing, and each ETIWrite* method
  ''' writes the marker for Nothing. A real value equal to the marker cannot be sent: a UInt8 of 255
  ''' reads back as Nothing.
  ''' </summary>
  Public Const NoValueUInt8 As Byte = &HFF
  Public Const NoValueUInt16 As UShort = &HFFFFUS
  Public Const NoValueUInt32 As UInteger = &HFFFFFFFFUI
  Public Const NoValueUInt64 As ULong = &HFFFFFFFFFFFFFFFFUL
  ''' <summary>
  ''' Signed 64-bit fields use the most negative value as the marker instead of all ones, because
  ''' all ones is the ordinary value -1.
  ''' </summary>
  Public Const NoValueInt64 As Long = Long.MinValue

  ''' <summary>
  ''' This is the zero point for the UTC timestamp fields. It is declared as UTC so that subtracting
  ''' it from a time already converted to universal time gives the true offset.
  ''' </summary>
  Private Shared ReadOnly Epoch As New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

  ' Request header
  Public MsgSeqNum As UInteger?
  Public SenderSubID As UInteger?
  ' Response and notification headers
  Public RequestTime As ULong?
  ''' <summary>
  ''' Four headers share SendingTime: response, notification and both broadcast headers. Reading any
  ''' of them overwrites it.
  ''' </summary>
  Public SendingTime As ULong?
  ' Broadcast headers
  Public TrdRegTSTimeOut As ULong?
  ''' <summary>
  ''' ApplSubID through LastFragment belong to both broadcast headers. Only the response broadcast
  ''' header also carries TrdRegTSTimeOut.
  ''' </summary>
  Public ApplSubID As UInteger?
  Public PartitionID As UShort?
  Public ApplResendFlag As Byte?
  Public ApplID As Byte?
  Public LastFragment As Byte?

  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory)
    MyBase.New(penType, penCategory)
  End Sub

  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(penType, penCategory, piMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Whether the connection numbers this message (MsgSeqNum) when sending it.
  ''' </summary>
  Public Overridable ReadOnly Property UsesMsgSeqNum As Boolean
    Get
      ' The default is False. A message whose request header needs a MsgSeqNum assigned at send
      ' time overrides this to return True.
      Return False
    End Get
  End Property

  ''' <summary>
  ''' Every header field is reset to Nothing. A header that was never set or read is therefore
  ''' written as no-value markers, not zeros.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    MsgSeqNum = Nothing
    SenderSubID = Nothing
    RequestTime = Nothing
    SendingTime = Nothing
    TrdRegTSTimeOut = Nothing
    ApplSubID = Nothing
    PartitionID = Nothing
    ApplResendFlag = Nothing
    ApplID = Nothing
    LastFragment = Nothing
  End Sub

#Region " Headers "

  ''' <summary>
  ''' The request header is 8 bytes: MsgSeqNum and then SenderSubID, each a UInt32.
  ''' ReadRequestHeader must consume them in the same order.
  ''' </summary>
  Protected Sub WriteRequestHeader(ByVal bw As BinaryWriter)
    ETIWriteUInt32(bw, MsgSeqNum)
    ETIWriteUInt32(bw, SenderSubID)
  End Sub

  Protected Sub ReadRequestHeader(ByVal br As BinaryReader)
    MsgSeqNum = ETIReadUInt32(br)
    SenderSubID = ETIReadUInt32(br)
  End Sub

  ''' <summary>
  ''' The response header is 24 bytes: RequestTime (8), SendingTime (8), MsgSeqNum (4) and 4 zero
  ''' pad bytes. ReadResponseHeader skips the pad bytes.
  ''' </summary>
  Protected Sub WriteResponseHeader(ByVal bw As BinaryWriter)
    ETIWriteUInt64(bw, RequestTime)
    ETIWriteUInt64(bw, SendingTime)
    ETIWriteUInt32(bw, MsgSeqNum)
    ETIWritePad(bw, 4)
  End Sub

  Protected Sub ReadResponseHeader(ByVal br As BinaryReader)
    RequestTime = ETIReadUInt64(br)
    SendingTime = ETIReadUInt64(br)
    MsgSeqNum = ETIReadUInt32(br)
    ETIReadPad(br, 4)
  End Sub

  ''' <summary>
  ''' The notification header is only the 8-byte SendingTime.
  ''' </summary>
  Protected Sub WriteNotifHeader(ByVal bw As BinaryWriter)
    ETIWriteUInt64(bw, SendingTime)
  End Sub

  Protected Sub ReadNotifHeader(ByVal br As BinaryReader)
    SendingTime = ETIReadUInt64(br)
  End Sub

  ''' <summary>
  ''' Response broadcast header.
  ''' </summary>
  Protected Sub WriteRBCHeader(ByVal bw As BinaryWriter)
    ' The response broadcast header is 32 bytes: 8 + 8 + 4 + 2 + 1 + 1 + 1, plus 7 pad bytes.
    ' ReadRBCHeader mirrors this order.
    ETIWriteUInt64(bw, TrdRegTSTimeOut)
    ETIWriteUInt64(bw, SendingTime)
    ETIWriteUInt32(bw, ApplSubID)
    ETIWriteUInt16(bw, PartitionID)
    ETIWriteUInt8(bw, ApplResendFlag)
    ETIWriteUInt8(bw, ApplID)
    ETIWriteUInt8(bw, LastFragment)
    ETIWritePad(bw, 7)
  End Sub

  Protected Sub ReadRBCHeader(ByVal br As BinaryReader)
    TrdRegTSTimeOut = ETIReadUInt64(br)
    SendingTime = ETIReadUInt64(br)
    ApplSubID = ETIReadUInt32(br)
    PartitionID = ETIReadUInt16(br)
    ApplResendFlag = ETIReadUInt8(br)
    ApplID = ETIReadUInt8(br)
    LastFragment = ETIReadUInt8(br)
    ETIReadPad(br, 7)
  End Sub

  ''' <summary>
  ''' Notification broadcast header.
  ''' </summary>
  Protected Sub WriteNRBCHeader(ByVal bw As BinaryWriter)
    ' This is the response broadcast layout without TrdRegTSTimeOut: 8 + 4 + 2 + 1 + 1 + 1 + 7 =
    ' 24 bytes.
    ETIWriteUInt64(bw, SendingTime)
    ETIWriteUInt32(bw, ApplSubID)
    ETIWriteUInt16(bw, PartitionID)
    ETIWriteUInt8(bw, ApplResendFlag)
    ETIWriteUInt8(bw, ApplID)
    ETIWriteUInt8(bw, LastFragment)
    ETIWritePad(bw, 7)
  End Sub

  Protected Sub ReadNRBCHeader(ByVal br As BinaryReader)
    SendingTime = ETIReadUInt64(br)
    ApplSubID = ETIReadUInt32(br)
    PartitionID = ETIReadUInt16(br)
    ApplResendFlag = ETIReadUInt8(br)
    ApplID = ETIReadUInt8(br)
    LastFragment = ETIReadUInt8(br)
    ETIReadPad(br, 7)
  End Sub

  ''' <summary>
  ''' The trace methods go through TraceValue, so an unset field adds no attribute rather than an
  ''' empty one.
  ''' </summary>
  Protected Sub TraceRequestHeader(ByVal poNode As XmlNode)
    TraceValue(poNode, "MsgSeqNum", MsgSeqNum)
    TraceValue(poNode, "SenderSubID", SenderSubID)
  End Sub

  Protected Sub TraceResponseHeader(ByVal poNode As XmlNode)
    TraceValue(poNode, "RequestTime", RequestTime)
    TraceValue(poNode, "SendingTime", SendingTime)
    TraceValue(poNode, "MsgSeqNum", MsgSeqNum)
  End Sub

  Protected Sub TraceNotifHeader(ByVal poNode As XmlNode)
    TraceValue(poNode, "SendingTime", SendingTime)
  End Sub

  ''' <summary>
  ''' The two broadcast headers differ only by TrdRegTSTimeOut, so the rest of the trace reuses
  ''' TraceNRBCHeader.
  ''' </summary>
  Protected Sub TraceRBCHeader(ByVal poNode As XmlNode)
    TraceValue(poNode, "TrdRegTSTimeOut", TrdRegTSTimeOut)
    TraceNRBCHeader(poNode)
  End Sub

  Protected Sub TraceNRBCHeader(ByVal poNode As XmlNode)
    TraceValue(poNode, "SendingTime", SendingTime)
    TraceValue(poNode, "ApplSubID", ApplSubID)
    TraceValue(poNode, "PartitionID", PartitionID)
    TraceValue(poNode, "ApplResendFlag", ApplResendFlag)
    TraceValue(poNode, "ApplID", ApplID)
    TraceValue(poNode, "LastFragment", LastFragment)
  End Sub

  ''' <summary>
  ''' A nullable with no value boxes to Nothing when passed as Object. The IsNot test is what drops
  ''' unset fields.
  ''' </summary>
  Private Shared Sub TraceValue(ByVal poNode As XmlNode, ByVal psName As String, ByVal poValue As Object)
    If poValue IsNot Nothing Then SaveAttribute(poNode, psName, poValue.ToString)
  End Sub

#End Region

#Region " Field forms "

  Protected Shared Sub ETIWriteUInt8(ByVal bw As BinaryWriter, ByVal pbValue As Byte?)
    ' If(x, marker) writes the value when it is set, else the marker. BinaryWriter writes
    ' multi-byte integers little-endian, as the ETI forms require.
    bw.Write(If(pbValue, NoValueUInt8))
  End Sub

  Protected Shared Function ETIReadUInt8(ByVal br As BinaryReader) As Byte?
    Dim lbValue As Byte = br.ReadByte
    If lbValue = NoValueUInt8 Then Return Nothing
    Return lbValue
  End Function

  Protected Shared Sub ETIWriteUInt16(ByVal bw As BinaryWriter, ByVal piValue As UShort?)
    bw.Write(If(piValue, NoValueUInt16))
  End Sub

  Protected Shared Function ETIReadUInt16(ByVal br As BinaryReader) As UShort?
    Dim liValue As UShort = br.ReadUInt16
    If liValue = NoValueUInt16 Then Return Nothing
    Return liValue
  End Function

  ''' <summary>
  ''' A Counter16 has exactly the UInt16 wire form, including the no-value marker.
  ''' </summary>
  Protected Shared Sub ETIWriteCounter16(ByVal bw As BinaryWriter, ByVal piValue As UShort?)
    ETIWriteUInt16(bw, piValue)
  End Sub

  Protected Shared Function ETIReadCounter16(ByVal br As BinaryReader) As UShort?
    Return ETIReadUInt16(br)
  End Function

  Protected Shared Sub ETIWriteUInt32(ByVal bw As BinaryWriter, ByVal piValue As UInteger?)
    bw.Write(If(piValue, NoValueUInt32))
  End Sub

  Protected Shared Function ETIReadUInt32(ByVal br As BinaryReader) As UInteger?
    Dim liValue As UInteger = br.ReadUInt32
    If liValue = NoValueUInt32 Then Return Nothing
    Return liValue
  End Function

  ''' <summary>
  ''' A local market date as a YYYYMMDD number.
  ''' </summary>
  Protected Shared Sub ETIWriteLocalMktDate(ByVal bw As BinaryWriter, ByVal piValue As UInteger?)
    ' The number passes through as a plain UInt32. Its digits are not checked, and Nothing still
    ' becomes the UInt32 marker.
    ETIWriteUInt32(bw, piValue)
  End Sub

  Protected Shared Function ETIReadLocalMktDate(ByVal br As BinaryReader) As UInteger?
    Return ETIReadUInt32(br)
  End Function

  Protected Shared Sub ETIWriteUInt64(ByVal bw As BinaryWriter, ByVal plValue As ULong?)
    bw.Write(If(plValue, NoValueUInt64))
  End Sub

  Protected Shared Function ETIReadUInt64(ByVal br As BinaryReader) As ULong?
    Dim llValue As ULong = br.ReadUInt64
    If llValue = NoValueUInt64 Then Return Nothing
    Return llValue
  End Function

  ''' <summary>
  ''' A sequence number has the UInt64 wire form.
  ''' </summary>
  Protected Shared Sub ETIWriteSeqNum(ByVal bw As BinaryWriter, ByVal plValue As ULong?)
    ETIWriteUInt64(bw, plValue)
  End Sub

  Protected Shared Function ETIReadSeqNum(ByVal br As BinaryReader) As ULong?
    Return ETIReadUInt64(br)
  End Function

  Protected Shared Sub ETIWriteInt64(ByVal bw As BinaryWriter, ByVal plValue As Long?)
    bw.Write(If(plValue, NoValueInt64))
  End Sub

  Protected Shared Function ETIReadInt64(ByVal br As BinaryReader) As Long?
    Dim llValue As Long = br.ReadInt64
    If llValue = NoValueInt64 Then Return Nothing
    Return llValue
  End Function

  ''' <summary>
  ''' A UTC time as nanoseconds since 1970.
  ''' </summary>
  Protected Shared Sub ETIWriteUTCTimestamp(ByVal bw As BinaryWriter, ByVal pdValue As DateTime?)
    If pdValue.HasValue Then
      ' DateTime ticks are 100 ns, so ticks × 100 gives nanoseconds. One second after the epoch is
      ' 10,000,000 ticks, which is written as 1,000,000,000. ToUniversalTime first converts Local
      ' and Unspecified values.
      ETIWriteUInt64(bw, CULng((pdValue.Value.ToUniversalTime - Epoch).Ticks) * 100UL)
    Else
      ETIWriteUInt64(bw, Nothing)
    End If
  End Sub

  Protected Shared Function ETIReadUTCTimestamp(ByVal br As BinaryReader) As DateTime?
    Dim llValue As ULong? = ETIReadUInt64(br)
    If Not llValue.HasValue Then Return Nothing
    ' Integer division drops the nanoseconds below one tick. For example, 1,000,000,150 ns reads
    ' back as 10,000,001 ticks. The result has UTC kind, taken from Epoch.
    Return Epoch.AddTicks(CLng(llValue.Value \ 100UL))
  End Function

  ''' <summary>
  ''' One ASCII character; no value is a zero byte.
  ''' </summary>
  Protected Shared Sub ETIWriteChar(ByVal bw As BinaryWriter, ByVal pcValue As Char?)
    ' Only the low 8 bits of the character code are kept. Nothing and Chr(0) both write 0, which
    ' reads back as Nothing.
    bw.Write(If(pcValue.HasValue, CByte(AscW(pcValue.Value) And &HFF), CByte(0)))
  End Sub

  Protected Shared Function ETIReadChar(ByVal br As BinaryReader) As Char?
    Dim lbValue As Byte = br.ReadByte
    If lbValue = 0 Then Return Nothing
    ' A non-zero byte maps straight to the character with codes 1 to 255.
    Return ChrW(lbValue)
  End Function

  ''' <summary>
  ''' A fixed-length ASCII field, padded with zero bytes (a longer value is cut).
  ''' </summary>
  Protected Shared Sub ETIWriteString(ByVal bw As BinaryWriter, ByVal psValue As String, ByVal piLength As Integer)
    ' Declaring the bound as piLength - 1 gives exactly piLength zero bytes, so whatever the text
    ' does not fill stays zero padding.
    Dim lbData(piLength - 1) As Byte
    If psValue IsNot Nothing Then
      Dim lbText() As Byte = Encoding.ASCII.GetBytes(psValue)
      ' ASCII encoding writes non-ASCII characters as "?". With a length of 4, "ABCDEFG" is cut to
      ' "ABCD". With a length of 10, it is followed by 3 zero bytes.
      Array.Copy(lbText, lbData, Math.Min(lbText.Length, piLength))
    End If
    bw.Write(lbData)
  End Sub

  Protected Shared Function ETIReadString(ByVal br As BinaryReader, ByVal piLength As Integer) As String
    Dim lbData() As Byte = br.ReadBytes(piLength)
    ' Reading stops at the first zero byte, which removes the padding. A field with no zero byte
    ' yields all piLength characters.
    Dim liEnd As Integer = Array.IndexOf(lbData, CByte(0))
    If liEnd < 0 Then liEnd = lbData.Length
    Return Encoding.ASCII.GetString(lbData, 0, liEnd)
  End Function

  ''' <summary>
  ''' A terminable string has exactly the fixed-string wire form in both directions.
  ''' </summary>
  Protected Shared Sub ETIWriteTerminableString(ByVal bw As BinaryWriter, ByVal psValue As String, ByVal piLength As Integer)
    ETIWriteString(bw, psValue, piLength)
  End Sub

  Protected Shared Function ETIReadTerminableString(ByVal br As BinaryReader, ByVal piLength As Integer) As String
    Return ETIReadString(br, piLength)
  End Function

  ''' <summary>
  ''' Raw bytes in a fixed-length field, padded with zero bytes.
  ''' </summary>
  Protected Shared Sub ETIWriteData(ByVal bw As BinaryWriter, ByVal pbValue() As Byte, ByVal piLength As Integer)
    Dim lbData(piLength - 1) As Byte
    ' Data longer than the field is cut and shorter data is zero-padded. ETIReadData returns the
    ' padding as well, so trailing zero bytes cannot be told from padding.
    If pbValue IsNot Nothing Then Array.Copy(pbValue, lbData, Math.Min(pbValue.Length, piLength))
    bw.Write(lbData)
  End Sub

  Protected Shared Function ETIReadData(ByVal br As BinaryReader, ByVal piLength As Integer) As Byte()
    Return br.ReadBytes(piLength)
  End Function

  Protected Shared Sub ETIWritePad(ByVal bw As BinaryWriter, ByVal piLength As Integer)
    bw.Write(New Byte(piLength - 1) {})
  End Sub

  Protected Shared Sub ETIReadPad(ByVal br As BinaryReader, ByVal piLength As Integer)
    ' The pad bytes are read and discarded to keep the reader positioned at the next field.
    br.ReadBytes(piLength)
  End Sub

#End Region

End Class
