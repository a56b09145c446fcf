' Declares one on/off switch per grid column, layered on ColumnConfigBase, with no logic or shared
' state of its own. Each Boolean property carries four attributes: a display label, the Advanced
' user level, a default of False and a numeric alias string. All behavior comes from the base
' class and from whatever code reads these attributes, so adding a column means adding one more
' property with the same four attributes. The 34 aliases run from 1 to 34, and each number is used
' exactly once.
Option Strict Off
Option Explicit On

Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Properties
Imports DALLEDEX.T4Screen2.Properties.Config

Namespace OptionSavedStrategy.Config

    ''' <summary>
    ''' Only properties are added here, so anything beyond these switches lives in ColumnConfigBase.
    ''' Every property is Public and auto-implemented, so its setter has no validation or change
    ''' notification.
    ''' </summary>
    Public Class ColumnConfig
        Inherits ColumnConfigBase

        ''' <summary>
        ''' The alias is a string, not an integer, and it is independent of both the property name
        ''' and the label. For example, this column is reached by the name DateTimeCreated, the
        ''' label "Date Created" and the alias "31". DefaultValue(False) only describes the default.
        ''' The False a new instance actually starts with comes from the Boolean auto-property
        ''' itself, so making a column start as True needs an initializer as well as a changed
        ''' attribute.
        ''' </summary>
        <PropertyConfigAttribute("Date Created", "")>
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        <PropertyAlias("31")>
        Public Property DateTimeCreated() As Boolean

        ''' <summary>
        ''' The remaining properties are packed one per line in the same attribute order as
        ''' DateTimeCreated. The list roughly follows the property names rather than the alias
        ''' numbers, so Bias carries 20 while BidEdge, next in the list, carries 32.
        ''' </summary>
        <PropertyConfigAttribute("Bias", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("20")> Public Property Bias() As Boolean
        <PropertyConfigAttribute("Bid Edge", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("32")> Public Property BidEdge() As Boolean
        <PropertyConfigAttribute("Bid Price", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("3")> Public Property BidPrice() As Boolean
        <PropertyConfigAttribute("Bid Size", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("2")> Public Property BidSize() As Boolean
        <PropertyConfigAttribute("Delta", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("21")> Public Property Delta() As Boolean
        ''' <summary>
        ''' The Description group (Contract, Exchange, Full, Month, Ratio, Strike) holds aliases 14
        ''' to 19. Its labels, such as "Contracts" and "Strikes", do not match the property names,
        ''' so a lookup by label and a lookup by name need different strings.
        ''' </summary>
        <PropertyConfigAttribute("Contracts", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("18")> Public Property DescriptionContract() As Boolean
        <PropertyConfigAttribute("Exchanges", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("19")> Public Property DescriptionExchange() As Boolean
        <PropertyConfigAttribute("Full Description", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("14")> Public Property DescriptionFull() As Boolean
        <PropertyConfigAttribute("Months", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("17")> Public Property DescriptionMonth() As Boolean
        <PropertyConfigAttribute("Ratio", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("15")> Public Property DescriptionRatio() As Boolean
        <PropertyConfigAttribute("Strikes", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("16")> Public Property DescriptionStrike() As Boolean
        <PropertyConfigAttribute("Dr Cr", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("11")> Public Property DrCr() As Boolean
        <PropertyConfigAttribute("Exchange Strategy Name", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("13")> Public Property ExchangeStrategyName() As Boolean
        <PropertyConfigAttribute("Gamma", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("26")> Public Property Gamma() As Boolean
        ''' <summary>
        ''' NetEdge holds alias 1, the lowest, even though it sits in the middle of the list.
        ''' </summary>
        <PropertyConfigAttribute("Net Edge", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("1")> Public Property NetEdge() As Boolean
        ''' <summary>
        ''' The LastTrade properties are labelled "Trade ..." without "Last". Their aliases 7 to 10
        ''' are not in list order: Time is 10 while TTV is 9.
        ''' </summary>
        <PropertyConfigAttribute("Trade Price", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("7")> Public Property LastTradePrice() As Boolean
        <PropertyConfigAttribute("Trade Size", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("8")> Public Property LastTradeSize() As Boolean
        <PropertyConfigAttribute("Trade Time", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("10")> Public Property LastTradeTime() As Boolean
        <PropertyConfigAttribute("Trade TTV", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("9")> Public Property LastTradeTTV() As Boolean
        ''' <summary>
        ''' MarketDescription holds 34, the highest alias, so a new column taking 35 keeps the
        ''' aliases as an unbroken run.
        ''' </summary>
        <PropertyConfigAttribute("Market Description", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("34")> Public Property MarketDescription() As Boolean
        ''' <summary>
        ''' The labels of OEG, OET and OEV repeat their property names exactly.
        ''' </summary>
        <PropertyConfigAttribute("OEG", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("27")> Public Property OEG() As Boolean
        <PropertyConfigAttribute("OET", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("30")> Public Property OET() As Boolean
        <PropertyConfigAttribute("OEV", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("25")> Public Property OEV() As Boolean
        <PropertyConfigAttribute("Offer Edge", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("33")> Public Property OfferEdge() As Boolean
        <PropertyConfigAttribute("Offer Price", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("5")> Public Property OfferPrice() As Boolean
        <PropertyConfigAttribute("Offer Size", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("6")> Public Property OfferSize() As Boolean
        <PropertyConfigAttribute("Strategy Name", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("12")> Public Property StrategyName() As Boolean
        ''' <summary>
        ''' Theo is labelled "Theo Price", another case where the label and the property name
        ''' differ.
        ''' </summary>
        <PropertyConfigAttribute("Theo Price", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("4")> Public Property Theo() As Boolean
        <PropertyConfigAttribute("Theta", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("28")> Public Property Theta() As Boolean
        ''' <summary>
        ''' Each dollar variant pairs with its base property through consecutive aliases: Theta 28
        ''' and ThetaDollars 29, Vega 23 and VegaDollars 24.
        ''' </summary>
        <PropertyConfigAttribute("Theta $", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("29")> Public Property ThetaDollars() As Boolean
        <PropertyConfigAttribute("Vega", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("23")> Public Property Vega() As Boolean
        <PropertyConfigAttribute("Vega $", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("24")> Public Property VegaDollars() As Boolean
        ''' <summary>
        ''' WeightedDelta is the only multiword label written without a space, and its alias 22
        ''' follows Delta's 21.
        ''' </summary>
        <PropertyConfigAttribute("WeightedDelta", "")> <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Advanced)> <System.ComponentModel.DefaultValue(False)> <PropertyAlias("22")> Public Property WeightedDelta() As Boolean
    End Class

End Namespace
