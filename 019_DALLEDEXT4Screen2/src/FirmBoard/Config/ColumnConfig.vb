Imports DALLEDEX.T4Grid.Configuration

Namespace FirmBoard.Config
	''' <summary>
	''' Each Boolean here chooses whether one FirmBoard column is shown. Every one starts False, so
	''' a new board shows none of these columns until the user turns them on.
	''' </summary>
	Public Class ColumnConfig
		Inherits Properties.Config.ColumnConfigBase

#Region "Account Columns"

		''' <summary>
		''' The same three attributes repeat on every property below. ComponentModel.DefaultValue
		''' only tells designers and property grids what the default is. The real starting value,
		''' False, comes from the Boolean type, so changing one of the two without the other makes
		''' them disagree.
		''' </summary>
		<PropertyConfig("Firm", "", CustomGroup:="Account Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property AccountFirm As Boolean

		''' <summary>
		''' Within the account group, declarations follow the alphabetical order of their labels:
		''' Firm, Net Equity, then the "Total" entries from Balance to Working. A new column keeps
		''' that order if it is placed at its label's spot.
		''' </summary>
		<PropertyConfig("Net Equity", "", CustomGroup:="Account Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property AccountNetEquity As Boolean

		''' <summary>
		''' The property name and its label differ here: AccountBalance carries the text "Total
		''' Balance", so searching for the visible label will not find this property by name.
		''' </summary>
		<PropertyConfig("Total Balance", "", CustomGroup:="Account Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property AccountBalance As Boolean

		''' <summary>
		''' AccountCash follows the same pattern, with the name dropping the "Total" word that the
		''' label begins with.
		''' </summary>
		<PropertyConfig("Total Cash", "", CustomGroup:="Account Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property AccountCash As Boolean

		''' <summary>
		''' The ampersand is a literal character in a Visual Basic string and needs no escaping. The
		''' name spells it out as "And" because an identifier cannot hold it.
		''' </summary>
		<PropertyConfig("Total Fees & Commissions", "", CustomGroup:="Account Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property AccountFeesAndCommissions As Boolean

		<PropertyConfig("Total Margin", "", CustomGroup:="Account Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property AccountMargin As Boolean

		''' <summary>
		''' Overnight UP&amp;L and plain UP&amp;L are separate properties, so turning one on leaves
		''' the other off.
		''' </summary>
		<PropertyConfig("Total Overnight UP&L", "", CustomGroup:="Account Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property AccountOvernightUPL As Boolean

		''' <summary>
		''' The name shortens to PL while the label keeps "P&amp;L"; the same shortening gives RPL
		''' and UPL below.
		''' </summary>
		<PropertyConfig("Total P&L", "", CustomGroup:="Account Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property AccountPL As Boolean

		<PropertyConfig("Total Premium", "", CustomGroup:="Account Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property AccountPremium As Boolean

		<PropertyConfig("Total RP&L", "", CustomGroup:="Account Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property AccountRPL As Boolean

		<PropertyConfig("Total UP&L", "", CustomGroup:="Account Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property AccountUPL As Boolean

		''' <summary>
		''' Unlike its siblings, this name keeps "Total", so AccountTotalWorking matches the label
		''' "Total Working" word for word while the other names drop it.
		''' </summary>
		<PropertyConfig("Total Working", "", CustomGroup:="Account Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property AccountTotalWorking As Boolean
#End Region

#Region "Position Columns"

		''' <summary>
		''' Position columns use their own CustomGroup text so they list apart from the account
		''' totals. A new position column must carry "Position Columns" exactly.
		''' </summary>
		<PropertyConfig("Buys", "", CustomGroup:="Position Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property PositionBuys As Boolean

		''' <summary>
		''' Most position labels match an account label with "Total " removed, for example "Total
		''' Margin" and "Margin". The Account and Position prefixes keep the property names
		''' distinct, since two properties in one class cannot share a name.
		''' </summary>
		<PropertyConfig("Fees & Commissions", "", CustomGroup:="Position Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property PositionFeesAndCommissions As Boolean

		<PropertyConfig("Margin", "", CustomGroup:="Position Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property PositionMargin As Boolean

		''' <summary>
		''' Margin comes before Market because this group also keeps its labels in alphabetical
		''' order ("Marg" sorts before "Mark").
		''' </summary>
		<PropertyConfig("Market", "", CustomGroup:="Position Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property PositionMarket As Boolean

		''' <summary>
		''' This "Net" has no account counterpart; the nearest account label is "Net Equity", which
		''' is a separate property.
		''' </summary>
		<PropertyConfig("Net", "", CustomGroup:="Position Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property PositionNet As Boolean

		<PropertyConfig("Overnight UP&L", "", CustomGroup:="Position Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property PositionOvernightUPL As Boolean

		<PropertyConfig("P&L", "", CustomGroup:="Position Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property PositionPL As Boolean

		<PropertyConfig("Premium", "", CustomGroup:="Position Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property PositionPremium As Boolean

		<PropertyConfig("RP&L", "", CustomGroup:="Position Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property PositionRPL As Boolean

		''' <summary>
		''' Buys, Sells, Market, Net, Worst and the two Working columns exist only in the position
		''' group. The account group instead has Firm, Net Equity, Cash, Balance and Total Working,
		''' which have no position counterpart.
		''' </summary>
		<PropertyConfig("Sells", "", CustomGroup:="Position Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property PositionSells As Boolean

		<PropertyConfig("UP&L", "", CustomGroup:="Position Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property PositionUPL As Boolean

		''' <summary>
		''' Working Buys and Working Sells are two separate flags here, while the account group has
		''' the single Total Working flag.
		''' </summary>
		<PropertyConfig("Working Buys", "", CustomGroup:="Position Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property PositionWorkingBuys As Boolean

		<PropertyConfig("Working Sells", "", CustomGroup:="Position Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property PositionWorkingSells As Boolean

		''' <summary>
		''' Every property in both groups carries the Beginner user level and an empty second
		''' PropertyConfig argument, so neither attribute sets any column apart from the others.
		''' </summary>
		<PropertyConfig("Worst", "", CustomGroup:="Position Columns")> _
		<UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)> _
		<ComponentModel.DefaultValue(False)> _
		Public Property PositionWorst As Boolean

#End Region

	End Class
End Namespace
