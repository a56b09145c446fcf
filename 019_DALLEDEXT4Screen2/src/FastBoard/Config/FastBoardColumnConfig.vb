Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Properties.Config

Namespace FastBoard.Config
    ''' <summary>
    ''' One Boolean per FaST board column (FastGrid.FASTDataIndex), named by the column; only the
    ''' columns of the grid's current layout are offered (ColumnConfigBase.FilterProperty).
    ''' </summary>
    Public Class ColumnConfig : Inherits ColumnConfigBase

        ''' <summary>
        ''' Every flag in this class follows one pattern: a Boolean shown at the Advanced user
        ''' level, with DefaultValue(False) and the same column string in both
        ''' PropertyConfigAttribute and PropertyAlias. Here that string is "NetEdge$", while the
        ''' property is named NetEdgeDollars. The other "$" strings (Vega$, Theta$, ABSVega$,
        ''' ABSTheta$) pair with properties ending in Dollars in the same way.
        ''' </summary>
        <PropertyConfigAttribute("NetEdge$", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("NetEdge$")>
        Public Property NetEdgeDollars As Boolean

        ''' <summary>
        ''' NetEdge and NetEdgeDollars are two independent Booleans, so either column can be
        ''' switched on without the other. The same holds for Vega with VegaDollars and for Theta
        ''' with ThetaDollars.
        ''' </summary>
        <PropertyConfigAttribute("NetEdge", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("NetEdge")>
        Public Property NetEdge As Boolean

        <PropertyConfigAttribute("ActivityLevel", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("ActivityLevel")>
        Public Property ActivityLevel As Boolean

        <PropertyConfigAttribute("TTC", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("TTC")>
        Public Property TTC As Boolean

        <PropertyConfigAttribute("TTV", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("TTV")>
        Public Property TTV As Boolean

        <PropertyConfigAttribute("AverageVolumePerTrade", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("AverageVolumePerTrade")>
        Public Property AverageVolumePerTrade As Boolean

        <PropertyConfigAttribute("MarketDescription", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("MarketDescription")>
        Public Property MarketDescription As Boolean

        <PropertyConfigAttribute("BidVolume", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("BidVolume")>
        Public Property BidVolume As Boolean

        <PropertyConfigAttribute("BidEdge", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("BidEdge")>
        Public Property BidEdge As Boolean

        <PropertyConfigAttribute("Bid", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("Bid")>
        Public Property Bid As Boolean

        ''' <summary>
        ''' The column string is "Theo", not the property name Theoretical. Because the string is
        ''' what names the column, it is the value to keep in step with the grid's column name when
        ''' either one is renamed.
        ''' </summary>
        <PropertyConfigAttribute("Theo", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("Theo")>
        Public Property Theoretical As Boolean

        <PropertyConfigAttribute("Offer", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("Offer")>
        Public Property Offer As Boolean

        <PropertyConfigAttribute("OfferEdge", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("OfferEdge")>
        Public Property OfferEdge As Boolean

        <PropertyConfigAttribute("OfferVolume", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("OfferVolume")>
        Public Property OfferVolume As Boolean

        <PropertyConfigAttribute("LastTrade", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("LastTrade")>
        Public Property LastTrade As Boolean

        ''' <summary>
        ''' The column string "LastTradeVol" is shorter than the property name LastTradeVolume, so
        ''' code that looks a column up by property name would not find this one.
        ''' </summary>
        <PropertyConfigAttribute("LastTradeVol", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("LastTradeVol")>
        Public Property LastTradeVolume As Boolean

        <PropertyConfigAttribute("Delta", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("Delta")>
        Public Property Delta As Boolean

        ''' <summary>
        ''' The column string "WDelta" differs from the property name WeightedDelta, and its ABS
        ''' counterpart below uses "ABSWDelta" in the same way.
        ''' </summary>
        <PropertyConfigAttribute("WDelta", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("WDelta")>
        Public Property WeightedDelta As Boolean

        <PropertyConfigAttribute("Vega", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("Vega")>
        Public Property Vega As Boolean

        <PropertyConfigAttribute("Vega$", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("Vega$")>
        Public Property VegaDollars As Boolean

        <PropertyConfigAttribute("OEV", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("OEV")>
        Public Property OEV As Boolean

        <PropertyConfigAttribute("Gamma", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("Gamma")>
        Public Property Gamma As Boolean

        <PropertyConfigAttribute("OEG", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("OEG")>
        Public Property OEG As Boolean

        <PropertyConfigAttribute("Theta", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("Theta")>
        Public Property Theta As Boolean

        <PropertyConfigAttribute("Theta$", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("Theta$")>
        Public Property ThetaDollars As Boolean

        <PropertyConfigAttribute("OET", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("OET")>
        Public Property OET As Boolean

        ''' <summary>
        ''' The column string is "T4Template" while the property is just Template. The next flag,
        ''' ExchangeTemplate, keeps its property name and string identical.
        ''' </summary>
        <PropertyConfigAttribute("T4Template", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("T4Template")>
        Public Property Template As Boolean

        <PropertyConfigAttribute("ExchangeTemplate", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("ExchangeTemplate")>
        Public Property ExchangeTemplate As Boolean

        <PropertyConfigAttribute("LastTradeTime", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("LastTradeTime")>
        Public Property LastTradeTime As Boolean

        ''' <summary>
        ''' This begins the ABS group. Each flag in it puts "ABS" in front of the string of a column
        ''' declared above, for example "ABSDelta" beside "Delta". Each is still a Boolean of its
        ''' own, so setting it leaves the plain column's flag unchanged.
        ''' </summary>
        <PropertyConfigAttribute("ABSDelta", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("ABSDelta")>
        Public Property ABSDelta As Boolean

        <PropertyConfigAttribute("ABSWDelta", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("ABSWDelta")>
        Public Property ABSWeightedDelta As Boolean

        <PropertyConfigAttribute("ABSVega$", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("ABSVega$")>
        Public Property ABSVegaDollars As Boolean

        <PropertyConfigAttribute("ABSOEV", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("ABSOEV")>
        Public Property ABSOEV As Boolean

        <PropertyConfigAttribute("ABSGamma", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("ABSGamma")>
        Public Property ABSGamma As Boolean

        <PropertyConfigAttribute("ABSOEG", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("ABSOEG")>
        Public Property ABSOEG As Boolean

        <PropertyConfigAttribute("ABSTheta$", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("ABSTheta$")>
        Public Property ABSThetaDollars As Boolean

        <PropertyConfigAttribute("ABSOET", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("ABSOET")>
        Public Property ABSOET As Boolean

        ''' <summary>
        ''' The column string is the plain "Time", not the property name LastorRFQTime. It is a
        ''' separate flag from LastTradeTime above, whose string is "LastTradeTime".
        ''' </summary>
        <PropertyConfigAttribute("Time", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("Time")>
        Public Property LastorRFQTime As Boolean

        ''' <summary>
        ''' Like every flag here, a new instance starts as False because that is the Boolean
        ''' auto-property's own default. DefaultValue(False) only reports that value to tools such
        ''' as a property grid and does not set it.
        ''' </summary>
        <PropertyConfigAttribute("DTE", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced), DefaultValue(False), PropertyAlias("DTE")>
        Public Property DTE As Boolean
    End Class
End Namespace
