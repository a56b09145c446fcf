Imports System.ComponentModel
Imports System.Linq
Imports T4.Serialization
Imports System.Threading.Timer
Imports T4.API.DB
Imports DALLEDEX.T4Grid

Namespace OrderBook

   Partial Public Class OrderBookGrid
      Inherits ctlCoreBase

      ''' <summary>
      ''' How column data should be indexed
      ''' </summary>
      ''' <remarks></remarks>
      Enum OColDataIndex
         ''' <summary>
         ''' Members have no explicit values, so each takes the next integer from 0 upward and
         ''' inserting one shifts every later value. UniqueID is 0, and the check-all handlers below
         ''' read RowData(0) as the order's unique key for the orderbook lookup.
         ''' </summary>
         UniqueID
         Account
         AccountCode
         AccountID
         AccountNumber
         AccountSvr
         AppName
         BillingFee
         BuySell
         Change
         ContractID
         CTI
         CurrentLimitPrice
         CurrentStopPrice
         CurrentVolume
         CustomerReference
         [Date]
         ExchangeID
         ExchangeLoginID
         ExchangeOrderID
         ExchangeSvr
         ExchangeTime
         ExecutingLoginID
         Fills
         Firm
         Market
         MemberAllocation
         NewLimitPrice
         NewStopPrice
         NewVolume
         OmnibusAccount
         OpenClose
         OrderLink
         OrdersLinked
         Origin
         PriceType
         ResponsePending
         Speed
         Status
         StatusDetail
         SubmitTime

         ''' <summary>
         ''' The Summary_ members are one group inside the same numbering, so they still count
         ''' toward the ordinals of every member after them.
         ''' </summary>
         Summary_Activation
         Summary_OrderType
         Summary_Status
         Summary_Volume

         Tag
         Time
         TimeType
         TotalFillVolume
         TradeDate
         TraderAllocation
         TrailPrice
         UserAddress
         Username
         UserSvr
         WorkingVolume

         ''' <summary>
         ''' Members from here on come after WorkingVolume, so adding them did not change any
         ''' earlier value.
         ''' </summary>
         Summary_ExchangeOrderRef

         HighlightTime

         Chk1
         Chk2

         CurrentMaxShow
         NewMaxShow

         LastTradingDate
         ExpiryDate

         FillAvgPrice

         Tag1
         Tag2
         Tag3

         SMPID
         ATSRegulatoryID
         HostedAt
         ControlledBy
         TagRelationID
         AuthorizedTraderID
         OrderSource
         OrderSourceMethod
         RiskAccount
         ExecutionAccount
         TagList
         Tag1List
         Tag2List
         Tag3List
         InstructionExtra
         FirstFillTime
         LastFillTime
         ActionPrice
         PIQOrders
         PIQContracts
         OrderText1
         OrderNote
         ImpliedOrderText
         ImpliedUser
         ImpliedFirm
         ImpliedOrderTextNew
         ImpliedUserNew
         ImpliedFirmNew
      End Enum
      ''' <summary>
      ''' Order view Index
      ''' </summary>
      Enum OrderViewType
         ''' <summary>
         ''' Shared is pinned at -1, so Undefined becomes 0, All 1, Working 2, Filled 3 and Canceled
         ''' 4.
         ''' </summary>
         [Shared] = -1
         Undefined
         All
         Working
         Filled
         Canceled
         ''' <summary>
         ''' Rejected is set to 6, so no member takes 5. The rest continue from there: PitTrades 7
         ''' and so on, up to BackofficeFills at 20.
         ''' </summary>
         Rejected = 6
         PitTrades
         Held
         WorkingGTC
         WorkingNoGTC
         RolloverAndBackofficeFills
         CurrentDayFills
         CurrentDayAll
         SpreaderAll
         SpreaderFilled
         SpreaderWorking
         SpreaderCancelled
         CurrentDayFillsNoPit
         WorkingAndHeld
         BackofficeFills
      End Enum
      ''' <summary>
      ''' What cancel All type to push
      ''' </summary>
      Enum PullTargetType As Integer
         ''' <summary>
         ''' All is 0 and Selected is 1.
         ''' </summary>
         All
         Selected
      End Enum

      Public Delegate Sub ViewDescriptionEventHandler(ByVal pstrDescription As String)
      ''' <summary>
      ''' The flag is ByRef, so a handler can change it and the raiser sees the new value after the
      ''' call.
      ''' </summary>
      Public Delegate Sub RequestStatusOrderEventHandler(ByVal poOrders As ArrayList, ByRef pbDefaultAction As Boolean)

#Region "                   Declarations                        "

#End Region

#Region "                   Filter Exchanges/Contracts          "

      ''' <summary>
      ''' Opens the contract picker with a preselected list. It then rebuilds moFilterContracts from
      ''' the picker's result, refreshes the checkbox captions and reapplies the grid's row filter.
      ''' Any exception is only traced, so the filter may be left cleared but not refilled.
      ''' </summary>
      Private Sub bbContracts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbEditContracts.Click



         Try

            Dim loUseContracts As List(Of Contract) = New List(Of Contract)
            Dim loPosContracts As List(Of Contract)

            ' The comparison is an equality test, so only Shift alone switches to position-based
            ' preselection. Shift together with Ctrl or Alt falls through to the current filter.
            If Control.ModifierKeys = Keys.Shift Then
               loPosContracts = New List(Of Contract)
               Dim loPosDict As New HashSet(Of String)
               For Each account In GlobalCore.Accounts
                  For Each Position As Position In account.Positions
                     ' The key joins the exchange ID and market ID, so one market held in several
                     ' accounts adds its contract only once. For example, two accounts with
                     ' positions on the same exchange and market produce one key and one entry.
                     Dim lsKey As String = String.Format("{0}:{1}", Position.Market.Exchange.ExchangeID, Position.Market.MarketID)
                     If loPosDict.Contains(lsKey) = False Then
                        loPosDict.Add(lsKey)
                        loPosContracts.Add(Position.Market.Contract)
                     End If

                  Next
               Next
            Else
               ' Copies the current filter's contracts into a new list, so the picker opens with
               ' the existing selection.
               loPosContracts = New List(Of Contract)(moFilterContracts.Values)
            End If

            ' The chosen contracts are read back from loUseContracts after this call;
            ' loPosContracts only seeds the initial selection.
            GlobalCore.Host.MarketData.ContractMultiPicker(loUseContracts, ResourceManager.GetResourceString(Me.GetType, "Contract Picker"), ResourceManager.GetResourceString(Me.GetType, "Please select contracts"), loPosContracts, Nothing, Nothing)
            ' The dictionary is cleared before the picker's result is applied, so an empty result
            ' leaves no contract in the filter.
            moFilterContracts.Clear()
            If loUseContracts IsNot Nothing Then
               For Each loContract In loUseContracts
                  ' Keys use the same "exchange:contract" format, so a contract picked twice
                  ' overwrites its own entry instead of adding a duplicate.
                  moFilterContracts(String.Format("{0}:{1}", loContract.ExchangeID, loContract.ContractID)) = loContract
               Next
            End If

            UpdateFilterDisplay()
            Me.pgOrders.SetRowFilter(Nothing)
         Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
         End Try

      End Sub



      ''' <summary>
      ''' Sets each checkbox caption from its filter dictionary. Exactly one entry shows that
      ''' entry's description, while zero or several entries show the "Filtered" resource string.
      ''' </summary>
      Private Sub UpdateFilterDisplay()
         Try

            If moFilterContracts.Count = 1 Then

               ' A dictionary has no positional index, so the loop reads the single value and
               ' exits at once.
               For Each loContract In moFilterContracts.Values
                  bcbContracts.TextChecked = loContract.Display.Description(True)
                  Exit For
               Next

            Else
               bcbContracts.TextChecked = ResourceManager.GetResourceString(Me.GetType, "Filtered")
            End If

            If moFilterExchanges.Count = 1 Then
               For Each loExchange In moFilterExchanges.Values
                  bcbExchanges.TextChecked = loExchange.Display.ExchangeDescription
                  Exit For
               Next
            Else
               bcbExchanges.TextChecked = ResourceManager.GetResourceString(Me.GetType, "Filtered")
            End If

         Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
         End Try
      End Sub

      ''' <summary>
      ''' Makes the exchange and contract filter checkboxes mutually exclusive, with the one just
      ''' changed taking precedence. Both handlers are detached first, so unchecking the other box
      ''' here does not run its handler and bounce the state back. They are reattached before
      ''' returning.
      ''' </summary>
      Private Sub bcbExchanges_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
         RemoveHandler bcbExchanges.CheckedChanged, AddressOf bcbExchanges_CheckedChanged
         RemoveHandler bcbContracts.CheckedChanged, AddressOf bcbContracts_CheckedChanged

         ' Only acts when both boxes are checked, and then clears the contract box; unchecking the
         ' exchange box leaves the contract box alone.
         If bcbExchanges.Checked AndAlso bcbContracts.Checked Then
            bcbContracts.Checked = False
         End If
         ' The row filter is reapplied after every toggle, so the grid reflects the new checkbox
         ' state at once.
         Me.pgOrders.SetRowFilter(Nothing)
         Me.pgOrders.Focus()

         AddHandler bcbExchanges.CheckedChanged, AddressOf bcbExchanges_CheckedChanged
         AddHandler bcbContracts.CheckedChanged, AddressOf bcbContracts_CheckedChanged
      End Sub

      ''' <summary>
      ''' Mirror of the exchange handler: checking contracts while exchanges is checked clears the
      ''' exchange box.
      ''' </summary>
      Private Sub bcbContracts_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
         RemoveHandler bcbExchanges.CheckedChanged, AddressOf bcbExchanges_CheckedChanged
         RemoveHandler bcbContracts.CheckedChanged, AddressOf bcbContracts_CheckedChanged

         If bcbExchanges.Checked AndAlso bcbContracts.Checked Then
            bcbExchanges.Checked = False
         End If
         Me.pgOrders.SetRowFilter(Nothing)
         Me.pgOrders.Focus()

         AddHandler bcbExchanges.CheckedChanged, AddressOf bcbExchanges_CheckedChanged
         AddHandler bcbContracts.CheckedChanged, AddressOf bcbContracts_CheckedChanged
      End Sub

      ''' <summary>
      ''' Sets Checked1 on the order behind every visible row; hidden rows keep their state. A row
      ''' whose key has no orderbook entry is skipped, and an exception stops the loop with earlier
      ''' orders already changed.
      ''' </summary>
      Private Sub mnuCheck1All_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCheck1All.Click
         Try
            For Each loRow In pgOrders.Rows.VisibleRows
               Dim lsUniq As String = loRow.RowData(0).ToString
               Dim loOrder = GlobalCore.Host.AccountData.Orderbook.Item(lsUniq)
               If loOrder IsNot Nothing Then
                  loOrder.Checked1 = CheckState.Checked
               End If
            Next
         Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
         End Try
      End Sub

      ''' <summary>
      ''' Same pass over visible rows as above, but sets Checked2.
      ''' </summary>
      Private Sub mnuCheck2All_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCheck2All.Click
         Try
            For Each loRow In pgOrders.Rows.VisibleRows
               Dim lsUniq As String = loRow.RowData(0).ToString
               Dim loOrder = GlobalCore.Host.AccountData.Orderbook.Item(lsUniq)
               If loOrder IsNot Nothing Then
                  loOrder.Checked2 = CheckState.Checked
               End If
            Next
         Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
         End Try
      End Sub

      ''' <summary>
      ''' Clears Checked1 for the visible rows' orders, with the same lookup and skipping rules.
      ''' </summary>
      Private Sub mnuUncheck1All_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuUncheck1All.Click
         Try
            For Each loRow In pgOrders.Rows.VisibleRows
               Dim lsUniq As String = loRow.RowData(0).ToString
               Dim loOrder = GlobalCore.Host.AccountData.Orderbook.Item(lsUniq)
               If loOrder IsNot Nothing Then
                  loOrder.Checked1 = CheckState.Unchecked
               End If
            Next
         Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
         End Try
      End Sub

      ''' <summary>
      ''' Clears Checked2 for the visible rows' orders, with the same lookup and skipping rules.
      ''' </summary>
      Private Sub mnuUncheck2All_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuUncheck2All.Click
         Try
            For Each loRow In pgOrders.Rows.VisibleRows
               Dim lsUniq As String = loRow.RowData(0).ToString
               Dim loOrder = GlobalCore.Host.AccountData.Orderbook.Item(lsUniq)
               If loOrder IsNot Nothing Then
                  loOrder.Checked2 = CheckState.Unchecked
               End If
            Next
         Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
         End Try
      End Sub

#End Region

   End Class

End Namespace
