' Declares the settings for the OptionBoard2 screen as a set of Boolean switches, one per column
' that can be shown, added on top of ColumnConfigBase. The switches fall into three sets: eight
' contract switches with no custom group, then two matching sets of nineteen for the call side and
' the put side, tagged with CustomGroup "Call Columns" and "Put Columns". Every switch carries the
' same three attributes: a PropertyConfig label, the Advanced user level, and a DefaultValue of
' False. The class holds no logic and no shared state, and no call order is needed; code outside
' it reads the attributes and flags.
Imports DALLEDEX.T4Grid.Configuration

Namespace OptionBoard2.Config
    ''' <summary>
    ''' This will inherit the non-headings properties and add the boolean properties to select which ones to display.
    ''' </summary>
    Public Class ColumnConfig : Inherits DALLEDEX.T4Screen2.Properties.Config.ColumnConfigBase

#Region ": Contract Properties "

        ''' <summary>
        ''' These eight flags carry no CustomGroup, unlike the call and put sets below, so leaving
        ''' the group out is the only thing that sets them apart. Each starts False, but the
        ''' DefaultValue attribute only records False as metadata. The actual starting value comes
        ''' from Boolean's own default, so giving a property an initialiser without changing its
        ''' attribute, or the reverse, makes the two disagree.
        ''' </summary>
        <PropertyConfig("Contract ID", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property ContractID As Boolean

        <PropertyConfig("Currency", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property Currency As Boolean

        <PropertyConfig("Days Remaining", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property DaysRemaining As Boolean

        <PropertyConfig("Exchange ID", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property ExchangeID As Boolean

        <PropertyConfig("Expiry Date", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property ExpiryDate As Boolean

        ''' <summary>
        ''' The label "Last Trading Date" is used again, word for word, by CallLastTradingDate and
        ''' PutLastTradingDate. Only the property name and the group tell the three apart, so a
        ''' lookup keyed on the display text alone would find three matches.
        ''' </summary>
        <PropertyConfig("Last Trading Date", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property LastTradingDate As Boolean

        <PropertyConfig("Strike Value", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property StrikeValue As Boolean

        ''' <summary>
        ''' StrikeValue and StrikeCash are independent flags with different labels. Nothing in this
        ''' class ties them together, so either can be on without the other.
        ''' </summary>
        <PropertyConfig("Strike Cash", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property StrikeCash As Boolean

#End Region

#Region ": Call Visible Columns "

        ''' <summary>
        ''' The call set differs from the put set only by its CustomGroup and the Call prefix on
        ''' each property name. The labels are the same strings, in the same order, as the put set.
        ''' A column added here without a twin under Put leaves the two groups unequal, and the
        ''' nineteen-to-nineteen match between the sides is lost.
        ''' </summary>
        <PropertyConfig("Best Bid Price", "", CustomGroup:="Call Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property CallBestBidPrice As Boolean

        <PropertyConfig("Best Bid Volume", "", CustomGroup:="Call Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property CallBestBidVolume As Boolean

        <PropertyConfig("Best Offer Price", "", CustomGroup:="Call Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property CallBestOfferPrice As Boolean

        <PropertyConfig("Best Offer Volume", "", CustomGroup:="Call Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property CallBestOfferVolume As Boolean

        <PropertyConfig("Cleared Volume", "", CustomGroup:="Call Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property CallClearedVolume As Boolean

        <PropertyConfig("High", "", CustomGroup:="Call Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property CallHigh As Boolean

        <PropertyConfig("Last Settlement", "", CustomGroup:="Call Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property CallLastSettlement As Boolean

        <PropertyConfig("Last Trade Price", "", CustomGroup:="Call Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property CallLastTradePrice As Boolean

        <PropertyConfig("Last Trade Volume", "", CustomGroup:="Call Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property CallLastTradeVolume As Boolean

        ''' <summary>
        ''' CallLastTradingDate is a separate switch from the contract-level LastTradingDate, so
        ''' turning one on does not turn on the other. Each is read on its own.
        ''' </summary>
        <PropertyConfig("Last Trading Date", "", CustomGroup:="Call Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property CallLastTradingDate As Boolean

        <PropertyConfig("Low", "", CustomGroup:="Call Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property CallLow As Boolean

        <PropertyConfig("Market ID", "", CustomGroup:="Call Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property CallMarketID As Boolean

        <PropertyConfig("Market Mode", "", CustomGroup:="Call Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property CallMarketMode As Boolean

        <PropertyConfig("Net Change", "", CustomGroup:="Call Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property CallNetChange As Boolean

        ''' <summary>
        ''' NetChange and NetChangePercent are two separate flags for each side. Showing the percent
        ''' form does not imply showing the absolute change, or the reverse.
        ''' </summary>
        <PropertyConfig("Net Change Percent", "", CustomGroup:="Call Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property CallNetChangePercent As Boolean

        <PropertyConfig("Open", "", CustomGroup:="Call Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property CallOpen As Boolean

        <PropertyConfig("Open Interest", "", CustomGroup:="Call Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property CallOpenInterest As Boolean

        <PropertyConfig("Range", "", CustomGroup:="Call Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property CallRange As Boolean

        <PropertyConfig("Total Traded Volume", "", CustomGroup:="Call Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property CallTotalTradedVolume As Boolean

#End Region

#Region ": Put Visible Columns "

        ''' <summary>
        ''' Mirrors the call set entry for entry, with the same nineteen labels, the same order, the
        ''' same Advanced level and the same False default. The group is "Put Columns" and the
        ''' property prefix is Put. For example, the label "Best Bid Price" appears both here and at
        ''' CallBestBidPrice, so the group is what keeps the two entries apart wherever only labels
        ''' are shown.
        ''' </summary>
        <PropertyConfig("Best Bid Price", "", CustomGroup:="Put Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property PutBestBidPrice As Boolean

        <PropertyConfig("Best Bid Volume", "", CustomGroup:="Put Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property PutBestBidVolume As Boolean

        <PropertyConfig("Best Offer Price", "", CustomGroup:="Put Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property PutBestOfferPrice As Boolean

        <PropertyConfig("Best Offer Volume", "", CustomGroup:="Put Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property PutBestOfferVolume As Boolean

        <PropertyConfig("Cleared Volume", "", CustomGroup:="Put Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property PutClearedVolume As Boolean

        <PropertyConfig("High", "", CustomGroup:="Put Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property PutHigh As Boolean

        <PropertyConfig("Last Settlement", "", CustomGroup:="Put Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property PutLastSettlement As Boolean

        <PropertyConfig("Last Trade Price", "", CustomGroup:="Put Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property PutLastTradePrice As Boolean

        <PropertyConfig("Last Trade Volume", "", CustomGroup:="Put Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property PutLastTradeVolume As Boolean

        ''' <summary>
        ''' PutLastTradingDate is the third use of the label "Last Trading Date". It differs from
        ''' CallLastTradingDate only by its group, and from the contract LastTradingDate by having a
        ''' group at all.
        ''' </summary>
        <PropertyConfig("Last Trading Date", "", CustomGroup:="Put Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property PutLastTradingDate As Boolean

        <PropertyConfig("Low", "", CustomGroup:="Put Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property PutLow As Boolean

        <PropertyConfig("Market ID", "", CustomGroup:="Put Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property PutMarketID As Boolean

        <PropertyConfig("Market Mode", "", CustomGroup:="Put Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property PutMarketMode As Boolean

        <PropertyConfig("Net Change", "", CustomGroup:="Put Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property PutNetChange As Boolean

        <PropertyConfig("Net Change Percent", "", CustomGroup:="Put Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property PutNetChangePercent As Boolean

        <PropertyConfig("Open", "", CustomGroup:="Put Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property PutOpen As Boolean

        <PropertyConfig("Open Interest", "", CustomGroup:="Put Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property PutOpenInterest As Boolean

        <PropertyConfig("Range", "", CustomGroup:="Put Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property PutRange As Boolean

        ''' <summary>
        ''' Last of the put flags. Counting across the class, the two sides give thirty-eight
        ''' switches and the contract set adds eight, for forty-six Boolean properties declared
        ''' here. All of them are off until something sets them, and any properties inherited from
        ''' ColumnConfigBase come on top of these.
        ''' </summary>
        <PropertyConfig("Total Traded Volume", "", CustomGroup:="Put Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Advanced)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property PutTotalTradedVolume As Boolean

#End Region

    End Class

End Namespace
