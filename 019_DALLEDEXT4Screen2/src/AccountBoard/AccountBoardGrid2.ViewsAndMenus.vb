' Manages the account board's view tabs and its two right-click menus. CreateTabs builds the tab
' list, tagging each item with an AccountViewType and naming it after that value. When a tab is
' checked, ddTabs_CheckedChanged passes it to TabChanged, which stores the view and calls SetView.
' SetView switches the grid's column layout, syncs the favorites button and raises
' ViewDescription. UpdateSelectedAccount and UpdateSelectedContract keep moSelectedAccount and
' moSelectedMarket current, and msMouseColumn records the clicked column. The two Opening handlers
' read these fields to decide which menu items appear and how they are labelled, and the Click
' handlers act on the same fields.
#Region "Imports..."

Imports System.ComponentModel
Imports System.Xml.Serialization
Imports T4.Definitions
Imports T4.Spreader

#End Region 'Imports

Namespace AccountBoard

  Partial Public Class AccountBoardGrid2
    Inherits ctlCoreBase
    Implements T4Grid.Configuration.IConfigHost, APIPlus.ISettings

#Region "Properties Region"

    ''' <summary>
    ''' Shows or hides the favorites toolbar button, starts a filter/sort update on the grid and
    ''' moves focus to it. SetView calls this with the visibility of the favorites column in the
    ''' current layout, so the button only appears when that column can be seen.
    ''' </summary>
    Public Sub UpdateFavoritesFilter(ByVal visible As Boolean)
      tsbFavorites.Visible = visible
      pgAccounts.BeginUpdateFilterSort()
      pgAccounts.Focus()
    End Sub

    ''' <summary>
    ''' Current view of the board. The getter returns the stored field, and the setter also selects
    ''' the matching tab in ddTabs.
    ''' </summary>
    Public Property AccountView As AccountViewType

      Get
        Return meAccountViewType
      End Get

      Set(ByVal value As AccountViewType)

        ' Returns early when the value is unchanged, so the same tab is not selected again.
        If meAccountViewType = value Then

          Return

        End If

        meAccountViewType = value

        ' A zero value selects the All tab by name instead of using the value's own name. Tab
        ' names are AccountViewType names set in CreateTabs, so SelectItem must receive one of
        ' those names.
        If meAccountViewType <> 0 Then

          ddTabs.SelectItem(meAccountViewType.ToString(), True)

        Else 'Set the drop down tab to All

          ddTabs.SelectItem(AccountViewType.All.ToString(), True)

        End If

      End Set

    End Property

#End Region 'Properties

#Region "Methods Region"

#Region "DropDown Creation"

    ''' <summary>
    ''' Forwards the checked tab to TabChanged, which holds the actual handling and its error
    ''' trapping.
    ''' </summary>
    Private Sub ddTabs_CheckedChanged(ByVal sender As Object, ByVal poDropDownItem As DropDownItem) Handles ddTabs.CheckedChanged
      TabChanged(poDropDownItem)
    End Sub

    ''' <summary>
    ''' Turns the chosen tab into the current view and rebuilds the grid through SetView. A Nothing
    ''' item is ignored. Any exception is traced here, including one raised inside SetView, so it
    ''' does not escape the dropdown's event.
    ''' </summary>
    Private Sub TabChanged(ByVal poDropDownItem As DropDownItem)

      Try

        If poDropDownItem IsNot Nothing Then

          ' Tag holds the AccountViewType set in CreateTabs, and CInt turns it back into the
          ' stored value. The field is written directly rather than through AccountView, so the
          ' tab that was just checked is not selected a second time.
          meAccountViewType = CInt(poDropDownItem.Tag)
          SetView()

        End If

      Catch ex As Exception
        Trace.WriteLine("AccountBoardGrid::TabChanged Error: " & ex.ToString(), "Error")
      End Try

    End Sub

    ''' <summary>
    ''' Clears ddTabs and rebuilds every view tab in a fixed order, then hands the list to SetTabs.
    ''' Each item's Name is the enum name, which the AccountView setter uses to select it and
    ''' SetView uses as the column layout name. Tag is the enum value read back by TabChanged.
    ''' ParentListName groups the items: All and HasTraded each form their own group, and the rest
    ''' share PL, Status, Position, Warnings or Options. All text and tooltips are looked up through
    ''' ResourceManager, with the English text as the key.
    ''' </summary>
    Private Sub CreateTabs()
      ddTabs.Clear()

      Dim loDropDownItems As New List(Of DropDownItem)
      Dim loDropDownItem As DropDownItem

      loDropDownItem = New DropDownItem()
      ' The Name must match AccountViewType.All.ToString(), because the AccountView setter selects
      ' tabs by that name.
      loDropDownItem.Name = AccountViewType.All.ToString()
      loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "All")
      loDropDownItem.Width = 80
      loDropDownItem.Tag = AccountViewType.All
      ' All and HasTraded use their own names as group names. Every other tab below shares a group
      ' name with its siblings.
      loDropDownItem.ParentListName = AccountViewType.All.ToString()
      loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "All accounts that I am permissioned to see")
      loDropDownItems.Add(loDropDownItem)

      loDropDownItem = New DropDownItem()
      loDropDownItem.Name = AccountViewType.HasTraded.ToString()
      loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Have Traded")
      loDropDownItem.Width = 80
      loDropDownItem.Tag = AccountViewType.HasTraded
      loDropDownItem.ParentListName = AccountViewType.HasTraded.ToString()
      loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Accounts that have traded during the current trading period")
      loDropDownItems.Add(loDropDownItem)

      loDropDownItem = New DropDownItem()
      loDropDownItem.Name = AccountViewType.NegPL.ToString()
      loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Neg PL")
      loDropDownItem.Width = 80
      loDropDownItem.Tag = AccountViewType.NegPL
      ' NegPL, NoPL, PosPL and AdvancedUPL all share the "PL" group.
      loDropDownItem.ParentListName = "PL"
      loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Accounts with a negative P&L")
      loDropDownItems.Add(loDropDownItem)

      loDropDownItem = New DropDownItem()
      loDropDownItem.Name = AccountViewType.NoPL.ToString()
      loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "No PL")
      loDropDownItem.Width = 80
      loDropDownItem.Tag = AccountViewType.NoPL
      loDropDownItem.ParentListName = "PL"
      loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Accounts with zero P&L")
      loDropDownItems.Add(loDropDownItem)

      loDropDownItem = New DropDownItem()
      loDropDownItem.Name = AccountViewType.PosPL.ToString()
      loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Pos PL")
      loDropDownItem.Width = 80
      loDropDownItem.Tag = AccountViewType.PosPL
      loDropDownItem.ParentListName = "PL"
      loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Accounts with a positive P&L")
      loDropDownItems.Add(loDropDownItem)

      loDropDownItem = New DropDownItem()
      loDropDownItem.Name = AccountViewType.AdvancedUPL.ToString()
      loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Advanced P&L")
      loDropDownItem.Tag = AccountViewType.AdvancedUPL
      loDropDownItem.ParentListName = "PL"
      loDropDownItem.Width = 80
      loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Advanced P&L")
      loDropDownItems.Add(loDropDownItem)


      loDropDownItem = New DropDownItem()
      loDropDownItem.Name = AccountViewType.Blocked.ToString()
      loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Blocked")
      loDropDownItem.Width = 80
      loDropDownItem.Tag = AccountViewType.Blocked
      ' Blocked, Unrestricted and Disabled share the "Status" group.
      loDropDownItem.ParentListName = "Status"
      loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Accounts with an unrestricted Status - blocked by risk management")
      loDropDownItems.Add(loDropDownItem)

      loDropDownItem = New DropDownItem()
      loDropDownItem.Name = AccountViewType.Unrestricted.ToString()
      loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Unrestricted")
      loDropDownItem.Width = 80
      loDropDownItem.Tag = AccountViewType.Unrestricted
      loDropDownItem.ParentListName = "Status"
      loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Accounts with an unrestricted wtatus - not risk managed")
      loDropDownItems.Add(loDropDownItem)

      loDropDownItem = New DropDownItem()
      loDropDownItem.Name = AccountViewType.Disabled.ToString()
      loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Disabled")
      loDropDownItem.Width = 80
      loDropDownItem.Tag = AccountViewType.Disabled
      loDropDownItem.ParentListName = "Status"
      loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Accounts with a disabled status - disabled by your risk manager")
      loDropDownItems.Add(loDropDownItem)

      loDropDownItem = New DropDownItem()
      loDropDownItem.Name = AccountViewType.ActivePosition.ToString()
      loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Active Position")
      loDropDownItem.Tag = AccountViewType.ActivePosition
      ' ActivePosition, OpenPosition and NoPosition share the "Position" group.
      loDropDownItem.ParentListName = "Position"
      loDropDownItem.Width = 80
      loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Accounts with active positions")
      loDropDownItems.Add(loDropDownItem)

      loDropDownItem = New DropDownItem()
      loDropDownItem.Name = AccountViewType.OpenPosition.ToString()
      loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Open Position")
      loDropDownItem.Tag = AccountViewType.OpenPosition
      loDropDownItem.ParentListName = "Position"
      loDropDownItem.Width = 80
      loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Accounts with open positions")
      loDropDownItems.Add(loDropDownItem)


      loDropDownItem = New DropDownItem()
      loDropDownItem.Name = AccountViewType.NoPosition.ToString()
      loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "No Position")
      loDropDownItem.Width = 80
      loDropDownItem.Tag = AccountViewType.NoPosition
      loDropDownItem.ParentListName = "Position"
      loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Accounts with flat positions")
      loDropDownItems.Add(loDropDownItem)

      loDropDownItem = New DropDownItem()
      loDropDownItem.Name = AccountViewType.WarningsAll.ToString()
      loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Warnings All")
      loDropDownItem.Tag = AccountViewType.WarningsAll
      ' The six Warnings tabs share the "Warnings" group: All, Threshold, Margin, PL, LL and
      ' Equity.
      loDropDownItem.ParentListName = "Warnings"
      loDropDownItem.Width = 80
      loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "All accounts with warning levels above 0%")
      loDropDownItems.Add(loDropDownItem)


      loDropDownItem = New DropDownItem()
      loDropDownItem.Name = AccountViewType.WarningsThreshold.ToString()
      loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Warnings Threshold")
      loDropDownItem.Tag = AccountViewType.WarningsThreshold
      loDropDownItem.ParentListName = "Warnings"
      loDropDownItem.Width = 80
      loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "All accounts with any warning Level over it's corresponding threshold")
      loDropDownItems.Add(loDropDownItem)

      loDropDownItem = New DropDownItem()
      loDropDownItem.Name = AccountViewType.WarningsMargin.ToString()
      loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Warnings Margin")
      loDropDownItem.Tag = AccountViewType.WarningsMargin
      loDropDownItem.ParentListName = "Warnings"
      loDropDownItem.Width = 80
      loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "All accounts with margin warning levels above their corresponding threshold")
      loDropDownItems.Add(loDropDownItem)

      loDropDownItem = New DropDownItem()
      loDropDownItem.Name = AccountViewType.WarningsPL.ToString()
      loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Warnings PL")
      loDropDownItem.Tag = AccountViewType.WarningsPL
      loDropDownItem.ParentListName = "Warnings"
      loDropDownItem.Width = 80
      loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "All accounts with P&L warning levels above their corresponding threshold")
      loDropDownItems.Add(loDropDownItem)


      loDropDownItem = New DropDownItem()
      loDropDownItem.Name = AccountViewType.WarningsLL.ToString()
      loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Warnings LL")
      loDropDownItem.Tag = AccountViewType.WarningsLL
      loDropDownItem.ParentListName = "Warnings"
      loDropDownItem.Width = 80
      loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "All accounts with loss limit warning levels above their corresponding threshold")
      loDropDownItems.Add(loDropDownItem)


      loDropDownItem = New DropDownItem()
      loDropDownItem.Name = AccountViewType.WarningsEquity.ToString()
      loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "Warnings Equity")
      loDropDownItem.Tag = AccountViewType.WarningsEquity
      loDropDownItem.ParentListName = "Warnings"
      loDropDownItem.Width = 80
      loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "All accounts with equity warning levels above their corresponding threshold")
      loDropDownItems.Add(loDropDownItem)

      loDropDownItem = New DropDownItem()
      loDropDownItem.Name = AccountViewType.ByProfile.ToString()
      loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "All By Profile")
      loDropDownItem.Tag = AccountViewType.ByProfile
      ' ByProfile is the only tab in the "Options" group.
      loDropDownItem.ParentListName = "Options"
      loDropDownItem.Width = 80
      loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType(), "All accounts in By Profile risk mode")
      loDropDownItems.Add(loDropDownItem)

      ' The list order here is the order the tabs are handed to the dropdown.
      ddTabs.SetTabs(loDropDownItems)

    End Sub 'CreateTabs
    ''' <summary>
    ''' Applies meAccountViewType to the grid. Layout and sorting are suspended first, and the
    ''' Finally block always runs EndSort and ResumeLayout. Because of this, an exception cannot
    ''' leave the grid stuck in sort mode; the exception still reaches the caller, and TabChanged
    ''' traces it.
    ''' </summary>
    Private Sub SetView()
      Me.SuspendLayout()
      pgAccounts.BeginSort()
      Try

        ' When the display config has SharedLayout on, every view uses the single "Shared" layout.
        ' Otherwise each view has its own layout named after the view, for example "NegPL". If
        ' moDisplayConfig is Nothing, per-view layouts are used.
        If moDisplayConfig IsNot Nothing AndAlso moDisplayConfig.SharedLayout Then
          pgAccounts.SetColumnLayout("Shared")
        Else
          pgAccounts.SetColumnLayout(meAccountViewType.ToString())
        End If

        ' Looks up the favorites column by its data index name in band 0 of the layout just
        ' selected. The lookup must come after SetColumnLayout, because each layout can show or
        ' hide this column differently.
        Dim loColumn As StackedPerfGridColumn = pgAccounts.SelectedGridLayout.GetColumn(0, AccountBoardGridDataAdapter.AccountDataIndex.AccountFavorite.ToString())

        ' When the layout has no favorites column at all, the button is left as it was. When the
        ' column exists but is hidden, the button is hidden and unchecked, so the favorites filter
        ' is not left checked behind a button that cannot be seen.
        If loColumn IsNot Nothing Then
          UpdateFavoritesFilter(loColumn.Visible)
          If Not loColumn.Visible AndAlso tsbFavorites.Checked Then
            tsbFavorites.Checked = False
          End If
        End If


        ' Price formatting is refreshed after the layout switch, because the new layout may
        ' contain different columns.
        UpdatePriceFormat()

        ' Builds the view title. The "Search" item is titled by its name rather than its text, and
        ' no selected item gives an empty prefix. For example, a tab whose text is "Neg PL" with
        ' "Accounts" resolving unchanged gives "Neg PL - Accounts"; with no item it gives " -
        ' Accounts".
        Dim lstrName As String = ""
        If ddTabs.DropDownItem IsNot Nothing Then
          If ddTabs.DropDownItem.Name = "Search" Then
            lstrName = "Search"
          Else
            lstrName = ddTabs.DropDownItem.TextUnChecked
          End If
        End If

        Dim lstrView As String = String.Format("{0} - {1}", lstrName, ResourceManager.GetResourceString(Me.GetType(), "Accounts"))

        RaiseEvent ViewDescription(lstrView)
      Finally
        pgAccounts.EndSort()
        Me.ResumeLayout()
      End Try
    End Sub
    ''' <summary>
    ''' Keeps the header panel exactly as tall as the tab dropdown whenever the dropdown resizes.
    ''' The height is compared first, so the panel is only resized when the two heights differ.
    ''' </summary>
    Private Sub ddTabs_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddTabs.SizeChanged

      If pnlHeader.Height <> ddTabs.Height Then pnlHeader.Height = ddTabs.Height

    End Sub


#End Region 'DropDown Creation

    ''' <summary>
    ''' Tracks the market under the mouse for the position menu. An empty ID clears the selection.
    ''' In VB, Nothing also compares equal to "", so a Nothing ID clears it too. Otherwise the
    ''' market is fetched from the host's market data and the field is replaced only when the
    ''' reference differs.
    ''' </summary>
    Private Sub UpdateSelectedContract(ByVal pstrMarketID As String)

      If pstrMarketID = "" Then
        moSelectedMarket = Nothing
      Else

        Dim loMarket As APIPlus.Market = GlobalCore.Host.MarketData.Markets(pstrMarketID)

        If loMarket IsNot moSelectedMarket Then
          moSelectedMarket = loMarket
        End If

      End If

    End Sub

    ''' <summary>
    ''' Tracks the account under the mouse for both menus. The grid is refreshed only when the
    ''' selected account object actually changes, so a repeated call with the same account does not
    ''' repaint.
    ''' </summary>
    Private Sub UpdateSelectedAccount(ByVal pstrAccountID As String)
      Dim loAccount As DALLEDEX.APIPlus.Account = GlobalCore.Accounts(pstrAccountID)

      If loAccount IsNot moSelectedAccount Then
        moSelectedAccount = loAccount
        pgAccounts.Refresh()

      End If

    End Sub

    ''' <summary>
    ''' Prepares the account menu each time it opens. When an account is selected, the account items
    ''' are shown and labelled with its number. When none is selected, they are hidden or disabled.
    ''' The copy-link item is then shown or hidden separately, according to the clicked column.
    ''' </summary>
    Private Sub cmnuAcctContext_Opening(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAcctContext.Opening
      Try
        ' Set to True only when an account is selected. It later decides whether the separator
        ' above the copy-link item is shown.
        Dim lbRaiseShowDDERTDLink As Boolean = False
        If moSelectedAccount IsNot Nothing Then

          mnuAcctSwitchAccount.Visible = True

          mnuAcctShowOrders.Enabled = True
          mnuAcctShowFills.Enabled = True
          mnuAcctAccountReport.Visible = True
          mnuAcctActivity.Visible = True
          mnuAcctQuoteBoardFromPositions.Visible = True
          mnuPosContract.Visible = True

          ' Chart and portfolio analysis items appear only when the user holds the matching role,
          ' even when an account is selected.
          mnuPosChart.Visible = GlobalCore.Host.UserData.InRoleBasicCharting
          mnuAcctAnalyzer.Visible = GlobalCore.Host.UserData.InRoleANTS1

          ' Compares by reference with the globally active account. Switching to the account that
          ' is already active is disabled, and the item is labelled as the current account
          ' instead.
          If moSelectedAccount Is GlobalCore.Account Then
            mnuAcctSwitchAccount.Enabled = False
            mnuAcctSwitchAccount.Text =
              String.Format("{0} [{1} - {2}]",
                            ResourceManager.GetResourceString(Me.GetType(), "Account Currently"),
                            moSelectedAccount.Display.Number(True),
                            moSelectedAccount.Display.Name(False))
          Else
            mnuAcctSwitchAccount.Enabled = True
            mnuAcctSwitchAccount.Text =
              String.Format("{0} [{1} - {2}]",
                            ResourceManager.GetResourceString(Me.GetType(), "Switch Account To"),
                            moSelectedAccount.Display.Number(True),
                            moSelectedAccount.Display.Name(False))

          End If

          mnuAcctShowOrders.Text =
            String.Format("{0} [{1}]",
                          ResourceManager.GetResourceString(Me.GetType(), "Show Orders For"),
                          moSelectedAccount.Display.Number(True))

          mnuAcctShowFills.Text =
            String.Format("{0} [{1}]",
                          ResourceManager.GetResourceString(Me.GetType(), "Show Fills For"),
                          moSelectedAccount.Display.Number(True))

          mnuAcctAccountReport.Text =
            String.Format("{0} [{1}]",
                          ResourceManager.GetResourceString(Me.GetType(), "Show Account Reports For"),
                          moSelectedAccount.Display.Number(True))

          mnuAcctAnalyzer.Text =
            String.Format("{0} [{1}]",
                          ResourceManager.GetResourceString(Me.GetType(), "Show Portfolio Analysis For"),
                          moSelectedAccount.Display.Number(True))

          mnuAcctActivity.Text = String.Format("{0} [{1}]", ResourceManager.GetResourceString(Me.GetType(), "Show Account Activity For"), moSelectedAccount.Display.Number(True))


          mnuAcctQuoteBoardFromPositions.Text =
            String.Format("{0} [{1}]",
                          ResourceManager.GetResourceString(Me.GetType(), "Show Quote Board For"),
                          moSelectedAccount.Display.Number(True))


          ' The same RTD setting that picks this label also picks which support check is used for
          ' the clicked column below.
          If GlobalCore.Settings.RTDSettings.EnableRTDServer Then

            mnuAcctCopyDDERTDLink.Text = ResourceManager.GetResourceString(Me.GetType(), "Copy RTD Link")

          Else
            mnuAcctCopyDDERTDLink.Text = ResourceManager.GetResourceString(Me.GetType(), "Copy DDE Link")
          End If

          lbRaiseShowDDERTDLink = True

        Else

          'Disable actions that require account data

          mnuAcctShowOrders.Enabled = False
          ' Orders and fills stay in the menu but are disabled, while the other account items are
          ' hidden completely.
          mnuAcctShowFills.Enabled = False

          mnuAcctSwitchAccount.Visible = False
          mnuAcctAccountReport.Visible = False
          mnuAcctAnalyzer.Visible = False

          mnuAcctActivity.Visible = False

          mnuPosChart.Visible = False

          mnuAcctQuoteBoardFromPositions.Visible = False
          mnuPosContract.Visible = False

        End If


        'Check If DDE/RTD Link is supported for the column on which user right clicked
        If (Not GlobalCore.Settings.RTDSettings.EnableRTDServer AndAlso DDE.IsAccountFieldSupported(msMouseColumn)) OrElse (GlobalCore.Settings.RTDSettings.EnableRTDServer AndAlso APIPlus.RTD.IsAccountFieldSupported(msMouseColumn)) Then
          ' The link is offered when the active mechanism, DDE or RTD, supports msMouseColumn. The
          ' separator only appears when the link is shown and an account is also selected, so the
          ' link can be offered with no separator above it.
          mnuAcctCopyDDERTDLink.Visible = True
          mnuAcctDDESeperator.Visible = lbRaiseShowDDERTDLink
        Else
          mnuAcctCopyDDERTDLink.Visible = False
          mnuAcctDDESeperator.Visible = False
        End If

      Catch ex As Exception
        Trace.WriteLine("AccountBoardGrid::mnuContext_Popup Error: " & ex.ToString(), "Error")
      End Try

    End Sub

    ''' <summary>
    ''' Prepares the position menu each time it opens. Visibility is worked out in local flags first
    ''' and then applied together. The account-contract, trade and chart items need both a selected
    ''' account and a selected market.
    ''' </summary>
    Private Sub cmnuPosContext_Opening(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPosContext.Opening
      Try
        Dim lbAccountContractVisible As Boolean = False
        Dim lbTraceContractVisible As Boolean = False
        Dim lbChartVisible As Boolean = False
        Dim lbDDESeperatorVisible As Boolean = False
        Dim lbCopyDDELink As Boolean = False

        If moSelectedAccount IsNot Nothing AndAlso moSelectedMarket IsNot Nothing Then
          lbAccountContractVisible = True
          lbTraceContractVisible = True
          lbChartVisible = GlobalCore.Host.UserData.InRoleBasicCharting
          lbDDESeperatorVisible = True

          Dim lstrDescription As String = ResourceManager.GetResourceString(Me.GetType(), "Show Account Contract for")
          ' For example, an account shown as "123" and a contract described as "ESZ" give "Show
          ' Account Contract for [123 - ESZ]".
          Dim lstrFormat = "{0} [{1} - {2}]"

          mnuPosAccountContract.Text =
          String.Format(lstrFormat,
                        lstrDescription,
                        moSelectedAccount.Display.Number(True),
                        moSelectedMarket.Contract.Display.Description(True))

          lstrDescription = ResourceManager.GetResourceString(Me.GetType(), "Trade Contract for")

          ' The trade item is labelled with the account number only, not the contract.
          mnuPosContract.Text = String.Format("{0} [{1}]",
                                              lstrDescription,
                                              moSelectedAccount.Display.Number(True))

        Else

          lbAccountContractVisible = False
          lbTraceContractVisible = False
          lbChartVisible = False
          lbDDESeperatorVisible = False

        End If

        ' The copy-link decision overwrites the separator flag set above, so the separator follows
        ' link support alone. For example, with an account and market selected but an unsupported
        ' column, the separator is hidden.
        If (Not GlobalCore.Settings.RTDSettings.EnableRTDServer AndAlso DDE.IsPositionFieldSupported(msMouseColumn)) OrElse (GlobalCore.Settings.RTDSettings.EnableRTDServer AndAlso APIPlus.RTD.IsPositionFieldSupported(msMouseColumn)) Then
          lbCopyDDELink = True
          lbDDESeperatorVisible = True
        Else
          lbCopyDDELink = False
          lbDDESeperatorVisible = False
        End If

        mnuPosAccountContract.Visible = lbAccountContractVisible
        mnuPosContract.Visible = lbTraceContractVisible
        mnuPosChart.Visible = lbChartVisible
        mnuPosDDESeperator.Visible = lbDDESeperatorVisible

        mnuPosCopyDDELink.Visible = lbCopyDDELink
        ' The link label is only set when the item will be shown, and it names RTD or DDE to match
        ' the active mechanism.
        If lbCopyDDELink Then
          If GlobalCore.Settings.RTDSettings.EnableRTDServer Then
            mnuPosCopyDDELink.Text = ResourceManager.GetResourceString(Me.GetType(), "Copy RTD Link")
          Else
            mnuPosCopyDDELink.Text = ResourceManager.GetResourceString(Me.GetType(), "Copy DDE Link")
          End If
        End If
        mnuPosDDESeperator.Visible = lbDDESeperatorVisible


        ' The extremes items are shown if any position column (GetColumns(1)) holds a realized,
        ' unrealized or UPL extreme value. The loop stops at the first match.
        mnuPosExtreamsReport.Visible = False
        mnuPosResetExtremes.Visible = False
        mnuPosExtreamsSeperator.Visible = False
        ' Column set 1 holds the position columns. Only the seven RPL/UPL data indexes listed
        ' below make the extremes items visible.
        For Each loColumn As T4Grid.StackedGrid.StackedGridColumn In pgAccounts.GetColumns(1)
          Select Case loColumn.DataIndex
            Case AccountBoardGridDataAdapter.PositionDataIndex.PositionRPL, AccountBoardGridDataAdapter.PositionDataIndex.PositionDayRPL, AccountBoardGridDataAdapter.PositionDataIndex.PositionUPL, AccountBoardGridDataAdapter.PositionDataIndex.PositionDayUPL, AccountBoardGridDataAdapter.PositionDataIndex.PositionUPLTotalSettle, AccountBoardGridDataAdapter.PositionDataIndex.PositionMaxUPL, AccountBoardGridDataAdapter.PositionDataIndex.PositionMinUPL
              mnuPosExtreamsReport.Visible = True
              mnuPosResetExtremes.Visible = True
              mnuPosExtreamsSeperator.Visible = True
              Exit For
          End Select
        Next

      Catch ex As Exception
        Trace.WriteLine("AccountBoardGrid::mnuContext_Popup Error: " & ex.ToString(), "Error")
      End Try

    End Sub

    ''' <summary>
    ''' Looks the account up again by ID in GlobalCore.Accounts, and changes the global account only
    ''' when it is found and differs from the active one. If no account is selected, reading
    ''' AccountID throws and the exception is traced; the Opening handler hides this item in that
    ''' case.
    ''' </summary>
    Private Sub mnuSwitchAccount_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAcctSwitchAccount.Click
      Try

        Dim loNewAccount As APIPlus.Account = GlobalCore.Accounts(moSelectedAccount.AccountID)
        If loNewAccount IsNot Nothing AndAlso loNewAccount IsNot GlobalCore.Account Then
          GlobalCore.Account = loNewAccount
        End If

      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try

    End Sub

    ''' <summary>
    ''' Opens an order book window for the selected account with the All order view. Nothing happens
    ''' when no account is selected.
    ''' </summary>
    Private Sub mnuShowOrders_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAcctShowOrders.Click
      Try

        If moSelectedAccount IsNot Nothing Then
          GlobalCore.NewOrderbookWindow(Nothing, moSelectedAccount.AccountID, OrderBook.OrderBookGrid.OrderViewType.All)
        End If

      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try

    End Sub

    ''' <summary>
    ''' Opens a fill book window for the selected account, if there is one.
    ''' </summary>
    Private Sub mnuShowFills_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAcctShowFills.Click
      Try

        If moSelectedAccount IsNot Nothing Then GlobalCore.NewFillbookWindow(Nothing, moSelectedAccount.AccountID)

      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try

    End Sub

    ''' <summary>
    ''' Opens the account report for the selected account object, if there is one.
    ''' </summary>
    Private Sub mnuAccountReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAcctAccountReport.Click
      Try
        If moSelectedAccount IsNot Nothing Then
          GlobalCore.NewAccountReport(Nothing, moSelectedAccount)
        End If
      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try
    End Sub

    ''' <summary>
    ''' Opens the portfolio analyzer for the selected account, if there is one. The menu item itself
    ''' is only visible to users in the analyzer role.
    ''' </summary>
    Private Sub mnuAnalyzer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAcctAnalyzer.Click

      Try
        If moSelectedAccount IsNot Nothing Then
          GlobalCore.NewPortfolioAnalyzerWindow(Nothing, moSelectedAccount)
        End If
      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try

    End Sub

    ''' <summary>
    ''' Opens the account activity window for the selected account with the All activity view.
    ''' </summary>
    Private Sub mnuAccountActivity_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAcctActivity.Click

      Try
        If moSelectedAccount IsNot Nothing Then
          GlobalCore.NewAccountActivityWindow(Nothing, moSelectedAccount, AccountActivity.AccountActivityGrid.ActivityViewType.All)
        End If
      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try

    End Sub

    ''' <summary>
    ''' Opens a quote board listing each distinct market in which the selected account has a
    ''' position with at least one order.
    ''' </summary>
    Private Sub mnuQuoteBoardFromPositions_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAcctQuoteBoardFromPositions.Click
      Try

        If moSelectedAccount IsNot Nothing Then

          Dim loMarkets As New List(Of APIPlus.Market)

          ' The account's positions are read under the host read lock. ExitLock sits in the
          ' Finally block, so the lock is released even if reading the positions fails.
          GlobalCore.Host.EnterReadLock("AccountBoardGrid::mnuQuoteBoardFromPositions", -1)

          Try

            ' An error while reading positions is traced, and the markets gathered so far are
            ' still passed to the new window.
            Try

              For Each loPosition As APIPlus.Position In moSelectedAccount.Positions
                ' Contains keeps each market once, in the order it was first met. Positions with
                ' no orders are skipped.
                If loPosition.Orders.Count > 0 AndAlso Not loMarkets.Contains(loPosition.Market) Then
                  loMarkets.Add(loPosition.Market)
                End If
              Next

            Catch ex As Exception
              TraceException(TraceLevel.Error, ex, "", "")
            End Try

          Finally
            GlobalCore.Host.ExitLock("AccountBoardGrid::mnuQuoteBoardFromPositions")
          End Try

          ' The window is opened only after the lock has been released, so the window's creation
          ' does not run while the lock is held.
          GlobalCore.NewQuoteBoardWindow(loMarkets, Nothing)

        End If

      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try

    End Sub


    ''' <summary>
    ''' Opens the account-contract window for the selected account and market's contract. Both must
    ''' be selected.
    ''' </summary>
    Private Sub mnuAccountContract_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPosAccountContract.Click
      Try
        If moSelectedMarket IsNot Nothing AndAlso moSelectedAccount IsNot Nothing Then
          GlobalCore.NewAccountContractWindow(Nothing, moSelectedMarket.Contract, moSelectedAccount)
        End If
      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try


    End Sub

    ''' <summary>
    ''' Opens a chart for the selected market's contract and market ID. No account is needed,
    ''' although the menu only shows this item when an account is selected too.
    ''' </summary>
    Private Sub mnuChart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPosChart.Click
      Try

        If moSelectedMarket IsNot Nothing Then
          GlobalCore.NewChartWindow(Nothing, moSelectedMarket.Contract, moSelectedMarket.MarketID)
        End If

      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try

    End Sub

    ''' <summary>
    ''' Shows the UPL extremes summary for the selected account's position in the selected market.
    ''' The position is matched by market reference, and only the first match is shown. If the
    ''' account has no position in that market, nothing appears.
    ''' </summary>
    Private Sub mnuPosExtreamsReport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPosExtreamsReport.Click
      Try

        If moSelectedAccount IsNot Nothing AndAlso moSelectedMarket IsNot Nothing Then

          For Each loPoisition As APIPlus.Position In moSelectedAccount.Positions
            If loPoisition.Market Is moSelectedMarket Then
              ' The summary is shown through the shared confirm dialog, owned by the form that
              ' contains this control.
              Dialogs.Confirm(FindForm(), loPoisition.Extremes.GetSummary(), ResourceManager.GetResourceString(Me.GetType(), "UPL Extreams"), False, False, True, False, -1)
              Exit For
            End If
          Next


        End If

      Catch ex As Exception
        TraceException(TraceLevel.Error, ex, "", "")
      End Try
    End Sub
#End Region 'Methods

  End Class

  'AccountBoardGrid

End Namespace 'AccountBoardGrid
