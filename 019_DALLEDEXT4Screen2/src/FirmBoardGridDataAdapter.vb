Imports System.Collections.Concurrent
Imports System.Threading
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.StackedGrid

Public Class FirmBoardGridDataAdapter
    Inherits Global.DALLEDEX.T4Grid.StackedGrid.StackedGridDataAdapter
    Implements IDisposable

#Region "Constructor"
    ''' <summary>
    ''' Per-firm row state; PositionIndexByID maps "AccountID|MarketID" to its index in Positions so
    ''' rows keep stable positions.
    ''' </summary>
    Private Class FirmData
        Public Sub New(poGroup As APIPlus.Account)
            Group = poGroup
        End Sub
        Public ReadOnly Group As APIPlus.Account
        Public ReadOnly Positions As New List(Of APIPlus.Position)
        Public ReadOnly PositionIndexByID As New Dictionary(Of String, Integer)
    End Class

    ''' <summary>
    ''' Each value is a column index in a firm row's data array; UpdateFirmData writes these slots
    ''' by number, so order must match.
    ''' </summary>
    Public Enum FirmDataIndex
        UpdateCounter = 0
        UniqueID
        FirmBalance
        FirmMargin
        FirmPL
        FirmOvernightUPL
        FirmRPL
        FirmUPL
        FirmStatusType
        FirmStatus
        FirmCash
        FirmNetEquity
        Firm
        FirmTotalWorking
        FirmPremium
        FirmFeesAndCommissions
        FirmAutoLiqAlertingMargin
        FirmOpenPosition
    End Enum

    ''' <summary>
    ''' Column indexes for a position row; UpdatePositionData writes these by number, so keep the
    ''' order in step.
    ''' </summary>
    Public Enum PositionDataIndex
        UpdateCounter = 0
        UniqueID
        HasData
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
        PositionPremium
        Position
        PositionFeesAndCommissions
    End Enum

    Public Sub New()
        ' Record count is the highest enum value plus one: FirmDataIndex ends at 16, so 17 slots;
        ' PositionDataIndex ends at 18, so 19.
        miFirmRecordCount = Enumerable.Max(Enumerable.Cast(Of FirmDataIndex)(System.Enum.GetValues(GetType(FirmDataIndex)))) + 1
        miPositionRecordCount = Enumerable.Max(Enumerable.Cast(Of PositionDataIndex)(System.Enum.GetValues(GetType(PositionDataIndex)))) + 1
    End Sub
#End Region

#Region "Dispose"
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clearing a WithEvents field unhooks every moFirms handler, so no more updates reach this
        ' adapter.
        moFirms = Nothing
    End Sub
#End Region

#Region "Instance variables"
    Private WithEvents moFirms As FirmList
    Private ReadOnly moFirmData As New List(Of FirmData)
    Private ReadOnly moFirmDataIndexByID As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Counters are kept per firm and per "AccountID|MarketID"; -1 means no version yet and forces
    ''' the row to refill.
    ''' </summary>
    Private ReadOnly moFirmUpdateCounters As New ConcurrentDictionary(Of String, Integer)
    Private ReadOnly moPositionUpdateCounters As New ConcurrentDictionary(Of String, Integer)
    Private ReadOnly moSync As New Object

    Private mbUpdated As Boolean = False
    Private ReadOnly miFirmRecordCount As Integer
    Private ReadOnly miPositionRecordCount As Integer

#End Region

#Region "Public methods"
    ''' <summary>
    ''' Gets the number of hierarchical levels of data in the adapter
    ''' </summary>
    ''' <returns>The number of hierarchical levels in the adapter</returns>
    Public Overrides Function GetLevelCount() As Integer
        Return 2
    End Function

    ''' <summary>
    ''' Gets the number of records (data columns) in each row found  at the specified level
    ''' </summary>
    ''' <param name="level">The level being queried</param>
    ''' <returns>Number of records in the row data array for a row at a given level.</returns>
    Public Overrides Function GetRecordCount(level As Integer) As Integer
        Select Case level
            Case 0 : Return miFirmRecordCount
            Case 1 : Return miPositionRecordCount
        End Select
        Return 0
    End Function


    ''' <summary>
    ''' Gets the index of the column that contains a value that uniquely identifies
    ''' a version of the cell's update since the last call from the grid. This would
    ''' be unique against all previous values of this column's cell for this row.
    ''' If no such value exists for rows on this level, then -1 should be returned
    ''' </summary>
    ''' <param name="level">The level being queried</param>
    ''' <returns>The index of the column holding the update counter</returns>
    Public Overrides Function GetRowUpdateCounterIndex(ByVal level As Integer) As Integer
        ' Returning 0 because firm-and-position level -1x updates do not
        ' seem to work.  Probably the server-side logic does not handle them; you have
        ' to get a 0x update.  We can circle back to this, but its not important
        ' because for the firm board firm and position summary data changes at the very
        ' same time.  Position only level data never change -- the account-and-position
        ' level does, but position-only doesn't.
        Select Case level
            ' Both levels keep their update counter in column 0.
            Case 0 : Return FirmDataIndex.UpdateCounter
            Case 1 : Return PositionDataIndex.UpdateCounter
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Gets the update counter for the specified firm or position, from the adapter
    ''' The caller is responsible for identifying if this is a 0x update or a 1x update
    ''' in the data and setting the correct update counter as found here.
    ''' </summary>
    ''' <param name="rowAddress">Row address to query</param>
    ''' <returns>Version number that can be used to determine if the row has
    ''' changed in the adapter since the last call to UpdateRowData().</returns>
    Public Overrides Function GetRowUpdateCounter(rowAddress As RowAddress) As Integer
        Try
            SyncLock moSync
            ' Any other address length returns the default 0.
            Select Case rowAddress.Length
                Case 1
                    Dim loFirm As FirmData = moFirmData(rowAddress(0))
                    Dim liUpdateCount As Integer
                    If (moFirmUpdateCounters.TryGetValue(loFirm.Group.Firm, liUpdateCount)) Then
                        Return liUpdateCount
                    Else
                        Return -1
                    End If
                Case 2
                    Dim loFirm As FirmData = moFirmData(rowAddress(0))
                    Dim loPosition As APIPlus.Position = loFirm.Positions(rowAddress(1))
                    Dim liUpdateCount As Integer
                    ' Key format must match the one used when the counters are set, or the lookup
                    ' misses and the row refills every pass.
                    If (moPositionUpdateCounters.TryGetValue($"{loPosition.Account.AccountID}|{loPosition.Market.MarketID}", liUpdateCount)) Then
                        Return liUpdateCount
                    Else
                        Return -1
                    End If
            End Select
            End SyncLock
        Catch ex As Exception
            Tracing.ErrorTrace("FirmBoardGridDataAdapter.GetRowUpdateCounter(), RowAddress: {0}, Error: {1}", rowAddress, ex)
            ' Errors are traced with the row address, then passed back to the grid.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Gets the number of rows found at row address specified
    ''' If level index is 0, parent row index is ignored since parent doesn't exist
    ''' </summary>
    ''' <param name="parentRowAddress">Row address of parent row or ActiveGridAdapter.INVALID_TOP_ROW_INDEX if this is the parent level.</param>
    ''' <returns>The number of rows at the passed in row address.</returns>
    Public Overrides Function GetRowCount(parentRowAddress As RowAddress) As Integer
        SyncLock moSync
        Select Case parentRowAddress.Length
            ' An empty address is the top level, so the count is the number of firms.
            Case 0
                Return moFirmData.Count
            Case 1
                Dim loFirm As FirmData = moFirmData(parentRowAddress(0))
                Return loFirm.Positions.Count
            Case Else
                Return 0
        End Select
        End SyncLock
    End Function

    ''' <summary>
    ''' Gets or sets the RowId for the specified row address
    ''' </summary>
    ''' <param name="rowAddress">Row address to set/get</param>
    ''' <returns>Value that determines uniqueness of this level-index pair</returns>
    Public Overrides Function GetRowID(rowAddress As RowAddress) As Object
        SyncLock moSync
        Select Case rowAddress.Length
            Case 1
                Return moFirmData(rowAddress(0)).Group.Firm
            Case 2
                Dim loFirm As FirmData = moFirmData(rowAddress(0))
                Dim loPosition As APIPlus.Position = loFirm.Positions(rowAddress(1))
                ' Row identity is "AccountID|MarketID", the same key used for the counters and
                ' index maps.
                Return String.Format("{0}|{1}", loPosition.Account.AccountID, loPosition.Market.MarketID)
        End Select
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Updates the row data. The update counter for the level is passed
    ''' in the grid's record data in the column specified by the update
    ''' counter column index defined for the level.
    ''' </summary>
    ''' <param name="rowAddress">Row address to update</param>
    ''' <param name="data">Array of values to put in the row.</param>
    Public Overrides Sub UpdateRowData(rowAddress As RowAddress, data() As Object)
        SyncLock moSync
        Select Case rowAddress.Length
            Case 1
                Dim loFirm As FirmData = moFirmData(rowAddress(0))
                ' An empty first slot means the row was never filled; -1 forces a fill.
                Dim liLastFirmUpdateCounter As Integer = CInt(If(data(0), -1))
                Dim liNewFirmUpdateCounter As Integer
                If Not moFirmUpdateCounters.TryGetValue(loFirm.Group.Firm, liNewFirmUpdateCounter) Then liLastFirmUpdateCounter = -1
                ' Refill when either counter is still negative or they differ; equal non-negative
                ' counters mean nothing changed.
                If liLastFirmUpdateCounter < 0 OrElse liNewFirmUpdateCounter < 0 OrElse Not liLastFirmUpdateCounter = liNewFirmUpdateCounter Then
                    UpdateFirmData(loFirm.Group, data, liNewFirmUpdateCounter)
                End If
                If data(0) Is Nothing Then Tracing.ErrorTrace("FirmBoardGridDataAdapter.UpdateRowData(), Firm failed to update: {0}", rowAddress)
            Case 2
                Dim loFirm As FirmData = moFirmData(rowAddress(0))
                Dim loPosition As APIPlus.Position = loFirm.Positions(rowAddress(1))
                Dim loPositionID As String = $"{loPosition.Account.AccountID}|{loPosition.Market.MarketID}"
                Dim liLastPositionUpdateCounter As Integer = CInt(If(data(0), -1))
                Dim liNewPositionUpdateCounter As Integer
                ' With no counter recorded for the position, -1 forces a refill.
                If Not moPositionUpdateCounters.TryGetValue(loPositionID, liNewPositionUpdateCounter) Then liNewPositionUpdateCounter = -1
                If liLastPositionUpdateCounter < 0 OrElse liNewPositionUpdateCounter < 0 OrElse Not liLastPositionUpdateCounter = liNewPositionUpdateCounter Then
                    UpdatePositionData(loPosition, data, liNewPositionUpdateCounter)
                End If
                If data(0) Is Nothing Then Tracing.ErrorTrace("FirmBoardGridDataAdapter.UpdateRowData(), Position failed to update: {0}", rowAddress)
            Case Else
                Tracing.ErrorTrace("FirmBoardGridDataAdapter.UpdateRowData(), Invalid rowAddress: {0}", rowAddress)
        End Select
        End SyncLock
    End Sub

    Public Overrides Function NoRowText(level As Integer) As String
        Select Case level
            Case 0 : Return ResourceManager.GetResourceString(Me.GetType, "No Firms")
            Case 1 : Return ResourceManager.GetResourceString(Me.GetType, "No Positions")
        End Select
        Return ""
    End Function
#End Region

#Region "Event handlers"
    Private Sub moFirms_AccountComplete(poGroup As Account) Handles moFirms.AccountComplete
        Tracing.InfoTrace("FirmBoardGridDataAdapter.AccountComplete(), Firm: {0}", poGroup.Firm)
        Dim liIndex As Integer
        Dim liUpdateCount As Integer

        ' Extend the account array
        If Not moFirmDataIndexByID.TryGetValue(poGroup.Firm, liIndex) Then
            Dim loFirm As New FirmData(poGroup)
            moFirmData.Add(loFirm)
            ' A firm first added here gets no firm counter entry, so its row reports -1 and is
            ' refilled each pass.
            moFirmDataIndexByID(poGroup.Firm) = moFirmData.Count - 1
            For Each loPosition As APIPlus.Position In poGroup.Positions
                Dim lsPositionID As String = $"{loPosition.Account.AccountID}|{loPosition.Market.MarketID}"
                loFirm.Positions.Add(loPosition)
                loFirm.PositionIndexByID(lsPositionID) = loFirm.Positions.Count - 1
                ' New positions start at -1 so their first pass always fills them.
                moPositionUpdateCounters(lsPositionID) = -1
            Next
        End If

        ' complete is just a top level 1x update so bump that one
        If moFirmUpdateCounters.TryGetValue(poGroup.Firm, liUpdateCount) Then
            ' Counters wrap to 0 instead of overflowing: from Integer.MaxValue - 1 the next value
            ' is 0, and from -1 it is 0.
            liUpdateCount = (liUpdateCount + 1) Mod Integer.MaxValue
            moFirmUpdateCounters(poGroup.Firm) = liUpdateCount
        End If
        MarkUpdated()
    End Sub

    Private Sub moAccounts_AccountDetails(poGroup As APIPlus.Account) Handles moFirms.AccountDetails
        Tracing.InfoTrace("FirmBoardGridDataAdapter.AccountDetails(), Firm: {0}", poGroup.Firm)
        Dim liUpdateCount As Integer

        ' details is just a top level 0x update so bump that one...
        If moFirmUpdateCounters.TryGetValue(poGroup.Firm, liUpdateCount) Then
            liUpdateCount = (liUpdateCount + 1) Mod Integer.MaxValue
            moFirmUpdateCounters(poGroup.Firm) = liUpdateCount
        End If
        MarkUpdated()
    End Sub

    Private Sub moAccounts_AccountUpdate(poGroup As APIPlus.Account, pbDueToPosition As Boolean) Handles moFirms.AccountUpdate
        Tracing.InfoTrace("FirmBoardGridDataAdapter.AccountUpdate(), Firm: {0}", poGroup.Firm)
        Dim liUpdateCount As Integer

        ' update is just a top level 0x update so bump that one...
        If moFirmUpdateCounters.TryGetValue(poGroup.Firm, liUpdateCount) Then
            liUpdateCount = (liUpdateCount + 1) Mod Integer.MaxValue
            moFirmUpdateCounters(poGroup.Firm) = liUpdateCount
        End If
        MarkUpdated()
    End Sub

    Private Sub moAccounts_PositionUpdate(poPositions As AccountList.PositionUpdateList) Handles moFirms.PositionUpdate
        For Each loPos As AccountList.PositionUpdateList.PositionUpdate In poPositions
            Tracing.InfoTrace("FirmBoardGridDataAdapter.PositionUpdate(), Firm: {0}, MarketID: {1}", loPos.Position.Account.Firm, loPos.Position.Market.MarketID)

            Dim loPosition As APIPlus.Position = loPos.Position
            Dim lsPositionID As String = $"{loPosition.Account.AccountID}|{loPosition.Market.MarketID}"
            Dim liFirmIndex As Integer
            Dim liUpdateCount As Integer

            ' Extend the position array if needed
            If moFirmDataIndexByID.TryGetValue(loPosition.Account.Firm, liFirmIndex) Then
                Dim loFirm As FirmData = moFirmData(liFirmIndex)
                Dim liPositionIndex As Integer
                ' Positions already listed keep their index; only new ones are appended.
                If Not loFirm.PositionIndexByID.TryGetValue(lsPositionID, liPositionIndex) Then
                    loFirm.Positions.Add(loPosition)
                    loFirm.PositionIndexByID(lsPositionID) = loFirm.Positions.Count - 1
                End If
            Else
                Tracing.ErrorTrace("FirmBoardGridDataAdapter.PositionUpdate(), Firm [{0}] not found in the adapter account collection.", loPosition.Account.Firm)
            End If

            ' update is just a top level 0x update so bump that one...
            If moPositionUpdateCounters.TryGetValue(lsPositionID, liUpdateCount) Then
                liUpdateCount = (liUpdateCount + 1) Mod Integer.MaxValue
                moPositionUpdateCounters(lsPositionID) = liUpdateCount
            End If
        Next
        MarkUpdated()
    End Sub

    Private Sub moAccounts_OrderUpdate(sender As Object, e As APIPlus.OrderUpdateEventArgs) Handles moFirms.OrderUpdate
        ' order update may impact both account and position records
        Tracing.InfoTrace("FirmBoardGridDataAdapter.OrderUpdate(), Firm: {0}, MarketID: {1}", e.Account.Firm, e.Position.Market.MarketID)
        Dim liUpdateCount As Integer

        ' order update triggers an account level update
        If moFirmUpdateCounters.TryGetValue(e.Account.Firm, liUpdateCount) Then
            liUpdateCount = (liUpdateCount + 1) Mod Integer.MaxValue
            moFirmUpdateCounters(e.Account.Firm) = liUpdateCount
        End If
        MarkUpdated()

        ' order update triggers a 1x update as well, of this position...
        Dim lsPositionId As String = $"{e.Position.Account.AccountID}|{e.Position.Market.MarketID}"
        If moPositionUpdateCounters.TryGetValue(lsPositionId, liUpdateCount) Then
            liUpdateCount = (liUpdateCount + 1) Mod Integer.MaxValue
            moPositionUpdateCounters(lsPositionId) = liUpdateCount
        End If
        MarkUpdated()
    End Sub

    Private Sub moAccounts_OrderRemoved(poGroup As Account, poPosition As APIPlus.Position, poOrders As OrderList.UpdateList) Handles moFirms.OrderRemoved
        Tracing.InfoTrace("FirmBoardGridDataAdapter.OrderRemoved(), Firm: {0}, MarketID: {1}", poGroup.Firm, poPosition.Market.MarketID)
        Dim liUpdateCount As Integer

        ' order update triggers an account level update
        If moFirmUpdateCounters.TryGetValue(poGroup.Firm, liUpdateCount) Then
            liUpdateCount = (liUpdateCount + 1) Mod Integer.MaxValue
            moFirmUpdateCounters(poGroup.Firm) = liUpdateCount
        End If
        MarkUpdated()

        ' order update triggers a 1x update as well, of this position...
        Dim lsPositionId As String = $"{poPosition.Account.AccountID}|{poPosition.Market.MarketID}"
        If moPositionUpdateCounters.TryGetValue(lsPositionId, liUpdateCount) Then
            liUpdateCount = (liUpdateCount + 1) Mod Integer.MaxValue
            moPositionUpdateCounters(lsPositionId) = liUpdateCount
        End If
        MarkUpdated()
    End Sub
#End Region

#Region "Initialization"
    ''' <summary>
    ''' Initialize asynchronously
    ''' </summary>
    Public Sub Initialize()
        ThreadPool.QueueUserWorkItem(AddressOf InitializeAsync)
    End Sub

    ''' <summary>
    ''' Initialize/Reset async call
    ''' </summary>
    Private Sub InitializeAsync(poState As Object)
        Try
            ' Unhooks events first so no update handler runs against the lists while they are
            ' cleared and rebuilt.
            moFirms = Nothing

            Dim loFirms As FirmList = GlobalCore.FirmsUnsorted

            SyncLock moSync
            ' These lists are plain collections rebuilt on a thread-pool thread.
            moFirmData.Clear()
            moFirmDataIndexByID.Clear()
            moFirmUpdateCounters.Clear()
            moPositionUpdateCounters.Clear()

            If Not loFirms Is Nothing Then
                ' Subscribing before walking the list lets the firms receive updates.
                loFirms.Subscribe()
                For Each loFirm As Firm In loFirms
                    ' Firms without a group have no account data and get no row.
                    If loFirm.Group IsNot Nothing Then
                        Dim loData As New FirmData(loFirm.Group)
                        moFirmData.Add(loData)
                        moFirmDataIndexByID(loFirm.Group.Firm) = moFirmData.Count - 1

                        ' Every firm and position starts at -1, so the grid fills each row on its
                        ' first pass.
                        moFirmUpdateCounters(loFirm.Group.Firm) = -1
                        For Each loPosition As APIPlus.Position In loFirm.Group.Positions
                            Dim lsPositionID As String = $"{loPosition.Account.AccountID}|{loPosition.Market.MarketID}"
                            loData.Positions.Add(loPosition)
                            loData.PositionIndexByID(lsPositionID) = loData.Positions.Count - 1
                            moPositionUpdateCounters(lsPositionID) = -1
                        Next
                    End If
                Next
            End If
            End SyncLock
            ' Events are hooked only now, after the index maps are complete, so handlers find
            ' every firm loaded at start.
            moFirms = loFirms
            MarkUpdated()
        Catch ex As Exception
            ' A failed rebuild is only traced; moFirms stays unset, so no live updates arrive
            ' until Initialize runs again.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try


    End Sub
#End Region

#Region "Private methods"
    Private Sub UpdateFirmData(poGroup As APIPlus.Account, poFirmData() As Object, piFirmUpdateCounter As Integer)
        ' Slot 0 stores the counter the grid hands back next pass for comparison.
        poFirmData(0) = piFirmUpdateCounter

        Dim lotw As New FirmBoard.TotalWorking(poGroup)
        poFirmData(1) = poGroup.Firm
        poFirmData(2) = poGroup.Balance
        poFirmData(3) = poGroup.Display.Margin
        ' Slot 16 is FirmAutoLiqAlertingMargin; slots follow FirmDataIndex, not the order written
        ' here.
        poFirmData(16) = poGroup.Display.AutoLiqAlertingMargin
        poFirmData(4) = poGroup.Display.PL
        poFirmData(5) = poGroup.Display.OvernightUPL
        poFirmData(6) = poGroup.Display.RPL
        poFirmData(7) = poGroup.Display.UPL
        poFirmData(8) = poGroup.Status
        poFirmData(9) = poGroup.Display.Status
        poFirmData(10) = poGroup.Display.Cash
        poFirmData(11) = poGroup.Display.NetEquity
        poFirmData(12) = poGroup.Display.Firm
        ' The working total is kept as an object so the column sorts it by quantity and shows its
        ' formatted text.
        poFirmData(13) = lotw
        poFirmData(14) = poGroup.Premium
        poFirmData(15) = poGroup.FeesAndCommissions
        ' Slot 17, FirmOpenPosition: the contracts the firm holds open, summed over its positions.
        Dim liOpen As Integer = 0
        For Each loPosition As APIPlus.Position In poGroup.Positions
            liOpen += Math.Abs(loPosition.Net)
        Next
        poFirmData(17) = liOpen
    End Sub

    Private Sub UpdatePositionData(poPosition As APIPlus.Position, poPositionData() As Object, piPositionUpdateCounter As Integer)
        Dim lsPositionID As String

        poPositionData(0) = piPositionUpdateCounter

        lsPositionID = poPosition.Account.AccountID & "|" & poPosition.Display.MarketID

        ' Slot 1 holds the row's unique ID; slot 2, HasData, is not written here.
        poPositionData(1) = lsPositionID
        poPositionData(3) = poPosition.Display.MarketID
        poPositionData(4) = poPosition.Display.Market
        poPositionData(5) = poPosition.Display.PL
        poPositionData(6) = poPosition.Display.RPL
        poPositionData(7) = poPosition.Display.UPL
        poPositionData(8) = poPosition.Display.OvernightUPL
        poPositionData(9) = poPosition.Display.Net
        poPositionData(10) = poPosition.Display.Buys
        poPositionData(11) = poPosition.Display.Sells
        poPositionData(12) = poPosition.Display.WorkingBuys
        poPositionData(13) = poPosition.Display.WorkingSells
        poPositionData(14) = poPosition.Display.Margin
        poPositionData(15) = poPosition.Display.Worst
        poPositionData(17) = poPosition
        poPositionData(16) = poPosition.Premium
        poPositionData(18) = poPosition.FeesAndCommissions
    End Sub
#End Region

End Class
