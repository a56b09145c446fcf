''' <summary>
''' Defines a real trading account (corresponds to T4.Account.Account)
''' </summary>
Public Class AccountReal
    Inherits Account

    ''' <summary>
    ''' Latest account details message. It starts as a fresh instance so that the properties read
    ''' default values before any details arrive. The constructor seeds the identity fields into it,
    ''' and ProcessAccountDetails replaces the whole object, so those identity fields then come from
    ''' the received message.
    ''' </summary>
    Private moDetails As New Messages.MsgAccountDetails
    ''' <summary>
    ''' Latest group snapshot. It is read only through the ParentAccount properties, and only while
    ''' moDetails.GroupName is not empty.
    ''' </summary>
    Private moGroupSnapshot As New Messages.MsgAccountGroupSnapshot
    ''' <summary>
    ''' Latest account update message, the source of the running figures such as Balance, Margin,
    ''' RPL, Premium, the deltas and Status. ProcessAccountUpdate replaces it as a whole.
    ''' </summary>
    Private moUpdate As New Messages.MsgAccountUpdate2
    ''' <summary>
    ''' Highest value returned by the position list's ProcessOrderUpdate; Math.Max in
    ''' ProcessOrderUpdate keeps it from moving backwards.
    ''' </summary>
    Private mlLastUpdate As Long = 0

    Public Overrides ReadOnly Property AccountNumber As String
        Get
            ' Comes from the details' Account field, which is separate from AccountID.
            Return moDetails.Account
        End Get
    End Property

    Public Overrides ReadOnly Property ParentAccountName As String
        Get
            Return moDetails.GroupName
        End Get
    End Property

    Public Overrides ReadOnly Property ParentAccountStatus As String
        Get
            ' The snapshot is never cleared, so gating on GroupName stops an earlier group's
            ' status being reported once the details show no group; in that case the result is an
            ' empty string.
            If moDetails.GroupName <> "" Then
                Return moGroupSnapshot.Status.ToString
            Else
                Return ""
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property ParentAccountMargin As Double
        Get
            ' Same gate as the status: with no group name this gives 0 regardless of what the
            ' stored snapshot holds. The other ParentAccount figures below follow the same
            ' pattern.
            If moDetails.GroupName <> "" Then
                Return moGroupSnapshot.Margin
            Else
                Return CDbl(0)
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property ParentAccountBalance As Double
        Get
            If moDetails.GroupName <> "" Then
                Return moGroupSnapshot.Balance
            Else
                Return CDbl(0)
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property ParentAccountAvailableCash As Double
        Get
            If moDetails.GroupName <> "" Then
                Return moGroupSnapshot.AvailableCash
            Else
                Return CDbl(0)
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property ParentAccountFeesAndCommissions As Double
        Get
            If moDetails.GroupName <> "" Then
                Return moGroupSnapshot.FeesAndCommissions
            Else
                Return CDbl(0)
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property ParentAccountRPL As Double
        Get
            If moDetails.GroupName <> "" Then
                Return moGroupSnapshot.RPL
            Else
                Return CDbl(0)
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property ParentAccountUPL As Double
        Get
            If moDetails.GroupName <> "" Then
                Return moGroupSnapshot.UPL
            Else
                Return CDbl(0)
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property ParentAccountOvernightUPL As Double
        Get
            If moDetails.GroupName <> "" Then
                Return moGroupSnapshot.OvernightUPL
            Else
                Return CDbl(0)
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property ParentAccountPremium As Double
        Get
            If moDetails.GroupName <> "" Then
                Return moGroupSnapshot.Premium
            Else
                Return CDbl(0)
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AccountID As String
        Get
            Return moDetails.AccountID
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Return moDetails.DisplayName
        End Get
    End Property

    Public Overrides ReadOnly Property AccountName As String
        Get
            Return moDetails.AccountName
        End Get
    End Property
    Public Overrides ReadOnly Property ActiveTimeStart As String
        Get
            Return moDetails.ActiveTimeStart
        End Get
    End Property
    Public Overrides ReadOnly Property ActiveTimeStop As String
        Get
            Return moDetails.ActiveTimeStop
        End Get
    End Property
    ''' <summary>
    ''' Balance and the other running figures come from moUpdate, while limits and settings come
    ''' from moDetails, so each reflects a different message type.
    ''' </summary>
    Public Overrides ReadOnly Property Balance As Decimal
        Get
            Return moUpdate.Balance
        End Get
    End Property
    Public Overrides ReadOnly Property Delayed As Boolean
        Get
            Return moDetails.Delayed
        End Get
    End Property
    Public Overrides ReadOnly Property Deleted As Boolean
        Get
            Return moDetails.Deleted
        End Get
    End Property
    Public Overrides ReadOnly Property Enabled As AccountEnabled
        Get
            Return moDetails.Enabled
        End Get
    End Property
    Public Overrides ReadOnly Property Firm As String
        Get
            Return moDetails.Firm
        End Get
    End Property
    Public Overrides ReadOnly Property LossLimit As Decimal
        Get
            Return moDetails.LossLimit
        End Get
    End Property
    Public Overrides ReadOnly Property LossLimitPC As Integer
        Get
            Return moDetails.LossLimitPC
        End Get
    End Property
    Public Overrides ReadOnly Property DayLossLimit As Decimal
        Get
            Return moDetails.DayLossLimit
        End Get
    End Property
    Public Overrides ReadOnly Property DayLossLimitPC As Integer
        Get
            Return moDetails.DayLossLimitPC
        End Get
    End Property
    Public Overrides ReadOnly Property Margin As Decimal
        Get
            Return moUpdate.Margin
        End Get
    End Property
    Public Overrides ReadOnly Property AutoLiqAlertingMargin As Decimal
        Get
            Return moUpdate.AlertingMargin
        End Get
    End Property
    Public Overrides ReadOnly Property PrevMargin As Decimal
        Get
            Return moUpdate.PrevMargin
        End Get
    End Property
    Public Overrides ReadOnly Property Delta As Decimal?
        Get
            ' Adds the update's FilledDelta to the overridable WorkingDelta. Because both are
            ' nullable, the sum is Nothing if either side is Nothing; for example, filled 5 and
            ' working -2 gives 3.
            Return moUpdate.FilledDelta + Me.WorkingDelta
        End Get
    End Property
    Public Overrides ReadOnly Property FilledDelta As Decimal?
        Get
            Return moUpdate.FilledDelta
        End Get
    End Property
    Public Overrides ReadOnly Property WorkingDelta As Decimal?
        Get
            Return moUpdate.WorkingDelta
        End Get
    End Property
    Public Overrides ReadOnly Property MarginPC As Integer
        Get
            Return moDetails.MarginPC
        End Get
    End Property
    Public Overrides ReadOnly Property MaxClipSize As Integer
        Get
            Return moDetails.MaxClipSize
        End Get
    End Property

    Public Overrides ReadOnly Property MP As Decimal
        Get
            Return moUpdate.MP
        End Get
    End Property
    Public Overrides ReadOnly Property Premium As Decimal
        Get
            Return moUpdate.Premium
        End Get
    End Property

    Public Overrides ReadOnly Property MaxPosition As Integer
        Get
            Return moDetails.MaxPosition
        End Get
    End Property

    Public Overrides ReadOnly Property MaxAccountPosition As Integer
        Get
            Return moDetails.MaxAccountPosition
        End Get
    End Property

    Public Overrides ReadOnly Property MinBalance As Decimal
        Get
            Return moDetails.MinBalance
        End Get
    End Property
    Public Overrides ReadOnly Property OrderRouting As Boolean
        Get
            Return moDetails.OrderRouting
        End Get
    End Property
    Public Overrides ReadOnly Property OvernightMarginPC As Integer
        Get
            Return moDetails.OvernightMarginPC
        End Get
    End Property
    Public Overrides ReadOnly Property OvernightUPL As Decimal
        Get
            Return moUpdate.OvernightUPL
        End Get
    End Property
    Public Overrides ReadOnly Property PLRollover As Boolean
        Get
            Return moDetails.PLRollover
        End Get
    End Property
    Public Overrides ReadOnly Property PositionRollover As Boolean
        Get
            Return moDetails.PositionRollover
        End Get
    End Property
    Public Overrides ReadOnly Property PreTradeDisabled As Boolean
        Get
            Return moDetails.PreTradeDisabled
        End Get
    End Property
    Public Overrides ReadOnly Property RPL As Decimal
        Get
            Return moUpdate.RPL
        End Get
    End Property
    Public Overrides ReadOnly Property Status As AccountStatus
        Get
            ' The update's status is shown only once the base class reports Complete, except for
            ' WaitingForPrices, which passes through earlier. Before completion, any other status,
            ' for example one the server sent early, is reported as NoStatus.
            If Complete OrElse moUpdate.Status = AccountStatus.WaitingForPrices Then
                Return moUpdate.Status
            Else
                Return AccountStatus.NoStatus
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property WarningThresholdLossLimit As Integer
        Get
            Return moDetails.WarningThresholdLossLimit
        End Get
    End Property
    Public Overrides ReadOnly Property WarningThresholdMargin As Integer
        Get
            Return moDetails.WarningThresholdMargin
        End Get
    End Property
    Public Overrides ReadOnly Property WarningThresholdPL As Integer
        Get
            Return moDetails.WarningThresholdPL
        End Get
    End Property
    Public Overrides ReadOnly Property WarningThresholdMinNetEquity As Double
        Get
            Return moDetails.WarningThresholdMinNetEquity
        End Get
    End Property

    Public Overrides ReadOnly Property UsePremiumForMargin As Boolean
        Get
            Return moDetails.UsePremiumForMargin
        End Get
    End Property

    Friend Overrides ReadOnly Property LastUpdate As Long
        Get
            Return mlLastUpdate
        End Get
    End Property
    Public Overrides ReadOnly Property Mode As AccountMode
        Get
            Return moDetails.Mode
        End Get
    End Property
    Public Overrides ReadOnly Property FeesAndCommissions As Decimal
        Get
            Return moUpdate.FeesAndCommissions
        End Get
    End Property

    Public Overrides ReadOnly Property WideMarket As Integer
        Get
            Return moDetails.WideMarket
        End Get
    End Property
    Public Overrides ReadOnly Property PriceBanding As Integer
        Get
            Return moDetails.PriceBanding
        End Get
    End Property
    Public Overrides ReadOnly Property RiskDetails As RiskDetails
        Get
            ' The wrapper is built lazily from the current details and cached;
            ' ProcessAccountDetails resets the cache, so the next read wraps the new message.
            If moRiskDetails Is Nothing Then
                moRiskDetails = New RiskDetails(moDetails.RiskDetails)
            End If
            Return moRiskDetails
        End Get
    End Property
    ''' <summary>
    ''' Cache for RiskDetails; Nothing means it must be rebuilt from moDetails.
    ''' </summary>
    Private moRiskDetails As RiskDetails
    Public Overrides ReadOnly Property UsePLForMargin As Boolean
        Get
            Return moDetails.UsePLForMargin
        End Get
    End Property
    Public Overrides ReadOnly Property MarginType As AccountMarginType
        Get
            Return moDetails.MarginType
        End Get
    End Property
    Public Overrides ReadOnly Property ImportedNetLiq As Decimal
        Get
            Return moUpdate.ImportedNetLiq
        End Get
    End Property
    Public Overrides ReadOnly Property ImportedNetLiqDate As Date
        Get
            Return moUpdate.ImportedNetLiqDate
        End Get
    End Property
    Public Overrides ReadOnly Property PrevImportedNetLiq As Decimal
        Get
            Return moUpdate.PrevImportedNetLiq
        End Get
    End Property
    Public Overrides ReadOnly Property PrevImportedNetLiqDate As Date
        Get
            Return moUpdate.PrevImportedNetLiqDate
        End Get
    End Property
    Public Overrides ReadOnly Property MarginTime As DateTime
        Get
            Return moUpdate.MarginTime
        End Get
    End Property

    ''' <summary>
    ''' Seeds the identity fields into the empty details message so that AccountID, AccountNumber,
    ''' AccountName and DisplayName work before the first details message arrives. The position list
    ''' is a PositionListReal because the order and position handlers below cast moPositions to that
    ''' type.
    ''' </summary>
    Friend Sub New(poHost As Host, psAccountID As String, psAccount As String, Optional psAccountName As String = "", Optional psDisplayName As String = "")
        MyBase.New(poHost, Account.AccountType.Real)
        moDetails.AccountID = psAccountID
        moDetails.Account = psAccount
        moDetails.AccountName = psAccountName
        moDetails.DisplayName = psDisplayName
        moPositions = New PositionListReal(Me.Host, Me)

    End Sub

    Friend Overrides Sub Validate(poAction As OrderAction)
    End Sub

    Friend Sub ProcessAccountComplete()
        RaiseAccountComplete()
    End Sub

    Friend Sub ProcessAccountDetails(poMessage As Messages.MsgAccountDetails)
        ' The whole message is replaced, so any field the server leaves unset reverts to that
        ' message's default, including the values seeded by the constructor.
        moDetails = poMessage
        ' Drops the cached RiskDetails before raising the event, so listeners reading RiskDetails
        ' see the new details.
        moRiskDetails = Nothing
        RaiseAccountDetails()
    End Sub

    Friend Sub ProcessAccountGroupSnapshot(poMessage As Messages.MsgAccountGroupSnapshot)
        moGroupSnapshot = poMessage
        ' Raises the same AccountUpdate event as an account update, so listeners re-read every
        ' figure rather than learning which message changed.
        RaiseAccountUpdate(False)
    End Sub

    Friend Sub ProcessAccountUpdate(poMessage As Messages.MsgAccountUpdate2)
        ' Stored before the event is raised, so handlers read the new figures.
        moUpdate = poMessage
        RaiseAccountUpdate(False)
    End Sub

    Friend Sub ProcessAccountNotify(poMessage As Messages.MsgAccountNotify)
        RaiseAccountNotify(poMessage.Text, poMessage.Important)
    End Sub

    Friend Function ProcessAccountPosition(poMessage As Messages.MsgAccountPosition2) As Position
        ' Delegates to the position list and returns whatever position it produced for this
        ' message.
        Return CType(moPositions, PositionListReal).ProcessPosition(poMessage)
    End Function

    Friend Sub ProcessOrderUpdate(poMessage As Messages.MsgOrderUpdateMultiD)
        ' Passes Complete so that the position list can tell updates arriving before the account
        ' finished loading from later ones.
        Dim llUpdate As Long = CType(moPositions, PositionListReal).ProcessOrderUpdate(poMessage, Complete)
        ' Math.Max keeps the largest value seen; for example, a stored 120 followed by a returned
        ' 100 stays 120.
        mlLastUpdate = Math.Max(mlLastUpdate, llUpdate)
    End Sub

    Friend Sub ProcessOrderPerformance(poMessage As Messages.MsgOrderPerformance3)
        ' Like ProcessOrderUpdate, passes Complete, but the position list returns no value to
        ' track here.
        CType(moPositions, PositionListReal).ProcessOrderPerformance(poMessage, Complete)
    End Sub

    Friend Sub ProcessOrderHistory(poMessage As Messages.MsgOrderHistory2)
        CType(moPositions, PositionListReal).ProcessOrderHistory(poMessage)
    End Sub

    Friend Sub ProcessOrderTradeHistoryResponse(poMessage As Messages.MsgOrderTradeHistoryResponse)
        ' Wraps the response in an OrderTradeHistory bound to this host and raises it on the
        ' account; the position list is not involved.
        RaiseOrderTradeHistory(New OrderTradeHistory(Me.Host, poMessage))
    End Sub

    Friend Sub ProcessAccountDayChange(poMessage As Messages.MsgAccountDayChange)
        ' The day change is handled entirely by the position list; the account-level figures are
        ' left as they are until the next update message.
        CType(moPositions, PositionListReal).ProcessDayChange(poMessage)
    End Sub


End Class
