Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration

Namespace OptionStrategySolver2.Config

    ''' <summary>
    ''' The solver grid's columns: ViewType names its layouts, DataIndex is the slot of each column
    ''' in the row arrays of StrategyItemGridRow and StrategyLegGridRow (its name is the column
    ''' name). The flags below are the columns the properties popup offers; as in the other column
    ''' configs, only columns of the current layout are listed (ColumnConfigBase.FilterProperty).
    ''' </summary>
    Public Class ColumnConfig : Inherits DALLEDEX.T4Screen2.Properties.Config.ColumnConfigBase

        ''' <summary>
        ''' ViewType has one member, so the grid has a single layout, named by the bracketed member
        ''' below.
        ''' </summary>
        Public Enum ViewType
            ''' <summary>
            ''' Shared is a Visual Basic keyword, so the brackets are needed to use it as a member
            ''' name; it takes the value 0.
            ''' </summary>
            [Shared]
        End Enum

        ''' <summary>
        ''' The values run from 0 to 37 with no gaps, so a row array that holds every column needs
        ''' 38 slots. A new column appended as 38 leaves every existing slot where it is. One
        ''' inserted in the middle would shift every later index, and every row array that uses
        ''' them.
        ''' </summary>
        Public Enum DataIndex
            ''' <summary>
            ''' ID, BuySell, Ratio, Quantity, Contract, Expiration, LastTradingDate, DTE, Strike and
            ''' CallPutFuture take slots 0 to 9, and none of them has a flag among the properties
            ''' below, so the popup has no switch for them.
            ''' </summary>
            ID = 0
            BuySell = 1
            Ratio = 2
            Quantity = 3
            Contract = 4
            Expiration = 5
            LastTradingDate = 6
            DTE = 7
            Strike = 8
            CallPutFuture = 9
            MarketDescription = 10
            ''' <summary>
            ''' The book columns sit in order: bid volume 11 and bid price 12, then offer price 13
            ''' and offer volume 14. The edges follow, bid edge 15 and offer edge 17, with Theo at
            ''' 16 between them.
            ''' </summary>
            BidVolume = 11
            BidPrice = 12
            OfferPrice = 13
            OfferVolume = 14
            BidEdge = 15
            Theo = 16
            OfferEdge = 17
            NetEdge = 18
            Delta = 19
            Vega = 20
            Gamma = 21
            Theta = 22
            WeightedDelta = 23
            VegaDollars = 24
            ThetaDollars = 25
            OEV = 26
            OEG = 27
            OET = 28
            LastTradePrice = 29
            LastTradeVolume = 30
            TTV = 31
            LastTradeTime = 32
            DebitCredit = 33
            StrategyName = 34
            ExchangeStrategyName = 35
            ContractWindow = 36
            Remove = 37
        End Enum

        ''' <summary>
        ''' The 26 flags from here match DataIndex 10 to 35, one for one and in the same order. Each
        ''' is named as its DataIndex member, and all default to False at the Advanced user level.
        ''' </summary>
        <PropertyConfig("Market Description", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property MarketDescription As Boolean
        <PropertyConfig("Bid Volume", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property BidVolume As Boolean
        <PropertyConfig("Bid Price", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property BidPrice As Boolean
        <PropertyConfig("Offer Price", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property OfferPrice As Boolean
        <PropertyConfig("Offer Volume", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property OfferVolume As Boolean
        <PropertyConfig("Bid Edge", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property BidEdge As Boolean
        ''' <summary>
        ''' The flag is named Theo, as DataIndex.Theo is, while its popup label reads Theo Price;
        ''' the label can change without touching the name.
        ''' </summary>
        <PropertyConfig("Theo Price", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property Theo As Boolean
        <PropertyConfig("Offer Edge", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property OfferEdge As Boolean
        <PropertyConfig("Net Edge", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property NetEdge As Boolean
        <PropertyConfig("Delta", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property Delta As Boolean
        <PropertyConfig("Vega", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property Vega As Boolean
        <PropertyConfig("Gamma", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property Gamma As Boolean
        <PropertyConfig("Theta", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property Theta As Boolean
        <PropertyConfig("Weighted Delta", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property WeightedDelta As Boolean
        <PropertyConfig("Vega $", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property VegaDollars As Boolean
        <PropertyConfig("Theta $", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property ThetaDollars As Boolean
        <PropertyConfig("OEV", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property OEV As Boolean
        <PropertyConfig("OEG", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property OEG As Boolean
        <PropertyConfig("OET", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property OET As Boolean
        <PropertyConfig("Last Trade Price", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property LastTradePrice As Boolean
        <PropertyConfig("Last Trade Volume", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property LastTradeVolume As Boolean
        <PropertyConfig("TTV", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property TTV As Boolean
        <PropertyConfig("Last Trade Time", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property LastTradeTime As Boolean
        ''' <summary>
        ''' DebitCredit is labelled Dr Cr; as with Theo, only the label is shortened, and the name
        ''' still matches DataIndex.DebitCredit (33).
        ''' </summary>
        <PropertyConfig("Dr Cr", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property DebitCredit As Boolean
        <PropertyConfig("Strategy Name", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property StrategyName As Boolean
        ''' <summary>
        ''' ExchangeStrategyName (35) is the last flag, so ContractWindow (36) and Remove (37) have
        ''' no switch in the popup.
        ''' </summary>
        <PropertyConfig("Exchange Strategy Name", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False)> Public Property ExchangeStrategyName As Boolean
    End Class

End Namespace
