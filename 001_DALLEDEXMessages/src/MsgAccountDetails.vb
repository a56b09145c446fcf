''' <summary>
''' Holds one account's settings and risk limits as a versioned AccountDetails message in the
''' Account category, and converts it to and from a binary payload and an XML element.
''' BuildMessageBytes always writes the version 33 layout. ParseMessageBytes reads the fields back
''' in the same order, reading each later group only if the payload's declared version includes it
''' and filling defaults for the rest. New fields must therefore be appended at the end of both
''' methods together, with the version constant raised by one. Assign merges an incoming message
''' with the stored one, and the incoming EditMargin flag decides which side wins.
''' </summary>
Public Class MsgAccountDetails
  Inherits Message

  Public AccountID As String
  Public Account As String
  Public AccountName As String
  Public Enabled As AccountEnabled
  Public Deleted As Boolean
  Public MaxClipSize As Integer
  Public PreTradeDisabled As Boolean
  Public PositionRollover As Boolean
  Public OptionsSettlement As Boolean
  Public PLRollover As Boolean
  Public FirmID As String
  Public MinBalance As Double
  Public WarningThresholdMinNetEquity As Double
  Public MarginPC As Integer
  Public OvernightMarginPC As Integer
  Public LossLimit As Double
  Public LossLimitPC As Integer
  Public MaxPosition As Integer
  Public OrderRouting As Boolean
  Public ActiveTimeStart As String
  Public ActiveTimeStop As String
  Public StrategyMaxClipSize As Integer
  Public StrategyMaxPosition As Integer
  Public WarningThresholdPL As Integer
  Public WarningThresholdLossLimit As Integer
  Public WarningThresholdMargin As Integer
  Public Firm As String
  Public ParentFirmID As String
  Public TotalPitTrades As Integer
  Public StrategyTotalPitTrades As Integer
  Public Mode As AccountMode
  Public RiskDebug As RiskDebugType
  Public MaxContractMargin As Double
  Public BlockExpiring As Integer
  Public BlockExpiringOptions As Integer
  Public MaxAccountPosition As Integer
  Public EditMargin As Boolean
  Public UsePLForMargin As Boolean
  Public UsePremiumForMargin As Boolean
  Public BlockPremium As Boolean
  Public DayLossLimit As Double
  Public DayLossLimitPC As Integer
  Public Fees As CommissionAndFees
  Public Commission As Double
  Public CommissionAndFeeCredit As Decimal
  Public CommissionAndFeeCreditExpiryDate As DateTime
  Public DisplayName As String
  Public RiskAlerts As Boolean
  Public EMail As String
  Public WideMarket As Integer
  Public MaxContractDayMargin As Double
  Public TradeImport As Boolean
  Public MarginType As AccountMarginType
  Public RiskDetails As String
  Public PriceBanding As Integer
  Public MaxDelta As Decimal
  Public MaxWorkingLongDelta As Decimal
  Public MaxWorkingShortDelta As Decimal
  Public Delayed As Boolean
  Public GroupName As String
  Public PropFirmRulesJSON As String
  Public PropFirmStartingBalance As Decimal

  ''' <summary>
  ''' Highest payload version this class writes. The parameterless constructor stamps it on outgoing
  ''' messages, and the parsing constructor passes it alongside the received version. Raising it
  ''' means appending the new field to BuildMessageBytes and adding a matching 'If MessageVersion
  ''' &gt; 33' block at the end of ParseMessageBytes.
  ''' </summary>
  Const mciMessageVersion As Short = 33

  ''' <summary>
  ''' Builds an outgoing message stamped with the current version, so the full layout
  ''' BuildMessageBytes writes matches the version it declares.
  ''' </summary>
  Public Sub New()
    MyBase.New(MessageType.AccountDetails, MessageCategory.Account, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' Builds a message from a received payload. piMessageVersion is the version that payload was
  ''' written with, and ParseMessageBytes compares against it to decide how many field groups to
  ''' read.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.AccountDetails, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  ''' <summary>
  ''' Starts the string fields listed here at an empty string, and the credit expiry at
  ''' DateTime.MaxValue, the same value ParseMessageBytes uses when a payload predates that field.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    AccountID = ""
    Account = ""
    AccountName = ""
    FirmID = ""
    ActiveTimeStart = ""
    ActiveTimeStop = ""
    Firm = ""
    ParentFirmID = ""
    DisplayName = ""
    EMail = ""
    RiskDetails = ""
    GroupName = ""
    CommissionAndFeeCreditExpiryDate = DateTime.MaxValue
  End Sub

  ''' <summary>
  ''' Serializes every field in version 33 order with a UTF-8 BinaryWriter. The sequence of writes
  ''' is the wire contract: each write must line up with the read at the same position in
  ''' ParseMessageBytes, and reordering or removing one shifts every later field for the receiver.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim lmsTemp As New System.IO.MemoryStream
    Dim lbiWriter As New System.IO.BinaryWriter(lmsTemp, System.Text.Encoding.UTF8)

    ' BinaryWriter.Write(String) throws on Nothing, so these string fields go through IfNull with
    ' an empty fallback. Each string is written as a length prefix followed by its UTF-8 bytes.
    lbiWriter.Write(IfNull(AccountID, ""))
    lbiWriter.Write(IfNull(AccountName, ""))
    lbiWriter.Write(IfNull(Account, ""))
    ' The oldest layout stored Enabled as a plain boolean, True only for AccountEnabled.On. The
    ' full enum value is written again as a byte further down, so newer readers can recover states
    ' other than On and Off.
    If Enabled = AccountEnabled.On Then
      lbiWriter.Write(True)
    Else
      lbiWriter.Write(False)
    End If
    lbiWriter.Write(Deleted)
    lbiWriter.Write(MaxClipSize)
    lbiWriter.Write(PreTradeDisabled)
    lbiWriter.Write(PositionRollover)
    lbiWriter.Write(PLRollover)
    lbiWriter.Write(IfNull(FirmID, ""))

    ' Integer fields take four bytes and Double fields eight through BinaryWriter's typed
    ' overloads, and the reader must use the matching ReadInt32 or ReadDouble at the same
    ' position.
    lbiWriter.Write(MinBalance)
    lbiWriter.Write(MarginPC)
    lbiWriter.Write(LossLimit)
    lbiWriter.Write(LossLimitPC)
    lbiWriter.Write(MaxPosition)

    lbiWriter.Write(OvernightMarginPC)
    lbiWriter.Write(OrderRouting)
    lbiWriter.Write(IfNull(ActiveTimeStart, ""))
    lbiWriter.Write(IfNull(ActiveTimeStop, ""))

    lbiWriter.Write(StrategyMaxClipSize)
    lbiWriter.Write(StrategyMaxPosition)

    lbiWriter.Write(WarningThresholdPL)
    lbiWriter.Write(WarningThresholdLossLimit)
    lbiWriter.Write(WarningThresholdMargin)

    lbiWriter.Write(IfNull(Firm, ""))
    lbiWriter.Write(IfNull(ParentFirmID, ""))

    lbiWriter.Write(TotalPitTrades)
    lbiWriter.Write(StrategyTotalPitTrades)

    ' From here on, enums and small counts go through WriteInt at an explicit width. That width
    ' must match the IntSize that ReadInt uses in ParseMessageBytes, or every following field is
    ' misread.
    WriteInt(lbiWriter, CInt(Mode), IntSize.Byte)
    WriteInt(lbiWriter, CInt(RiskDebug), IntSize.Byte)
    ' A boolean slot written as False with no field behind it. ParseMessageBytes reads and
    ' discards it, and it must stay so that MaxContractMargin and everything after it keep their
    ' positions.
    WriteBoolean(lbiWriter, False)

    lbiWriter.Write(MaxContractMargin)
    ' Second copy of Enabled, holding the full enum in one byte. Readers of version 6 and above
    ' let this override the On/Off boolean written near the start.
    WriteInt(lbiWriter, CInt(Enabled), IntSize.Byte)

    WriteInt(lbiWriter, BlockExpiring, IntSize.Short)

    lbiWriter.Write(MaxAccountPosition)
    WriteBoolean(lbiWriter, EditMargin)
    WriteBoolean(lbiWriter, UsePLForMargin)
    WriteBoolean(lbiWriter, RiskAlerts)

    lbiWriter.Write(DayLossLimit)
    WriteInt(lbiWriter, CInt(Fees), IntSize.Byte)
    lbiWriter.Write(Commission)
    lbiWriter.Write(IfNull(DisplayName, ""))
    ' EMail uses WriteShortString rather than BinaryWriter's own string format, so it must be read
    ' back with ReadShortString, not ReadString.
    WriteShortString(lbiWriter, EMail)

    lbiWriter.Write(WideMarket)
    lbiWriter.Write(MaxContractDayMargin)

    WriteBoolean(lbiWriter, TradeImport)
    WriteInt(lbiWriter, CInt(MarginType), IntSize.Byte)
    WriteInt(lbiWriter, BlockExpiringOptions, IntSize.Short)
    lbiWriter.Write(RiskDetails)

    lbiWriter.Write(PriceBanding)
    ' A single zero byte with no field behind it. ParseMessageBytes skips it for version 23 and
    ' above, and it keeps the delta fields that follow aligned.
    WriteInt(lbiWriter, 0, IntSize.Byte)

    ' These decimals use Write7BitDecimal, paired with Read7BitDecimal on parse. Changing the
    ' encoding on either side alone breaks the layout for every later field.
    Write7BitDecimal(lbiWriter, MaxDelta)
    Write7BitDecimal(lbiWriter, MaxWorkingLongDelta)
    Write7BitDecimal(lbiWriter, MaxWorkingShortDelta)

    WriteBoolean(lbiWriter, Delayed)

    ' DayLossLimitPC is an Integer, but it is written with Write7BitInt rather than a fixed four
    ' bytes, so the reader must use Read7BitInt.
    Write7BitInt(lbiWriter, DayLossLimitPC)

    lbiWriter.Write(OptionsSettlement)

    lbiWriter.Write(IfNull(GroupName, ""))
    lbiWriter.Write(UsePremiumForMargin)
    lbiWriter.Write(WarningThresholdMinNetEquity)
    lbiWriter.Write(BlockPremium)

    ' Nothing is sent as an empty string, which ParseMessageBytes turns back into Nothing, so an
    ' unset rule set survives the round trip as Nothing.
    lbiWriter.Write(IfNull(PropFirmRulesJSON, ""))
    Write7BitDecimal(lbiWriter, PropFirmStartingBalance)
    Write7BitDecimal(lbiWriter, CommissionAndFeeCredit)
    ' The expiry date travels as its Ticks count only. The DateTime Kind is not written, so a
    ' parsed value comes back with Kind Unspecified.
    lbiWriter.Write(CommissionAndFeeCreditExpiryDate.Ticks)

    ' ToArray copies only the bytes written, not the stream's spare capacity.
    Return lmsTemp.ToArray

  End Function

  ''' <summary>
  ''' Reads fields in exactly the order BuildMessageBytes writes them. Fields up to ParentFirmID are
  ''' always present, and each later group sits behind 'MessageVersion &gt; n'. Example: a version
  ''' 20 payload passes '&gt; 19' and reads BlockExpiringOptions, then fails '&gt; 20', so
  ''' RiskDetails and all later fields take their defaults and no more bytes are read.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

    Dim lmsTemp As New System.IO.MemoryStream(pbData)
    Dim lbiReader As New System.IO.BinaryReader(lmsTemp, System.Text.Encoding.UTF8)

    ' AccountID and FirmID are upper-cased on read but not on write, so a message that round-trips
    ' through bytes comes back with those two in upper case.
    AccountID = UCase(lbiReader.ReadString)
    AccountName = lbiReader.ReadString
    Account = lbiReader.ReadString
    ' Provisional value from the oldest boolean: True gives On, False gives Off. For version 6 and
    ' above it is replaced by the byte read later.
    If lbiReader.ReadBoolean Then
      Enabled = AccountEnabled.On
    Else
      Enabled = AccountEnabled.Off
    End If
    Deleted = lbiReader.ReadBoolean
    MaxClipSize = lbiReader.ReadInt32
    PreTradeDisabled = lbiReader.ReadBoolean
    PositionRollover = lbiReader.ReadBoolean
    PLRollover = lbiReader.ReadBoolean

    FirmID = UCase(lbiReader.ReadString)

    MinBalance = lbiReader.ReadDouble
    MarginPC = lbiReader.ReadInt32
    LossLimit = lbiReader.ReadDouble
    LossLimitPC = lbiReader.ReadInt32
    MaxPosition = lbiReader.ReadInt32

    OvernightMarginPC = lbiReader.ReadInt32
    OrderRouting = lbiReader.ReadBoolean
    ActiveTimeStart = lbiReader.ReadString
    ActiveTimeStop = lbiReader.ReadString

    StrategyMaxClipSize = lbiReader.ReadInt32
    StrategyMaxPosition = lbiReader.ReadInt32

    WarningThresholdPL = lbiReader.ReadInt32
    WarningThresholdLossLimit = lbiReader.ReadInt32
    WarningThresholdMargin = lbiReader.ReadInt32

    Firm = lbiReader.ReadString
    ParentFirmID = lbiReader.ReadString

    ' Version 1 payloads end here. With no Else on this block, TotalPitTrades and
    ' StrategyTotalPitTrades keep whatever value they already held.
    If MessageVersion > 1 Then
      TotalPitTrades = lbiReader.ReadInt32
      StrategyTotalPitTrades = lbiReader.ReadInt32
    End If

    If MessageVersion > 2 Then
      Mode = CType(ReadInt(lbiReader, IntSize.Byte), AccountMode)
    Else
      Mode = AccountMode.Unknown
    End If

    If MessageVersion > 3 Then
      RiskDebug = ReadInt(lbiReader, IntSize.Byte)
    Else
      RiskDebug = RiskDebugType.Unknown
    End If

    If MessageVersion > 4 Then
      ' Consumes the placeholder boolean written before MaxContractMargin and ignores its value.
      ReadBoolean(lbiReader)
      MaxContractMargin = lbiReader.ReadDouble
    Else
      ' Payloads before version 5 carry no MaxContractMargin and get -1. The same fallback is used
      ' later for MaxAccountPosition, WideMarket, MaxContractDayMargin and PriceBanding.
      MaxContractMargin = -1
    End If

    If MessageVersion > 5 Then
      ' Overrides the boolean-derived Enabled, so only payloads of versions 1 to 5 are limited to
      ' On or Off.
      Enabled = CType(ReadInt(lbiReader, IntSize.Byte), AccountEnabled)
    End If

    If MessageVersion > 6 Then
      BlockExpiring = ReadInt(lbiReader, IntSize.Short)
    Else
      BlockExpiring = 0
    End If

    If MessageVersion > 7 Then
      MaxAccountPosition = lbiReader.ReadInt32
    Else
      MaxAccountPosition = -1
    End If

    If MessageVersion > 8 Then
      EditMargin = ReadBoolean(lbiReader)
    Else
      ' Payloads before version 9 default EditMargin to True, which sends Assign down the branch
      ' that takes the incoming message whole.
      EditMargin = True
    End If

    If MessageVersion > 9 Then
      UsePLForMargin = ReadBoolean(lbiReader)
    Else
      UsePLForMargin = True
    End If

    If MessageVersion > 10 Then
      RiskAlerts = ReadBoolean(lbiReader)
    Else
      RiskAlerts = True
    End If

    If MessageVersion > 11 Then
      DayLossLimit = lbiReader.ReadDouble
    Else
      DayLossLimit = 0
    End If

    If MessageVersion > 12 Then
      Fees = ReadInt(lbiReader, IntSize.Byte)
      Commission = lbiReader.ReadDouble
    Else
      Fees = CommissionAndFees.None
      Commission = 0
    End If

    If MessageVersion > 13 Then
      DisplayName = lbiReader.ReadString
    Else
      DisplayName = ""
    End If

    If MessageVersion > 14 Then
      ' Must stay paired with WriteShortString in BuildMessageBytes, not with the length-prefixed
      ' ReadString used elsewhere.
      EMail = ReadShortString(lbiReader)
    Else
      EMail = ""
    End If

    If MessageVersion > 15 Then
      WideMarket = lbiReader.ReadInt32
    Else
      WideMarket = -1
    End If

    If MessageVersion > 16 Then
      MaxContractDayMargin = lbiReader.ReadDouble
    Else
      MaxContractDayMargin = -1
    End If

    If MessageVersion > 17 Then
      TradeImport = ReadBoolean(lbiReader)
    Else
      TradeImport = False
    End If

    If MessageVersion > 18 Then
      MarginType = CType(ReadInt(lbiReader, IntSize.Byte), AccountMarginType)
    Else
      ' Payloads before version 19 are treated as XL margin.
      MarginType = AccountMarginType.XL
    End If

    If MessageVersion > 19 Then
      BlockExpiringOptions = ReadInt(lbiReader, IntSize.Short)
    Else
      BlockExpiringOptions = 0
    End If

    If MessageVersion > 20 Then
      RiskDetails = lbiReader.ReadString
    Else
      RiskDetails = ""
    End If

    If MessageVersion > 21 Then
      PriceBanding = lbiReader.ReadInt32
    Else
      PriceBanding = -1
    End If

    If MessageVersion > 22 Then
      ' Skips the single placeholder byte written before MaxDelta.
      ReadInt(lbiReader, IntSize.Byte)
    End If

    If MessageVersion > 23 Then
      MaxDelta = Read7BitDecimal(lbiReader)
    End If

    If MessageVersion > 24 Then
      MaxWorkingLongDelta = Read7BitDecimal(lbiReader)
      MaxWorkingShortDelta = Read7BitDecimal(lbiReader)
    End If

    If MessageVersion > 25 Then
      Delayed = ReadBoolean(lbiReader)
    End If

    If MessageVersion > 26 Then
      DayLossLimitPC = Read7BitInt(lbiReader)
    Else
      DayLossLimitPC = 0
    End If

    If MessageVersion > 27 Then
      OptionsSettlement = lbiReader.ReadBoolean
    Else
      OptionsSettlement = False
    End If

    If MessageVersion > 28 Then
      GroupName = lbiReader.ReadString
    Else
      GroupName = ""
    End If

    If MessageVersion > 29 Then
      UsePremiumForMargin = lbiReader.ReadBoolean
      WarningThresholdMinNetEquity = lbiReader.ReadDouble
    Else
      UsePremiumForMargin = False
      WarningThresholdMinNetEquity = 0
    End If

    If MessageVersion > 30 Then
      BlockPremium = lbiReader.ReadBoolean
    Else
      BlockPremium = False
    End If

    If MessageVersion > 31 Then
      PropFirmRulesJSON = lbiReader.ReadString
      ' An empty string on the wire means no rule set, so it becomes Nothing again. Assign uses
      ' IsNullOrEmpty to treat that as absent.
      If String.IsNullOrEmpty(PropFirmRulesJSON) Then
        PropFirmRulesJSON = Nothing
      End If
      PropFirmStartingBalance = Read7BitDecimal(lbiReader)
    Else
      PropFirmRulesJSON = Nothing
      PropFirmStartingBalance = 0.0D
    End If

    If MessageVersion > 32 Then
      CommissionAndFeeCredit = Read7BitDecimal(lbiReader)
      ' Rebuilds the expiry from its ticks. Payloads before version 33 fall back to
      ' DateTime.MaxValue, matching InitMessageData.
      CommissionAndFeeCreditExpiryDate = New DateTime(lbiReader.ReadInt64())
    Else
      CommissionAndFeeCredit = 0.0
      CommissionAndFeeCreditExpiryDate = DateTime.MaxValue
    End If

  End Sub

  ''' <summary>
  ''' Renders the fields as attributes of one element named after the MessageType value and returns
  ''' only that element's markup. Attribute order here is independent of the binary layout. Numeric
  ''' and date values converted with ToString follow the current culture.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim lxmlDoc As New System.Xml.XmlDocument
    Dim lxmlRoot As System.Xml.XmlNode

    lxmlRoot = lxmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    lxmlDoc.AppendChild(lxmlRoot)

    SaveAttribute(lxmlRoot, NameOf(AccountID), AccountID)
    SaveAttribute(lxmlRoot, NameOf(AccountName), AccountName)
    SaveAttribute(lxmlRoot, NameOf(DisplayName), DisplayName)
    SaveAttribute(lxmlRoot, NameOf(GroupName), GroupName)
    SaveAttribute(lxmlRoot, NameOf(Account), Account)
    SaveAttribute(lxmlRoot, NameOf(Enabled), Enabled.ToString)
    SaveAttribute(lxmlRoot, NameOf(Deleted), Deleted.ToString)
    SaveAttribute(lxmlRoot, NameOf(MaxClipSize), MaxClipSize.ToString)
    SaveAttribute(lxmlRoot, NameOf(PreTradeDisabled), PreTradeDisabled.ToString)
    SaveAttribute(lxmlRoot, NameOf(PositionRollover), PositionRollover.ToString)
    SaveAttribute(lxmlRoot, NameOf(PLRollover), PLRollover.ToString)
    SaveAttribute(lxmlRoot, "FirmID", FirmID)
    SaveAttribute(lxmlRoot, NameOf(MinBalance), MinBalance.ToString)
    SaveAttribute(lxmlRoot, NameOf(MarginPC), MarginPC.ToString)
    SaveAttribute(lxmlRoot, NameOf(LossLimit), LossLimit.ToString)
    SaveAttribute(lxmlRoot, NameOf(LossLimitPC), LossLimitPC.ToString)
    SaveAttribute(lxmlRoot, NameOf(DayLossLimit), DayLossLimit.ToString)
    SaveAttribute(lxmlRoot, NameOf(DayLossLimitPC), DayLossLimitPC.ToString)
    SaveAttribute(lxmlRoot, NameOf(MaxPosition), MaxPosition.ToString)
    SaveAttribute(lxmlRoot, NameOf(OvernightMarginPC), OvernightMarginPC.ToString)
    SaveAttribute(lxmlRoot, NameOf(OrderRouting), OrderRouting.ToString)
    SaveAttribute(lxmlRoot, NameOf(ActiveTimeStart), ActiveTimeStart)
    SaveAttribute(lxmlRoot, NameOf(ActiveTimeStop), ActiveTimeStop)
    SaveAttribute(lxmlRoot, NameOf(StrategyMaxClipSize), StrategyMaxClipSize.ToString)
    SaveAttribute(lxmlRoot, NameOf(StrategyMaxPosition), StrategyMaxPosition.ToString)
    SaveAttribute(lxmlRoot, NameOf(WarningThresholdPL), WarningThresholdPL.ToString)
    SaveAttribute(lxmlRoot, NameOf(WarningThresholdLossLimit), WarningThresholdLossLimit.ToString)
    SaveAttribute(lxmlRoot, NameOf(WarningThresholdMargin), WarningThresholdMargin.ToString)
    SaveAttribute(lxmlRoot, NameOf(Firm), Firm)
    SaveAttribute(lxmlRoot, NameOf(ParentFirmID), ParentFirmID)
    SaveAttribute(lxmlRoot, NameOf(TotalPitTrades), TotalPitTrades.ToString)
    SaveAttribute(lxmlRoot, NameOf(StrategyTotalPitTrades), StrategyTotalPitTrades.ToString)
    SaveAttribute(lxmlRoot, NameOf(Mode), Mode.ToString)
    SaveAttribute(lxmlRoot, NameOf(RiskDebug), RiskDebug.ToString)
    SaveAttribute(lxmlRoot, NameOf(MaxContractMargin), MaxContractMargin.ToString)
    SaveAttribute(lxmlRoot, NameOf(MaxContractDayMargin), MaxContractDayMargin.ToString)
    SaveAttribute(lxmlRoot, NameOf(BlockExpiring), BlockExpiring.ToString)
    SaveAttribute(lxmlRoot, NameOf(BlockExpiringOptions), BlockExpiringOptions.ToString)
    SaveAttribute(lxmlRoot, NameOf(MaxAccountPosition), MaxAccountPosition.ToString)
    SaveAttribute(lxmlRoot, NameOf(EditMargin), EditMargin.ToString)
    SaveAttribute(lxmlRoot, NameOf(UsePLForMargin), UsePLForMargin.ToString)
    SaveAttribute(lxmlRoot, NameOf(RiskAlerts), RiskAlerts.ToString)
    SaveAttribute(lxmlRoot, NameOf(Fees), Fees.ToString)
    SaveAttribute(lxmlRoot, NameOf(Commission), Commission.ToString)
    SaveAttribute(lxmlRoot, NameOf(CommissionAndFeeCredit), CommissionAndFeeCredit.ToString)
    SaveAttribute(lxmlRoot, NameOf(CommissionAndFeeCreditExpiryDate), CommissionAndFeeCreditExpiryDate.ToString)
    SaveAttribute(lxmlRoot, NameOf(EMail), EMail)
    SaveAttribute(lxmlRoot, NameOf(WideMarket), WideMarket.ToString)
    ' These values are passed without ToString, so their text comes from whichever SaveAttribute
    ' overload accepts their type.
    SaveAttribute(lxmlRoot, NameOf(PriceBanding), PriceBanding)
    SaveAttribute(lxmlRoot, NameOf(TradeImport), TradeImport)
    SaveAttribute(lxmlRoot, NameOf(MarginType), MarginType)
    SaveAttribute(lxmlRoot, NameOf(RiskDetails), RiskDetails)

    SaveAttribute(lxmlRoot, NameOf(MaxDelta), MaxDelta)
    SaveAttribute(lxmlRoot, NameOf(MaxWorkingLongDelta), MaxWorkingLongDelta)
    SaveAttribute(lxmlRoot, NameOf(MaxWorkingShortDelta), MaxWorkingShortDelta)

    SaveAttribute(lxmlRoot, NameOf(Delayed), Delayed)
    SaveAttribute(lxmlRoot, NameOf(OptionsSettlement), OptionsSettlement.ToString)
    SaveAttribute(lxmlRoot, NameOf(UsePremiumForMargin), UsePremiumForMargin.ToString)
    ' This attribute name differs from the field name WarningThresholdMinNetEquity, so anything
    ' reading this XML must look for WarningThresholdNetEquity.
    SaveAttribute(lxmlRoot, "WarningThresholdNetEquity", WarningThresholdMinNetEquity.ToString)
    SaveAttribute(lxmlRoot, NameOf(BlockPremium), BlockPremium.ToString)

    SaveAttribute(lxmlRoot, NameOf(PropFirmStartingBalance), PropFirmStartingBalance.ToString)

    ' Nothing becomes an empty attribute rather than being passed on as Nothing.
    SaveAttribute(lxmlRoot, "PropFirmRulesJSON", IfNull(PropFirmRulesJSON, ""))

    Return lxmlRoot.OuterXml
  End Function

  ''' <summary>
  ''' Merges an incoming account message with the stored one and returns the message to keep. Each
  ''' branch modifies one of the arguments in place, so callers should use the returned reference
  ''' rather than assume which object survives.
  ''' </summary>
  Public Shared Function Assign(ByVal poNew As MsgAccountDetails, ByVal poExisting As MsgAccountDetails) As MsgAccountDetails
    ' With EditMargin set, the incoming message replaces the stored one entirely. The only
    ' exceptions are the two prop-firm values, which are backfilled from the stored message when
    ' the incoming side leaves them empty or zero.
    If poNew.EditMargin Then
      ' Patch the new message so that if we're under XL it won't be changed, or if under VaR it won't be erased. This should be the filtering point BEFORE
      ' sending to other modules. So that everything receives the same account message.
      If String.IsNullOrEmpty(poNew.PropFirmRulesJSON) Then
        poNew.PropFirmRulesJSON = poExisting.PropFirmRulesJSON
      End If

      ' Zero counts as unset here. An incoming balance of 0 with a stored 50000 returns 50000, so
      ' a balance cannot be cleared to zero through Assign.
      If poNew.PropFirmStartingBalance = 0.0 Then
        poNew.PropFirmStartingBalance = poExisting.PropFirmStartingBalance
      End If

      Return poNew
    Else
      ' Without EditMargin, the stored message is updated field by field. AccountID, MarginPC,
      ' OvernightMarginPC, EditMargin and GroupName are not copied, so they keep their stored
      ' values.
      poExisting.AccountName = poNew.AccountName
      poExisting.DisplayName = poNew.DisplayName
      poExisting.Account = poNew.Account
      poExisting.Enabled = poNew.Enabled
      poExisting.Deleted = poNew.Deleted
      poExisting.MaxClipSize = poNew.MaxClipSize
      poExisting.PreTradeDisabled = poNew.PreTradeDisabled
      poExisting.PositionRollover = poNew.PositionRollover
      poExisting.OptionsSettlement = poNew.OptionsSettlement
      poExisting.PLRollover = poNew.PLRollover
      poExisting.FirmID = poNew.FirmID
      poExisting.MinBalance = poNew.MinBalance
      poExisting.LossLimit = poNew.LossLimit
      poExisting.DayLossLimit = poNew.DayLossLimit
      poExisting.LossLimitPC = poNew.LossLimitPC
      poExisting.DayLossLimitPC = poNew.DayLossLimitPC
      poExisting.MaxPosition = poNew.MaxPosition
      poExisting.OrderRouting = poNew.OrderRouting
      poExisting.ActiveTimeStart = poNew.ActiveTimeStart
      poExisting.ActiveTimeStop = poNew.ActiveTimeStop
      poExisting.StrategyMaxClipSize = poNew.StrategyMaxClipSize
      poExisting.StrategyMaxPosition = poNew.StrategyMaxPosition
      poExisting.WarningThresholdPL = poNew.WarningThresholdPL
      poExisting.WarningThresholdLossLimit = poNew.WarningThresholdLossLimit
      poExisting.WarningThresholdMargin = poNew.WarningThresholdMargin
      poExisting.Firm = poNew.Firm
      poExisting.ParentFirmID = poNew.ParentFirmID
      poExisting.TotalPitTrades = poNew.TotalPitTrades
      poExisting.StrategyTotalPitTrades = poNew.StrategyTotalPitTrades
      poExisting.Mode = poNew.Mode
      poExisting.RiskDebug = poNew.RiskDebug
      poExisting.MaxContractMargin = poNew.MaxContractMargin
      poExisting.MaxContractDayMargin = poNew.MaxContractDayMargin
      poExisting.BlockExpiring = poNew.BlockExpiring
      poExisting.BlockExpiringOptions = poNew.BlockExpiringOptions
      poExisting.MaxAccountPosition = poNew.MaxAccountPosition
      poExisting.UsePLForMargin = poNew.UsePLForMargin
      poExisting.RiskAlerts = poNew.RiskAlerts
      poExisting.Fees = poNew.Fees
      poExisting.Commission = poNew.Commission
      poExisting.EMail = poNew.EMail
      poExisting.WideMarket = poNew.WideMarket
      poExisting.PriceBanding = poNew.PriceBanding
      poExisting.TradeImport = poNew.TradeImport
      poExisting.MarginType = poNew.MarginType
      poExisting.RiskDetails = poNew.RiskDetails
      poExisting.MaxDelta = poNew.MaxDelta
      poExisting.MaxWorkingLongDelta = poNew.MaxWorkingLongDelta
      poExisting.MaxWorkingShortDelta = poNew.MaxWorkingShortDelta
      poExisting.Delayed = poNew.Delayed
      poExisting.OptionsSettlement = poNew.OptionsSettlement
      poExisting.UsePremiumForMargin = poNew.UsePremiumForMargin
      poExisting.WarningThresholdMinNetEquity = poNew.WarningThresholdMinNetEquity
      poExisting.BlockPremium = poNew.BlockPremium
      poExisting.CommissionAndFeeCredit = poNew.CommissionAndFeeCredit
      poExisting.CommissionAndFeeCreditExpiryDate = poNew.CommissionAndFeeCreditExpiryDate

      ' In the special case where we want to propagate the UpdateAccount to all modules, we will forcefully save the prop firm rules JSON. Otherwise each module will have a different
      ' JSON rule set. This only makes sense for users under a VaR regime, as they have more choice here.(Setting of props with no default)
      If Not String.IsNullOrEmpty(poNew.PropFirmRulesJSON) Then
        poExisting.PropFirmRulesJSON = poNew.PropFirmRulesJSON
      End If
      ' As in the other branch, an empty rule set or a zero starting balance on the incoming side
      ' leaves the stored value in place.
      If poNew.PropFirmStartingBalance <> 0.0 Then
        poExisting.PropFirmStartingBalance = poNew.PropFirmStartingBalance
      End If

      Return poExisting
    End If

  End Function

End Class
