Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>
''' Chart data files and blobs. Every format holds the same records: a change kind
''' (ChartDataChange), a time, and named values. The text formats (Text / .T4C, CSV) write one
''' record a line, "Change|TimeTicks|Name=Value|..." (',' in place of '|' for CSV; '\' escapes the
''' separator, '\' and line breaks in values). The binary formats (Bin, Binary, DB3,
''' T4ConsolidatedChartData) write each record as Int32 change, Int64 time ticks, Int32 value count
''' and the names and values as length-prefixed strings. File names follow
''' "EXCHANGE-CONTRACT[-MARKET]-yyyymmdd-DataType.ext" with ids made safe by ChartFormat.
''' </summary>
Public NotInheritable Class ChartFormat

    ''' <summary>What a converted reader or a writer keeps besides the market data.</summary>
    <Flags>
    Public Enum Options
        ''' <summary>
        ''' The values are bit flags and combine with Or. A writer tests each one with And, so All
        ''' (TradeDate, TTV and MarketID together, 7) keeps every optional record and value, and
        ''' None keeps only the market data.
        ''' </summary>
        None = 0
        ''' <summary>TradeDate and FinishTradeDate records.</summary>
        TradeDate = 1
        ''' <summary>The total traded volume on each trade.</summary>
        TTV = 2
        ''' <summary>MarketID records (needed when one blob holds several markets).</summary>
        MarketID = 4
        All = TradeDate Or TTV Or MarketID
    End Enum

    ''' <summary>
    ''' The constructor is private, so the class is never instantiated and only its shared helpers
    ''' are used.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function IsBinary(ByVal penFormat As ChartDataFormat) As Boolean
        ' Every format other than Text and CSV counts as binary. This one test picks both the
        ' reader class in ChartDataReader.Create and the writer stream in ChartDataWriter, so a
        ' new ChartDataFormat value is read and written as binary unless it is added here.
        Return penFormat <> ChartDataFormat.Text AndAlso penFormat <> ChartDataFormat.CSV
    End Function

    ''' <summary>
    ''' An id usable in file names and DDE topics: letters, digits, '_' and '.' stay, every other
    ''' character becomes "~XXXX" (its hex code), so '-' never appears.
    ''' </summary>
    Public Shared Function MarketIDToSafe(ByVal psID As String) As String
        ' A Nothing id gives an empty string rather than an exception, so callers can pass an
        ' unset id straight into a file name.
        If psID Is Nothing Then Return ""
        Dim loText As New StringBuilder
        For Each c As Char In psID
            ' AndAlso binds tighter than OrElse, so this reads as (ASCII letter or digit) or '_'
            ' or '.'. Letters above 127, such as 'é', are therefore encoded too.
            If Char.IsLetterOrDigit(c) AndAlso AscW(c) < 128 OrElse c = "_"c OrElse c = "."c Then
                loText.Append(c)
            Else
                ' Each other UTF-16 unit becomes '~' plus four upper-case hex digits. For example,
                ' "ES-H5" becomes "ES~002DH5". '~' itself is encoded as "~007E", so SafeToMarketID
                ' can always tell an escape from a literal character.
                loText.Append("~"c).Append(AscW(c).ToString("X4"))
            End If
        Next
        Return loText.ToString()
    End Function

    Public Shared Function ContractIDToSafe(ByVal psID As String) As String
        ' Contract ids use exactly the market id encoding, so both kinds of id decode with the
        ' same rule.
        Return MarketIDToSafe(psID)
    End Function

    Public Shared Function SafeToMarketID(ByVal psSafe As String) As String
        ' This reverses MarketIDToSafe. A Nothing input gives an empty string.
        If psSafe Is Nothing Then Return ""
        Dim loText As New StringBuilder
        Dim i As Integer = 0
        While i < psSafe.Length
            Dim liCode As Integer
            ' An escape needs '~' followed by four more characters that parse as hex. The check i
            ' + 4 < Length makes sure those four characters exist. A '~' without them is copied as
            ' a plain character instead of throwing.
            If psSafe(i) = "~"c AndAlso i + 4 < psSafe.Length AndAlso
               Integer.TryParse(psSafe.Substring(i + 1, 4), NumberStyles.HexNumber, CultureInfo.InvariantCulture, liCode) Then
                ' Tracing "ES~002DH5": at i = 2 the text "002D" parses to 45, so '-' is appended.
                ' The index then skips all five characters of the escape.
                loText.Append(ChrW(liCode))
                i += 5
            Else
                loText.Append(psSafe(i))
                i += 1
            End If
        End While
        Return loText.ToString()
    End Function

    Public Shared Function SafeToContractID(ByVal psSafe As String) As String
        ' This shares the decoding of SafeToMarketID, matching ContractIDToSafe.
        Return SafeToMarketID(psSafe)
    End Function

End Class

''' <summary>One chart data record.</summary>
Public Class ChartDataRecord
    Public Property Change As ChartDataChange
    Public Property TimeTicks As Long
    ''' <summary>
    ''' Names are compared ordinally, so "TradePrice" and "tradeprice" are different keys. Writers
    ''' and readers must therefore use the exact casing.
    ''' </summary>
    Public ReadOnly Property Values As New Dictionary(Of String, String)(StringComparer.Ordinal)

    Public Sub New(ByVal penChange As ChartDataChange, ByVal plTimeTicks As Long)
        Change = penChange
        TimeTicks = plTimeTicks
    End Sub

    Public Sub SetValue(ByVal psName As String, ByVal poValue As Object)
        ' A Nothing value is ignored, so any value already stored under that name stays in place
        ' instead of being removed.
        If poValue Is Nothing Then Return
        If TypeOf poValue Is Date Then
            ' Dates are stored as their tick count, which GetDate in the reader turns back into a
            ' Date.
            Values(psName) = CDate(poValue).Ticks.ToString(CultureInfo.InvariantCulture)
        ElseIf TypeOf poValue Is [Enum] Then
            ' Enums are stored as their numeric value, not their name. The reader casts GetInteger
            ' back to the enum type.
            Values(psName) = Convert.ToInt32(poValue).ToString(CultureInfo.InvariantCulture)
        Else
            ' Everything else is stored in invariant form. A Boolean, for example, becomes "True",
            ' which is the text GetBoolean looks for.
            Values(psName) = Convert.ToString(poValue, CultureInfo.InvariantCulture)
        End If
    End Sub
End Class

''' <summary>
''' Reads chart data records. Read moves to the next record; the properties give the values of
''' the current record (the market definition and the market id carry on to later records).
''' </summary>
Public MustInherit Class ChartDataReader
    Implements IDisposable

    ''' <summary>
    ''' This is the current record. It stays Nothing until the first successful Read, and the Change
    ''' and Time properties check for that.
    ''' </summary>
    Private moRecord As ChartDataRecord
    ''' <summary>
    ''' Once set, this stays set. Later Read calls return False without calling ReadRecord again.
    ''' </summary>
    Private mbEof As Boolean
    ''' <summary>
    ''' This starts as the constructor's date and is replaced whenever a TradeDate or
    ''' FinishTradeDate record carries a TradeDate value.
    ''' </summary>
    Private mdTradeDate As Date
    ''' <summary>
    ''' This is the market the current record belongs to. It is updated by MarketID records and is
    ''' also what the conversion's market filter compares against.
    ''' </summary>
    Private msMarketID As String
    Private ReadOnly menDataType As ChartDataType
    Private ReadOnly menFormat As ChartDataFormat
    Private ReadOnly mlEndTicks As Long
    ''' <summary>
    ''' These are the definition values that carry forward (the names in msDefinitionNames).
    ''' GetString falls back to them when the current record lacks a value. They are cleared when a
    ''' new MarketID record starts another market.
    ''' </summary>
    Private ReadOnly moDefinition As New Dictionary(Of String, String)(StringComparer.Ordinal)
    ''' <summary>
    ''' This is the sum of TradeVolume over the trades since the last MarketID record.
    ''' TotalTradedVolume uses it when a trade carries no TTV value.
    ''' </summary>
    Private miRunningVolume As Integer

    Private Shared ReadOnly msDefinitionNames() As String = {"MinPriceIncrement", "Decimals", "PriceCode", "TickValue", "VTT", "MinCabPrice"}

    Protected Sub New(ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormat As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdEndTime As Date)
        mdTradeDate = pdTradeDate
        ' A Nothing market id is stored as "", so comparisons with msMarketID never meet Nothing.
        msMarketID = If(psMarketID, "")
        menFormat = penFormat
        menDataType = penDataType
        ' Only the tick count of the end time is kept, because Read compares it directly with each
        ' record's TimeTicks.
        mlEndTicks = pdEndTime.Ticks
    End Sub

    ''' <summary>The next record of the data, Nothing at the end.</summary>
    Protected MustOverride Function ReadRecord() As ChartDataRecord

#Region " Factories "

    Private Shared Function Create(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormat As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdEndTime As Date) As ChartDataReader
        ' The binary reader reads the stream itself. The text formats are wrapped in a UTF-8
        ' StreamReader.
        If ChartFormat.IsBinary(penFormat) Then Return New ChartDataReaderBin(poStream, pdTradeDate, psMarketID, penFormat, penDataType, pdEndTime)
        Return New ChartDataReaderText(New StreamReader(poStream, Encoding.UTF8), pdTradeDate, psMarketID, penFormat, penDataType, pdEndTime)
    End Function

    Public Shared Function GetChartDataReader(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormat As ChartDataFormat, ByVal penDataType As ChartDataType) As ChartDataReader
        ' Date.MaxValue as the end time means no record is cut off by time.
        Return Create(poStream, pdTradeDate, psMarketID, penFormat, penDataType, Date.MaxValue)
    End Function

    Public Shared Function GetChartDataReader(ByVal pbData As Byte(), ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormat As ChartDataFormat, ByVal penDataType As ChartDataType, Optional ByVal pdEndTime As Date = #12/31/9999 11:59:59 PM#) As ChartDataReader
        ' A Nothing array reads as an empty stream, so the first Read returns False. The
        ' MemoryStream is created read-only over the caller's array.
        Return Create(New MemoryStream(If(pbData, New Byte() {}), False), pdTradeDate, psMarketID, penFormat, penDataType, pdEndTime)
    End Function

    ''' <summary>A blob that names its markets itself (consolidated data).</summary>
    Public Shared Function GetChartDataReader(ByVal pbData As Byte(), ByVal pdTradeDate As Date, ByVal penFormat As ChartDataFormat, ByVal penDataType As ChartDataType) As ChartDataReader
        ' An empty starting market id is passed, so MarketID is "" until the blob's own MarketID
        ' record is read.
        Return GetChartDataReader(pbData, pdTradeDate, "", penFormat, penDataType)
    End Function

    ''' <summary>Data held in a string: the text formats as they are, the binary ones in base 64.</summary>
    Public Shared Function GetChartDataReader(ByVal psData As String, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormat As ChartDataFormat, ByVal penDataType As ChartDataType, Optional ByVal pdEndTime As Date = #12/31/9999 11:59:59 PM#) As ChartDataReader
        If ChartFormat.IsBinary(penFormat) Then
            ' Binary data in a string must be base 64, and Convert.FromBase64String throws
            ' FormatException if it is not. A Nothing or empty string becomes an empty blob.
            Return GetChartDataReader(If(String.IsNullOrEmpty(psData), New Byte() {}, Convert.FromBase64String(psData)), pdTradeDate, psMarketID, penFormat, penDataType, pdEndTime)
        End If
        ' Text data is read directly from the string with no decoding step. Nothing is treated as
        ' an empty string.
        Return New ChartDataReaderText(New StringReader(If(psData, "")), pdTradeDate, psMarketID, penFormat, penDataType, pdEndTime)
    End Function

#End Region

    ''' <summary>Moves to the next record; False at the end (or past the end time).</summary>
    Public Function Read() As Boolean
        ' This keeps the reader finished once the end has been reached, even if the source has
        ' more data.
        If mbEof Then Return False
        Dim loRecord As ChartDataRecord = ReadRecord()
        ' The first record timed after the end time ends the reading for good. Records after it
        ' are not read, even if they are timed earlier.
        If loRecord Is Nothing OrElse loRecord.TimeTicks > mlEndTicks Then
            mbEof = True
            Return False
        End If
        ' The new record must be current before the Select below, because GetString, GetDate and
        ' GetInteger read from moRecord first.
        moRecord = loRecord
        Select Case loRecord.Change
            Case ChartDataChange.MarketID
                ' The new id comes from the record's "MarketID" value. If that value is missing,
                ' the previous id stays.
                msMarketID = GetString("MarketID", msMarketID)
                ' Clearing the definition and the running volume here stops the new market from
                ' inheriting the old market's tick size or traded volume.
                moDefinition.Clear()
                miRunningVolume = 0
            Case ChartDataChange.TradeDate, ChartDataChange.FinishTradeDate
                mdTradeDate = GetDate("TradeDate", mdTradeDate)
            Case ChartDataChange.Trade
                ' A trade without a readable TradeVolume adds 0. For example, trades of 5 and then
                ' 3 lots leave the running volume at 8.
                miRunningVolume += GetInteger("TradeVolume")
        End Select
        ' This runs after the Select, so definition values carried by a MarketID record survive
        ' the Clear above. Any record, not only MarketDefinition, can update a definition value.
        For Each lsName As String In msDefinitionNames
            Dim lsValue As String = Nothing
            If loRecord.Values.TryGetValue(lsName, lsValue) Then moDefinition(lsName) = lsValue
        Next
        Return True
    End Function

    Public ReadOnly Property Eof As Boolean
        Get
            Return mbEof
        End Get
    End Property

    Public ReadOnly Property Record As ChartDataRecord
        Get
            Return moRecord
        End Get
    End Property

#Region " Value access "

    Private Function GetString(ByVal psName As String, Optional ByVal psDefault As String = "") As String
        Dim lsValue As String = Nothing
        ' Lookup order is the current record, then the carried-forward definition, then the
        ' default. A definition value on the current record therefore wins over the stored one.
        If moRecord IsNot Nothing AndAlso moRecord.Values.TryGetValue(psName, lsValue) Then Return lsValue
        If moDefinition.TryGetValue(psName, lsValue) Then Return lsValue
        Return psDefault
    End Function

    Private Function GetInteger(ByVal psName As String) As Integer
        Dim liValue As Integer
        ' If TryParse fails, liValue is set to 0. So a missing value, "", "abc" and "1.5" all read
        ' as 0, because NumberStyles.Integer allows no decimal point.
        Integer.TryParse(GetString(psName), NumberStyles.Integer, CultureInfo.InvariantCulture, liValue)
        Return liValue
    End Function

    Private Function GetDecimal(ByVal psName As String) As Decimal
        Dim ldValue As Decimal
        ' NumberStyles.Number accepts a sign, a '.' decimal point and ',' group separators in
        ' invariant form. Anything else reads as 0.
        Decimal.TryParse(GetString(psName), NumberStyles.Number, CultureInfo.InvariantCulture, ldValue)
        Return ldValue
    End Function

    Private Function GetPrice(ByVal psName As String) As Price
        ' A missing price reads as a Price of 0, not as no price.
        Return New Price(GetDecimal(psName))
    End Function

    Private Function GetBoolean(ByVal psName As String) As Boolean
        ' Only the text "True", in any casing, counts as true. A missing value and any other text
        ' read as False.
        Return String.Equals(GetString(psName), "True", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function GetDate(ByVal psName As String, Optional ByVal pdDefault As Date = Nothing) As Date
        Dim llTicks As Long
        ' The value is read as a tick count, the form ChartDataRecord.SetValue stores dates in. A
        ' missing or non-numeric value returns the default, which is Date.MinValue unless a
        ' default is passed.
        If Long.TryParse(GetString(psName), NumberStyles.Integer, CultureInfo.InvariantCulture, llTicks) Then Return New Date(llTicks)
        Return pdDefault
    End Function

#End Region

#Region " Record values "

    Public ReadOnly Property Format As ChartDataFormat
        Get
            Return menFormat
        End Get
    End Property

    Public ReadOnly Property DataType As ChartDataType
        Get
            Return menDataType
        End Get
    End Property

    Public ReadOnly Property TradeDate As Date
        Get
            Return mdTradeDate
        End Get
    End Property

    Public ReadOnly Property MarketID As String
        Get
            Return msMarketID
        End Get
    End Property

    Public ReadOnly Property Change As ChartDataChange
        Get
            ' Before the first Read, and before any record exists, this reports Unknown.
            Return If(moRecord Is Nothing, ChartDataChange.Unknown, moRecord.Change)
        End Get
    End Property

    Public ReadOnly Property Time As Date
        Get
            ' Record times are tick counts, so this rebuilds the Date from them. It is
            ' Date.MinValue before the first Read.
            Return If(moRecord Is Nothing, Date.MinValue, New Date(moRecord.TimeTicks))
        End Get
    End Property

    Public ReadOnly Property Mode As MarketMode
        Get
            ' This casts the stored number straight to the enum. A number with no matching
            ' MarketMode member comes through unchanged, and a missing one becomes 0.
            Return CType(GetInteger("Mode"), MarketMode)
        End Get
    End Property

    Public ReadOnly Property MinPriceIncrement As Price
        Get
            ' This is one of the carried-forward definition values, so it still answers on trade
            ' records that came after the market's definition record.
            Return GetPrice("MinPriceIncrement")
        End Get
    End Property

    Public ReadOnly Property Decimals As Integer
        Get
            Return GetInteger("Decimals")
        End Get
    End Property

    Public ReadOnly Property PriceCode As String
        Get
            Return GetString("PriceCode")
        End Get
    End Property

    Public ReadOnly Property TickValue As Decimal
        Get
            Return GetDecimal("TickValue")
        End Get
    End Property

    Public ReadOnly Property VTT As String
        Get
            Return GetString("VTT")
        End Get
    End Property

    Public ReadOnly Property MinCabPrice As Price?
        Get
            ' This value is nullable and is parsed from the stored invariant text. It is also
            ' carried forward from the market's definition.
            Return Price.FromInvariant(GetString("MinCabPrice"))
        End Get
    End Property

    Public ReadOnly Property TradePrice As Price
        Get
            ' TradePrice is never part of the definition, so it only comes from the current record
            ' and reads as a Price of 0 on any other record.
            Return GetPrice("TradePrice")
        End Get
    End Property

    Public ReadOnly Property TradeVolume As Integer
        Get
            Return GetInteger("TradeVolume")
        End Get
    End Property

    ''' <summary>The day's traded volume up to this trade (the stored total, else the sum so far).</summary>
    Public ReadOnly Property TotalTradedVolume As Integer
        Get
            ' Passing Nothing as the default is how a missing TTV is told apart from a stored "0".
            ' The definition never holds TTV, so only the current record is checked.
            Dim lsValue As String = GetString("TTV", Nothing)
            ' This happens when TTV was left out, for example by a writer without the TTV option.
            ' For example, after trades of 5 and 3 with no TTV this returns 8.
            If lsValue Is Nothing Then Return miRunningVolume
            Return GetInteger("TTV")
        End Get
    End Property

    Public ReadOnly Property DueToSpread As Boolean
        Get
            Return GetBoolean("DueToSpread")
        End Get
    End Property

    Public ReadOnly Property AtBidOrOffer As BidOffer
        Get
            Return CType(GetInteger("AtBidOrOffer"), BidOffer)
        End Get
    End Property

    ''' <summary>The sizes of the orders that made up the trade ("5;10;2"), Nothing when not given.</summary>
    Public ReadOnly Property OrderVolumes As Integer()
        Get
            Dim lsValue As String = GetString("OrderVolumes")
            ' Pieces are split on ';'. Integer.Parse throws FormatException if any piece is not an
            ' integer, unlike the getters that read missing values as 0.
            If lsValue = "" Then Return Nothing
            Return lsValue.Split(";"c).Select(Function(s) Integer.Parse(s, CultureInfo.InvariantCulture)).ToArray()
        End Get
    End Property

    Public ReadOnly Property BidPrice As Price
        Get
            Return GetPrice("BidPrice")
        End Get
    End Property

    Public ReadOnly Property BidRealVolume As Integer
        Get
            Return GetInteger("BidRealVolume")
        End Get
    End Property

    Public ReadOnly Property BidImpliedVolume As Integer
        Get
            Return GetInteger("BidImpliedVolume")
        End Get
    End Property

    Public ReadOnly Property OfferPrice As Price
        Get
            Return GetPrice("OfferPrice")
        End Get
    End Property

    Public ReadOnly Property OfferRealVolume As Integer
        Get
            Return GetInteger("OfferRealVolume")
        End Get
    End Property

    Public ReadOnly Property OfferImpliedVolume As Integer
        Get
            Return GetInteger("OfferImpliedVolume")
        End Get
    End Property

    Public ReadOnly Property SettlementPrice As Price
        Get
            Return GetPrice("SettlementPrice")
        End Get
    End Property

    Public ReadOnly Property SettlementHeldPrice As Price
        Get
            Return GetPrice("SettlementHeldPrice")
        End Get
    End Property

    Public ReadOnly Property ClearedVolume As Integer
        Get
            Return GetInteger("ClearedVolume")
        End Get
    End Property

    Public ReadOnly Property OpenInterest As Integer
        Get
            Return GetInteger("OpenInterest")
        End Get
    End Property

    Public ReadOnly Property VWAPrice As Price
        Get
            Return GetPrice("VWAPrice")
        End Get
    End Property

    Public ReadOnly Property BuySell As BuySell
        Get
            Return CType(GetInteger("BuySell"), BuySell)
        End Get
    End Property

    Public ReadOnly Property Volume As Integer
        Get
            Return GetInteger("Volume")
        End Get
    End Property

    Public ReadOnly Property TPOStartTime As Date
        Get
            ' This is read from ticks, like BarStartTime and BarCloseTime, and gives Date.MinValue
            ' when absent.
            Return GetDate("TPOStartTime")
        End Get
    End Property

    Public ReadOnly Property TPOPrice As Price
        Get
            Return GetPrice("TPOPrice")
        End Get
    End Property

    Public ReadOnly Property TPOVolume As Integer
        Get
            Return GetInteger("TPOVolume")
        End Get
    End Property

    Public ReadOnly Property TPOVolumeAtBid As Integer
        Get
            Return GetInteger("TPOVolumeAtBid")
        End Get
    End Property

    Public ReadOnly Property TPOVolumeAtOffer As Integer
        Get
            Return GetInteger("TPOVolumeAtOffer")
        End Get
    End Property

    Public ReadOnly Property TPOIsOpening As Boolean
        Get
            Return GetBoolean("TPOIsOpening")
        End Get
    End Property

    Public ReadOnly Property TPOIsClosing As Boolean
        Get
            Return GetBoolean("TPOIsClosing")
        End Get
    End Property

    Public ReadOnly Property BarStartTime As Date
        Get
            ' A bar written by ConvertData has this set to the start of its period, the same
            ' instant as the bar record's own time.
            Return GetDate("BarStartTime")
        End Get
    End Property

    Public ReadOnly Property BarCloseTime As Date
        Get
            Return GetDate("BarCloseTime")
        End Get
    End Property

    Public ReadOnly Property BarOpenPrice As Price
        Get
            Return GetPrice("BarOpenPrice")
        End Get
    End Property

    Public ReadOnly Property BarHighPrice As Price
        Get
            Return GetPrice("BarHighPrice")
        End Get
    End Property

    Public ReadOnly Property BarLowPrice As Price
        Get
            Return GetPrice("BarLowPrice")
        End Get
    End Property

    Public ReadOnly Property BarClosePrice As Price
        Get
            Return GetPrice("BarClosePrice")
        End Get
    End Property

    Public ReadOnly Property BarVolume As Integer
        Get
            Return GetInteger("BarVolume")
        End Get
    End Property

    Public ReadOnly Property BarBidVolume As Integer
        Get
            Return GetInteger("BarBidVolume")
        End Get
    End Property

    Public ReadOnly Property BarOfferVolume As Integer
        Get
            Return GetInteger("BarOfferVolume")
        End Get
    End Property

    Public ReadOnly Property BarTradeCount As Integer
        Get
            Return GetInteger("BarTradeCount")
        End Get
    End Property

    Public ReadOnly Property BarTradesAtBid As Integer
        Get
            Return GetInteger("BarTradesAtBid")
        End Get
    End Property

    Public ReadOnly Property BarTradesAtOffer As Integer
        Get
            Return GetInteger("BarTradesAtOffer")
        End Get
    End Property

#End Region

#Region " Conversion "

    ''' <summary>
    ''' The rest of this data as another data type and format. A bar data type turns the trades into
    ''' bars; the options say which extra records and values are kept; a market filter keeps only
    ''' that market's records.
    ''' </summary>
    Public Function GetConvertedReader(ByVal penDataType As ChartDataType, ByVal penFormat As ChartDataFormat, ByVal penOptions As ChartFormat.Options, ByVal psMarketFilter As String) As ChartDataReader
        ' This calls Read until the end, so the conversion uses up this reader. Only records not
        ' yet read go into the result.
        Return ConvertData(penDataType, penFormat, penOptions, psMarketFilter, Date.MinValue, Date.MaxValue)
    End Function

    ''' <summary>As above with every option, for the records timed from pdStart to pdEnd.</summary>
    Public Function GetConvertedReader(ByVal penDataType As ChartDataType, ByVal penFormat As ChartDataFormat, ByVal pdStart As Date, ByVal pdEnd As Date) As ChartDataReader
        ' No market filter is applied here, and every optional record and value is kept.
        Return ConvertData(penDataType, penFormat, ChartFormat.Options.All, Nothing, pdStart, pdEnd)
    End Function

    ''' <summary>
    ''' Zero means the target is not a bar type, so records are copied without change. MaxValue
    ''' means one bar per market covering all of its trades.
    ''' </summary>
    Private Shared Function BarPeriod(ByVal penDataType As ChartDataType) As TimeSpan
        Select Case penDataType
            Case ChartDataType.OneSecondBar
                Return TimeSpan.FromSeconds(1)
            Case ChartDataType.OneMinuteBar, ChartDataType.Intraday, ChartDataType.Intraday1
                Return TimeSpan.FromMinutes(1)
            Case ChartDataType.Intraday15
                Return TimeSpan.FromMinutes(15)
            Case ChartDataType.OneHourBar, ChartDataType.IntradayHourly
                Return TimeSpan.FromHours(1)
            Case ChartDataType.OneDayBar, ChartDataType.Daily, ChartDataType.HighResDaily
                ' Date arithmetic cannot use this period. ConvertData checks for MaxValue before
                ' adding it.
                Return TimeSpan.MaxValue
            Case Else
                Return TimeSpan.Zero
        End Select
    End Function

    Private Function ConvertData(ByVal penDataType As ChartDataType, ByVal penFormat As ChartDataFormat, ByVal penOptions As ChartFormat.Options, ByVal psMarketFilter As String,
                             ByVal pdStart As Date, ByVal pdEnd As Date) As ChartDataReader
        Dim loStream As New MemoryStream
        Dim ltsPeriod As TimeSpan = BarPeriod(penDataType)
        ' The writer's constructor may write a TradeDate record for mdTradeDate first. That value
        ' is the trade date as reached at this point of the reading.
        Using loWriter As ChartDataWriter = ChartDataWriter.CreateChartDataWriter(loStream, mdTradeDate, msMarketID, penFormat, penDataType, penOptions)
            Dim loBar As ChartDataRecord = Nothing
            Dim loBarEnd As Date = Date.MinValue
            While Read()
                ' msMarketID has already been updated by Read. Because of that, another market's
                ' MarketID record is skipped along with that market's data.
                If psMarketFilter IsNot Nothing AndAlso msMarketID <> psMarketFilter Then Continue While
                ' Records with time 0 are always kept, whatever the window. This includes the
                ' TradeDate record the writer puts first.
                If moRecord.TimeTicks <> 0 AndAlso (moRecord.TimeTicks < pdStart.Ticks OrElse moRecord.TimeTicks > pdEnd.Ticks) Then Continue While
                If ltsPeriod <> TimeSpan.Zero AndAlso moRecord.Change = ChartDataChange.Trade Then
                    Dim ldTime As Date = Time
                    ' A trade at or after the bar's end closes the bar. For 15-minute bars, a
                    ' trade at exactly 10:15:00 closes the 10:00 bar and opens a 10:15 bar.
                    If loBar IsNot Nothing AndAlso ldTime >= loBarEnd Then
                        loWriter.WriteRecord(loBar)
                        loBar = Nothing
                    End If
                    If loBar Is Nothing Then
                        Dim ldStart As Date
                        If ltsPeriod = TimeSpan.MaxValue Then
                            ldStart = ldTime
                            loBarEnd = Date.MaxValue
                        Else
                            ' This rounds down to the period's boundary. Date ticks count from
                            ' midnight of 1 January 0001, so for periods that divide a day the
                            ' boundaries fall on the clock. For example, 10:07:30 with a 15-minute
                            ' period gives a start of 10:00 and an end of 10:15.
                            ldStart = New Date(ldTime.Ticks - ldTime.Ticks Mod ltsPeriod.Ticks)
                            loBarEnd = ldStart.Add(ltsPeriod)
                        End If
                        ' The bar record is timed at the start of its period, not at its first
                        ' trade.
                        loBar = New ChartDataRecord(ChartDataChange.TradeBar, ldStart.Ticks)
                        loBar.SetValue("BarStartTime", ldStart)
                        ' Open, high and low all start at the first trade's price. AddToBar then
                        ' widens high and low as more trades arrive.
                        loBar.SetValue("BarOpenPrice", TradePrice)
                        loBar.SetValue("BarHighPrice", TradePrice)
                        loBar.SetValue("BarLowPrice", TradePrice)
                    End If
                    AddToBar(loBar, ldTime)
                Else
                    ' A change of market writes out the open bar first, so the bar stays behind
                    ' its own market's MarketID record. Other records seen while a bar is open are
                    ' written before that bar.
                    If moRecord.Change = ChartDataChange.MarketID AndAlso loBar IsNot Nothing Then
                        loWriter.WriteRecord(loBar)
                        loBar = Nothing
                    End If
                    loWriter.WriteRecord(moRecord)
                End If
            End While
            ' The last bar is only complete when the input ends, so it is written here.
            If loBar IsNot Nothing Then loWriter.WriteRecord(loBar)
        End Using
        ' Leaving the Using block has disposed the writer, which flushes its buffer into loStream
        ' before ToArray copies the bytes. The new reader starts with the trade date and market id
        ' reached at the end.
        Return GetChartDataReader(loStream.ToArray(), mdTradeDate, msMarketID, penFormat, penDataType)
    End Function

    Private Sub AddToBar(ByVal poBar As ChartDataRecord, ByVal pdTime As Date)
        Dim ldPrice As Decimal = TradePrice.Value
        Dim liVolume As Integer = TradeVolume
        ' The stored high and low are invariant text, so they are parsed back to compare. For
        ' example, a bar at 100 seeing 101.5 raises the high to 101.5 and leaves the low at 100.
        If ldPrice > Decimal.Parse(poBar.Values("BarHighPrice"), CultureInfo.InvariantCulture) Then poBar.SetValue("BarHighPrice", ldPrice)
        If ldPrice < Decimal.Parse(poBar.Values("BarLowPrice"), CultureInfo.InvariantCulture) Then poBar.SetValue("BarLowPrice", ldPrice)
        ' Each trade replaces the close, so after the last trade the bar's close and close time
        ' are that trade's.
        poBar.SetValue("BarClosePrice", ldPrice)
        poBar.SetValue("BarCloseTime", pdTime)
        AddCount(poBar, "BarVolume", liVolume)
        AddCount(poBar, "BarTradeCount", 1)
        ' Only Bid and Offer trades add to the side counts. Any other value adds to the total
        ' volume and trade count alone.
        Select Case AtBidOrOffer
            Case BidOffer.Bid
                AddCount(poBar, "BarBidVolume", liVolume)
                AddCount(poBar, "BarTradesAtBid", 1)
            Case BidOffer.Offer
                AddCount(poBar, "BarOfferVolume", liVolume)
                AddCount(poBar, "BarTradesAtOffer", 1)
        End Select
    End Sub

    Private Shared Sub AddCount(ByVal poBar As ChartDataRecord, ByVal psName As String, ByVal piAdd As Integer)
        Dim lsValue As String = Nothing
        Dim liValue As Integer = 0
        ' A missing count starts from 0, so the first trade creates the value. For example,
        ' volumes 5 then 3 give BarVolume "8".
        If poBar.Values.TryGetValue(psName, lsValue) Then liValue = Integer.Parse(lsValue, CultureInfo.InvariantCulture)
        poBar.SetValue(psName, liValue + piAdd)
    End Sub

#End Region

    ''' <summary>
    ''' The base reader holds nothing to release. The binary and text readers override this to close
    ''' their streams.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

''' <summary>Reads the binary chart formats.</summary>
Public Class ChartDataReaderBin
    Inherits ChartDataReader

    Private ReadOnly moStream As Stream
    Private ReadOnly moReader As BinaryReader

    Friend Sub New(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormat As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdEndTime As Date)
        MyBase.New(pdTradeDate, psMarketID, penFormat, penDataType, pdEndTime)
        moStream = poStream
        ' The BinaryReader is left to keep the stream open, so Dispose below closes both of them.
        moReader = New BinaryReader(poStream, Encoding.UTF8, True)
    End Sub

    Protected Overrides Function ReadRecord() As ChartDataRecord
        ' This needs a stream that reports Position and Length. The end is reached when every byte
        ' has been used.
        If moStream.Position >= moStream.Length Then Return Nothing
        ' VB evaluates arguments from left to right, so the Int32 change is read before the Int64
        ' time, matching the order ChartDataWriter.WriteRecord writes them.
        Dim loRecord As New ChartDataRecord(CType(moReader.ReadInt32(), ChartDataChange), moReader.ReadInt64())
        Dim liCount As Integer = moReader.ReadInt32()
        ' Names and values are BinaryReader length-prefixed UTF-8 strings. A count of 0 or less
        ' reads no pairs, and a repeated name keeps its last value.
        For i As Integer = 1 To liCount
            Dim lsName As String = moReader.ReadString()
            loRecord.Values(lsName) = moReader.ReadString()
        Next
        Return loRecord
    End Function

    ''' <summary>The bytes not read yet (all of them for a reader not read from).</summary>
    Public Function ReadToEnd() As Byte()
        ' The array covers exactly the remaining bytes. For example, a fresh reader over a
        ' 100-byte blob returns all 100.
        Dim lbData(CInt(moStream.Length - moStream.Position) - 1) As Byte
        Dim liRead As Integer = 0
        While liRead < lbData.Length
            ' Stream.Read may return fewer bytes than asked for, so the loop continues until the
            ' array is full or the stream gives no more.
            Dim liCount As Integer = moStream.Read(lbData, liRead, lbData.Length - liRead)
            If liCount <= 0 Then Exit While
            liRead += liCount
        End While
        Return lbData
    End Function

    Public Overrides Sub Dispose()
        moReader.Dispose()
        moStream.Dispose()
    End Sub

End Class

''' <summary>Reads the text chart formats (Text / .T4C and CSV).</summary>
Public Class ChartDataReaderText
    Inherits ChartDataReader

    Private ReadOnly moReader As TextReader

    Friend Sub New(ByVal poReader As TextReader, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormat As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pdEndTime As Date)
        MyBase.New(pdTradeDate, psMarketID, penFormat, penDataType, pdEndTime)
        moReader = poReader
    End Sub

    Protected Overrides Function ReadRecord() As ChartDataRecord
        ' The separator follows the format: ',' for CSV and '|' otherwise, matching what
        ' ChartDataWriter writes.
        Dim lcSeparator As Char = If(Format = ChartDataFormat.CSV, ","c, "|"c)
        Dim lsLine As String = moReader.ReadLine()
        ' Empty and whitespace-only lines are skipped, so blank lines between records or at the
        ' end do no harm.
        While lsLine IsNot Nothing AndAlso lsLine.Trim() = ""
            lsLine = moReader.ReadLine()
        End While
        If lsLine Is Nothing Then Return Nothing
        ' SplitLine removes the escapes while splitting, so an escaped separator inside a value
        ' stays part of that value.
        Dim lsFields As List(Of String) = ChartDataWriter.SplitLine(lsLine, lcSeparator)
        If lsFields.Count < 2 Then Throw New InvalidDataException("Chart data line without change and time: " & lsLine)
        ' Enum.Parse takes the change name the writer writes, such as "Trade", and is
        ' case-sensitive. Long.Parse throws if the time field is not an integer.
        Dim loRecord As New ChartDataRecord(CType([Enum].Parse(GetType(ChartDataChange), lsFields(0)), ChartDataChange),
                                            Long.Parse(lsFields(1), CultureInfo.InvariantCulture))
        For i As Integer = 2 To lsFields.Count - 1
            ' Each field is split at its first '=', so a value may itself contain '='. A field
            ' with no '=', or with nothing before it, is dropped. For example,
            ' "Trade|638000|TradeVolume=2" gives one value, TradeVolume "2".
            Dim liPos As Integer = lsFields(i).IndexOf("="c)
            If liPos > 0 Then loRecord.Values(lsFields(i).Substring(0, liPos)) = lsFields(i).Substring(liPos + 1)
        Next
        Return loRecord
    End Function

    Public Overrides Sub Dispose()
        ' Disposing the TextReader also closes whatever it reads from, such as the stream under a
        ' StreamReader.
        moReader.Dispose()
    End Sub

End Class

''' <summary>
''' Writes chart data records in one of the formats. A market's id and its definition (tick,
''' decimals, price code, tick value, VPT spec, MinCab price) are written when they change.
''' </summary>
Public Class ChartDataWriter
    Implements IDisposable

    Private ReadOnly moStream As Stream
    Private ReadOnly menFormat As ChartDataFormat
    Private ReadOnly menOptions As ChartFormat.Options
    Private ReadOnly moBinary As BinaryWriter
    Private ReadOnly moText As StreamWriter
    ''' <summary>
    ''' These hold the last market id and definition text written. WriteMarket compares against them
    ''' so that only changes are written.
    ''' </summary>
    Private msMarketID As String = Nothing
    Private msDefinition As String = Nothing

    Private Sub New(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormat As ChartDataFormat, ByVal penOptions As ChartFormat.Options)
        moStream = poStream
        menFormat = penFormat
        menOptions = penOptions
        If ChartFormat.IsBinary(penFormat) Then
            ' Only one of the two writers is created. Every later method checks moBinary to choose
            ' the path. Both writers leave the caller's stream open.
            moBinary = New BinaryWriter(poStream, Encoding.UTF8, True)
        Else
            ' UTF-8 is written without a byte order mark, so the first line starts directly with
            ' the change name.
            moText = New StreamWriter(poStream, New UTF8Encoding(False), 4096, True)
        End If
        ' The leading TradeDate record is written only if the options keep trade dates and a date
        ' was given. It is timed 0 and holds only the date part.
        If (penOptions And ChartFormat.Options.TradeDate) <> 0 AndAlso pdTradeDate <> Date.MinValue Then
            Dim loRecord As New ChartDataRecord(ChartDataChange.TradeDate, 0)
            loRecord.SetValue("TradeDate", pdTradeDate.Date)
            WriteRecord(loRecord)
        End If
    End Sub

    Public Shared Function CreateChartDataWriter(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormat As ChartDataFormat,
                                                 ByVal penDataType As ChartDataType, ByVal penOptions As ChartFormat.Options) As ChartDataWriter
        ' penDataType is accepted here but not passed on, because the writer's output does not
        ' depend on it.
        Return New ChartDataWriter(poStream, pdTradeDate, psMarketID, penFormat, penOptions)
    End Function

    ''' <summary>Writes a record as it is, less what the options leave out.</summary>
    Public Sub WriteRecord(ByVal poRecord As ChartDataRecord)
        Select Case poRecord.Change
            Case ChartDataChange.MarketID
                ' MarketID records are dropped without the MarketID option. A reader of the output
                ' then keeps its starting market id throughout.
                If (menOptions And ChartFormat.Options.MarketID) = 0 Then Return
            Case ChartDataChange.TradeDate, ChartDataChange.FinishTradeDate
                If (menOptions And ChartFormat.Options.TradeDate) = 0 Then Return
        End Select
        ' TTV values are dropped unless the TTV option is set. All other values are always
        ' written.
        Dim loValues = poRecord.Values.Where(Function(v) v.Key <> "TTV" OrElse (menOptions And ChartFormat.Options.TTV) <> 0).ToList()
        If moBinary IsNot Nothing Then
            ' The binary layout is Int32 change, Int64 ticks, Int32 count, then name and value
            ' strings. ChartDataReaderBin.ReadRecord reads them back in the same order.
            moBinary.Write(CInt(poRecord.Change))
            moBinary.Write(poRecord.TimeTicks)
            moBinary.Write(loValues.Count)
            For Each loValue In loValues
                moBinary.Write(loValue.Key)
                moBinary.Write(loValue.Value)
            Next
        Else
            Dim lcSeparator As Char = If(menFormat = ChartDataFormat.CSV, ","c, "|"c)
            Dim loLine As New StringBuilder
            ' The change is written by its enum name, which ChartDataReaderText parses back with
            ' Enum.Parse.
            loLine.Append(poRecord.Change.ToString()).Append(lcSeparator).Append(poRecord.TimeTicks.ToString(CultureInfo.InvariantCulture))
            For Each loValue In loValues
                ' The name and value are escaped together as one "name=value" field. The reader
                ' splits them at the first '='.
                loLine.Append(lcSeparator).Append(Escape(loValue.Key & "=" & loValue.Value, lcSeparator))
            Next
            moText.WriteLine(loLine.ToString())
        End If
    End Sub

    Private Shared Function Escape(ByVal psText As String, ByVal pcSeparator As Char) As String
        ' Backslashes are doubled first, so the backslashes added for separators and line breaks
        ' are not doubled again. For example, with '|' the value "a|b\c" becomes "a\|b\\c".
        Return psText.Replace("\", "\\").Replace(pcSeparator, "\" & pcSeparator).Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function

    ''' <summary>
    ''' This splits on unescaped separators and undoes Escape. "\r" and "\n" become line breaks, and
    ''' a backslash before any other character keeps that character.
    ''' </summary>
    Friend Shared Function SplitLine(ByVal psLine As String, ByVal pcSeparator As Char) As List(Of String)
        Dim loFields As New List(Of String)
        Dim loField As New StringBuilder
        Dim i As Integer = 0
        While i < psLine.Length
            Dim c As Char = psLine(i)
            ' A backslash at the very end of the line has nothing to escape, so the Else branch
            ' keeps it as a plain character.
            If c = "\"c AndAlso i + 1 < psLine.Length Then
                i += 1
                Select Case psLine(i)
                    Case "r"c : loField.Append(vbCr)
                    Case "n"c : loField.Append(vbLf)
                    Case Else : loField.Append(psLine(i))
                End Select
            ElseIf c = pcSeparator Then
                loFields.Add(loField.ToString())
                loField.Clear()
            Else
                loField.Append(c)
            End If
            i += 1
        End While
        ' The last field is always added. An empty line therefore gives one empty field, and a
        ' trailing separator gives an empty last field.
        loFields.Add(loField.ToString())
        Return loFields
    End Function

    ''' <summary>The MarketID record and the definition record, each when it changes.</summary>
    Private Sub WriteMarket(ByVal psMarketID As String, ByVal plTicks As Long, ByVal poMinPriceIncrement As Price?, ByVal piDecimals As Integer, ByVal psPriceCode As String,
                            ByVal pdTickValue As Decimal, ByVal psVTT As String, ByVal poMinCabPrice As Price?)
        ' A new market id always writes a MarketID record. Clearing msDefinition then forces the
        ' new market's definition to be written, even if it matches the previous market's.
        If psMarketID <> msMarketID Then
            msMarketID = psMarketID
            msDefinition = Nothing
            Dim loRecord As New ChartDataRecord(ChartDataChange.MarketID, plTicks)
            loRecord.SetValue("MarketID", psMarketID)
            WriteRecord(loRecord)
        End If
        ' With no tick size, no definition is checked or written. SaveMarketMode relies on this.
        If Not poMinPriceIncrement.HasValue Then Return
        Dim loDefinition As New ChartDataRecord(ChartDataChange.MarketDefinition, plTicks)
        loDefinition.SetValue("MinPriceIncrement", poMinPriceIncrement.Value)
        loDefinition.SetValue("Decimals", piDecimals)
        loDefinition.SetValue("PriceCode", If(psPriceCode, ""))
        loDefinition.SetValue("TickValue", pdTickValue)
        loDefinition.SetValue("VTT", If(psVTT, ""))
        If poMinCabPrice.HasValue Then loDefinition.SetValue("MinCabPrice", poMinCabPrice.Value)
        ' The definition's values are joined into one string so the whole definition can be
        ' compared with the last one written in a single test.
        Dim lsDefinition As String = String.Join("|", loDefinition.Values.Select(Function(v) v.Key & "=" & v.Value))
        ' An unchanged definition is not written again. A trade stream therefore carries the
        ' definition only once per change.
        If lsDefinition <> msDefinition Then
            msDefinition = lsDefinition
            WriteRecord(loDefinition)
        End If
    End Sub

    Public Sub SaveTrade(ByVal psMarketID As String, ByVal plTicks As Long, ByVal piVolume As Integer, ByVal poPrice As Price, ByVal piTTV As Integer,
                         ByVal poMinPriceIncrement As Price, ByVal piDecimals As Integer, ByVal psPriceCode As String, ByVal pdTickValue As Decimal,
                         ByVal psVTT As String, ByVal poMinCabPrice As Price?, ByVal pbDueToSpread As Boolean, ByVal penAtBidOrOffer As BidOffer)
        ' A non-nullable Price widens to a Price? with a value here. Every trade therefore has its
        ' definition checked and, if it changed, written before the trade record.
        WriteMarket(psMarketID, plTicks, poMinPriceIncrement, piDecimals, psPriceCode, pdTickValue, psVTT, poMinCabPrice)
        Dim loRecord As New ChartDataRecord(ChartDataChange.Trade, plTicks)
        loRecord.SetValue("TradePrice", poPrice)
        loRecord.SetValue("TradeVolume", piVolume)
        ' TTV is always set here. WriteRecord removes it if the TTV option is off.
        loRecord.SetValue("TTV", piTTV)
        ' DueToSpread and AtBidOrOffer are written only when they carry information. A reader gets
        ' False and 0 for them when they are absent.
        If pbDueToSpread Then loRecord.SetValue("DueToSpread", True)
        If penAtBidOrOffer <> BidOffer.None Then loRecord.SetValue("AtBidOrOffer", penAtBidOrOffer)
        WriteRecord(loRecord)
    End Sub

    Public Sub SaveMarketMode(ByVal psMarketID As String, ByVal plTicks As Long, ByVal penMode As MarketMode)
        ' Passing Nothing as the tick size writes a MarketID record if the market changed, but no
        ' definition.
        WriteMarket(psMarketID, plTicks, Nothing, 0, Nothing, 0D, Nothing, Nothing)
        Dim loRecord As New ChartDataRecord(ChartDataChange.Mode, plTicks)
        loRecord.SetValue("Mode", penMode)
        WriteRecord(loRecord)
    End Sub

    Public Sub SaveSettlement(ByVal psMarketID As String, ByVal plTicks As Long, ByVal poPrice As Price, ByVal poMinPriceIncrement As Price, ByVal piDecimals As Integer,
                              ByVal psPriceCode As String, ByVal pdTickValue As Decimal, ByVal psVTT As String, ByVal poMinCabPrice As Price?)
        ' Settlements go through the same market and definition check as trades, so a settlement
        ' can be the first record of its market.
        WriteMarket(psMarketID, plTicks, poMinPriceIncrement, piDecimals, psPriceCode, pdTickValue, psVTT, poMinCabPrice)
        Dim loRecord As New ChartDataRecord(ChartDataChange.Settlement, plTicks)
        loRecord.SetValue("SettlementPrice", poPrice)
        WriteRecord(loRecord)
    End Sub

    Public Sub Flush()
        ' Only one of the two writers exists, chosen in the constructor. Flushing it pushes its
        ' buffered bytes into the caller's stream.
        If moBinary IsNot Nothing Then moBinary.Flush() Else moText.Flush()
    End Sub

    ''' <summary>Flushes; the stream stays open for the caller.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Flushing comes first so no buffered record is lost. Both writers were created with the
        ' stream left open, so disposing them does not close it.
        Flush()
        If moBinary IsNot Nothing Then moBinary.Dispose() Else moText.Dispose()
    End Sub

End Class
