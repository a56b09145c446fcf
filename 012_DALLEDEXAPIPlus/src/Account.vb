' Holds one trading account's state as an abstract base. Derived classes supply the account-level
' figures through the MustOverride properties. This class adds up its positions into cached P&L
' sums, order totals and warning percentages, and re-raises position and order events with itself
' as the account. Position events arrive through the WithEvents moPositions list; each one reruns
' CalcTotals (unless only UPL moved) and then CalculateUPL, which in turn reruns CalcWarning.
' Completion is a flag set by RaiseAccountComplete and cleared on connection setup or teardown, or
' when an update finds the status Archived or Reporting; while it is clear, no AccountUpdate or
' AccountDetails events go out. A separate CalculateUPLAsync pass sums nullable per-position UPL
' variants for display and leaves the main P&L sums alone.
Imports T4.Data
Imports T4.Core
Imports T4.Message
Imports T4.Extensions
Imports T4.Client

''' <summary>
''' Both CompareTo overloads order accounts by AccountNumber; the constructor does not assign
''' moPositions, so the position list must come from a derived class.
''' </summary>
Public MustInherit Class Account
    Implements IComparable

    Implements IComparable(Of Account)


#Region "Enums"

    ''' <summary>
    ''' Account type
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum AccountType

        Real = 0

        [Group] = 1

        Admin = 2

        Paper = 3

        [Global] = 4

    End Enum


#End Region

#Region "Events"

    Public Event AccountDetails(ByVal poAccount As Account)

    Public Event AccountComplete(ByVal poAccount As Account)

    ''' <summary>
    ''' pbDueToPosition is True when the update comes from moPositions_PositionUpdate and False for
    ''' account-level updates.
    ''' </summary>
    Public Event AccountUpdate(ByVal poAccount As Account, ByVal pbDueToPosition As Boolean)

    Public Event AccountGroupSnapshot(ByVal poAccount As Account)

    Public Event AccountNotify(ByVal poAccount As Account, ByVal psText As String, ByVal pbImportant As Boolean)


    ' position
    Public Event PositionUpdate(ByVal poAccount As Account, ByVal poPosition As Position)

    ' orders
    Public Event OrderAdded(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)

    ''' <summary>
    ''' This order event uses the sender/EventArgs form instead of the account-first signature, and
    ''' its args carry the silent flag passed to RaiseOrderUpdate.
    ''' </summary>
    Public Event OrderUpdate(ByVal sender As Object, ByVal e As OrderUpdateEventArgs)

    Public Event OrderRemoved(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)

    Public Event OrderFill(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Trade)

    Public Event OrderFillLeg(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg)

    Public Event OrderPerformance(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList, ByVal penResponse As ResponsePending)

    ' db
    Public Event OrderTradeHistory(ByVal poAccount As Account, ByVal poHistory As OrderTradeHistory)


#End Region

#Region "Members"

    Private moHost As Host


    Private menType As Account.AccountType

    ''' <summary>
    ''' Gates AccountUpdate and AccountDetails. It is set only in RaiseAccountComplete and cleared
    ''' on connection initialise or de-initialise, or when an update finds the status Archived or
    ''' Reporting.
    ''' </summary>
    Private mbComplete As Boolean = False

    ''' <summary>
    ''' Assigned by derived types; the Handles clauses below attach to whichever list is assigned.
    ''' Every calculation method iterates it, so it must be set before any of them run.
    ''' </summary>
    Protected WithEvents moPositions As PositionList

    Private moDisplay As AccountDisplay

    ' P&L total
    ' here so to display and precalc
    Private mdecUPL, mdecUPLT, mdecDayUPL, mdecDayUPLT, mdecDayRPL As Decimal

    ''' <summary>
    ''' Warning percentages written by CalcWarning, each replaced only when its recomputed value
    ''' differs so the change can be reported.
    ''' </summary>
    Private miWarningPL As Integer

    Private miWarningLossLimit As Integer

    Private miWarningMargin As Integer

    Private miWarningMinNetEquity As Integer

    ' order totals
    ' here so to display and precalc
    Private mbHasOrders As Boolean
    ''' <summary>
    ''' Rebuilt from scratch by CalcTotals; they keep their last values when a position update
    ''' carries only a UPL change.
    ''' </summary>
    Private miTotalWorkingOrders As Integer
    Private miTotalWorkingVolume As Integer
    Private miTotalDayBuys As Integer
    Private miTotalDaySells As Integer


    ''' <summary>
    ''' Created on the first call to Report or Orderbook and reused after that.
    ''' </summary>
    Private moReport As AccountReport = Nothing
    Private moOrderbook As OrderbookAccount = Nothing

    ' positions (UPL)
    Private mdecUPLCurDayHeldSettle As Decimal?
    ''' <summary>
    ''' Written only by CalculateUPLAsync, and only when some position reported a change and a total
    ''' differs; they are kept apart from the main UPL sums above.
    ''' </summary>
    Private mdecUPLPrevDayHeldSettleSettle As Decimal?
    Private mdecUPLCurDayMidPrice As Decimal?
    Private mdecUPLPrevDayMidPrice As Decimal?
    Private mdecUPLCurDayTheo As Decimal?
    Private mdecUPLPrevDayTheo As Decimal?
    Private mdecUPLTotalMidPrice As Decimal?
    Private mdecUPLTotalSettle As Decimal?
    Private mdecUPLTotalTheo As Decimal?

#End Region

#Region "T4 Properties"

    ''' <summary>
    ''' The figures below come from the derived class; this class only reads them in its P&amp;L,
    ''' available cash and warning calculations.
    ''' </summary>
    Public MustOverride ReadOnly Property AccountID As String

    Public MustOverride ReadOnly Property AccountNumber As String

    Public MustOverride ReadOnly Property DisplayName As String

    Public MustOverride ReadOnly Property AccountName As String

    ' master
    Public MustOverride ReadOnly Property ParentAccountBalance As Double

    Public MustOverride ReadOnly Property ParentAccountMargin As Double

    Public MustOverride ReadOnly Property ParentAccountName As String

    Public MustOverride ReadOnly Property ParentAccountStatus As String

    Public MustOverride ReadOnly Property ParentAccountAvailableCash As Double

    Public MustOverride ReadOnly Property ParentAccountFeesAndCommissions As Double

    Public MustOverride ReadOnly Property ParentAccountUPL As Double

    Public MustOverride ReadOnly Property ParentAccountRPL As Double

    Public MustOverride ReadOnly Property ParentAccountOvernightUPL As Double

    Public MustOverride ReadOnly Property ParentAccountPremium As Double

    Public MustOverride ReadOnly Property Enabled As AccountEnabled

    Public MustOverride ReadOnly Property Delayed As Boolean

    ''' <summary>
    ''' It is not recommended to use this property to check if account is available, 
    ''' since is deprecated field, and archived accounts can still be in system (check Status in that case)
    ''' </summary>
    Public MustOverride ReadOnly Property Deleted As Boolean

    ' limits
    Public MustOverride ReadOnly Property MaxClipSize As Integer

    Public MustOverride ReadOnly Property MaxPosition As Integer

    Public MustOverride ReadOnly Property MaxAccountPosition As Integer

    Public MustOverride ReadOnly Property PreTradeDisabled As Boolean

    Public MustOverride ReadOnly Property PositionRollover As Boolean

    Public MustOverride ReadOnly Property PLRollover As Boolean

    Public MustOverride ReadOnly Property MinBalance As Decimal

    Public MustOverride ReadOnly Property MarginPC As Integer

    Public MustOverride ReadOnly Property OvernightMarginPC As Integer

    Public MustOverride ReadOnly Property LossLimit As Decimal

    Public MustOverride ReadOnly Property DayLossLimit As Decimal

    Public MustOverride ReadOnly Property LossLimitPC As Integer

    Public MustOverride ReadOnly Property DayLossLimitPC As Integer

    ' status
    Public MustOverride ReadOnly Property Status As AccountStatus

    Public MustOverride ReadOnly Property Balance As Decimal

    Public MustOverride ReadOnly Property RPL As Decimal

    Public MustOverride ReadOnly Property OvernightUPL As Decimal

    Public MustOverride ReadOnly Property Margin As Decimal

    Public MustOverride ReadOnly Property AutoLiqAlertingMargin As Decimal


    Public MustOverride ReadOnly Property PrevMargin As Decimal

    Public MustOverride ReadOnly Property Delta As Decimal?

    Public MustOverride ReadOnly Property FilledDelta As Decimal?

    Public MustOverride ReadOnly Property WorkingDelta As Decimal?

    Public MustOverride ReadOnly Property MP As Decimal

    Public MustOverride ReadOnly Property Premium As Decimal

    ' settings
    Public MustOverride ReadOnly Property UsePLForMargin As Boolean

    Public MustOverride ReadOnly Property OrderRouting As Boolean

    ' schedule
    Public MustOverride ReadOnly Property ActiveTimeStart As String

    Public MustOverride ReadOnly Property ActiveTimeStop As String

    ' warning thresholds
    Public MustOverride ReadOnly Property WarningThresholdPL As Integer

    Public MustOverride ReadOnly Property WarningThresholdLossLimit As Integer

    Public MustOverride ReadOnly Property WarningThresholdMargin As Integer

    Public MustOverride ReadOnly Property WarningThresholdMinNetEquity As Double

    Public MustOverride ReadOnly Property UsePremiumForMargin As Boolean

    Public MustOverride ReadOnly Property Firm As String

    Friend MustOverride ReadOnly Property LastUpdate As Long

    Public MustOverride ReadOnly Property Mode As AccountMode

    Public MustOverride ReadOnly Property FeesAndCommissions As Decimal

    Public MustOverride ReadOnly Property WideMarket As Integer

    Public MustOverride ReadOnly Property PriceBanding As Integer

    Public MustOverride ReadOnly Property RiskDetails As RiskDetails

    ''' <summary>
    ''' Maps from SPAN margin type (from ICEERManager config db via T4ICEER System) - SPAN_MARGIN_TYPE
    ''' </summary>
    ''' <value>The margin type.</value>
    Public MustOverride ReadOnly Property MarginType As AccountMarginType

    Public MustOverride ReadOnly Property ImportedNetLiq As Decimal

    Public MustOverride ReadOnly Property ImportedNetLiqDate As Date

    Public MustOverride ReadOnly Property PrevImportedNetLiq As Decimal


    Public MustOverride ReadOnly Property PrevImportedNetLiqDate As Date

    Public MustOverride ReadOnly Property MarginTime As Date



#End Region

#Region "Validation (Internal Use)"

    ''' <summary>
    ''' Implemented by derived classes to check an order action against the account; being Friend,
    ''' it is reachable only from within this assembly.
    ''' </summary>
    Friend MustOverride Sub Validate(ByVal poAction As OrderAction)

#End Region

#Region "Properties"

    Public ReadOnly Property Host As Host
        Get
            Return moHost
        End Get
    End Property

    Public ReadOnly Property Type As AccountType
        Get
            Return menType
        End Get
    End Property

    Public ReadOnly Property Complete As Boolean
        Get
            Return mbComplete
        End Get
    End Property

    Public ReadOnly Property Positions As PositionList
        Get
            Return moPositions
        End Get
    End Property

    Public ReadOnly Property Display As AccountDisplay
        Get
            Return moDisplay
        End Get
    End Property

    ' p&l
    Public ReadOnly Property PL As Decimal
        Get
            ' Mixes the derived class's account-level RPL with the UPL that CalculateUPL sums from
            ' positions.
            Return RPL + UPL
        End Get
    End Property

    Public ReadOnly Property DayPL As Decimal
        Get
            ' Both parts are position sums cached by CalculateUPL, so the value moves only after
            ' that method has run.
            Return DayRPL + DayUPL
        End Get
    End Property

    Public ReadOnly Property DayRPL As Decimal
        Get
            Return mdecDayRPL
        End Get
    End Property

    Public ReadOnly Property UPL As Decimal
        Get
            Return mdecUPL
        End Get
    End Property

    Public ReadOnly Property DayUPL As Decimal
        Get
            Return mdecDayUPL
        End Get
    End Property

    ' traded p&l
    Public ReadOnly Property PLTrade As Decimal
        Get
            ' Traded variant: same account RPL, but UPL taken from the positions' UPLTUSD sums.
            Return RPL + UPLTrade
        End Get
    End Property

    Public ReadOnly Property DayPLTrade As Decimal
        Get
            Return DayRPL + DayUPLTrade
        End Get
    End Property

    Public ReadOnly Property UPLTrade As Decimal
        Get
            Return mdecUPLT
        End Get
    End Property

    Public ReadOnly Property DayUPLTrade As Decimal
        Get
            Return mdecDayUPLT
        End Get
    End Property

    ''' <summary>
    ''' Formats as "&lt;AccountNumber&gt; - &lt;display name&gt;"; Display is created in the
    ''' constructor, so it is set for every instance.
    ''' </summary>
    Public Overrides Function ToString() As String
        'T4-2209  Fix auto completion behavior in watch lists grid of ITCH stream (Trader)
        'For the account display name field replace display name by AccountNumber – AccountDisplayName
        Return $"{AccountNumber} - {Display.Name(False)}"
    End Function

    ' orders
    Public ReadOnly Property HasOrders As Boolean
        Get
            Return mbHasOrders
        End Get
    End Property

    Public ReadOnly Property AvailableCash As Decimal
        Get

            ' With P&L for margin, realised and unrealised P&L count toward cash, and premium is
            ' added as well when UsePremium holds.
            If UsePLForMargin Then

                If UsePremium Then

                    ' Premium can only lower cash, because Math.Min drops a positive premium.
                    ' Example: Balance 10000, RPL 500, UPL -200, Margin 3000, Premium -400, fees
                    ' 50 gives 10000+500-200-3000-400-50 = 6850; with Premium +400 the result is
                    ' 7250.
                    Return (((Balance + RPL) + UPL) - Margin + Math.Min(Premium, 0)) - FeesAndCommissions

                Else

                    Return (((Balance + RPL) + UPL) - Margin) - FeesAndCommissions

                End If

            Else

                ' Without P&L for margin, P&L and premium play no part; only balance, margin and
                ' fees count.
                Return (Balance - Margin) - FeesAndCommissions

            End If

        End Get
    End Property

    Public ReadOnly Property WarningPL As Integer
        Get
            Return miWarningPL
        End Get
    End Property

    Public ReadOnly Property WarningLossLimit As Integer
        Get
            Return miWarningLossLimit
        End Get
    End Property

    Public ReadOnly Property WarningMargin As Integer
        Get
            Return miWarningMargin
        End Get
    End Property

    Public ReadOnly Property WarningMinNetEquity As Integer
        Get
            Return miWarningMinNetEquity
        End Get
    End Property


    Public ReadOnly Property TotalWorkingOrders As Integer
        Get
            Return miTotalWorkingOrders
        End Get
    End Property

    Public ReadOnly Property TotalWorkingVolume As Integer
        Get
            Return miTotalWorkingVolume
        End Get
    End Property

    Public ReadOnly Property TotalDayBuys As Integer
        Get
            Return miTotalDayBuys
        End Get
    End Property

    Public ReadOnly Property TotalDaySells As Integer
        Get
            Return miTotalDaySells
        End Get
    End Property


    Public ReadOnly Property UPLCurDayHeldSettle As Decimal?
        Get
            Return mdecUPLCurDayHeldSettle
        End Get
    End Property

    Public ReadOnly Property UPLPrevDayHeldSettleSettle As Decimal?
        Get
            Return mdecUPLPrevDayHeldSettleSettle
        End Get
    End Property

    Public ReadOnly Property UPLCurDayMidPrice As Decimal?
        Get
            Return mdecUPLCurDayMidPrice
        End Get
    End Property

    Public ReadOnly Property UPLPrevDayMidPrice As Decimal?
        Get
            Return mdecUPLPrevDayMidPrice
        End Get
    End Property

    Public ReadOnly Property UPLCurDayTheo As Decimal?
        Get
            Return mdecUPLCurDayTheo
        End Get
    End Property

    Public ReadOnly Property UPLPrevDayTheo As Decimal?
        Get
            Return mdecUPLPrevDayTheo
        End Get
    End Property

    Public ReadOnly Property UPLTotalMidPrice As Decimal?
        Get
            Return mdecUPLTotalMidPrice
        End Get
    End Property

    Public ReadOnly Property UPLTotalSettle As Decimal?
        Get
            Return mdecUPLTotalSettle
        End Get
    End Property

    Public ReadOnly Property UPLTotalTheo As Decimal?
        Get
            Return mdecUPLTotalTheo
        End Get
    End Property


    ''' <summary>
    ''' Clearing and Provisional modes always use premium, ClearingOnly does only when
    ''' UsePremiumForMargin is set, and every other mode does not. This drives both AvailableCash
    ''' and the one-sided option UPL in CalculateUPL.
    ''' </summary>
    Friend ReadOnly Property UsePremium As Boolean
        Get

            Select Case Mode

                Case AccountMode.Clearing
                    Return True
                Case AccountMode.Provisional
                    Return True
                Case AccountMode.ClearingOnly
                    If UsePremiumForMargin Then
                        Return True
                    End If
                    Return False
                Case Else
                    Return False

            End Select

        End Get
    End Property


#End Region

#Region "Constructor"

    ''' <summary>
    ''' Create new account class
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub New(ByVal poHost As Host, ByVal penType As AccountType)

        MyBase.New()

        moHost = poHost

        menType = penType

        ' Display gets a back-reference to this account; ToString and CalcWarning read from it.
        moDisplay = New AccountDisplay(moHost, Me)

        ' The account starts incomplete, so no AccountUpdate or AccountDetails fires until
        ' RaiseAccountComplete.
        mbComplete = False

        ' Counted once for each constructed account.
        moHost.Performance.IncrementAccountCount()

    End Sub

#End Region

#Region "Raise Events"

    Protected Sub RaiseAccountDetails()

        Trace.WriteLine("Account::RaiseAccountDetails Account: " & AccountNumber & ", " & AccountID, "T4APIPlus")

        ' Before completion, details are dropped. Once complete, every position recalculates its
        ' own UPL first, and AccountUpdate follows only if the sums or warnings changed.
        If Complete Then
            RaiseEvent AccountDetails(Me)
            If CalculateUPL(True) Then RaiseAccountUpdate(False)
        End If

    End Sub

    Protected Sub RaiseAccountComplete()

        ' The flag goes up before anything else, so later RaiseAccountUpdate calls and
        ' position-driven updates pass their gate. UPL and totals are then computed before any
        ' event, so the AccountDetails and AccountUpdate handlers read current figures, and
        ' positions complete before AccountComplete is raised.
        mbComplete = True

        Trace.WriteLine("Account::RaiseAccountComplete [" & AccountNumber & "] raising Events", "T4APIPlus")

        'calculate the UPL initially
        CalculateUPL(False)

        ' msg totals
        CalcTotals()

        ' details
        RaiseEvent AccountDetails(Me)

        ' account ready
        RaiseEvent AccountUpdate(Me, False)

        ' positions
        moPositions.RaisePositionComplete()

        ' completed
        RaiseEvent AccountComplete(Me)

    End Sub

    Protected Sub RaiseAccountUpdate(Optional pbDueToPosition As Boolean = False)
        ' Nothing is raised while incomplete. UPL is recalculated before raising so handlers see
        ' current sums, even though CalculateUPL's changed result is not used here.
        If mbComplete Then
            'calculate UPL on an account update
            CalculateUPL(False)
            RaiseEvent AccountUpdate(Me, pbDueToPosition)
            Select Case Status
                'NB: if account does not want data, we must complete the account again once data is turned on
                Case AccountStatus.Archived, AccountStatus.Reporting  'T4-9389 : Stop throwing error for delayed accounts which are not Disabled status
                    ' Clearing the flag after raising lets this one update reach handlers. From
                    ' then on, account and position-driven AccountUpdate events stop until
                    ' RaiseAccountComplete runs again.
                    mbComplete = False
            End Select
        End If
    End Sub

    Protected Sub RaiseAccountNotify(ByVal psText As String, pbImportant As Boolean)
        Trace.WriteLine($"Account::RaiseAccountNotify [{AccountNumber}] Text: {psText}", "T4APIPlus")
        RaiseEvent AccountNotify(Me, psText, pbImportant)
    End Sub

    '    ///////////////////////////////////////////////////////////////////////////////



    Protected Sub RaisePositionUpdate(ByVal poAccount As Account, ByVal poPosition As Position)
        ' Passes the given account argument through unchanged, whereas the forwarding handlers
        ' below always pass Me.
        RaiseEvent PositionUpdate(poAccount, poPosition)
    End Sub


    '    ///////////////////////////////////////////////////////////////////////////////

    Protected Sub RaiseOrderTradeHistory(ByVal poHistory As OrderTradeHistory)
        RaiseEvent OrderTradeHistory(Me, poHistory)
    End Sub


    ' orders

    Protected Friend Sub RaiseOrderUpdate(poPosition As Position, poOrders As OrderList.UpdateList, pbSilent As Boolean)
        ' pbSilent travels inside the event args for handlers to inspect.
        RaiseEvent OrderUpdate(Me, New OrderUpdateEventArgs(poPosition, poOrders, pbSilent))
    End Sub

    '///////////////////////////////////////////////////////////////////////////////


    Protected Sub RaiseOrderFill(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Trade)
        RaiseEvent OrderFill(Me, poPosition, poOrder, poTrade)
    End Sub


    '	///////////////////////////////////////////////////////////////////////////////

    Protected Sub RaiseOrderFillLeg(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg)
        RaiseEvent OrderFillLeg(Me, poPosition, poOrder, poTradeLeg)
    End Sub

    '	///////////////////////////////////////////////////////////////////////////////

    Protected Sub RaiseOrderRemoved(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
        RaiseEvent OrderRemoved(Me, poPosition, poOrders)
    End Sub


    '	///////////////////////////////////////////////////////////////////////////////
    ' forward position

    Private Sub moPositions_OrderAdded(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moPositions.OrderAdded
        ' Each forwarding handler below re-raises the list's event with this account added as the
        ' first argument, or as sender for OrderUpdate.
        RaiseEvent OrderAdded(Me, poPosition, poOrders)
    End Sub

    Private Sub moPositions_OrderFill(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Trade) Handles moPositions.OrderFill
        RaiseEvent OrderFill(Me, poPosition, poOrder, poTrade)
    End Sub

    Private Sub moPositions_OrderFillLeg(ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg) Handles moPositions.OrderFillLeg
        RaiseEvent OrderFillLeg(Me, poPosition, poOrder, poTradeLeg)
    End Sub

    Private Sub moPositions_OrderRemoved(ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList) Handles moPositions.OrderRemoved
        RaiseEvent OrderRemoved(Me, poPosition, poOrders)
    End Sub

    Private Sub moPositions_OrderUpdate(sender As Object, e As OrderUpdateEventArgs) Handles moPositions.OrderUpdate
        RaiseEvent OrderUpdate(Me, e)
    End Sub

    ' positions

    Private Sub moPositions_PositionUpdate(ByVal poPosition As Position, ByVal pbUPLOnly As Boolean) Handles moPositions.PositionUpdate

        ' do we need to precalc anything
        If Not pbUPLOnly Then
            ' Totals depend only on orders and day buys and sells, so an update that moved only
            ' UPL skips the rebuild.
            CalcTotals()
        End If

        ' if have complete then account changed
        If CalculateUPL(False) AndAlso mbComplete Then
            ' CalculateUPL runs first in the AndAlso, so sums and warnings stay current even
            ' before completion; only the event is held back.
            RaiseEvent AccountUpdate(Me, True)
        End If

        ' Forwarded whether or not the account is complete and whether or not anything changed.
        RaiseEvent PositionUpdate(Me, poPosition)

    End Sub


    Private Sub moPositions_OrderPerformance(poPosition As Position, poOrders As OrderList.UpdateList, penResponse As ResponsePending) Handles moPositions.OrderPerformance
        RaiseEvent OrderPerformance(Me, poPosition, poOrders, penResponse)
    End Sub

#End Region

#Region "Sub Objects"

    Public Function Report() As AccountReport
        ' Lazily created and cached; every later call returns the same instance.
        If (moReport Is Nothing) Then
            moReport = New AccountReport(moHost, Me)
        End If
        Return (moReport)
    End Function

    Public Function Orderbook() As Orderbook
        If (moOrderbook Is Nothing) Then
            ' Same lazy caching as Report, with the OrderbookAccount returned as an Orderbook.
            moOrderbook = New OrderbookAccount(moHost, Me)
        End If
        Return (moOrderbook)
    End Function

#End Region

#Region "Calculate Warnings"

    ''' <summary>
    ''' Turns the current P&amp;L into four percentage warnings through CalcPC and reports whether
    ''' any stored warning changed. It reads mdecUPL, so CalculateUPL has to store its new sums
    ''' before calling it.
    ''' </summary>
    Private Function CalcWarning() As Boolean

        Dim llHasChanged As Boolean = False

        ' signed forms
        Dim pdecPL = RPL + mdecUPL - FeesAndCommissions
        ' P&L with overnight UPL taken out, used for the day loss limits.
        Dim pdecOvernightUpl = pdecPL - OvernightUPL
        ' Base for the percentages: the balance above the required minimum.
        Dim pdecAvailable = Balance - MinBalance

        ' warning 1 : P&L = losses
        Dim piCalcWarning1 = CalcPC(-pdecPL, pdecAvailable)

        ' Example: PL -2000 with Balance 10000 and MinBalance 0 gives CalcPC(2000, 10000) = 20;
        ' any profit makes the amount negative and the warning 0.
        If (miWarningPL <> piCalcWarning1) Then
            miWarningPL = piCalcWarning1
            llHasChanged = True
        End If

        ' warning 2 : losses > loss limit
        Dim piCalcWarning2a As Integer = If(LossLimit > 0, CalcPC(-pdecPL, LossLimit), 0)
        ' Each limit contributes only when it is positive; the PC variants turn a percentage of
        ' the available balance into an amount. Example: LossLimit 5000 and PL -1000 give 20,
        ' while LossLimitPC 10 on 10000 available gives a limit of 1000 and a warning of 100.
        Dim piCalcWarning2b As Integer = If(DayLossLimit > 0, CalcPC(-pdecOvernightUpl, DayLossLimit), 0)
        Dim piCalcWarning2c As Integer = If(LossLimitPC > 0, CalcPC(-pdecPL, (pdecAvailable * LossLimitPC) / 100), 0)
        Dim piCalcWarning2d As Integer = If(DayLossLimitPC > 0, CalcPC(-pdecOvernightUpl, (pdecAvailable * DayLossLimitPC) / 100), 0)

        ' The stored loss-limit warning is the largest of the four.
        Dim piCalcWarning2 = Math.Max(piCalcWarning2a, piCalcWarning2c)

        piCalcWarning2 = Math.Max(piCalcWarning2, piCalcWarning2b)
        piCalcWarning2 = Math.Max(piCalcWarning2, piCalcWarning2d)

        If (miWarningLossLimit <> piCalcWarning2) Then
            miWarningLossLimit = piCalcWarning2
            llHasChanged = True
        End If

        ' warning 3: margin > p&l
        Dim piCalcWarning3a = CalcPC(Margin, Balance + pdecPL - MinBalance)


        ' Margin as a percentage of equity above the minimum balance; for example, Margin 3000
        ' with Balance 10000, PL 0 and MinBalance 0 gives 30.
        If (miWarningMargin <> piCalcWarning3a) Then
            miWarningMargin = piCalcWarning3a
            llHasChanged = True
        End If


        ' warning 4: net equity < warning threshold min net equity
        Dim pdecNetEquity As Decimal = CType(Display.NetEquity, Decimal)
        ' Inverted: the share of the balance still above the threshold is subtracted from 100.
        ' Example: Balance 10000, MinBalance 0, net equity 9000 and threshold 4000 give 100 -
        ' CalcPC(5000, 10000) = 50; net equity at or below the threshold gives 100. Double
        ' arithmetic is used here because the threshold is a Double.
        Dim piCalcWarning4 = 100 - CalcPC(New Decimal(CDbl(pdecNetEquity) - WarningThresholdMinNetEquity - CDbl(MinBalance)), Balance - MinBalance)

        If (miWarningMinNetEquity <> piCalcWarning4) Then
            miWarningMinNetEquity = piCalcWarning4
            llHasChanged = True
        End If

        Return llHasChanged

    End Function

    ''' <summary>
    ''' Whole percentage of amount against total, never below 0. The total's magnitude is floored at
    ''' 1, so a zero total cannot divide by zero, and a result strictly between 0 and 1 is raised to
    ''' 1. Convert.ToInt32 rounds to the nearest value, ties to even, and any exception yields 0.
    ''' Examples: 250 of 1000 gives 25, 3 of 1000 gives 1, 5 of 0 gives 500.
    ''' </summary>
    Private Function CalcPC(ByVal pdecAmount As Decimal, ByVal pdecTotal As Decimal) As Integer
        Try
            Dim max As Decimal = Math.Max(1, Math.Abs(pdecTotal))
            Dim dec As Decimal = (pdecAmount / max) * 100
            Return If((0 < dec) And (dec < 1), 1, Math.Max(0, Convert.ToInt32(Math.Min(CDbl(dec), Integer.MaxValue))))
        Catch ex As Exception
        End Try
        'THIS MUST BE ZERO and NOT nothing.
        ' listview items get stuck otherwise
        Return 0
    End Function

#End Region


#Region "Calculate P&L (Consolidated Account)"

    ''' <summary>
    ''' Rebuilds the five consolidated sums from every non-cash position, stores them only if one
    ''' differs, then always reruns CalcWarning; it returns True when the sums or warnings changed.
    ''' With pbRecalcPosition, each position recalculates first, cash positions included, since that
    ''' step comes before the cash skip.
    ''' </summary>
    Private Function CalculateUPL(Optional pbRecalcPosition As Boolean = False) As Boolean

        Dim pdecUPL As Decimal = 0, pdecUPLT As Decimal = 0
        Dim pdecDayUPL As Decimal = 0, pdecDayUPLT As Decimal = 0
        Dim pdecDayRPL As Decimal = 0
        Dim lbRet As Boolean = False

        For Each moPosition As Position In moPositions
            If pbRecalcPosition Then moPosition.CalculateUPL(True)
            ' Cash positions add nothing to any sum, including day RPL.
            If moPosition.Market.Type = MarketType.Cash Then
                Continue For
            End If

            ' With premium in use, option UPL is one-sided: a long net keeps only gains, a short
            ' net only losses, and a flat position adds its UPL as is. Example: long at -300 adds
            ' 0, short at +200 adds 0, short at -150 adds -150. Day figures follow the same rule
            ' keyed on DayNet, so they can clamp differently.
            If UsePremium AndAlso moPosition.Market.IsOption Then
                If moPosition.Net > 0 Then
                    pdecUPL += Math.Max(0, moPosition.UPLUSD)
                    pdecUPLT += Math.Max(0, moPosition.UPLTUSD)
                ElseIf moPosition.Net < 0 Then
                    pdecUPL += Math.Min(0, moPosition.UPLUSD)
                    pdecUPLT += Math.Min(0, moPosition.UPLTUSD)
                Else
                    pdecUPL += moPosition.UPLUSD
                    pdecUPLT += moPosition.UPLTUSD
                End If

                'day
                If moPosition.DayNet > 0 Then
                    pdecDayUPL += Math.Max(0, moPosition.DayUPLUSD)
                    pdecDayUPLT += Math.Max(0, moPosition.DayUPLTUSD)
                ElseIf moPosition.DayNet < 0 Then
                    pdecDayUPL += Math.Min(0, moPosition.DayUPLUSD)
                    pdecDayUPLT += Math.Min(0, moPosition.DayUPLTUSD)
                Else
                    pdecDayUPL += moPosition.DayUPLUSD
                    pdecDayUPLT += moPosition.DayUPLTUSD
                End If
            Else
                pdecUPL += moPosition.UPLUSD
                pdecUPLT += moPosition.UPLTUSD
                pdecDayUPL += moPosition.DayUPLUSD
                pdecDayUPLT += moPosition.DayUPLTUSD
            End If

            ' Day RPL is summed unclamped for every non-cash position.
            pdecDayRPL += moPosition.DayRPL

        Next

        '  only update and changed when after complete
        If Not pdecUPL.Equals(mdecUPL) OrElse Not pdecUPLT.Equals(mdecUPLT) _
            OrElse Not pdecDayUPL.Equals(mdecDayUPL) OrElse Not pdecDayUPLT.Equals(mdecDayUPLT) _
            OrElse Not pdecDayRPL.Equals(mdecDayRPL) Then

            ' Equals compares exact decimal values, so any difference, however small, is stored
            ' and reported.
            mdecUPL = pdecUPL
            mdecUPLT = pdecUPLT

            mdecDayUPL = pdecDayUPL
            mdecDayUPLT = pdecDayUPLT
            mdecDayRPL = pdecDayRPL

            lbRet = True

        End If

        ' CalcWarning sits left of a non-short-circuit Or, so warnings are recomputed on every
        ' call from the freshly stored sums.
        lbRet = CalcWarning() Or lbRet

        Return lbRet

    End Function


    ''' <summary>
    ''' It's for getting these UPL info ASAP for UI
    ''' </summary>
    ''' <returns>true if matches were changed</returns>
    Public Function CalculateUPLAsync(ByRef updates As AccountList.PositionUpdateList) As Boolean

        ' Runs each non-cash position's own CalculateUPLAsync and adds the positions that report a
        ' change to updates, unless updates is Nothing. Totals are written only when some position
        ' changed and a total now differs, and True is returned in that case alone; the main UPL
        ' sums and warnings are left untouched.
        Dim pdecUPLCurDayHeldSettle As Decimal?
        Dim pdecUPLPrevDayHeldSettleSettle As Decimal?
        Dim pdecUPLCurDayMidPrice As Decimal?
        Dim pdecUPLPrevDayMidPrice As Decimal?
        Dim pdecUPLCurDayTheo As Decimal?
        Dim pdecUPLPrevDayTheo As Decimal?
        Dim pdecUPLTotalMidPrice As Decimal?
        Dim pdecUPLTotalSettle As Decimal?
        Dim pdecUPLTotalTheo As Decimal?

        Dim lbRet As Boolean = False
        Dim lbChanged As Boolean = False

        For Each moPosition As Position In moPositions
            ' Cash positions are neither recalculated nor counted, matching CalculateUPL.
            If moPosition.Market.Type = MarketType.Cash Then
                Continue For
            End If

            ' Every non-cash position is added into these sums, and a change reported by any
            ' position's own CalculateUPLAsync marks the totals as changed. SumNullable folds
            ' each value into the running total, and every total starts as Nothing.
            If moPosition.CalculateUPLAsync(False) Then
                lbChanged = True

                ' The collection passed in is only appended to here; the reference itself is not
                ' replaced.
                If updates IsNot Nothing Then
                    updates.Add(moPosition.Account, moPosition)
                End If
            End If

            With moPosition
                pdecUPLCurDayHeldSettle = Util.SumNullable(pdecUPLCurDayHeldSettle, .UPLCurDayHeldSettle)
                pdecUPLPrevDayHeldSettleSettle = Util.SumNullable(pdecUPLPrevDayHeldSettleSettle, .UPLPrevDayHeldSettleSettle)
                pdecUPLCurDayMidPrice = Util.SumNullable(pdecUPLCurDayMidPrice, .UPLCurDayMidPrice)
                pdecUPLPrevDayMidPrice = Util.SumNullable(pdecUPLPrevDayMidPrice, .UPLPrevDayMidPrice)
                pdecUPLCurDayTheo = Util.SumNullable(pdecUPLCurDayTheo, .UPLCurDayTheo)
                pdecUPLPrevDayTheo = Util.SumNullable(pdecUPLPrevDayTheo, .UPLPrevDayTheo)
                pdecUPLTotalMidPrice = Util.SumNullable(pdecUPLTotalMidPrice, .UPLTotalMidPrice)
                pdecUPLTotalSettle = Util.SumNullable(pdecUPLTotalSettle, .UPLTotalSettle)
                pdecUPLTotalTheo = Util.SumNullable(pdecUPLTotalTheo, .UPLTotalTheo)
            End With

        Next

        'If It changed
        If lbChanged Then
            ' Nullable Equals treats two Nothing values as equal and Nothing against a value as
            ' different, so a total gaining or losing a value counts as a change.
            If Not mdecUPLCurDayHeldSettle.Equals(pdecUPLCurDayHeldSettle) OrElse Not mdecUPLPrevDayHeldSettleSettle.Equals(pdecUPLPrevDayHeldSettleSettle) _
                OrElse Not mdecUPLCurDayMidPrice.Equals(pdecUPLCurDayMidPrice) OrElse Not mdecUPLPrevDayMidPrice.Equals(pdecUPLPrevDayMidPrice) _
                OrElse Not mdecUPLCurDayTheo.Equals(pdecUPLCurDayTheo) OrElse Not mdecUPLPrevDayTheo.Equals(pdecUPLPrevDayTheo) _
                OrElse Not mdecUPLTotalMidPrice.Equals(pdecUPLTotalMidPrice) OrElse Not mdecUPLTotalSettle.Equals(pdecUPLTotalSettle) _
                OrElse Not mdecUPLTotalTheo.Equals(pdecUPLTotalTheo) Then

                mdecUPLCurDayHeldSettle = pdecUPLCurDayHeldSettle
                mdecUPLPrevDayHeldSettleSettle = pdecUPLPrevDayHeldSettleSettle
                mdecUPLCurDayMidPrice = pdecUPLCurDayMidPrice
                mdecUPLPrevDayMidPrice = pdecUPLPrevDayMidPrice
                mdecUPLCurDayTheo = pdecUPLCurDayTheo
                mdecUPLPrevDayTheo = pdecUPLPrevDayTheo
                mdecUPLTotalMidPrice = pdecUPLTotalMidPrice
                mdecUPLTotalSettle = pdecUPLTotalSettle
                mdecUPLTotalTheo = pdecUPLTotalTheo

                lbRet = True
            End If
        End If

        Return lbRet
    End Function


#End Region

#Region "Calculate Totals"

    ''' <summary>
    ''' Recounts the order figures over all positions into locals, then overwrites all five fields;
    ''' nothing accumulates across calls.
    ''' </summary>
    Private Sub CalcTotals()

        ' orders
        Dim piTotalWorkingOrders = 0
        Dim piTotalWorkingVolume = 0
        Dim piTotalDayBuys = 0
        Dim piTotalDaySells = 0
        Dim pblHasorders As Boolean = False

        For Each moPosition As Position In Positions

            ' working orders

            For Each moOrder As Order In moPosition.Orders

                ' HasOrders becomes true for any order in the list, whatever its status.
                pblHasorders = True

                ' Held orders count as working, in both the order count and the volume.
                If (moOrder.Status = OrderStatus.Working) OrElse (moOrder.Status = OrderStatus.Held) Then
                    piTotalWorkingOrders += 1
                    piTotalWorkingVolume += moOrder.WorkingVolume
                End If
            Next

            ' buys and sells
            If moPosition.Market.ContractType = ContractType.Future Then
                ' Day buys and sells come only from future contracts; other contract types are
                ' left out.
                piTotalDayBuys += moPosition.DayBuys
                piTotalDaySells += moPosition.DaySells
            End If

        Next
        mbHasOrders = pblHasorders
        miTotalWorkingOrders = piTotalWorkingOrders
        miTotalWorkingVolume = piTotalWorkingVolume
        miTotalDayBuys = piTotalDayBuys
        miTotalDaySells = piTotalDaySells


    End Sub

#End Region

    ''' <summary>
    ''' Pulls the working orders of this account's position in the given market when such a position
    ''' exists; any exception is traced and swallowed, so the caller gets no failure signal.
    ''' </summary>
    Public Overridable Sub PullWorkingOrders(market As Market)
        Try
            Dim pos = Positions(market)
            If pos IsNot Nothing Then pos.WorkingOrders().Pull()
        Catch ex As Exception
            Trace.WriteLine("Account::PullWorkingOrders [" & AccountNumber & "] Error: " & ex.ToString(), "T4APIPlus")
        End Try
    End Sub

#Region "Connected"


    Friend Sub InitialiseConnectionData()
        ' After this, the account must go through RaiseAccountComplete again before any account
        ' updates are raised.
        mbComplete = False
    End Sub

    Friend Sub DeInitialiseConnectionData()
        ' A final update goes out while the flag is still set, if it was, so subscribers get the
        ' last state before the flag drops.
        RaiseAccountUpdate(False)
        mbComplete = False
    End Sub


#End Region

    ''' <summary>
    ''' A non-Account argument becomes Nothing through TryCast and so compares as greater (1).
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Return (CompareTo(TryCast(obj, Account)))
    End Function

    Public Function CompareTo(other As Account) As Integer Implements IComparable(Of Account).CompareTo

        ' Nothing sorts before any account, and the same instance compares equal without reading
        ' AccountNumber; otherwise String.CompareTo orders by account number using the current
        ' culture.
        Select Case True
            Case ((other Is Nothing))
                Return (1)
            Case ((Me Is other))
                Return (0)
        End Select

        Return (Me.AccountNumber.CompareTo(other.AccountNumber))

    End Function
End Class
