' Carries one account's balances, P&L figures, warning levels, order and fill counts,
' net-liquidation values and optional reporting figures as an RTD message, in a binary form for
' transport and an XML form for display. Fields are filled either by the long value constructor
' or, when the byte constructor hands pbData to the base class, by ParseMessageBytes. Every
' property is read-only, so a message's values never change after it is built or parsed. The
' binary layout has no field names or tags. BuildMessageBytes and ParseMessageBytes must therefore
' write and read exactly the same fields, in the same order, with the same encodings.
Imports System.IO
Imports System.Text
Imports System.Xml

Imports T4.Serialization
Imports T4.Utils


Public Class MsgRTDAccountUpdate
	Inherits MsgRTDAccountBase

	''' <summary>
	''' Handed to the base class as the version this class writes. The byte constructor passes it
	''' alongside the version the incoming bytes were written with.
	''' </summary>
	Private Const mciMessageVersion As Short = 1

	''' <summary>
	''' None of these fields has a setter. Each is assigned only in the value constructor or in
	''' ParseMessageBytes, so adding a field means touching both places and BuildMessageBytes at the
	''' same position.
	''' </summary>
	Private mdBalance As Double
	Private mdMargin As Double
	''' <summary>
	''' The two deltas are nullable so that "no value" survives the round trip. They go through
	''' Write7BitDecimalN and Read7BitDecimalN rather than the plain double writes, and Delta
	''' combines them.
	''' </summary>
	Private mdWorkingDelta As Decimal?
	Private mdFilledDelta As Decimal?
	Private mdPL As Double
	Private mdOvernightUPL As Double				' in dollars
	Private mdRPL As Double
	Private mdUPL As Double
	''' <summary>
	''' Carried on the wire in a single byte; see BuildMessageBytes and ParseMessageBytes.
	''' </summary>
	Private meStatus As AccountStatus

	Private mdCash As Double
	Private mdNetEquity As Double					' NetLiq - LoanLiqu - OfferLiq
	Private mdMinBalance As Double
	Private mdLossLimitPercent As Double
	Private mdLossLimit As Double
	Private miWarningMargin As Integer
	Private miWarningPL As Integer
	Private miWarningLL As Integer
	''' <summary>
	''' Free text that travels as a short string in the middle of the numeric fields, between the
	''' WarningLL and WarningWorst integers.
	''' </summary>
	Private msWarningSummary As String
	Private miWarningWorst As Integer
	Private miTotalWorkingOrders As Integer
	Private miTotalWorkingQuantity As Integer
	Private miTotalDayBuys As Integer				' buy, sell
	Private miTotalDaySells As Integer
	Private mdPremium As Double						' extra cash created every day
	Private mdSettlementPL As Double					' UPL = UPL - PREMIUM  or  UPL = UPL + SETTLEMENTPL
	''' <summary>
	''' Held as text rather than a number, so no arithmetic is done on it here. It is written and
	''' read with the short-string helpers.
	''' </summary>
	Private msPLPercent As String
	Private mdFeesAndCommissions As Double

	Private mdNetSettlementPL As Double
  Private mdNetPL As Double
  Private mdDayPL As Double

	''' <summary>
	''' Net-liquidation amounts use Decimal, not Double. Each is written as the fixed 16-byte
	''' BinaryWriter decimal and read back with ReadDecimal.
	''' </summary>
	Private mdNetLiq As Decimal
	Private mdImportedNetLiq As Decimal
	''' <summary>
	''' Both import dates travel as DateTime.Ticks and are rebuilt with New Date(ticks), which keeps
	''' the instant's tick count but not its DateTimeKind. A date left unset is Date.MinValue, which
	''' is sent as 0 ticks.
	''' </summary>
	Private mdtImportedNetLiqDate As Date
	Private mdPrevImportedNetLiq As Decimal
	Private mdtPrevImportedNetLiqDate As Date


	' Additional fields for reporting
  Private mdNetEquitySettle As Decimal?
  Private mdNetEquityMidPoint As Decimal?
  Private mdNetEquityTheo As Decimal?

	Private mdUPLPrevDayHeldSettleSettle As Decimal?
  Private mdUPLCurDayHeldSettle As Decimal?
  Private mdUPLTotalSettle As Decimal?

	Private mdUPLPrevDayMidPrice As Decimal?
  Private mdUPLCurDayMidPrice As Decimal?
  Private mdUPLTotalMidPrice As Decimal?

	Private mdUPLPrevDayTheo As Decimal?
  Private mdUPLCurDayTheo As Decimal?
  Private mdUPLTotalTheo As Decimal?

  Public ReadOnly Property LossLimit() As Double
    Get
      Return mdLossLimit
    End Get
  End Property

  ''' <summary>
  ''' Returns the percentage field, while LossLimit returns the separate amount field. The
  ''' constructor sets the two independently, and neither is computed from the other in this class.
  ''' </summary>
  Public ReadOnly Property LossLimitPC() As Double
    Get
      Return mdLossLimitPercent
    End Get
  End Property

  ''' <summary>
	''' Currency value
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
  Public ReadOnly Property Margin() As Double
    Get
      Return mdMargin
    End Get
  End Property

	''' <summary>
	''' This property and FilledMargin always return Nothing and read no field. The byte layout
	''' still has two empty nullable slots ahead of WorkingDelta, which BuildMessageBytes writes as
	''' Nothing and ParseMessageBytes reads and drops.
	''' </summary>
	<Obsolete("No longer supported")>
    Public ReadOnly Property WorkingMargin() As Decimal?
		Get
			Return Nothing
		End Get
	End Property

    ''' <summary>
    ''' Currency value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Obsolete("No longer supported")>
    Public ReadOnly Property FilledMargin() As Decimal?
        Get
            Return Nothing
        End Get

    End Property

    ''' <summary>
    ''' Currency value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property WorkingDelta() As Decimal?
        Get
            Return mdWorkingDelta
        End Get
    End Property

    ''' <summary>
    ''' Currency value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FilledDelta() As Decimal?
        Get
            Return mdFilledDelta
        End Get
    End Property

    ''' <summary>
    ''' FilledDelta + workingDelta
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
  Public ReadOnly Property Delta() As Decimal?
        Get
            ' Each case is tested separately because adding two Decimal? values in VB gives
            ' Nothing when either side is Nothing. For example, filled 5 and working -2 give 3,
            ' and filled 5 with working Nothing gives 5. Both Nothing gives Nothing rather than
            ' zero.
            If FilledDelta IsNot Nothing AndAlso WorkingDelta IsNot Nothing Then
                Return FilledDelta + WorkingDelta
            ElseIf Not FilledDelta Is Nothing Then
                Return FilledDelta
            ElseIf Not WorkingDelta Is Nothing Then
                Return WorkingDelta
            Else
                Return Nothing
            End If
        End Get
    End Property

	''' <summary>
	''' Min aggregate cash balance (end of day)
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property MinBalance() As Double
		Get
			Return mdMinBalance
		End Get
	End Property

	''' <summary>
	''' Current aggregate cash balance
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public ReadOnly Property Balance() As Double
		Get
			Return mdBalance
		End Get
	End Property

  Public ReadOnly Property Cash() As Double
      Get
          Return mdCash
      End Get
  End Property
  Public ReadOnly Property NetEquity() As Double
      Get
          Return mdNetEquity
      End Get
  End Property

	Public ReadOnly Property FeesAndCommissions() As Double
      Get
          Return mdFeesAndCommissions
      End Get
  End Property

    Public ReadOnly Property Premium() As Double
        Get
            Return mdPremium
        End Get
    End Property

  Public ReadOnly Property OvernightUPL() As Double
      Get
          Return mdOvernightUPL
      End Get
  End Property

  Public ReadOnly Property RPL() As Double
      Get
          Return mdRPL
      End Get
  End Property
  Public ReadOnly Property PL() As Double
      Get
          Return mdPL
      End Get
  End Property
  Public ReadOnly Property UPL() As Double
      Get
          Return mdUPL
      End Get
  End Property
  Public ReadOnly Property Status() As AccountStatus
      Get
          Return meStatus
      End Get
  End Property
  ''' <summary>
  ''' Reflects only what the constructor or the byte stream supplied; nothing here derives it from
  ''' NetLiq or the previous imported value.
  ''' </summary>
  Public ReadOnly Property ImportedNetLiq() As Decimal
      Get
          Return mdImportedNetLiq
      End Get
  End Property
  Public ReadOnly Property ImportedNetLiqDate() As Date
      Get
          Return mdtImportedNetLiqDate
      End Get
  End Property
  Public ReadOnly Property PrevImportedNetLiq() As Decimal
      Get
          Return mdPrevImportedNetLiq
      End Get
  End Property
  Public ReadOnly Property PrevImportedNetLiqDate() As Date
      Get
          Return mdtPrevImportedNetLiqDate
      End Get
  End Property

  Public ReadOnly Property WarningPL() As Integer
      Get
          Return miWarningPL
      End Get
  End Property
  Public ReadOnly Property WarningLL() As Integer
      Get
          Return miWarningLL
      End Get
  End Property
  Public ReadOnly Property WarningMargin() As Integer
      Get
          Return miWarningMargin
      End Get
  End Property
  Public ReadOnly Property WarningSummary() As String
      Get
          Return msWarningSummary
      End Get
  End Property
  Public ReadOnly Property WarningWorst() As Integer
      Get
          Return miWarningWorst
      End Get
  End Property

  Public ReadOnly Property TotalWorkingOrders() As Integer
      Get
          Return miTotalWorkingOrders
      End Get
  End Property
  Public ReadOnly Property TotalWorkingQuantity() As Integer
      Get
          Return miTotalWorkingQuantity
      End Get
  End Property
  Public ReadOnly Property TotalDayBuys() As Integer
      Get
          Return miTotalDayBuys
      End Get
  End Property
  Public ReadOnly Property TotalDaySells() As Integer
      Get
          Return miTotalDaySells
      End Get
  End Property
	Public ReadOnly Property SettlementPL() As Double
		Get
			Return mdSettlementPL
		End Get
	End Property
	''' <summary>
	''' Returns the text exactly as given or parsed, which may be Nothing if the constructor was
	''' passed Nothing.
	''' </summary>
	Public ReadOnly Property PLPercent() As String
		Get
			Return msPLPercent
		End Get
	End Property
  Public ReadOnly Property NetSettlementPL() As Double
      Get
          Return mdNetSettlementPL
      End Get
  End Property
  Public ReadOnly Property NetPL() As Double
      Get
          Return mdNetPL
      End Get
  End Property
  Public ReadOnly Property DayPL() As Double
      Get
          Return mdDayPL
      End Get
  End Property

  Public ReadOnly Property NetLiq() As Decimal
      Get
          Return mdNetLiq
      End Get
  End Property

  ' Additional fields for reporting

  Public ReadOnly Property NetEquitySettle() As Decimal?
    Get
      Return mdNetEquitySettle
    End Get
  End Property
  Public ReadOnly Property NetEquityMidPoint() As Decimal?
    Get
      Return mdNetEquityMidPoint
    End Get
  End Property
  Public ReadOnly Property NetEquityTheo() As Decimal?
    Get
      Return mdNetEquityTheo
    End Get
  End Property

  Public ReadOnly Property UPLPrevDayHeldSettleSettle() As Decimal?
    Get
      Return mdUPLPrevDayHeldSettleSettle
    End Get
  End Property
  Public ReadOnly Property UPLCurDayHeldSettle() As Decimal?
    Get
      Return mdUPLCurDayHeldSettle
    End Get
  End Property
  Public ReadOnly Property UPLTotalSettle() As Decimal?
    Get
      Return mdUPLTotalSettle
    End Get
  End Property

  Public ReadOnly Property UPLPrevDayMidPrice() As Decimal?
    Get
      Return mdUPLPrevDayMidPrice
    End Get
  End Property
  Public ReadOnly Property UPLCurDayMidPrice() As Decimal?
    Get
      Return mdUPLCurDayMidPrice
    End Get
  End Property
  Public ReadOnly Property UPLTotalMidPrice() As Decimal?
    Get
      Return mdUPLTotalMidPrice
    End Get
  End Property

  Public ReadOnly Property UPLPrevDayTheo() As Decimal?
    Get
      Return mdUPLPrevDayTheo
    End Get
  End Property
  Public ReadOnly Property UPLCurDayTheo() As Decimal?
    Get
      Return mdUPLCurDayTheo
    End Get
  End Property
  Public ReadOnly Property UPLTotalTheo() As Decimal?
    Get
      Return mdUPLTotalTheo
    End Get
  End Property

  ''' <summary>
	''' Constructor - build from params
	''' </summary>
	''' <remarks></remarks>
	Public Sub New()
		' Builds an empty message of this type at the current version. The nullable fields start
		' as Nothing, the numbers as zero and the dates as Date.MinValue.
		MyBase.New(MessageType.RTDAccountUpdate, MessageCategory.RTD, mciMessageVersion)
	End Sub

	''' <summary>
	''' Constructor - build from bytes
	''' </summary>
	''' <param name="piMessageVersion"></param>
	''' <param name="pbData"></param>
	''' <remarks></remarks>
	Public Sub New(ByVal piMessageVersion As Short, _
	 ByVal pbData() As Byte)
		' Passes the received version, this class's version, the raw bytes and two flags to the
		' base class; this class itself reads nothing from pbData here.
		MyBase.New(MessageType.RTDAccountUpdate, MessageCategory.RTD, piMessageVersion, mciMessageVersion, _
		 pbData, True, False)
	End Sub

    ''' <summary>
    ''' Build from values
    ''' </summary>                   
    ''' <param name="accountid"></param>
    ''' <param name="number"></param>
    ''' <param name="balance"></param>
    ''' <param name="margin"></param>
    ''' <param name="workingdelta"></param>
    ''' <param name="filleddelta"></param>
    ''' <param name="pl"></param>
    ''' <param name="overnightupl"></param>
    ''' <param name="rpl"></param>
    ''' <param name="upl"></param>
    ''' <param name="status"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal accountid As String,
                ByVal number As String, _
                ByVal balance As Double, _
                ByVal margin As Double,
                ByVal workingdelta As Decimal?,
                ByVal filleddelta As Decimal?,
                ByVal pl As Double, _
                ByVal overnightupl As Double, _
                ByVal rpl As Double, _
                ByVal upl As Double, _
                ByVal status As AccountStatus,
                ByVal cash As Double,
                ByVal netequity As Double,
                ByVal minbalance As Double,
                ByVal losslimitpercent As Double,
                ByVal losslimit As Double,
                ByVal warningmargin As Integer,
                ByVal warningpl As Integer,
                ByVal warningll As Integer,
                ByVal warningsummary As String,
                ByVal warningworst As Integer,
                ByVal totalworkingorders As Integer,
                ByVal totalworkingquantity As Integer,
                ByVal totaldaybuys As Integer,
                ByVal totaldaysells As Integer,
                 ByVal premium As Double,
                 ByVal settlementpl As Double,
                ByVal plpercent As String,
                ByVal feesandcommissions As Double,
                ByVal netsettlementpl As Double,
                ByVal netpl As Double,
                ByVal daypl As Double,
                ByVal netliq As Decimal,
                ByVal importednetliq As Decimal, _
                ByVal importednetliqdate As Date, _
                ByVal previmportednetliq As Decimal,
                ByVal previmportednetliqdate As Date,
                ByVal netequitysettle As Decimal?,
                ByVal netequitymidpoint As Decimal?,
                ByVal netequitytheo As Decimal?,
                ByVal uplprevdayheldsettlesettle As Decimal?,
                 ByVal uplcurdayheldsettle As Decimal?,
                ByVal upltotalsettle As Decimal?,
                ByVal uplprevdaymidprice As Decimal?,
                ByVal uplcurdaymidprice As Decimal?,
                ByVal upltotalmidprice As Decimal?,
                ByVal uplprevdaytheo As Decimal?,
                ByVal uplcurdaytheo As Decimal?,
                ByVal upltotaltheo As Decimal?)
        ' The account ID is stored as given, but ParseMessageBytes upper-cases it on read. An ID
        ' such as "abc12" therefore comes back as "ABC12" after a binary round trip, while the
        ' account number keeps its case.
        MyBase.New(MessageType.RTDAccountUpdate, MessageCategory.RTD, mciMessageVersion)

        Call SetIDandNumber(accountid, number)
        ' Every remaining parameter is copied straight into its field with no range or null
        ' checks. Deriving fields such as Delta is left to the properties.
        mdBalance = balance
        mdMargin = margin
        mdWorkingDelta = workingdelta
        mdFilledDelta = filleddelta
        mdPL = pl
        mdOvernightUPL = overnightupl
        mdRPL = rpl
        mdUPL = upl
        meStatus = status
        mdCash = cash
        mdNetEquity = netequity
        mdMinBalance = minbalance
        mdLossLimitPercent = losslimitpercent
        mdLossLimit = losslimit
        miWarningMargin = warningmargin
        miWarningPL = warningpl
        miWarningLL = warningll
        msWarningSummary = warningsummary
        miWarningWorst = warningworst
        miTotalWorkingOrders = totalworkingorders
        miTotalWorkingQuantity = totalworkingquantity
        miTotalDayBuys = totaldaybuys
        miTotalDaySells = totaldaysells
        mdPremium = premium
        mdSettlementPL = settlementpl
        msPLPercent = plpercent
        mdFeesAndCommissions = feesandcommissions
        mdNetSettlementPL = netsettlementpl
        mdNetPL = netpl
        mdDayPL = daypl
        mdNetLiq = netliq
        mdImportedNetLiq = importednetliq
        mdtImportedNetLiqDate = importednetliqdate
        mdPrevImportedNetLiq = previmportednetliq
        mdtPrevImportedNetLiqDate = previmportednetliqdate
        mdNetEquitySettle = netequitysettle
        mdNetEquityMidPoint = netequitymidpoint
        mdNetEquityTheo = netequitytheo
        mdUPLPrevDayHeldSettleSettle = uplprevdayheldsettlesettle
        mdUPLCurDayHeldSettle = uplcurdayheldsettle
        mdUPLTotalSettle = upltotalsettle
        mdUPLPrevDayMidPrice = uplprevdaymidprice
        mdUPLCurDayMidPrice = uplcurdaymidprice
        mdUPLTotalMidPrice = upltotalmidprice
        mdUPLPrevDayTheo = uplprevdaytheo
        mdUPLCurDayTheo = uplcurdaytheo
        mdUPLTotalTheo = upltotaltheo
    End Sub

    ''' <summary>
    ''' Clear data
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub InitMessageData()
        ' Only the account ID and number are reset here. Every numeric, text, date and nullable
        ' field keeps whatever value it held when this runs.
        Call SetIDandNumber("", "")
    End Sub

	''' <summary>
	''' Add data to the message
	''' </summary>
	''' <remarks>Called by the base class to built the byte array.  Add all members to
	''' be serialised here.</remarks>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oMS As MemoryStream
		Dim oWriter As BinaryWriter

		oMS = New MemoryStream
		' The writer writes straight into the memory stream, and ToArray at the end returns
		' everything written. There is no Try block here, so any exception from a helper leaves
		' the method as it is.
		oWriter = New BinaryWriter(oMS, Encoding.UTF8)

    ' ParseMessageBytes reads these two back with BinaryReader.ReadString. WriteShortString's
    ' output must therefore stay compatible with that length-prefixed UTF-8 read, or the rest of
    ' the stream falls out of step.
    Call WriteShortString(oWriter, AccountID)
    Call WriteShortString(oWriter, AccountNumber)
    ' Each Double goes out as eight bytes and is read back with ReadDouble at the same position.
    oWriter.Write(mdBalance)
    oWriter.Write(mdMargin)
    ' These two empty nullable slots keep the layout stable: ParseMessageBytes reads exactly two
    ' values at this point and discards them before WorkingDelta.
    Call Write7BitDecimalN(oWriter, Nothing)
    Call Write7BitDecimalN(oWriter, Nothing)
    Call Write7BitDecimalN(oWriter, mdWorkingDelta)
    Call Write7BitDecimalN(oWriter, mdFilledDelta)
    oWriter.Write(mdPL)
    oWriter.Write(mdOvernightUPL)
    oWriter.Write(mdRPL)
    oWriter.Write(mdUPL)
    ' The status takes a single-byte slot, so the layout assumes every AccountStatus value sent
    ' fits in one byte. It is read back with ReadInt using the same IntSize.
    Call WriteInt(oWriter, CInt(meStatus), IntSize.Byte)
    oWriter.Write(mdCash)
    oWriter.Write(mdNetEquity)
    oWriter.Write(mdMinBalance)
    oWriter.Write(mdLossLimitPercent)
    oWriter.Write(mdLossLimit)
    ' Warning levels and counts go through Write7BitInt and must come back through Read7BitInt in
    ' this same order: margin, PL, LL, then summary, worst and the four totals.
    Call Write7BitInt(oWriter, miWarningMargin)
    Call Write7BitInt(oWriter, miWarningPL)
    Call Write7BitInt(oWriter, miWarningLL)
    ' Unlike the account ID and number, the summary is read back with ReadShortString rather than
    ' BinaryReader.ReadString.
    Call WriteShortString(oWriter, msWarningSummary)
    Call Write7BitInt(oWriter, miWarningWorst)
    Call Write7BitInt(oWriter, miTotalWorkingOrders)
    Call Write7BitInt(oWriter, miTotalWorkingQuantity)
    Call Write7BitInt(oWriter, miTotalDayBuys)
    Call Write7BitInt(oWriter, miTotalDaySells)
    oWriter.Write(mdPremium)
    oWriter.Write(mdSettlementPL)
    Call WriteShortString(oWriter, msPLPercent)
    oWriter.Write(mdFeesAndCommissions)
    oWriter.Write(mdNetSettlementPL)
    oWriter.Write(mdNetPL)
    oWriter.Write(mdDayPL)
    ' Decimals are written with BinaryWriter's fixed 16-byte form, matching ReadDecimal in
    ' ParseMessageBytes.
    oWriter.Write(mdNetLiq)
    oWriter.Write(mdImportedNetLiq)
    ' Only the Int64 tick count is sent, so the date's Kind is dropped. For example, a UTC date
    ' parses back as the same ticks with Kind Unspecified.
    oWriter.Write(mdtImportedNetLiqDate.Ticks)
    oWriter.Write(mdPrevImportedNetLiq)
    oWriter.Write(mdtPrevImportedNetLiqDate.Ticks)
    ' The twelve reporting values close the stream in declaration order. Any added value must go
    ' at the same point here and in ParseMessageBytes.
    Call Write7BitDecimalN(oWriter, mdNetEquitySettle)
    Call Write7BitDecimalN(oWriter, mdNetEquityMidPoint)
    Call Write7BitDecimalN(oWriter, mdNetEquityTheo)
    Call Write7BitDecimalN(oWriter, mdUPLPrevDayHeldSettleSettle)
    Call Write7BitDecimalN(oWriter, mdUPLCurDayHeldSettle)
    Call Write7BitDecimalN(oWriter, mdUPLTotalSettle)
    Call Write7BitDecimalN(oWriter, mdUPLPrevDayMidPrice)
    Call Write7BitDecimalN(oWriter, mdUPLCurDayMidPrice)
    Call Write7BitDecimalN(oWriter, mdUPLTotalMidPrice)
    Call Write7BitDecimalN(oWriter, mdUPLPrevDayTheo)
    Call Write7BitDecimalN(oWriter, mdUPLCurDayTheo)
    Call Write7BitDecimalN(oWriter, mdUPLTotalTheo)


    ' Returns every byte written so far; the base class receives these as the message body.
    Return oMS.ToArray
	End Function

	''' <summary>
	''' Parse the data
	''' </summary>
	''' <remarks>Called by the base class to parse the message bytes into members.
	''' Address all members here.</remarks>
	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim oMS As MemoryStream
		Dim oReader As BinaryReader

		oMS = New MemoryStream(pbData)
		' Every read below must follow the write order exactly. If pbData is shorter than the
		' layout expects, BinaryReader throws EndOfStreamException partway, leaving the earlier
		' fields already assigned.
		oReader = New BinaryReader(oMS, Encoding.UTF8)

    ' VB evaluates arguments left to right, so the first string read is the account ID, which is
    ' upper-cased, and the second is the account number. Swapping the arguments would swap the
    ' fields.
    Call SetIDandNumber(UCase(oReader.ReadString), oReader.ReadString)
    mdBalance = oReader.ReadDouble
    mdMargin = oReader.ReadDouble
    ' These two values are read only to move past the two empty slots that BuildMessageBytes
    ' writes ahead of WorkingDelta.
    Call Read7BitDecimalN(oReader)
    Call Read7BitDecimalN(oReader)
    mdWorkingDelta = Read7BitDecimalN(oReader)
    mdFilledDelta = Read7BitDecimalN(oReader)
    mdPL = oReader.ReadDouble
    mdOvernightUPL = oReader.ReadDouble
    mdRPL = oReader.ReadDouble
    mdUPL = oReader.ReadDouble
    ' CType does no range check, so a byte that matches no defined AccountStatus member still
    ' becomes that numeric enum value.
    meStatus = CType(ReadInt(oReader, IntSize.Byte), AccountStatus)
    mdCash = oReader.ReadDouble
    mdNetEquity = oReader.ReadDouble
    mdMinBalance = oReader.ReadDouble
    mdLossLimitPercent = oReader.ReadDouble
    mdLossLimit = oReader.ReadDouble
    miWarningMargin = Read7BitInt(oReader)
    miWarningPL = Read7BitInt(oReader)
    miWarningLL = Read7BitInt(oReader)
    msWarningSummary = ReadShortString(oReader)
    miWarningWorst = Read7BitInt(oReader)
    miTotalWorkingOrders = Read7BitInt(oReader)
    miTotalWorkingQuantity = Read7BitInt(oReader)
    miTotalDayBuys = Read7BitInt(oReader)
    miTotalDaySells = Read7BitInt(oReader)
    mdPremium = oReader.ReadDouble
    mdSettlementPL = oReader.ReadDouble
    msPLPercent = ReadShortString(oReader)
    mdFeesAndCommissions = oReader.ReadDouble
    mdNetSettlementPL = oReader.ReadDouble
    mdNetPL = oReader.ReadDouble
    mdDayPL = oReader.ReadDouble
    mdNetLiq = oReader.ReadDecimal
    mdImportedNetLiq = oReader.ReadDecimal
    ' Rebuilds the date from its raw tick count, so the result has Kind Unspecified whatever it
    ' had when it was sent.
    mdtImportedNetLiqDate = New Date(oReader.ReadInt64)
    mdPrevImportedNetLiq = oReader.ReadDecimal
    mdtPrevImportedNetLiqDate = New Date(oReader.ReadInt64)
    ' The twelve nullable reporting values are read last in the same order they were written; a
    ' mismatch would shift each value into its neighbour's field.
    mdNetEquitySettle = Read7BitDecimalN(oReader)
    mdNetEquityMidPoint = Read7BitDecimalN(oReader)
    mdNetEquityTheo = Read7BitDecimalN(oReader)
    mdUPLPrevDayHeldSettleSettle = Read7BitDecimalN(oReader)
    mdUPLCurDayHeldSettle = Read7BitDecimalN(oReader)
    mdUPLTotalSettle = Read7BitDecimalN(oReader)
    mdUPLPrevDayMidPrice = Read7BitDecimalN(oReader)
    mdUPLCurDayMidPrice = Read7BitDecimalN(oReader)
    mdUPLTotalMidPrice = Read7BitDecimalN(oReader)
    mdUPLPrevDayTheo = Read7BitDecimalN(oReader)
    mdUPLCurDayTheo = Read7BitDecimalN(oReader)
    mdUPLTotalTheo = Read7BitDecimalN(oReader)

  End Sub

	''' <summary>
	''' Gather the parameters for xml serialisation
	''' </summary>
	''' <remarks>Called by the base class to built the xml string.  Overriding classes
	''' should add their data first, then call the base class to add base-class data.</remarks>
	Protected Overrides Function BuildMessageXML() As String
		Dim oDoc As XmlDocument
		Dim oRoot As XmlNode

    oDoc = New XmlDocument
    ' The root element is named after the MessageType enum's name. There is no Try block here, so
    ' an exception from SaveAttribute propagates to the caller.
    oRoot = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    oDoc.AppendChild(oRoot)

    Call XMLUtil.SaveAttribute(oRoot, "AccountID", AccountID)
    Call XMLUtil.SaveAttribute(oRoot, "Number", AccountNumber)
    Call XMLUtil.SaveAttribute(oRoot, "Balance", mdBalance)
    Call XMLUtil.SaveAttribute(oRoot, "Margin", mdMargin)
    ' Nullable values are handed to SaveAttribute as they are; how Nothing appears in the XML is
    ' decided by XMLUtil.
    Call XMLUtil.SaveAttribute(oRoot, "WorkingDelta", mdWorkingDelta)
    Call XMLUtil.SaveAttribute(oRoot, "FilledDelta", mdFilledDelta)
    Call XMLUtil.SaveAttribute(oRoot, "PL", mdPL)
    Call XMLUtil.SaveAttribute(oRoot, "OvernightUPL", mdOvernightUPL)
    Call XMLUtil.SaveAttribute(oRoot, "RPL", mdRPL)
    Call XMLUtil.SaveAttribute(oRoot, "UPL", mdUPL)
    ' The status is saved as its integer value, not its enum name, so XML readers see a number.
    Call XMLUtil.SaveAttribute(oRoot, "Status", CInt(meStatus))
    Call XMLUtil.SaveAttribute(oRoot, "Cash", mdCash)
    Call XMLUtil.SaveAttribute(oRoot, "NetEquity", mdNetEquity)
    Call XMLUtil.SaveAttribute(oRoot, "MinBalance", mdMinBalance)
    ' XML keys are set independently of property names. These two are LossLitPercent and LossLit,
    ' and anything reading this XML must use those exact keys.
    Call XMLUtil.SaveAttribute(oRoot, "LossLitPercent", mdLossLimitPercent)
    Call XMLUtil.SaveAttribute(oRoot, "LossLit", mdLossLimit)
    Call XMLUtil.SaveAttribute(oRoot, "WarningMargin", miWarningMargin)
    Call XMLUtil.SaveAttribute(oRoot, "WarningPL", miWarningPL)
    Call XMLUtil.SaveAttribute(oRoot, "WarningLL", miWarningLL)
    Call XMLUtil.SaveAttribute(oRoot, "WarningSummary", msWarningSummary)
    Call XMLUtil.SaveAttribute(oRoot, "WarningWorst", miWarningWorst)
    Call XMLUtil.SaveAttribute(oRoot, "TotalWorkingOrders", miTotalWorkingOrders)
    Call XMLUtil.SaveAttribute(oRoot, "TotalWorkingQuantity", miTotalWorkingQuantity)
    Call XMLUtil.SaveAttribute(oRoot, "TotalDayBuys", miTotalDayBuys)
    Call XMLUtil.SaveAttribute(oRoot, "TotalDaySells", miTotalDaySells)
    Call XMLUtil.SaveAttribute(oRoot, "Premium", mdPremium)
    Call XMLUtil.SaveAttribute(oRoot, "SettlementPL", mdSettlementPL)
    Call XMLUtil.SaveAttribute(oRoot, "PLPercent", msPLPercent)
    Call XMLUtil.SaveAttribute(oRoot, "FeesAndCommissions", mdFeesAndCommissions)
    Call XMLUtil.SaveAttribute(oRoot, "NetSettlementPL", mdNetSettlementPL)
    Call XMLUtil.SaveAttribute(oRoot, "NetPL", mdNetPL)
    Call XMLUtil.SaveAttribute(oRoot, "DayPL", mdDayPL)
    Call XMLUtil.SaveAttribute(oRoot, "NetLiq", mdNetLiq)
    Call XMLUtil.SaveAttribute(oRoot, "ImportedNetLiq", mdImportedNetLiq)
    ' Both dates are passed as Date values, so their text form comes from XMLUtil's formatting,
    ' not from the tick form used on the wire.
    Call XMLUtil.SaveAttribute(oRoot, "ImportedNetLiqDate", mdtImportedNetLiqDate)
    Call XMLUtil.SaveAttribute(oRoot, "PrevImportedNetLiq", mdPrevImportedNetLiq)
    Call XMLUtil.SaveAttribute(oRoot, "PrevImportedNetLiqDate", mdtPrevImportedNetLiqDate)
    Call XMLUtil.SaveAttribute(oRoot, "NetEquitySettle", mdNetEquitySettle)
    ' The key here is NetEquitydPoint; the three mid-price UPL keys below likewise use the stems
    ' written here rather than the property names.
    Call XMLUtil.SaveAttribute(oRoot, "NetEquitydPoint", mdNetEquityMidPoint)
    Call XMLUtil.SaveAttribute(oRoot, "NetEquityTheo", mdNetEquityTheo)

    ' The nine UPL attributes follow the same settle, mid-price and theo grouping as the fields
    ' and the byte layout.
    Call XMLUtil.SaveAttribute(oRoot, "UPLPrevDayHeldSettleSettle", mdUPLPrevDayHeldSettleSettle)
    Call XMLUtil.SaveAttribute(oRoot, "UPLCurDayHeldSettle", mdUPLCurDayHeldSettle)
    Call XMLUtil.SaveAttribute(oRoot, "UPLTotalSettle", mdUPLTotalSettle)
    Call XMLUtil.SaveAttribute(oRoot, "UPLPrevDaydPrice", mdUPLPrevDayMidPrice)
    Call XMLUtil.SaveAttribute(oRoot, "UPLCurDaydPrice", mdUPLCurDayMidPrice)
    Call XMLUtil.SaveAttribute(oRoot, "UPLTotaldPrice", mdUPLTotalMidPrice)
    Call XMLUtil.SaveAttribute(oRoot, "UPLPrevDayTheo", mdUPLPrevDayTheo)
    Call XMLUtil.SaveAttribute(oRoot, "UPLCurDayTheo", mdUPLCurDayTheo)
    Call XMLUtil.SaveAttribute(oRoot, "UPLTotalTheo", mdUPLTotalTheo)

    ' Returns only the root element's markup, with all values as attributes and no child elements.
    Return oRoot.OuterXml
	End Function
End Class
