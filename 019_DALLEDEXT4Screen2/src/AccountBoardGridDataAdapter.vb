' Feeds a two-level stacked grid from the account list. Level 0 rows are accounts and level 1 rows
' are each account's positions, held in AccountData lists that row addresses index into.
' Initialize rebuilds those lists on a pool thread and only then attaches the account list, whose
' events bump per-account and per-position update counters and call MarkUpdated. When the grid
' asks for a row, UpdateRowData compares the counter stamped in slot 0 of the row array with the
' current counter. It refills the array through UpdateAccountData or UpdatePositionData only when
' the two differ or either is negative; moSync guards the lists and index maps.
Imports DALLEDEX.APIPlus
Imports T4.Logging
Imports DALLEDEX.T4Grid.StackedGrid

Imports AccountList = DALLEDEX.APIPlus.AccountList

Public Class AccountBoardGridDataAdapter : Inherits StackedGridDataAdapter : Implements IDisposable

    ''' <summary>
    ''' Slot layout of a level 0 (account) row array: each member's value is the index written by
    ''' UpdateAccountData. UpdateCounter must stay at 0 because UpdateRowData reads data(0) as the
    ''' row's stamped counter. The record count is derived from the largest member, so members
    ''' appended at the end widen the row automatically.
    ''' </summary>
    Public Enum AccountDataIndex
        UpdateCounter
        UniqueID
        AccountName
        AccountNumber
        AccountBalance
        AccountMargin
        AccountPL
        AccountOvernightUPL
        AccountRPL
        AccountUPL
        AccountStatusType
        AccountStatus
        AccountCash
        AccountNetEquity
        AccountMinBalance
        AccountLossLimitPercent
        AccountLossLimit
        AccountAccountID
        AccountFirm
        AccountWarningMargin
        AccountWarningPL
        AccountWarningLL
        AccountWarningSummary
        AccountWarningWorst
        AccountWarningThresholdMargin
        AccountWarningThresholdPL
        AccountWarningThresholdLL
        AccountWarningThresholdWorst
        AccountTotalWorking
        AccountMode
        AccountMP
        AccountMaxPosition
        AccountPremium
        AccountDayPL
        AccountPLPercent
        AccountFeesAndCommissions
        AccountNetDayPL
        AccountNetPL
        AccountTotalFills
        AccountDayPL2
        AccountNetLiq
        AccountImportedNetLiq
        AccountImportedNetLiqDate
        AccountPrevImportedNetLiq
        AccountPrevImportedNetLiqDate
        AccountWorkingDelta
        AccountFilledDelta
        AccountDelta
        AccountFavorite
        AccountNetEquitySettle
        AccountNetEquityMidPoint
        AccountNetEquityTheo
        AccountUPLPrevDayHeldSettleSettle
        AccountUPLCurDayHeldSettle
        AccountUPLPrevDayMidPrice
        AccountUPLCurDayMidPrice
        AccountUPLPrevDayTheo
        AccountUPLCurDayTheo
        AccountUPLTotalSettle
        AccountUPLTotalMidPrice
        AccountUPLTotalTheo
        AccountAutoLiqAlertingMargin
        AccountAutoLiqLowEquityThreshold
        AccountAutoLiqAlertingMarginThreshold
        AccountParentAccountName
        AccountParentAccountBalance
        AccountParentAccountMargin
        AccountParentAccountStatus
        AccountParentAccountAvailableCash
        AccountParentAccountRPL
        AccountParentAccountPremium
        AccountParentAccountUPL
        AccountParentAccountOvernightUPL
        AccountParentAccountFeesAndCommissions
        AccountParentAccountPL
        AccountParentAccountNetEquity
        AccountWarningMinEquity
        AccountWarningThresholdMinEquity
    End Enum

    ''' <summary>
    ''' Slot layout of a level 1 (position) row array, filled by UpdatePositionData. As with
    ''' accounts, UpdateCounter must remain slot 0 for the change check in UpdateRowData, and
    ''' miPositionRecordCount is taken from the largest member value.
    ''' </summary>
    Public Enum PositionDataIndex
        UpdateCounter
        UniqueID
        HasData
        PositionAccountID
        PositionMarketID
        PositionMarket
        PositionPL
        PositionRPL
        PositionUPL
        PositionOvernightUPL
        PositionNet
        PositionBuys
        PositionSells
        PositionWorkingBuys
        PositionWorkingSells
        PositionMargin
        PositionWorst
        PositionAvgFillPrice
        PositionMP
        PositionPremium
        PositionContractID
        PositionDayPL
        ''' <summary>
        ''' This slot holds the Position object itself rather than a display value, so columns or
        ''' renderers can reach the live position.
        ''' </summary>
        Position
        PositionFeesAndCommissions
        PositionAvgLongFillPrice
        PositionAvgShortFillPrice
        PositionPrevMargin
        PositionDayNet
        PositionDayBuys
        PositionDaySells
        PositionDayAvgLongFillPrice
        PositionDayAvgShortFillPrice
        PositionDayRPL
        PositionDayUPL
        PositionDayPL2
        PositionCurrency
        PositionUPLPrevDayHeldSettleSettle
        PositionUPLCurDayHeldSettle
        PositionUPLPrevDayMidPrice
        PositionUPLCurDayMidPrice
        PositionUPLPrevDayTheo
        PositionUPLCurDayTheo
        PositionUPLTotalSettle
        PositionUPLTotalMidPrice
        PositionUPLTotalTheo
        PositionMaxUPL
        PositionMinUPL
        PositionMaxUPLT
        PositionMinUPLT
        PositionMaxUPLS
        PositionMinUPLS
        PositionMaxUPLBid
        PositionMaxUPLOffer
        PositionMinUPLBid
        PositionMinUPLOffer
        PositionMaxUPLTLastTrade
        PositionMaxUPLSSettlement
        PositionMinUPLTLastTrade
        PositionMinUPLSSettlement
        PositionRiskStatus
        PositionAutoLiqAlertingMargin
    End Enum

    ''' <summary>
    ''' Per-account grid state: the account plus its positions in display order. PositionIndexByID
    ''' maps the "AccountID|MarketID" key to the index in Positions, so level 1 row addresses
    ''' resolve through Positions and lookups by key avoid adding duplicates.
    ''' </summary>
    Private Class AccountData
        Public ReadOnly Account As APIPlus.Account
        ''' <summary>
        ''' Set by CommitGridEdit, but UpdateAccountData takes the favorite flag from
        ''' FavoriteAccounts rather than from this property.
        ''' </summary>
        Public Property Favorite As Boolean = False
        Public ReadOnly Positions As New List(Of APIPlus.Position)
        Public ReadOnly PositionIndexByID As New Dictionary(Of String, Integer)
        Public Sub New(poAccount As Account)
            Account = poAccount
        End Sub
    End Class

    ''' <summary>
    ''' Declared WithEvents, so assigning it attaches every Handles moAccounts handler below and
    ''' setting it to Nothing detaches them. InitializeAsync relies on this to receive no events
    ''' while it rebuilds the lists.
    ''' </summary>
    Private WithEvents moAccounts As AccountList
    ''' <summary>
    ''' Level 0 rows in grid order; a row address's first element is an index into this list.
    ''' Entries are only appended or cleared, never removed one at a time, so the indexes stored in
    ''' moAccountDataIndexByID stay valid.
    ''' </summary>
    Private ReadOnly moAccountData As New List(Of AccountData)
    ''' <summary>
    ''' AccountID to index in moAccountData, used by event handlers to find an account's row without
    ''' scanning.
    ''' </summary>
    Private ReadOnly moAccountDataIndexByID As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Current change counter per AccountID. A value of -1 means "not yet stamped" and forces a
    ''' refill on every UpdateRowData; handlers only increment keys that already exist, so an
    ''' account without an entry never gets a counter.
    ''' </summary>
    Private ReadOnly moAccountUpdateCounters As New Concurrent.ConcurrentDictionary(Of String, Integer)
    ''' <summary>
    ''' Current change counter per "AccountID|MarketID" key, with the same -1 and existing-key rules
    ''' as the account counters.
    ''' </summary>
    Private ReadOnly moPositionUpdateCounters As New Concurrent.ConcurrentDictionary(Of String, Integer)
    ''' <summary>
    ''' Lock for moAccountData, moAccountDataIndexByID and each AccountData's lists, taken by grid
    ''' callbacks, event handlers and InitializeAsync alike.
    ''' </summary>
    Private ReadOnly moSync As New Object
    ''' <summary>
    ''' Row width is the highest enum value plus one. For example, if the last member has value 78,
    ''' account arrays need 79 slots (indexes 0 to 78).
    ''' </summary>
    Private ReadOnly miAccountRecordCount As Integer = CInt([Enum].GetValues(GetType(AccountDataIndex)).Cast(Of AccountDataIndex).Max) + 1
    Private ReadOnly miPositionRecordCount As Integer = CInt([Enum].GetValues(GetType(PositionDataIndex)).Cast(Of PositionDataIndex).Max) + 1
    Private mbUpdated As Boolean = False

    ''' <summary>
    ''' FavoriteAccounts keeps the caller's set object, so CommitGridEdit adds and removes IDs
    ''' directly in the caller's collection.
    ''' </summary>
    Public Sub New(poFavoriteAccounts As HashSet(Of String))
        FavoriteAccounts = poFavoriteAccounts
    End Sub


    ''' <summary>
    ''' Clearing the WithEvents field detaches the account list's event handlers, so no further
    ''' counter updates or MarkUpdated calls come from it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        moAccounts = Nothing
    End Sub

    Public ReadOnly Property FavoriteAccounts As HashSet(Of String)

    ''' <summary>
    ''' Lets outside code force a position row to be refilled by bumping its counter. It does
    ''' nothing for unknown keys and does not call MarkUpdated itself.
    ''' </summary>
    Public Overloads Sub RefreshPosition(poPosition As APIPlus.Position)
        If poPosition Is Nothing Then Exit Sub
        ' Same "AccountID|MarketID" key format as every other position lookup in this class.
        Dim lsPositionID As String = String.Format("{0}|{1}", poPosition.Account.AccountID, poPosition.Market.MarketID)
        Dim liPositionUpdateCounter As Integer
        If moPositionUpdateCounters.TryGetValue(lsPositionID, liPositionUpdateCounter) Then
            ' Wraps instead of overflowing. At Integer.MaxValue - 1, adding 1 gives
            ' Integer.MaxValue, and Mod Integer.MaxValue turns that into 0, so the addition can
            ' never overflow. A counter starting at -1 becomes 0 on its first bump.
            liPositionUpdateCounter = (liPositionUpdateCounter + 1) Mod Integer.MaxValue
            moPositionUpdateCounters(lsPositionID) = liPositionUpdateCounter
        End If
    End Sub

    ''' <summary>
    ''' Two levels: 0 for accounts, 1 for positions under each account.
    ''' </summary>
    Public Overrides Function GetLevelCount() As Integer
        Return 2
    End Function

    ''' <summary>
    ''' Tells the grid how many data slots a row array needs at each level; other levels get 0.
    ''' </summary>
    Public Overrides Function GetRecordCount(level As Integer) As Integer
        Select Case level
            Case 0
                Return miAccountRecordCount
            Case 1
                Return miPositionRecordCount
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Points the grid at slot 0 for both levels, which is where UpdateAccountData and
    ''' UpdatePositionData stamp the counter.
    ''' </summary>
    Public Overrides Function GetRowUpdateCounterIndex(level As Integer) As Integer
        Select Case level
            Case 0 : Return AccountDataIndex.UpdateCounter
            Case 1 : Return PositionDataIndex.UpdateCounter
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' Returns the current counter for the addressed row, or -1 when it has no entry. The grid can
    ''' compare it with the counter stamped in its cached row. Address lengths other than 1 or 2
    ''' fall out of the Select and return 0.
    ''' </summary>
    Public Overrides Function GetRowUpdateCounter(rowAddress As RowAddress) As Integer
        Try
            SyncLock moSync
            Select Case rowAddress.Length
                Case 1
                    ' rowAddress(0) indexes moAccountData directly, so an out-of-range address
                    ' throws, is logged and rethrown below.
                    Dim loAccountData = moAccountData(rowAddress(0))
                    Dim liAccountUpdateCounter As Integer
                    If moAccountUpdateCounters.TryGetValue(loAccountData.Account.AccountID, liAccountUpdateCounter) Then
                        Return liAccountUpdateCounter
                    Else
                        Return -1
                    End If
                Case 2
                    Dim loAccountData = moAccountData(rowAddress(0))
                    ' The second address element indexes the account's Positions list, in the
                    ' order positions were added.
                    Dim loPosition = loAccountData.Positions(rowAddress(1))
                    Dim lsPositionID As String = String.Format("{0}|{1}", loPosition.Account.AccountID, loPosition.Market.MarketID)
                    Dim liPositionUpdateCounter As Integer
                    If moPositionUpdateCounters.TryGetValue(lsPositionID, liPositionUpdateCounter) Then
                        Return liPositionUpdateCounter
                    Else
                        Return -1
                    End If
            End Select
            End SyncLock
        Catch ex As Exception
            Tracing.ErrorTrace("AccountBoardGridDataAdapter.GetRowUpdateCounter(), RowAddress: {0}, Error: {1}", rowAddress, ex)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' An empty parent address asks for the number of accounts. A one-element address asks for that
    ''' account's position count, and deeper addresses have no children.
    ''' </summary>
    Public Overrides Function GetRowCount(parentRowAddress As RowAddress) As Integer
        SyncLock moSync
        Select Case parentRowAddress.Length
            Case 0
                Return moAccountData.Count
            Case 1
                Dim loAccountData = moAccountData(parentRowAddress(0))
                Return loAccountData.Positions.Count
            Case Else
                Return 0
        End Select
        End SyncLock
    End Function

    ''' <summary>
    ''' Row IDs match the dictionary keys: the AccountID for accounts and "AccountID|MarketID" for
    ''' positions.
    ''' </summary>
    Public Overrides Function GetRowID(rowAddress As RowAddress) As Object
        SyncLock moSync
        Select Case rowAddress.Length
            Case 1
                Return moAccountData(rowAddress(0)).Account.AccountID
            Case 2
                Dim loAccountData = moAccountData(rowAddress(0))
                Dim loPosition = loAccountData.Positions(rowAddress(1))
                Return String.Format("{0}|{1}", loAccountData.Account.AccountID, loPosition.Market.MarketID)
            Case Else
                Return Nothing
        End Select
        End SyncLock
    End Function

    ''' <summary>
    ''' Called by the grid with a row's cached data array. It refills the array only if the row is
    ''' new or changed, which saves the full field copy on rows whose counters have not moved.
    ''' </summary>
    Public Overrides Sub UpdateRowData(rowAddress As RowAddress, data As Object())
        SyncLock moSync
        Select Case rowAddress.Length
            Case 1
                Dim loAccountData = moAccountData(rowAddress(0))

                ' A fresh array has Nothing in slot 0, which becomes -1 here and forces a fill.
                Dim liAccountUpdateCounterInData As Integer = If(data(0), -1)
                Dim liAccountUpdateCounterInGrid As Integer
                If Not moAccountUpdateCounters.TryGetValue(loAccountData.Account.AccountID, liAccountUpdateCounterInGrid) Then liAccountUpdateCounterInGrid = -1
                ' Refills when either side is -1 or the two differ. For example, if data(0) holds
                ' 4 and the account counter is now 5, the row is refilled and restamped with 5.
                ' With 5 and 5 it is skipped, and a counter still at -1 is refilled every time.
                If liAccountUpdateCounterInData < 0 OrElse liAccountUpdateCounterInGrid < 0 OrElse liAccountUpdateCounterInData <> liAccountUpdateCounterInGrid Then
                    UpdateAccountData(loAccountData.Account, data, liAccountUpdateCounterInGrid)
                End If
                ' UpdateAccountData always stamps slot 0 with an integer once it gets past its
                ' length check, so Nothing here means it exited early without writing the row.
                If data(0) Is Nothing Then Tracing.ErrorTrace("AccountBoardGridDataAdapter.UpdateRowData(), Account failed to update: {0}", rowAddress)

            Case 2
                Dim loAccountData = moAccountData(rowAddress(0))
                Dim loPosition = loAccountData.Positions(rowAddress(1))
                Dim lsPositionID As String = String.Format("{0}|{1}", loPosition.Account.AccountID, loPosition.Market.MarketID)

                Dim liPositionUpdateCounterInData As Integer = If(data(0), -1)
                Dim liPositionUpdateCounterInGrid As Integer
                If Not moPositionUpdateCounters.TryGetValue(lsPositionID, liPositionUpdateCounterInGrid) Then liPositionUpdateCounterInGrid = -1
                If liPositionUpdateCounterInData < 0 OrElse liPositionUpdateCounterInGrid < 0 OrElse liPositionUpdateCounterInData <> liPositionUpdateCounterInGrid Then
                    ' The grid-side counter passed in becomes the new stamp, so the next call with
                    ' the same counter is skipped.
                    UpdatePositionData(loPosition, data, liPositionUpdateCounterInGrid)
                End If
                If data(0) Is Nothing Then Tracing.ErrorTrace("AccountBoardGridDataAdapter.UpdateRowData(), Position failed to update: {0}", rowAddress)

            Case Else
                Tracing.ErrorTrace("AccountBoardGridDataAdapter.UpdateRowData(), Invalid rowAddress: {0}", rowAddress)
        End Select
        End SyncLock
    End Sub

    ''' <summary>
    ''' Placeholder text for an empty level, looked up as a resource by this type. Unknown levels
    ''' get an empty string.
    ''' </summary>
    Public Overrides Function NoRowText(level As Integer) As String
        Select Case level
            Case 0 : Return ResourceManager.GetResourceString(Me.GetType, "No Accounts")
            Case 1 : Return ResourceManager.GetResourceString(Me.GetType, "No Positions")
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Handles only the Favorite checkbox on account rows; any other edit exits at once. Both paths
    ''' leave the function's default result, False.
    ''' </summary>
    Public Overrides Function CommitGridEdit(gridView As StackedGridView, rowAddress As RowAddress, columnDataIndex As Integer, value As Object) As Boolean
        If rowAddress.Length <> 1 OrElse columnDataIndex <> AccountDataIndex.AccountFavorite Then Exit Function

        ' DirectCast requires the edited value to already be a Boolean; any other type throws.
        Dim lblnIsFav As Boolean = DirectCast(value, Boolean)
        Dim loAccountData As AccountData = moAccountData(rowAddress(0))


        If lblnIsFav Then
            ' HashSet.Add and Remove ignore an ID that is already present or absent, so repeated
            ' toggles are harmless.
            FavoriteAccounts.Add(loAccountData.Account.AccountID)
        Else
            FavoriteAccounts.Remove(loAccountData.Account.AccountID)
        End If

        loAccountData.Favorite = lblnIsFav


        ' Bumping the counter makes the next UpdateRowData refill the row, which rereads
        ' FavoriteAccounts into the Favorite slot.
        Dim liAccountUpdateCounter As Integer
        If moAccountUpdateCounters.TryGetValue(loAccountData.Account.AccountID, liAccountUpdateCounter) Then
            liAccountUpdateCounter = (liAccountUpdateCounter + 1) Mod Integer.MaxValue
            moAccountUpdateCounters(loAccountData.Account.AccountID) = liAccountUpdateCounter
        End If
        MarkUpdated()

    End Function

#Region "Event Handlers"

    ''' <summary>
    ''' Adds an account that finished loading after initialization, together with the positions it
    ''' already has. Accounts already known only get their counter bumped.
    ''' </summary>
    Private Sub moAccounts_AccountComplete(poAccount As Account) Handles moAccounts.AccountComplete
        Try
            Dim liAccountIndex As Integer
            SyncLock moSync
            If Not moAccountDataIndexByID.TryGetValue(poAccount.AccountID, liAccountIndex) Then
                Dim loAccountData As New AccountData(poAccount)
                moAccountData.Add(loAccountData)
                ' Stores the index of the entry just appended, keeping the ID map aligned with the
                ' list.
                moAccountDataIndexByID(poAccount.AccountID) = moAccountData.Count - 1

                For Each loPosition As APIPlus.Position In poAccount.Positions
                    Dim lsPositionID As String = String.Format("{0}|{1}", loPosition.Account.AccountID, loPosition.Market.MarketID)
                    loAccountData.Positions.Add(loPosition)
                    loAccountData.PositionIndexByID(lsPositionID) = loAccountData.Positions.Count - 1
                    ' Position counters start at -1 so these rows are filled on every pass until a
                    ' position event bumps them to 0.
                    moPositionUpdateCounters(lsPositionID) = -1
                Next
            End If
            End SyncLock


            Dim liAccountUpdateCounter As Integer
            ' No account counter is created for an account added in this handler, so this bump
            ' applies only to accounts registered by InitializeAsync. Otherwise
            ' GetRowUpdateCounter returns -1 and its row is refilled on every UpdateRowData.
            If moAccountUpdateCounters.TryGetValue(poAccount.AccountID, liAccountUpdateCounter) Then
                liAccountUpdateCounter = (liAccountUpdateCounter + 1) Mod Integer.MaxValue
                moAccountUpdateCounters(poAccount.AccountID) = liAccountUpdateCounter
            End If

            ' Diagnostic tracing that only runs in beta builds.
            If APIPlus.Settings.IsBeta Then Trace.WriteLine($"AccountBoardGridDataAdapter.moAccounts_AccountComplete(), Account={poAccount.AccountNumber} AccountUpdateCounter={liAccountUpdateCounter}", "AccountBoard")

            MarkUpdated()
        Catch ex As Exception
            Tracing.ErrorTrace("AccountBoardGridDataAdapter.moAccounts_AccountComplete(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any account details change invalidates the account row by advancing its counter; the row
    ''' arrays are not touched here.
    ''' </summary>
    Private Sub moAccounts_AccountDetails(poAccount As APIPlus.Account) Handles moAccounts.AccountDetails
        Try

            Dim liAccountUpdateCounter As Integer
            If moAccountUpdateCounters.TryGetValue(poAccount.AccountID, liAccountUpdateCounter) Then
                liAccountUpdateCounter = (liAccountUpdateCounter + 1) Mod Integer.MaxValue
                moAccountUpdateCounters(poAccount.AccountID) = liAccountUpdateCounter
            End If

            If APIPlus.Settings.IsBeta Then Trace.WriteLine($"AccountBoardGridDataAdapter.moAccounts_AccountDetails(), Account={poAccount.AccountNumber} AccountUpdateCounter={liAccountUpdateCounter}", "AccountBoard")

            MarkUpdated()
        Catch ex As Exception
            Tracing.ErrorTrace("AccountBoardGridDataAdapter.moAccounts_AccountDetails(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Account values changed, either directly or through one of its positions; the row is
    ''' invalidated the same way in both cases.
    ''' </summary>
    Private Sub moAccounts_AccountUpdate(poAccount As APIPlus.Account, pbDueToPosition As Boolean) Handles moAccounts.AccountUpdate
        Try

            Dim liAccountUpdateCounter As Integer
            If moAccountUpdateCounters.TryGetValue(poAccount.AccountID, liAccountUpdateCounter) Then
                liAccountUpdateCounter = (liAccountUpdateCounter + 1) Mod Integer.MaxValue
                moAccountUpdateCounters(poAccount.AccountID) = liAccountUpdateCounter
            End If

            If APIPlus.Settings.IsBeta Then Trace.WriteLine($"AccountBoardGridDataAdapter.moAccounts_AccountUpdate(), Account={poAccount.AccountNumber} AccountUpdateCounter={liAccountUpdateCounter}", "AccountBoard")

            MarkUpdated()
        Catch ex As Exception
            Tracing.ErrorTrace("AccountBoardGridDataAdapter.moAccounts_AccountUpdate(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a batch of position changes. Each entry has its own Try, so one failing position
    ''' does not stop the rest, and MarkUpdated runs once after the whole batch.
    ''' </summary>
    Private Sub moAccounts_PositionUpdate(poPositions As AccountList.PositionUpdateList, pblnPNLUpdate As Boolean) Handles moAccounts.PositionUpdate
        For Each loPositionUpdate As AccountList.PositionUpdateList.PositionUpdate In poPositions
            Try
                Dim loPosition As APIPlus.Position = loPositionUpdate.Position
                Dim lsPositionID As String = String.Format("{0}|{1}", loPosition.Account.AccountID, loPosition.Market.MarketID)

                Dim liAccountIndex As Integer
                SyncLock moSync
                If moAccountDataIndexByID.TryGetValue(loPosition.Account.AccountID, liAccountIndex) Then
                    Dim loAccountData = moAccountData(liAccountIndex)
                    Dim liPositionIndex As Integer
                    ' A position not seen before is appended under its account. No counter entry
                    ' is created for it here, so it reports -1 and is refilled every pass until a
                    ' counter exists for its key.
                    If Not loAccountData.PositionIndexByID.TryGetValue(lsPositionID, liPositionIndex) Then
                        loAccountData.Positions.Add(loPosition)
                        loAccountData.PositionIndexByID(lsPositionID) = loAccountData.Positions.Count - 1
                    End If
                Else
                    ' Positions whose account is not in the adapter are logged and skipped for row
                    ' purposes, though their counter is still bumped below if a key exists.
                    Tracing.ErrorTrace("AccountBoardGridDataAdapter.PositionUpdate(), Account [{0}] not found in the adapter account collection.", loPosition.Account.AccountID)
                End If
                End SyncLock

                Dim liPositionUpdateCounter As Integer
                If moPositionUpdateCounters.TryGetValue(lsPositionID, liPositionUpdateCounter) Then
                    liPositionUpdateCounter = (liPositionUpdateCounter + 1) Mod Integer.MaxValue
                    moPositionUpdateCounters(lsPositionID) = liPositionUpdateCounter
                End If

                If APIPlus.Settings.IsBeta Then Trace.WriteLine($"AccountBoardGridDataAdapter.moAccounts_PositionUpdate(), PositionID={lsPositionID} PositionUpdateCounter={liPositionUpdateCounter}", "AccountBoard")
            Catch ex As Exception
                Tracing.ErrorTrace("AccountBoardGridDataAdapter.moAccounts_PositionUpdate(), Error updating position [{0}]: {1}", loPositionUpdate.Position, ex)
            End Try
        Next
        MarkUpdated()
    End Sub

    ''' <summary>
    ''' A new order changes both the account's working totals and the position's working quantities,
    ''' so both rows are invalidated.
    ''' </summary>
    Private Sub moAccounts_OrderAdded(poAccount As Account, poPosition As APIPlus.Position, poOrders As OrderList.UpdateList) Handles moAccounts.OrderAdded
        Try

            Dim liAccountUpdateCounter As Integer
            If moAccountUpdateCounters.TryGetValue(poAccount.AccountID, liAccountUpdateCounter) Then
                liAccountUpdateCounter = (liAccountUpdateCounter + 1) Mod Integer.MaxValue
                moAccountUpdateCounters(poAccount.AccountID) = liAccountUpdateCounter
            End If


            Dim lsPositionID As String = String.Format("{0}|{1}", poPosition.Account.AccountID, poPosition.Market.MarketID)
            Dim liPositionUpdateCounter As Integer
            If moPositionUpdateCounters.TryGetValue(lsPositionID, liPositionUpdateCounter) Then
                liPositionUpdateCounter = (liPositionUpdateCounter + 1) Mod Integer.MaxValue
                moPositionUpdateCounters(lsPositionID) = liPositionUpdateCounter
            End If

            If APIPlus.Settings.IsBeta Then Trace.WriteLine($"AccountBoardGridDataAdapter.moAccounts_OrderAdded(), PositionID={lsPositionID} PositionUpdateCounter={liPositionUpdateCounter}", "AccountBoard")
            MarkUpdated()
        Catch ex As Exception
            Tracing.ErrorTrace("AccountBoardGridDataAdapter.moAccounts_OrderAdded(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Order changes come with event args carrying the account and position; both counters advance
    ''' just as for added orders.
    ''' </summary>
    Private Sub moAccounts_OrderUpdate(sender As Object, e As OrderUpdateEventArgs) Handles moAccounts.OrderUpdate
        Try
            Dim liAccountUpdateCounter As Integer
            If moAccountUpdateCounters.TryGetValue(e.Account.AccountID, liAccountUpdateCounter) Then
                liAccountUpdateCounter = (liAccountUpdateCounter + 1) Mod Integer.MaxValue
                moAccountUpdateCounters(e.Account.AccountID) = liAccountUpdateCounter
            End If

            Dim lsPositionID As String = String.Format("{0}|{1}", e.Position.Account.AccountID, e.Position.Market.MarketID)
            Dim liPositionUpdateCounter As Integer
            If moPositionUpdateCounters.TryGetValue(lsPositionID, liPositionUpdateCounter) Then
                liPositionUpdateCounter = (liPositionUpdateCounter + 1) Mod Integer.MaxValue
                moPositionUpdateCounters(lsPositionID) = liPositionUpdateCounter
            End If

            If APIPlus.Settings.IsBeta Then Trace.WriteLine($"AccountBoardGridDataAdapter.moAccounts_OrderUpdate(), PositionID={lsPositionID} PositionUpdateCounter={liPositionUpdateCounter}", "AccountBoard")
            MarkUpdated()
        Catch ex As Exception
            Tracing.ErrorTrace("AccountBoardGridDataAdapter.moAccounts_OrderUpdate(), Error: {0}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removing orders invalidates the same two rows as adding them.
    ''' </summary>
    Private Sub moAccounts_OrderRemoved(poAccount As Account, poPosition As APIPlus.Position, poOrders As OrderList.UpdateList) Handles moAccounts.OrderRemoved
        Try
            Dim liAccountUpdateCounter As Integer
            If moAccountUpdateCounters.TryGetValue(poAccount.AccountID, liAccountUpdateCounter) Then
                liAccountUpdateCounter = (liAccountUpdateCounter + 1) Mod Integer.MaxValue
                moAccountUpdateCounters(poAccount.AccountID) = liAccountUpdateCounter
            End If

            Dim lsPositionID As String = String.Format("{0}|{1}", poPosition.Account.AccountID, poPosition.Market.MarketID)
            Dim liPositionUpdateCounter As Integer
            If moPositionUpdateCounters.TryGetValue(lsPositionID, liPositionUpdateCounter) Then
                liPositionUpdateCounter = (liPositionUpdateCounter + 1) Mod Integer.MaxValue
                moPositionUpdateCounters(lsPositionID) = liPositionUpdateCounter
            End If

            If APIPlus.Settings.IsBeta Then Trace.WriteLine($"AccountBoardGridDataAdapter.moAccounts_OrderRemoved(), PositionID={lsPositionID} PositionUpdateCounter={liPositionUpdateCounter}", "AccountBoard")
            MarkUpdated()
        Catch ex As Exception
            Tracing.ErrorTrace("AccountBoardGridDataAdapter.moAccounts_OrderRemoved0pt1(), Error: {0}", ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Returns at once; the rebuild runs on a thread-pool thread, so the grid may briefly see empty
    ''' lists until InitializeAsync finishes.
    ''' </summary>
    Public Sub Initialize()
        Threading.ThreadPool.QueueUserWorkItem(AddressOf InitializeAsync)
    End Sub

    ''' <summary>
    ''' Rebuilds all rows from GlobalCore.Accounts. Order matters: events are detached first, the
    ''' lists and counters are cleared and refilled under the lock, and only then is the account
    ''' list attached again.
    ''' </summary>
    Private Sub InitializeAsync(poState As Object)
        Try
            moAccounts = Nothing
            Dim loAccounts = GlobalCore.Accounts
            SyncLock moSync
            moAccountData.Clear()
            moAccountDataIndexByID.Clear()
            ' Clearing the counters also drops keys created by earlier events, so every row starts
            ' again at -1.
            moAccountUpdateCounters.Clear()
            moPositionUpdateCounters.Clear()

            ' When there is no account list, the grid ends up empty but the rest of the sequence
            ' still runs.
            If loAccounts IsNot Nothing Then
                For Each loAccount As APIPlus.Account In loAccounts
                    If APIPlus.Settings.IsBeta Then Trace.WriteLine($"AccountBoardGridDataAdapter.InitializeAsync(), Account={loAccount.AccountNumber}", "AccountBoard")
                    Dim loAccountData As New AccountData(loAccount)
                    moAccountData.Add(loAccountData)
                    moAccountDataIndexByID(loAccount.AccountID) = moAccountData.Count - 1
                    ' Registering a -1 counter makes each account row fill on every pass until its
                    ' first event bumps it to 0.
                    moAccountUpdateCounters(loAccount.AccountID) = -1
                    For Each loPosition As APIPlus.Position In loAccount.Positions
                        Dim lsPositionID As String = String.Format("{0}|{1}", loPosition.Account.AccountID, loPosition.Market.MarketID)
                        loAccountData.Positions.Add(loPosition)
                        loAccountData.PositionIndexByID(lsPositionID) = loAccountData.Positions.Count - 1
                        moPositionUpdateCounters(lsPositionID) = -1
                    Next
                Next
            End If
            End SyncLock

            ' Re-attaches the event handlers only after the lists are complete, so no handler sees
            ' a half-built index.
            moAccounts = loAccounts
            MarkUpdated()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Copies the account's current values into the grid's row array and stamps slot 0 with the
    ''' given counter, so UpdateRowData can skip the row until the counter changes again.
    ''' </summary>
    Private Sub UpdateAccountData(poAccount As APIPlus.Account, poAccountData As Object(), piAccountUpdateCounter As Integer)
        If poAccountData.Length < miPositionRecordCount Then
            Tracing.ErrorTrace("AccountBoardGridDataAdapter.UpdateAccountData(), poAccountData array size of [{0}] is invalid. Expected an array of size [{1}]. (FYI 'Position' records should be length [{2}].)", poAccountData.Length, miAccountRecordCount, miPositionRecordCount)
            Exit Sub
        End If
        With poAccount
            ' The favorite flag comes from the shared FavoriteAccounts set, so edits made by
            ' CommitGridEdit show up after the row is refilled.
            Dim lblnFavorite As Boolean = FavoriteAccounts.Contains(.AccountID)
            poAccountData(AccountDataIndex.UpdateCounter) = piAccountUpdateCounter
            poAccountData(AccountDataIndex.UniqueID) = .AccountID
            poAccountData(AccountDataIndex.AccountName) = .Display.Name(False)
            poAccountData(AccountDataIndex.AccountNumber) = .Display.Number(True)
            poAccountData(AccountDataIndex.AccountBalance) = .Display.Balance
            poAccountData(AccountDataIndex.AccountMargin) = .Display.Margin
            poAccountData(AccountDataIndex.AccountAutoLiqAlertingMargin) = .Display.AutoLiqAlertingMargin
            ' The two breach-formula texts are built only for auto-liquidation accounts. For other
            ' modes those slots keep whatever value they had.
            If poAccount.Mode = AccountMode.AutoLiquidation Then
                Dim loFirm = GlobalCore.Host.AccountData.Firms(.Firm)
                Dim ldThreshold As Double = 0
                ' Denominator of the low-equity ratio: balance above minimum balance. If it is
                ' exactly zero it is replaced with 0.000001, so the division yields a finite
                ' signed number instead of infinity or NaN.
                Dim lAccountBalanceVsMinNetEquity As Double = CDec(.Display.Balance - .Display.MinBalance)
                If lAccountBalanceVsMinNetEquity = 0D Then lAccountBalanceVsMinNetEquity = 0.000001
                ' Shows the low-equity test and its result. Example: NetEquity 900, MinBalance
                ' 1000 and Balance 1500 give (900 - 1000) / (1500 - 1000) = -0.2, which is below
                ' 0, so the text ends in True.
                Dim lsLowEquityAlertText As String = $"({.Display.NetEquity:#.00} - {.Display.MinBalance:#.00}) / ({.Display.Balance:#.00} - {.Display.MinBalance:#.00}) < 0 = {(CDec(.Display.NetEquity - .Display.MinBalance) / lAccountBalanceVsMinNetEquity < 0)}  [((NetEq - Min B) / (B - Min B)) < 0 = Breach]"
                ' Margin test text. Example: alerting margin 1200 against net equity 1000 gives
                ' "1200.00 > 1000.00 = True".
                Dim lsAutoLiqText As String = $"{.Display.AutoLiqAlertingMargin:#.00} > {.Display.NetEquity:#.00} = {.Display.AutoLiqAlertingMargin > .Display.NetEquity}  [Alerting M > NetEq = Breach]"
                ' The firm lookup may return Nothing; then the default low-equity text stays in
                ' place.
                If loFirm IsNot Nothing Then
                    ldThreshold = loFirm.AutoLiq.PreTradeMarginPC
                    ' When the firm has a custom prevent-trading trigger on account margin, the
                    ' low-equity text also subtracts the account's minimum net equity warning
                    ' threshold from net equity.
                    If loFirm.TriggerActions.HasTriggerAction(TriggerContextType.AccountMargin, TriggerType.Custom, TriggerActionType.PreventTrading) Then
                        lsLowEquityAlertText = $"({.Display.NetEquity:#.00} - {.WarningThresholdMinNetEquity:#.00} - {.Display.MinBalance:#.00}) / ({.Display.Balance:#.00} - {.Display.MinBalance:#.00}) < 0 = {(CDbl(.Display.NetEquity) - .WarningThresholdMinNetEquity - CDbl(.Display.MinBalance)) / lAccountBalanceVsMinNetEquity < 0}  [((NetEq - Min NetEq - Min B) / (B - Min B) < 0 = Breach]"
                    End If

                End If
                poAccountData(AccountDataIndex.AccountAutoLiqAlertingMarginThreshold) = lsAutoLiqText
                poAccountData(AccountDataIndex.AccountAutoLiqLowEquityThreshold) = lsLowEquityAlertText

            End If

            poAccountData(AccountDataIndex.AccountPL) = .Display.PL
            poAccountData(AccountDataIndex.AccountOvernightUPL) = .Display.OvernightUPL
            poAccountData(AccountDataIndex.AccountRPL) = .Display.RPL
            poAccountData(AccountDataIndex.AccountUPL) = .Display.UPL
            ' The same status value fills both the status-type and status columns.
            poAccountData(AccountDataIndex.AccountStatusType) = .Display.Status
            poAccountData(AccountDataIndex.AccountStatus) = .Display.Status
            poAccountData(AccountDataIndex.AccountCash) = .Display.Cash
            poAccountData(AccountDataIndex.AccountNetEquity) = .Display.NetEquity
            poAccountData(AccountDataIndex.AccountMinBalance) = .Display.MinBalance
            poAccountData(AccountDataIndex.AccountLossLimitPercent) = .Display.LossLimitPercent
            poAccountData(AccountDataIndex.AccountLossLimit) = .Display.LossLimit
            poAccountData(AccountDataIndex.AccountAccountID) = .Display.AccountID
            poAccountData(AccountDataIndex.AccountFirm) = .Display.Firm
            poAccountData(AccountDataIndex.AccountWarningMargin) = .Display.WarningMargin
            poAccountData(AccountDataIndex.AccountWarningPL) = .Display.WarningPL
            poAccountData(AccountDataIndex.AccountWarningMinEquity) = .Display.WarningMinEquity
            poAccountData(AccountDataIndex.AccountWarningLL) = .Display.WarningLL
            poAccountData(AccountDataIndex.AccountWarningSummary) = .Display.WarningSummary
            poAccountData(AccountDataIndex.AccountWarningWorst) = .Display.WarningWorst
            poAccountData(AccountDataIndex.AccountWarningThresholdMargin) = .Display.WarningThresholdMargin
            poAccountData(AccountDataIndex.AccountWarningThresholdPL) = .Display.WarningThresholdPL
            poAccountData(AccountDataIndex.AccountWarningThresholdLL) = .Display.WarningThresholdLL
            poAccountData(AccountDataIndex.AccountWarningThresholdMinEquity) = .Display.WarningThresholdMinNetEquity
            poAccountData(AccountDataIndex.AccountWarningThresholdWorst) = .Display.WarningThresholdWorst

            ' Working and fill totals are wrapped in new objects built from the account on each
            ' refill, not plain values.
            poAccountData(AccountDataIndex.AccountTotalWorking) = New AccountBoard.TotalWorking(poAccount)


            poAccountData(AccountDataIndex.AccountMode) = .Mode
            poAccountData(AccountDataIndex.AccountMP) = .MP
            poAccountData(AccountDataIndex.AccountMaxPosition) = .MaxPosition
            poAccountData(AccountDataIndex.AccountPremium) = .Premium

            poAccountData(AccountDataIndex.AccountDayPL) = .Display.SettlementPL
            poAccountData(AccountDataIndex.AccountPLPercent) = .Display.PLPercent
            poAccountData(AccountDataIndex.AccountFeesAndCommissions) = .FeesAndCommissions
            poAccountData(AccountDataIndex.AccountNetDayPL) = .Display.NetSettlementPL
            poAccountData(AccountDataIndex.AccountNetPL) = .Display.NetPL
            poAccountData(AccountDataIndex.AccountTotalFills) = New AccountBoard.TotalFills(poAccount)
            poAccountData(AccountDataIndex.AccountDayPL2) = .Display.DayPL
            poAccountData(AccountDataIndex.AccountNetLiq) = .Display.NetLiq
            poAccountData(AccountDataIndex.AccountImportedNetLiq) = .ImportedNetLiq
            poAccountData(AccountDataIndex.AccountImportedNetLiqDate) = .ImportedNetLiqDate
            poAccountData(AccountDataIndex.AccountPrevImportedNetLiq) = .PrevImportedNetLiq
            poAccountData(AccountDataIndex.AccountPrevImportedNetLiqDate) = .PrevImportedNetLiqDate
            poAccountData(AccountDataIndex.AccountWorkingDelta) = .Display.WorkingDelta
            poAccountData(AccountDataIndex.AccountFilledDelta) = .Display.FilledDelta
            poAccountData(AccountDataIndex.AccountDelta) = .Display.Delta
            poAccountData(AccountDataIndex.AccountFavorite) = lblnFavorite
            ' Nullable values are written as their default (0) when they have no value, so these
            ' cells never receive Nothing.
            poAccountData(AccountDataIndex.AccountNetEquitySettle) = .Display.NetEquitySettlement.GetValueOrDefault
            poAccountData(AccountDataIndex.AccountNetEquityMidPoint) = .Display.NetEquityMidpoint.GetValueOrDefault
            poAccountData(AccountDataIndex.AccountNetEquityTheo) = .Display.NetEquityTheo.GetValueOrDefault
            poAccountData(AccountDataIndex.AccountUPLPrevDayHeldSettleSettle) = .UPLPrevDayHeldSettleSettle.GetValueOrDefault
            poAccountData(AccountDataIndex.AccountUPLCurDayHeldSettle) = .UPLCurDayHeldSettle.GetValueOrDefault
            poAccountData(AccountDataIndex.AccountUPLPrevDayMidPrice) = .UPLPrevDayMidPrice.GetValueOrDefault
            poAccountData(AccountDataIndex.AccountUPLCurDayMidPrice) = .UPLCurDayMidPrice.GetValueOrDefault
            poAccountData(AccountDataIndex.AccountUPLPrevDayTheo) = .UPLPrevDayTheo.GetValueOrDefault
            poAccountData(AccountDataIndex.AccountUPLCurDayTheo) = .UPLCurDayTheo.GetValueOrDefault
            poAccountData(AccountDataIndex.AccountUPLTotalSettle) = .UPLTotalSettle.GetValueOrDefault
            poAccountData(AccountDataIndex.AccountUPLTotalMidPrice) = .UPLTotalMidPrice.GetValueOrDefault
            poAccountData(AccountDataIndex.AccountUPLTotalTheo) = .UPLTotalTheo.GetValueOrDefault

            ' Parent-account fields come mostly from the account itself; only PL and net equity
            ' are read through Display.
            poAccountData(AccountDataIndex.AccountParentAccountName) = .ParentAccountName
            poAccountData(AccountDataIndex.AccountParentAccountBalance) = .ParentAccountBalance
            poAccountData(AccountDataIndex.AccountParentAccountMargin) = .ParentAccountMargin
            poAccountData(AccountDataIndex.AccountParentAccountStatus) = .ParentAccountStatus
            poAccountData(AccountDataIndex.AccountParentAccountAvailableCash) = .ParentAccountAvailableCash
            poAccountData(AccountDataIndex.AccountParentAccountFeesAndCommissions) = .ParentAccountFeesAndCommissions
            poAccountData(AccountDataIndex.AccountParentAccountOvernightUPL) = .ParentAccountOvernightUPL
            poAccountData(AccountDataIndex.AccountParentAccountRPL) = .ParentAccountRPL
            poAccountData(AccountDataIndex.AccountParentAccountUPL) = .ParentAccountUPL
            poAccountData(AccountDataIndex.AccountParentAccountPL) = .Display.ParentAccountPL
            poAccountData(AccountDataIndex.AccountParentAccountPremium) = .ParentAccountPremium
            poAccountData(AccountDataIndex.AccountParentAccountNetEquity) = .Display.ParentAccountNetEquity
        End With
    End Sub

    ''' <summary>
    ''' Position counterpart of UpdateAccountData: it stamps slot 0 with the counter and copies
    ''' display values. If the array is shorter than a position row, it logs and returns, leaving
    ''' slot 0 untouched.
    ''' </summary>
    Private Sub UpdatePositionData(poPosition As APIPlus.Position, poPositionData As Object(), piPositionUpdateCounter As Integer)
        If poPositionData.Length < miPositionRecordCount Then
            Tracing.ErrorTrace("AccountBoardGridDataAdapter.UpdatePositionData(), poPositionData array size Of [{0}] Is invalid. Expected an array Of size [{1}]. (FYI 'Account' records should be length [{2}].)", poPositionData.Length, miPositionRecordCount, miAccountRecordCount)
            Exit Sub
        End If
        With poPosition
            poPositionData(PositionDataIndex.UpdateCounter) = piPositionUpdateCounter
            ' This key uses Display.MarketID, while the counter dictionaries and GetRowID build
            ' theirs from Market.MarketID.
            Dim lsPositionID As String = poPosition.Account.AccountID & "|" & poPosition.Display.MarketID
            poPositionData(PositionDataIndex.UniqueID) = lsPositionID
            poPositionData(PositionDataIndex.HasData) = .HasData
            poPositionData(PositionDataIndex.PositionAccountID) = .Account.AccountID
            poPositionData(PositionDataIndex.PositionMarketID) = .Display.MarketID
            poPositionData(PositionDataIndex.PositionMarket) = New AccountBoard.PositionMarketItem(poPosition)
            poPositionData(PositionDataIndex.PositionPL) = .Display.PL
            poPositionData(PositionDataIndex.PositionRPL) = .Display.RPL
            poPositionData(PositionDataIndex.PositionUPL) = .Display.UPL
            poPositionData(PositionDataIndex.PositionOvernightUPL) = .Display.OvernightUPL
            poPositionData(PositionDataIndex.PositionNet) = .Display.Net
            poPositionData(PositionDataIndex.PositionBuys) = .Display.Buys
            poPositionData(PositionDataIndex.PositionSells) = .Display.Sells
            poPositionData(PositionDataIndex.PositionWorkingBuys) = .Display.WorkingBuys
            ' Working sells are negated for display. For example, 3 working sells are written as
            ' -3.
            poPositionData(PositionDataIndex.PositionWorkingSells) = .Display.WorkingSells * -1
            poPositionData(PositionDataIndex.PositionMargin) = .Display.Margin
            poPositionData(PositionDataIndex.PositionAutoLiqAlertingMargin) = .Display.AutoLiqAlertingMargin

            poPositionData(PositionDataIndex.PositionWorst) = .Display.Worst
            ' With a flat net position the average fill price cell is blank rather than a
            ' formatted number.
            If poPosition.Net <> 0 Then
                ' Price.ToDisplay formats in the market's price terms, with the precision from the
                ' account board settings.
                poPositionData(PositionDataIndex.PositionAvgFillPrice) = Price.ToDisplay(.Market, poPosition.Display.AveragePrice, GlobalCore.Settings.AccountBoardSettings.AveragePricePrecision, True)
            Else
                poPositionData(PositionDataIndex.PositionAvgFillPrice) = ""
            End If
            poPositionData(PositionDataIndex.PositionMP) = .MP
            poPositionData(PositionDataIndex.PositionPremium) = .Premium
            poPositionData(PositionDataIndex.PositionContractID) = .Market.Contract.ContractID
            poPositionData(PositionDataIndex.PositionDayPL) = .Display.SettlementPL
            poPositionData(PositionDataIndex.Position) = poPosition
            poPositionData(PositionDataIndex.PositionFeesAndCommissions) = .FeesAndCommissions
            ' Long and short average prices are shown only when there were fills on that side;
            ' otherwise the cell is an empty string.
            If poPosition.Buys > 0 Then
                poPositionData(PositionDataIndex.PositionAvgLongFillPrice) = Price.ToDisplay(.Market, poPosition.Display.AllAverageLongPrice, GlobalCore.Settings.AccountBoardSettings.AveragePricePrecision, True)
            Else
                poPositionData(PositionDataIndex.PositionAvgLongFillPrice) = ""
            End If
            If poPosition.Sells > 0 Then
                poPositionData(PositionDataIndex.PositionAvgShortFillPrice) = Price.ToDisplay(.Market, poPosition.Display.AllAverageShortPrice, GlobalCore.Settings.AccountBoardSettings.AveragePricePrecision, True)
            Else
                poPositionData(PositionDataIndex.PositionAvgShortFillPrice) = ""
            End If
            poPositionData(PositionDataIndex.PositionPrevMargin) = .Display.PrevMargin

            poPositionData(PositionDataIndex.PositionDayNet) = .Display.DayNet
            poPositionData(PositionDataIndex.PositionDayBuys) = .Display.DayBuys
            poPositionData(PositionDataIndex.PositionDaySells) = .Display.DaySells
            ' Day averages follow the same rule, using the day's buys and sells.
            If poPosition.DayBuys > 0 Then
                poPositionData(PositionDataIndex.PositionDayAvgLongFillPrice) = Price.ToDisplay(.Market, poPosition.Display.DayAverageLongPrice, GlobalCore.Settings.AccountBoardSettings.AveragePricePrecision, True)
            Else
                poPositionData(PositionDataIndex.PositionDayAvgLongFillPrice) = ""
            End If
            If poPosition.DaySells > 0 Then
                poPositionData(PositionDataIndex.PositionDayAvgShortFillPrice) = Price.ToDisplay(.Market, poPosition.Display.DayAverageShortPrice, GlobalCore.Settings.AccountBoardSettings.AveragePricePrecision, True)
            Else
                poPositionData(PositionDataIndex.PositionDayAvgShortFillPrice) = ""
            End If
            poPositionData(PositionDataIndex.PositionDayRPL) = .Display.DayRPL
            poPositionData(PositionDataIndex.PositionDayUPL) = .Display.DayUPL
            poPositionData(PositionDataIndex.PositionDayPL2) = .Display.DayPL
            Dim loCurrency = poPosition.Market.Contract.GetCurrency
            ' Shows the currency code with its rate in the "#.####" custom format. For example, a
            ' rate of 1.23456 gives "1.2346" and 0.5 gives ".5". A rate of 0 formats as an empty
            ' string, leaving "USD ()" for a USD contract.
            poPositionData(PositionDataIndex.PositionCurrency) = poPosition.Market.Contract.Currency & " (" & loCurrency.Rate.ToString("#.####") & ")"
            poPositionData(PositionDataIndex.PositionUPLPrevDayHeldSettleSettle) = poPosition.UPLPrevDayHeldSettleSettle.GetValueOrDefault
            poPositionData(PositionDataIndex.PositionUPLCurDayHeldSettle) = poPosition.UPLCurDayHeldSettle.GetValueOrDefault
            poPositionData(PositionDataIndex.PositionUPLPrevDayMidPrice) = poPosition.UPLPrevDayMidPrice.GetValueOrDefault
            poPositionData(PositionDataIndex.PositionUPLCurDayMidPrice) = poPosition.UPLCurDayMidPrice.GetValueOrDefault
            poPositionData(PositionDataIndex.PositionUPLPrevDayTheo) = poPosition.UPLPrevDayTheo.GetValueOrDefault
            poPositionData(PositionDataIndex.PositionUPLCurDayTheo) = poPosition.UPLCurDayTheo.GetValueOrDefault
            poPositionData(PositionDataIndex.PositionUPLTotalSettle) = poPosition.UPLTotalSettle.GetValueOrDefault
            poPositionData(PositionDataIndex.PositionUPLTotalMidPrice) = poPosition.UPLTotalMidPrice.GetValueOrDefault
            poPositionData(PositionDataIndex.PositionUPLTotalTheo) = poPosition.UPLTotalTheo.GetValueOrDefault

            ' Extreme UPL values and their bid, offer, last-trade and settlement references are
            ' copied from the position's Extremes object.
            Dim loExtremes As PositionExtremes = poPosition.Extremes
            poPositionData(PositionDataIndex.PositionMinUPL) = loExtremes.MinUPL
            poPositionData(PositionDataIndex.PositionMaxUPL) = loExtremes.MaxUPL
            poPositionData(PositionDataIndex.PositionMinUPLT) = loExtremes.MinUPLT
            poPositionData(PositionDataIndex.PositionMaxUPLT) = loExtremes.MaxUPLT
            poPositionData(PositionDataIndex.PositionMinUPLS) = loExtremes.MinUPLS
            poPositionData(PositionDataIndex.PositionMaxUPLS) = loExtremes.MaxUPLS
            poPositionData(PositionDataIndex.PositionMaxUPLBid) = loExtremes.MaxUPLBid
            poPositionData(PositionDataIndex.PositionMaxUPLOffer) = loExtremes.MaxUPLOfFer
            poPositionData(PositionDataIndex.PositionMinUPLBid) = loExtremes.MinUPLBid
            poPositionData(PositionDataIndex.PositionMinUPLOffer) = loExtremes.MinUPLOffer
            poPositionData(PositionDataIndex.PositionMaxUPLTLastTrade) = loExtremes.MaxUPLTLastTrade
            poPositionData(PositionDataIndex.PositionMaxUPLSSettlement) = loExtremes.MaxUPLSSettlement
            poPositionData(PositionDataIndex.PositionMinUPLTLastTrade) = loExtremes.MinUPLTLastTrade
            poPositionData(PositionDataIndex.PositionMinUPLSSettlement) = loExtremes.MinUPLSettlement
            ' Risk status is the last slot filled; the auto-liq alerting margin slot, last in the
            ' enum, was already written near the top.
            poPositionData(PositionDataIndex.PositionRiskStatus) = .Display.RiskStatus
        End With
    End Sub

End Class
