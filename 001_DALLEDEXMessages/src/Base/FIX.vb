Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml

''' <summary>
''' ASCII control characters used in exchange protocols.
''' </summary>
Public Module ASCIIControlCharConstants
  ''' <summary>The FIX field separator.</summary>
  Public ReadOnly SOH As String = ChrW(1)
End Module

''' <summary>
''' FIX helpers: the dialects (sent as the message version), the FIX MsgType of each FIX message
''' type, the checksum, and zlib compression.
''' </summary>
Public Class FIXUtil

  ''' <summary>
  ''' The FIX dialect of a message (its MessageVersion).
  ''' </summary>
  Public Enum FixMessageVersion As Short
    ''' <summary>
    ''' These numbers travel as the message version, so each value names one dialect on both ends.
    ''' </summary>
    None = 0
    T4 = 1
    CME = 2
    ICE = 3
    CBOE = 4
    CFEBats = 5
    EuronextOptiq = 6
    Fidessa = 7
    Kalshi = 8
    LME = 9
    LiffeUTP = 10
    MIAX = 11
    NADEX = 12
  End Enum

  ''' <summary>
  ''' The FIX MsgType (tag 35) of a FIX message type; "" for any other type.
  ''' </summary>
  Public Shared Function MsgTypeToFIX(ByVal penType As MessageType) As String
    Select Case penType
      Case MessageType.FIXLogin : Return "A"
      Case MessageType.FIXNewOrder : Return "D"
      Case MessageType.FixMassQuote : Return "i"
      Case MessageType.FIXMarketDataSnapshotFullRefresh : Return "W"
      Case MessageType.FIXMarketDataIncrementalRefresh : Return "X"
      Case MessageType.FIXUserRequest : Return "BE"
      Case MessageType.FIXMarketSettlement : Return "UMS"
      Case Else : Return ""
    End Select
  End Function

  ''' <summary>
  ''' The FIX checksum (tag 10): the sum of the characters modulo 256, three digits.
  ''' </summary>
  Public Shared Function CalcChecksum(ByVal psText As String) As String
    ' Each character counts only its low byte. For example, "A" plus SOH is 65 + 1 = 66, which
    ' gives "066".
    Dim liSum As Integer = 0
    For Each lcChar As Char In psText
      liSum += AscW(lcChar) And &HFF
    Next
    ' The "000" format pads to three digits, so a sum of 263 gives 263 mod 256 = 7, written "007".
    Return (liSum Mod 256).ToString("000")
  End Function

  ''' <summary>
  ''' Zlib (RFC 1950) data: a two-byte header, deflate data, an Adler-32 trailer.
  ''' </summary>
  Public Class APICompression

    ''' <summary>
    ''' Compresses or decompresses. With pbZlibHeader the data carries (or is given) the zlib
    ''' header and trailer; without, it is raw deflate. pdRatio returns the size out over the
    ''' size in.
    ''' </summary>
    Public Function CompressionZlib(ByVal pbData() As Byte, ByVal penMode As CompressionMode, ByRef pdRatio As Double, ByVal pbZlibHeader As Boolean) As Byte()
      Dim lbResult() As Byte
      If penMode = CompressionMode.Decompress Then
        ' With a header, the two zlib header bytes are skipped and DeflateStream reads from there.
        ' DeflateStream stops at the final deflate block, so the four Adler-32 bytes after it are
        ' not read. Data shorter than 2 bytes is read from offset 0.
        Dim liStart As Integer = If(pbZlibHeader AndAlso pbData.Length >= 2, 2, 0)
        Using loInput As New MemoryStream(pbData, liStart, pbData.Length - liStart)
          Using loZip As New DeflateStream(loInput, CompressionMode.Decompress)
            Using loOutput As New MemoryStream
              loZip.CopyTo(loOutput)
              lbResult = loOutput.ToArray
            End Using
          End Using
        End Using
      Else
        Using loOutput As New MemoryStream
          If pbZlibHeader Then
            ' 78 9C is the common zlib header: deflate with a 32K window and the default level.
            ' 0x789C = 30876 = 31 × 996, which satisfies the header check rule.
            loOutput.WriteByte(&H78)
            loOutput.WriteByte(&H9C)
          End If
          ' leaveOpen is True so the trailer can be written after the DeflateStream is disposed.
          ' Disposing it writes the final block first.
          Using loZip As New DeflateStream(loOutput, CompressionMode.Compress, True)
            loZip.Write(pbData, 0, pbData.Length)
          End Using
          If pbZlibHeader Then
            ' The trailer is the Adler-32 of the uncompressed input, most significant byte first.
            Dim liAdler As UInteger = Adler32(pbData)
            loOutput.WriteByte(CByte((liAdler >> 24) And &HFF))
            loOutput.WriteByte(CByte((liAdler >> 16) And &HFF))
            loOutput.WriteByte(CByte((liAdler >> 8) And &HFF))
            loOutput.WriteByte(CByte(liAdler And &HFF))
          End If
          lbResult = loOutput.ToArray
        End Using
      End If
      ' For example, 1000 bytes in and 250 bytes out give 0.25. Empty input gives 0 instead of
      ' dividing by zero.
      pdRatio = If(pbData.Length = 0, 0.0R, lbResult.Length / CDbl(pbData.Length))
      Return lbResult
    End Function

    Private Shared Function Adler32(ByVal pbData() As Byte) As UInteger
      ' a starts at 1 and b at 0, both kept modulo 65521. For the single byte 65, a = 66 and b =
      ' 66, so the result is 0x00420042. Empty input gives 1. Both sums stay below 65521 + 255, so
      ' UInteger cannot overflow.
      Dim a As UInteger = 1, b As UInteger = 0
      For Each lbByte As Byte In pbData
        a = (a + lbByte) Mod 65521UI
        b = (b + a) Mod 65521UI
      Next
      Return (b << 16) Or a
    End Function
  End Class

End Class

''' <summary>
''' A repeating group of a FIX message. Values arrive tag by tag: the group's first tag starts a
''' new entry, the others fill the current one.
''' </summary>
Public Class GroupList(Of T As New)
  Inherits List(Of T)

  ''' <summary>
  ''' Fixed by the first tag passed to GetActive while the list is empty. It is set again whenever
  ''' the list is empty.
  ''' </summary>
  Private miFirstTag As Integer = -1

  ''' <summary>
  ''' For example, the tags 279, 269, 279 start an entry, fill it, then start a second entry. A tag
  ''' seen before any entry exists still creates the first entry.
  ''' </summary>
  Public Function GetActive(ByVal piTag As Integer) As T
    If Count = 0 Then miFirstTag = piTag
    If Count = 0 OrElse piTag = miFirstTag Then Add(New T)
    Return Me(Count - 1)
  End Function
End Class

''' <summary>
''' Base of the FIX group entries: their XML form lists their non-empty string fields.
''' </summary>
Public MustInherit Class FIXGroupItem
  Public Sub AddMessageXML(ByVal poParent As XmlNode)
    Dim loNode As XmlNode = poParent.OwnerDocument.CreateElement(Me.GetType.Name)
    poParent.AppendChild(loNode)
    For Each loField As Reflection.FieldInfo In Me.GetType.GetFields
      Dim loValue As Object = loField.GetValue(Me)
      ' Fields are read by reflection, and Nothing or empty values get no attribute. Attribute
      ' order follows GetFields, which .NET does not promise to be declaration order.
      If loValue IsNot Nothing AndAlso CStr(loValue) <> "" Then XMLUtil.SaveAttribute(loNode, loField.Name, loValue)
    Next
  End Sub
End Class

Public Class FIXParty
  Inherits FIXGroupItem
  Public PartyID As String = ""               ' 448
  Public PartyIDSource As String = ""         ' 447
  Public PartyRole As String = ""             ' 452
  Public PartyRoleQualifier As String = ""    ' 2376
  Public LongQty As String = ""               ' 704
  Public ShortQty As String = ""              ' 705
End Class

Public Class FIXOrderAttribute
  Inherits FIXGroupItem
  Public OrderAttributeType As String = ""    ' 2594
  Public OrderAttributeValue As String = ""   ' 2595
End Class

Public Class FIXMiscFees
  Inherits FIXGroupItem
  Public MiscFeeAmt As String = ""            ' 137
  Public MiscFeeCurr As String = ""           ' 138
  Public MiscFeeType As String = ""           ' 139
  Public MiscFeeBasis As String = ""          ' 891
End Class

Public Class FIXCollateralChanges
  Inherits FIXGroupItem
  Public CollateralAmountChange As String = ""  ' 1704
  Public CollateralAmountType As String = ""    ' 1705
End Class

Public Class FIXSide
  Inherits FIXGroupItem
  Public Side As String = ""
  Public Account As String = ""
  Public AccountCode As String = ""
  Public ClearingInstruction As String = ""
  Public LPRole As String = ""
  Public LongClientID As String = ""
  Public OrderCapacity As String = ""
  Public PostingAction As String = ""
  Public TechnicalOrdType As String = ""
  Public Text As String = ""
End Class

Public Class FIXInstrumentLeg
  Inherits FIXGroupItem
  Public PromptType As String = ""
  Public MaturityRollingPrompt As String = ""
  Public MaturityAveragePrompt As String = ""
  Public MaturityDate As String = ""
End Class

Public Class FIXAlloc
  Inherits FIXGroupItem
  Public AllocAccount As String = ""          ' 79
  Public AllocHandlInst As String = ""
  Public AllocQty As String = ""              ' 80
  Public GiveUpClearingFirm As String = ""
End Class

''' <summary>
''' Base of every FIX message: the body is FIX text, "tag=value" fields each ended by SOH, after
''' the MsgType (the connection writes 8, 9, 35 and 10 around it).
''' </summary>
Public MustInherit Class MsgFIXRoot
  Inherits Message

  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory)
    MyBase.New(penType, penCategory)
  End Sub

  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(penType, penCategory, piMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Parses the fields in order; a tag ParseTag does not take is kept in UnknownTags.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    ' The list is replaced on every parse, so it holds only the fields of the latest body.
    UnknownTags = New List(Of KeyValuePair(Of Integer, String))
    ' Splitting on SOH leaves an empty last field after the final separator. IndexOf gives -1 for
    ' it, so it is skipped, and so is a field like "=x" that starts with '='. Only the first '='
    ' splits, so "58=a=b" gives tag 58 and value "a=b". A non-numeric tag is dropped and is not
    ' kept in UnknownTags.
    For Each lsField As String In Encoding.ASCII.GetString(pbData).Split(ChrW(1))
      Dim liEquals As Integer = lsField.IndexOf("="c)
      If liEquals <= 0 Then Continue For
      Dim liTag As Integer
      If Not Integer.TryParse(lsField.Substring(0, liEquals), liTag) Then Continue For
      Dim lsValue As String = lsField.Substring(liEquals + 1)
      If Not ParseTag(liTag, lsValue) Then UnknownTags.Add(New KeyValuePair(Of Integer, String)(liTag, lsValue))
    Next
  End Sub

  ''' <summary>
  ''' The fields of the last parse that no ParseTag took.
  ''' </summary>
  Public UnknownTags As New List(Of KeyValuePair(Of Integer, String))

  ''' <summary>
  ''' At this level no tag is taken. Subclasses try MyBase.ParseTag first and then their own tags.
  ''' </summary>
  Protected Overridable Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
    Return False
  End Function

  ''' <summary>
  ''' Appends "tag=value" and SOH; an empty value is left out unless the field is required.
  ''' </summary>
  Protected Shared Sub AddTag(ByVal poSB As StringBuilder, ByVal psTag As String, ByVal poValue As Object, Optional ByVal pbRequired As Boolean = False)
    ' Invariant culture keeps decimals as "1.5" whatever the machine's locale. A Nothing value,
    ' including an empty Nullable, becomes "", so it is left out unless pbRequired, in which case
    ' "tag=" is written.
    Dim lsValue As String = If(poValue Is Nothing, "", Convert.ToString(poValue, Globalization.CultureInfo.InvariantCulture))
    If lsValue = "" AndAlso Not pbRequired Then Exit Sub
    poSB.Append(psTag).Append("="c).Append(lsValue).Append(ChrW(1))
  End Sub

End Class

''' <summary>
''' FIX message with the standard header fields.
''' </summary>
Public MustInherit Class MsgFIXBase
  Inherits MsgFIXRoot

  Public SenderCompID As String         ' 49
  Public TargetCompID As String         ' 56
  Public SenderSubID As String          ' 50
  Public TargetSubID As String          ' 57
  Public SenderLocationID As String     ' 142
  Public MsgSeqNum As String            ' 34
  Public SendingTime As String          ' 52
  Public PossDupFlag As String          ' 43
  Public PossResend As String           ' 97
  ''' <summary>Set by the messages that are sent in fragments (tag 893).</summary>
  Public LastFragment As String

  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory)
    MyBase.New(penType, penCategory)
  End Sub

  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(penType, penCategory, piMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Subclasses call this from their InitMessageData so the header fields start as "" rather than
  ''' Nothing.
  ''' </summary>
  Protected Sub BaseInitMessageData()
    SenderCompID = ""
    TargetCompID = ""
    SenderSubID = ""
    TargetSubID = ""
    SenderLocationID = ""
    MsgSeqNum = ""
    SendingTime = ""
    PossDupFlag = ""
    PossResend = ""
    LastFragment = ""
  End Sub

  ''' <summary>
  ''' The header fields that are set, as FIX text.
  ''' </summary>
  Protected Function BaseBuildMessage() As String
    ' Writes the header tags in this order, skipping empty ones. PossResend (97) and LastFragment
    ' are not written here.
    Dim loSB As New StringBuilder
    AddTag(loSB, "49", SenderCompID)
    AddTag(loSB, "56", TargetCompID)
    AddTag(loSB, "50", SenderSubID)
    AddTag(loSB, "57", TargetSubID)
    AddTag(loSB, "142", SenderLocationID)
    AddTag(loSB, "34", MsgSeqNum)
    AddTag(loSB, "52", SendingTime)
    AddTag(loSB, "43", PossDupFlag)
    Return loSB.ToString
  End Function

  ''' <summary>
  ''' Returns True only for the header tags it stores. Tag 97 is read here even though
  ''' BaseBuildMessage does not write it.
  ''' </summary>
  Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
    Select Case piTag
      Case 49 : SenderCompID = psValue
      Case 56 : TargetCompID = psValue
      Case 50 : SenderSubID = psValue
      Case 57 : TargetSubID = psValue
      Case 142 : SenderLocationID = psValue
      Case 34 : MsgSeqNum = psValue
      Case 52 : SendingTime = psValue
      Case 43 : PossDupFlag = psValue
      Case 97 : PossResend = psValue
      Case Else : Return False
    End Select
    Return True
  End Function

  Protected Sub SaveBaseAttributes(ByVal poNode As XmlNode)
    XMLUtil.SaveAttribute(poNode, "SenderCompID", SenderCompID, False)
    XMLUtil.SaveAttribute(poNode, "TargetCompID", TargetCompID, False)
    XMLUtil.SaveAttribute(poNode, "SenderSubID", SenderSubID, False)
    XMLUtil.SaveAttribute(poNode, "TargetSubID", TargetSubID, False)
    XMLUtil.SaveAttribute(poNode, "MsgSeqNum", MsgSeqNum, False)
    XMLUtil.SaveAttribute(poNode, "SendingTime", SendingTime, False)
    XMLUtil.SaveAttribute(poNode, "PossDupFlag", PossDupFlag, False)
  End Sub

End Class

''' <summary>
''' FIX Logon (35=A).
''' </summary>
Public Class MsgFIXLogin
  Inherits MsgFIXBase

  Public EncryptMethod As String        ' 98
  Public HeartBtInt As String           ' 108
  Public ResetSeqNumFlag As String      ' 141
  Public Username As String             ' 553
  Public Password As String             ' 554
  Public NewPassword As String          ' 925
  Public RawData As String              ' 96 (length in 95)

  Public Sub New()
    MyBase.New(MessageType.FIXLogin, MessageCategory.Misc)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.FIXLogin, MessageCategory.Misc, piMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
    EncryptMethod = ""
    HeartBtInt = ""
    ResetSeqNumFlag = ""
    Username = ""
    Password = ""
    NewPassword = ""
    RawData = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loSB As New StringBuilder(BaseBuildMessage())
    AddTag(loSB, "98", EncryptMethod)
    AddTag(loSB, "108", HeartBtInt)
    AddTag(loSB, "141", ResetSeqNumFlag)
    ' Tag 95 carries RawData's length in characters and must come right before 96. For example,
    ' RawData "abc" gives 95=3 and then 96=abc.
    If RawData <> "" Then
      AddTag(loSB, "95", RawData.Length)
      AddTag(loSB, "96", RawData)
    End If
    AddTag(loSB, "553", Username)
    AddTag(loSB, "554", Password)
    AddTag(loSB, "925", NewPassword)
    Return Encoding.ASCII.GetBytes(loSB.ToString)
  End Function

  Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
    If MyBase.ParseTag(piTag, psValue) Then Return True
    Select Case piTag
      Case 98 : EncryptMethod = psValue
      Case 108 : HeartBtInt = psValue
      Case 141 : ResetSeqNumFlag = psValue
      ' The received length is not kept. BuildMessageBytes computes it again from RawData.
      Case 95
      Case 96 : RawData = psValue
      Case 553 : Username = psValue
      Case 554 : Password = psValue
      Case 925 : NewPassword = psValue
      Case Else : Return False
    End Select
    Return True
  End Function

  ''' <summary>
  ''' The bytes with the password, new password and raw data hidden.
  ''' </summary>
  Public Overrides Function GetScrubbedBytes(ByVal pbData() As Byte) As Byte()
    ' These checks use this instance's fields, and when all three are empty the input array comes
    ' back unchanged. Otherwise pbData is parsed into a separate copy and the set values are
    ' masked as "***".
    If Password = "" AndAlso NewPassword = "" AndAlso RawData = "" Then Return pbData
    Dim loCopy As New MsgFIXLogin(MessageVersion, pbData)
    If loCopy.Password <> "" Then loCopy.Password = "***"
    If loCopy.NewPassword <> "" Then loCopy.NewPassword = "***"
    If loCopy.RawData <> "" Then loCopy.RawData = "***"
    loCopy.Unprepared()
    Return loCopy.Bytes
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim loDoc As New XmlDocument
    Dim loRoot As XmlNode = loDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    loDoc.AppendChild(loRoot)
    SaveBaseAttributes(loRoot)
    XMLUtil.SaveAttribute(loRoot, "HeartBtInt", HeartBtInt, False)
    XMLUtil.SaveAttribute(loRoot, "Username", Username, False)
    ' A set password is logged only as "***". The new password and raw data are not logged.
    XMLUtil.SaveAttribute(loRoot, "Password", If(Password = "", "", "***"), False)
    Return loRoot.OuterXml
  End Function
End Class

''' <summary>
''' CME MDP 3 incremental market data (35=X) in FIX form: a group of book and trade entries.
''' </summary>
Public Class MsgFIXMarketDataIncremental_CMEMDP3
  Inherits MsgFIXBase

  Public TransactTime As String         ' 60
  Public MatchEventIndicator As String  ' 5799
  ''' <summary>
  ''' Parsing fills entries through GetActive, so tag 279, the first tag of each entry, starts a new
  ''' entry.
  ''' </summary>
  Public MDEntries As GroupList(Of MDEntry)

  Public Class MDEntry
    Inherits FIXGroupItem
    Public MDUpdateAction As Integer?   ' 279
    Public MDEntryType As String = ""   ' 269
    Public SecurityID As Long?          ' 48
    Public RptSeq As Long?              ' 83
    Public MDPriceLevel As Integer?     ' 1023
    Public MDEntryPx As Decimal?        ' 270
    Public MDEntrySize As Long?         ' 271
    Public NumberOfOrders As Integer?   ' 346
  End Class

  Public Sub New()
    MyBase.New(MessageType.FIXMarketDataIncrementalRefresh_CME, MessageCategory.Depth)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.FIXMarketDataIncrementalRefresh_CME, MessageCategory.Depth, piMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
    TransactTime = ""
    MatchEventIndicator = ""
    MDEntries = New GroupList(Of MDEntry)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loSB As New StringBuilder(BaseBuildMessage())
    AddTag(loSB, "60", TransactTime)
    AddTag(loSB, "5799", MatchEventIndicator)
    ' The count (268) is required, so an empty group still writes 268=0. Tag 279 is written first
    ' in every entry so that a parse of these bytes takes 279 as the group's first tag.
    AddTag(loSB, "268", MDEntries.Count, True)
    For Each loEntry As MDEntry In MDEntries
      AddTag(loSB, "279", loEntry.MDUpdateAction, True)
      AddTag(loSB, "269", loEntry.MDEntryType)
      AddTag(loSB, "48", loEntry.SecurityID)
      AddTag(loSB, "83", loEntry.RptSeq)
      AddTag(loSB, "270", loEntry.MDEntryPx)
      AddTag(loSB, "271", loEntry.MDEntrySize)
      AddTag(loSB, "346", loEntry.NumberOfOrders)
      ' Tag 1023 comes last in each entry. Only 279's place as the first tag matters to the parse.
      AddTag(loSB, "1023", loEntry.MDPriceLevel)
    Next
    Return Encoding.ASCII.GetBytes(loSB.ToString)
  End Function

  Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
    If MyBase.ParseTag(piTag, psValue) Then Return True
    ' Invariant culture reads "2150.25" as a decimal on any locale. A malformed number makes Parse
    ' throw out of ParseMessageBytes.
    Dim ic As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
    Select Case piTag
      Case 60 : TransactTime = psValue
      Case 5799 : MatchEventIndicator = psValue
      ' The count is ignored. The number of entries follows from how many times tag 279 arrives.
      Case 268
      Case 279 : MDEntries.GetActive(piTag).MDUpdateAction = Integer.Parse(psValue, ic)
      Case 269 : MDEntries.GetActive(piTag).MDEntryType = psValue
      Case 48 : MDEntries.GetActive(piTag).SecurityID = Long.Parse(psValue, ic)
      Case 83 : MDEntries.GetActive(piTag).RptSeq = Long.Parse(psValue, ic)
      Case 270 : MDEntries.GetActive(piTag).MDEntryPx = Decimal.Parse(psValue, ic)
      Case 271 : MDEntries.GetActive(piTag).MDEntrySize = Long.Parse(psValue, ic)
      Case 346 : MDEntries.GetActive(piTag).NumberOfOrders = Integer.Parse(psValue, ic)
      Case 1023 : MDEntries.GetActive(piTag).MDPriceLevel = Integer.Parse(psValue, ic)
      Case Else : Return False
    End Select
    Return True
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim loDoc As New XmlDocument
    Dim loRoot As XmlNode = loDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    loDoc.AppendChild(loRoot)
    SaveBaseAttributes(loRoot)
    XMLUtil.SaveAttribute(loRoot, "TransactTime", TransactTime, False)
    For Each loEntry As MDEntry In MDEntries
      Dim loNode As XmlNode = loDoc.CreateElement("MDEntry")
      loRoot.AppendChild(loNode)
      For Each loField As Reflection.FieldInfo In GetType(MDEntry).GetFields
        Dim loValue As Object = loField.GetValue(loEntry)
        ' Null numeric fields get no attribute, but an empty MDEntryType is still written as an
        ' empty attribute.
        If loValue IsNot Nothing Then XMLUtil.SaveAttribute(loNode, loField.Name, Convert.ToString(loValue, Globalization.CultureInfo.InvariantCulture))
      Next
    Next
    Return loRoot.OuterXml
  End Function
End Class
