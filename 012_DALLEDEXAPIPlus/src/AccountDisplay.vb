Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration

''' <summary>
''' Provides properties for how to display an Account.
''' Properties are used within this display.
''' </summary>
Public Class AccountDisplay
    ''' <summary>
    ''' Every value is read live from the account and host on each get, and nothing is cached.
    ''' The host is only used for the UPL calculation setting.
    ''' </summary>
    Private moHost As Host
    Private moAccount As Account

    ''' <summary>
    ''' Returns the account id
    ''' </summary>
    Public ReadOnly Property AccountID() As String
        Get
            Return moAccount.AccountID
        End Get
    End Property

    ''' <summary>
    ''' Returns a combination of the account name and display name.
    ''' If pbIncludeDelayedIndicator is true (defaults to false),
    ''' «&lt;account&gt; will be displayed when the account has delayed data.
    ''' </summary>
    Public ReadOnly Property Name(Optional ByVal pbIncludeDelayedIndicator As Boolean = False) As String
        Get
            ' With an empty DisplayName only AccountName is used. Otherwise the result is
            ' "DisplayName (AccountName)". For example, "Main" and "A1" give "Main (A1)", or
            ' "«Main (A1)" when the marker is included for a delayed account.
            Dim lsText As String
            If String.IsNullOrEmpty(moAccount.DisplayName) Then
                lsText = moAccount.AccountName
            Else
                lsText = String.Format("{0} ({1})", moAccount.DisplayName, moAccount.AccountName)
            End If
            If pbIncludeDelayedIndicator AndAlso moAccount.Delayed Then
                ' Chr(171) is the « character used as the delayed-data marker.
                lsText = Chr(171) & lsText
            End If
            Return lsText
        End Get
    End Property

    ''' <summary>Returns the account number. Displays «&lt;number&gt; if pbIncludeDelayedIndicator is TRUE (defaults to TRUE) and the account has delayed data.</summary>
    ReadOnly Property Number(Optional pbIncludeDelayedIndicator As Boolean = True) As String
        Get
            ' The marker is included by default here, while Name leaves it out by default.
            If pbIncludeDelayedIndicator AndAlso moAccount.Delayed Then
                Return Chr(171) & moAccount.AccountNumber
            Else
                Return moAccount.AccountNumber
            End If
        End Get
    End Property

    ''' <summary>Returns the firm for this account.</summary>
    ReadOnly Property Firm() As String
        Get
            Return moAccount.Firm
        End Get
    End Property

    ''' <summary>Returns the account status description.</summary>
    ReadOnly Property Status() As String
        Get
            Return ConfigUtil.GetEnumValueDescription(moAccount.Status, Nothing)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return moAccount.ToString
    End Function

    ''' <summary>Display the account P&L, which is either Trade Price UPL + RPL or the Calculated Price UPL + RPL (Bid/Offer UPL + RPL), depending upon which is selected in UPL Calculation default setting.</summary>
    ReadOnly Property PL() As Decimal
        Get
            ' Only the BestBidOffer setting selects the bid/offer figures. Every other setting
            ' falls back to the trade price figures. DayPL, NetPL, SettlementPL,
            ' NetSettlementPL and UPL follow the same rule.
            If moHost.Settings.UPLCalculation = Settings.UPLCalculationType.BestBidOffer Then
                Return moAccount.PL
            Else
                Return moAccount.PLTrade
            End If
        End Get
    End Property

    ''' <summary>Day P&L</summary>
    ReadOnly Property DayPL() As Decimal
        Get
            If moHost.Settings.UPLCalculation = Settings.UPLCalculationType.BestBidOffer Then
                Return moAccount.DayPL
            Else
                Return moAccount.DayPLTrade
            End If
        End Get
    End Property

    ''' <summary>Account's total realized + unrealized profit and loss net of any fees and/or commissions. Net P&L = P&L – Fees and Commissions.</summary>
    ReadOnly Property NetPL() As Decimal
        Get
            If moHost.Settings.UPLCalculation = Settings.UPLCalculationType.BestBidOffer Then
                Return moAccount.PL - moAccount.FeesAndCommissions
            Else
                Return moAccount.PLTrade - moAccount.FeesAndCommissions
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns Net Equity in Settlement Price, which is equal to Balance + RPL + UPL Prev Day Total Settle Price + UPL Cur Day Total Settle Price + Premium - Fees and Commissions.
    ''' </summary>
    ReadOnly Property NetEquitySettlement() As Decimal?
        Get
            ' UsePremium decides whether Premium is added. The same rule applies to every net
            ' equity variant that is based on the account.
            If moAccount.UsePremium Then
                Return moAccount.Balance + moAccount.RPL + moAccount.UPLPrevDayHeldSettleSettle + moAccount.UPLCurDayHeldSettle + moAccount.Premium - moAccount.FeesAndCommissions
            Else
                Return moAccount.Balance + moAccount.RPL + moAccount.UPLPrevDayHeldSettleSettle + moAccount.UPLCurDayHeldSettle - moAccount.FeesAndCommissions
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns Net Equity in Midpoint Price, which is equal to Balance + RPL + UPL Prev Day Total Mid Price + UPL Cur Day Total Mid Price + Premium - Fees and Commissions.
    ''' </summary>
    ReadOnly Property NetEquityMidpoint() As Decimal?
        Get
            If moAccount.UsePremium Then
                Return moAccount.Balance + moAccount.RPL + moAccount.UPLPrevDayMidPrice + moAccount.UPLCurDayMidPrice + moAccount.Premium - moAccount.FeesAndCommissions
            Else
                Return moAccount.Balance + moAccount.RPL + moAccount.UPLPrevDayMidPrice + moAccount.UPLCurDayMidPrice - moAccount.FeesAndCommissions
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns Net Equity in Theoretical Price, which is equal to Balance + RPL + UPL Prev Day Total Theo Price + UPL Cur Day Total Theo Price + Premium - Fees and Commissions.
    ''' </summary>
    ReadOnly Property NetEquityTheo() As Decimal?
        Get
            If moAccount.UsePremium Then
                Return moAccount.Balance + moAccount.RPL + moAccount.UPLPrevDayTheo + moAccount.UPLCurDayTheo + moAccount.Premium - moAccount.FeesAndCommissions
            Else
                Return moAccount.Balance + moAccount.RPL + moAccount.UPLPrevDayTheo + moAccount.UPLCurDayTheo - moAccount.FeesAndCommissions
            End If
        End Get
    End Property

    ''' <summary>P&L used for the Account Loss Limit: the P&L less the Overnight UPL.</summary>
    ReadOnly Property SettlementPL() As Decimal
        Get
            If moHost.Settings.UPLCalculation = Settings.UPLCalculationType.BestBidOffer Then
                Return moAccount.PL - moAccount.OvernightUPL
            Else
                Return moAccount.PLTrade - moAccount.OvernightUPL
            End If
        End Get
    End Property

    ''' <summary>This will return the SettlementPL - Fees And Commissions</summary>
    ReadOnly Property NetSettlementPL() As Decimal
        Get
            ' This gives the same result as SettlementPL minus fees. For example, PL 500,
            ' OvernightUPL 200 and fees 30 give 270.
            If moHost.Settings.UPLCalculation = Settings.UPLCalculationType.BestBidOffer Then
                Return (moAccount.PL - moAccount.OvernightUPL) - moAccount.FeesAndCommissions
            Else
                Return (moAccount.PLTrade - moAccount.OvernightUPL) - moAccount.FeesAndCommissions
            End If
        End Get
    End Property

    ''' <summary>Account's current unrealized P&L calculated using Trade Price and displayed based upon UPL Calculation default setting in either Trade Price UPL or Bid/Offer UPL.</summary>
    ReadOnly Property UPL() As Decimal
        Get
            If moHost.Settings.UPLCalculation = Settings.UPLCalculationType.BestBidOffer Then
                Return moAccount.UPL
            Else
                Return moAccount.UPLTrade
            End If
        End Get
    End Property

    ''' <summary>The Overnight P&L value used for account Loss Limit calculation.</summary>
    ReadOnly Property OvernightUPL() As Decimal
        Get
            Return moAccount.OvernightUPL
        End Get
    End Property

    ''' <summary>
    ''' Account's realized P&L. 
    ''' </summary>
    ReadOnly Property RPL() As Decimal
        Get
            Return moAccount.RPL
        End Get
    End Property

    ''' <summary>
    ''' Returns the account's margin.
    ''' </summary>
    ReadOnly Property Margin() As Decimal
        Get
            Return moAccount.Margin
        End Get
    End Property

    ''' <summary>
    ''' Represents the value that will cause the AutoLiquidation alert to be created. This value is derived from the Auto Liquidation settings defined for an account. See AUTO LQD COLOR account row preference in MTI Admin. The Account row's AutoLiqAlertingMargin value in format provided is used for consistency against the Account row's Margin and PrevMargin values, which are also sent down in the format provided.
    ''' </summary>
    ReadOnly Property AutoLiqAlertingMargin() As Decimal
        Get
            Return moAccount.AutoLiqAlertingMargin
        End Get
    End Property

    ''' <summary>
    ''' Returns the account's previous margin used to identify when the Margin Amount threshold has been up-ticked for AutoLiquidation processing. The Account row's PrevMargin value in format provided is used for consistency against the Account row's Margin and AutoLiqAlertingMargin values, which are also sent down in the format provided.
    ''' </summary>
    ReadOnly Property PrevMargin() As Decimal
        Get
            Return moAccount.PrevMargin
        End Get
    End Property

    ''' <summary>
    ''' Returns the total delta for working and filled orders.
    ''' </summary>
    ReadOnly Property Delta() As Decimal?
        Get
            Return moAccount.Delta
        End Get
    End Property

    ''' <summary>
    ''' Returns the total delta for working, filled, and stale orders.
    ''' </summary>
    ReadOnly Property FilledDelta() As Decimal?
        Get
            Return moAccount.FilledDelta
        End Get
    End Property

    ''' <summary>
    ''' Returns the total delta for working orders.
    ''' </summary>
    ReadOnly Property WorkingDelta() As Decimal?
        Get
            Return moAccount.WorkingDelta
        End Get
    End Property

    ''' <summary>Display Balance for the account.</summary>
    ReadOnly Property Balance() As Decimal
        Get
            Return moAccount.Balance
        End Get
    End Property

    ''' <summary>Returns the account's total amount of cash available to the Account covering all products.</summary>
    ReadOnly Property Cash() As Decimal
        Get
            Return moAccount.AvailableCash
        End Get
    End Property

    ''' <summary>
    ''' Net Equity = Balance + P&L + Premium (when used) - Fees and Commissions
    ''' </summary>
    ReadOnly Property NetEquity() As Decimal
        Get
            If moAccount.UsePremium Then
                Return moAccount.Balance + moAccount.PL + moAccount.Premium - moAccount.FeesAndCommissions
            Else
                Return moAccount.Balance + moAccount.PL - moAccount.FeesAndCommissions
            End If
        End Get
    End Property

    ''' <summary>
    ''' Net Equity At Settle = Balance + RPL + UPL Total Settle Prc - Fees
    ''' </summary>
    ReadOnly Property NetEquityAtSettle() As Decimal?
        Get
            If moAccount.UsePremium Then
                Return moAccount.Balance + moAccount.RPL + moAccount.UPLTotalSettle + moAccount.Premium - moAccount.FeesAndCommissions
            Else
                Return moAccount.Balance + moAccount.RPL + moAccount.UPLTotalSettle - moAccount.FeesAndCommissions
            End If
        End Get
    End Property

    ''' <summary>
    ''' Net Equity At Mid Price = Balance + RPL + UPL Total Mid Price - Fees
    ''' </summary>
    ReadOnly Property NetEquityAtMidPrice() As Decimal?
        Get
            If moAccount.UsePremium Then
                Return moAccount.Balance + moAccount.RPL + moAccount.UPLTotalMidPrice + moAccount.Premium - moAccount.FeesAndCommissions
            Else
                Return moAccount.Balance + moAccount.RPL + moAccount.UPLTotalMidPrice - moAccount.FeesAndCommissions
            End If
        End Get
    End Property

    ''' <summary>
    ''' Net Equity At Theo = Balance + RPL + UPL Total Theo - Fees
    ''' </summary>
    ReadOnly Property NetEquityAtTheo() As Decimal?
        Get
            If moAccount.UsePremium Then
                Return moAccount.Balance + moAccount.RPL + moAccount.UPLTotalTheo + moAccount.Premium - moAccount.FeesAndCommissions
            Else
                Return moAccount.Balance + moAccount.RPL + moAccount.UPLTotalTheo - moAccount.FeesAndCommissions
            End If
        End Get
    End Property

    ''' <summary>
    ''' NetLiq = Balance + Overnight UPL
    ''' </summary>
    ReadOnly Property NetLiq() As Decimal
        Get
            ' This ignores the UPL calculation setting. For example, balance 10000 and
            ' overnight UPL -400 give 9600.
            Return moAccount.Balance + moAccount.OvernightUPL
        End Get
    End Property

    ''' <summary>
    ''' Display the Minimum Balance.
    ''' </summary>
    ReadOnly Property MinBalance() As Decimal
        Get
            Return moAccount.MinBalance
        End Get
    End Property

    ''' <summary>
    ''' This is a percentage value representing the base margin requirement. The value is a decimal and therefore divide it by 100 to get the actual margin requirement. The value equates to account field MGN REQUIREMENTS.
    ''' </summary>
    ReadOnly Property MarginPercent() As Decimal
        Get
            Return moAccount.MarginPC
        End Get
    End Property

    ''' <summary>Returns the Loss Limit percentage. Not available for WebTrader.</summary>
    ReadOnly Property LossLimitPercent() As Decimal
        Get
            Return moAccount.LossLimitPC
        End Get
    End Property

    ''' <summary>Returns the Day Loss Limit percentage. Not available for WebTrader.</summary>
    ReadOnly Property DayLossLimitPercent() As Decimal
        Get
            Return moAccount.DayLossLimitPC
        End Get
    End Property

    ''' <summary>
    ''' Returns the Max Clip Size for a given account.
    ''' </summary>
    ReadOnly Property MaxClipSize() As Integer
        Get
            Return moAccount.MaxClipSize
        End Get
    End Property

    ''' <summary>
    ''' Display the absolute Loss Limit for the account. This is calculated as the inverse percentage of the difference between the account's Balance and Minimum Balance. See the Desktop User Guide for more details.
    ''' </summary>
    ReadOnly Property LossLimit() As Decimal
        Get
            Return moAccount.LossLimit
        End Get
    End Property

    ''' <summary>
    ''' Display the absolute Day Loss Limit for the account. This is calculated as the inverse percentage of the difference between the account's Balance and Minimum Balance. See the Desktop User Guide for more details.
    ''' </summary>
    ReadOnly Property DayLossLimit() As Decimal
        Get
            Return moAccount.DayLossLimit
        End Get
    End Property

    ''' <summary>
    ''' Account's enabled status (Disabled, Enabled, Disabled Force Close Only).
    ''' </summary>
    Public ReadOnly Property Enabled() As AccountEnabled
        Get
            Return moAccount.Enabled
        End Get
    End Property

    ''' <summary>Determines if the user has traded.</summary>
    ReadOnly Property HasTraded() As Boolean
        Get
            Return moAccount.HasOrders
        End Get
    End Property

    ReadOnly Property StatusType() As AccountStatus
        Get
            Return moAccount.Status
        End Get
    End Property

    ''' <summary>
    ''' Display how close the account's P&L is to the account's Minimum Balance. A value of 0 to 999 is returned representing a percentage of warning reached as defined by the P&L Warning Setting See Customize Column Preferences WARNING PL Column Preferences in MTI Admin. 
    ''' </summary>
    ReadOnly Property WarningPL() As Integer
        Get
            ' With no account this falls through and returns 0. A balance below the minimum
            ' balance forces 999, the full warning, whatever the P&L. While P&L is zero or
            ' positive the result is 0. Only a negative P&L passes the account's own
            ' WarningPL, clamped to 0..999, so a raw 1200 shows as 999 and a raw -5 shows as
            ' 0.
            If moAccount Is Nothing Then
            ElseIf Not DisplayWarningPL() Then
                Return 999
            ElseIf moAccount.PL < 0 Then
                Return Math.Min(999, Math.Max(0, moAccount.WarningPL))
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns False when no Return is reached: with no account, or when Balance is below
    ''' MinBalance. For example, Balance 10000 and MinBalance 12000 give -2000, so the result is
    ''' False and WarningPL shows 999.
    ''' </summary>
    Private Function DisplayWarningPL() As Boolean
        If moAccount Is Nothing Then
        ElseIf moAccount.Balance - moAccount.MinBalance >= 0 Then
            Return True
        End If
    End Function

    ''' <summary>Return how close the account's balance is to the account's Minimum Balance.</summary>
    ReadOnly Property WarningLL() As Integer
        Get
            ' With no account this returns 0. If both PL and SettlementPL from
            ' moAccount.Display are zero or above, there is no loss to warn about and the
            ' result is 0.
            If moAccount Is Nothing Then
            ElseIf Math.Min(moAccount.PL, moAccount.Display.SettlementPL) >= 0 Then
                Return 0
            ElseIf DisplayWarningLL() Then
                Return Math.Min(999, Math.Max(0, moAccount.WarningLossLimit))
            Else
                Return 999
            End If
        End Get
    End Property

    ''' <summary>
    ''' WarningLL only calls this when at least one of PL and SettlementPL is negative, so the
    ''' first test passes only when the other one is not negative. Otherwise every loss limit
    ''' amount, and each percent times (Balance - MinBalance), must be zero or above. Any
    ''' negative one returns False, which makes WarningLL 999 and the summary "Negative Loss
    ''' Limit".
    ''' </summary>
    Private Function DisplayWarningLL() As Boolean
        If moAccount Is Nothing Then
        ElseIf Math.Max(moAccount.PL, moAccount.Display.SettlementPL) >= 0 Then
            Return True
        ElseIf (moAccount.LossLimitPC * (moAccount.Balance - moAccount.MinBalance) >= 0 _
                AndAlso moAccount.LossLimit >= 0 AndAlso moAccount.DayLossLimit >= 0 _
                    AndAlso moAccount.DayLossLimitPC * (moAccount.Balance - moAccount.MinBalance) >= 0) Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Display how close the account's margin is to the account's minimum balance. A value of 0 to 999 is returned representing a percentage of warning reached as defined by the Margin Warning Setting in Customize Column Preferences WARNING MARGIN Column Preferences in MTI Admin.
    ''' </summary>
    ReadOnly Property WarningMargin() As Integer
        Get
            ' With no account this returns 0. When DisplayWarningMargin fails the result is
            ' the full warning, 999.
            If moAccount Is Nothing Then
            ElseIf DisplayWarningMargin() Then
                Return Math.Min(999, Math.Max(0, moAccount.WarningMargin))
            Else
                Return 999
            End If
        End Get
    End Property

    ''' <summary>
    ''' Net equity against the minimum balance is Balance - MinBalance + PL. For example,
    ''' Balance 10000, MinBalance 8000 and PL -3000 give -1000, so the result is False. A
    ''' negative Margin also gives False.
    ''' </summary>
    Private Function DisplayWarningMargin() As Boolean
        If moAccount Is Nothing Then
        ElseIf moAccount.Margin >= 0 AndAlso moAccount.Balance - moAccount.MinBalance + moAccount.PL >= 0 Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Unlike the other warning levels, a failed display check returns 0 here, not 999, and so
    ''' does a missing account.
    ''' </summary>
    ReadOnly Property WarningMinEquity() As Integer
        Get
            If moAccount Is Nothing Then
            ElseIf DisplayWarningMinEquity() Then
                Return Math.Min(999, Math.Max(0, moAccount.WarningMinNetEquity))
            End If
        End Get
    End Property

    ''' <summary>
    ''' The minimum net equity warning only applies when its threshold is above 0. A threshold
    ''' of 0 or below turns it off.
    ''' </summary>
    Private Function DisplayWarningMinEquity() As Boolean
        If moAccount Is Nothing Then
        ElseIf moAccount.Display.WarningThresholdMinNetEquity > 0 Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Only the first failing condition is reported, in this order: balance below minimum, net
    ''' equity below minimum, negative loss limit. The order matters because the earlier
    ''' conditions also cause the later ones to fail.
    ''' </summary>
    ReadOnly Property WarningSummary() As String
        Get
            Dim lsText As String = ""
            If moAccount Is Nothing Then
            ElseIf Not DisplayWarningPL() Then
                lsText = ResourceManager.GetResourceString(Me.GetType, "Bal below Min Bal")
            ElseIf Not DisplayWarningMargin() Then
                lsText = ResourceManager.GetResourceString(Me.GetType, "Net Equity below Min Bal")
            ElseIf Not DisplayWarningLL() Then
                lsText = ResourceManager.GetResourceString(Me.GetType, "Negative Loss Limit")
            Else
                ' Each part is included when the account's raw value is above 0, but the
                ' number shown is the clamped property. The PL and LL parts can therefore show
                ' 0 when the matching P&L is not negative. For example, margin 0 and a raw PL
                ' of 1200 with a negative P&L produce " PL:999".
                If moAccount.WarningMargin > 0 Then
                    lsText = "M:" & WarningMargin
                End If
                If moAccount.WarningPL > 0 Then
                    lsText &= " PL:" & WarningPL
                End If
                If moAccount.WarningLossLimit > 0 Then
                    lsText &= " LL:" & WarningLL
                End If
                If moAccount.WarningMinNetEquity > 0 Then
                    lsText &= " E:" & WarningMinEquity
                End If
            End If
            ' Trim removes the leading space left when the margin part is absent. With no
            ' account the result is an empty string.
            Return Trim(lsText)
        End Get
    End Property

    ''' <summary>Return the worst threat to this account.</summary>
    ReadOnly Property WarningWorst() As Integer
        Get
            ' There is no Nothing check here, so the account must be set. The raw values are
            ' compared without clamping, and the minimum net equity warning is not part of the
            ' comparison.
            Dim liWorst As Integer
            liWorst = Math.Max(moAccount.WarningMargin, moAccount.WarningPL)
            liWorst = Math.Max(liWorst, moAccount.WarningLossLimit)
            Return liWorst
        End Get
    End Property

    ''' <summary>
    ''' Ties go to margin first, then P&amp;L, then loss limit. For example, margin 50 and PL 50
    ''' return the margin threshold. Any value that is neither the margin nor the P&amp;L
    ''' warning falls to the loss limit threshold.
    ''' </summary>
    ReadOnly Property WarningThresholdWorst As Integer
        Get
            Dim liWorst As Integer
            liWorst = WarningWorst
            If liWorst = moAccount.WarningMargin Then
                Return moAccount.WarningThresholdMargin
            ElseIf liWorst = moAccount.WarningPL Then
                Return moAccount.WarningThresholdPL
            Else
                Return moAccount.WarningThresholdLossLimit
            End If
        End Get
    End Property

    ''' <summary>Returns the value that equates to the warning level displayed on the P&L balloon.</summary>
    ReadOnly Property WarningThresholdPL() As Integer
        Get
            Return moAccount.WarningThresholdPL
        End Get
    End Property

    ''' <summary>
    ''' Returns the value that equates to the warning level displayed on the Loss Limit balloon.
    ''' </summary>
    ReadOnly Property WarningThresholdLL() As Integer
        Get
            Return moAccount.WarningThresholdLossLimit
        End Get
    End Property

    ''' <summary>
    ''' Returns the value that equates to the warning level displayed on the Margin balloon.
    ''' </summary>
    ReadOnly Property WarningThresholdMargin() As Integer
        Get
            Return moAccount.WarningThresholdMargin
        End Get
    End Property

    ''' <summary>
    ''' Returns the value that equates to the warning level displayed for the minimum NetEquity.
    ''' </summary>
    ReadOnly Property WarningThresholdMinNetEquity() As Integer
        Get
            ' CInt rounds a fractional value to the nearest integer, with halves going to the
            ' even number. It throws OverflowException for a value outside the Integer range.
            Return CInt(moAccount.WarningThresholdMinNetEquity)
        End Get
    End Property

    ''' <summary>Return the total number of working orders.</summary>
    ReadOnly Property TotalWorkingOrders() As Integer
        Get
            Return moAccount.TotalWorkingOrders
        End Get
    End Property

    ''' <summary>Total volume in our working orders.</summary>
    ReadOnly Property TotalWorkingVolume() As Integer
        Get
            Return moAccount.TotalWorkingVolume
        End Get
    End Property

    ''' <summary>
    ''' Displayed as 'Bought' only in Account Summary Dialog Trade Summary dialog.
    ''' </summary>
    ReadOnly Property TotalDayBuys() As Integer
        Get
            Return moAccount.TotalDayBuys
        End Get
    End Property

    ''' <summary>
    ''' Displayed as 'Sold' only in Account Summary Dialog Trade Summary dialog
    ''' </summary>
    ReadOnly Property TotalDaySells() As Integer
        Get
            Return moAccount.TotalDaySells
        End Get
    End Property

    ''' <summary>
    ''' P&L Percent (%) is an account row calculated value equaling P&L / Abs (Balance) * 100 which is formatted as a percent with 2 decimals and has a + sign shown when a positive number (e.g. +15.33%).
    ''' </summary>
    ReadOnly Property PLPercent() As String
        Get
            ' A zero balance yields 0, which shows as "0.00%" rather than a division error.
            ' Abs makes the sign follow the P&L only. For example, PL 1533 with Balance -10000
            ' gives "+15.33%". This uses moAccount.PL regardless of the UPL calculation
            ' setting.
            Dim lrPLPC As Double = 0
            If moAccount.Balance <> 0 Then
                lrPLPC = (moAccount.PL / Math.Abs(moAccount.Balance)) * 100
            End If
            ' The plus sign is only added for values above zero. Negative values already carry
            ' their own minus sign from formatting.
            If lrPLPC > 0 Then
                Return String.Format("+{0:F2}%", lrPLPC)
            Else
                Return String.Format("{0:F2}%", lrPLPC)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the Parent Account's total realized and unrealized P&L.
    ''' </summary>
    ReadOnly Property ParentAccountPL() As Decimal
        Get
            Dim lrParentPL As Decimal
            lrParentPL = moAccount.ParentAccountRPL + moAccount.ParentAccountUPL
            Return lrParentPL
        End Get
    End Property

    ''' <summary>
    ''' Returns the Parent Accounts net equity.
    ''' </summary>
    ReadOnly Property ParentAccountNetEquity() As Decimal
        Get
            Dim lrNetEquity As Decimal
            ' Premium is always added here, because there is no UsePremium check as there is
            ' in the account-level net equity. For example, balance 5000, PL 300, premium 20
            ' and fees 10 give 5310.
            lrNetEquity = moAccount.ParentAccountBalance + ParentAccountPL + moAccount.ParentAccountPremium - moAccount.ParentAccountFeesAndCommissions
            Return lrNetEquity
        End Get
    End Property

    ''' <summary>
    ''' Friend restricts creation to this assembly. Most members read poAccount without a check,
    ''' so it must not be Nothing. Only the warning members guard against it.
    ''' </summary>
    Friend Sub New(poHost As Host, poAccount As Account)
        moHost = poHost
        moAccount = poAccount
    End Sub

End Class
