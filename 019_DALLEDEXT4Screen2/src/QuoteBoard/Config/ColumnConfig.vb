' Declares which quote-board columns a user can switch on, as one Boolean per column, and tailors
' how two of those switches are presented. Each switch carries a display label, an optional group,
' a minimum user level and a declared default of False through attributes from the grid
' configuration and screen property libraries. The two overrides adjust, by property name, the
' answers the inherited ColumnConfigBase gives for filtering and enabling, so renaming a property
' here also requires updating the string literals in those overrides.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Properties.Config

Namespace QuoteBoard.Config
    ''' <summary>
    ''' Has no state besides the auto-implemented Boolean properties. Every column starts off
    ''' because a Boolean auto-property initialises to False, which matches each DefaultValue(False)
    ''' attribute.
    ''' </summary>
    Public Class ColumnConfig
        Inherits ColumnConfigBase

        ''' <summary>
        ''' Each line follows the same pattern: PropertyConfig gives the visible label and
        ''' optionally a CustomGroup; UserLevel sets the required level; DefaultValue(False) only
        ''' declares the default for tooling and serialization and does not assign it. Ungrouped
        ''' columns such as this one carry no CustomGroup.
        ''' </summary>
        <PropertyConfig("Bid Price"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property BestBidPrice As Boolean
        <PropertyConfig("Bid Volume"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property BestBidVolume As Boolean
        ''' <summary>
        ''' Columns tagged CustomGroup "Advanced" are grouped apart from the ungrouped ones.
        ''' </summary>
        <PropertyConfig("Cleared Volume", CustomGroup:="Advanced"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property ClearedVolume As Boolean
        ''' <summary>
        ''' The overrides at the end match this property name, not its "Continuation Type" label,
        ''' when deciding whether to filter it.
        ''' </summary>
        <PropertyConfig("Continuation Type"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property ContinuationSettings As Boolean
        <PropertyConfig("Contract ID", CustomGroup:="Advanced"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property ContractID As Boolean
        ''' <summary>
        ''' Contract and Market are named in IsEnabled below, which returns False for both without
        ''' consulting the base class.
        ''' </summary>
        <PropertyConfig("Contract"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property Contract As Boolean
        <PropertyConfig("Currency", CustomGroup:="Advanced"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property Currency As Boolean
        ''' <summary>
        ''' DelistDate and TradeDate are the only columns here that require the Admin level; all
        ''' others require Login.
        ''' </summary>
        <PropertyConfig("Delist Date", CustomGroup:="Advanced"), UserLevel(UserLevelAttribute.ConfigUserLevel.Admin), DefaultValue(False)> Public Property DelistDate As Boolean
        <PropertyConfig("Denominator", CustomGroup:="Advanced"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property Denominator As Boolean
        <PropertyConfig("Exchange ID", CustomGroup:="Advanced"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property ExchangeID As Boolean
        <PropertyConfig("Exchange"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property Exchange As Boolean
        <PropertyConfig("Expiry Date", CustomGroup:="Advanced"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property ExpiryDate As Boolean
        <PropertyConfig("Flatten"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property Flatten As Boolean
        ''' <summary>
        ''' Labels and property names are ordered differently, for example "Held Net Change Percent"
        ''' maps to NetChangeHeldPercent, so search by property name when tracing a column.
        ''' </summary>
        <PropertyConfig("Held Net Change Percent", CustomGroup:="Net Change & Settlement"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property NetChangeHeldPercent As Boolean
        <PropertyConfig("Held Net Change", CustomGroup:="Net Change & Settlement"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property NetChangeHeld As Boolean
        <PropertyConfig("Held Settlement", CustomGroup:="Net Change & Settlement"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property HeldSettlement As Boolean
        <PropertyConfig("Held Settlement Decimal", CustomGroup:="Net Change & Settlement"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property HeldSettlementDecimal As Boolean
        <PropertyConfig("Held Settlement Ticks", CustomGroup:="Net Change & Settlement"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property HeldSettlementTicks As Boolean
        <PropertyConfig("High"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property High As Boolean
        <PropertyConfig("History"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property History As Boolean
        <PropertyConfig("Last Trade Price"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property LastTradePrice As Boolean
        <PropertyConfig("Last Trade Volume"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property LastTradeVolume As Boolean
        <PropertyConfig("Last Trading Date", CustomGroup:="Advanced"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property LastTradingDate As Boolean
        <PropertyConfig("Low"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property Low As Boolean
        <PropertyConfig("Market ID", CustomGroup:="Advanced"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property MarketID As Boolean
        <PropertyConfig("Market Mode"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property MarketMode As Boolean
        <PropertyConfig("Market"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property Market As Boolean
        <PropertyConfig("Net Change Percent", CustomGroup:="Net Change & Settlement"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property NetChangePercent As Boolean
        <PropertyConfig("Net Change", CustomGroup:="Net Change & Settlement"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property NetChange As Boolean
        ''' <summary>
        ''' The label "Net" belongs to NetPosition, not to any net-change column; the net-change
        ''' columns sit in the "Net Change &amp; Settlement" group.
        ''' </summary>
        <PropertyConfig("Net"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property NetPosition As Boolean
        <PropertyConfig("Numerator", CustomGroup:="Advanced"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property Numerator As Boolean
        <PropertyConfig("Offer Price"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property BestOfferPrice As Boolean
        <PropertyConfig("Offer Volume"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property BestOfferVolume As Boolean
        <PropertyConfig("Open Interest", CustomGroup:="Advanced"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property OpenInterest As Boolean
        <PropertyConfig("Open"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property Open As Boolean
        <PropertyConfig("Price Code", CustomGroup:="Advanced"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property PriceCode As Boolean
        ''' <summary>
        ''' The label "Pull" maps to PullWorking, so the label alone does not give the property
        ''' name.
        ''' </summary>
        <PropertyConfig("Pull"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property PullWorking As Boolean
        <PropertyConfig("Range"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property Range As Boolean
        <PropertyConfig("Session Net Change Percent", CustomGroup:="Net Change & Settlement"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property NetChangeSessionPercent As Boolean
        <PropertyConfig("Session Net Change", CustomGroup:="Net Change & Settlement"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property NetChangeSession As Boolean
        <PropertyConfig("Session Settlement", CustomGroup:="Net Change & Settlement"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property SessionSettlement As Boolean
        <PropertyConfig("Session Settlement Decimal", CustomGroup:="Net Change & Settlement"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property SessionSettlementDecimal As Boolean
        <PropertyConfig("Session Settlement Ticks", CustomGroup:="Net Change & Settlement"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property SessionSettlementTicks As Boolean
        ''' <summary>
        ''' The plain "Settlement" label maps to LastSettlement, and its Decimal and Ticks variants
        ''' follow the same Last prefix.
        ''' </summary>
        <PropertyConfig("Settlement", CustomGroup:="Net Change & Settlement"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property LastSettlement As Boolean
        <PropertyConfig("Settlement Decimal", CustomGroup:="Net Change & Settlement"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property LastSettlementDecimal As Boolean
        <PropertyConfig("Settlement Ticks", CustomGroup:="Net Change & Settlement"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property LastSettlementTicks As Boolean
        <PropertyConfig("Settlement Change", CustomGroup:="Net Change & Settlement"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property SettlementChange As Boolean
        <PropertyConfig("Settlement Change Percent", CustomGroup:="Net Change & Settlement"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property SettlementChangePercent As Boolean
        ''' <summary>
        ''' The label omits "Session" although the property is SessionSettlementAllFormats; both
        ''' texts are needed when matching a screen label to code.
        ''' </summary>
        <PropertyConfig("Settlement All Formats", CustomGroup:="Net Change & Settlement"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property SessionSettlementAllFormats As Boolean
        ''' <summary>
        ''' StrikeDetails and StrikePriceValue each use a group named after themselves, so each sits
        ''' in its own group rather than in "Advanced".
        ''' </summary>
        <PropertyConfig("Strike Details", CustomGroup:="Strike Details"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property StrikeDetails As Boolean
        <PropertyConfig("Strike Price Value", CustomGroup:="Strike Price Value"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property StrikePriceValue As Boolean
        <PropertyConfig("Total Traded"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property TotalTradedVolume As Boolean
        <PropertyConfig("Trade Date", CustomGroup:="Advanced"), UserLevel(UserLevelAttribute.ConfigUserLevel.Admin), DefaultValue(False)> Public Property TradeDate As Boolean
        <PropertyConfig("Underlying Market ID", CustomGroup:="Advanced"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property UnderlyingMarketID As Boolean
        <PropertyConfig("Volume"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property Volume As Boolean
        <PropertyConfig("VWAP", CustomGroup:="Advanced"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property VWAP As Boolean
        <PropertyConfig("Working Buys"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property WorkingBuys As Boolean
        <PropertyConfig("Working Sells"), UserLevel(UserLevelAttribute.ConfigUserLevel.Login), DefaultValue(False)> Public Property WorkingSells As Boolean

        ''' <summary>
        ''' Receives the property's identifier, such as "ContinuationSettings", and returns False
        ''' for that one case when the beta setting is on; every other name, and that one outside
        ''' beta, gets the base class's result unchanged.
        ''' </summary>
        Public Overrides Function FilterProperty(ByVal propertyname As String) As Boolean
            ' Both conditions must hold: with IsBeta() true and propertyname
            ' "ContinuationSettings" the result is False; with IsBeta() false the same name falls
            ' through to the base.
            If APIPlus.Settings.IsBeta() AndAlso propertyname = "ContinuationSettings" Then Return False
            Return MyBase.FilterProperty(propertyname)
        End Function

        ''' <summary>
        ''' The $ type character makes propertyname a String.
        ''' </summary>
        Public Overrides Function IsEnabled(ByVal propertyname$) As Boolean
            Select Case propertyname
                ' Both names return False here whatever the base class would say, so a change to
                ' the base cannot alter the result for these two.
                Case "Contract", "Market"
                    Return False
            End Select
            ' Any name other than the two above gets the base class's answer.
            Return MyBase.IsEnabled(propertyname)
        End Function
    End Class
End Namespace
