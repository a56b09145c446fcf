Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Base of every message. The body bytes are built lazily from the fields and cached until
''' Unprepared is called. A received message keeps the sender's version and bytes; the fields are
''' parsed from them with the layout of that version.
''' </summary>
Partial Public MustInherit Class Message

  Private menMessageType As MessageType
  Private menMessageCategory As MessageCategory
  Private miMessageVersion As Short
  Private miLatestVersion As Short
  Private mbPrepared As Boolean = False
  Private mbData As Byte()
  Private mlReceivedTicks As Long
  Private moTagData As MessageTagData
  Public ReadOnly SyncRoot As New Object

#Region " Constructors "

  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory)
    Me.New(penType, penCategory, CShort(1))
  End Sub

  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piMessageVersion As Short)
    menMessageType = penType
    menMessageCategory = penCategory
    miMessageVersion = piMessageVersion
    miLatestVersion = piMessageVersion
    mlReceivedTicks = Stopwatch.GetTimestamp
    InitMessageData()
  End Sub

  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    Me.New(penType, penCategory, piMessageVersion, piMessageVersion, pbData, True, False)
  End Sub

  ''' <summary>
  ''' Builds a received message: the fields are set to their defaults, then parsed from pbData
  ''' with the layout of piReadMessageVersion. The received bytes stay cached, so forwarding the
  ''' message sends them as received.
  ''' </summary>
  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piReadMessageVersion As Short, ByVal piLatestMessageVersion As Short, ByVal pbData() As Byte, Optional ByVal pbParse As Boolean = True, Optional ByVal pbKeepBinary As Boolean = False)
    menMessageType = penType
    menMessageCategory = penCategory
    miMessageVersion = piReadMessageVersion
    miLatestVersion = piLatestMessageVersion
    mlReceivedTicks = Stopwatch.GetTimestamp
    InitMessageData()
    If pbData Is Nothing Then pbData = New Byte() {}
    mbData = pbData
    If pbParse Then
      ParseMessageBytes(pbData)
    End If
    mbPrepared = True
  End Sub

#End Region

#Region " Properties "

  Public ReadOnly Property MessageType As MessageType
    Get
      Return menMessageType
    End Get
  End Property

  Public ReadOnly Property MessageCategory As MessageCategory
    Get
      Return menMessageCategory
    End Get
  End Property

  Public Property MessageVersion As Short
    Get
      Return miMessageVersion
    End Get
    Set(ByVal value As Short)
      miMessageVersion = value
    End Set
  End Property

  ''' <summary>
  ''' The version this class writes when it builds its bytes.
  ''' </summary>
  Public ReadOnly Property LatestMessageVersion As Short
    Get
      Return miLatestVersion
    End Get
  End Property

  Public ReadOnly Property Prepared As Boolean
    Get
      Return mbPrepared
    End Get
  End Property

  ''' <summary>
  ''' The body. Built from the fields at the latest version when not prepared; setting it parses
  ''' the bytes with the current MessageVersion.
  ''' </summary>
  Public Property Bytes As Byte()
    Get
      SyncLock SyncRoot
        If Not mbPrepared Then
          mbData = BuildMessageBytes()
          If mbData Is Nothing Then mbData = New Byte() {}
          miMessageVersion = miLatestVersion
          mbPrepared = True
        End If
        Return mbData
      End SyncLock
    End Get
    Set(ByVal value As Byte())
      SyncLock SyncRoot
        If value Is Nothing Then value = New Byte() {}
        InitMessageData()
        mbData = value
        ParseMessageBytes(mbData)
        mbPrepared = True
      End SyncLock
    End Set
  End Property

  Public ReadOnly Property Length As Integer
    Get
      Return Bytes.Length
    End Get
  End Property

  ''' <summary>
  ''' Per-message values kept by the receiver (not sent).
  ''' </summary>
  Public ReadOnly Property TagData As MessageTagData
    Get
      If moTagData Is Nothing Then moTagData = New MessageTagData
      Return moTagData
    End Get
  End Property

  ''' <summary>
  ''' Milliseconds since this message was received (or created).
  ''' </summary>
  Public ReadOnly Property TagAge As Decimal
    Get
      Return CDec((Stopwatch.GetTimestamp - mlReceivedTicks) * 1000.0R / Stopwatch.Frequency)
    End Get
  End Property

#End Region

#Region " Methods "

  ''' <summary>
  ''' Forces the next Bytes read to rebuild from the fields. Call this after changing fields.
  ''' </summary>
  Public Sub Unprepared()
    SyncLock SyncRoot
      mbPrepared = False
    End SyncLock
  End Sub

  Public Sub TagDataCopyFrom(ByVal poMessage As Message)
    If poMessage Is Nothing Then Exit Sub
    mlReceivedTicks = poMessage.mlReceivedTicks
    If poMessage.moTagData IsNot Nothing Then
      TagData.CopyFrom(poMessage.moTagData)
    End If
  End Sub

  ''' <summary>
  ''' A snapshot of this message's type, version and bytes, for queueing.
  ''' </summary>
  Public Function CreateBinaryClone() As MsgBinaryClone
    SyncLock SyncRoot
      Return New MsgBinaryClone(Me)
    End SyncLock
  End Function

  ''' <summary>
  ''' The bytes to write to a log. Messages that carry passwords override this and return a new
  ''' array with them hidden; others return pbData itself.
  ''' </summary>
  Public Overridable Function GetScrubbedBytes(ByVal pbData() As Byte) As Byte()
    Return pbData
  End Function

  Public Function ToXML() As String
    SyncLock SyncRoot
      Return BuildMessageXML()
    End SyncLock
  End Function

  Public Overrides Function ToString() As String
    Return menMessageType.ToString
  End Function

  Protected Overridable Sub InitMessageData()
  End Sub

  Protected Overridable Function BuildMessageBytes() As Byte()
    Return New Byte() {}
  End Function

  Protected Overridable Sub ParseMessageBytes(ByVal pbData() As Byte)
  End Sub

  Protected Overridable Function BuildMessageXML() As String
    Dim xml As New XmlDocument
    Dim node As XmlNode = xml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xml.AppendChild(node)
    Return node.OuterXml
  End Function

#End Region

#Region " Shared serialisation routines "

  Public Shared Function IfNull(ByVal poValue As Object, ByVal poDefault As Object) As Object
    If poValue Is Nothing OrElse TypeOf poValue Is DBNull Then Return poDefault
    Return poValue
  End Function

  Public Shared Function IfNull(ByVal psValue As String, ByVal psDefault As String) As String
    If psValue Is Nothing Then Return psDefault
    Return psValue
  End Function

  ''' <summary>
  ''' A string as a 7-bit length and UTF-8 bytes; Nothing goes as "".
  ''' </summary>
  Public Shared Sub WriteShortString(ByVal poWriter As BinaryWriter, ByVal psValue As String)
    poWriter.Write(If(psValue, ""))
  End Sub

  Public Shared Function ReadShortString(ByVal poReader As BinaryReader) As String
    Return poReader.ReadString
  End Function

  Public Shared Sub WriteBoolean(ByVal poWriter As BinaryWriter, ByVal pbValue As Boolean)
    poWriter.Write(pbValue)
  End Sub

  Public Shared Function ReadBoolean(ByVal poReader As BinaryReader) As Boolean
    Return poReader.ReadBoolean
  End Function

  ''' <summary>
  ''' Unsigned 7-bit varint: 7 bits a byte, low first, high bit set while more follow.
  ''' </summary>
  Public Shared Sub Write7BitULong(ByVal poWriter As BinaryWriter, ByVal plValue As ULong)
    Do While plValue >= &H80UL
      poWriter.Write(CByte((plValue And &H7FUL) Or &H80UL))
      plValue >>= 7
    Loop
    poWriter.Write(CByte(plValue))
  End Sub

  Public Shared Function Read7BitULong(ByVal poReader As BinaryReader) As ULong
    Dim llResult As ULong = 0
    Dim liShift As Integer = 0
    Do
      Dim lbByte As Byte = poReader.ReadByte
      llResult = llResult Or (CULng(lbByte And &H7F) << liShift)
      If (lbByte And &H80) = 0 Then Exit Do
      liShift += 7
      If liShift > 63 Then Throw New InvalidDataException("7-bit value too long.")
    Loop
    Return llResult
  End Function

  ''' <summary>
  ''' Signed 64-bit as a zig-zag 7-bit varint.
  ''' </summary>
  Public Shared Sub Write7BitLong(ByVal poWriter As BinaryWriter, ByVal plValue As Long)
    Write7BitULong(poWriter, CULng((plValue << 1) Xor (plValue >> 63)) )
  End Sub

  Public Shared Function Read7BitLong(ByVal poReader As BinaryReader) As Long
    Dim llValue As ULong = Read7BitULong(poReader)
    Return CLng(llValue >> 1) Xor -CLng(llValue And 1UL)
  End Function

  Public Shared Sub Write7BitInt(ByVal poWriter As BinaryWriter, ByVal piValue As Integer)
    Write7BitLong(poWriter, piValue)
  End Sub

  Public Shared Function Read7BitInt(ByVal poReader As BinaryReader) As Integer
    Return CInt(Read7BitLong(poReader))
  End Function

  ''' <summary>
  ''' An integer in a fixed width: Byte (the low 8 bits), Short or Integer.
  ''' </summary>
  Public Shared Sub WriteInt(ByVal poWriter As BinaryWriter, ByVal piValue As Integer, ByVal penSize As IntSize)
    Select Case penSize
      Case IntSize.Byte
        poWriter.Write(CByte(piValue And &HFF))
      Case IntSize.Short
        poWriter.Write(CShort(piValue))
      Case Else
        poWriter.Write(piValue)
    End Select
  End Sub

  Public Shared Function ReadInt(ByVal poReader As BinaryReader, ByVal penSize As IntSize) As Integer
    Select Case penSize
      Case IntSize.Byte
        Return poReader.ReadByte
      Case IntSize.Short
        Return poReader.ReadInt16
      Case Else
        Return poReader.ReadInt32
    End Select
  End Function

  ''' <summary>
  ''' A decimal as one flag byte (scale in bits 0-4, negative bit 5, high word follows bit 6)
  ''' and the 96-bit mantissa as one or two 7-bit values.
  ''' </summary>
  Public Shared Sub Write7BitDecimal(ByVal poWriter As BinaryWriter, ByVal pdValue As Decimal)
    Dim liBits() As Integer = Decimal.GetBits(pdValue)
    Dim liScale As Integer = (liBits(3) >> 16) And &H1F
    Dim lbNegative As Boolean = (liBits(3) And &H80000000) <> 0
    Dim llLow As ULong = CULng(CUInt(liBits(0) And &HFFFFFFFFL)) Or (CULng(CUInt(liBits(1) And &HFFFFFFFFL)) << 32)
    Dim liHigh As UInteger = CUInt(liBits(2) And &HFFFFFFFFL)
    Dim lbFlags As Byte = CByte(liScale)
    If lbNegative Then lbFlags = lbFlags Or CByte(&H20)
    If liHigh <> 0 Then lbFlags = lbFlags Or CByte(&H40)
    poWriter.Write(lbFlags)
    Write7BitULong(poWriter, llLow)
    If liHigh <> 0 Then Write7BitULong(poWriter, liHigh)
  End Sub

  Public Shared Function Read7BitDecimal(ByVal poReader As BinaryReader) As Decimal
    Dim lbFlags As Byte = poReader.ReadByte
    Dim llLow As ULong = Read7BitULong(poReader)
    Dim liHigh As UInteger = 0
    If (lbFlags And &H40) <> 0 Then liHigh = CUInt(Read7BitULong(poReader))
    Return New Decimal(CInt(CLng(llLow And &HFFFFFFFFUL) - If((llLow And &H80000000UL) <> 0, &H100000000L, 0L)),
                       CInt(CLng(llLow >> 32) - If(((llLow >> 32) And &H80000000UL) <> 0, &H100000000L, 0L)),
                       CInt(CLng(liHigh) - If((liHigh And &H80000000UI) <> 0, &H100000000L, 0L)),
                       (lbFlags And &H20) <> 0, CByte(lbFlags And &H1F))
  End Function

  ''' <summary>
  ''' A nullable decimal: a Boolean (has value) then the decimal.
  ''' </summary>
  Public Shared Sub Write7BitDecimalN(ByVal poWriter As BinaryWriter, ByVal pdValue As Decimal?)
    poWriter.Write(pdValue.HasValue)
    If pdValue.HasValue Then Write7BitDecimal(poWriter, pdValue.Value)
  End Sub

  Public Shared Function Read7BitDecimalN(ByVal poReader As BinaryReader) As Decimal?
    If poReader.ReadBoolean Then Return Read7BitDecimal(poReader)
    Return Nothing
  End Function

  ''' <summary>
  ''' A date and time as its ticks (7-bit) then its Kind (one byte).
  ''' </summary>
  Public Shared Sub Write7BitDatetime(ByVal poWriter As BinaryWriter, ByVal pdValue As DateTime)
    Write7BitULong(poWriter, CULng(pdValue.Ticks))
    poWriter.Write(CByte(pdValue.Kind))
  End Sub

  Public Shared Function Read7BitDatetime(ByVal poReader As BinaryReader) As DateTime
    Dim llTicks As Long = CLng(Read7BitULong(poReader))
    Dim lenKind As DateTimeKind = CType(poReader.ReadByte, DateTimeKind)
    Return New DateTime(llTicks, lenKind)
  End Function

  Public Shared Sub WriteStringDictionary(ByVal poWriter As BinaryWriter, ByVal poValue As Dictionary(Of String, String))
    If poValue Is Nothing Then
      Write7BitInt(poWriter, 0)
      Exit Sub
    End If
    Write7BitInt(poWriter, poValue.Count)
    For Each kvp As KeyValuePair(Of String, String) In poValue
      WriteShortString(poWriter, kvp.Key)
      WriteShortString(poWriter, kvp.Value)
    Next
  End Sub

  Public Shared Function ReadStringDictionary(ByVal poReader As BinaryReader) As Dictionary(Of String, String)
    Dim liCount As Integer = Read7BitInt(poReader)
    Dim loResult As New Dictionary(Of String, String)
    For i As Integer = 1 To liCount
      Dim lsKey As String = ReadShortString(poReader)
      loResult(lsKey) = ReadShortString(poReader)
    Next
    Return loResult
  End Function

  ''' <summary>
  ''' A nested message: Int16 type, Int16 version, Int32 length, bytes. Nothing goes as type -1.
  ''' </summary>
  Public Shared Sub WriteMessage(ByVal poWriter As BinaryWriter, ByVal poMessage As Message)
    If poMessage Is Nothing Then
      poWriter.Write(CShort(-1))
      Exit Sub
    End If
    Dim lbData() As Byte = poMessage.Bytes
    poWriter.Write(CShort(poMessage.MessageType))
    poWriter.Write(poMessage.MessageVersion)
    poWriter.Write(lbData.Length)
    poWriter.Write(lbData)
  End Sub

  Public Shared Function ReadMessage(ByVal poReader As BinaryReader) As Message
    Dim liType As Short = poReader.ReadInt16
    If liType = -1 Then Return Nothing
    Dim liVersion As Short = poReader.ReadInt16
    Dim liLength As Integer = poReader.ReadInt32
    Dim lbData() As Byte = poReader.ReadBytes(liLength)
    Return GetMessageFromMessageType(liType, liVersion, lbData)
  End Function

  Public Shared Sub Write7BitIntN(ByVal poWriter As BinaryWriter, ByVal piValue As Integer?)
    poWriter.Write(piValue.HasValue)
    If piValue.HasValue Then Write7BitInt(poWriter, piValue.Value)
  End Sub

  Public Shared Function Read7BitIntN(ByVal poReader As BinaryReader) As Integer?
    If poReader.ReadBoolean Then Return Read7BitInt(poReader)
    Return Nothing
  End Function

  Public Shared Sub WriteDatetimeN(ByVal poWriter As BinaryWriter, ByVal pdValue As Date?)
    poWriter.Write(pdValue.HasValue)
    If pdValue.HasValue Then Write7BitDatetime(poWriter, pdValue.Value)
  End Sub

  Public Shared Function ReadDatetimeN(ByVal poReader As BinaryReader) As Date?
    If poReader.ReadBoolean Then Return Read7BitDatetime(poReader)
    Return Nothing
  End Function

  Public Shared Sub WriteIntArray(ByVal poWriter As BinaryWriter, ByVal piValue() As Integer)
    If piValue Is Nothing Then piValue = New Integer() {}
    Write7BitInt(poWriter, piValue.Length)
    For Each liItem As Integer In piValue
      Write7BitInt(poWriter, liItem)
    Next
  End Sub

  Public Shared Function ReadIntArray(ByVal poReader As BinaryReader) As Integer()
    Dim liResult(Read7BitInt(poReader) - 1) As Integer
    For i As Integer = 0 To liResult.Length - 1
      liResult(i) = Read7BitInt(poReader)
    Next
    Return liResult
  End Function

  Public Shared Sub WriteByteArray(ByVal poWriter As BinaryWriter, ByVal pbValue() As Byte)
    If pbValue Is Nothing Then pbValue = New Byte() {}
    Write7BitInt(poWriter, pbValue.Length)
    poWriter.Write(pbValue)
  End Sub

  Public Shared Function ReadByteArray(ByVal poReader As BinaryReader) As Byte()
    Return poReader.ReadBytes(Read7BitInt(poReader))
  End Function

  Public Shared Sub WriteStringList(ByVal poWriter As BinaryWriter, ByVal poValue As IList(Of String))
    If poValue Is Nothing Then
      Write7BitInt(poWriter, 0)
      Exit Sub
    End If
    Write7BitInt(poWriter, poValue.Count)
    For Each lsItem As String In poValue
      WriteShortString(poWriter, lsItem)
    Next
  End Sub

  Public Shared Function ReadStringList(ByVal poReader As BinaryReader) As List(Of String)
    Dim loResult As New List(Of String)
    Dim liCount As Integer = Read7BitInt(poReader)
    For i As Integer = 1 To liCount
      loResult.Add(ReadShortString(poReader))
    Next
    Return loResult
  End Function

  ''' <summary>
  ''' Adds an XML fragment (a nested message's ToXML) as children of poNode.
  ''' </summary>
  Public Shared Sub AppendXML(ByVal poNode As XmlNode, ByVal psXML As String)
    If String.IsNullOrEmpty(psXML) Then Exit Sub
    Dim loFragment As XmlDocumentFragment = poNode.OwnerDocument.CreateDocumentFragment
    loFragment.InnerXml = psXML
    poNode.AppendChild(loFragment)
  End Sub

  Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal poValue As Object)
    XMLUtil.SaveAttribute(poNode, psName, poValue)
  End Sub

  Public Shared Sub SaveAttribute(ByVal poNode As XmlNode, ByVal psName As String, ByVal poValue As Object, ByVal pbAlwaysAdd As Boolean)
    XMLUtil.SaveAttribute(poNode, psName, poValue, pbAlwaysAdd)
  End Sub

#End Region

End Class

''' <summary>
''' Values a receiver attaches to a message, by key.
''' </summary>
Public Class MessageTagData
  Private ReadOnly moValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

  Public Property Tag(ByVal psKey As String) As Object
    Get
      SyncLock moValues
        Dim loValue As Object = Nothing
        If moValues.TryGetValue(psKey, loValue) Then Return loValue
        Return Nothing
      End SyncLock
    End Get
    Set(ByVal value As Object)
      SyncLock moValues
        moValues(psKey) = value
      End SyncLock
    End Set
  End Property

  Public Sub CopyFrom(ByVal poOther As MessageTagData)
    SyncLock poOther.moValues
      For Each kvp As KeyValuePair(Of String, Object) In poOther.moValues
        Tag(kvp.Key) = kvp.Value
      Next
    End SyncLock
  End Sub
End Class
