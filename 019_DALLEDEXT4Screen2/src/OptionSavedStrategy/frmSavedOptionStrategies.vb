Imports System.Xml
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.OptionStrategies

Namespace OptionSavedStrategy

    ''' <summary>
    ''' The Saved Option Strategies window: one row per strategy of the saved strategies (kept from
    ''' the solver, option board, history and FaST board) or of the recent option RFQs, with its
    ''' market, theoretical value and greeks, kept up to date as the strategies recalculate. The
    ''' properties popup shows or hides columns, groups the rows by contract and filters them by
    ''' strategy type. A row goes to the strategy solver by double click or "To Solver"; "Remove"
    ''' drops the selected saved strategies. The saved strategies are kept with the window's
    ''' settings, so the workspace brings them back.
    ''' </summary>
    Public Class frmSavedOptionStrategies
        Inherits frmCore
        Implements IConfigHost

        ''' <summary>
        ''' The one grid layout name: InitGrid adds every column to it, and InitGrid, PostConfig and
        ''' LoadSettings select it with SetGridLayout, so all of them must use this same name or the
        ''' columns would sit in a layout that is never shown.
        ''' </summary>
        Private Const cstrLAYOUT As String = "Shared"
        ''' <summary>
        ''' The attribute in the settings node that records which collection was shown. SaveSettings
        ''' writes "RFQ" or "Saved", and LoadSettings reads it with "Saved" as the default.
        ''' </summary>
        Private Const cstrVIEWATTRIBUTE As String = "StrategyView"
        ''' <summary>
        ''' A column's name is its slot number as text (see InitGrid), so ApplyGrouping finds the
        ''' contracts column by this name; it must stay equal to the slot that GetRowData fills with
        ''' DescriptionContract.
        ''' </summary>
        Private Const cstrGROUPCOLUMN As String = "18" ' DescriptionContract
        ''' <summary>
        ''' Slot 0 of every row holds the StrategyID. The grid's find index is set to it, and
        ''' RemoveRow, SetRowData and GetSelectedStrategies all locate rows by this ID.
        ''' </summary>
        Private Const ciIDINDEX As Integer = 0

        ''' <summary>
        ''' These three config objects are filled by LoadSettings and edited by the properties popup
        ''' through GetConfigurationParameters; PostConfig then applies them to the grid.
        ''' </summary>
        Private moGeneralConfig As New Config.GeneralConfig
        Private moFilterConfig As New Config.StrategyFilterConfig
        Private moColumnConfig As New Config.ColumnConfig

        ''' <summary>The collection shown: the saved strategies or the RFQ strategies.</summary>
        Private moStrategies As IStrategiesCollection
        ''' <summary>
        ''' Set once in Dispose before the collection is detached. RunOnGui and the subscription
        ''' check test it, so events that arrive late neither touch the grid nor keep the market
        ''' data alive.
        ''' </summary>
        Private mbIsDisposed As Boolean = False

        Private WithEvents tsTools As New ToolStrip With {.GripStyle = ToolStripGripStyle.Hidden, .Dock = DockStyle.Top}
        ''' <summary>
        ''' The Checked state of the Saved and RFQ buttons is set only by ShowStrategies, so the
        ''' buttons always mark the collection that is actually shown.
        ''' </summary>
        Private WithEvents btnSaved As New ToolStripButton With {.CheckOnClick = False}
        Private WithEvents btnRFQ As New ToolStripButton With {.CheckOnClick = False}
        Private WithEvents btnToSolver As New ToolStripButton
        Private WithEvents btnRemove As New ToolStripButton
        Private WithEvents btnRemoveAll As New ToolStripButton
        Private WithEvents btnProperties As New ToolStripButton With {.Alignment = ToolStripItemAlignment.Right}
        Private WithEvents pgStrategies As New PerfGrid With {.Dock = DockStyle.Fill}
        Private lblDetails As New Label With {.Dock = DockStyle.Bottom, .Height = 36, .AutoSize = False, .Padding = New Padding(4, 2, 4, 2)}

        ''' <summary>Column name (the ColumnConfig alias, also the row slot), caption, shown at first.</summary>
        Private Shared ReadOnly marrColumns As Object()() = {
            New Object() {31, "Date Created", True}, New Object() {12, "Strategy Name", True},
            New Object() {14, "Full Description", False}, New Object() {18, "Contracts", False},
            New Object() {19, "Exchanges", False}, New Object() {17, "Months", False},
            New Object() {16, "Strikes", False}, New Object() {15, "Ratio", False},
            New Object() {13, "Exchange Strategy Name", False}, New Object() {34, "Market Description", False},
            New Object() {20, "Bias", True}, New Object() {2, "Bid Size", True}, New Object() {3, "Bid Price", True},
            New Object() {32, "Bid Edge", False}, New Object() {4, "Theo Price", True}, New Object() {33, "Offer Edge", False},
            New Object() {5, "Offer Price", True}, New Object() {6, "Offer Size", True}, New Object() {1, "Net Edge", False},
            New Object() {11, "Dr Cr", True}, New Object() {21, "Delta", True}, New Object() {22, "WeightedDelta", False},
            New Object() {23, "Vega", False}, New Object() {24, "Vega $", True}, New Object() {25, "OEV", False},
            New Object() {26, "Gamma", False}, New Object() {27, "OEG", False}, New Object() {28, "Theta", False},
            New Object() {29, "Theta $", True}, New Object() {30, "OET", False}, New Object() {7, "Trade Price", False},
            New Object() {8, "Trade Size", False}, New Object() {9, "Trade TTV", False}, New Object() {10, "Trade Time", False}}

        ''' <summary>
        ''' Controls are built first. The grid columns are skipped in the designer because they need
        ''' the resource manager and grid runtime.
        ''' </summary>
        Public Sub New(ByVal poParams As WindowStartupParams)
            MyBase.New(poParams, T4ClientWindow.OptionSavedStrategy, IcoResource.OptionStrategy)
            InitializeControls()
            If Not DesignMode Then InitGrid()
        End Sub

        Private Sub InitializeControls()
            SuspendLayout()
            ' The separator splits the view buttons from the actions; Properties is right-aligned
            ' by its own Alignment setting.
            tsTools.Items.AddRange(New ToolStripItem() {btnSaved, btnRFQ, New ToolStripSeparator, btnToSolver, btnRemove, btnRemoveAll, btnProperties})
            ' The fill grid is added before the docked toolbar and label. WinForms docks the
            ' later-added controls first, so the grid takes only the space they leave.
            Controls.Add(pgStrategies)
            Controls.Add(lblDetails)
            Controls.Add(tsTools)
            ClientSize = New System.Drawing.Size(760, 300)
            ResumeLayout(True)
        End Sub

        ''' <summary>
        ''' Called from OnLoad rather than the constructor. Each resource is looked up by its
        ''' English text for this form type.
        ''' </summary>
        Private Sub InitializeScreenText()
            Text = ResourceManager.GetResourceString(Me.GetType(), "Saved Option Strategies")
            btnSaved.Text = ResourceManager.GetResourceString(Me.GetType(), "Saved")
            btnRFQ.Text = ResourceManager.GetResourceString(Me.GetType(), "RFQ")
            btnToSolver.Text = ResourceManager.GetResourceString(Me.GetType(), "To Solver")
            btnRemove.Text = ResourceManager.GetResourceString(Me.GetType(), "Remove")
            btnRemoveAll.Text = ResourceManager.GetResourceString(Me.GetType(), "Remove All")
            btnProperties.Text = ResourceManager.GetResourceString(Me.GetType(), "Properties")
        End Sub

        ''' <summary>
        ''' Adds a hidden ID column and then one column per marrColumns entry. Each column's name
        ''' and data index are the same slot number, which is what ColumnConfig's aliases and
        ''' cstrGROUPCOLUMN refer to.
        ''' </summary>
        Private Sub InitGrid()
            pgStrategies.SelectionMode = T4Grid.SelectionMode.MultiRow
            pgStrategies.GroupMode = T4Grid.GroupMode.AllGroups
            pgStrategies.AllowUserSorting = True
            pgStrategies.SetFindDataIndex(ciIDINDEX)
            pgStrategies.AddColumn(cstrLAYOUT, "ID", ciIDINDEX, "ID", False, T4Grid.TextAlignment.MiddleLeft, T4Grid.FormatType.None, "", 80, True)
            For Each loCol As Object() In marrColumns
                Dim liIndex As Integer = CInt(loCol(0))
                ' AndAlso binds tighter than OrElse, so slots 11 to 20, 31 and 34 are left-aligned
                ' (text such as names, descriptions, Dr Cr and Bias, the date and the market
                ' description) and every other slot is right-aligned. For example, slot 18
                ' (Contracts) is left-aligned and slot 3 (Bid Price) is right-aligned.
                Dim leAlign As T4Grid.TextAlignment = If(liIndex >= 11 AndAlso liIndex <= 20 OrElse liIndex = 31 OrElse liIndex = 34, T4Grid.TextAlignment.MiddleLeft, T4Grid.TextAlignment.MiddleRight)
                pgStrategies.AddColumn(cstrLAYOUT, liIndex.ToString(), liIndex, ResourceManager.GetResourceString(Me.GetType(), CStr(loCol(1))), CBool(loCol(2)), leAlign, T4Grid.FormatType.None, "", 80)
            Next
            ' The layout is selected only after every column has been added to it.
            pgStrategies.SetGridLayout(cstrLAYOUT)
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
            MyBase.OnLoad(e)
            Try
                InitializeScreenText()
                ' With a settings node, LoadSettings already picks and shows a collection. With no
                ' node, it returns early, and if it throws, the error is caught inside it.
                LoadSettings(StartupParams.Settings)
                ' Falls back to the saved strategies when LoadSettings showed nothing, so the
                ' window never opens with no collection attached.
                If moStrategies Is Nothing Then ShowStrategies(SavedStrategies.Instance)
                If GlobalCore IsNot Nothing Then GlobalCore.Forms.FormLoaded(Me)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The flag makes the detach run only once even if Dispose is called again.
            If disposing AndAlso Not mbIsDisposed Then
                mbIsDisposed = True
                Try
                    DetachStrategies()
                Catch ex As Exception
                    TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End If
            MyBase.Dispose(disposing)
        End Sub

#Region " Strategies "

        ''' <summary>Shows another collection: rows are rebuilt and its strategies keep their market data while shown.</summary>
        Private Sub ShowStrategies(ByVal poStrategies As IStrategiesCollection)
            ' Showing the collection already shown does nothing: handlers are not added twice, the
            ' subscription is not repeated and the rows are not rebuilt.
            If poStrategies Is moStrategies Then Exit Sub
            ' The previous collection is released first. Otherwise its handlers would stay
            ' attached, and the grid would mix rows from both collections.
            DetachStrategies()
            moStrategies = poStrategies
            AddHandler moStrategies.StrategyUpdated, AddressOf Strategies_StrategyUpdated
            AddHandler moStrategies.StrategyRemoved, AddressOf Strategies_StrategyRemoved
            AddHandler moStrategies.StrategyCheckSubscription, AddressOf Strategies_StrategyCheckSubscription
            ' Paired with Subscribe(False) in DetachStrategies; each ShowStrategies call is
            ' balanced by exactly one detach.
            moStrategies.Subscribe(True)
            btnSaved.Checked = moStrategies Is SavedStrategies.Instance
            btnRFQ.Checked = Not btnSaved.Checked
            ' Remove works only on saved strategies; Remove All stays enabled for both views.
            btnRemove.Enabled = btnSaved.Checked
            RefreshRows()
        End Sub

        ''' <summary>Stops listening; the collection drops its market data unless another window still shows it.</summary>
        Private Sub DetachStrategies()
            ' A no-op when nothing is shown, so Dispose and the first ShowStrategies call can both
            ' use it.
            If moStrategies Is Nothing Then Exit Sub
            RemoveHandler moStrategies.StrategyUpdated, AddressOf Strategies_StrategyUpdated
            RemoveHandler moStrategies.StrategyRemoved, AddressOf Strategies_StrategyRemoved
            RemoveHandler moStrategies.StrategyCheckSubscription, AddressOf Strategies_StrategyCheckSubscription
            moStrategies.Subscribe(False)
            ' Cleared so that the identity check in ShowStrategies and the Nothing checks in the
            ' handlers see no collection.
            moStrategies = Nothing
        End Sub

        ''' <summary>
        ''' Items are read from the concrete singletons, and ToList copies them into a new list, so
        ''' rows are built from a snapshot. Any other collection yields an empty list.
        ''' </summary>
        Private Function GetItems(ByVal poStrategies As IStrategiesCollection) As List(Of StrategyItem)
            If poStrategies Is SavedStrategies.Instance Then Return SavedStrategies.Instance.Items.ToList()
            If poStrategies Is RFQStrategies.Instance Then Return RFQStrategies.Instance.Items.ToList()
            Return New List(Of StrategyItem)
        End Function

        Private Sub RefreshRows()
            ' All rows are rebuilt inside one update. EndUpdate sits in Finally so the grid is
            ' never left suspended if building a row throws.
            pgStrategies.BeginUpdate()
            Try
                pgStrategies.ClearRows()
                If moStrategies IsNot Nothing Then
                    For Each loStrategy As StrategyItem In GetItems(moStrategies)
                        ' Strategies the filter hides get no row at all; they are not kept as
                        ' hidden rows.
                        If IsShown(loStrategy) Then pgStrategies.SetRowData(GetRowData(loStrategy))
                    Next
                End If
            Finally
                pgStrategies.EndUpdate()
            End Try
            ' The selection may have changed with the rows, so the details panel is refreshed
            ' afterwards.
            UpdateDetails()
        End Sub

        Private Sub Strategies_StrategyUpdated(ByVal sender As Object, ByVal e As StrategyUpdateEventArgs)
            ' Updates can be raised off the GUI thread, so the work is posted through RunOnGui.
            RunOnGui(Sub()
                         Dim loStrategy As StrategyItem = Nothing
                         ' The collection is re-checked inside the queued action because the
                         ' window may have switched or detached it by the time this runs.
                         ' SetRowData is used both here and in RefreshRows, so a strategy that now
                         ' passes the filter gets its row and one that already has a row is
                         ' refreshed.
                         If moStrategies IsNot Nothing AndAlso moStrategies.TryGetStrategy(e.StrategyID, loStrategy) AndAlso IsShown(loStrategy) Then
                             pgStrategies.SetRowData(GetRowData(loStrategy))
                         Else
                             ' A strategy that is gone, or that the filter now hides, loses its
                             ' row. The ID is boxed to match the object kept in slot 0.
                             pgStrategies.RemoveRow(CObj(e.StrategyID))
                         End If
                     End Sub)
        End Sub

        Private Sub Strategies_StrategyRemoved(ByVal sender As Object, ByVal e As StrategyUpdateEventArgs)
            RunOnGui(Sub()
                         pgStrategies.RemoveRow(CObj(e.StrategyID))
                         ' The removed row may have been the selected one, so the details panel is
                         ' refreshed.
                         UpdateDetails()
                     End Sub)
        End Sub

        ''' <summary>Another window stops showing the collection: this one still needs its market data.</summary>
        Private Sub Strategies_StrategyCheckSubscription(ByVal sender As IStrategiesCollection, ByRef bSubscriptionRequired As Boolean)
            ' Only the collection this window shows is kept subscribed, and not after Dispose. The
            ' ByRef flag lets any window that still shows the collection set it to True.
            If Not mbIsDisposed AndAlso sender Is moStrategies Then bSubscriptionRequired = True
        End Sub

        Private Sub RunOnGui(ByVal action As Action)
            Try
                ' Once the form is disposed, queued or late updates are dropped.
                If mbIsDisposed OrElse IsDisposed Then Exit Sub
                If InvokeRequired Then
                    ' Posted without waiting, so the raising thread is not blocked. Without a
                    ' window handle BeginInvoke cannot run, so the update is dropped.
                    If IsHandleCreated Then BeginInvoke(action)
                Else
                    action()
                End If
            Catch ex As Exception
                ' Errors are traced here so that a failing update does not reach the code that
                ' raised the event.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>With the filter applied, only strategy types the filter settings show.</summary>
        Private Function IsShown(ByVal poStrategy As StrategyItem) As Boolean
            ' A missing strategy counts as hidden, so the update handler removes its row.
            If poStrategy Is Nothing Then Return False
            If Not moGeneralConfig.ApplyStrategyFilter Then Return True
            Dim loTemplate As Templates.StrategyTemplateBase = poStrategy.Template
            ' True only if at least one leg's market is a put and no leg's market is a call. For
            ' example, two put legs give True; a put plus a call gives False; and no legs, or legs
            ' without markets, give False, so the call-side flags apply.
            Dim lbPut As Boolean = poStrategy.Legs.Count > 0 AndAlso poStrategy.Legs.Exists(Function(leg) leg.Market IsNot Nothing AndAlso leg.Market.ContractType = ContractType.Put) AndAlso
                                   Not poStrategy.Legs.Exists(Function(leg) leg.Market IsNot Nothing AndAlso leg.Market.ContractType = ContractType.Call)
            With moFilterConfig
                ' Select Case True takes the first TypeOf that matches, so the order matters if
                ' one template type derives from another. Types with no put or call side use a
                ' single flag, and a Nothing template or any unlisted type falls to ShowCustom.
                Select Case True
                    Case TypeOf loTemplate Is Templates.OutrightTemplate : Return If(lbPut, .ShowPut, .ShowCall)
                    Case TypeOf loTemplate Is Templates.SpreadTemplate : Return If(lbPut, .ShowPutSpread, .ShowCallSpread)
                    Case TypeOf loTemplate Is Templates.StupidTemplate : Return If(lbPut, .ShowPutStupid, .ShowCallStupid)
                    Case TypeOf loTemplate Is Templates.TreeTemplate : Return If(lbPut, .ShowPutTree, .ShowCallTree)
                    Case TypeOf loTemplate Is Templates.FlyTemplate : Return If(lbPut, .ShowPutFly, .ShowCallFly)
                    Case TypeOf loTemplate Is Templates.CondorTemplate : Return If(lbPut, .ShowPutCondor, .ShowCallCondor)
                    Case TypeOf loTemplate Is Templates.RiskReversalTemplate : Return .ShowRiskRev
                    Case TypeOf loTemplate Is Templates.StraddleTemplate : Return .ShowStraddle
                    Case TypeOf loTemplate Is Templates.StrangleTemplate : Return .ShowStrangle
                    Case TypeOf loTemplate Is Templates.ThreeWayTemplate : Return .ShowThreeWay
                    Case TypeOf loTemplate Is Templates.StraddleSwapTemplate : Return .ShowStraddleSwap
                    Case TypeOf loTemplate Is Templates.IronFlyTemplate : Return .ShowIronFly
                    Case TypeOf loTemplate Is Templates.IronCondorTemplate : Return .ShowIronCondor
                    Case TypeOf loTemplate Is Templates.BoxTemplate : Return .ShowBox
                    Case Else : Return .ShowCustom
                End Select
            End With
        End Function

        ''' <summary>The row of a strategy: slot 0 its ID, slots 1 to 34 the columns (their ColumnConfig aliases).</summary>
        Private Function GetRowData(ByVal poStrategy As StrategyItem) As Object()
            ' loRow(34) makes 35 slots, 0 to 34. Slot 0 is set outside the Try so every row keeps
            ' its ID even if filling the rest fails; slots left Nothing show blank.
            Dim loRow(34) As Object
            loRow(ciIDINDEX) = poStrategy.StrategyID
            Try
                Dim loOptions = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings
                Dim loConversion As Price.IMarketConversion = poStrategy.IMarketConversion
                Dim loMarket As Market = poStrategy.Market
                ' Theo, Dr Cr and the greeks are filled only for a strategy with no disqualifying
                ' reason; the edges below need this too.
                Dim lbValid As Boolean = poStrategy.DisqualifyingReason = DisqualifyingReason.None

                loRow(31) = poStrategy.DateTimeCreatedDisplay
                loRow(12) = poStrategy.Name
                loRow(13) = poStrategy.CMEName
                loRow(14) = poStrategy.DescriptionFull
                loRow(15) = poStrategy.DescriptionRatio
                loRow(16) = poStrategy.DescriptionStrike
                loRow(17) = poStrategy.DescriptionMonth
                loRow(18) = poStrategy.DescriptionContract
                loRow(19) = poStrategy.DescriptionExchange
                loRow(20) = poStrategy.BuySellBias
                If lbValid Then
                    loRow(4) = Price.ToDisplayRounded(loConversion, poStrategy.Theo, loOptions.PrecisionTheo)
                    loRow(11) = poStrategy.DebitCredit
                    loRow(21) = String.Format(loOptions.DeltaPrecisionFullFormat, poStrategy.Delta)
                    loRow(22) = String.Format(loOptions.DeltaPrecisionFullFormat, poStrategy.WeightedDelta)
                    loRow(23) = Price.ToDisplayRounded(loConversion, poStrategy.Vega, loOptions.PrecisionVega)
                    ' The "###,###,###" pattern drops decimals and zero digits. For example,
                    ' 12345.6 shows as "$12,346", and 0 shows as "$" alone.
                    loRow(24) = String.Format("${0:###,###,###}", poStrategy.VegaDollars)
                    loRow(25) = String.Format(loOptions.OEPrecisionFullFormat, poStrategy.OEV)
                    loRow(26) = String.Format(loOptions.GammaPrecisionFullFormat, poStrategy.Gamma)
                    loRow(27) = String.Format(loOptions.OEPrecisionFullFormat, poStrategy.OEG)
                    loRow(28) = Price.ToDisplayRounded(loConversion, poStrategy.Theta, loOptions.PrecisionTheta)
                    ' Theta $ converts theta to cash with the strategy's own conversion rather
                    ' than the market's.
                    loRow(29) = String.Format("${0:###,###,###}", Price.ToCash(loConversion, poStrategy.Theta))
                    loRow(30) = String.Format(loOptions.OEPrecisionFullFormat, poStrategy.OET)
                End If

                If loMarket IsNot Nothing Then
                    loRow(34) = loMarket.Display.Description(False)
                    ' Without depth, the bid, offer and edge columns stay blank, but the trade
                    ' columns below can still be filled.
                    Dim loDepth As MarketDepth = loMarket.GetDepth()
                    If loDepth IsNot Nothing Then
                        Dim loBid As PriceVolume = loDepth.DisplayBestBid
                        Dim loOffer As PriceVolume = loDepth.DisplayBestOffer
                        Dim ldBidEdge As Decimal? = Nothing
                        Dim ldOfferEdge As Decimal? = Nothing
                        If loBid IsNot Nothing AndAlso Not loBid.IsEmpty Then
                            loRow(2) = loBid.Volume
                            loRow(3) = loBid.Display()
                            ' The bid edge is the bid in cash minus theo in cash. For example, if
                            ' the bid converts to 120 and theo to 100, the bid edge is +20.
                            If lbValid AndAlso poStrategy.Theo.HasValue Then ldBidEdge = Price.ToCash(loMarket, loBid.Price) - Price.ToCash(loConversion, poStrategy.Theo)
                        End If
                        If loOffer IsNot Nothing AndAlso Not loOffer.IsEmpty Then
                            loRow(6) = loOffer.Volume
                            loRow(5) = loOffer.Display()
                            ' The offer edge is theo in cash minus the offer in cash. For example,
                            ' if theo converts to 100 and the offer to 95, the offer edge is +5.
                            If lbValid AndAlso poStrategy.Theo.HasValue Then ldOfferEdge = Price.ToCash(loConversion, poStrategy.Theo) - Price.ToCash(loMarket, loOffer.Price)
                        End If
                        ' Edges are in the user's favour when positive: bid above theo, offer below theo.
                        ' The net edge is the better of the two.
                        If ldBidEdge.HasValue Then loRow(32) = Price.ToDisplayRounded(loMarket, Price.FromCash(loMarket, ldBidEdge.Value), loOptions.PrecisionTheo)
                        ' Both edges are converted back from cash to the market's price units
                        ' before being shown, with the theo precision.
                        If ldOfferEdge.HasValue Then loRow(33) = Price.ToDisplayRounded(loMarket, Price.FromCash(loMarket, ldOfferEdge.Value), loOptions.PrecisionTheo)
                        If ldBidEdge.HasValue OrElse ldOfferEdge.HasValue Then
                            ' With both edges, the net is the larger one: a bid edge of -5 and an
                            ' offer edge of +3 give +3. With only one edge, If(ldBidEdge, ...)
                            ' returns the bid edge when it has a value, and otherwise the offer
                            ' edge.
                            Dim ldNet As Decimal = If(ldBidEdge.HasValue AndAlso ldOfferEdge.HasValue, Math.Max(ldBidEdge.Value, ldOfferEdge.Value), If(ldBidEdge, ldOfferEdge.Value))
                            loRow(1) = Price.ToDisplayRounded(loMarket, Price.FromCash(loMarket, ldNet), loOptions.PrecisionTheo)
                        End If
                    End If
                    Dim loTrade As MarketTrade = loMarket.GetTrade()
                    ' The trade columns are filled only when a non-empty last trade exists. The
                    ' time is shown on a 24-hour clock.
                    If loTrade IsNot Nothing AndAlso loTrade.LastTrade IsNot Nothing AndAlso Not loTrade.LastTrade.IsEmpty Then
                        loRow(7) = loTrade.LastTrade.Display()
                        loRow(8) = loTrade.LastTrade.Volume
                        loRow(9) = loTrade.TotalTradedVolume
                        loRow(10) = loTrade.Time.ToString("HH:mm:ss")
                    End If
                End If
            Catch ex As Exception
                ' The error is traced, and the partly filled row is still returned, keeping the
                ' slots set before the failure.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return loRow
        End Function

        Private Function GetSelectedStrategies() As List(Of StrategyItem)
            Dim loList As New List(Of StrategyItem)
            If moStrategies Is Nothing Then Return loList
            ' Each selected row is mapped back to its strategy by the ID in slot 0. Rows whose
            ' strategy is no longer in the collection are skipped, so the list can be shorter than
            ' the selection.
            For Each loRow As T4Grid.GridRow In pgStrategies.SelectedRows()
                If loRow.RowData Is Nothing Then Continue For
                Dim loStrategy As StrategyItem = Nothing
                If moStrategies.TryGetStrategy(CStr(loRow.RowData(ciIDINDEX)), loStrategy) Then loList.Add(loStrategy)
            Next
            Return loList
        End Function

        ''' <summary>The details panel: the first selected strategy in full.</summary>
        Private Sub UpdateDetails()
            ' Visibility follows the general config on every call, so a changed setting takes
            ' effect on the next RefreshRows, which PostConfig triggers.
            lblDetails.Visible = moGeneralConfig.ShowStrategyDetailsPanel
            If Not lblDetails.Visible Then Exit Sub
            Dim loSelected As List(Of StrategyItem) = GetSelectedStrategies()
            If loSelected.Count = 0 Then
                lblDetails.Text = ""
            Else
                ' Only the first selected strategy is described, even when several rows are
                ' selected.
                lblDetails.Text = String.Format("{0}{1}{2}", loSelected(0).FullName, vbCrLf, loSelected(0).DescriptionFull)
            End If
        End Sub

#End Region

#Region " Handlers "

        Private Sub btnSaved_Click(sender As Object, e As System.EventArgs) Handles btnSaved.Click
            ' Clicking the button of the view already shown does nothing, because of the identity
            ' check in ShowStrategies.
            ShowStrategies(SavedStrategies.Instance)
        End Sub

        Private Sub btnRFQ_Click(sender As Object, e As System.EventArgs) Handles btnRFQ.Click
            ShowStrategies(RFQStrategies.Instance)
        End Sub

        Private Sub btnToSolver_Click(sender As Object, e As System.EventArgs) Handles btnToSolver.Click
            Dim loSelected As List(Of StrategyItem) = GetSelectedStrategies()
            ' Only the first selected strategy goes to the solver; with nothing selected, nothing
            ' happens.
            If loSelected.Count > 0 Then GlobalCore.OptionStrategySolverAddStrategyItem(loSelected(0))
        End Sub

        Private Sub pgStrategies_DoubleClick(sender As Object, e As System.EventArgs) Handles pgStrategies.DoubleClick
            ' A double click uses the grid's current selection, just like the To Solver button.
            btnToSolver_Click(sender, e)
        End Sub

        Private Sub pgStrategies_SelectionChanged(sender As Object, e As System.EventArgs) Handles pgStrategies.SelectionChanged
            UpdateDetails()
        End Sub

        ''' <summary>Drops the selected saved strategies (RFQ strategies come and go with the RFQs).</summary>
        Private Sub btnRemove_Click(sender As Object, e As System.EventArgs) Handles btnRemove.Click
            ' Guards against a click in the RFQ view, even though the button is disabled there.
            ' The grid rows are not changed here; only the collection's event handlers change
            ' them.
            If moStrategies IsNot SavedStrategies.Instance Then Exit Sub
            ' GetSelectedStrategies returns a new list, so removing items from the collection does
            ' not alter the list being looped over.
            For Each loStrategy As StrategyItem In GetSelectedStrategies()
                SavedStrategies.Instance.RemoveStrategyItem(loStrategy.StrategyID)
            Next
        End Sub

        Private Sub btnRemoveAll_Click(sender As Object, e As System.EventArgs) Handles btnRemoveAll.Click
            If moStrategies Is Nothing Then Exit Sub
            ' After confirmation, this empties whichever collection is shown, the RFQ one
            ' included.
            If Dialogs.Confirm(Me, ResourceManager.GetResourceString(Me.GetType(), "Remove all the strategies?"), Text) Then
                moStrategies.RemoveAll()
            End If
        End Sub

        Private Sub btnProperties_Click(sender As Object, e As System.EventArgs) Handles btnProperties.Click
            Try
                ' Before the popup opens, the config receives the current columns, and its flags
                ' take the grid's present visibility, so the popup starts from what the user sees.
                moColumnConfig.SetLayoutColumns(pgStrategies.SelectedGridLayout.Columns)
                ReadColumnConfig()
                Dim loForm As New Config.frmOptionSavedStrategyProperties(Me)
                ' The popup opens just under the Properties button, converted to screen
                ' coordinates.
                Dim loLocation As System.Drawing.Point = tsTools.PointToScreen(New System.Drawing.Point(btnProperties.Bounds.Left, btnProperties.Bounds.Bottom))
                T4Grid.Util.PopupHelper.ShowPopup(Me, loForm, loLocation)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

#Region " Configuration "

        ''' <summary>The column flags take the columns' current visibility.</summary>
        Private Sub ReadColumnConfig()
            For Each loProperty In GetColumnProperties()
                Dim loColumn As PerfGridColumn = pgStrategies.SelectedGridLayout.Columns.Item(loProperty.Value)
                ' A flag whose column is not in the layout keeps its old value.
                If loColumn IsNot Nothing Then loProperty.Key.SetValue(moColumnConfig, loColumn.Visible, Nothing)
            Next
        End Sub

        ''' <summary>The columns are shown or hidden as the column flags say.</summary>
        Private Sub ApplyColumnConfig()
            For Each loProperty In GetColumnProperties()
                Dim loColumn As PerfGridColumn = pgStrategies.SelectedGridLayout.Columns.Item(loProperty.Value)
                ' Each column's Visible setting is taken from its flag; columns with no flag are
                ' left as they are.
                If loColumn IsNot Nothing Then loColumn.Visible = CBool(loProperty.Key.GetValue(moColumnConfig, Nothing))
            Next
        End Sub

        ''' <summary>Each column flag of ColumnConfig with the column name (its alias).</summary>
        Private Function GetColumnProperties() As List(Of KeyValuePair(Of Reflection.PropertyInfo, String))
            Dim loList As New List(Of KeyValuePair(Of Reflection.PropertyInfo, String))
            ' Only Boolean properties that carry an alias attribute count as column flags. The
            ' alias is the column name, such as "18", and any other property is ignored.
            For Each loProperty As Reflection.PropertyInfo In GetType(Config.ColumnConfig).GetProperties()
                Dim loAlias = TryCast(Attribute.GetCustomAttribute(loProperty, GetType(Properties.Config.PropertyAliasAttribute)), Properties.Config.PropertyAliasAttribute)
                If loAlias IsNot Nothing AndAlso loProperty.PropertyType Is GetType(Boolean) Then
                    loList.Add(New KeyValuePair(Of Reflection.PropertyInfo, String)(loProperty, loAlias.Value))
                End If
            Next
            Return loList
        End Function

        Private Sub ApplyGrouping()
            If pgStrategies.SelectedGridLayout Is Nothing Then Exit Sub
            ' Both the grid's grouping and the layout's list of grouped columns are cleared, so
            ' regrouping never stacks a second group on top of the old one.
            pgStrategies.ClearGrouping()
            pgStrategies.SelectedGridLayout.GroupedColumns.Clear()
            If moGeneralConfig.GroupStrategy Then
                ' Rows are grouped by the contracts column, found by its name.
                pgStrategies.GroupColumn(pgStrategies.SelectedGridLayout.Columns.Item(cstrGROUPCOLUMN))
            End If
        End Sub

        Public ReadOnly Property ConfigContext As ConfigContext Implements IConfigHost.ConfigContext
            Get
                Return ConfigContext.Default
            End Get
        End Property

        Public Event ConfigurationChanged As EventHandler(Of ConfigChangedEventArgs) Implements IConfigHost.ConfigurationChanged

        Public Function GetConfigurationParameters() As IEnumerable(Of ConfigParameter) Implements IConfigHost.GetConfigurationParameters
            ' The popup edits these three objects in place through the parameters built here;
            ' PostConfig applies the result.
            Dim loBuilder As New ConfigBuilder(Me, ConfigContext.Default)
            loBuilder.AddComponent(moGeneralConfig)
            loBuilder.AddComponent(moFilterConfig)
            loBuilder.AddComponent(moColumnConfig)
            Return loBuilder
        End Function

        Public Sub PostConfig(e As PostConfigArgs) Implements IConfigHost.PostConfig
            Try
                ' Visibility, layout and grouping change inside one update, so the grid redraws
                ' once.
                pgStrategies.BeginUpdate()
                Try
                    ApplyColumnConfig()
                    pgStrategies.SetGridLayout(cstrLAYOUT)
                    ApplyGrouping()
                Finally
                    pgStrategies.EndUpdate()
                End Try
                ' Rows are rebuilt outside the inner update because RefreshRows runs its own, and
                ' because the strategy filter may have changed.
                RefreshRows()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Sub RaiseConfigChanged() Implements IConfigHost.RaiseConfigChanged
            RaiseEvent ConfigurationChanged(Me, ConfigChangedEventArgs.Empty)
        End Sub

#End Region

#Region " Settings "

        ''' <summary>The window keeps its settings, grid layout, the list shown and the saved strategies.</summary>
        Public Overrides Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False)
            Try
                ' The base settings are saved first. pblnMinimum is passed only to the base call;
                ' the parts below are always written.
                MyBase.SaveSettings(poNode, pblnMinimum)
                If poNode Is Nothing Then Exit Sub
                moGeneralConfig.SaveSettings(poNode)
                moFilterConfig.SaveSettings(poNode)
                pgStrategies.SaveSettings(poNode, False)
                modGlobal.SaveAttribute(poNode, cstrVIEWATTRIBUTE, If(btnRFQ.Checked, "RFQ", "Saved"))
                ' The saved strategies are stored in this window's node whichever view is shown,
                ' so the workspace keeps them with the window.
                SavedStrategies.Instance.SaveSettings(poNode)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing)
            Try
                ' The base settings are loaded first. Without a node, nothing else is loaded, and
                ' OnLoad then falls back to the saved strategies.
                MyBase.LoadSettings(poNode)
                If poNode Is Nothing Then Exit Sub
                ' The filter and grouping flags are loaded before any collection is shown, so
                ' IsShown and ApplyGrouping use the loaded values.
                moGeneralConfig.LoadSettings(poNode)
                moFilterConfig.LoadSettings(poNode)
                pgStrategies.LoadSettings(poNode)
                ' The stored grid settings are loaded first, then the shared layout is selected
                ' and grouped by the loaded flag.
                pgStrategies.SetGridLayout(cstrLAYOUT)
                ApplyGrouping()
                ' The saved strategies are loaded before ShowStrategies, so the rows are built
                ' from the loaded items.
                SavedStrategies.Instance.LoadSettings(poNode)
                ' A missing attribute reads as "Saved". If the chosen collection is already shown,
                ' ShowStrategies returns at once and the rows are not rebuilt here.
                If modGlobal.GetAttribute(poNode, cstrVIEWATTRIBUTE, "Saved") = "RFQ" Then
                    ShowStrategies(RFQStrategies.Instance)
                Else
                    ShowStrategies(SavedStrategies.Instance)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

    End Class

End Namespace
