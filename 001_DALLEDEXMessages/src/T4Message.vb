''' <summary>
''' Defines byte-sized codes for message fields. Most members take the ASCII value of one letter or
''' digit through Asc, and the rest use small hex numbers, so one field byte can be cast straight to
''' its enum. The enums hold no state and call nothing. Per sits outside the namespace as a Friend
''' type, so it is visible only inside its own assembly.
''' </summary>
Friend Enum Per
    Hour
    Day
    Ever
End Enum

Namespace MIAXOnyxAppV1
    ''' <summary>
    ''' Asc gives the character code, so BuySide is 66, SellSide is 83 and NotApplicable is 78, and
    ''' each fits the Byte base type.
    ''' </summary>
    Public Enum OnyxAggressorSide As Byte
        BuySide = Asc("B")
        SellSide = Asc("S")
        NotApplicable = Asc("N")
    End Enum

    Public Enum OnyxAssetType As Byte
        Equity = Asc("E")
        Commodity = Asc("A")
    End Enum

    Public Enum OnyxInstrumentIDSource As Byte
        Exchange = Asc("E")
    End Enum

    Public Enum OnyxInstrumentListingStatus As Byte
        Active = Asc("A")
        Inactive = Asc("I")
    End Enum

    Public Enum OnyxInstrumentType As Byte
        Futures = Asc("F")
        OptionsOnFutures = Asc("O")
        TradeAtSettlement = Asc("T")
        BasisTradeIndexAtClose = Asc("B")
    End Enum

    Public Enum OnyxMarketMessageType As Byte
        ''' <summary>
        ''' Message types are plain numbers from 1 to 16, plus 255 for EndOfMessages. Casting a byte
        ''' outside these values does not throw; it yields an unnamed enum value.
        ''' </summary>
        SimpleInstrumentDefinition = &H1
        ComplexInstrumentDefinition = &H2
        SystemState = &H3
        InstrumentTradingStatusNotification = &H4
        AnticipatedOpeningPrice = &H5
        SettlementPriceUpdate = &H6
        OpenInterestUpdate = &H7
        TotalVolumeUpdate = &H8
        InstrumentClearMessage = &H9
        AddOrderMessage = &HA
        ModifyOrderMessage = &HB
        DeleteOrderMessage = &HC
        OrderExecutionMessage = &HD
        TradeCancelMessage = &HE
        TopOfMarketMessage = &HF
        LastSaleMessage = &H10
        EndOfMessages = &HFF
    End Enum

    Public Enum OnyxMarketOrderSide As Byte
        Buy = Asc("B")
        Sell = Asc("S")
    End Enum

    Public Enum OnyxMarketOrderType As Byte
        SimpleOrder = Asc("S")
        ComplexOrder = Asc("C")
        DerivedOrder = Asc("D")
    End Enum

    Public Enum OnyxMarketState As Byte
        PreOpening = &H1
        Extended1TradingSession = &H2
        RegularTradingSession = &H3
        Extended2TradingSession = &H4
    End Enum

    Public Enum OnyxMatchAlgorithm As Byte
        Price = Asc("P")
    End Enum

    ''' <summary>
    ''' Flags lets values combine with Or. Only bit 0 is named, so a byte of 3 still passes
    ''' HasFlag(PositionLost).
    ''' </summary>
    <Flags>
    Public Enum OnyxOrderModificationFlags As Byte
        PositionLost = &H1
    End Enum

    Public Enum OnyxRefreshMessageType As Byte
        InstrumentDefinition = Asc("I")
        InstrumentTradingStatus = Asc("T")
        SystemState = Asc("S")
        OrderBook = Asc("O")
    End Enum

    Public Enum OnyxRequestResponseType As Byte
        RefreshRequest = Asc("R")
        ''' <summary>
        ''' Request and response differ only in letter case, 82 for "R" and 114 for "r", so the two
        ''' never collide as bytes.
        ''' </summary>
        RefreshResponse = Asc("r")
        EndOfRefresh = Asc("E")
    End Enum

    Public Enum OnyxSettlementPriceType As Byte
        Daily = Asc("D")
        Final = Asc("F")
    End Enum

    Public Enum OnyxSettlementPriceTypeCalcMethod As Byte
        Actual = Asc("A")
        Theoretical = Asc("T")
    End Enum

    Public Enum OnyxSpreadType As Byte
        ''' <summary>
        ''' None is zero, so a field left at its default reads as None.
        ''' </summary>
        None = &H0
        Standard = Asc("S")
        Equity = Asc("E")
        Butterfly = Asc("B")
    End Enum

    Public Enum OnyxSystemStatus As Byte
        StartOfSystemHours = Asc("S")
        EndOfSystemHours = Asc("C")
        ''' <summary>
        ''' These are digit characters, so the values are 49 and 50, not 1 and 2.
        ''' </summary>
        StartOfTestSession = Asc("1")
        EndOfTestSession = Asc("2")
        Undefined = Asc("U")
    End Enum

    Public Enum OnyxTradeType As Byte
        Outright = Asc("O"c)
        StrategyMatchNetLevelTrade = Asc("S"c)
        StrategryMatchComponentLegTrade = Asc("M"c)
        ComplexLeggingNetLevelTrade = Asc("C"c)
        ComplexLeggingComponentLegTrade = Asc("L"c)
        AdjustedLateManualTrade = Asc("A"c)
    End Enum

    Public Enum OnyxTradingCollarVariationType As Byte
        Dollar = Asc("D")
        Percent = Asc("P")
        NotApplicable = Asc("N")
    End Enum

    Public Enum OnyxTradingStatus As Byte
        ''' <summary>
        ''' Trading status uses numbers 1 to 6, not letters, unlike most of the enums above.
        ''' </summary>
        PreOpen = &H1
        OpeningFreeze = &H2
        Trading = &H3
        Halt = &H4
        OperationalHalt = &H5
        Closed = &H6
    End Enum
End Namespace
