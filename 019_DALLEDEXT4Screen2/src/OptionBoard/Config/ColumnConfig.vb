' Holds the option board's column choices as one Boolean per column. Each property carries a
' PropertyConfig label, an Expert user level and a DefaultValue of False. A Boolean auto-property
' also starts at False, so a new instance matches those declared defaults. The settings machinery
' in ColumnConfigBase and the attribute types is not shown here, so how the flags are read, shown
' or stored is decided there.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Properties.Config

Namespace OptionBoard.Config
'Column Configuration
    Public Class ColumnConfig
		Inherits ColumnConfigBase

		''' <summary>
		''' The constructor does nothing, so every column flag starts at False.
		''' </summary>
		Public Sub New()
		End Sub

        ''' <summary>
        ''' Each property repeats the same three attributes. The label string is what PropertyConfig
        ''' receives, and the Expert level and False default are declared alongside it. Changing
        ''' DefaultValue alone does not change the starting value, which stays False unless the
        ''' property is also given an initializer.
        ''' </summary>
        <PropertyConfig("Bid Price")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property BestBidPrice As Boolean

        <PropertyConfig("Bid Vol")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property BestBidVolume As Boolean

        <PropertyConfig("Cleared Volume")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property ClearedVolume As Boolean

        <PropertyConfig("Contract")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property Contract As Boolean

        <PropertyConfig("Currency")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property Currency As Boolean

        <PropertyConfig("Days Remaining")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property DaysRemaining As Boolean

        <PropertyConfig("Expiry Date")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property ExpiryDate As Boolean

        <PropertyConfig("High")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property High As Boolean

        <PropertyConfig("History")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property History As Boolean

        <PropertyConfig("Last Trade Price")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property LastTradePrice As Boolean

        <PropertyConfig("Last Trade Vol")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property LastTradeVolume As Boolean

        <PropertyConfig("Last Trading Date")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property LastTradingDate As Boolean

        <PropertyConfig("Low")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property Low As Boolean

        <PropertyConfig("Market Mode")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property MarketMode As Boolean

        <PropertyConfig("Market Ref")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property MarketRef As Boolean

        ''' <summary>
        ''' The percent variant is declared before the plain net change. Its label differs from the
        ''' next property's only by the word Percent.
        ''' </summary>
        <PropertyConfig("Net Change Percent")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property NetChangePercent As Boolean

        <PropertyConfig("Net Change")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property NetChange As Boolean

        <PropertyConfig("Offer Price")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property BestOfferPrice As Boolean

        <PropertyConfig("Offer Vol")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property BestOfferVolume As Boolean

        <PropertyConfig("Open Interest")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property OpenInterest As Boolean

        <PropertyConfig("Open")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property Open As Boolean

        <PropertyConfig("Range")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property Range As Boolean

        ''' <summary>
        ''' The label here is Settlement while the property is LastSettlement, so a label and its
        ''' property name need not match. Keep this in mind when searching by either one.
        ''' </summary>
        <PropertyConfig("Settlement")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property LastSettlement As Boolean

        ''' <summary>
        ''' The label is Total Traded while the property is TotalTradedVolume.
        ''' </summary>
        <PropertyConfig("Total Traded")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Expert)> _
        <DefaultValue(False)> _
        Public Property TotalTradedVolume As Boolean

	End Class
End Namespace
