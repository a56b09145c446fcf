Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.MarketHistory.Config

Namespace MarketHistory
    ''' <summary>
    ''' Time and sales of one market (the contract and market ID it is opened with, or the ones saved
    ''' with it): each trade's time, price, volume, whether it hit the bid or lifted the offer, and the
    ''' total traded volume, newest first. Trades smaller than the configured volume filter are left out.
    ''' </summary>
    Friend Class frmMarketHistory : Inherits frmCore

        Private Enum ColDataIndex
            Time = 0
            Price = 1
            Volume = 2
            Side = 3
            TotalVolume = 4
        End Enum

        ''' <summary>
        ''' All five columns and the Time sort are added under this one layout name, and
        ''' SetGridLayout then makes that layout the grid's current one.
        ''' </summary>
        Private Const LAYOUT_NAME As String = "General"
        ''' <summary>
        ''' Upper bound on the rows kept: AddTrade checks the count after each row it adds and
        ''' removes one row at that point, so the grid never stays above 5000.
        ''' </summary>
        Private Const MAX_ROWS As Integer = 5000

        Friend WithEvents pgTrades As PerfGrid
        Private WithEvents moMarket As Market
        ''' <summary>Finds the market once the contract's markets are in (the front month when no market is named).</summary>
        Private WithEvents moContractPosition As ContractPosition
        ''' <summary>
        ''' Holds the volume filter that AddTrade compares each trade against; LoadSettings restores
        ''' it and SaveSettings writes it with the window's settings.
        ''' </summary>
        Private moConfig As New MarketHistoryConfig
        ''' <summary>
        ''' Market identity read from saved settings. OnLoad uses these three only when the startup
        ''' parameters carry no contract and a non-empty exchange ID was saved.
        ''' </summary>
        Private msLoadedExchangeID As String = ""
        Private msLoadedContractID As String = ""
        Private msLoadedMarketID As String = ""

        Public Sub New()
            MyBase.New()
            InitializeGrid()
        End Sub

        ''' <summary>
        ''' Builds the grid before the title is set, so the columns exist before OnLoad restores
        ''' grid settings into them.
        ''' </summary>
        Public Sub New(ByVal poParams As WindowStartupParams)
            MyBase.New(poParams, T4ClientWindow.MarketHistory, IcoResource.TabDepth)
            InitializeGrid()
            Me.Text = ResourceManager.GetResourceString(Me.GetType(), "Market History")
        End Sub

        ''' <summary>
        ''' A failure while adding columns or setting the layout is logged and leaves the grid as
        ''' far as it got. ResumeLayout still runs, so the window opens either way.
        ''' </summary>
        Private Sub InitializeGrid()
            SuspendLayout()
            pgTrades = New PerfGrid()
            pgTrades.Dock = DockStyle.Fill
            pgTrades.Name = "pgTrades"
            Controls.Add(pgTrades)
            ClientSize = New System.Drawing.Size(380, 420)
            Try
                With pgTrades
                    .AsyncMode = AsyncMode.NoAsync
                    .SelectionMode = SelectionMode.Row
                    .EditMode = EditMode.ReadOnly
                End With
                ' The format "{0:h:mm:ss.fff tt}" shows a time such as 2:05:09.123 PM. Sorting
                ' this column descending, and adding it to the layout's sorted columns below,
                ' keeps the newest trade at the top.
                pgTrades.AddColumn(LAYOUT_NAME, ColDataIndex.Time.ToString, ColDataIndex.Time, ResourceManager.GetResourceString(Me.GetType, "Time"), True, TextAlignment.MiddleLeft, FormatType.DateTime, "{0:h:mm:ss.fff tt}", 100).SortDirection = SortDirection.Descending
                pgTrades.AddColumn(LAYOUT_NAME, ColDataIndex.Price.ToString, ColDataIndex.Price, ResourceManager.GetResourceString(Me.GetType, "Price"), True, TextAlignment.MiddleRight, FormatType.String, "", 80)
                pgTrades.AddColumn(LAYOUT_NAME, ColDataIndex.Volume.ToString, ColDataIndex.Volume, ResourceManager.GetResourceString(Me.GetType, "Volume"), True, TextAlignment.MiddleRight, FormatType.Int32, "", 70)
                pgTrades.AddColumn(LAYOUT_NAME, ColDataIndex.Side.ToString, ColDataIndex.Side, ResourceManager.GetResourceString(Me.GetType, "At"), True, TextAlignment.MiddleCenter, FormatType.String, "", 50)
                pgTrades.AddColumn(LAYOUT_NAME, ColDataIndex.TotalVolume.ToString, ColDataIndex.TotalVolume, ResourceManager.GetResourceString(Me.GetType, "TTV"), True, TextAlignment.MiddleRight, FormatType.Int32, "", 80)
                ' The layout is fetched by the same name the columns were added under. Its Columns
                ' are keyed by the enum names passed to AddColumn as column names.
                Dim loLayout As PerfGridLayout = pgTrades(LAYOUT_NAME)
                loLayout.SortedColumns.Add(loLayout.Columns.Item(ColDataIndex.Time.ToString))
                pgTrades.SetGridLayout(LAYOUT_NAME)
            Catch ex As Exception
                Trace.WriteLine("frmMarketHistory::InitializeGrid Error: " & ex.ToString, "Error")
            End Try
            ResumeLayout(False)
        End Sub

        ''' <summary>
        ''' LoadSettings must run first, because it fills the msLoaded fields that the fallback
        ''' below reads. FormLoaded is reported even when this setup throws.
        ''' </summary>
        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            Try
                LoadSettings(StartupParams.Settings)
                Dim loContract As Contract = StartupParams.Contract
                Dim sMarketID As String = StartupParams.MarketID
                ' A contract given at startup wins over the saved one; the saved market ID goes
                ' with the saved contract.
                If loContract Is Nothing AndAlso msLoadedExchangeID <> "" Then
                    loContract = GlobalCore.Host.MarketData.GetContract(msLoadedExchangeID, msLoadedContractID)
                    sMarketID = msLoadedMarketID
                End If
                If loContract IsNot Nothing Then
                    moContractPosition = New ContractPosition
                    ' The market is not chosen here. It is set when the position raises Loaded.
                    moContractPosition.Init(loContract, sMarketID, True)
                End If
            Catch ex As Exception
                Trace.WriteLine("frmMarketHistory::OnLoad Error: " & ex.ToString, "Error")
            End Try
            If GlobalCore IsNot Nothing Then GlobalCore.Forms.FormLoaded(Me)
        End Sub

        ''' <summary>
        ''' Unsubscribing and clearing the rows comes first. Then the position is disposed and set
        ''' to Nothing, so a Loaded callback that still arrives finds Nothing and sets no market.
        ''' </summary>
        Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
            SetMarket(Nothing)
            If moContractPosition IsNot Nothing Then
                moContractPosition.Dispose()
                moContractPosition = Nothing
            End If
            MyBase.OnFormClosed(e)
        End Sub

        ''' <summary>
        ''' The market's IDs are written only while a market is set. The volume filter and the
        ''' grid's own settings are written whenever a node is given.
        ''' </summary>
        Public Overrides Sub SaveSettings(ByVal poNode As Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False)
            MyBase.SaveSettings(poNode, pblnMinimum)
            If poNode Is Nothing Then Exit Sub
            If moMarket IsNot Nothing Then
                SaveAttribute(poNode, "ExchangeID", moMarket.Exchange.ExchangeID)
                SaveAttribute(poNode, "ContractID", moMarket.Contract.ContractID)
                SaveAttribute(poNode, "MarketID", moMarket.MarketID)
            End If
            T4Grid.Configuration.ConfigUtil.SaveConfigSettings(moConfig, poNode)
            pgTrades.SaveSettings(poNode, False)
        End Sub

        ''' <summary>
        ''' With no node, the msLoaded fields stay empty, and OnLoad then relies on the startup
        ''' contract alone.
        ''' </summary>
        Public Overrides Sub LoadSettings(Optional ByVal poNode As Xml.XmlNode = Nothing)
            MyBase.LoadSettings(poNode)
            If poNode Is Nothing Then Exit Sub
            msLoadedExchangeID = GetAttribute(poNode, "ExchangeID", "")
            msLoadedContractID = GetAttribute(poNode, "ContractID", "")
            msLoadedMarketID = GetAttribute(poNode, "MarketID", "")
            T4Grid.Configuration.ConfigUtil.RestoreConfigSettings(moConfig, poNode)
            pgTrades.LoadSettings(poNode)
        End Sub

        ''' <summary>
        ''' The market is set inside GUIInvoke on this form. The Nothing check covers the window
        ''' having closed in between, since OnFormClosed clears moContractPosition.
        ''' </summary>
        Private Sub moContractPosition_Loaded() Handles moContractPosition.Loaded
            GUIInvoke(Me, New MethodInvoker(Sub()
                                             If moContractPosition IsNot Nothing Then SetMarket(moContractPosition.Market)
                                         End Sub), Nothing, False)
        End Sub

        ''' <summary>Follows the market's trades (subscribing to its depth while shown) and titles the window with it.</summary>
        Private Sub SetMarket(ByVal poMarket As Market)
            ' Clearing moMarket before asking for no depth detaches the WithEvents handlers first.
            ' After that, this window neither answers the old market's subscription checks nor
            ' takes its trades.
            If moMarket IsNot Nothing Then
                Dim loOld As Market = moMarket
                moMarket = Nothing
                loOld.DepthSubscribe(DepthBuffer.None)
            End If
            moMarket = poMarket
            ' Rows are cleared on every change, including a change to Nothing, so trades of two
            ' markets never share the grid.
            pgTrades.ClearRows()
            If moMarket IsNot Nothing Then
                CustomText = moMarket.Display.ShortDescription(False)
                ' Asks for the same depth buffer and Level1 that the check handler below holds the
                ' subscription to.
                moMarket.DepthSubscribe(GlobalCore.Settings.GlobalSettings.DepthBuffer, DepthLevels.Level1)
            End If
        End Sub

        ''' <summary>
        ''' When the market asks what depth its subscribers need, this window passes the request
        ''' through DepthSubscribeAtLeast with its own needs. These are the global depth buffer and
        ''' Level1.
        ''' </summary>
        Private Sub moMarket_MarketCheckSubscription(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels) Handles moMarket.MarketCheckSubscription
            penDepthBuffer = poMarket.DepthSubscribeAtLeast(GlobalCore.Settings.GlobalSettings.DepthBuffer, penDepthBuffer)
            penDepthLevels = poMarket.DepthSubscribeAtLeast(DepthLevels.Level1, penDepthLevels)
        End Sub

        ''' <summary>
        ''' Only the grid update is moved into GUIInvoke; AddTrade does the filtering.
        ''' </summary>
        Private Sub moMarket_MarketDepthTrade(ByVal poMarket As Market, ByVal poTrade As MarketTrade) Handles moMarket.MarketDepthTrade
            GUIInvoke(Me, New MethodInvoker(Sub() AddTrade(poTrade)), Nothing, False)
        End Sub

        ''' <summary>
        ''' The filter compares the trade's LastTradeTotalVolume, so with a filter of 5 a trade of 3
        ''' is skipped and a trade of 5 is shown. A trade at neither bid nor offer gets an empty At
        ''' column.
        ''' </summary>
        Private Sub AddTrade(ByVal poTrade As MarketTrade)
            If poTrade Is Nothing OrElse poTrade.LastTradeTotalVolume < moConfig.VolumeFilter Then Exit Sub
            Dim sSide As String = ""
            Select Case poTrade.AtBidOrOffer
                Case BidOffer.Bid : sSide = ResourceManager.GetResourceString(Me.GetType, "Bid")
                Case BidOffer.Offer : sSide = ResourceManager.GetResourceString(Me.GetType, "Offer")
            End Select
            pgTrades.AddRow(New Object() {DateTimeDisplay.Create(poTrade.Time).LocalDate, poTrade.DisplayLastTradePriceString, poTrade.LastTradeTotalVolume, sSide, poTrade.TotalTradedVolume})
            ' Runs after every add, so at 5001 rows the row at index 0 is removed, bringing the
            ' count back to 5000.
            If pgTrades.Rows.Count > MAX_ROWS Then pgTrades.RemoveRow(pgTrades.Rows(0))
        End Sub

    End Class
End Namespace
