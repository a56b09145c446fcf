' Defines the one-byte codes of market data messages, so each value casts straight to or from a
' single wire byte. MarketMessageType, MarketState and TradingStatus use small integers. The other
' enums use the ASCII code of a letter or digit, so the byte on the wire reads as that character.
' Casting a byte to any of these enums keeps unlisted values instead of failing, so callers must
' check membership themselves.
Imports System

Namespace Miax.App.Market.Types

    Public Enum MarketMessageType As Byte
        SimpleInstrumentDefinition = 1
        ComplexInstrumentDefinition = 2
        SystemState = 3
        InstrumentTradingStatusNotification = 4
        AnticipatedOpeningPrice = 5
        SettlementPriceUpdate = 6
        OpenInterestUpdate = 7
        TotalVolumeUpdate = 8
        InstrumentClearMessage = 9
        AddOrderMessage = 10
        ModifyOrderMessage = 11
        DeleteOrderMessage = 12
        OrderExecutionMessage = 13
        TradeCancelMessage = 14
        TopOfMarketMessage = 15
        LastSaleMessage = 16
    End Enum

    Public Enum AggressorSide As Byte
        BuySide = Asc("B")
        SellSide = Asc("S")
        NotApplicable = Asc("N")
    End Enum

    Public Enum AssetType As Byte
        Equity = Asc("E")
        Commodity = Asc("A")
    End Enum

    ''' <summary>
    ''' Marked as flags so values can be combined bitwise. PositionLost takes the lowest bit, and a
    ''' value of 0 means no flag is set.
    ''' </summary>
    <Flags()>
    Public Enum OrderModificationFlags As Byte
        PositionLost = 1
    End Enum

    Public Enum InstrumentType As Byte
        Futures = Asc("F")
    End Enum

    Public Enum MarketOrderType As Byte
        SimpleOrder = Asc("S")
        ComplexOrder = Asc("C")
        DerivedOrder = Asc("D")
    End Enum

    Public Enum MarketOrderSide As Byte
        Buy = Asc("B")
        Sell = Asc("S")
    End Enum

    Public Enum InstrumentIDSource As Byte
        Exchange = Asc("E")
    End Enum

    Public Enum SpreadType As Byte
        Standard = Asc("S")
        Equity = Asc("E")
        Butterfly = Asc("B")
    End Enum

    Public Enum SettlementPriceType As Byte
        Daily = Asc("D")
        Final = Asc("F")
    End Enum

    Public Enum SettlementPriceTypeCalcMethod As Byte
        Actual = Asc("A")
        Theoretical = Asc("T")
    End Enum

    Public Enum TradingCollarVariationType As Byte
        Dollar = Asc("D")
        Percent = Asc("P")
    End Enum

    Public Enum MatchAlgorithm As Byte
        Price = Asc("P")
    End Enum

    Public Enum MarketState As Byte
        PreOpening = 1
        Extended1TradingSession = 2
        RegularTradingSession = 3
        Extended2TradingSession = 4
    End Enum

    Public Enum TradingStatus As Byte
        PreOpen = 1
        OpeningFreeze = 2
        Trading = 3
        Halt = 4
        OperationalHalt = 5
        Closed = 6
    End Enum

    ''' <summary>
    ''' Unlike the numeric enums above, the test session codes are the characters "1" and "2", which
    ''' are bytes 49 and 50, not 1 and 2.
    ''' </summary>
    Public Enum SystemStatus As Byte
        StartOfSystemHours = Asc("S")
        EndOfSystemHours = Asc("C")
        StartOfTestSession = Asc("1")
        EndOfTestSession = Asc("2")
    End Enum
End Namespace
