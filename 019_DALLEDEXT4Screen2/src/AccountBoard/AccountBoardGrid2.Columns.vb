Imports DALLEDEX.APIPlus
Imports System.Drawing.Text
Imports DALLEDEX.T4Grid
Imports T4.Message
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.APIPlus.ListExtension

Namespace AccountBoard
Partial Public Class AccountBoardGrid2
    Inherits ctlCoreBase
    Implements IConfigHost
    Implements APIPlus.ISettings

    ''' <summary>
    ''' Builds the two column bands of the stacked grid for one account view. Band 0 holds account
    ''' columns and band 1 holds position columns. Every non-Theo column is created and added for
    ''' every view. The view only decides which columns are made visible, their display order, and
    ''' which single column carries the initial sort. Theo columns are always constructed but join
    ''' their lists only when Settings.IsUPLTheoBeta is set.
    ''' </summary>
    Private Sub CreateColumns(ByVal poLayout As StackedPerfGridLayout, ByVal peAccountViewType As Definitions.AccountViewType)
        ' Nothing in the Try returns early. Control reaches the two SetColumns calls only after
        ' every column has been built, every list merged and the view Select has run without
        ' throwing. The band layout is therefore decided completely before the grid receives any
        ' of it.
        Try
            ' DefaultWidth is passed to columns as is. NarrowWidth and the literal widths (60, 80,
            ' 104, 120, 170) are multiplied by intLogicalToDeviceFactor where they are used. The
            ' factor is the whole number returned by LogicalToDeviceUnits(1). For example, a 170
            ' width becomes 340 when the factor is 2.
            Const DefaultWidth As Integer = 80

            ' NarrowWidth is used only for the net and day net position columns, and always times
            ' the factor: 40 at a factor of 1, 80 at a factor of 2.
            Const NarrowWidth As Integer = 40

            ' Config group for the base account columns. Group names are plain strings, not
            ' resource lookups, unlike captions and tips.
            Const BalanceCategoryName As String = "Account"

            ' Config group for the base position columns. Like the account group, it is a plain
            ' string, not passed through ResourceManager.
            Const PositionCategoryName As String = "Position"


            ' Grid helper
            Dim intLogicalToDeviceFactor As Integer = LogicalToDeviceUnits(1)

            ' Prepare Stacked Performance Grid
            Dim colsAccount As New List(Of AccountBoardColumn)
            ' Columns are collected in one list per group. The groups stay separate until ordinals
            ' are assigned, and then each is appended to colsAccount or colsPosition in a fixed
            ' order.
            Dim colsNetEquity As New List(Of AccountBoardColumn)
            ' Receives the five warning columns: loss limit, margin, P&L, equity and summary. It
            ' is merged into colsAccount as the second group, right after net equity, so the
            ' warnings sit between the net equity columns and the advanced UPL columns in band 0.
            Dim colsWarning As New List(Of AccountBoardColumn)
            ' Despite its name, this list receives the current-day account UPL columns: trade to
            ' held settle, trade to mid price and, under the Theo flag, trade to Theo. It is
            ' merged into colsAccount after the warnings.
            Dim colsUplTradeSettleDay As New List(Of AccountBoardColumn)
            ' Receives the previous-day account UPL columns: settle to held settle, trade to mid
            ' price and the flagged Theo column. It is merged right after the current-day list.
            Dim colsUplSettleSettleDay As New List(Of AccountBoardColumn)
            ' Receives the total account UPL columns. It is the last group merged into
            ' colsAccount, so its columns end band 0: positions 64 and 65 of 65 with the Theo flag
            ' off, or 67 to 69 of 69 with it on.
            Dim colsUplAccount As New List(Of AccountBoardColumn)
            ' This list and the six after it hold position columns, even though they are declared
            ' among the account lists. They are merged into colsPosition, not colsAccount.
            Dim colTotalUplPosition As New List(Of AccountBoardColumn)
            ' Current-day position UPL columns, two or three depending on the Theo flag. They are
            ' merged into colsPosition after colTotalUplPosition, not before it.
            Dim colCurDayPosition As New List(Of AccountBoardColumn)
            ' Previous-day position UPL columns, two or three depending on the Theo flag. They are
            ' merged after the current-day position list.
            Dim colPrevDayPosition As New List(Of AccountBoardColumn)
            ' The six max/min UPL position columns (max, max bid, max offer, min, min bid, min
            ' offer). The Theo flag does not affect this list.
            Dim colsTMaxMinUplPosition As New List(Of AccountBoardColumn)
            ' The four max/min UPLT position columns (max, max last trade, min, min last trade).
            ' They are merged after the max/min UPL list.
            Dim colsTMaxMinUpltPosition As New List(Of AccountBoardColumn)
            ' The four max/min UPLS position columns (max, max settlement, min, min settlement).
            ' This list is the last one merged into band 1.
            Dim colsTMaxMinUplsPosition As New List(Of AccountBoardColumn)

            ' Account data column
            Dim colAccountAccountID As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountAccountID.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountAccountID), ResourceManager.GetResourceString(Me.GetType(), "Account ID"), TextAlignment.MiddleCenter, FormatType.Text, , 80 * intLogicalToDeviceFactor)
            ' The account ID column is added to colsAccount like the others and receives an
            ' ordinal, but it is flagged Hidden instead of being left out. It is the only account
            ' column given no ConfigGroup.
            colAccountAccountID.Hidden = True
            ' As the first column added, the hidden ID column takes the first place in
            ' colsAccount's ordinal pass. Its width is 80 times the factor, so at a factor of 2 it
            ' is 160, while the DefaultWidth columns beside it stay at 80.
            colsAccount.Add(colAccountAccountID)

            ' Each column takes its key from the AccountDataIndex member's name and its data index
            ' from that member's numeric value. Both come from the same member, so renaming the
            ' member changes the key, and renumbering it changes the index.
            Dim colAccountNumber As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountNumber.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountNumber), ResourceManager.GetResourceString(Me.GetType(), "Account"), TextAlignment.MiddleCenter, FormatType.Text, , DefaultWidth)
            ' Every base account column from here down to the low equity threshold uses
            ' BalanceCategoryName. The parent, warning, net equity and advanced UPL columns each
            ' name their own literal group instead.
            colAccountNumber.ConfigGroup = BalanceCategoryName
            ' colsAccount keeps the order in which the columns are added, and this is the order
            ' SetOrdinals receives for the base group. Moving an Add line moves that column's
            ' ordinal relative to its neighbours.
            colsAccount.Add(colAccountNumber)

            ' Width is 60 logical units times the factor: 60 at a factor of 1, 120 at a factor of
            ' 2.
            Dim colAccountFavorite As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountFavorite.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountFavorite), ResourceManager.GetResourceString(Me.GetType(), "Favorite"), TextAlignment.MiddleCenter, FormatType.Text, , 60 * intLogicalToDeviceFactor)
            ' Favorite is grouped with the base account columns, but no branch of the view Select
            ' sets Visible or DisplayIndex on it.
            colAccountFavorite.ConfigGroup = BalanceCategoryName
            colsAccount.Add(colAccountFavorite)
            ' Favorite is the only column marked Editable in this method, and the only one with an
            ' editor registered on pgAccounts.
            colAccountFavorite.Editable = True
            ' The check box editor is registered on pgAccounts for this one column. No other
            ' column gets an editor here.
            pgAccounts.AddEditor(colAccountFavorite, New DALLEDEX.T4Grid.UserEdit.Editors.CheckBoxEditor())

            ' Firm is shown at display index 2 in every branch of the view Select except
            ' AdvancedUPL, which makes only the account number and name visible from the base
            ' columns.
            Dim colAccountFirm As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountFirm.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountFirm), ResourceManager.GetResourceString(Me.GetType(), "Firm"), TextAlignment.MiddleCenter, FormatType.Text, , DefaultWidth)
            colAccountFirm.ConfigGroup = BalanceCategoryName
            ' The tip uses the resource key "Account Firm" and the caption uses "Firm". They are
            ' separate lookups and can differ once translated.
            colAccountFirm.Tip = ResourceManager.GetResourceString(Me.GetType(), "Account Firm")
            colsAccount.Add(colAccountFirm)

            ' Filled delta, loss limit percent, loss limit, minimum balance and mode are all
            ' built, grouped and given ordinals, but no view branch below makes any of them
            ' visible.
            Dim colAccountFilledDelta As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountFilledDelta.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountFilledDelta), ResourceManager.GetResourceString(Me.GetType(), "Filled Delta"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountFilledDelta.ConfigGroup = BalanceCategoryName
            colAccountFilledDelta.Tip = ResourceManager.GetResourceString(Me.GetType(), "Filled Delta")
            colsAccount.Add(colAccountFilledDelta)

            ' The percentage column uses the same MoneyDecimals2 format type and right alignment
            ' as the money columns around it. No percent-specific format is chosen here.
            Dim colAccountLossLimitPercent As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountLossLimitPercent.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountLossLimitPercent), ResourceManager.GetResourceString(Me.GetType(), "Loss Limit %"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountLossLimitPercent.ConfigGroup = BalanceCategoryName
            colAccountLossLimitPercent.Tip = ResourceManager.GetResourceString(Me.GetType(), "Loss Limit Percent")
            colsAccount.Add(colAccountLossLimitPercent)

            Dim colAccountLossLimit As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountLossLimit.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountLossLimit), ResourceManager.GetResourceString(Me.GetType(), "Loss Limit"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountLossLimit.ConfigGroup = BalanceCategoryName
            colAccountLossLimit.Tip = ResourceManager.GetResourceString(Me.GetType(), "Loss Limit")
            colsAccount.Add(colAccountLossLimit)

            ' The caption key is the short "Min Balance" and the tip key spells out "Minimum
            ' Balance". No ConfigCaption is set, so the caption is the only label apart from the
            ' tip.
            Dim colAccountMinBalance As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountMinBalance.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountMinBalance), ResourceManager.GetResourceString(Me.GetType(), "Min Balance"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountMinBalance.ConfigGroup = BalanceCategoryName
            colAccountMinBalance.Tip = ResourceManager.GetResourceString(Me.GetType(), "Minimum Balance")
            colsAccount.Add(colAccountMinBalance)

            ' Mode is centered text, like the account number, name, firm and status columns.
            ' Numeric account columns in this method are right aligned, apart from the two
            ' threshold columns further down.
            Dim colAccountMode As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountMode.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountMode), ResourceManager.GetResourceString(Me.GetType(), "Mode"), TextAlignment.MiddleCenter, FormatType.Text, , DefaultWidth)
            colAccountMode.ConfigGroup = BalanceCategoryName
            colAccountMode.Tip = ResourceManager.GetResourceString(Me.GetType(), "Mode")
            colsAccount.Add(colAccountMode)

            ' Name is visible at display index 1 in every branch of the view Select. It carries
            ' the ascending sort in ByProfile, AdvancedUPL and the default branch. The warning
            ' branches set no sort on it and sort on a warning column instead.
            Dim colAccountName As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountName.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountName), ResourceManager.GetResourceString(Me.GetType(), "Name"), TextAlignment.MiddleCenter, FormatType.Text, , DefaultWidth)
            colAccountName.ConfigGroup = BalanceCategoryName
            colAccountName.Tip = ResourceManager.GetResourceString(Me.GetType(), "Account Name")
            colsAccount.Add(colAccountName)

            ' Its tip says fees are included and overnight unrealized P&L is excluded. This column
            ' is grouped and ordered but never made visible by a branch here.
            Dim colAccountNetDayPL As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountNetDayPL.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountNetDayPL), ResourceManager.GetResourceString(Me.GetType(), "Net Current Day P&L"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountNetDayPL.ConfigGroup = BalanceCategoryName
            colAccountNetDayPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Net Profit and Loss for the day including fees and excluding Total Overnight Unrealized Profit and Loss")
            colsAccount.Add(colAccountNetDayPL)

            ' Status is display index 3 in the warning views, ByProfile and the default branch. In
            ' AdvancedUPL it is left untouched, like firm, P&L and cash.
            Dim colAccountStatus As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountStatus.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountStatus), ResourceManager.GetResourceString(Me.GetType(), "Status"), TextAlignment.MiddleCenter, FormatType.Text, , DefaultWidth)
            colAccountStatus.ConfigGroup = BalanceCategoryName
            colAccountStatus.Tip = ResourceManager.GetResourceString(Me.GetType(), "Account Status")
            colsAccount.Add(colAccountStatus)

            ' Total balance is grouped with the account columns, but no view branch shows it.
            ' Cash, built next, is the balance-type column the branches make visible, at index 5.
            Dim colAccountBalance As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountBalance.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountBalance), ResourceManager.GetResourceString(Me.GetType(), "Total Balance"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountBalance.ConfigGroup = BalanceCategoryName
            colAccountBalance.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Balance")
            ' From this column on, ConfigCaption carries a shorter text than the grid caption, for
            ' example "Balance" against "Total Balance". Columns that never set it keep only their
            ' caption.
            colAccountBalance.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Balance"))
            colsAccount.Add(colAccountBalance)

            ' Cash is made visible at display index 5 in the warning views, ByProfile and the
            ' default layout. Its ConfigCaption shortens "Total Cash" to "Cash".
            Dim colAccountCash As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountCash.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountCash), ResourceManager.GetResourceString(Me.GetType(), "Total Cash"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountCash.ConfigGroup = BalanceCategoryName
            colAccountCash.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Cash")
            colAccountCash.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Cash"))
            colsAccount.Add(colAccountCash)

            ' The caption reads "Total Current Day P&L" and the ConfigCaption drops "Total". The
            ' tip key repeats the position column's wording with "Total" in front. No branch shows
            ' this column.
            Dim colAccountDayPL As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountDayPL.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountDayPL), ResourceManager.GetResourceString(Me.GetType(), "Total Current Day P&L"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountDayPL.ConfigGroup = BalanceCategoryName
            colAccountDayPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Profit and Loss for the day excluding Total Overnight Unrealized Profit and Loss")
            colAccountDayPL.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Current Day P&L"))
            colsAccount.Add(colAccountDayPL)

            ' The fill count uses FormatType.Text with right alignment, not a money format. Total
            ' working below is built the same way.
            Dim colAccountTotalFills As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountTotalFills.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountTotalFills), ResourceManager.GetResourceString(Me.GetType(), "Total Day Fills"), TextAlignment.MiddleRight, FormatType.Text, , DefaultWidth)
            colAccountTotalFills.ConfigGroup = BalanceCategoryName
            colAccountTotalFills.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Day Fills")
            colAccountTotalFills.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Day Fills"))
            ' Day fills is made visible at display index 8 in all branches except AdvancedUPL. It
            ' is the last base column in those layouts before the warning summary or total margin
            ' at 9.
            colsAccount.Add(colAccountTotalFills)

            ' This is a different value from the "Total Current Day P&L" column above. It is read
            ' from AccountDayPL2, not AccountDayPL, and its tip limits it to today's trades only.
            Dim colAccountDayPL2 As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountDayPL2.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountDayPL2), ResourceManager.GetResourceString(Me.GetType(), "Total Day P&L"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            ' This account column keeps the resource key "Day P&L" as its ConfigCaption, the same
            ' short text the position band's PositionDayPL2 column uses as its caption.
            colAccountDayPL2.ConfigGroup = BalanceCategoryName
            colAccountDayPL2.Tip = ResourceManager.GetResourceString(Me.GetType(), "Profit and Loss for today's trades only")
            colAccountDayPL2.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Day P&L"))
            colsAccount.Add(colAccountDayPL2)

            ' Delta, fees and commission, max position, net P&L, overnight UPL, P&L percent,
            ' premium, RP&L and UP&L each pair a "Total …" caption with a shorter ConfigCaption.
            ' Of this run, only P&L is made visible by a branch.
            Dim colAccountDelta As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountDelta.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountDelta), ResourceManager.GetResourceString(Me.GetType(), "Total Delta"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountDelta.ConfigGroup = BalanceCategoryName
            colAccountDelta.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Delta")
            colAccountDelta.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Delta"))
            colsAccount.Add(colAccountDelta)

            ' The ConfigCaption key "Fees & Commission" is the same key the position band uses for
            ' its caption on PositionFeesAndCommissions.
            Dim colAccountFeesAndCommissions As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountFeesAndCommissions.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountFeesAndCommissions), ResourceManager.GetResourceString(Me.GetType(), "Total Fees & Commission"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountFeesAndCommissions.ConfigGroup = BalanceCategoryName
            colAccountFeesAndCommissions.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Fees & Commission")
            colAccountFeesAndCommissions.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Fees & Commission"))
            colsAccount.Add(colAccountFeesAndCommissions)

            ' Total margin is made visible only in the ByProfile branch, at display index 9, where
            ' the warning views put their summary column.
            Dim colAccountMargin As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountMargin.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountMargin), ResourceManager.GetResourceString(Me.GetType(), "Total Margin"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountMargin.ConfigGroup = BalanceCategoryName
            colAccountMargin.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Margin")
            colAccountMargin.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Margin"))
            colsAccount.Add(colAccountMargin)

            ' Max position is right aligned with MoneyDecimals2 like the money columns, although
            ' it reports a position figure. It is not made visible here.
            Dim colAccountMaxPosition As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountMaxPosition.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountMaxPosition), ResourceManager.GetResourceString(Me.GetType(), "Total Max Position"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountMaxPosition.ConfigGroup = BalanceCategoryName
            colAccountMaxPosition.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Max Position")
            colAccountMaxPosition.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Max Position"))
            colsAccount.Add(colAccountMaxPosition)

            ' The variable name does not follow the colAccount pattern, but its key and data index
            ' come from AccountNetPL. Renaming the variable changes nothing in the grid, while
            ' renaming or renumbering the enum member does.
            Dim colTotalNetPL As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountNetPL.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountNetPL), ResourceManager.GetResourceString(Me.GetType(), "Total Net P&L"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colTotalNetPL.ConfigGroup = BalanceCategoryName
            colTotalNetPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Net P&L")
            colTotalNetPL.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Net P&L"))
            colsAccount.Add(colTotalNetPL)

            ' The tip says this is total overnight unrealized P&L. The NetDayPL and DayPL tips
            ' above state that their values exclude this amount.
            Dim colAccountOvernightUPL As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountOvernightUPL.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountOvernightUPL), ResourceManager.GetResourceString(Me.GetType(), "Total Overnight UP&L"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountOvernightUPL.ConfigGroup = BalanceCategoryName
            colAccountOvernightUPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Overnight Unrealized Profit and Loss")
            colAccountOvernightUPL.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Overnight UP&L"))
            colsAccount.Add(colAccountOvernightUPL)

            ' The tip describes the value as the percent of balance that is P&L, yet the format
            ' type is the money one with two decimals, as for the other account money columns.
            Dim colAccountPLPercent As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountPLPercent.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountPLPercent), ResourceManager.GetResourceString(Me.GetType(), "Total P&L Percent"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountPLPercent.ConfigGroup = BalanceCategoryName
            colAccountPLPercent.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Percent of Balance which is P&L")
            colAccountPLPercent.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "P&L Percent"))
            colsAccount.Add(colAccountPLPercent)

            ' Total P&L is display index 4 in the warning views, ByProfile and the default branch.
            ' Its ConfigCaption shortens the label to "P&L".
            Dim colAccountPL As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountPL.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountPL), ResourceManager.GetResourceString(Me.GetType(), "Total P&L"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountPL.ConfigGroup = BalanceCategoryName
            colAccountPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Profit And Loss")
            colAccountPL.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "P&L"))
            colsAccount.Add(colAccountPL)

            Dim colAccountPremium As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountPremium.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountPremium), ResourceManager.GetResourceString(Me.GetType(), "Total Premium"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountPremium.ConfigGroup = BalanceCategoryName
            colAccountPremium.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Premium")
            colAccountPremium.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Premium"))
            colsAccount.Add(colAccountPremium)

            ' Realized P&L follows the same caption pattern, "Total RP&L" with ConfigCaption
            ' "RP&L". No branch shows it.
            Dim colAccountRPL As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountRPL.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountRPL), ResourceManager.GetResourceString(Me.GetType(), "Total RP&L"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountRPL.ConfigGroup = BalanceCategoryName
            colAccountRPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Realized Profit And Loss")
            colAccountRPL.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "RP&L"))
            colsAccount.Add(colAccountRPL)

            ' This plain total UP&L column is DefaultWidth. The account advanced UPL columns
            ' further down, which split UPL by day and price basis, are 170 logical units times
            ' the factor.
            Dim colAccountUPL As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPL.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPL), ResourceManager.GetResourceString(Me.GetType(), "Total UP&L"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountUPL.ConfigGroup = BalanceCategoryName
            colAccountUPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Unrealized Profit And Loss")
            colAccountUPL.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "UP&L"))
            colsAccount.Add(colAccountUPL)

            ' Total working is display index 7 in all but AdvancedUPL. Like total fills, it is
            ' right aligned text rather than a money format.
            Dim colAccountTotalWorking As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountTotalWorking.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountTotalWorking), ResourceManager.GetResourceString(Me.GetType(), "Total Working"), TextAlignment.MiddleRight, FormatType.Text, , DefaultWidth)
            colAccountTotalWorking.ConfigGroup = BalanceCategoryName
            colAccountTotalWorking.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Working")
            colAccountTotalWorking.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Working"))
            colsAccount.Add(colAccountTotalWorking)

            ' The data index is AccountMP while the caption, tip and ConfigCaption all speak of
            ' worst position. The key shown to layout settings is therefore "AccountMP".
            Dim colAccountMP As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountMP.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountMP), ResourceManager.GetResourceString(Me.GetType(), "Total Worst Position"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountMP.ConfigGroup = BalanceCategoryName
            colAccountMP.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total Worst Position")
            colAccountMP.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Worst Position"))
            colsAccount.Add(colAccountMP)

            ' Unlike the run from total balance to worst position, working delta sets no
            ' ConfigCaption, so only its caption names it.
            Dim colAccountWorkingDelta As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountWorkingDelta.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountWorkingDelta), ResourceManager.GetResourceString(Me.GetType(), "Working Delta"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountWorkingDelta.ConfigGroup = BalanceCategoryName
            colAccountWorkingDelta.Tip = ResourceManager.GetResourceString(Me.GetType(), "Working Delta")
            colsAccount.Add(colAccountWorkingDelta)

            ' Under .NET custom numeric formatting, "{0:#}" shows no decimals and rounds the
            ' value, so 1234.56 becomes "1235". A value of 0 becomes an empty string, not "0".
            Dim colAccountNetLiq As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountNetLiq.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountNetLiq), ResourceManager.GetResourceString(Me.GetType(), "Net Liq"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, "{0:#}", DefaultWidth)
            ' Net liq combines the MoneyDecimals2 format type with an explicit "{0:#}" pattern.
            ' The net liq and warning columns in this method are the ones that pass a pattern in
            ' that slot.
            colAccountNetLiq.ConfigGroup = BalanceCategoryName
            colAccountNetLiq.Tip = ResourceManager.GetResourceString(Me.GetType(), "Net Liq")
            colsAccount.Add(colAccountNetLiq)

            ' Same whole-number pattern as Net Liq: 1234.56 shows as "1235" and 0 shows as an
            ' empty string.
            Dim colAccountImportedNetLiq As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountImportedNetLiq.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountImportedNetLiq), ResourceManager.GetResourceString(Me.GetType(), "Imported Net Liq"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, "{0:#}", DefaultWidth)
            colAccountImportedNetLiq.ConfigGroup = BalanceCategoryName
            ' The tip names the back office as the net liq's source, while the caption only says
            ' "Imported Net Liq".
            colAccountImportedNetLiq.Tip = ResourceManager.GetResourceString(Me.GetType(), "Most recent net liq imported from the back office")
            colsAccount.Add(colAccountImportedNetLiq)

            ' "{0:d MMM yyyy}" gives the day without a leading zero, the culture's abbreviated
            ' month name and a four-digit year. The time of day is not part of the pattern,
            ' although the tip speaks of date and time.
            Dim colAccountImportedNetLiqDate As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountImportedNetLiqDate.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountImportedNetLiqDate), ResourceManager.GetResourceString(Me.GetType(), "Imported Net Liq Date"), TextAlignment.MiddleCenter, FormatType.ShortDate, "{0:d MMM yyyy}", DefaultWidth)
            ' This column uses FormatType.ShortDate together with the explicit day-month-year
            ' pattern. It is centered like the text columns, not right aligned like the amounts.
            colAccountImportedNetLiqDate.ConfigGroup = BalanceCategoryName
            colAccountImportedNetLiqDate.Tip = ResourceManager.GetResourceString(Me.GetType(), "The date and time of the most recent net liq import from the back office")
            colsAccount.Add(colAccountImportedNetLiqDate)

            ' Same whole-number pattern as the other net liq columns, so 0 shows as an empty cell.
            Dim colAccountPrevImportedNetLiq As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountPrevImportedNetLiq.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountPrevImportedNetLiq), ResourceManager.GetResourceString(Me.GetType(), "Prev Imported Net Liq"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, "{0:#}", DefaultWidth)
            ' The previous imported net liq and its date form a pair with the current imported
            ' pair above. Both pairs use the same patterns, so the two rows of figures read alike.
            colAccountPrevImportedNetLiq.ConfigGroup = BalanceCategoryName
            colAccountPrevImportedNetLiq.Tip = ResourceManager.GetResourceString(Me.GetType(), "The previous net liq imported from the back office")
            colsAccount.Add(colAccountPrevImportedNetLiq)

            ' Same date-only pattern as the imported net liq date, so any time part of the value
            ' is not displayed.
            Dim colAccountPrevImportedNetLiqDate As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountPrevImportedNetLiqDate.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountPrevImportedNetLiqDate), ResourceManager.GetResourceString(Me.GetType(), "Prev Imported Net Liq Date"), TextAlignment.MiddleCenter, FormatType.ShortDate, "{0:d MMM yyyy}", DefaultWidth)
            colAccountPrevImportedNetLiqDate.ConfigGroup = BalanceCategoryName
            ' The tip again mentions date and time, while the pattern shows only the date.
            colAccountPrevImportedNetLiqDate.Tip = ResourceManager.GetResourceString(Me.GetType(), "The date and time of the previous net liq import from the back office")
            colsAccount.Add(colAccountPrevImportedNetLiqDate)

            ' The caption keeps "Auto Liq" in front, and both the tip and ConfigCaption drop it.
            ' The position band's alerting margin column further down does the reverse, with the
            ' short caption and the long tip.
            Dim colAccountAutoLiqAlertingMargin As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountAutoLiqAlertingMargin.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountAutoLiqAlertingMargin), ResourceManager.GetResourceString(Me.GetType(), "Auto Liq Alerting Margin"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountAutoLiqAlertingMargin.ConfigGroup = BalanceCategoryName
            colAccountAutoLiqAlertingMargin.Tip = ResourceManager.GetResourceString(Me.GetType(), "Alerting Margin")
            colAccountAutoLiqAlertingMargin.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Alerting Margin"))
            colsAccount.Add(colAccountAutoLiqAlertingMargin)

            ' The alerting margin threshold and the low equity threshold use FormatType.Text with
            ' centered alignment, unlike the money-formatted alerting margin before them.
            Dim colAccountAutoLiqAlertingMarginThreshold As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountAutoLiqAlertingMarginThreshold.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountAutoLiqAlertingMarginThreshold), ResourceManager.GetResourceString(Me.GetType(), "Auto Liq Alerting Margin Threshold"), TextAlignment.MiddleCenter, FormatType.Text, , DefaultWidth)
            colAccountAutoLiqAlertingMarginThreshold.ConfigGroup = BalanceCategoryName
            ' Caption and tip share the same resource key, and no ConfigCaption is set. The next
            ' threshold column follows the same pattern.
            colAccountAutoLiqAlertingMarginThreshold.Tip = ResourceManager.GetResourceString(Me.GetType(), "Auto Liq Alerting Margin Threshold")
            colsAccount.Add(colAccountAutoLiqAlertingMarginThreshold)

            Dim colAccountAutoLiqLowEquityThreshold As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountAutoLiqLowEquityThreshold.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountAutoLiqLowEquityThreshold), ResourceManager.GetResourceString(Me.GetType(), "Auto Liq Low Equity Threshold"), TextAlignment.MiddleCenter, FormatType.Text, , DefaultWidth)
            ' The low equity threshold closes the base account run. After it, every column in
            ' colsAccount belongs to the "Parent Account" config group.
            colAccountAutoLiqLowEquityThreshold.ConfigGroup = BalanceCategoryName
            colAccountAutoLiqLowEquityThreshold.Tip = ResourceManager.GetResourceString(Me.GetType(), "Auto Liq Low Equity Threshold")
            colsAccount.Add(colAccountAutoLiqLowEquityThreshold)

            ' The parent account columns use their own literal group, "Parent Account", but they
            ' go into colsAccount. They therefore share the base account columns' ordinal pass
            ' rather than forming a separate merged group.
            Dim colAccountParentAccountName As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountName.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountName), ResourceManager.GetResourceString(Me.GetType(), "Parent"), TextAlignment.MiddleCenter, FormatType.Text, , DefaultWidth)
            ' None of the twelve parent columns sets a ConfigCaption, and no view branch makes any
            ' of them visible.
            colAccountParentAccountName.ConfigGroup = "Parent Account"
            colAccountParentAccountName.Tip = ResourceManager.GetResourceString(Me.GetType(), "Parent")
            colsAccount.Add(colAccountParentAccountName)

            ' Parent balance, margin, available cash and the parent P&L figures are right aligned
            ' with MoneyDecimals2. Parent name and parent status are centered text.
            Dim colAccountParentAccountBalance As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountBalance.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountBalance), ResourceManager.GetResourceString(Me.GetType(), "Parent Balance"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountParentAccountBalance.ConfigGroup = "Parent Account"
            colAccountParentAccountBalance.Tip = ResourceManager.GetResourceString(Me.GetType(), "Parent Balance")
            colsAccount.Add(colAccountParentAccountBalance)

            Dim colAccountParentAccountMargin As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountMargin.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountMargin), ResourceManager.GetResourceString(Me.GetType(), "Parent Margin"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountParentAccountMargin.ConfigGroup = "Parent Account"
            colAccountParentAccountMargin.Tip = ResourceManager.GetResourceString(Me.GetType(), "Parent Margin")
            colsAccount.Add(colAccountParentAccountMargin)

            Dim colAccountParentAccountStatus As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountStatus.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountStatus), ResourceManager.GetResourceString(Me.GetType(), "Parent Status"), TextAlignment.MiddleCenter, FormatType.Text, , DefaultWidth)
            colAccountParentAccountStatus.ConfigGroup = "Parent Account"
            colAccountParentAccountStatus.Tip = ResourceManager.GetResourceString(Me.GetType(), "Parent Status")
            colsAccount.Add(colAccountParentAccountStatus)

            ' Parent available cash has no counterpart among the account columns here, which show
            ' cash only as "Total Cash".
            Dim colAccountParentAccountAvailableCash As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountAvailableCash.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountAvailableCash), ResourceManager.GetResourceString(Me.GetType(), "Parent Available Cash"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountParentAccountAvailableCash.ConfigGroup = "Parent Account"
            colAccountParentAccountAvailableCash.Tip = ResourceManager.GetResourceString(Me.GetType(), "Parent Available Cash")
            colsAccount.Add(colAccountParentAccountAvailableCash)

            ' The caption key spells "UPL" without the ampersand while the tip key uses "UP&L".
            ' Each is looked up separately, so each needs its own resource entry.
            Dim colAccountParentAccountUPL As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountUPL.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountUPL), ResourceManager.GetResourceString(Me.GetType(), "Parent UPL"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountParentAccountUPL.ConfigGroup = "Parent Account"
            colAccountParentAccountUPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Parent UP&L")
            colsAccount.Add(colAccountParentAccountUPL)

            ' The same split applies here: the caption key "Parent RPL" and the tip key "Parent
            ' RP&L" are separate entries.
            Dim colAccountParentAccountRPL As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountRPL.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountRPL), ResourceManager.GetResourceString(Me.GetType(), "Parent RPL"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountParentAccountRPL.ConfigGroup = "Parent Account"
            colAccountParentAccountRPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Parent RP&L")
            colsAccount.Add(colAccountParentAccountRPL)

            Dim colAccountParentAccountOvernightUPL As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountOvernightUPL.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountOvernightUPL), ResourceManager.GetResourceString(Me.GetType(), "Parent Overnight UPL"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountParentAccountOvernightUPL.ConfigGroup = "Parent Account"
            colAccountParentAccountOvernightUPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Parent Overnight UP&L")
            colsAccount.Add(colAccountParentAccountOvernightUPL)

            Dim colAccountParentAccountFeesAndCommissions As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountFeesAndCommissions.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountFeesAndCommissions), ResourceManager.GetResourceString(Me.GetType(), "Parent Fees & Commission"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountParentAccountFeesAndCommissions.ConfigGroup = "Parent Account"
            colAccountParentAccountFeesAndCommissions.Tip = ResourceManager.GetResourceString(Me.GetType(), "Parent Fees & Commission")
            colsAccount.Add(colAccountParentAccountFeesAndCommissions)

            Dim colAccountParentAccountPremium As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountPremium.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountPremium), ResourceManager.GetResourceString(Me.GetType(), "Parent Premium"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountParentAccountPremium.ConfigGroup = "Parent Account"
            colAccountParentAccountPremium.Tip = ResourceManager.GetResourceString(Me.GetType(), "Parent Premium")
            colsAccount.Add(colAccountParentAccountPremium)

            ' Parent net equity sits in the parent group, which is merged with colsAccount's base
            ' pass. The account's own net equity belongs to the separate net equity group merged
            ' after it.
            Dim colAccountParentAccountNetEquity As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountNetEquity.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountNetEquity), ResourceManager.GetResourceString(Me.GetType(), "Parent Net Equity"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountParentAccountNetEquity.ConfigGroup = "Parent Account"
            colAccountParentAccountNetEquity.Tip = ResourceManager.GetResourceString(Me.GetType(), "Parent Net Equity")
            colsAccount.Add(colAccountParentAccountNetEquity)

            Dim colAccountParentAccountPL As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountPL.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountParentAccountPL), ResourceManager.GetResourceString(Me.GetType(), "Parent P&L"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountParentAccountPL.ConfigGroup = "Parent Account"
            colAccountParentAccountPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Parent P&L")
            ' Parent P&L is the last column added to colsAccount before the grouped lists are
            ' merged, so it ends the base ordinal pass: position 51 in band 0.
            colsAccount.Add(colAccountParentAccountPL)

            ' Account - Warnings columns
            Dim colWarningWarningLL As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningLL.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningLL), ResourceManager.GetResourceString(Me.GetType(), "Warning Loss Limit"), TextAlignment.MiddleLeft, FormatType.MoneyDecimals2, "{0:#}", DefaultWidth)
            ' The warning columns are left aligned and use the "{0:#}" whole-number pattern. They
            ' are collected separately and merged into band 0 after the net equity group.
            colWarningWarningLL.ConfigGroup = "Account - Warnings"
            ' The loss limit warning is the sort column only in the WarningsLL view, which is
            ' reached through the Else of the sort selection below.
            colWarningWarningLL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Loss Limit Warning")
            colsWarning.Add(colWarningWarningLL)

            ' The margin warning gets the descending sort only when the view is WarningsMargin. It
            ' is not made visible by that branch, only sorted on.
            Dim colWarningMargin As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningMargin.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningMargin), ResourceManager.GetResourceString(Me.GetType(), "Warning Margin"), TextAlignment.MiddleLeft, FormatType.MoneyDecimals2, "{0:#}", DefaultWidth)
            colWarningMargin.ConfigGroup = "Account - Warnings"
            colWarningMargin.Tip = ResourceManager.GetResourceString(Me.GetType(), "Margin Warning")
            colsWarning.Add(colWarningMargin)

            ' The P&L warning gets the descending sort only in WarningsPL. Like the other warning
            ' sort columns, it stays without a Visible assignment here.
            Dim colWarningPL As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningPL.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningPL), ResourceManager.GetResourceString(Me.GetType(), "Warning P&L"), TextAlignment.MiddleLeft, FormatType.MoneyDecimals2, "{0:#}", DefaultWidth)
            colWarningPL.ConfigGroup = "Account - Warnings"
            colWarningPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Profit & Loss Warning")
            colsWarning.Add(colWarningPL)

            ' The variable name breaks the colWarning pattern, but the column belongs to the
            ' "Account - Warnings" group and the warnings list. It is the sort column of the
            ' WarningsEquity view.
            Dim colAccountWarningMinEquity As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningMinEquity.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningMinEquity), ResourceManager.GetResourceString(Me.GetType(), "Warning Equity"), TextAlignment.MiddleLeft, FormatType.MoneyDecimals2, "{0:#}", DefaultWidth)
            colAccountWarningMinEquity.ConfigGroup = "Account - Warnings"
            colAccountWarningMinEquity.Tip = ResourceManager.GetResourceString(Me.GetType(), "Equity Warning")
            colsWarning.Add(colAccountWarningMinEquity)

            ' The summary is centered, unlike the four left-aligned warning columns, although it
            ' uses the same format type and "{0:#}" pattern.
            Dim colWarningWarningSummary As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningSummary.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountWarningSummary), ResourceManager.GetResourceString(Me.GetType(), "Warning Summary"), TextAlignment.MiddleCenter, FormatType.MoneyDecimals2, "{0:#}", 120 * intLogicalToDeviceFactor)
            ' The summary is the only warning column made visible by any view here. It is wider,
            ' at 120 logical units (240 at a factor of 2), and it is the sort column for
            ' WarningsAll and WarningsThreshold.
            colWarningWarningSummary.ConfigGroup = "Account - Warnings"
            colWarningWarningSummary.Tip = ResourceManager.GetResourceString(Me.GetType(), "Warning Summary")
            ' With five warning columns, this list spans band 0 positions 55 to 59 when the Theo
            ' flag is off and 56 to 60 when it is on.
            colsWarning.Add(colWarningWarningSummary)

            ' Account - Net Equity columns
            Dim colAccountNetEquity As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountNetEquity.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountNetEquity), ResourceManager.GetResourceString(Me.GetType(), "Net Equity"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            ' The net equity group is merged into band 0 right after the base account columns.
            ' This column is visible at display index 6 in every view except AdvancedUPL.
            colAccountNetEquity.ConfigGroup = "Account - Net Equity"
            ' Net equity is the only net equity column shown outside AdvancedUPL. Inside
            ' AdvancedUPL its index 6 is taken by the current-day mid-price UPL.
            colAccountNetEquity.Tip = ResourceManager.GetResourceString(Me.GetType(), "Net Equity")
            colsNetEquity.Add(colAccountNetEquity)

            ' Net equity at mid point is made visible only in AdvancedUPL, at display index 9.
            Dim colAccountNetEquityMidPoint As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountNetEquityMidPoint.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountNetEquityMidPoint), ResourceManager.GetResourceString(Me.GetType(), "Net Equity at Mid Point Price"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            ' The mid-point column is added to the list after net equity, yet AdvancedUPL shows it
            ' after the settlement column: index 9 against 8. List order and display order are
            ' independent here.
            colAccountNetEquityMidPoint.ConfigGroup = "Account - Net Equity"
            colAccountNetEquityMidPoint.Tip = ResourceManager.GetResourceString(Me.GetType(), "Net Equity at Mid Point Price")
            colsNetEquity.Add(colAccountNetEquityMidPoint)

            ' Net equity at settlement is made visible only in AdvancedUPL, at display index 8.
            Dim colAccountNetEquitySettle As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountNetEquitySettle.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountNetEquitySettle), ResourceManager.GetResourceString(Me.GetType(), "Net Equity at Settlement"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            ' Net equity at settlement joins the list third but is displayed before the mid-point
            ' column in AdvancedUPL.
            colAccountNetEquitySettle.ConfigGroup = "Account - Net Equity"
            colAccountNetEquitySettle.Tip = ResourceManager.GetResourceString(Me.GetType(), "Net Equity at Settlement")
            colsNetEquity.Add(colAccountNetEquitySettle)

            ' This column is constructed, grouped and given a tip even when the Theo flag is off.
            ' In that case it is simply never added, so band 0 has three net equity columns
            ' instead of four.
            Dim colAccountNetEquityTheo As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountNetEquityTheo.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountNetEquityTheo), ResourceManager.GetResourceString(Me.GetType(), "Net Equity at Theo"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colAccountNetEquityTheo.ConfigGroup = "Account - Net Equity"
            colAccountNetEquityTheo.Tip = ResourceManager.GetResourceString(Me.GetType(), "Net Equity at Theo")
            ' The Theo net equity column is always built and configured, but it joins
            ' colsNetEquity only when Settings.IsUPLTheoBeta is set. A column left out of the
            ' lists never reaches SetColumns. The AdvancedUPL branch therefore shows Theo columns
            ' under the same flag, and the two checks have to stay in step.
            If APIPlus.Settings.IsUPLTheoBeta Then
                ' With this Add, the net equity group grows from three to four columns, and every
                ' later group in band 0 moves one place down the list.
                colsNetEquity.Add(colAccountNetEquityTheo)
            End If


            ' Account -  Advanced UPL - Current Day
            Dim colAccountUPLCurDayHeldSettle As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLCurDayHeldSettle.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLCurDayHeldSettle), ResourceManager.GetResourceString(Me.GetType(), "Total UPL Cur Day - Trade to Held Settle"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            ' The advanced UPL columns are 170 logical units wide (340 at a factor of 2). This
            ' current-day group lands in band 0 after the warnings.
            colAccountUPLCurDayHeldSettle.ConfigGroup = "Account - Advanced UPL - Current Day"
            colAccountUPLCurDayHeldSettle.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total unrealized P&L for current day trades calculated from trade price to held settlement")
            colAccountUPLCurDayHeldSettle.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Trade to Held Settle"))
            ' Held settle is display index 3 in AdvancedUPL, between the previous-day held settle
            ' at 2 and the total held settle at 4.
            colsUplTradeSettleDay.Add(colAccountUPLCurDayHeldSettle)

            Dim colAccountUPLCurDayMidPrice As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLCurDayMidPrice.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLCurDayMidPrice), ResourceManager.GetResourceString(Me.GetType(), "Total UPL Cur Day - Trade to Mid Price"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colAccountUPLCurDayMidPrice.ConfigGroup = "Account - Advanced UPL - Current Day"
            colAccountUPLCurDayMidPrice.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total unrealized P&L for current day trades calculated from trade price to market mid point price")
            colAccountUPLCurDayMidPrice.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Trade to Mid Price"))
            ' Mid price is display index 6 in AdvancedUPL, between the previous-day mid price at 5
            ' and the total mid price at 7.
            colsUplTradeSettleDay.Add(colAccountUPLCurDayMidPrice)

            ' The Theo caption and ConfigCaption follow the same "Trade to …" naming as the
            ' held-settle and mid-price columns of this group.
            Dim colUPLCurDayTheo As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLCurDayTheo.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLCurDayTheo), ResourceManager.GetResourceString(Me.GetType(), "Total UPL Cur Day - Trade to Theo"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colUPLCurDayTheo.ConfigGroup = "Account - Advanced UPL - Current Day"
            colUPLCurDayTheo.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total unrealized P&L for current day trades calcualted from trade price to theoretical price")
            colUPLCurDayTheo.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Trade to Theo"))
            ' Theo column for current-day account UPL. It is added only under
            ' Settings.IsUPLTheoBeta, the same condition the AdvancedUPL branch checks before
            ' giving it DisplayIndex 11.
            If APIPlus.Settings.IsUPLTheoBeta Then
                ' With the flag on, this list holds three columns and the previous-day and total
                ' groups move one place further down band 0.
                colsUplTradeSettleDay.Add(colUPLCurDayTheo)
            End If

            ' Account - Advanced UPL - Previous Day columns
            Dim colsUplAccountUPLPrevDayHeldSettleSettle As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLPrevDayHeldSettleSettle.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLPrevDayHeldSettleSettle), ResourceManager.GetResourceString(Me.GetType(), "Total UPL Prev Day - Settle to Held Settle"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            ' The previous-day account UPL group is merged after the current-day group. Its
            ' held-settlement and mid-price columns are shown in AdvancedUPL at 2 and 5.
            colsUplAccountUPLPrevDayHeldSettleSettle.ConfigGroup = "Account - Advanced UPL - Previous Day"
            ' The previous-day held-settle tip describes a settlement-to-held-settlement figure,
            ' while the two other previous-day columns measure from trade price.
            colsUplAccountUPLPrevDayHeldSettleSettle.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total unrealized P&L for previous day trades calculated from settlement to held settlement")
            colsUplSettleSettleDay.Add(colsUplAccountUPLPrevDayHeldSettleSettle)
            ' This ConfigCaption is set after the Add, the reverse of the order used in the
            ' current-day group. The caption text is "Settle to Held Settle".
            colsUplAccountUPLPrevDayHeldSettleSettle.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Settle to Held Settle"))

            ' Previous-day mid price is display index 5 in AdvancedUPL, the first of the three
            ' mid-price columns.
            Dim colsUplAccountUPLPrevDayMidPrice As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLPrevDayMidPrice.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLPrevDayMidPrice), ResourceManager.GetResourceString(Me.GetType(), "Total UPL Prev Day - Trade to Mid Price"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colsUplAccountUPLPrevDayMidPrice.ConfigGroup = "Account - Advanced UPL - Previous Day"
            colsUplAccountUPLPrevDayMidPrice.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total unrealized P&L for previous day trades calculated from trade price to market mid point price")
            colsUplSettleSettleDay.Add(colsUplAccountUPLPrevDayMidPrice)
            colsUplAccountUPLPrevDayMidPrice.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Trade to Mid Price"))

            Dim colsUplAccountUPLPrevDayTheo As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLPrevDayTheo.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLPrevDayTheo), ResourceManager.GetResourceString(Me.GetType(), "Total UPL Prev Day - Trade to Theo"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colsUplAccountUPLPrevDayTheo.ConfigGroup = "Account - Advanced UPL - Previous Day"
            colsUplAccountUPLPrevDayTheo.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total unrealized P&L for previous trades calculated from trade price to theoretical price")
            ' Its ConfigCaption "Trade to Theo" is the same key as the current-day Theo column.
            ' The full caption, with "Prev Day", is what separates them.
            colsUplAccountUPLPrevDayTheo.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Trade to Theo"))
            ' Theo column for previous-day account UPL. It is added only under
            ' Settings.IsUPLTheoBeta, matching the flag check that gives it DisplayIndex 10 in the
            ' AdvancedUPL view.
            If APIPlus.Settings.IsUPLTheoBeta Then
                ' With the flag on, the previous-day group holds three columns, one per price
                ' basis: held settle, mid price and Theo.
                colsUplSettleSettleDay.Add(colsUplAccountUPLPrevDayTheo)
            End If


            ' Account - Advanced UPL - Total columns
            Dim colAccountUPLTotalSettle As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLTotalSettle.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLTotalSettle), ResourceManager.GetResourceString(Me.GetType(), "Total UPL Total to Held Settle"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            ' The total account UPL group is merged last into band 0. Its held-settlement and
            ' mid-price columns are shown in AdvancedUPL at 4 and 7.
            colAccountUPLTotalSettle.ConfigGroup = "Account - Advanced UPL - Total"
            ' Total to held settle ends the held-settlement run in AdvancedUPL at index 4, after
            ' previous day at 2 and current day at 3.
            colAccountUPLTotalSettle.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total unrealized P&L total to held settlement")
            colsUplAccount.Add(colAccountUPLTotalSettle)
            ' The account total uses the ConfigCaption key "Total to Held Settle". The position
            ' total below uses "Total to Held Settlement", which is a different resource key.
            colAccountUPLTotalSettle.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Total to Held Settle"))

            Dim colAccountUPLTotalMidPrice As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLTotalMidPrice.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLTotalMidPrice), ResourceManager.GetResourceString(Me.GetType(), "Total UPL Total to Mid Price"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colAccountUPLTotalMidPrice.ConfigGroup = "Account - Advanced UPL - Total"
            colAccountUPLTotalMidPrice.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total unrealized P&L total to mid point price")
            colAccountUPLTotalMidPrice.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Total to Mid Price"))
            ' Total to mid price is display index 7 in AdvancedUPL, the last non-Theo UPL column
            ' before the two net equity columns at 8 and 9.
            colsUplAccount.Add(colAccountUPLTotalMidPrice)

            Dim colUPLTotalTheo As New AccountBoardColumn(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLTotalTheo.ToString, CUInt(AccountBoardGridDataAdapter.AccountDataIndex.AccountUPLTotalTheo), ResourceManager.GetResourceString(Me.GetType(), "Total UPL Total to Theo"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colUPLTotalTheo.ConfigGroup = "Account - Advanced UPL - Total"
            colUPLTotalTheo.Tip = ResourceManager.GetResourceString(Me.GetType(), "Total unrealized P&L total to theoretical price")
            ' Its ConfigCaption "Total to Theo" is shared with the position-side total Theo
            ' column.
            colUPLTotalTheo.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Total to Theo"))
            ' Theo column for total account UPL. It is added only under Settings.IsUPLTheoBeta,
            ' matching the AdvancedUPL branch, which shows it at DisplayIndex 12.
            If APIPlus.Settings.IsUPLTheoBeta Then
                ' This is the last column of band 0. With the flag on, band 0 holds 69 columns,
                ' against 65 with it off.
                colsUplAccount.Add(colUPLTotalTheo)
            End If

            ' Set column ordinals
            Dim intStart As Integer = 0

            ' Ordinals are handed out group by group, with intStart passed to each call in this
            ' order. colsAccount gets its ordinals in place, and its return value is not appended
            ' because those columns are already in the list. Every later group is ordinal-set
            ' first and then merged into colsAccount. Reordering these calls changes where a group
            ' sits in band 0 and what SetOrdinals receives for it.
            SetOrdinals(colsAccount, intStart)

            ' The account band ends up in this order: base account and parent columns, then net
            ' equity, warnings, current-day UPL, previous-day UPL, and total UPL. Each group's
            ' SetOrdinals runs before the next, so a group moved between calls moves its ordinals
            ' with it.
            colsAccount.AddRange(SetOrdinals(colsNetEquity, intStart))

            ' With the flag off, the three net equity columns take positions 52 to 54 and this
            ' merge appends the warnings at 55 to 59. With the flag on, net equity takes 52 to 55
            ' and the warnings 56 to 60.
            colsAccount.AddRange(SetOrdinals(colsWarning, intStart))

            ' The current-day UPL group follows the warnings. Its columns are at positions 60 and
            ' 61 with the flag off, or 61 to 63 with it on.
            colsAccount.AddRange(SetOrdinals(colsUplTradeSettleDay, intStart))

            ' The previous-day group follows: positions 62 and 63 with the flag off, or 64 to 66
            ' with it on.
            colsAccount.AddRange(SetOrdinals(colsUplSettleSettleDay, intStart))

            ' The total group closes band 0. After this line, colsAccount is complete and is not
            ' changed again before SetColumns receives it.
            colsAccount.AddRange(SetOrdinals(colsUplAccount, intStart))

            ' Prepare Position area columns
            Dim colsPosition As New List(Of AccountBoardColumn)

            ' Position
            Dim colsPositionAvgFillPrice As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionAvgFillPrice.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionAvgFillPrice), ResourceManager.GetResourceString(Me.GetType(), "Avg Fill Price"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            ' Position columns take their key and data index from PositionDataIndex, again using
            ' one member for both, and they feed band 1.
            colsPositionAvgFillPrice.ConfigGroup = PositionCategoryName
            ' Every base position column, from the average fill price to the alerting margin, uses
            ' PositionCategoryName. The UPL and max/min groups below name their own literal
            ' groups.
            colsPositionAvgFillPrice.Tip = ResourceManager.GetResourceString(Me.GetType(), "Average Fill Price")
            colsPosition.Add(colsPositionAvgFillPrice)

            ' The long and short average fill prices have day-only counterparts further down (Day
            ' Avg Long and Day Avg Short). Each reads its own PositionDataIndex member.
            Dim colsPositionAvgLongFillPrice As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionAvgLongFillPrice.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionAvgLongFillPrice), ResourceManager.GetResourceString(Me.GetType(), "Avg Long Fill Price"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionAvgLongFillPrice.ConfigGroup = PositionCategoryName
            colsPositionAvgLongFillPrice.Tip = ResourceManager.GetResourceString(Me.GetType(), "Average Long Fill Price")
            colsPosition.Add(colsPositionAvgLongFillPrice)

            Dim colsPositionAvgShortFillPrice As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionAvgShortFillPrice.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionAvgShortFillPrice), ResourceManager.GetResourceString(Me.GetType(), "Avg Short Fill Price"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionAvgShortFillPrice.ConfigGroup = PositionCategoryName
            colsPositionAvgShortFillPrice.Tip = ResourceManager.GetResourceString(Me.GetType(), "Average Short Fill Price")
            colsPosition.Add(colsPositionAvgShortFillPrice)

            ' Buys and sells use MoneyDecimals2 with right alignment, like the price and P&L
            ' columns in this band.
            Dim colsPositionBuys As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionBuys.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionBuys), ResourceManager.GetResourceString(Me.GetType(), "Buys"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionBuys.ConfigGroup = PositionCategoryName
            colsPositionBuys.Tip = ResourceManager.GetResourceString(Me.GetType(), "Buys")
            colsPosition.Add(colsPositionBuys)

            ' This contract ID column is right aligned with MoneyDecimals2 and is not flagged
            ' Hidden, unlike the account ID column. No branch makes it visible.
            Dim colsPositionContractID As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionContractID.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionContractID), ResourceManager.GetResourceString(Me.GetType(), "Contract ID"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionContractID.ConfigGroup = PositionCategoryName
            colsPositionContractID.Tip = ResourceManager.GetResourceString(Me.GetType(), "Contract ID")
            colsPosition.Add(colsPositionContractID)

            ' Currency is the only centered text column in the base position run apart from
            ' market. Its tip says that position margins are shown in this currency.
            Dim colsPositionCurrency As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionCurrency.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionCurrency), ResourceManager.GetResourceString(Me.GetType(), "Currency"), TextAlignment.MiddleCenter, FormatType.Text, , DefaultWidth)
            colsPositionCurrency.ConfigGroup = PositionCategoryName
            colsPositionCurrency.Tip = ResourceManager.GetResourceString(Me.GetType(), "Currency of the position's market.  Position margins will be displayed in terms of this currency")
            colsPosition.Add(colsPositionCurrency)

            ' This "Current Day P&L" reads PositionDayPL. The "Day P&L" column below reads
            ' PositionDayPL2, and its tip limits it to today's trades only.
            Dim colsPositionDayPL As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionDayPL.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionDayPL), ResourceManager.GetResourceString(Me.GetType(), "Current Day P&L"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            ' The variable is named colsPositionDayPL, while colPositionDayPL below holds
            ' PositionDayPL2. The two names differ by one letter but read different data indexes.
            colsPositionDayPL.ConfigGroup = PositionCategoryName
            colsPositionDayPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Profit and Loss for the day excluding Total Overnight Unrealized Profit and Loss")
            colsPosition.Add(colsPositionDayPL)

            ' The day average fill prices and day buys and sells mirror the whole-position
            ' columns, limited to the day by their data indexes.
            Dim colsPositionDayAvgLongFillPrice As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionDayAvgLongFillPrice.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionDayAvgLongFillPrice), ResourceManager.GetResourceString(Me.GetType(), "Day Avg Long Fill Price"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionDayAvgLongFillPrice.ConfigGroup = PositionCategoryName
            colsPositionDayAvgLongFillPrice.Tip = ResourceManager.GetResourceString(Me.GetType(), "Day Average Long Fill Price")
            colsPosition.Add(colsPositionDayAvgLongFillPrice)

            Dim colsPositionDayAvgShortFillPrice As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionDayAvgShortFillPrice.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionDayAvgShortFillPrice), ResourceManager.GetResourceString(Me.GetType(), "Day Avg Short Fill Price"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionDayAvgShortFillPrice.ConfigGroup = PositionCategoryName
            colsPositionDayAvgShortFillPrice.Tip = ResourceManager.GetResourceString(Me.GetType(), "Day Average Short Fill Price")
            colsPosition.Add(colsPositionDayAvgShortFillPrice)

            Dim colsPositionDayBuys As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionDayBuys.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionDayBuys), ResourceManager.GetResourceString(Me.GetType(), "Day Buys"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionDayBuys.ConfigGroup = PositionCategoryName
            colsPositionDayBuys.Tip = ResourceManager.GetResourceString(Me.GetType(), "Day Buys")
            colsPosition.Add(colsPositionDayBuys)

            ' Day net and net are the two narrow columns, at 40 logical units times the factor.
            ' Day net is shown at position index 2 in views numbered below 13.
            Dim colsPositionDayNet As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionDayNet.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionDayNet), ResourceManager.GetResourceString(Me.GetType(), "Day Net"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , NarrowWidth * intLogicalToDeviceFactor)
            ' Day net is display index 2 only through the numeric view test after the Select. No
            ' branch inside the Select sets it.
            colsPositionDayNet.ConfigGroup = PositionCategoryName
            colsPositionDayNet.Tip = ResourceManager.GetResourceString(Me.GetType(), "Day Net Position")
            colsPosition.Add(colsPositionDayNet)

            ' Despite its name, this variable carries PositionDayPL2 and the caption "Day P&L".
            ' The "Current Day P&L" caption above belongs to colsPositionDayPL.
            Dim colPositionDayPL As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionDayPL2.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionDayPL2), ResourceManager.GetResourceString(Me.GetType(), "Day P&L"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colPositionDayPL.ConfigGroup = PositionCategoryName
            colPositionDayPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Profit And Loss for today's trades only")
            colsPosition.Add(colPositionDayPL)

            ' Day RP&L and Day UP&L cover today's trades only, according to their tips. The
            ' whole-position RP&L and UP&L further down carry no such limit.
            Dim colsPositionDayRPL As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionDayRPL.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionDayRPL), ResourceManager.GetResourceString(Me.GetType(), "Day RP&L"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionDayRPL.ConfigGroup = PositionCategoryName
            colsPositionDayRPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Realized Profit And Loss for today's trades only")
            colsPosition.Add(colsPositionDayRPL)

            Dim colsPositionDaySells As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionDaySells.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionDaySells), ResourceManager.GetResourceString(Me.GetType(), "Day Sells"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionDaySells.ConfigGroup = PositionCategoryName
            colsPositionDaySells.Tip = ResourceManager.GetResourceString(Me.GetType(), "Day Sells")
            colsPosition.Add(colsPositionDaySells)

            Dim colsPositionDayUPL As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionDayUPL.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionDayUPL), ResourceManager.GetResourceString(Me.GetType(), "Day UP&L"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionDayUPL.ConfigGroup = PositionCategoryName
            colsPositionDayUPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Unrealized Profit And Loss for today's trades only")
            colsPosition.Add(colsPositionDayUPL)

            ' The position fees column uses the plain caption "Fees & Commission", which is the
            ' account column's ConfigCaption key.
            Dim colsPositionFeesAndCommissions As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionFeesAndCommissions.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionFeesAndCommissions), ResourceManager.GetResourceString(Me.GetType(), "Fees & Commission"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionFeesAndCommissions.ConfigGroup = PositionCategoryName
            colsPositionFeesAndCommissions.Tip = ResourceManager.GetResourceString(Me.GetType(), "Fees & Commission")
            colsPosition.Add(colsPositionFeesAndCommissions)

            ' Position margin and previous day margin are separate data indexes. Neither is made
            ' visible by a branch here.
            Dim colsPositionMargin As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionMargin.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionMargin), ResourceManager.GetResourceString(Me.GetType(), "Margin"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionMargin.ConfigGroup = PositionCategoryName
            colsPositionMargin.Tip = ResourceManager.GetResourceString(Me.GetType(), "Margin")
            colsPosition.Add(colsPositionMargin)

            ' Market is wider, at 104 logical units times the factor. It is position display index
            ' 0 both in AdvancedUPL and in views numbered below 13.
            Dim colsPositionMarket As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionMarket.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionMarket), ResourceManager.GetResourceString(Me.GetType(), "Market"), TextAlignment.MiddleCenter, FormatType.Text, , 104 * intLogicalToDeviceFactor)
            ' Market is set to index 0 in AdvancedUPL and again in the numeric test after the
            ' Select. When both apply, the later assignment writes the same values again.
            colsPositionMarket.ConfigGroup = PositionCategoryName
            colsPositionMarket.Tip = ResourceManager.GetResourceString(Me.GetType(), "Market")
            colsPosition.Add(colsPositionMarket)

            ' Net position is shown at position index 1 in views numbered below 13.
            Dim colsPositionNet As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionNet.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionNet), ResourceManager.GetResourceString(Me.GetType(), "Net"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , NarrowWidth * intLogicalToDeviceFactor)
            ' At a factor of 1, net and day net are 40 wide, half the 80 of the DefaultWidth
            ' columns beside them, which are not scaled.
            colsPositionNet.ConfigGroup = PositionCategoryName
            colsPositionNet.Tip = ResourceManager.GetResourceString(Me.GetType(), "Net Position")
            colsPosition.Add(colsPositionNet)

            Dim colsPositionOvernightUPL As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionOvernightUPL.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionOvernightUPL), ResourceManager.GetResourceString(Me.GetType(), "Overnight UP&L"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionOvernightUPL.ConfigGroup = PositionCategoryName
            colsPositionOvernightUPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Overnight Unrealized Profit And Loss")
            colsPosition.Add(colsPositionOvernightUPL)

            ' Position P&L is shown at position index 3 in views numbered below 13.
            Dim colPositionPL As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionPL.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionPL), ResourceManager.GetResourceString(Me.GetType(), "P&L"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            ' Position P&L is one of the four columns the numeric view test makes visible. In
            ' AdvancedUPL, the position P&L figures are the UPL columns instead.
            colPositionPL.ConfigGroup = PositionCategoryName
            colPositionPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Profit and Loss")
            colsPosition.Add(colPositionPL)

            Dim colsPositionPremium As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionPremium.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionPremium), ResourceManager.GetResourceString(Me.GetType(), "Premium"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionPremium.ConfigGroup = PositionCategoryName
            colsPositionPremium.Tip = ResourceManager.GetResourceString(Me.GetType(), "Premium")
            colsPosition.Add(colsPositionPremium)

            ' Previous day margin sits beside position margin in the base run but takes its own
            ' PositionDataIndex member.
            Dim colsPositionPrevMargin As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionPrevMargin.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionPrevMargin), ResourceManager.GetResourceString(Me.GetType(), "Previous Day Margin"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionPrevMargin.ConfigGroup = PositionCategoryName
            colsPositionPrevMargin.Tip = ResourceManager.GetResourceString(Me.GetType(), "Previous Day Margin")
            colsPosition.Add(colsPositionPrevMargin)

            Dim colsPositionRPL As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionRPL.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionRPL), ResourceManager.GetResourceString(Me.GetType(), "RP&L"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionRPL.ConfigGroup = PositionCategoryName
            colsPositionRPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Realized Profit And Loss")
            colsPosition.Add(colsPositionRPL)

            Dim colsPositionSells As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionSells.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionSells), ResourceManager.GetResourceString(Me.GetType(), "Sells"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionSells.ConfigGroup = PositionCategoryName
            colsPositionSells.Tip = ResourceManager.GetResourceString(Me.GetType(), "Sells")
            colsPosition.Add(colsPositionSells)

            ' Plain position UP&L is DefaultWidth. The split UPL columns by price basis below are
            ' 170 logical units times the factor.
            Dim colPositionUPL As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPL.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPL), ResourceManager.GetResourceString(Me.GetType(), "UP&L"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colPositionUPL.ConfigGroup = PositionCategoryName
            colPositionUPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "Unrealized Profit And Loss")
            colsPosition.Add(colPositionUPL)

            Dim colsPositionWorkingBuys As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionWorkingBuys.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionWorkingBuys), ResourceManager.GetResourceString(Me.GetType(), "Working Buys"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionWorkingBuys.ConfigGroup = PositionCategoryName
            colsPositionWorkingBuys.Tip = ResourceManager.GetResourceString(Me.GetType(), "Working Buys")
            colsPosition.Add(colsPositionWorkingBuys)

            Dim colsPositionWorkingSells As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionWorkingSells.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionWorkingSells), ResourceManager.GetResourceString(Me.GetType(), "Working Sells"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionWorkingSells.ConfigGroup = PositionCategoryName
            colsPositionWorkingSells.Tip = ResourceManager.GetResourceString(Me.GetType(), "Working Sells")
            colsPosition.Add(colsPositionWorkingSells)

            ' PositionMP and PositionWorst are two different data indexes, captioned "Worst
            ' Position" and "Worst". Only their tips, "Worst Position" and "Worst Case", tell them
            ' apart to the user.
            Dim colPositionMP As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionMP.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionMP), ResourceManager.GetResourceString(Me.GetType(), "Worst Position"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colPositionMP.ConfigGroup = PositionCategoryName
            colPositionMP.Tip = ResourceManager.GetResourceString(Me.GetType(), "Worst Position")
            colsPosition.Add(colPositionMP)

            Dim colPositionWorst As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionWorst.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionWorst), ResourceManager.GetResourceString(Me.GetType(), "Worst"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colPositionWorst.ConfigGroup = PositionCategoryName
            colPositionWorst.Tip = ResourceManager.GetResourceString(Me.GetType(), "Worst Case")
            ' Worst is added last in the first base run. Risk status and the alerting margin join
            ' colsPosition later, yet still before the position SetOrdinals call.
            colsPosition.Add(colPositionWorst)

            ' Position - Advanced UPL - Current Day columns
            Dim colsUplPositionUPLCurDayHeldSettle As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLCurDayHeldSettle.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLCurDayHeldSettle), ResourceManager.GetResourceString(Me.GetType(), "UPL Cur Day - Trade to Held Settle"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            ' The current-day position UPL group is merged into band 1 after the total group. Its
            ' held-settlement and mid-price columns are shown in AdvancedUPL at 2 and 5.
            colsUplPositionUPLCurDayHeldSettle.ConfigGroup = "Position - Advanced UPL - Current Day"
            ' In AdvancedUPL the current-day held settle is position display index 2, between
            ' previous day at 1 and total at 3.
            colsUplPositionUPLCurDayHeldSettle.Tip = ResourceManager.GetResourceString(Me.GetType(), "Unrealized P&L for current day trades calculated from trade price to held settlement")
            colsUplPositionUPLCurDayHeldSettle.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Trade to Held Settle"))
            colCurDayPosition.Add(colsUplPositionUPLCurDayHeldSettle)

            Dim colsUplPositionUPLCurDayMidPrice As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLCurDayMidPrice.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLCurDayMidPrice), ResourceManager.GetResourceString(Me.GetType(), "UPL Cur Day - Trade to Mid Price"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colsUplPositionUPLCurDayMidPrice.ConfigGroup = "Position - Advanced UPL - Current Day"
            colsUplPositionUPLCurDayMidPrice.Tip = ResourceManager.GetResourceString(Me.GetType(), "Unrealized P&L for current day trades calculated from trade price to market mid point price")
            colsUplPositionUPLCurDayMidPrice.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Trade to Mid Price"))
            ' Current-day mid price is position display index 5 in AdvancedUPL, after the
            ' previous-day mid price at 4.
            colCurDayPosition.Add(colsUplPositionUPLCurDayMidPrice)

            Dim colsUplPositionUPLCurDayTheo As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLCurDayTheo.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLCurDayTheo), ResourceManager.GetResourceString(Me.GetType(), "UPL Cur Day - Trade to Theo"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colsUplPositionUPLCurDayTheo.ConfigGroup = "Position - Advanced UPL - Current Day"
            ' The tip text repeats the account-side tip without "Total". It is looked up as its
            ' own resource key.
            colsUplPositionUPLCurDayTheo.Tip = ResourceManager.GetResourceString(Me.GetType(), "Unrealized P&L for current day trades calcualted from trade price to theoretical price")
            colsUplPositionUPLCurDayTheo.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Trade to Theo"))
            ' Position-side Theo column for current day. It is added to colCurDayPosition only
            ' under Settings.IsUPLTheoBeta and is shown in AdvancedUPL at position DisplayIndex 8
            ' under that same flag.
            If APIPlus.Settings.IsUPLTheoBeta Then
                ' With the flag on, the current-day position group holds three columns, and every
                ' later position group moves one place down band 1.
                colCurDayPosition.Add(colsUplPositionUPLCurDayTheo)
            End If

            ' Position - Advanced UPL - Previous Day columns
            Dim colsUplPositionUPLPrevDayHeldSettleSettle As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLPrevDayHeldSettleSettle.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLPrevDayHeldSettleSettle), ResourceManager.GetResourceString(Me.GetType(), "UPL Prev Day - Settle to Held Settle"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            ' The previous-day position UPL group is merged after the current-day group. Its
            ' held-settlement and mid-price columns are shown in AdvancedUPL at 1 and 4.
            colsUplPositionUPLPrevDayHeldSettleSettle.ConfigGroup = "Position - Advanced UPL - Previous Day"
            ' Its tip describes a settlement-to-held-settlement figure, in line with the
            ' account-side previous-day column.
            colsUplPositionUPLPrevDayHeldSettleSettle.Tip = ResourceManager.GetResourceString(Me.GetType(), "Unrealized P&L for previous day trades calculated from settlement to held settlement")
            colsUplPositionUPLPrevDayHeldSettleSettle.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Settle to Held Settle"))
            colPrevDayPosition.Add(colsUplPositionUPLPrevDayHeldSettleSettle)

            Dim colsUplPositionUPLPrevDayMidPrice As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLPrevDayMidPrice.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLPrevDayMidPrice), ResourceManager.GetResourceString(Me.GetType(), "UPL Prev Day - Trade to Mid Price"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colsUplPositionUPLPrevDayMidPrice.ConfigGroup = "Position - Advanced UPL - Previous Day"
            colsUplPositionUPLPrevDayMidPrice.Tip = ResourceManager.GetResourceString(Me.GetType(), "Unrealized P&L for previous day trades calculated from trade price to market mid point price")
            colsUplPositionUPLPrevDayMidPrice.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Trade to Mid Price"))
            ' Previous-day mid price is position display index 4 in AdvancedUPL, the first of the
            ' mid-price columns on this band.
            colPrevDayPosition.Add(colsUplPositionUPLPrevDayMidPrice)

            Dim colUplPositionUPLPrevDayTheo As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLPrevDayTheo.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLPrevDayTheo), ResourceManager.GetResourceString(Me.GetType(), "UPL Prev Day - Trade to Theo"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colUplPositionUPLPrevDayTheo.ConfigGroup = "Position - Advanced UPL - Previous Day"
            colUplPositionUPLPrevDayTheo.Tip = ResourceManager.GetResourceString(Me.GetType(), "Unrealized P&L for previous trades calculated from trade price to theoretical price")
            colUplPositionUPLPrevDayTheo.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Trade to Theo"))
            ' Position-side Theo column for previous day. It is added only under
            ' Settings.IsUPLTheoBeta and is shown in AdvancedUPL at position DisplayIndex 7 under
            ' that same flag.
            If APIPlus.Settings.IsUPLTheoBeta Then
                ' With the flag on, this Theo column is position display index 7 in AdvancedUPL,
                ' ahead of the current-day Theo at 8 and the total Theo at 9.
                colPrevDayPosition.Add(colUplPositionUPLPrevDayTheo)
            End If


            ' Position - Advanced UPL - Total columns
            Dim colsUplPositionUPLTotalSettle As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLTotalSettle.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLTotalSettle), ResourceManager.GetResourceString(Me.GetType(), "UPL Total to Held Settle"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            ' The total position UPL group is the first group merged after the base position
            ' columns. Its held-settlement and mid-price columns are shown in AdvancedUPL at 3 and
            ' 6.
            colsUplPositionUPLTotalSettle.ConfigGroup = "Position - Advanced UPL - Total"
            colsUplPositionUPLTotalSettle.Tip = ResourceManager.GetResourceString(Me.GetType(), "Unrealized P&L total to held settlement")
            ' The position total uses the ConfigCaption key "Total to Held Settlement", while the
            ' account total uses "Total to Held Settle".
            colsUplPositionUPLTotalSettle.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Total to Held Settlement"))
            colTotalUplPosition.Add(colsUplPositionUPLTotalSettle)

            Dim colsUplPositionUPLTotalMidPrice As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLTotalMidPrice.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLTotalMidPrice), ResourceManager.GetResourceString(Me.GetType(), "UPL Total to Mid Price"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colsUplPositionUPLTotalMidPrice.ConfigGroup = "Position - Advanced UPL - Total"
            colsUplPositionUPLTotalMidPrice.Tip = ResourceManager.GetResourceString(Me.GetType(), "Unrealized P&L total to mid point price")
            colsUplPositionUPLTotalMidPrice.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Total to Mid Price"))
            ' Total to mid price is position display index 6 in AdvancedUPL, the last of the
            ' non-Theo position columns in that view.
            colTotalUplPosition.Add(colsUplPositionUPLTotalMidPrice)

            Dim colsUplPositionUPLTotalTheo As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLTotalTheo.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLTotalTheo), ResourceManager.GetResourceString(Me.GetType(), "UPL Total to Theo"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colsUplPositionUPLTotalTheo.ConfigGroup = "Position - Advanced UPL - Total"
            colsUplPositionUPLTotalTheo.Tip = ResourceManager.GetResourceString(Me.GetType(), "Unrealized P&L total to theoretical price")
            colsUplPositionUPLTotalTheo.ConfigCaption = ResourceManager.GetResourceString(Me.GetType(), ResourceManager.GetResourceString(Me.GetType(), "Total to Theo"))
            ' Position-side Theo total column. It is added only under Settings.IsUPLTheoBeta and
            ' is shown in AdvancedUPL at position DisplayIndex 9 under that same flag.
            If APIPlus.Settings.IsUPLTheoBeta Then
                ' With the flag on, the total position group holds three columns, and the
                ' current-day group that follows starts one place later.
                colTotalUplPosition.Add(colsUplPositionUPLTotalTheo)
            End If

            ' Position - Advanced UPL - Max / Min
            Dim colsUplPositionMaxUPL As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionMaxUPL.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionMaxUPL), ResourceManager.GetResourceString(Me.GetType(), "Max UPL"), TextAlignment.MiddleCenter, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            ' No view branch in this method makes any max/min column visible. The UPL, UPLT and
            ' UPLS max/min groups join band 1 after the previous-day group, in that order, and all
            ' are centered at 170 logical units.
            colsUplPositionMaxUPL.ConfigGroup = "Position - Advanced UPL - Max / Min UPL"
            ' Each max/min tip says the value is kept since the last reset. The six UPL columns
            ' also record the bid and offer at the moment each extreme was reached.
            colsUplPositionMaxUPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "The maximum UPL that has been calculated for this position since the last reset.  This is not maintained from the start of the day or last reset.")
            colsTMaxMinUplPosition.Add(colsUplPositionMaxUPL)

            Dim colsUplPositionMaxUPLBid As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionMaxUPLBid.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionMaxUPLBid), ResourceManager.GetResourceString(Me.GetType(), "Max UPL Bid"), TextAlignment.MiddleCenter, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colsUplPositionMaxUPLBid.ConfigGroup = "Position - Advanced UPL - Max / Min UPL"
            colsUplPositionMaxUPLBid.Tip = ResourceManager.GetResourceString(Me.GetType(), "The bid price at the moment when the max UPL is established.  This is not maintained from the start of the day or last reset.")
            ' The bid and offer columns record prices, not P&L, yet they use the same
            ' MoneyDecimals2 format type and centered alignment as the UPL values.
            colsTMaxMinUplPosition.Add(colsUplPositionMaxUPLBid)

            Dim colsUplPositionMaxUPLOffer As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionMaxUPLOffer.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionMaxUPLOffer), ResourceManager.GetResourceString(Me.GetType(), "Max UPL Offer"), TextAlignment.MiddleCenter, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colsUplPositionMaxUPLOffer.ConfigGroup = "Position - Advanced UPL - Max / Min UPL"
            colsUplPositionMaxUPLOffer.Tip = ResourceManager.GetResourceString(Me.GetType(), "The offer price at the moment when the max UPL is established.  This is not maintained from the start of the day or last reset.")
            colsTMaxMinUplPosition.Add(colsUplPositionMaxUPLOffer)

            Dim colsUplPositionMinUPL As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionMinUPL.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionMinUPL), ResourceManager.GetResourceString(Me.GetType(), "Min UPL"), TextAlignment.MiddleCenter, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colsUplPositionMinUPL.ConfigGroup = "Position - Advanced UPL - Max / Min UPL"
            colsUplPositionMinUPL.Tip = ResourceManager.GetResourceString(Me.GetType(), "The minimum UPL that has been calculated for this position since the last reset.  This is not maintained from the start of the day or last reset.")
            ' Min UPL mirrors max UPL, and its bid and offer companions follow in the same order
            ' as the max trio.
            colsTMaxMinUplPosition.Add(colsUplPositionMinUPL)

            Dim colsUplPositionMinUPLBid As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionMinUPLBid.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionMinUPLBid), ResourceManager.GetResourceString(Me.GetType(), "Min UPL Bid"), TextAlignment.MiddleCenter, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colsUplPositionMinUPLBid.ConfigGroup = "Position - Advanced UPL - Max / Min UPL"
            colsUplPositionMinUPLBid.Tip = ResourceManager.GetResourceString(Me.GetType(), "The bid price at the moment when the min UPL is established.  This is not maintained from the start of the day or last reset.")
            colsTMaxMinUplPosition.Add(colsUplPositionMinUPLBid)

            Dim colsUplPositionMinUPLOffer As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionMinUPLOffer.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionMinUPLOffer), ResourceManager.GetResourceString(Me.GetType(), "Min UPL Offer"), TextAlignment.MiddleCenter, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colsUplPositionMinUPLOffer.ConfigGroup = "Position - Advanced UPL - Max / Min UPL"
            colsUplPositionMinUPLOffer.Tip = ResourceManager.GetResourceString(Me.GetType(), "The offer price at the moment when the min UPL is established.  This is not maintained from the start of the day or last reset.")
            colsTMaxMinUplPosition.Add(colsUplPositionMinUPLOffer)

            Dim colsUplPositionMaxUPLT As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionMaxUPLT.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionMaxUPLT), ResourceManager.GetResourceString(Me.GetType(), "Max UPLT"), TextAlignment.MiddleCenter, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            ' The UPLT max/min columns form their own config group and list. They are merged into
            ' band 1 after the UPL max/min group.
            colsUplPositionMaxUPLT.ConfigGroup = "Position - Advanced UPL - Max / Min UPLT"
            colsUplPositionMaxUPLT.Tip = ResourceManager.GetResourceString(Me.GetType(), "The maximum UPLT that has been calculated for this position since the last reset.  This is not maintained from the start of the day or last reset.")
            ' The UPLT group records the last trade price at each extreme, where the UPL group
            ' records bid and offer.
            colsTMaxMinUpltPosition.Add(colsUplPositionMaxUPLT)

            Dim colsUplPositionMaxUPLTLastTrade As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionMaxUPLTLastTrade.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionMaxUPLTLastTrade), ResourceManager.GetResourceString(Me.GetType(), "Max UPLT Last Trade"), TextAlignment.MiddleCenter, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colsUplPositionMaxUPLTLastTrade.ConfigGroup = "Position - Advanced UPL - Max / Min UPLT"
            colsUplPositionMaxUPLTLastTrade.Tip = ResourceManager.GetResourceString(Me.GetType(), "The last trade price at the moment when the max UPLT is established.  This is not maintained from the start of the day or last reset.")
            ' Four columns in this group, against six in the UPL group, because only one price,
            ' the last trade, is kept per extreme.
            colsTMaxMinUpltPosition.Add(colsUplPositionMaxUPLTLastTrade)

            Dim colsUplPositionMinUPLT As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionMinUPLT.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionMinUPLT), ResourceManager.GetResourceString(Me.GetType(), "Min UPLT"), TextAlignment.MiddleCenter, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colsUplPositionMinUPLT.ConfigGroup = "Position - Advanced UPL - Max / Min UPLT"
            colsUplPositionMinUPLT.Tip = ResourceManager.GetResourceString(Me.GetType(), "The minimum UPLT that has been calculated for this position since the last reset.  This is not maintained from the start of the day or last reset.")
            colsTMaxMinUpltPosition.Add(colsUplPositionMinUPLT)

            Dim colsUplPositionMinUPLTLastTrade As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionMinUPLTLastTrade.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionMinUPLTLastTrade), ResourceManager.GetResourceString(Me.GetType(), "Min UPLT Last Trade"), TextAlignment.MiddleCenter, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colsUplPositionMinUPLTLastTrade.ConfigGroup = "Position - Advanced UPL - Max / Min UPLT"
            colsUplPositionMinUPLTLastTrade.Tip = ResourceManager.GetResourceString(Me.GetType(), "The last trade price at the moment when the min UPLT is established.  This is not maintained from the start of the day or last reset.")
            colsTMaxMinUpltPosition.Add(colsUplPositionMinUPLTLastTrade)

            Dim colsUplPositionMaxUPLS As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionMaxUPLS.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionMaxUPLS), ResourceManager.GetResourceString(Me.GetType(), "Max UPLS"), TextAlignment.MiddleCenter, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            ' The UPLS max/min columns form their own config group and list. They are the last
            ' group merged into band 1.
            colsUplPositionMaxUPLS.ConfigGroup = "Position - Advanced UPL - Max / Min UPLS"
            colsUplPositionMaxUPLS.Tip = ResourceManager.GetResourceString(Me.GetType(), "The maximum UPL that has been calculated for this position since the last reset.  This is not maintained from the start of the day or last reset.")
            ' The UPLS group records the settlement price at each extreme. The max and min UPLS
            ' tips use the wording of the UPL tips.
            colsTMaxMinUplsPosition.Add(colsUplPositionMaxUPLS)

            Dim colsUplPositionMaxUPLSSettlement As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionMaxUPLSSettlement.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionMaxUPLSSettlement), ResourceManager.GetResourceString(Me.GetType(), "Max UPLS Settlement"), TextAlignment.MiddleCenter, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colsUplPositionMaxUPLSSettlement.ConfigGroup = "Position - Advanced UPL - Max / Min UPLS"
            colsUplPositionMaxUPLSSettlement.Tip = ResourceManager.GetResourceString(Me.GetType(), "The settlement price at the moment when the max UPLS is established.  This is not maintained from the start of the day or last reset.")
            colsTMaxMinUplsPosition.Add(colsUplPositionMaxUPLSSettlement)

            Dim colsUplPositionMinUPLS As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionMinUPLS.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionMinUPLS), ResourceManager.GetResourceString(Me.GetType(), "Min UPLS"), TextAlignment.MiddleCenter, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colsUplPositionMinUPLS.ConfigGroup = "Position - Advanced UPL - Max / Min UPLS"
            colsUplPositionMinUPLS.Tip = ResourceManager.GetResourceString(Me.GetType(), "The minimum UPL that has been calculated for this position since the last reset.  This is not maintained from the start of the day or last reset.")
            colsTMaxMinUplsPosition.Add(colsUplPositionMinUPLS)

            Dim colsUplPositionMinUPLSSettlement As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionMinUPLSSettlement.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionMinUPLSSettlement), ResourceManager.GetResourceString(Me.GetType(), "Min UPLS Settlement"), TextAlignment.MiddleCenter, FormatType.MoneyDecimals2, , 170 * intLogicalToDeviceFactor)
            colsUplPositionMinUPLSSettlement.ConfigGroup = "Position - Advanced UPL - Max / Min UPLS"
            colsUplPositionMinUPLSSettlement.Tip = ResourceManager.GetResourceString(Me.GetType(), "The settlement price at the moment when the min UPLS is established.  This is not maintained from the start of the day or last reset.")
            ' This is the last column of the max/min lists. With the flag off, band 1 ends at
            ' position 52, and at 55 with it on.
            colsTMaxMinUplsPosition.Add(colsUplPositionMinUPLSSettlement)

            ' Position
            Dim colsPositionRiskStatus As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionRiskStatus.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionRiskStatus), ResourceManager.GetResourceString(Me.GetType(), "Risk Status"), TextAlignment.MiddleRight, FormatType.Text, , DefaultWidth)
            ' Risk status and the alerting margin are added to colsPosition after all the UPL
            ' groups were filled, but before SetOrdinals runs on colsPosition. They therefore take
            ' their ordinals with the base position columns, not after the max/min groups. Adding
            ' a base position column after the SetOrdinals call on colsPosition would leave it
            ' with no ordinal from this method.
            colsPositionRiskStatus.ConfigGroup = PositionCategoryName
            ' Risk status is right aligned text and is not made visible by any branch here.
            colsPositionRiskStatus.Tip = ResourceManager.GetResourceString(Me.GetType(), "Risk Status")
            colsPosition.Add(colsPositionRiskStatus)

            ' Here the caption is the short "Alerting Margin" and the tip adds "Auto Liq", the
            ' reverse of the account-side column. The base position run ends at 32 columns with
            ' this Add.
            Dim colsPositionAutoLiqAlertingMargin As New AccountBoardColumn(AccountBoardGridDataAdapter.PositionDataIndex.PositionAutoLiqAlertingMargin.ToString, CUInt(AccountBoardGridDataAdapter.PositionDataIndex.PositionAutoLiqAlertingMargin), ResourceManager.GetResourceString(Me.GetType(), "Alerting Margin"), TextAlignment.MiddleRight, FormatType.MoneyDecimals2, , DefaultWidth)
            colsPositionAutoLiqAlertingMargin.ConfigGroup = PositionCategoryName
            colsPositionAutoLiqAlertingMargin.Tip = ResourceManager.GetResourceString(Me.GetType(), "Auto Liq Alerting Margin")
            colsPosition.Add(colsPositionAutoLiqAlertingMargin)

            ' Set Position column ordinals
            SetOrdinals(colsPosition, intStart)

            ' The position band follows the same pattern: base position columns first, then total
            ' UPL, current day, previous day, max/min UPL, max/min UPLT and max/min UPLS. Here the
            ' total UPL group comes before current and previous day, which is the opposite of the
            ' account band, where total comes last. intStart is not set back to 0 between the
            ' account and position groups.
            colsPosition.AddRange(SetOrdinals(colTotalUplPosition, intStart))

            ' The total group takes positions 33 and 34 with the flag off, and 33 to 35 with it
            ' on. The current-day group follows: 35 and 36, or 36 to 38.
            colsPosition.AddRange(SetOrdinals(colCurDayPosition, intStart))

            ' Previous day follows current day: positions 37 and 38 with the flag off, or 39 to 41
            ' with it on.
            colsPosition.AddRange(SetOrdinals(colPrevDayPosition, intStart))

            ' The six max/min UPL columns are unaffected by the flag itself but shift with it:
            ' positions 39 to 44 with it off, 42 to 47 with it on.
            colsPosition.AddRange(SetOrdinals(colsTMaxMinUplPosition, intStart))

            ' The four UPLT columns follow at 45 to 48, or at 48 to 51 with the flag on.
            colsPosition.AddRange(SetOrdinals(colsTMaxMinUpltPosition, intStart))

            ' The four UPLS columns close band 1 at 49 to 52, or at 52 to 55 with the flag on.
            ' colsPosition is not changed again after this line.
            colsPosition.AddRange(SetOrdinals(colsTMaxMinUplsPosition, intStart))

            ' Set column visibility, and sort order by account view type
            Select Case peAccountViewType
                ' Both summary views show the same nine base account columns at display indexes 0
                ' to 8, with the warning summary at 9. The list is sorted descending on the
                ' summary column.
                Case Definitions.AccountViewType.WarningsAll, Definitions.AccountViewType.WarningsThreshold

                    ' For these two views, band 0 reads Account, Name, Firm, Status, Total P&L,
                    ' Total Cash, Net Equity, Total Working, Total Day Fills and Warning Summary,
                    ' left to right.
                    colAccountNumber.Visible = True
                    colAccountNumber.DisplayIndex = 0
                    colAccountName.Visible = True
                    colAccountName.DisplayIndex = 1
                    colAccountFirm.Visible = True
                    colAccountFirm.DisplayIndex = 2
                    colAccountStatus.Visible = True
                    colAccountStatus.DisplayIndex = 3
                    colAccountPL.Visible = True
                    colAccountPL.DisplayIndex = 4
                    colAccountCash.Visible = True
                    colAccountCash.DisplayIndex = 5
                    colAccountNetEquity.Visible = True
                    colAccountNetEquity.DisplayIndex = 6
                    colAccountTotalWorking.Visible = True
                    colAccountTotalWorking.DisplayIndex = 7
                    colAccountTotalFills.Visible = True
                    colAccountTotalFills.DisplayIndex = 8
                    ' The summary takes index 9 in all six warning views. ByProfile puts total
                    ' margin in that slot, and the default layout leaves it empty.
                    colWarningWarningSummary.Visible = True
                    colWarningWarningSummary.DisplayIndex = 9
                    ' Only WarningsAll and WarningsThreshold sort on the summary. The four
                    ' single-warning views show the summary at 9 but sort on their own warning
                    ' column.
                    colWarningWarningSummary.SortDirection = DALLEDEX.T4Grid.SortDirection.Descending
                ' These four views share the summary views' layout exactly. Only the sort column
                ' differs, and it is picked per view below.
                Case Definitions.AccountViewType.WarningsMargin, Definitions.AccountViewType.WarningsPL, Definitions.AccountViewType.WarningsLL, Definitions.AccountViewType.WarningsEquity

                    ' The visible layout here is the same ten columns as the branch above. Only
                    ' the sort column, chosen by the If chain below, differs.
                    colAccountNumber.Visible = True
                    colAccountNumber.DisplayIndex = 0
                    colAccountName.Visible = True
                    colAccountName.DisplayIndex = 1
                    colAccountFirm.Visible = True
                    colAccountFirm.DisplayIndex = 2
                    colAccountStatus.Visible = True
                    colAccountStatus.DisplayIndex = 3
                    colAccountPL.Visible = True
                    colAccountPL.DisplayIndex = 4
                    colAccountCash.Visible = True
                    colAccountCash.DisplayIndex = 5
                    colAccountNetEquity.Visible = True
                    colAccountNetEquity.DisplayIndex = 6
                    colAccountTotalWorking.Visible = True
                    colAccountTotalWorking.DisplayIndex = 7
                    colAccountTotalFills.Visible = True
                    colAccountTotalFills.DisplayIndex = 8
                    colWarningWarningSummary.Visible = True
                    colWarningWarningSummary.DisplayIndex = 9
                    ' Exactly one warning column gets a descending sort, chosen to match the view.
                    If peAccountViewType = Definitions.AccountViewType.WarningsMargin Then
                        ' In the WarningsMargin view the list is sorted on a column this branch
                        ' does not make visible. The summary at index 9 is the warning column on
                        ' screen.
                        colWarningMargin.SortDirection = DALLEDEX.T4Grid.SortDirection.Descending
                    ElseIf peAccountViewType = Definitions.AccountViewType.WarningsPL Then
                        ' WarningsPL sorts on the P&L warning, again without making that column
                        ' visible here.
                        colWarningPL.SortDirection = DALLEDEX.T4Grid.SortDirection.Descending
                    ElseIf peAccountViewType = Definitions.AccountViewType.WarningsEquity Then
                        ' WarningsEquity sorts on the equity warning, stored in the
                        ' colAccountWarningMinEquity variable.
                        colAccountWarningMinEquity.SortDirection = DALLEDEX.T4Grid.SortDirection.Descending
                    Else
                        ' The Case above admits four views and three are tested by name. This Else
                        ' is therefore reached only by WarningsLL, which sorts on the loss-limit
                        ' warning column.
                        colWarningWarningLL.SortDirection = DALLEDEX.T4Grid.SortDirection.Descending
                    End If

                ' The nine base account columns at 0 to 8, plus total margin at 9. This is the
                ' only view here that shows the margin column.
                Case Definitions.AccountViewType.ByProfile
                    ' ByProfile repeats the nine base columns of the warning views at 0 to 8 but
                    ' shows no warning column at all.
                    colAccountNumber.Visible = True
                    colAccountNumber.DisplayIndex = 0
                    colAccountName.Visible = True
                    colAccountName.DisplayIndex = 1
                    colAccountFirm.Visible = True
                    colAccountFirm.DisplayIndex = 2
                    colAccountStatus.Visible = True
                    colAccountStatus.DisplayIndex = 3
                    colAccountPL.Visible = True
                    colAccountPL.DisplayIndex = 4
                    colAccountCash.Visible = True
                    colAccountCash.DisplayIndex = 5
                    colAccountNetEquity.Visible = True
                    colAccountNetEquity.DisplayIndex = 6
                    colAccountTotalWorking.Visible = True
                    colAccountTotalWorking.DisplayIndex = 7
                    colAccountTotalFills.Visible = True
                    colAccountTotalFills.DisplayIndex = 8
                    ' With margin at 9, ByProfile has ten visible account columns, the same count
                    ' as the warning views, with margin in the summary's slot.
                    colAccountMargin.Visible = True
                    colAccountMargin.DisplayIndex = 9

                    ' Ascending by account name, as in AdvancedUPL and the default layout. Only
                    ' the warning views sort on a warning column instead.
                    colAccountName.SortDirection = DALLEDEX.T4Grid.SortDirection.Ascending
                ' The account UPL columns are laid out by price basis, not by group. Held
                ' settlement comes first (previous day 2, current day 3, total 4), then mid price
                ' in the same order (5, 6, 7), then net equity at settlement and at mid point (8,
                ' 9). Firm, status, P&L, cash and the other base columns are not made visible in
                ' this view.
                Case Definitions.AccountViewType.AdvancedUPL

                    ' AdvancedUPL starts with only account number and name from the base columns.
                    ' Every other visible column in this view is an advanced UPL or net equity
                    ' column.
                    colAccountNumber.Visible = True
                    colAccountNumber.DisplayIndex = 0
                    colAccountName.Visible = True
                    colAccountName.DisplayIndex = 1
                    ' Previous-day held settle comes first among the UPL columns at index 2,
                    ' although its group is merged into band 0 after the current-day group.
                    ' Display order does not follow list order here.
                    colsUplAccountUPLPrevDayHeldSettleSettle.Visible = True
                    colsUplAccountUPLPrevDayHeldSettleSettle.DisplayIndex = 2
                    colAccountUPLCurDayHeldSettle.Visible = True
                    colAccountUPLCurDayHeldSettle.DisplayIndex = 3
                    colAccountUPLTotalSettle.Visible = True
                    colAccountUPLTotalSettle.DisplayIndex = 4
                    colsUplAccountUPLPrevDayMidPrice.Visible = True
                    colsUplAccountUPLPrevDayMidPrice.DisplayIndex = 5
                    colAccountUPLCurDayMidPrice.Visible = True
                    colAccountUPLCurDayMidPrice.DisplayIndex = 6
                    colAccountUPLTotalMidPrice.Visible = True
                    colAccountUPLTotalMidPrice.DisplayIndex = 7
                    ' Net equity at settlement (8) and at mid point (9) close the non-Theo layout.
                    ' Plain net equity, shown at 6 elsewhere, is not made visible by this branch.
                    colAccountNetEquitySettle.Visible = True
                    colAccountNetEquitySettle.DisplayIndex = 8
                    colAccountNetEquityMidPoint.Visible = True
                    colAccountNetEquityMidPoint.DisplayIndex = 9

                    ' The position band mirrors the account layout. Market is at 0, held
                    ' settlement previous day, current day and total are at 1 to 3, and mid price
                    ' previous day, current day and total are at 4 to 6.
                    colsPositionMarket.Visible = True
                    ' On band 1, AdvancedUPL shows market plus six UPL columns: previous day,
                    ' current day and total at held settle (1 to 3), then the same order at mid
                    ' price (4 to 6).
                    colsPositionMarket.DisplayIndex = 0
                    colsUplPositionUPLPrevDayHeldSettleSettle.Visible = True
                    colsUplPositionUPLPrevDayHeldSettleSettle.DisplayIndex = 1
                    colsUplPositionUPLCurDayHeldSettle.Visible = True
                    colsUplPositionUPLCurDayHeldSettle.DisplayIndex = 2
                    ' The total held-settle position column is at 3, although its group is merged
                    ' first after the base position columns.
                    colsUplPositionUPLTotalSettle.Visible = True
                    colsUplPositionUPLTotalSettle.DisplayIndex = 3
                    colsUplPositionUPLPrevDayMidPrice.Visible = True
                    colsUplPositionUPLPrevDayMidPrice.DisplayIndex = 4
                    colsUplPositionUPLCurDayMidPrice.Visible = True
                    colsUplPositionUPLCurDayMidPrice.DisplayIndex = 5
                    colsUplPositionUPLTotalMidPrice.Visible = True
                    colsUplPositionUPLTotalMidPrice.DisplayIndex = 6
                    ' Same flag as the one that put the Theo columns into their lists. Theo
                    ' account columns follow the ten non-Theo account columns (0 to 9) at 10 to
                    ' 13. Theo position columns follow the seven non-Theo position columns (0 to
                    ' 6) at 7 to 9. With the flag off, account indexes stop at 9 and position
                    ' indexes stop at 6.
                    If APIPlus.Settings.IsUPLTheoBeta Then
                        ' With the flag on, band 0 reads four Theo columns after the mid-point net
                        ' equity: previous day 10, current day 11, total 12, then net equity at
                        ' Theo 13.
                        colsUplAccountUPLPrevDayTheo.Visible = True
                        colsUplAccountUPLPrevDayTheo.DisplayIndex = 10
                        colUPLCurDayTheo.Visible = True
                        colUPLCurDayTheo.DisplayIndex = 11
                        colUPLTotalTheo.Visible = True
                        colUPLTotalTheo.DisplayIndex = 12
                        colAccountNetEquityTheo.Visible = True
                        colAccountNetEquityTheo.DisplayIndex = 13
                        ' The position Theo columns follow the same previous, current, total order
                        ' at 7, 8 and 9, one after the six non-Theo UPL columns.
                        colUplPositionUPLPrevDayTheo.Visible = True
                        colUplPositionUPLPrevDayTheo.DisplayIndex = 7
                        colsUplPositionUPLCurDayTheo.Visible = True
                        colsUplPositionUPLCurDayTheo.DisplayIndex = 8
                        colsUplPositionUPLTotalTheo.Visible = True
                        colsUplPositionUPLTotalTheo.DisplayIndex = 9
                    End If

                    ' Ascending by account name, after all visibility and order for this view has
                    ' been set.
                    colAccountName.SortDirection = DALLEDEX.T4Grid.SortDirection.Ascending
                ' Any view not named in the Cases above lands here. Its sort and visibility match
                ' the nine base columns of ByProfile, without the margin at 9.
                Case Else
                    ' Any view not named above gets the nine base account columns at 0 to 8. It
                    ' shows no margin, warning or UPL columns on the account band.
                    colAccountNumber.Visible = True
                    ' The default layout reads Account, Name, Firm, Status, Total P&L, Total Cash,
                    ' Net Equity, Total Working and Total Day Fills, display indexes 0 to 8.
                    colAccountNumber.DisplayIndex = 0
                    colAccountName.Visible = True
                    colAccountName.DisplayIndex = 1
                    colAccountFirm.Visible = True
                    colAccountFirm.DisplayIndex = 2
                    colAccountStatus.Visible = True
                    colAccountStatus.DisplayIndex = 3
                    colAccountPL.Visible = True
                    colAccountPL.DisplayIndex = 4
                    colAccountCash.Visible = True
                    colAccountCash.DisplayIndex = 5
                    colAccountNetEquity.Visible = True
                    colAccountNetEquity.DisplayIndex = 6
                    colAccountTotalWorking.Visible = True
                    colAccountTotalWorking.DisplayIndex = 7
                    colAccountTotalFills.Visible = True
                    ' Day fills at index 8 is the last visible account column in this layout.
                    colAccountTotalFills.DisplayIndex = 8
                    ' The default layout sorts ascending by account name.
                    colAccountName.SortDirection = DALLEDEX.T4Grid.SortDirection.Ascending
            End Select


            ' set position column visibility
            If peAccountViewType < 13 Then

                ' This block runs after the Select, for every view whose underlying
                ' AccountViewType number is below 13. The test is on the enum's numeric value, not
                ' on named members. Inserting, removing or renumbering members changes which views
                ' get these four position columns. Where a branch above already set position
                ' columns, these assignments run later and apply on top of them.
                colsPositionMarket.Visible = True
                ' For a view numbered 12, band 1 shows Market, Net, Day Net and P&L at 0 to 3. For
                ' a view numbered 13 or more, no position column is made visible here unless its
                ' Case set some.
                colsPositionMarket.DisplayIndex = 0
                colsPositionNet.Visible = True
                colsPositionNet.DisplayIndex = 1
                ' Day net sits between net (1) and P&L (3) and, like net, keeps the narrow width
                ' set at its construction.
                colsPositionDayNet.Visible = True
                colsPositionDayNet.DisplayIndex = 2
                colPositionPL.Visible = True
                ' P&L at index 3 completes the four-column position layout. No sort direction is
                ' set on any position column in this method.
                colPositionPL.DisplayIndex = 3
            End If

            ' Create Stacked Performance Grid
            poLayout.SetColumns(0, colsAccount)

            ' The account list is given to band 0 and the position list to band 1. DisplayIndex
            ' values count from 0 inside each band, which is why the position columns above
            ' restart at 0 rather than following the account indexes.
            poLayout.SetColumns(1, colsPosition)
        Catch ex As Exception
            ' Any exception while building columns is traced at error level and not rethrown, so
            ' the caller sees no failure. SetColumns runs only at the end. If something throws
            ' earlier, neither band receives columns from this call. If the band 1 call throws,
            ' band 0 is already set and band 1 is not.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

End Class

End Namespace
