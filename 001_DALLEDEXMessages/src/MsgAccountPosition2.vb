' Holds one account's position in one market as a versioned message. It carries counts of buys,
' sells and working orders, profit, margin, fee and auto-liquidation values, and a set of nullable
' prices. Each property setter compares the new value with the stored one and raises the public
' Changed flag only on a real difference, so a caller can tell whether anything moved since the
' message was built or parsed. BuildMessageBytes writes the fields in a fixed binary order, and
' ParseMessageBytes reads them back in that same order, reading each later block only when the
' incoming MessageVersion is high enough and filling defaults otherwise. BuildMessageXML renders
' the same state as attributes of a single XML element.
Imports System.IO
Imports System.Text
Imports System.Xml

''' ***************************************************************************************
''' <summary>Account Position</summary>
''' 
''' <remarks>
''' 3/2014 - MsgAccountPosition2 is the same as MsgAccountPosition, with two main changes:
''' All properties are named differently, and the AverageOpenPrice is stored inside this message rather than the contractstatistics.  This way when a market changes additional ticksizes etc the AOP can be updated from RMSLink without needing to removedown or request a new account position.
''' Additionally, all price fields have the ability to be set and retrieved as Prices, and the true raw price internally converted to the appropriate external price 
''' based on markets that can be passed in to the pricefields.
'''</remarks>
''' ***************************************************************************************
Public Class MsgAccountPosition2 : Inherits Message

    ''' <summary>
    ''' Version stamped on messages built with the parameterless constructor. ParseMessageBytes
    ''' gates its last block on MessageVersion &gt; 17, so 18 is the lowest version whose payload
    ''' carries every field that BuildMessageBytes writes.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 18

    ''' <summary>
    ''' Identifier fields are plain public fields with no Changed tracking, and InitMessageData
    ''' starts them at "". AccountID is upper-cased when parsed but written exactly as given.
    ''' </summary>
    Public AccountID As String
    Public ExchangeID As String
    Public ContractID As String
    Public MarketID As String

    ''' <summary>
    ''' Backing fields for the tracked properties below. ParseMessageBytes assigns these fields
    ''' directly rather than through the properties, so parsing itself never raises Changed.
    ''' </summary>
    Private miBuys As Int32
    Private miSells As Int32
    Private miWorkingBuys As Integer
    Private miWorkingSells As Integer
    Private mdblRPL As Double
    Private mdblOvernightUPL As Double
    Private mdblMargin As Double
    Private mdblMP As Double
    Private miOvernightPosition As Int32
    Private miDayBuys As Int32
    Private miDaySells As Int32
    Private mdblCurrencyRate As Double
    Private mdTradeDate As Date
    Private menRiskStatus As ContractRiskStatus
    ''' <summary>
    ''' Public, unlike the other backing fields, so assigning it directly skips the Changed
    ''' bookkeeping that the Premium property performs.
    ''' </summary>
    Public mdblPremium As Double
    Private miTotalOpenVolume As Int32
    Private mdblLongMP As Double
    Private mdblShortMP As Double
    Private mdblFeesAndCommissions As Double


    ''' <summary>
    ''' These previous-period values are present only in payloads above version 6; older payloads
    ''' leave them at zero.
    ''' </summary>
    Private miPrevPosition As Int32
    Private mdblPrevMargin As Double
    Private mdblPrevRPL As Double
    Private mdblPrevUPL As Double

    ''' <summary>
    ''' Nullable so that "never set" is distinct from a zero price. The indexed properties return
    ''' Price.Zero for an unset value, while WritePrice and ReadPrice carry the nullable itself over
    ''' the wire.
    ''' </summary>
    Private moAverageOpenPrice As Price?
    Private moTotalOpenPrice As Price?
    Private moTotalBuyFillPrice As Price?
    Private moTotalSellFillPrice As Price?
    Private moDayTotalBuyFillPrice As Price?
    Private moDayTotalSellFillPrice As Price?

    ''' <summary>
    ''' Unlike the other prices, this one is exposed as Price? itself, so callers see Nothing when
    ''' no overnight price was set or received.
    ''' </summary>
    Private moTotalOvernightPrice As Price?

    ''' <summary>
    ''' The alerting margin and time back both AlertingMargin/AlertingTime and their obsolete T500
    ''' counterparts, so a write through either name is visible through the other.
    ''' </summary>
    Private mdMarginTime As Date
    Private mdblAlertingMargin As Double
    Private mdAlertingTime As Date

    ''' <summary>
    ''' Decimal margin values, carried in payloads from version 15 on.
    ''' </summary>
    Private mdecDayMargin As Decimal
    Private mdecFullMargin As Decimal
    Private mdecPreTradeMargin As Decimal
    ''' <summary>
    ''' Kept non-Nothing by InitMessageData, the MarginDetails setter and the parser, because
    ''' BuildMessageBytes hands it to BinaryWriter.Write, which needs an actual string.
    ''' </summary>
    Private msMarginDetails As String

    ''' <summary>
    ''' Auto-liquidation settings, carried in payloads from version 17 on. The times travel as tick
    ''' counts.
    ''' </summary>
    Private mbAutoLiqEnabled As Boolean
    Private mdAutoLiqLiquidationTime As Date
    Private mdAutoLiqHardCutoffTime As Date
    Private mdAutoLiqAlertTime As Date
    Private mdAutoLiqTicksBeforePriceLimit As Integer
    Private mdAutoLiqMaxPosition As Integer

    ''' <summary>
    ''' Raised by any property setter whose value actually changes. It is cleared by both
    ''' constructors and at the end of ParseMessageBytes; BuildMessageBytes leaves it as it is.
    ''' </summary>
    Public Changed As Boolean = False


    ''' <summary>
    ''' Each tracked property follows the same compare-assign-flag pattern. For example, with Buys
    ''' at 5, assigning 5 leaves Changed untouched, while assigning 6 stores 6 and sets Changed to
    ''' True.
    ''' </summary>
    Public Property Buys() As Int32

        Get

            Return (miBuys)

        End Get

        Set(ByVal Value As Int32)

            If miBuys <> Value Then

                miBuys = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property Sells() As Int32

        Get

            Return (miSells)

        End Get

        Set(ByVal Value As Int32)

            If miSells <> Value Then

                miSells = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property DayBuys() As Int32

        Get

            Return (miDayBuys)

        End Get

        Set(ByVal Value As Int32)

            If miDayBuys <> Value Then

                miDayBuys = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property DaySells() As Int32

        Get

            Return (miDaySells)

        End Get

        Set(ByVal Value As Int32)

            If miDaySells <> Value Then

                miDaySells = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property WorkingBuys() As Int32

        Get

            Return (miWorkingBuys)

        End Get

        Set(ByVal Value As Int32)

            If miWorkingBuys <> Value Then

                miWorkingBuys = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property WorkingSells() As Int32

        Get

            Return (miWorkingSells)

        End Get

        Set(ByVal Value As Int32)

            If miWorkingSells <> Value Then

                miWorkingSells = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property RPL() As Double

        Get

            Return (mdblRPL)

        End Get

        Set(ByVal Value As Double)

            If mdblRPL <> Value Then

                mdblRPL = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property OvernightUPL() As Double

        Get

            Return (mdblOvernightUPL)

        End Get

        Set(ByVal Value As Double)

            If mdblOvernightUPL <> Value Then

                mdblOvernightUPL = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property Margin() As Double

        Get

            Return (mdblMargin)

        End Get

        Set(ByVal Value As Double)

            If mdblMargin <> Value Then

                mdblMargin = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property MarginDetails() As String

        Get

            Return msMarginDetails

        End Get

        Set(ByVal Value As String)

            ' Nothing is turned into "" before the comparison, so this setter never stores Nothing
            ' and the later binary write of MarginDetails gets a string.
            If Value Is Nothing Then Value = ""

            If msMarginDetails <> Value Then

                msMarginDetails = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property MP() As Double

        Get

            Return (mdblMP)

        End Get

        Set(ByVal Value As Double)

            If mdblMP <> Value Then

                mdblMP = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property LongMP() As Double

        Get

            Return (mdblLongMP)

        End Get

        Set(ByVal Value As Double)

            If mdblLongMP <> Value Then

                mdblLongMP = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property ShortMP() As Double

        Get

            Return (mdblShortMP)

        End Get

        Set(ByVal Value As Double)

            If mdblShortMP <> Value Then

                mdblShortMP = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property OvernightPosition() As Int32

        Get

            Return (miOvernightPosition)

        End Get

        Set(ByVal Value As Int32)

            If miOvernightPosition <> Value Then

                miOvernightPosition = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property CurrencyRate() As Double

        Get

            Return (mdblCurrencyRate)

        End Get

        Set(ByVal Value As Double)

            If mdblCurrencyRate <> Value Then

                mdblCurrencyRate = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property TradeDate() As Date

        Get

            Return (mdTradeDate)

        End Get

        Set(ByVal Value As Date)

            If mdTradeDate <> Value Then

                mdTradeDate = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property RiskStatus() As ContractRiskStatus

        Get

            Return (menRiskStatus)

        End Get

        Set(ByVal Value As ContractRiskStatus)

            If menRiskStatus <> Value Then

                menRiskStatus = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property Premium() As Double

        Get

            Return (mdblPremium)

        End Get

        Set(ByVal Value As Double)

            If mdblPremium <> Value Then

                mdblPremium = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property TotalOpenVolume() As Int32

        Get

            Return (miTotalOpenVolume)

        End Get

        Set(ByVal Value As Int32)

            If miTotalOpenVolume <> Value Then

                miTotalOpenVolume = Value
                Changed = True

            End If

        End Set

    End Property

    ''' <summary>
    ''' This combined Double travels in the version-5 slot. The Decimal Fees, Commissions, FeesOther
    ''' and FeesAutoLiq below travel separately in the version-18 block, and nothing in this class
    ''' keeps the combined value in step with those four parts.
    ''' </summary>
    Public Property FeesAndCommissions() As Double

        Get

            Return (mdblFeesAndCommissions)

        End Get

        Set(ByVal Value As Double)

            If mdblFeesAndCommissions <> Value Then

                mdblFeesAndCommissions = Value
                Changed = True

            End If

        End Set

    End Property


    ''' <summary>
    ''' These Decimal properties use the same compare-assign-flag pattern. Their backing fields are
    ''' declared after the properties.
    ''' </summary>
    Public Property Fees() As Decimal
        Get
            Return mdecFees
        End Get
        Set(Value As Decimal)
            If mdecFees <> Value Then
                mdecFees = Value
                Changed = True
            End If

        End Set
    End Property
    Public Property Commissions() As Decimal
        Get
            Return mdecCommissions
        End Get
        Set(Value As Decimal)
            If mdecCommissions <> Value Then
                mdecCommissions = Value
                Changed = True
            End If

        End Set
    End Property
    Public Property FeesOther() As Decimal
        Get
            Return mdecFeesOther
        End Get
        Set(Value As Decimal)
            If mdecFeesOther <> Value Then
                mdecFeesOther = Value
                Changed = True
            End If

        End Set
    End Property
    Public Property FeesAutoLiq() As Decimal
        Get
            Return mdecFeesAutoLiq
        End Get
        Set(Value As Decimal)
            If mdecFeesAutoLiq <> Value Then
                mdecFeesAutoLiq = Value
                Changed = True
            End If

        End Set
    End Property
    ''' <summary>
    ''' Backing fields for the four Decimal fee properties; older payloads leave them at zero.
    ''' </summary>
    Private mdecFees As Decimal
    Private mdecFeesOther As Decimal
    Private mdecFeesAutoLiq As Decimal
    Private mdecCommissions As Decimal

    Public Property PrevPosition() As Int32

        Get

            Return (miPrevPosition)

        End Get

        Set(ByVal Value As Int32)

            If miPrevPosition <> Value Then

                miPrevPosition = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property PrevMargin() As Double

        Get

            Return (mdblPrevMargin)

        End Get

        Set(ByVal Value As Double)

            If mdblPrevMargin <> Value Then

                mdblPrevMargin = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property PrevRPL() As Double

        Get

            Return (mdblPrevRPL)

        End Get

        Set(ByVal Value As Double)

            If mdblPrevRPL <> Value Then

                mdblPrevRPL = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property PrevUPL() As Double

        Get

            Return (mdblPrevUPL)

        End Get

        Set(ByVal Value As Double)

            If mdblPrevUPL <> Value Then

                mdblPrevUPL = Value
                Changed = True

            End If

        End Set

    End Property



    ''' <summary>
    ''' As the Default property, it lets an instance be indexed directly, so msg(market) reads or
    ''' writes AverageOpenPrice. The getter returns the stored price unchanged, or Price.Zero when
    ''' none has been set or received.
    ''' </summary>
    Default Public Property AverageOpenPrice(ByVal poMarket As Price.IMarketConversion) As Price

        Get
            If moAverageOpenPrice.HasValue = True Then
                Return (moAverageOpenPrice.Value)
            Else
                Return (Price.Zero)

            End If

        End Get

        Set(ByVal value As Price)

            ' A Nullable Equals against a boxed Price is False while the field is unset. So the
            ' first assignment always stores the value and raises Changed, even when the value is
            ' Price.Zero.
            If moAverageOpenPrice.Equals(value) = False Then
                moAverageOpenPrice = value
                Changed = True
            End If

        End Set

    End Property

    ''' <summary>
    ''' Same pattern as AverageOpenPrice: the stored price or Price.Zero when unset, with the first
    ''' assignment always counted as a change.
    ''' </summary>
    Public Property TotalOpenPrice(ByVal poMarket As Price.IMarketConversion) As Price

        Get
            If moTotalOpenPrice.HasValue = True Then
                Return (moTotalOpenPrice.Value)
            Else
                Return (Price.Zero)

            End If

        End Get

        Set(ByVal value As Price)

            If moTotalOpenPrice.Equals(value) = False Then
                moTotalOpenPrice = value
                Changed = True
            End If

        End Set

    End Property
    Public Property TotalBuyFillPrice(ByVal poMarket As Price.IMarketConversion) As Price

        Get
            If moTotalBuyFillPrice.HasValue = True Then
                Return (moTotalBuyFillPrice.Value)
            Else
                Return (Price.Zero)

            End If

        End Get

        Set(ByVal value As Price)

            If moTotalBuyFillPrice.Equals(value) = False Then
                moTotalBuyFillPrice = value
                Changed = True
            End If

        End Set

    End Property
    Public Property TotalSellFillPrice(ByVal poMarket As Price.IMarketConversion) As Price

        Get
            If moTotalSellFillPrice.HasValue = True Then
                Return (moTotalSellFillPrice.Value)
            Else
                Return (Price.Zero)

            End If

        End Get

        Set(ByVal value As Price)

            If moTotalSellFillPrice.Equals(value) = False Then
                moTotalSellFillPrice = value
                Changed = True
            End If

        End Set

    End Property
    Public Property DayTotalBuyFillPrice(ByVal poMarket As Price.IMarketConversion) As Price

        Get
            If moDayTotalBuyFillPrice.HasValue = True Then
                Return (moDayTotalBuyFillPrice.Value)
            Else
                Return (Price.Zero)

            End If

        End Get

        Set(ByVal value As Price)

            If moDayTotalBuyFillPrice.Equals(value) = False Then
                moDayTotalBuyFillPrice = value
                Changed = True
            End If

        End Set

    End Property
    Public Property DayTotalSellFillPrice(ByVal poMarket As Price.IMarketConversion) As Price

        Get
            If moDayTotalSellFillPrice.HasValue = True Then
                Return (moDayTotalSellFillPrice.Value)
            Else
                Return (Price.Zero)

            End If

        End Get

        Set(ByVal value As Price)

            If moDayTotalSellFillPrice.Equals(value) = False Then
                moDayTotalSellFillPrice = value
                Changed = True
            End If

        End Set

    End Property
    ''' <summary>
    ''' Both sides of the comparison in the setter are nullable, so assigning Nothing to an unset
    ''' field counts as no change, while assigning any price to an unset field does count.
    ''' </summary>
    Public Property TotalOvernightPrice() As Price?

        Get

            '
            ' We really don't care about what market this is based on as we just want to send it back
            ' in the raw price so we can calculate the cost later
            Return (moTotalOvernightPrice)

        End Get

        Set(Value As Price?)

            If moTotalOvernightPrice.Equals(Value) = False Then

                moTotalOvernightPrice = Value
                Changed = True

            End If

        End Set

    End Property

    ''' <summary>
    ''' Carried with AlertingMargin and AlertingTime in the version-13 block.
    ''' </summary>
    Public Property MarginTime() As Date

        Get

            Return (mdMarginTime)

        End Get

        Set(ByVal Value As Date)

            If (mdMarginTime <> Value) Then

                mdMarginTime = Value
                Changed = True

            End If

        End Set

    End Property


    ''' <summary>
    ''' Obsolete alias sharing mdblAlertingMargin with AlertingMargin.
    ''' </summary>
    <Obsolete("T500 Decommissioned - Use AlertingMargin")>
    Public Property T500AlertingMargin() As Double

        Get

            Return (mdblAlertingMargin)

        End Get

        Set(ByVal Value As Double)

            If mdblAlertingMargin <> Value Then

                mdblAlertingMargin = Value
                Changed = True

            End If

        End Set

    End Property


    ''' <summary>
    ''' Obsolete alias sharing mdAlertingTime with AlertingTime.
    ''' </summary>
    <Obsolete("T500 Decommissioned - Use AlertingTime")>
    Public Property T500AlertingTime() As Date

        Get

            Return (mdAlertingTime)

        End Get

        Set(ByVal Value As Date)

            If (mdAlertingTime <> Value) Then

                mdAlertingTime = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property AlertingMargin() As Double

        Get

            Return (mdblAlertingMargin)

        End Get

        Set(ByVal Value As Double)

            If mdblAlertingMargin <> Value Then

                mdblAlertingMargin = Value
                Changed = True

            End If

        End Set

    End Property


    Public Property AlertingTime() As Date

        Get

            Return (mdAlertingTime)

        End Get

        Set(ByVal Value As Date)

            If (mdAlertingTime <> Value) Then

                mdAlertingTime = Value
                Changed = True

            End If

        End Set

    End Property


    Public Property DayMargin() As Decimal

        Get

            Return (mdecDayMargin)

        End Get

        Set(ByVal Value As Decimal)

            If mdecDayMargin <> Value Then

                mdecDayMargin = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property FullMargin() As Decimal

        Get

            Return (mdecFullMargin)

        End Get

        Set(ByVal Value As Decimal)

            If mdecFullMargin <> Value Then

                mdecFullMargin = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property PreTradeMargin() As Decimal

        Get

            Return (mdecPreTradeMargin)

        End Get

        Set(ByVal Value As Decimal)

            If mdecPreTradeMargin <> Value Then

                mdecPreTradeMargin = Value
                Changed = True

            End If

        End Set

    End Property


    Public Property AutoLiqEnabled() As Boolean

        Get

            Return (mbAutoLiqEnabled)

        End Get

        Set(ByVal Value As Boolean)

            If (mbAutoLiqEnabled <> Value) Then

                mbAutoLiqEnabled = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property AutoLiqLiquidationTime() As Date

        Get

            Return (mdAutoLiqLiquidationTime)

        End Get

        Set(ByVal Value As Date)

            If (mdAutoLiqLiquidationTime <> Value) Then

                mdAutoLiqLiquidationTime = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property AutoLiqHardCutoffTime() As Date

        Get

            Return (mdAutoLiqHardCutoffTime)

        End Get

        Set(ByVal Value As Date)

            If (mdAutoLiqHardCutoffTime <> Value) Then

                mdAutoLiqHardCutoffTime = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property AutoLiqAlertTime() As Date

        Get

            Return (mdAutoLiqAlertTime)

        End Get

        Set(ByVal Value As Date)

            If (mdAutoLiqAlertTime <> Value) Then

                mdAutoLiqAlertTime = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property AutoLiqTicksBeforePriceLimit() As Integer

        Get

            Return (mdAutoLiqTicksBeforePriceLimit)

        End Get

        Set(ByVal Value As Integer)

            If (mdAutoLiqTicksBeforePriceLimit <> Value) Then

                mdAutoLiqTicksBeforePriceLimit = Value
                Changed = True

            End If

        End Set

    End Property

    Public Property AutoLiqMaxPosition() As Integer

        Get

            Return (mdAutoLiqMaxPosition)

        End Get

        Set(ByVal Value As Integer)

            If (mdAutoLiqMaxPosition <> Value) Then

                mdAutoLiqMaxPosition = Value
                Changed = True

            End If

        End Set

    End Property


    ''' <summary>
    ''' Creates an empty message stamped with this class's current version.
    ''' </summary>
    Public Sub New()

        MyBase.New(MessageType.AccountPosition2, MessageCategory.Account, mciMessageVersion)

        ' Cleared after the base constructor returns, so a new message starts out unchanged
        ' whatever was assigned during base construction.
        Changed = False

    End Sub

    ''' <summary>
    ''' Builds a message from a received payload, passing the sender's version and the bytes to the
    ''' base along with this class's current version.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())

        MyBase.New(MessageType.AccountPosition2, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)

        ' Cleared here as well, so a message built from bytes starts out unchanged.
        Changed = False

    End Sub

    Protected Overrides Sub InitMessageData()
        '
        ' IGNORE LIBRARY FORMATTING
        '

        AccountID = ""
        ' Strings start as "" rather than Nothing, because the string writers in BuildMessageBytes
        ' need an actual string.
        ExchangeID = ""
        ContractID = ""
        MarketID = ""
        msMarginDetails = ""

    End Sub

    ''' <summary>
    ''' The write order here is the wire format: ParseMessageBytes reads the same slots in the same
    ''' order. Any insertion, removal or reordering shifts every later field for both sides, which
    ''' is why retired slots are still written as zeros.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oStream As New MemoryStream()
        ' UTF-8 matches the encoding the parser's BinaryReader uses for strings.
        Dim oWriter As New BinaryWriter(oStream, Encoding.UTF8)

        ' AccountID and MarketID use the short-string helper, while ExchangeID and ContractID
        ' later use BinaryWriter's own length-prefixed string. Each pair must be read back with
        ' the matching method.
        Message.WriteShortString(oWriter, AccountID)
        Message.WriteShortString(oWriter, MarketID)

        oWriter.Write(miBuys)
        oWriter.Write(miSells)
        oWriter.Write(miWorkingBuys)
        oWriter.Write(miWorkingSells)
        oWriter.Write(mdblRPL)
        oWriter.Write(mdblOvernightUPL)
        oWriter.Write(mdblMargin)
        ' Zero placeholder for the slot the parser reads and discards right after Margin.
        oWriter.Write(0.0)
        oWriter.Write(miOvernightPosition)

        oWriter.Write(mdblCurrencyRate)
        ' Two placeholders matching the two reads the parser discards after CurrencyRate.
        oWriter.Write(0.0)
        oWriter.Write(0.0)

        ' Dates are sent as Int64 ticks and rebuilt with New Date(ticks), so the DateTime Kind is
        ' not carried.
        oWriter.Write(mdTradeDate.Ticks)

        ' From here on, the writes follow the parser's version blocks in order: MP for version 2,
        ' Premium for 3, placeholder plus TotalOpenVolume for 4, FeesAndCommissions for 5,
        ' Long/Short for 6, Prev values for 7, and Day counts for 8.
        oWriter.Write(mdblMP)
        oWriter.Write(mdblPremium)

        oWriter.Write(0.0) ' Was RequiredMargin

        oWriter.Write(miTotalOpenVolume)
        oWriter.Write(mdblFeesAndCommissions)
        oWriter.Write(mdblLongMP)
        oWriter.Write(mdblShortMP)

        oWriter.Write(miPrevPosition)
        oWriter.Write(mdblPrevMargin)
        oWriter.Write(mdblPrevRPL)
        oWriter.Write(mdblPrevUPL)

        oWriter.Write(miDayBuys)
        oWriter.Write(miDaySells)

        ' Two placeholders filling the version-9 block, which the parser reads only to advance
        ' past.
        oWriter.Write(0.0)
        oWriter.Write(0.0)

        ' These six prices form the version-10 block and must stay in the order the parser assigns
        ' them.
        Message.WritePrice(oWriter, moAverageOpenPrice)
        Message.WritePrice(oWriter, moTotalOpenPrice)
        Message.WritePrice(oWriter, moTotalBuyFillPrice)
        Message.WritePrice(oWriter, moTotalSellFillPrice)
        Message.WritePrice(oWriter, moDayTotalBuyFillPrice)
        Message.WritePrice(oWriter, moDayTotalSellFillPrice)

        '
        ' No longer used
        '
        Message.Write7BitInt(oWriter, 0)

        ' The zero 7-bit integer above and this price form the version-11 block; the parser
        ' discards the integer.
        Message.WritePrice(oWriter, moTotalOvernightPrice)

        ' The enum travels as a 7-bit integer in the version-12 block.
        Message.Write7BitInt(oWriter, menRiskStatus)

        ' The version-13 block, written in the same order as the parser reads it: margin time,
        ' alerting margin, alerting time.
        Message.Write7BitDatetime(oWriter, mdMarginTime)
        oWriter.Write(mdblAlertingMargin)
        Message.Write7BitDatetime(oWriter, mdAlertingTime)

        ' The version-14 block: two length-prefixed strings.
        oWriter.Write(ExchangeID)
        oWriter.Write(ContractID)

        ' The three Decimal margins form the version-15 block, and MarginDetails alone forms the
        ' version-16 block.
        Message.Write7BitDecimal(oWriter, mdecDayMargin)
        Message.Write7BitDecimal(oWriter, mdecFullMargin)
        Message.Write7BitDecimal(oWriter, mdecPreTradeMargin)
        oWriter.Write(MarginDetails)

        ' The version-17 block: a flag, three tick counts and two Int32 values.
        Message.WriteBoolean(oWriter, mbAutoLiqEnabled)
        oWriter.Write(mdAutoLiqLiquidationTime.Ticks)
        oWriter.Write(mdAutoLiqHardCutoffTime.Ticks)
        oWriter.Write(mdAutoLiqAlertTime.Ticks)
        oWriter.Write(mdAutoLiqTicksBeforePriceLimit)
        oWriter.Write(mdAutoLiqMaxPosition)

        ' The version-18 block. Commissions comes before Fees here, and the parser reads them in
        ' that same order.
        Message.Write7BitDecimal(oWriter, mdecCommissions)
        Message.Write7BitDecimal(oWriter, mdecFees)
        Message.Write7BitDecimal(oWriter, mdecFeesOther)
        Message.Write7BitDecimal(oWriter, mdecFeesAutoLiq)

        Return (oStream.ToArray())

    End Function

    ''' <summary>
    ''' Reads the slots that BuildMessageBytes writes, in the same order. Each If MessageVersion
    ''' &gt; n block holds the fields added at version n+1, and most of them fall back to defaults
    ''' when the payload is older. For example, a version-3 payload yields MP and Premium, then
    ''' TotalOpenVolume, FeesAndCommissions, Long/Short and Prev values all zero, RiskStatus
    ''' Unknown, empty ExchangeID, ContractID and MarginDetails, auto-liquidation disabled, and zero
    ''' fees.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())

        Dim oStream As New MemoryStream(pbData)
        Dim oReader As New BinaryReader(oStream, Encoding.UTF8)

        ' AccountID is upper-cased on read, so "ab12" sent by a peer arrives as "AB12".
        ' BuildMessageBytes writes it without upper-casing.
        AccountID = UCase(Message.ReadShortString(oReader))
        MarketID = Message.ReadShortString(oReader)

        miBuys = oReader.ReadInt32()
        miSells = oReader.ReadInt32()
        miWorkingBuys = oReader.ReadInt32()
        miWorkingSells = oReader.ReadInt32()
        mdblRPL = oReader.ReadDouble()
        mdblOvernightUPL = oReader.ReadDouble()
        mdblMargin = oReader.ReadDouble()
        oReader.ReadDouble() ' Was RequiredMargin
        miOvernightPosition = oReader.ReadInt32()
        mdblCurrencyRate = oReader.ReadDouble()
        ' Discards the two placeholder doubles written after CurrencyRate.
        oReader.ReadDouble()
        oReader.ReadDouble()

        ' Rebuilds the trade date from the tick count the writer stored.
        mdTradeDate = New Date(oReader.ReadInt64())

        ' Version-1 payloads end after TradeDate, so every block from here on takes its default.
        If (MessageVersion > 1) Then
            mdblMP = oReader.ReadDouble()
        Else
            mdblMP = 0
        End If

        If (MessageVersion > 2) Then
            mdblPremium = oReader.ReadDouble()
        Else
            mdblPremium = 0
        End If

        If (MessageVersion > 3) Then

            ' Consumes the placeholder that precedes TotalOpenVolume in the version-4 block.
            oReader.ReadDouble() ' Was RequiredMargin
            miTotalOpenVolume = oReader.ReadInt32()

        Else
            miTotalOpenVolume = 0
        End If

        If (MessageVersion > 4) Then
            mdblFeesAndCommissions = oReader.ReadDouble()
        Else
            mdblFeesAndCommissions = 0
        End If

        If (MessageVersion > 5) Then
            mdblLongMP = oReader.ReadDouble()
            mdblShortMP = oReader.ReadDouble()
        Else
            mdblLongMP = 0
            mdblShortMP = 0
        End If

        If (MessageVersion > 6) Then
            miPrevPosition = oReader.ReadInt32()
            mdblPrevMargin = oReader.ReadDouble()
            mdblPrevRPL = oReader.ReadDouble()
            mdblPrevUPL = oReader.ReadDouble()
        Else
            miPrevPosition = 0
            mdblPrevMargin = 0
            mdblPrevRPL = 0
            mdblPrevUPL = 0
        End If

        If (MessageVersion > 7) Then
            miDayBuys = oReader.ReadInt32()
            miDaySells = oReader.ReadInt32()
        Else
            miDayBuys = 0
            miDaySells = 0
        End If

        If (MessageVersion > 8) Then
            ' Both doubles are read only to advance the stream past the version-9 block.
            oReader.ReadDouble()
            oReader.ReadDouble()
        End If

        If (MessageVersion > 9) Then
            moAverageOpenPrice = Message.ReadPrice(oReader)
            moTotalOpenPrice = Message.ReadPrice(oReader)
            moTotalBuyFillPrice = Message.ReadPrice(oReader)
            moTotalSellFillPrice = Message.ReadPrice(oReader)
            moDayTotalBuyFillPrice = Message.ReadPrice(oReader)
            moDayTotalSellFillPrice = Message.ReadPrice(oReader)
        Else
            ' An empty Price? marks each price as unset, so the indexed getters return Price.Zero
            ' for payloads older than version 10.
            moAverageOpenPrice = New Price?
            moTotalOpenPrice = New Price?
            moTotalBuyFillPrice = New Price?
            moTotalSellFillPrice = New Price?
            moDayTotalBuyFillPrice = New Price?
            moDayTotalSellFillPrice = New Price?
        End If

        'This is no longer used
        If (MessageVersion > 10) Then
            ' Consumes the integer that BuildMessageBytes writes as zero ahead of
            ' TotalOvernightPrice.
            Message.Read7BitInt(oReader)
            moTotalOvernightPrice = Message.ReadPrice(oReader)
        End If

        Dim s As Double


        If (MessageVersion > 11) Then

            ' The 7-bit integer is assigned to the enum as it stands; payloads without this block
            ' report Unknown.
            menRiskStatus = Message.Read7BitInt(oReader)

        Else
            menRiskStatus = ContractRiskStatus.Unknown
        End If

        If (MessageVersion > 12) Then

            mdMarginTime = Message.Read7BitDatetime(oReader)
            s = oReader.ReadDouble()
            mdblAlertingMargin = s
            mdAlertingTime = Message.Read7BitDatetime(oReader)
        End If

        If (MessageVersion > 13) Then

            ' BinaryReader.ReadString matches the length-prefixed strings that BinaryWriter.Write
            ' produces for these two IDs.
            ExchangeID = oReader.ReadString()
            ContractID = oReader.ReadString()

        Else

            ExchangeID = ""
            ContractID = ""

        End If

        If (MessageVersion > 14) Then

            ' Reads the three Decimal margins in the order they were written.
            mdecDayMargin = Message.Read7BitDecimal(oReader)
            mdecFullMargin = Message.Read7BitDecimal(oReader)
            mdecPreTradeMargin = Message.Read7BitDecimal(oReader)
        End If

        If (MessageVersion > 15) Then

            msMarginDetails = oReader.ReadString()

        Else

            msMarginDetails = ""

        End If

        If (MessageVersion > 16) Then

            ' The three times come back from tick counts in the order liquidation, hard cutoff,
            ' alert.
            mbAutoLiqEnabled = Message.ReadBoolean(oReader)
            mdAutoLiqLiquidationTime = New Date(oReader.ReadInt64())
            mdAutoLiqHardCutoffTime = New Date(oReader.ReadInt64())
            mdAutoLiqAlertTime = New Date(oReader.ReadInt64())
            mdAutoLiqTicksBeforePriceLimit = oReader.ReadInt32()
            mdAutoLiqMaxPosition = oReader.ReadInt32()
        Else

            mbAutoLiqEnabled = False
            ' Assigning Nothing to a Date gives its default value, Date.MinValue.
            mdAutoLiqLiquidationTime = Nothing
            mdAutoLiqHardCutoffTime = Nothing
            mdAutoLiqAlertTime = Nothing
            mdAutoLiqTicksBeforePriceLimit = 0
            mdAutoLiqMaxPosition = 0

        End If

        If (MessageVersion > 17) Then

            ' Read order must match the write order: Commissions, Fees, FeesOther, FeesAutoLiq.
            mdecCommissions = Message.Read7BitDecimal(oReader)
            mdecFees = Message.Read7BitDecimal(oReader)
            mdecFeesOther = Message.Read7BitDecimal(oReader)
            mdecFeesAutoLiq = Message.Read7BitDecimal(oReader)

        Else

            ' Payloads older than version 18 carry no split fees, so all four parts read as zero.
            mdecCommissions = 0.0D
            mdecFees = 0.0D
            mdecFeesOther = 0.0D
            mdecFeesAutoLiq = 0.0D

        End If

        '
        ' Went through all of the properties so nothing should be
        ' changed
        Changed = False

    End Sub


    ''' <summary>
    ''' Renders the current field values as attributes of one element named after the message type.
    ''' Placeholder and discarded binary slots have no attribute, and the nullable prices are handed
    ''' to SaveAttribute as they stand.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        '
        ' IGNORE LIBRARY FORMATTING
        '

        Dim oDoc As New XmlDocument
        Dim oNode As XmlNode

        ' The element is created on the document and appended so that SaveAttribute has an owner
        ' document to add attributes to.
        oNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        oDoc.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(oNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oNode, "ContractID", ContractID)
        XMLUtil.SaveAttribute(oNode, "MarketID", MarketID)

        ' Attribute names follow the property names, while the values come straight from the
        ' backing fields.
        XMLUtil.SaveAttribute(oNode, "Buys", miBuys)
        XMLUtil.SaveAttribute(oNode, "Sells", miSells)
        XMLUtil.SaveAttribute(oNode, "WorkingBuys", miWorkingBuys)
        XMLUtil.SaveAttribute(oNode, "WorkingSells", miWorkingSells)
        XMLUtil.SaveAttribute(oNode, "RPL", mdblRPL)
        XMLUtil.SaveAttribute(oNode, "OvernightUPL", mdblOvernightUPL)
        XMLUtil.SaveAttribute(oNode, "Margin", mdblMargin)
        XMLUtil.SaveAttribute(oNode, "MP", mdblMP)
        XMLUtil.SaveAttribute(oNode, "LongMP", mdblLongMP)
        XMLUtil.SaveAttribute(oNode, "ShortMP", mdblShortMP)
        XMLUtil.SaveAttribute(oNode, "OvernightPosition", miOvernightPosition)
        XMLUtil.SaveAttribute(oNode, "TotalOvernightPrice", moTotalOvernightPrice)
        XMLUtil.SaveAttribute(oNode, "CurrencyRate", mdblCurrencyRate)
        XMLUtil.SaveAttribute(oNode, "TradeDate", mdTradeDate)
        XMLUtil.SaveAttribute(oNode, "RiskStatus", menRiskStatus)
        XMLUtil.SaveAttribute(oNode, "Premium", mdblPremium)
        XMLUtil.SaveAttribute(oNode, "TotalOpenVolume", miTotalOpenVolume)
        XMLUtil.SaveAttribute(oNode, "FeesAndCommissions", mdblFeesAndCommissions)
        XMLUtil.SaveAttribute(oNode, "PrevPosition", miPrevPosition)
        XMLUtil.SaveAttribute(oNode, "PrevMargin", mdblPrevMargin)
        XMLUtil.SaveAttribute(oNode, "PrevRPL", mdblPrevRPL)
        XMLUtil.SaveAttribute(oNode, "PrevUPL", mdblPrevUPL)
        XMLUtil.SaveAttribute(oNode, "DayBuys", miDayBuys)
        XMLUtil.SaveAttribute(oNode, "DaySells", miDaySells)
        XMLUtil.SaveAttribute(oNode, "AverageOpenPrice", moAverageOpenPrice)
        XMLUtil.SaveAttribute(oNode, "TotalOpenPrice", moTotalOpenPrice)
        XMLUtil.SaveAttribute(oNode, "TotalBuyFillPrice", moTotalBuyFillPrice)
        XMLUtil.SaveAttribute(oNode, "TotalSellFillPrice", moTotalSellFillPrice)
        XMLUtil.SaveAttribute(oNode, "DayTotalBuyFillPrice", moDayTotalBuyFillPrice)
        XMLUtil.SaveAttribute(oNode, "DayTotalSellFillPrice", moDayTotalSellFillPrice)
        XMLUtil.SaveAttribute(oNode, "MarginTime", mdMarginTime)
        XMLUtil.SaveAttribute(oNode, "AlertingMargin", mdblAlertingMargin)
        XMLUtil.SaveAttribute(oNode, "AlertingTime", mdAlertingTime)

        XMLUtil.SaveAttribute(oNode, "DayMargin", mdecDayMargin)
        XMLUtil.SaveAttribute(oNode, "FullMargin", mdecFullMargin)
        XMLUtil.SaveAttribute(oNode, "PreTradeMargin", mdecPreTradeMargin)
        XMLUtil.SaveAttribute(oNode, "MarginDetails", msMarginDetails)

        XMLUtil.SaveAttribute(oNode, "AutoLiqEnabled", mbAutoLiqEnabled)
        XMLUtil.SaveAttribute(oNode, "AutoLiqLiquidationTime", mdAutoLiqLiquidationTime)
        XMLUtil.SaveAttribute(oNode, "AutoLiqHardCutoffTime", mdAutoLiqHardCutoffTime)
        XMLUtil.SaveAttribute(oNode, "AutoLiqAlertTime", mdAutoLiqAlertTime)
        XMLUtil.SaveAttribute(oNode, "AutoLiqTicksBeforePriceLimit", mdAutoLiqTicksBeforePriceLimit)
        XMLUtil.SaveAttribute(oNode, "AutoLiqMaxPosition", mdAutoLiqMaxPosition)

        XMLUtil.SaveAttribute(oNode, "Commissions", mdecCommissions)
        XMLUtil.SaveAttribute(oNode, "Fees", mdecFees)
        XMLUtil.SaveAttribute(oNode, "FeesOther", mdecFeesOther)
        XMLUtil.SaveAttribute(oNode, "FeesAutoLiq", mdecFeesAutoLiq)

        ' Returns only the element's markup, with no XML declaration.
        Return (oNode.OuterXml)

    End Function

End Class
