' Holds the fields of a simple instrument definition and maps them to a fixed binary layout and to
' XML attributes. InitData fills in defaults when an instance is built for sending. The Reader
' constructor then overwrites every field from the stream, because ReadBytes runs after the base
' constructor. WriteBytes and ReadBytes walk the fields in the same order with matching widths and
' end with 17 padding bytes, so any new field must be placed identically in both.
Imports System.IO
Imports System.Xml
Imports System.Net.Sockets
Imports DALLEDEX.Messages.Miax.App.Market.Types

Public Class MiaxAppMarketSimpleInstrumentDefinition
    Inherits MiaxAppMarketBase

    Public InstrumentID As UInteger
    Public UnderlyingAssetType As AssetType
    Public UnderlyingAsset As String '4 char
    Public ProductGroupCode As String '6 char
    Public Exchange As String '4 char XMGE
    Public InstrumentIDSource As InstrumentIDSource
    Public InstrumentType As InstrumentType
    Public MaturityMonthYear As DateTime
    Public Currency As Byte
    Public SettlementCurrency As Byte
    Public MatchAlgorithm As MatchAlgorithm
    Public MinimumSize As UInteger
    Public MaximumSize As UInteger
    Public Tick As Decimal
    ''' <summary>
    ''' Written into 5 bytes, so it holds at most 5 ASCII characters.
    ''' </summary>
    Public UnitOfMeasure As String
    Public UnitOfMeasureQuantity As UInteger
    Public SettlementPrice As Decimal
    Public SettlementPriceTypeCalcMethod As SettlementPriceTypeCalcMethod
    Public TotalVolume As UInteger
    Public OpenInterestQuantity As UInteger
    Public HighLimitPrice As Decimal
    Public LowLimitPrice As Decimal
    Public TradingCollarVariationType As TradingCollarVariationType
    Public TradingCollarVariation As Decimal

    ''' <summary>
    ''' Padding(16) has an upper bound of 16, so it is 17 zero bytes. It is only ever written out,
    ''' and its length tells ReadBytes how much to skip.
    ''' </summary>
    Private ReadOnly Padding(16) As Byte

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(Reader As BinaryReader)
        MyBase.New()
        ' Runs after the base constructor has applied the InitData defaults, so the stream values
        ' replace them.
        Call ReadBytes(Reader)
    End Sub

    Protected Overrides Sub InitData()
        MyBase.InitData()
        MyBase.MessageType = MarketMessageType.SimpleInstrumentDefinition
        ' These defaults apply when building a message to send. UnderlyingAsset, ProductGroupCode
        ' and UnitOfMeasure start as Nothing and must be set by the caller before WriteBytes,
        ' because the padded writers need them.
        Exchange = "XMGE"
        InstrumentIDSource = InstrumentIDSource.Exchange
        InstrumentType = InstrumentType.Futures
        ' AscW gives 85 for "U", which fits the Byte field.
        Currency = AscW("U")
        SettlementCurrency = AscW("U")
        MatchAlgorithm = MatchAlgorithm.Price
    End Sub

    Public Overrides Sub WriteBytes(Writer As BinaryWriter)
        ' Base fields come first; the fields below follow in wire order.
        MyBase.WriteBytes(Writer)

        Writer.Write(InstrumentID)                               'UInt32
        ' Written with the overload for the enum's underlying type, while ReadBytes reads it back
        ' as one byte, so both sides assume a one-byte width.
        Writer.Write(UnderlyingAssetType)
        WritePaddedString(Writer, UnderlyingAsset, 4)   'String - space padded
        WritePaddedString(Writer, ProductGroupCode, 6)   'String - space padded
        WritePaddedString(Writer, Exchange, 4)          'String - space padded
        Writer.Write(InstrumentIDSource)                         'Byte enum
        Writer.Write(InstrumentType)                             'Byte enum
        ' Four bytes holding year*100+month; the day of MaturityMonthYear is not kept.
        WriteMonthYear(Writer, MaturityMonthYear)
        Writer.Write(Currency)
        Writer.Write(SettlementCurrency)
        Writer.Write(MatchAlgorithm)
        Writer.Write(MinimumSize)
        Writer.Write(MaximumSize)
        ' Each Price9 field takes 8 bytes and holds the value times 10^9, so a Tick of 0.25 is
        ' written as 250,000,000.
        WritePrice9(Writer, Tick)
        ' Five bytes here, unlike the 4- and 6-byte strings above.
        WritePaddedString(Writer, UnitOfMeasure, 5)     'String - space padded
        Writer.Write(UnitOfMeasureQuantity)
        WritePrice9(Writer, SettlementPrice)
        Writer.Write(SettlementPriceTypeCalcMethod)
        Writer.Write(TotalVolume)
        Writer.Write(OpenInterestQuantity)
        WritePrice9(Writer, HighLimitPrice)
        WritePrice9(Writer, LowLimitPrice)
        Writer.Write(TradingCollarVariationType)
        WritePrice9(Writer, TradingCollarVariation)

        ' Always ends the message with 17 zero bytes.
        Writer.Write(Padding)
    End Sub

    Public Overrides Sub ReadBytes(Reader As BinaryReader)
        MyBase.ReadBytes(Reader)

        ' Reads must mirror WriteBytes exactly, since a single width that is off shifts every
        ' later field.
        InstrumentID = Reader.ReadUInt32
        UnderlyingAssetType = CType(Reader.ReadByte, AssetType)
        UnderlyingAsset = ReadPaddedString(Reader, 4)
        ProductGroupCode = ReadPaddedString(Reader, 6)
        ' Trailing spaces are trimmed, so "XMGE" comes back unchanged and shorter values lose
        ' their padding.
        Exchange = ReadPaddedString(Reader, 4)
        InstrumentIDSource = CType(Reader.ReadByte, InstrumentIDSource)
        InstrumentType = CType(Reader.ReadByte, InstrumentType)
        ' Always comes back as day 1 of the month read.
        MaturityMonthYear = ReadMonthYear(Reader)
        Currency = Reader.ReadByte
        SettlementCurrency = Reader.ReadByte
        MatchAlgorithm = CType(Reader.ReadByte, MatchAlgorithm)
        MinimumSize = Reader.ReadUInt32
        MaximumSize = Reader.ReadUInt32
        Tick = ReadPrice9(Reader)
        UnitOfMeasure = ReadPaddedString(Reader, 5)
        UnitOfMeasureQuantity = Reader.ReadUInt32
        SettlementPrice = ReadPrice9(Reader)
        SettlementPriceTypeCalcMethod = CType(Reader.ReadByte, SettlementPriceTypeCalcMethod)
        TotalVolume = Reader.ReadUInt32
        OpenInterestQuantity = Reader.ReadUInt32
        HighLimitPrice = ReadPrice9(Reader)
        LowLimitPrice = ReadPrice9(Reader)
        TradingCollarVariationType = CType(Reader.ReadByte, TradingCollarVariationType)
        TradingCollarVariation = ReadPrice9(Reader)

        ' The padding is consumed and discarded. The returned count is not checked, so a short
        ' tail raises no error.
        Call Reader.ReadBytes(Padding.Length)
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As XmlNode)
        MyBase.WriteXML(Root)

        ' Attributes follow wire order. Enums are saved by name through ToString, while numeric
        ' and date fields are passed to SaveAttribute as values.
        Call SaveAttribute(Root, "InstrumentID", InstrumentID)
        Call SaveAttribute(Root, "UnderlyingAssetType", UnderlyingAssetType.ToString)
        Call SaveAttribute(Root, "UnderlyingAsset", UnderlyingAsset)
        Call SaveAttribute(Root, "ProductGroupCode", ProductGroupCode)
        Call SaveAttribute(Root, "Exchange", Exchange)
        Call SaveAttribute(Root, "InstrumentIDSource", InstrumentIDSource.ToString)
        Call SaveAttribute(Root, "InstrumentType", InstrumentType.ToString)
        Call SaveAttribute(Root, "MaturityMonthYear", MaturityMonthYear)
        ' Saved as the byte value, such as 85, not as a character.
        Call SaveAttribute(Root, "Currency", Currency)
        Call SaveAttribute(Root, "SettlementCurrency", SettlementCurrency)
        Call SaveAttribute(Root, "MatchAlgorithm", MatchAlgorithm.ToString)
        Call SaveAttribute(Root, "MinimumSize", MinimumSize)
        Call SaveAttribute(Root, "MaximumSize", MaximumSize)
        Call SaveAttribute(Root, "Tick", Tick)
        Call SaveAttribute(Root, "UnitOfMeasure", UnitOfMeasure)
        Call SaveAttribute(Root, "UnitOfMeasureQuantity", UnitOfMeasureQuantity)
        Call SaveAttribute(Root, "SettlementPrice", SettlementPrice)
        Call SaveAttribute(Root, "SettlementPriceTypeCalcMethod", SettlementPriceTypeCalcMethod.ToString)
        Call SaveAttribute(Root, "TotalVolume", TotalVolume)
        Call SaveAttribute(Root, "OpenInterestQuantity", OpenInterestQuantity)
        Call SaveAttribute(Root, "HighLimitPrice", HighLimitPrice)
        Call SaveAttribute(Root, "LowLimitPrice", LowLimitPrice)
        Call SaveAttribute(Root, "TradingCollarVariationType", TradingCollarVariationType.ToString)
        Call SaveAttribute(Root, "TradingCollarVariation", TradingCollarVariation)

    End Sub

End Class
