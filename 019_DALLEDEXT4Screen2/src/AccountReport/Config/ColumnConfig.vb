' Describes which columns the account report grid can show, with one Boolean flag per column, and
' inherits the rest of its column configuration from ColumnConfigBase. Every flag carries the same
' three attributes: a PropertyConfig label string, a DefaultValue of False and the Professional
' user level. The class holds no logic of its own, so each flag's meaning lies only in these
' attributes. Because Boolean auto-properties start as False and DefaultValue(False) agrees with
' that, a new instance begins with every column flag off, and the designer sees False as the
' unchanged state.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Properties.Config

Namespace AccountReport.Config
	''' <summary>
	''' Flags here follow the order of their label strings, not their property names. So when
	''' looking up a column by the text a user sees, search the PropertyConfig labels rather than
	''' the identifiers.
	''' </summary>
	Public Class ColumnConfig
		Inherits DALLEDEX.T4Screen2.Properties.Config.ColumnConfigBase

        ''' <summary>
        ''' The label "Account" belongs to this flag. It is separate from AccountName further down,
        ''' whose label is "Name", so the two can be switched on independently.
        ''' </summary>
        <PropertyConfig("Account", "")>
        <DefaultValue(False)>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
        Public Property Account As Boolean

        ''' <summary>
        ''' The label's word order differs from the property name: "Avg Loss Trade Duration" maps to
        ''' AvgTradeDurationLoss, and likewise "Avg Win Trade Duration" maps to AvgTradeDurationWin
        ''' below.
        ''' </summary>
        <PropertyConfig("Avg Loss Trade Duration", "")>
        <DefaultValue(False)>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
        Public Property AvgTradeDurationLoss As Boolean

		<PropertyConfig("Avg Loss", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property AvgLoss As Boolean

		<PropertyConfig("Avg PL Per Trade", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property AvgPLPerTrade As Boolean

		<PropertyConfig("Avg Trade Duration", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property AvgTradeDuration As Boolean

		<PropertyConfig("Avg Win Trade Duration", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property AvgTradeDurationWin As Boolean

		<PropertyConfig("Avg Win", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property AvgWin As Boolean

		''' <summary>
		''' The label "Breakeven Trades" drops the Total prefix that the property name
		''' TotalBreakevenTrades carries. The same applies to Losing Trades and Winning Trades.
		''' </summary>
		<PropertyConfig("Breakeven Trades", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property TotalBreakevenTrades As Boolean

        <PropertyConfig("Close Date", "")>
        <DefaultValue(False)>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
        Public Property CloseDate As Boolean

        <PropertyConfig("Close Price", "")>
        <DefaultValue(False)>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
        Public Property ClosePrice As Boolean

        <PropertyConfig("Close Time", "")>
        <DefaultValue(False)>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
        Public Property CloseTime As Boolean

        <PropertyConfig("Close Volume", "")>
        <DefaultValue(False)>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
        Public Property CloseVolume As Boolean

        <PropertyConfig("Duration", "")>
        <DefaultValue(False)>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
        Public Property Duration As Boolean

        <PropertyConfig("Fees And Commissions", "")>
        <DefaultValue(False)>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
        Public Property FeesAndCommissions As Boolean

		''' <summary>
		''' The label "Long / Short" is tied to the property named Side, so renaming either one does
		''' not change the other.
		''' </summary>
		<PropertyConfig("Long / Short", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property Side As Boolean

		<PropertyConfig("Long Trades", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property LongTrades As Boolean

		<PropertyConfig("Long Win %", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property LongPercentWinDisplay As Boolean

		<PropertyConfig("Losing Trades", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property TotalLosingTrades As Boolean

		<PropertyConfig("Market", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property Market As Boolean

		<PropertyConfig("Max Consecutive Loss", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property MaxConsecutiveLoss As Boolean

		<PropertyConfig("Max Consecutive Win", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property MaxConsecutiveWin As Boolean


        ''' <summary>
        ''' The label "Name" maps to AccountName, not to the Account flag at the top of the class.
        ''' </summary>
        <PropertyConfig("Name", "")>
        <DefaultValue(False)>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
        Public Property AccountName As Boolean

        ''' <summary>
        ''' "Net P&amp;L" (PLNet) and "P&amp;L" (PL) are two independent flags, and either may be on
        ''' without the other.
        ''' </summary>
        <PropertyConfig("Net P&L", "")>
        <DefaultValue(False)>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
        Public Property PLNet As Boolean


        ''' <summary>
        ''' The label "Open Closed" maps to OpenCloseDisplay. Several flags end in Display while
        ''' their labels do not.
        ''' </summary>
        <PropertyConfig("Open Closed", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property OpenCloseDisplay As Boolean

		<PropertyConfig("Open Date", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property OpenDate As Boolean

		<PropertyConfig("Open Price", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property OpenPrice As Boolean

		<PropertyConfig("Open Time", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property OpenTime As Boolean

		<PropertyConfig("Open Volume", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property OpenVolume As Boolean

		<PropertyConfig("P&L", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property PL As Boolean

		<PropertyConfig("Short Trades", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property ShortTrades As Boolean

		<PropertyConfig("Short Win %", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property ShortPercentWinDisplay As Boolean

		<PropertyConfig("Total Contracts", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property TotalContracts As Boolean

		<PropertyConfig("Total Trades", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property TotalTrades As Boolean

		''' <summary>
		''' The property name uses "Per" (TotalPerWinDisplay) where the Long and Short counterparts
		''' use "Percent", even though all three labels end in "Win %".
		''' </summary>
		<PropertyConfig("Total Win %", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property TotalPerWinDisplay As Boolean

		''' <summary>
		''' Each W/L ratio comes as a pair, a "Dec" flag and a plain flag, for both contracts and
		''' trades. Every flag in a pair is independent of its partner.
		''' </summary>
		<PropertyConfig("W/L Contracts Dec", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property WLRatioDecContractsDisplay As Boolean

		<PropertyConfig("W/L Contracts", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property WLRatioContractsDisplay As Boolean

		<PropertyConfig("W/L Trades Dec", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property WLRatioDecTradesDisplay As Boolean

		<PropertyConfig("W/L Trades", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property WLRatioTradesDisplay As Boolean

		<PropertyConfig("Winning Trades", "")>
		<DefaultValue(False)>
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Professional)>
		Public Property TotalWinningTrades As Boolean

	End Class
End Namespace
