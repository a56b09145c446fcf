' Shows a live and historical tape of trades and RFQs for a chosen set of contracts, with one grid
' row per event. Init(list) builds a ContractGroup2. That group replays history into
' OnChartDataComplete and streams live trades into moContractGroup_ContractTrade, while live RFQs
' arrive through moMarketData_MarketRFQ. Every path ends in DisplayTrade or DisplayRFQ, which add
' an object array whose positions follow OHColDataIndex. Users in the InRoleANTS1 role also get a
' StrategySnapshotItemManager per option contract, so their live option trades carry Greeks, net
' edge and vega cash. Visibility is recomputed through pgMarket.SetRowFilter against the filter
' fields, the expiry tab and the strategy filter, and LoadSettings/SaveSettings persist these
' under an OptionHistory element.
Imports DALLEDEX.T4Grid
Imports DALLEDEX.APIPlus
Imports System.ComponentModel
Imports DALLEDEX.T4Screen2.OptionStrategies
Imports DALLEDEX.T4Screen2.Settings
Imports DALLEDEX.OptionsMath.Util
Imports DALLEDEX.T4Screen2.Properties.Config
Imports DALLEDEX.T4Screen2.ContractHistory.Config
Imports DALLEDEX.T4Grid.UserEdit.Editors

Namespace ContractHistory
    Partial Public Class ContractHistoryGrid
        Implements ISettings

        ''' <summary>
        ''' Layout is suspended while the designer controls get their text, grid settings, columns
        ''' and toolbar images, then resumed with ResumeLayout(False) so no extra layout pass is
        ''' forced. InitGrid runs before CreateColumns so the columns are added to a grid that is
        ''' already configured. A failure inside the Try is only traced, which leaves a partly
        ''' set-up control instead of throwing out of the constructor.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call

            Me.SuspendLayout()
            ' This call sits before the Try block, so an exception raised while setting the
            ' tooltip texts is not caught by the handler below.
            InitializeScreenText()

            Try

                ' The order matters: the grid is configured first, the toolbar second, and the
                ' "General" and "Options" column layouts last.
                InitGrid()
                InitTools()
                CreateColumns()

                tsbProperties.ImageResource = PngResource.Properties
                tscbLock.ImageResource = PngResource.ScrollBarLockOverlay
                tscbLock.ImageCheckedResource = PngResource.lockedscrollbar

                ' The split button offers three window kinds and defaults to the advanced option
                ' board. wsbNew_WindowClick acts on the choice, and Init(list) hides the button
                ' unless exactly one contract is loaded.
                wsbNew.ShowWindowMenus(T4ClientWindow.OptionHistory Or T4ClientWindow.AdvOptionBoard Or T4ClientWindow.FastBoard)
                wsbNew.DefaultWindowMenu = T4ClientWindow.AdvOptionBoard

                ' The check and image margins are turned off so the context menu entries show as
                ' plain text. The strategy filter drop-down is given the same renderer so both
                ' menus look alike.
                mnuContext.Renderer = DALLEDEX.APIPlus.StandardRenderer.DefaultRenderer()
                mnuContext.ShowCheckMargin = False
                mnuContext.ShowImageMargin = False
                tsmfMarketFilter.DropDown.Renderer = APIPlus.StandardRenderer.DefaultRenderer

            Catch ex As Exception

                modTrace.TraceException(TraceLevel.Error, ex)

            End Try

            Me.ResumeLayout(False)

        End Sub

#Region " Class Variables "
        ''' <summary>
        ''' Positions in the object array that DisplayTrade and DisplayRFQ add as a row, and also
        ''' the DataIndex values used by the columns and by the style, filter and sort handlers.
        ''' Plain trade rows and RFQ rows fill positions 0 to 12. Strategy rows fill positions up to
        ''' NetEdge (33), where the raw Price kept for filtering is stored. Reordering members would
        ''' break every numeric index used in this class.
        ''' </summary>
        Enum OHColDataIndex
            Market
            Description
            Expiry
            Time
            Price
            Volume
            Style
            TTV
            Type
            TradeVolume
            ExchangeID
            ContractID
            ContractType
            Theo
            Delta
            Vega
            VegaDollars
            OEV
            Gamma
            OEG
            Theta
            ThetaDollars
            OET
            NetEdgeDisplay
            TheoDifference
            UnderlyingPrice
            CruxVolatility
            TradeVolatilityDifference
            VolatilityInitiator
            TradeVolumeVegaCash
            TradeVolumeVega
            VolumeVegaCash
            VolumeVega
            NetEdge
        End Enum

        ''' <summary>
        ''' Smallest trade volume that a non-RFQ row needs to stay visible. The default of 1 hides
        ''' rows with zero volume. Change it through VolumeFilter so the row filter is re-run.
        ''' </summary>
        Private miVolFilter As Integer = 1
        ''' <summary>
        ''' Trade volume that a row must exceed to be painted with its own style colour as
        ''' background. A value of 0 turns this highlighting off. Both pgMarket_CustomRowStyle and
        ''' pgMarket_CustomCellStyle use the same strict greater-than test.
        ''' </summary>
        Private miHighlightFilter As Integer = 0
        ''' <summary>
        ''' Trade volume at or above which IsRowAlert plays the sound file for a visible row. A
        ''' value of 0 disables the alert.
        ''' </summary>
        Private miTradeVolumeSound As Integer = 0
        ''' <summary>
        ''' Threshold for highlighting the net edge cell (DataIndex 23) for InRoleANTS1 users. Any
        ''' parsed value greater than or equal to this threshold is highlighted.
        ''' </summary>
        Private mdHighlightNetEdgeFilter As Decimal = 0
        ''' <summary>
        ''' For InRoleANTS1 users, a row whose non-zero net edge is at or below this value is
        ''' hidden. With a value of 0, rows that have no net edge stay visible.
        ''' </summary>
        Private mdNetEdgeFilter As Decimal = 0

        ''' <summary>
        ''' Name of the tab that CreateTabList selects on its next rebuild. Init() sets it to "All",
        ''' and LoadSettings sets it from the saved Expiry attribute, because the tabs only exist
        ''' once the market lists have arrived.
        ''' </summary>
        Private msLoaded_TabName As String = ""
        ''' <summary>
        ''' When True, ddTabs_CheckedChanged ignores tab changes and does not touch the expiry
        ''' filter or the description.
        ''' </summary>
        Private mbUpdatingTabs As Boolean = False

        ''' <summary>
        ''' Expiry integer taken from the selected tab's Tag. The All tab carries 0, which switches
        ''' the expiry test in IsRowFiltered off.
        ''' </summary>
        Private miExpiryDate As Integer = 0 '' added to track changed Expires in ddTabs_CheckedChanged

        ''' <summary>
        ''' Source of live RFQs. Init(list) assigns it only once, and the WithEvents declaration
        ''' wires moMarketData_MarketRFQ to it automatically.
        ''' </summary>
        Private WithEvents moMarketData As MarketData

#End Region

#Region " Properties "
        ''' <summary>
        ''' Owns the trade subscriptions for the loaded contracts. Its events are wired with
        ''' AddHandler rather than Handles so that Init can unhook a group it is replacing before
        ''' disposing it.
        ''' </summary>
        Private WithEvents moContractGroup As ContractGroup2

        ''' <summary>
        ''' Keyed by Contract.ContractKey. Entries are added only for option contracts and only for
        ''' InRoleANTS1 users, and every Init disposes and clears them.
        ''' moContractGroup_ContractTrade uses the key to decide whether a trade gets strategy
        ''' columns.
        ''' </summary>
        Private moStrategyItemManagers As New Dictionary(Of String, StrategySnapshotItemManager)

        ''' <summary>
        ''' Copy of the host's LastTradeSpd setting. While it is False, IsRowFiltered hides rows of
        ''' type "SP".
        ''' </summary>
        Private mbShowSpreadTrades As Boolean = False
        Private mbShowRFQs As Boolean = True
        ''' <summary>
        ''' Decides whether "SPRD" rows, "" (outright) rows, or both are shown. See the type test in
        ''' IsRowFiltered.
        ''' </summary>
        Private menTradeDisplay As TradeDisplayType = TradeDisplayType.None
        ''' <summary>
        ''' While True, a left click on the Theo, net edge or theo difference cells opens a contract
        ''' window, and those column headers are painted light green.
        ''' </summary>
        Private mbOneClickContractWindow As Boolean = True

        ''' <summary>
        ''' New Date(0) has Ticks = 0, which serves as the "no live trade yet" marker. Once the
        ''' first live trade sets it, OnChartDataComplete drops history trades at or after that
        ''' time, because the live feed already showed them.
        ''' </summary>
        Private mdFirstTrade As Date = New Date(0)
        ''' <summary>
        ''' Same marker for RFQs. moMarketData_MarketRFQ sets it from the first live RFQ, and
        ''' history RFQs from that time onward are skipped.
        ''' </summary>
        Private mdFirstRFQ As Date = New Date(0)

        ''' <summary>
        ''' These three config objects are handed to the properties dialog in tsbProperties_Click.
        ''' moColumnConfig is also applied to the active layout's columns in SetView.
        ''' </summary>
        Private moDisplayConfig As DisplayConfig = New DisplayConfig(Me, False)
        Private moColumnConfig As ColumnConfig = New ColumnConfig
        Private moOptionHistoryConfig As OptionHistoryConfig = New OptionHistoryConfig(AddressOf Alerts.PlayWavResource)

        ''' <summary>
        ''' Localised labels that DisplayTrade stores at position 28. pgMarket_CustomCellStyle
        ''' compares cells with these labels using Is, which is reference equality. The test works
        ''' because the row holds these very field instances.
        ''' </summary>
        Private cstrBoughtOver As String = ResourceManager.GetResourceString(Me.GetType, "BOUGHT OVER")
        Private cstrBoughtUnder As String = ResourceManager.GetResourceString(Me.GetType, "bought under")
        Private cstrSoldOver As String = ResourceManager.GetResourceString(Me.GetType, "sold over")
        Private cstrSoldUnder As String = ResourceManager.GetResourceString(Me.GetType, "SOLD UNDER")

        ''' <summary>
        ''' Raised after Init(list) and after a tab change, because Description is built from both
        ''' the contract set and the selected tab.
        ''' </summary>
        Public Event DescriptionChanged()

        ''' <summary>
        ''' Default alert sound path. LoadSettings falls back to the same path when the
        ''' TradeVolumeSoundFileName attribute is absent.
        ''' </summary>
        Private mstrTradeVolumeSoundName As String = $"{Audio_Path()}Alert_OnContractTrade.wav"

#End Region 'Class variables
#Region "Public Functions And Properties"

        ''' <summary>
        ''' Never returns Nothing. With no contract group it returns a new empty list, so callers
        ''' such as tsbNew_Click can pass it straight to the picker.
        ''' </summary>
        Public ReadOnly Property GetContracts As List(Of Contract)
            Get
                If moContractGroup IsNot Nothing Then
                    Return moContractGroup.GetContracts
                Else
                    Return New List(Of Contract)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Builds the caption from the loaded contracts and the selected tab. With no group or no
        ''' contracts it returns the localised "unavailable" text.
        ''' </summary>
        Public ReadOnly Property Description As String
            Get
                Dim f_strDescription As String = ResourceManager.GetResourceString(Me.GetType, "Contract History Is Unavailable")
                If moContractGroup IsNot Nothing AndAlso moContractGroup.Count >= 1 Then
                    Dim l_strTabtext As String = ""
                    If ddTabs.DropDownItem IsNot Nothing Then
                        l_strTabtext = " - " & ddTabs.DropDownItem.TextUnChecked
                    End If

                    ' One contract gives "<description> - <tab> - Contract History". The tab part
                    ' is omitted when no tab is selected.
                    If moContractGroup.Count = 1 Then
                        Dim l_Contract As Contract = moContractGroup.GetFirstContract
                        f_strDescription = String.Format("{0}{1} - {2}", l_Contract.Display.Description(True), l_strTabtext, ResourceManager.GetResourceString(Me.GetType, "Contract History"))
                    Else
                        Dim l_strOptions As String = Nothing
                        Dim l_strFutures As String = Nothing
                        Dim l_strDetail As String = Nothing
                        ' With several contracts, the ContractIDs are split into comma-separated
                        ' option and future lists. Contracts of any other type are left out of the
                        ' caption.
                        For Each l_Contract In moContractGroup.GetContracts
                            If l_Contract.ContractType = ContractType.Options Then
                                If String.IsNullOrWhiteSpace(l_strOptions) Then
                                    l_strOptions = l_Contract.ContractID
                                Else
                                    l_strOptions &= ", " & l_Contract.ContractID
                                End If
                            ElseIf l_Contract.ContractType = ContractType.Futures Then
                                If String.IsNullOrWhiteSpace(l_strFutures) Then
                                    l_strFutures = l_Contract.ContractID
                                Else
                                    l_strFutures &= ", " & l_Contract.ContractID
                                End If
                            End If
                        Next
                        ' Futures are listed first. Futures F1 and F2 plus option O1 give
                        ' "Futures: F1, F2 Options: O1"; the " Options:" resource string carries
                        ' its own leading space. If neither list has entries, the detail is
                        ' Nothing and String.Format renders it as empty.
                        If Not String.IsNullOrWhiteSpace(l_strFutures) Then
                            l_strDetail = ResourceManager.GetResourceString(Me.GetType, "Futures:") & " " & l_strFutures
                            If Not String.IsNullOrWhiteSpace(l_strOptions) Then
                                l_strDetail &= ResourceManager.GetResourceString(Me.GetType, " Options:") & " " & l_strOptions
                            End If
                        ElseIf Not String.IsNullOrWhiteSpace(l_strOptions) Then
                            l_strDetail = ResourceManager.GetResourceString(Me.GetType, "Options:") & " " & l_strOptions
                        End If
                        f_strDescription = String.Format("{0}{1} - {2}", l_strDetail, l_strTabtext, ResourceManager.GetResourceString(Me.GetType, "Contract History"))
                    End If
                End If
                Return f_strDescription
            End Get
        End Property

        ''' <summary>
        ''' The setter re-runs the row filter only when the value actually changes. The same pattern
        ''' is used by HighlightFilter, HighlightNetEdgeFilter, NetEdgeFilter and ShowRFQs.
        ''' </summary>
        Public Property VolumeFilter As Integer
            Get
                Return miVolFilter
            End Get
            Set(Value As Integer)
                If miVolFilter <> Value Then
                    miVolFilter = Value
                    pgMarket.SetRowFilter(Nothing)
                End If
            End Set
        End Property

        Public Property HighlightFilter As Integer
            Get
                Return miHighlightFilter
            End Get
            Set(ByVal value As Integer)
                If miHighlightFilter <> value Then
                    miHighlightFilter = value
                    pgMarket.SetRowFilter(Nothing)
                End If
            End Set
        End Property

        ''' <summary>
        ''' No re-filter is needed here, because this value only decides whether a sound plays when
        ''' new rows arrive.
        ''' </summary>
        Public Property TradeVolumeSound As Integer
            Get
                Return miTradeVolumeSound
            End Get
            Set(ByVal value As Integer)
                If miTradeVolumeSound <> value Then
                    miTradeVolumeSound = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Used both for playback in IsRowAlert callers and for the properties dialog, where the
        ''' file is offered only if it exists.
        ''' </summary>
        Public Property TradeVolumeSoundFileName As String
            Get
                Return mstrTradeVolumeSoundName
            End Get
            Set(value As String)
                If TradeVolumeSoundFileName <> value Then
                    mstrTradeVolumeSoundName = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Opens a sound-file dialog that starts from the current path and stores whatever path it
        ''' returns.
        ''' </summary>
        Public Sub SelectSoundFile()
            mstrTradeVolumeSoundName = Dialogs.OpenSoundFile(GlobalCore.Forms.MainForm, mstrTradeVolumeSoundName)
        End Sub


        Public Property HighlightNetEdgeFilter As Decimal
            Get
                Return mdHighlightNetEdgeFilter
            End Get
            Set(ByVal value As Decimal)
                If mdHighlightNetEdgeFilter <> value Then
                    mdHighlightNetEdgeFilter = value
                    pgMarket.SetRowFilter(Nothing)
                End If
            End Set
        End Property

        Public Property NetEdgeFilter As Decimal
            Get
                Return mdNetEdgeFilter
            End Get
            Set(ByVal value As Decimal)
                If mdNetEdgeFilter <> value Then
                    mdNetEdgeFilter = value
                    pgMarket.SetRowFilter(Nothing)
                End If
            End Set
        End Property

        Public Property ShowRFQs As Boolean
            Get
                Return mbShowRFQs
            End Get
            Set(value As Boolean)
                If mbShowRFQs <> value Then
                    mbShowRFQs = value
                    pgMarket.SetRowFilter(Nothing)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other setters, this one always re-filters, even when the value is unchanged.
        ''' </summary>
        Public Property TradeType As TradeDisplayType
            Get
                Return menTradeDisplay
            End Get
            Set(value As TradeDisplayType)
                menTradeDisplay = value
                pgMarket.SetRowFilter(Nothing)
            End Set
        End Property

        ''' <summary>
        ''' Refresh repaints the grid, so the green header colouring in
        ''' pgMarket_CustomDrawColumnHeaderCell follows the new value at once.
        ''' </summary>
        Public Property OneClickContractWindow As Boolean
            Get
                Return mbOneClickContractWindow
            End Get
            Set(value As Boolean)
                mbOneClickContractWindow = value
                pgMarket.Refresh()
            End Set
        End Property

        ''' <summary>
        ''' Resets without loading contracts. It disposes the current group and strategy managers,
        ''' re-reads the spread-trade setting, rebuilds the print menu and resets the tab to "All".
        ''' The "General" view is applied only if no layout is selected yet.
        ''' </summary>
        Friend Sub Init()

            'Create a new contractgroup and connect to the live market data
            If moContractGroup IsNot Nothing Then
                RemoveHandler moContractGroup.ContractTrade, AddressOf moContractGroup_ContractTrade
                moContractGroup.Dispose()
                moContractGroup = Nothing
            End If

            If moStrategyItemManagers IsNot Nothing Then
                For Each oManager In moStrategyItemManagers.Values
                    oManager.Dispose()
                Next

                moStrategyItemManagers.Clear()
            End If

            ' Read again here because OnCoreSettingsChanged updates this value only when display
            ' settings change.
            mbShowSpreadTrades = GlobalCore.Host.Settings.LastTradeSpd

            ' CreateSplitItems clears and re-adds its items and handler, so calling it on every
            ' Init does not stack duplicates.
            CreateSplitItems()

            msLoaded_TabName = "All"

            If pgMarket.SelectedGridLayout Is Nothing Then
                SetView("General")
            End If
        End Sub

        ''' <summary>
        ''' Replaces the loaded contracts. The old group is unhooked and disposed, a new group
        ''' subscribes to live trades and history, and the grid is cleared. For InRoleANTS1 users,
        ''' one strategy manager is built per option contract, and the layout is picked to match the
        ''' contract types.
        ''' </summary>
        Friend Sub Init(ByVal poContracts As List(Of Contract))

            ' The window split button only acts on a single contract (see wsbNew_WindowClick), so
            ' it is hidden for any other count.
            wsbNew.Visible = poContracts.Count = 1

            If poContracts IsNot Nothing Then

                'Create a new contractgroup and connect to the live market data
                If moContractGroup IsNot Nothing Then
                    ' Handlers are removed before Dispose so that late events from the old group
                    ' cannot add rows to the freshly cleared grid.
                    RemoveHandler moContractGroup.ContractTrade, AddressOf moContractGroup_ContractTrade
                    RemoveHandler moContractGroup.MarketListsComplete, AddressOf moContractGroup_MarketListsComplete
                    moContractGroup.Dispose()
                    moContractGroup = Nothing
                End If

                ' Each manager is disposed before the dictionary is cleared, so no manager from
                ' the previous contract set stays alive.
                If moStrategyItemManagers IsNot Nothing Then
                    For Each oManager In moStrategyItemManagers.Values
                        oManager.Dispose()
                    Next

                    moStrategyItemManagers.Clear()
                End If

                moContractGroup = New ContractGroup2(GlobalCore.Host, poContracts)
                AddHandler moContractGroup.ContractTrade, AddressOf moContractGroup_ContractTrade
                AddHandler moContractGroup.MarketListsComplete, AddressOf moContractGroup_MarketListsComplete

                ' Old tabs and rows are cleared before any history arrives, so trades from the
                ' previous contract set are not mixed into the new tape.
                ddTabs.Clear()
                pgMarket.ClearRows()

                If moMarketData Is Nothing Then moMarketData = GlobalCore.Host.MarketData
                ' History is delivered asynchronously to OnChartDataComplete, while live trades go
                ' to moContractGroup_ContractTrade. The mdFirstTrade and mdFirstRFQ markers keep
                ' the two from duplicating rows.
                moContractGroup.SubscribeTradeFeedAndHistory(ChartDataRequestApplication.OptionHistory, AddressOf OnChartDataComplete) ' OFW-160: Specify application

                mbShowSpreadTrades = GlobalCore.Host.Settings.LastTradeSpd

                CreateSplitItems()

                ' Only InRoleANTS1 users get strategy managers and an automatic choice between the
                ' Options and General views. Everyone else always gets General.
                If GlobalCore.Host.UserData.InRoleANTS1 Then
                    Dim eMaxType As OptionsMath.FutureOptionType = OptionsMath.FutureOptionType.Future
                    For Each oContract In poContracts
                        ' eMaxType starts at Future and is raised to Option as soon as any
                        ' contract maps to an option, so a mixed list picks the Options view.
                        Dim enType As OptionsMath.FutureOptionType = OptionsMath.Util.Modeling.GetFutureOption(oContract.ContractType)
                        'need to pick the highest menu, if its options, the show I client laods with the General menu
                        'and goes into a loop with only the last option you selected will be in the tab.
                        If enType = OptionsMath.FutureOptionType.Option Then
                            eMaxType = OptionsMath.FutureOptionType.Option
                            Dim oItem As New StrategySnapshotItemManager
                            ' The managers are keyed by ContractKey, and Dictionary.Add throws on
                            ' a key that repeats in poContracts. A manager is stored even when the
                            ' contract has no underlying, but it is left uninitialised in that
                            ' case.
                            moStrategyItemManagers.Add(oContract.ContractKey, oItem)
                            If oContract.Underlying IsNot Nothing Then
                                oItem.Init(oContract)
                            End If
                        End If
                    Next
                    ' With no layout selected, the view follows eMaxType. With a layout already
                    ' selected, the view is switched only on a mismatch, and any layout named
                    ' something else is kept.
                    If pgMarket.SelectedGridLayout Is Nothing Then
                        Select Case eMaxType
                            Case OptionsMath.FutureOptionType.Option : SetView("Options")
                            Case OptionsMath.FutureOptionType.Future : SetView("General")
                        End Select
                    Else
                        Select Case pgMarket.SelectedGridLayoutName
                            Case "Options" : If eMaxType = OptionsMath.FutureOptionType.Future Then SetView("General")
                            Case "General" : If eMaxType = OptionsMath.FutureOptionType.Option Then SetView("Options")
                        End Select
                    End If
                Else
                    SetView("General")
                End If
            End If

            ' Raised for any call, including one with Nothing, so listeners re-read Description.
            RaiseEvent DescriptionChanged()
        End Sub
        ''' <summary>
        ''' Configures pgMarket once. It uses synchronous updates, multi-row selection, cell focus,
        ''' user sorting and no grouping or editing, and it attaches the context menu.
        ''' </summary>
        Private Sub InitGrid()

            Try
                With pgMarket
                    .AsyncMode = AsyncMode.None    ' OFW-178-2-2
                    .SelectionMode = T4Grid.SelectionMode.ExtendedRows
                    ' Caps the grid at 1,000,000 rows. PruneByInsert is the grid's chosen way of
                    ' dropping rows once that limit is reached.
                    .RowLimit = 1000 * 1000
                    .LimitRows = True
                    .PruneMethod = PruneMethod.PruneByInsert
                    ' Xor flips the Font bit in the selected-row style flags. The selected row
                    ' then keeps the light grey background set on the next line.
                    .DefaultGridStyles.SelectedRow.StyleFlags = .DefaultGridStyles.SelectedRow.StyleFlags Xor StyleFlags.Font
                    .DefaultGridStyles.SelectedRow.BackColor = Color.LightGray
                    .AutoSizeOnFontChange = True
                    .DefaultGridStyles.Grid.AllMargins = 2
                    ' Limits best-fit column sizing to 10 rows, which keeps it cheap on a tape
                    ' that can grow very large.
                    .BestFitMaxRows = 10
                    .GroupMode = GroupMode.None
                    .Dock = DockStyle.Fill
                    .EditMode = T4Grid.EditMode.None
                    .FocusMode = T4Grid.FocusMode.Cell
                    .WrapRowFocus = True
                    .AllowUserSorting = True
                    .ContextMenuStrip = mnuContext

                    .UpdateStyle()
                End With
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

        End Sub

        ''' <summary>
        ''' Sets up the toolbar renderer, the new-grid button image and the strategy filter default.
        ''' Any error is written to Trace instead of being raised.
        ''' </summary>
        Public Sub InitTools()
            Try

                tsTools.ShowItemToolTips = False
                tsTools.Renderer = APIPlus.StandardRenderer.DefaultRenderer

                tsbNew.AutoToolTip = False
                tsbNew.ImageResource = PngResource.NewGrid

                ' Strategies start checked in the market filter, so by default no strategy rows
                ' are hidden by tsmfMarketFilter.Filtered.
                tsmfMarketFilter.StrategyCheckedByDefault = True


            Catch ex As Exception
                Trace.WriteLine("OptionBoardGrid2::InitTools Error: " & ex.ToString, "Error")
            End Try

        End Sub

        ''' <summary>
        ''' Restores grid layout, display config and filters from the OptionHistory element found at
        ''' or below poNode. Values are assigned through the property setters, so only the filters
        ''' that actually change re-run the row filter.
        ''' </summary>
        Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
            Dim oNode As System.Xml.XmlNode = poNode
            If poNode IsNot Nothing Then
                ' The descendant-or-self XPath accepts either the OptionHistory element itself or
                ' any ancestor of it.
                oNode = poNode.SelectSingleNode("descendant-or-self::OptionHistory")
            End If

            pgMarket.LoadSettings(oNode)

            DALLEDEX.T4Grid.Configuration.ConfigUtil.RestoreConfigSettings(Me.moDisplayConfig, oNode)

            ' The defaults match the field initialisers: volume filter 1, highlight 0, sound 0 and
            ' net edge filters 0. CInt and CDec throw on text that is not numeric.
            VolumeFilter = CInt(GetAttribute(oNode, "VolFilter", "1"))
            HighlightFilter = CInt(GetAttribute(oNode, "HLFilter", "0"))
            TradeVolumeSound = CInt(GetAttribute(oNode, "TradeVolumeSound", "0"))
            TradeVolumeSoundFileName = GetAttribute(oNode, "TradeVolumeSoundFileName", $"{Audio_Path()}Alert_OnContractTrade.wav")
            HighlightNetEdgeFilter = CDec(GetAttribute(oNode, "HLNEFilter", "0"))
            NetEdgeFilter = CDec(GetAttribute(oNode, "NEFilter", "0"))
            ' The default "-1" makes CBool return True, which matches SaveSettings writing
            ' CInt(True) = -1.
            ShowRFQs = CBool(GetAttribute(oNode, "RFQ", "-1"))
            OneClickContractWindow = CBool(GetAttribute(oNode, "OneClick", "0"))
            Dim enTradeType As TradeDisplayType = TradeDisplayType.None
            ' An empty or unknown TradeType text makes TryParse fail, and the failed call leaves
            ' the enum's default value in enTradeType.
            [Enum].TryParse(Of TradeDisplayType)(GetAttribute(oNode, "TradeType", ""), enTradeType)
            TradeType = enTradeType

            ' The tab is only remembered here and is applied when CreateTabList builds the tabs
            ' after the market data arrives. The strategy filter that follows is given the outer
            ' poNode, not the OptionHistory child.
            msLoaded_TabName = GetAttribute(oNode, "Expiry", "")
            'tab must be processed AFTER loading tabs after connected to the marketdata

            tsmfMarketFilter.LoadSettings(poNode)

            ' Re-applies the layout that pgMarket.LoadSettings restored, so the column config and
            ' the Time/TTV sort are applied again.
            SetView(pgMarket.SelectedGridLayoutName)
            ' Passing All applies the tab fonts, the filter width, the spread-trade setting and
            ' the tooltip theme straight away.
            OnCoreSettingsChanged(DALLEDEX.T4Screen2.Settings.DefaultSettings.SettingType.All)

        End Sub
        ''' <summary>
        ''' Writes the settings under an OptionHistory element, creating it as a child of poNode
        ''' unless poNode already is one. The selected tab is saved only in a full save.
        ''' </summary>
        Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings

            Dim oNode As System.Xml.XmlNode = poNode
            If poNode IsNot Nothing Then
                If poNode.Name <> "OptionHistory" Then
                    oNode = poNode.OwnerDocument.CreateElement("OptionHistory")
                    poNode.AppendChild(oNode)
                End If
                ' The tab Name is either "All" or the expiry integer as text, which is what
                ' LoadSettings hands back to CreateTabList via msLoaded_TabName.
                If Not pblnMinimum Then
                    If ddTabs.DropDownItem IsNot Nothing Then
                        SaveAttribute(oNode, "Expiry", ddTabs.DropDownItem.Name)
                    End If
                End If
            End If

            pgMarket.SaveSettings(oNode, False)

            DALLEDEX.T4Grid.Configuration.ConfigUtil.SaveConfigSettings(Me.moDisplayConfig, oNode, , False)

            SaveAttribute(oNode, "VolFilter", VolumeFilter)
            SaveAttribute(oNode, "HLFilter", HighlightFilter)
            SaveAttribute(oNode, "TradeVolumeSound", TradeVolumeSound)
            SaveAttribute(oNode, "TradeVolumeSoundFileName", TradeVolumeSoundFileName)
            SaveAttribute(oNode, "HLNEFilter", HighlightNetEdgeFilter)
            SaveAttribute(oNode, "NEFilter", NetEdgeFilter)
            ' Booleans are written with CInt, so True is stored as -1 and False as 0. LoadSettings
            ' reads these back with CBool.
            SaveAttribute(oNode, "RFQ", CInt(ShowRFQs))
            SaveAttribute(oNode, "TradeType", TradeType)
            SaveAttribute(oNode, "OneClick", CInt(OneClickContractWindow))

            ' The strategy filter writes to the outer poNode, mirroring the node that LoadSettings
            ' passes to it.
            tsmfMarketFilter.SaveSettings(poNode)
        End Sub
#End Region 'Public Functions

#Region "Grid Layout"

        ''' <summary>
        ''' Switches pgMarket to the named layout inside a Begin/End update and sort block. The
        ''' Finally block guarantees EndSort, EndUpdate and ResumeLayout run, even when the inner
        ''' Try has already traced an error.
        ''' </summary>
        Private Sub SetView(ByVal sLayoutName As String)

            Me.SuspendLayout()
            pgMarket.BeginUpdate()
            pgMarket.BeginSort()
            Try

                Try

                    pgMarket.SetGridLayout(sLayoutName)
                    ' The column config is applied to the columns of the chosen layout, so user
                    ' column settings follow a layout switch.
                    moColumnConfig.SetLayoutColumns(pgMarket.SelectedGridLayout.Columns)

                    ' Time is sorted descending first and TTV descending second, which matches the
                    ' Time-then-TTV order that CreateColumns puts in SortedColumns. The newest
                    ' trades appear at the top.
                    pgMarket.SortColumn(pgMarket.Columns(OHColDataIndex.Time.ToString), SortDirection.Descending, False)

                    pgMarket.SortColumn(pgMarket.Columns(OHColDataIndex.TTV.ToString), SortDirection.Descending, True)

                Catch ex As Exception
                    modTrace.TraceException(TraceLevel.Error, ex)
                End Try

            Finally
                pgMarket.EndSort()
                pgMarket.EndUpdate()
                Me.ResumeLayout()
            End Try


        End Sub

        ''' <summary>
        ''' Builds two column layouts, "General" and "Options", over the same row array. Both share
        ''' positions 0 to 12. Only "Options" adds the strategy columns 13 to 32, each passing Not
        ''' InRoleANTS1 as its final argument.
        ''' </summary>
        Private Sub CreateColumns()
            Try

                Dim column As PerfGridColumn


                'Default Column Layout
                column = pgMarket.AddColumn("General", OHColDataIndex.ContractID.ToString, 11, ResourceManager.GetResourceString(Me.GetType, "Contract ID"), True, TextAlignment.MiddleLeft, FormatType.String, "", 80)
                ' The arguments are layout name, column name, DataIndex (the row array position),
                ' caption, a flag, alignment, format type, format string and width.
                column = pgMarket.AddColumn("General", OHColDataIndex.Description.ToString, 1, ResourceManager.GetResourceString(Me.GetType, "Market"), True, TextAlignment.MiddleLeft, FormatType.String, "", 120)
                column.Visible = True
                ' Expiry is carried in every row but is kept invisible and hidden in both layouts.
                column = pgMarket.AddColumn("General", OHColDataIndex.Expiry.ToString, 2, ResourceManager.GetResourceString(Me.GetType, "Expiry"), True, TextAlignment.MiddleLeft, FormatType.String, "", 80)
                column.Visible = False
                column.Hidden = True

                pgMarket.AddColumn("General", OHColDataIndex.Price.ToString, 4, ResourceManager.GetResourceString(Me.GetType, "Price"), True, TextAlignment.MiddleRight, FormatType.String, "", 80)
                pgMarket.AddColumn("General", OHColDataIndex.Volume.ToString, 5, ResourceManager.GetResourceString(Me.GetType, "Volume"), True, TextAlignment.MiddleRight, FormatType.Int32, "", 80)

                Dim colTime As PerfGridColumn
                ' Shows the local trade time with milliseconds, for example 2:05:07.123 PM.
                colTime = pgMarket.AddColumn("General", OHColDataIndex.Time.ToString, 3, ResourceManager.GetResourceString(Me.GetType, "Time"), True, TextAlignment.MiddleLeft, FormatType.DateTime, "{0:h:mm:ss.fff tt}", 80)
                colTime.SortDirection = SortDirection.Descending
                pgMarket.AddColumn("General", OHColDataIndex.Type.ToString, 8, ResourceManager.GetResourceString(Me.GetType, "Type"), False, TextAlignment.MiddleRight, FormatType.String, "", 80)
                Dim colTTV As PerfGridColumn
                colTTV = pgMarket.AddColumn("General", OHColDataIndex.TTV.ToString, 7, ResourceManager.GetResourceString(Me.GetType, "TTV"), False, TextAlignment.MiddleRight, FormatType.Int32, "", 80)
                colTTV.SortDirection = SortDirection.Descending

                column = pgMarket.AddColumn("General", OHColDataIndex.TradeVolume.ToString, 9, ResourceManager.GetResourceString(Me.GetType, "Trade Volume"), True, TextAlignment.MiddleRight, FormatType.Int32, "", 80)
                column.Visible = False
                column = pgMarket.AddColumn("General", OHColDataIndex.ExchangeID.ToString, 10, ResourceManager.GetResourceString(Me.GetType, "Exchange ID"), True, TextAlignment.MiddleLeft, FormatType.String, "", 80)
                column.Visible = False
                column = pgMarket.AddColumn("General", OHColDataIndex.ContractType.ToString, 12, ResourceManager.GetResourceString(Me.GetType, "Contract Type"), True, TextAlignment.MiddleLeft, FormatType.String, "", 80)
                column.Visible = False

                ' Repeats the General columns for the Options layout, with the same DataIndex
                ' values, so both layouts read the same row arrays.
                column = pgMarket.AddColumn("Options", OHColDataIndex.ContractID.ToString, 11, ResourceManager.GetResourceString(Me.GetType, "ContractID"), True, TextAlignment.MiddleLeft, FormatType.String, "", 80)
                column = pgMarket.AddColumn("Options", OHColDataIndex.Description.ToString, 1, ResourceManager.GetResourceString(Me.GetType, "Market"), True, TextAlignment.MiddleLeft, FormatType.String, "", 120)
                column.Visible = True
                column = pgMarket.AddColumn("Options", OHColDataIndex.Expiry.ToString, 2, ResourceManager.GetResourceString(Me.GetType, "Expiry"), True, TextAlignment.MiddleLeft, FormatType.String, "", 80)
                column.Visible = False
                column.Hidden = True

                pgMarket.AddColumn("Options", OHColDataIndex.Price.ToString, 4, ResourceManager.GetResourceString(Me.GetType, "Price"), True, TextAlignment.MiddleRight, FormatType.String, "", 80)
                pgMarket.AddColumn("Options", OHColDataIndex.Volume.ToString, 5, ResourceManager.GetResourceString(Me.GetType, "Volume"), True, TextAlignment.MiddleRight, FormatType.Int32, "", 80)

                colTime = pgMarket.AddColumn("Options", OHColDataIndex.Time.ToString, 3, ResourceManager.GetResourceString(Me.GetType, "Time"), True, TextAlignment.MiddleLeft, FormatType.DateTime, "{0:h:mm:ss.fff tt}", 80)
                colTime.SortDirection = SortDirection.Descending
                pgMarket.AddColumn("Options", OHColDataIndex.Type.ToString, 8, ResourceManager.GetResourceString(Me.GetType, "Type"), False, TextAlignment.MiddleRight, FormatType.String, "", 80)
                colTTV = pgMarket.AddColumn("Options", OHColDataIndex.TTV.ToString, 7, ResourceManager.GetResourceString(Me.GetType, "TTV"), False, TextAlignment.MiddleRight, FormatType.Int32, "", 80)
                colTTV.SortDirection = SortDirection.Descending

                column = pgMarket.AddColumn("Options", OHColDataIndex.TradeVolume.ToString, 9, ResourceManager.GetResourceString(Me.GetType, "Trade Volume"), True, TextAlignment.MiddleRight, FormatType.Int32, "", 80)
                column.Visible = False
                column = pgMarket.AddColumn("Options", OHColDataIndex.ExchangeID.ToString, 10, ResourceManager.GetResourceString(Me.GetType, "ExchangeID"), True, TextAlignment.MiddleLeft, FormatType.String, "", 80)
                column.Visible = False

                column = pgMarket.AddColumn("Options", OHColDataIndex.ContractType.ToString, 12, ResourceManager.GetResourceString(Me.GetType, "Contract Type"), True, TextAlignment.MiddleLeft, FormatType.String, "", 80)
                column.Visible = False

                'FaST Layout
                Dim l_ANTS1Only As Boolean = Not GlobalCore.Host.UserData.InRoleANTS1

                ' l_ANTS1Only is True when the user is not in the InRoleANTS1 role. The strategy
                ' cells for such users are never filled, because only strategy rows carry
                ' positions 13 and above.
                column = pgMarket.AddColumn("Options", "Theo", 13, ResourceManager.GetResourceString(Me.GetType, "Theo Price"), True, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = True

                column = pgMarket.AddColumn("Options", "Delta", 14, ResourceManager.GetResourceString(Me.GetType, "Delta"), True, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = False
                column = pgMarket.AddColumn("Options", "Vega", 15, ResourceManager.GetResourceString(Me.GetType, "Vega"), True, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = False
                column = pgMarket.AddColumn("Options", "VegaDollars", 16, ResourceManager.GetResourceString(Me.GetType, "Vega$"), True, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = False
                column = pgMarket.AddColumn("Options", "OEV", 17, ResourceManager.GetResourceString(Me.GetType, "OEV"), True, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = False
                column = pgMarket.AddColumn("Options", "Gamma", 18, ResourceManager.GetResourceString(Me.GetType, "Gamma"), True, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = False
                column = pgMarket.AddColumn("Options", "OEG", 19, ResourceManager.GetResourceString(Me.GetType, "OEG"), True, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = False
                column = pgMarket.AddColumn("Options", "Theta", 20, ResourceManager.GetResourceString(Me.GetType, "Theta"), True, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = False
                column = pgMarket.AddColumn("Options", "ThetaDollars", 21, ResourceManager.GetResourceString(Me.GetType, "Theta$"), True, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = False
                ' Unlike its neighbours, OET passes InRoleANTS1 itself in the fifth argument
                ' position.
                column = pgMarket.AddColumn("Options", "OET", 22, ResourceManager.GetResourceString(Me.GetType, "OET"), Not l_ANTS1Only, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = False

                ' The column named "NetEdge" reads position 23, the display text. The raw Price at
                ' position 33 has no column and is used only by pgMarket_CustomFilterRow.
                column = pgMarket.AddColumn("Options", "NetEdge", 23, ResourceManager.GetResourceString(Me.GetType, "Net Edge"), True, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = True
                column = pgMarket.AddColumn("Options", "TheoDifference", 24, ResourceManager.GetResourceString(Me.GetType, "Difference from Theo"), True, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = True
                column = pgMarket.AddColumn("Options", "UnderlyingPrice", 25, ResourceManager.GetResourceString(Me.GetType, "Underlying Price"), True, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = False

                column = pgMarket.AddColumn("Options", "CruxVolatility", 26, ResourceManager.GetResourceString(Me.GetType, "Crux Volatility"), True, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = False
                column = pgMarket.AddColumn("Options", "TradeVolatilityDifference", 27, ResourceManager.GetResourceString(Me.GetType, "Trade Volatility Difference"), True, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = True
                column = pgMarket.AddColumn("Options", "VolatilityInitiator", 28, ResourceManager.GetResourceString(Me.GetType, "Volatility Initiator"), True, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = True

                column = pgMarket.AddColumn("Options", "TradeVolumeVegaCash", 29, ResourceManager.GetResourceString(Me.GetType, "Vega$ (TradeVolume)"), True, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = True
                column = pgMarket.AddColumn("Options", "TradeVolumeVega", 30, ResourceManager.GetResourceString(Me.GetType, "Vega (TradeVolume)"), True, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = True
                column = pgMarket.AddColumn("Options", "VolumeVegaCash", 31, ResourceManager.GetResourceString(Me.GetType, "Vega$ (Volume)"), True, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = True
                column = pgMarket.AddColumn("Options", "VolumeVega", 32, ResourceManager.GetResourceString(Me.GetType, "Vega (Volume)"), True, TextAlignment.MiddleRight, FormatType.String, "", 80, l_ANTS1Only)
                column.Visible = True

                ' Both layouts get Time then TTV as their sorted columns, the same order that
                ' SetView applies.
                With pgMarket("General")
                    .SortedColumns.Clear()
                    .SortedColumns.Add(colTime)
                    .SortedColumns.Add(colTTV)
                End With

                With pgMarket("Options")
                    .SortedColumns.Clear()
                    .SortedColumns.Add(colTime)
                    .SortedColumns.Add(colTTV)
                End With

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

        End Sub

#End Region
#Region "Grid"

        ''' <summary>
        ''' Per-cell colouring. Large trades get the row's style colour as background. Net edge
        ''' cells meeting HighlightNetEdgeFilter get the important-display colours. Columns 27 to 32
        ''' are tinted as buy or sell through SetOptionBuySellCellColor, with the highlight state
        ''' passed along.
        ''' </summary>
        Private Sub pgMarket_CustomCellStyle(ByVal sender As Object, ByVal e As CustomCellStyleEventArgs) Handles pgMarket.CustomCellStyle
            Try
                Dim blnHasHighlight As Boolean = False
                Dim blnCallHighlight As Boolean = False
                Dim blnBuy As Boolean = False

                ' Position 8 is the row type and position 9 is the last trade volume. RFQ rows are
                ' never volume-highlighted. With HighlightFilter 50, a volume of 51 is highlighted
                ' and a volume of 50 is not.
                If HighlightFilter > 0 AndAlso CStr(e.Row(8)) <> "RFQ" Then  ' RFQ TYPE
                    blnCallHighlight = CInt(e.Row(9)) > HighlightFilter
                End If

                'Set Highlight colors
                If blnCallHighlight Then
                    e.Style.BackColor = CType(e.Row(6), Color)
                End If

                Dim iValue As Double = 0
                ' Position 23 holds the formatted net edge. Text that does not parse, such as ""
                ' or a disqualifying reason, skips the highlight.
                If Double.TryParse(e.Row(OHColDataIndex.NetEdgeDisplay), iValue) Then
                    Dim blnHighlight As Boolean = False
                    ' The threshold is inclusive and applies only to the net edge column. With
                    ' HighlightNetEdgeFilter 0.5, a cell showing 0.5 is highlighted.
                    If e.Column.DataIndex = 23 Then
                        blnHighlight = iValue >= HighlightNetEdgeFilter
                    End If
                    If blnHighlight AndAlso e.Column.DataIndex = 23 Then
                        If GlobalCore.Host.UserData.InRoleANTS1 Then
                            e.Style.BackColor = Theme.Instance.Styles.ImportantDisplay.BackColor
                            e.Style.ForeColor = Theme.Instance.Styles.ImportantDisplay.FontColor
                        End If
                    End If
                End If


                ' For the volatility difference column, the trade counts as a buy when a
                ' non-negative difference comes with "bought over" or a non-positive one comes
                ' with "bought under". Those labels are compared by reference with the fields that
                ' DisplayTrade stored.
                If e.Column.DataIndex = 27 Then

                    blnHasHighlight = True

                    Dim dVol As Double = 0
                    If Double.TryParse(e.Row(27), dVol) Then
                        blnBuy = (dVol >= 0 AndAlso e.Row(28) Is cstrBoughtOver) OrElse (dVol <= 0 AndAlso e.Row(28) Is cstrBoughtUnder)
                    End If

                End If

                ' For the vega columns, the sign alone decides. DisplayTrade flips the sign for
                ' trades at the offer, so a negative value is painted as a sell.
                If e.Column.DataIndex = 30 Then

                    blnHasHighlight = True

                    Dim dVol As Double = 0
                    If Double.TryParse(e.Row(30), dVol) Then
                        blnBuy = (dVol >= 0)
                    End If

                End If

                ' The cash columns hold text such as "$500", so they are parsed with the Currency
                ' number style under en-US to accept the dollar sign and the group separators.
                If e.Column.DataIndex = 29 Then

                    blnHasHighlight = True

                    Dim dVol As Double = 0
                    Dim enUSCulture As New Globalization.CultureInfo("en-US")
                    If Double.TryParse(e.Row(29), Globalization.NumberStyles.Currency, enUSCulture, dVol) Then
                        blnBuy = (dVol >= 0)
                    End If

                End If

                If e.Column.DataIndex = 32 Then

                    blnHasHighlight = True

                    Dim dVol As Double = 0
                    If Double.TryParse(e.Row(32), dVol) Then
                        blnBuy = (dVol >= 0)
                    End If

                End If

                If e.Column.DataIndex = 31 Then

                    blnHasHighlight = True

                    Dim dVol As Double = 0
                    Dim enUSCulture As New Globalization.CultureInfo("en-US")
                    If Double.TryParse(e.Row(31), Globalization.NumberStyles.Currency, enUSCulture, dVol) Then
                        blnBuy = (dVol >= 0)
                    End If

                End If

                ' The initiator column alone is a buy when its label is either bought variant. An
                ' empty initiator, which happens when the trade equals theo, is coloured as a
                ' sell.
                If e.Column.DataIndex = 28 Then

                    blnHasHighlight = True

                    blnBuy = (e.Row(28) Is cstrBoughtOver) OrElse (e.Row(28) Is cstrBoughtUnder)

                End If

                ' Only columns 27 to 32 set blnHasHighlight, so every other cell keeps the colours
                ' chosen above.
                If blnHasHighlight Then

                    'Set Theme colors
                    If (blnBuy = True) Then
                        e.Style.ForeColor = SetOptionBuySellCellColor(True, True, blnCallHighlight)
                        e.Style.BackColor = SetOptionBuySellCellColor(True, False, blnCallHighlight)
                    ElseIf blnBuy = False Then
                        e.Style.ForeColor = SetOptionBuySellCellColor(False, True, blnCallHighlight)
                        e.Style.BackColor = SetOptionBuySellCellColor(False, False, blnCallHighlight)
                    End If

                End If


            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

        End Sub

        ''' <summary>
        ''' Collects the inputs that IsRowFiltered needs from the row. Position 0 holds the Market,
        ''' 9 the trade volume, 8 the type and 33 the raw net edge.
        ''' </summary>
        Private Sub pgMarket_CustomFilterRow(ByVal sender As Object, ByVal e As CustomFilterEventArgs) Handles pgMarket.CustomFilterRow
            Try
                Dim l_Market As Market = TryCast(e.Row(OHColDataIndex.Market), Market)
                ' CInt turns the Nothing stored by RFQ rows into 0. RFQ rows skip the volume test
                ' anyway.
                Dim l_Volume As Integer = CInt(e.Row(9))
                Dim l_Type As String = CStr(e.Row(8))
                ' A Price at position 33 becomes the net edge. Any other non-null value, such as
                ' the disqualifying reason text, becomes a default New Price, so HasValue is True
                ' for it.
                Dim vNetEdge As Object = e.Row(33)
                Dim l_lngNet As System.Nullable(Of Price) = Nothing
                If TypeOf vNetEdge Is Price Then
                    l_lngNet = DirectCast(vNetEdge, Price)
                ElseIf vNetEdge IsNot Nothing Then
                    l_lngNet = New Price
                End If
                e.Filtered = IsRowFiltered(l_Market, l_Volume, l_Type, l_lngNet)

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

        End Sub

        ''' <summary>
        ''' Returns True only for a row that would be visible and whose volume reaches
        ''' TradeVolumeSound. With TradeVolumeSound 100, a volume of 100 plays the sound, because
        ''' this check is inclusive while the highlight check is strict.
        ''' </summary>
        Private Function IsRowAlert(ByVal market As Market, ByVal volume As Integer,
                                     ByVal type As String, ByVal netedge As System.Nullable(Of Price)) As Boolean

            Dim l_Filtered As Boolean = False
            If Not IsRowFiltered(market, volume, type, netedge) Then
                If TradeVolumeSound > 0 Then
                    l_Filtered = volume >= TradeVolumeSound
                End If
            End If
            Return l_Filtered
        End Function

        ''' <summary>
        ''' Applies the visibility rules in order: volume and net edge, then the expiry tab, then
        ''' row type, then the strategy filter. Each stage runs only while the row is still visible,
        ''' and an exception returns the result reached so far.
        ''' </summary>
        Private Function IsRowFiltered(ByVal market As Market, ByVal volume As Integer,
                                       ByVal type As String, ByVal netedge As System.Nullable(Of Price)) As Boolean
            Dim l_Filtered As Boolean = False
            Try
                ' RFQ rows skip the volume and net edge tests. For others, with VolumeFilter 1, a
                ' row with volume 0 is hidden.
                If type <> "RFQ" Then
                    l_Filtered = (volume < VolumeFilter)
                    If Not l_Filtered Then

                        If GlobalCore.Host.UserData.InRoleANTS1 Then
                            ' For InRoleANTS1 users, a net edge of exactly 0 always stays visible,
                            ' and a non-zero net edge at or below NetEdgeFilter hides the row. A
                            ' row with no net edge is hidden only when NetEdgeFilter is not 0.
                            ' With NetEdgeFilter 0.5, a net edge of 0.5 is hidden and 0.6 is
                            ' shown.
                            If netedge.HasValue Then
                                'Display anything that has Net Edge of 0%
                                If Not netedge.Value.DecimalValue.Equals(0D) Then
                                    l_Filtered = (netedge.Value.DecimalValue <= NetEdgeFilter)
                                End If
                            Else
                                'No Net Edge
                                l_Filtered = (NetEdgeFilter <> 0)
                            End If

                        End If
                    End If
                End If

                If Not l_Filtered Then
                    ' Runs only when a specific expiry tab is selected. A single market must match
                    ' that expiry exactly.
                    If (miExpiryDate > 0) Then
                        If market IsNot Nothing Then
                            If market.StrategyType = StrategyType.Single Then 'single market
                                l_Filtered = (miExpiryDate <> market.ExpiryDate)

                            Else 'a spread
                                l_Filtered = True
                                l_Filtered = (miExpiryDate <> market.ExpiryDate)
                                If l_Filtered = True Then
                                    ' A spread whose own expiry differs still stays visible if any
                                    ' of its legs expires in the selected month.
                                    For iLeg As Integer = 0 To market.Legs.Count - 1
                                        Dim ml As MarketLeg = market.Legs(iLeg)
                                        'e.g. DIE BTC F5 Q5/U5 expiry F5 is leg 0 and Q5 is leg 1 if we are filtering by the expiry 
                                        'in the tab
                                        If ml.Market.ExpiryDate = miExpiryDate Then
                                            l_Filtered = False
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If

                        End If
                    End If
                End If

                If Not l_Filtered Then
                    Select Case type
                        ' "SP" rows follow the host spread-trade setting. RFQ rows follow
                        ' ShowRFQs. "SPRD" rows show only for None or Flyonly, and "" outright
                        ' rows only for None or Outrightonly. Any other type passes this stage.
                        Case "SP" : l_Filtered = Not mbShowSpreadTrades
                        Case "RFQ" : l_Filtered = Not ShowRFQs
                        Case "SPRD" : l_Filtered = Not (TradeType = TradeDisplayType.None Or TradeType = TradeDisplayType.Flyonly)
                        Case "" : l_Filtered = Not (TradeType = TradeDisplayType.None Or TradeType = TradeDisplayType.Outrightonly)
                    End Select
                End If

                ' The strategy filter is the last stage and receives the row's Market, which may
                ' be Nothing if position 0 did not hold one.
                If Not l_Filtered Then
                    l_Filtered = Me.tsmfMarketFilter.Filtered(market)
                End If


            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
            Return l_Filtered
        End Function

        ''' <summary>
        ''' Row colours: a row over HighlightFilter takes its style colour (position 6) as
        ''' background with window-coloured text. Every other row uses that colour as its text
        ''' colour.
        ''' </summary>
        Private Sub pgMarket_CustomRowStyle(ByVal sender As Object, ByVal e As CustomRowStyleEventArgs) Handles pgMarket.CustomRowStyle
            Try
                Dim blnHighlight As Boolean = False

                If HighlightFilter > 0 AndAlso CStr(e.Row(8)) <> "RFQ" Then  ' RFQ TYPE
                    blnHighlight = CInt(e.Row(9)) > HighlightFilter
                End If

                'Set Highlight colors
                If blnHighlight Then
                    e.Style.BackColor = CType(e.Row(6), Color)
                    e.Style.ForeColor = SystemColors.Window
                Else
                    e.Style.ForeColor = CType(e.Row(6), Color)
                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

        End Sub

        ''' <summary>
        ''' One-click trading: a left mouse-up over a Theo (13), net edge (23) or theo difference
        ''' (24) cell opens a contract window for the market that pgMarket_MouseAction last
        ''' recorded.
        ''' </summary>
        Private Sub pgMarket_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pgMarket.MouseUp

            If OneClickContractWindow Then

                If e.Button = Windows.Forms.MouseButtons.Left Then

                    If moSelectedMarket IsNot Nothing Then

                        Dim l_HitInfo As HitInfo = pgMarket.ComputeHitInfo(e.Location)
                        If l_HitInfo.Row IsNot Nothing AndAlso l_HitInfo.Column IsNot Nothing Then
                            If l_HitInfo.Column.DataIndex = 13 OrElse l_HitInfo.Column.DataIndex = 23 OrElse l_HitInfo.Column.DataIndex = 24 Then
                                GlobalCore.NewContractWindow(Nothing, moSelectedMarket.Contract, moSelectedMarket.MarketID)
                            End If
                        End If


                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' The one-click columns get light green headers only while OneClickContractWindow is True.
        ''' The buy/sell tinted columns 27 to 32 always get light yellow headers.
        ''' </summary>
        Private Sub pgMarket_CustomDrawColumnHeaderCell(sender As Object, e As CustomDrawHeaderCellEventArgs) Handles pgMarket.CustomDrawColumnHeaderCell

            If OneClickContractWindow Then
                Select Case e.Column.DataIndex
                    Case 13, 23, 24  'these are buy.sell columns
                        If e.Style.BackColor <> Color.LightGreen Then e.Style.BackColor = Color.LightGreen
                End Select
            End If
            Select Case e.Column.DataIndex
                Case 30, 29, 32, 31, 27, 28  'these are buy.sell columns
                    If e.Style.BackColor <> Color.LightYellow Then e.Style.BackColor = Color.LightYellow
            End Select

        End Sub

#End Region
#Region "Load and Display"

        ''' <summary>
        ''' Adds a plain trade row using positions 0 to 12 only, then plays the alert if IsRowAlert
        ''' allows. History trades and trades without a strategy item come through here.
        ''' </summary>
        Private Sub DisplayTrade(ByVal poTrade As MarketHistoryTrade)

            Try


                Dim l_Style As Color = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
                ' Position 6 carries the text colour. AtBidOrOffer 1 uses the sell colour, -1 the
                ' buy colour, and 0 keeps the shared bid/offer colour.
                Select Case poTrade.AtBidOrOffer
                    Case 1 : l_Style = Theme.Instance.Styles.SellOrderHistoryDisplay.FontColor
                    Case -1 : l_Style = Theme.Instance.Styles.BuyOrderHistoryDisplay.FontColor
                    Case 0 : '  do nothing, for style above, style is not used if there are no bid/offer at the time the mkt is hit/lifted/traded
                End Select

                Dim sType As String
                ' The type code drives IsRowFiltered: "SP" for trades due to a spread, "SPRD" for
                ' multi-leg markets, and "" for single outright markets.
                If poTrade.DueToSpread Then
                    sType = "SP"
                Else
                    If poTrade.Market.StrategyType <> StrategyType.Single Then
                        sType = "SPRD"
                    Else
                        sType = ""
                    End If
                End If


                Dim l_aryRowData() As Object = {poTrade.Market, poTrade.Market.Display.ShortDescription(False), poTrade.Market.ExpiryDate,
                                                DateTimeDisplay.Create(poTrade.Time).LocalDate, poTrade.DisplayLastTradePriceString, poTrade.LastTradeTotalVolume,
                                                l_Style, poTrade.TotalTradedVolume, sType, poTrade.LastTrade.Volume, poTrade.Market.Exchange.ExchangeID,
                                                poTrade.Market.Contract.ContractID, poTrade.Market.ContractType.ToString}

                Dim l_Row As GridRow = pgMarket.AddRow(l_aryRowData)

                ' A default New Price is passed as the net edge, so the net edge test sees
                ' HasValue = True for this row.
                If IsRowAlert(poTrade.Market, poTrade.LastTrade.Volume, sType, New Price) Then
                    Alerts.PlayWavResource(TradeVolumeSoundFileName)
                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

        End Sub

        ''' <summary>
        ''' Adds an RFQ row. The price is empty and the volumes are Nothing, and those Nothing
        ''' values are why pgMarket_CustomSortRows checks position 5 for null. The side, volume and
        ''' ID arguments are not placed in the row.
        ''' </summary>
        Private Sub DisplayRFQ(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal psID As String, ByVal pdTime As Date)

            Try

                Dim l_Style As Color = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor

                Dim l_strType As String = "RFQ"
                Dim l_aryRowData() As Object = {poMarket, poMarket.Display.ShortDescription(False), poMarket.ExpiryDate,
                                                DateTimeDisplay.Create(pdTime).LocalDate, "", Nothing,
                                                l_Style, Nothing, l_strType, Nothing, poMarket.Exchange.ExchangeID,
                                                poMarket.Contract.ContractID, poMarket.ContractType.ToString}

                Dim l_Row As GridRow = pgMarket.AddRow(l_aryRowData)

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

        End Sub

        ''' <summary>
        ''' Adds a trade row with strategy columns computed from the snapshot item, falling back to
        ''' the plain DisplayTrade when the item is Nothing. Trade price, theo and vega are turned
        ''' into cash before net edge, volatility difference and vega cash are derived.
        ''' </summary>
        Private Sub DisplayTrade(ByVal poTrade As MarketHistoryTrade, ByVal poStrategyItem As OptionStrategies.StrategySnapshotItem)

            Try

                If poStrategyItem IsNot Nothing Then

                    ' The default colour here is black, unlike the plain overload, which uses the
                    ' shared bid/offer colour.
                    Dim l_Style As Color = Color.Black
                    Select Case poTrade.AtBidOrOffer
                        Case 1 : l_Style = Theme.Instance.Styles.SellOrderHistoryDisplay.FontColor
                        Case -1 : l_Style = Theme.Instance.Styles.BuyOrderHistoryDisplay.FontColor
                        Case 0 : '  do nothing, for style above, style is not used if there are no bid/offer at the time the mkt is hit/lifted/traded
                    End Select

                    Dim sType As String
                    If poTrade.DueToSpread Then
                        sType = "SP"
                    Else
                        If poTrade.Market.StrategyType <> StrategyType.Single Then
                            sType = "SPRD"
                        Else
                            sType = ""
                        End If
                    End If

                    Dim l_aryRowData() As Object
                    ' Trade price is converted with the market, while theo and vega are converted
                    ' with the strategy item's market conversion, so all three are compared in
                    ' cash.
                    Dim tradeVolCash As System.Decimal =
                                Price.ToCash(poTrade.Market, poTrade.LastTrade.Price)
                    Dim theoCash As System.Decimal = Price.ToCash(poStrategyItem.IMarketConversion, poStrategyItem.Theo)
                    Dim vegaCash As System.Decimal = Price.ToCash(poStrategyItem.IMarketConversion, poStrategyItem.Vega)


                    Dim l_Row As GridRow
                    ' Full strategy columns are built only when nothing disqualifies the item.
                    ' Otherwise every strategy position shows the reason text.
                    If poStrategyItem.DisqualifyingReason = DisqualifyingReason.None Then

                        Dim netEdge As Nullable(Of Price) = Nothing
                        ' AndAlso binds tighter than OrElse, so each side is a (price vs theo
                        ' AndAlso vega sign) pair. At the offer with VegaDollars > 0, a trade at
                        ' 1,200 cash against a theo of 1,000 gives a net edge of FromCash(200),
                        ' and a trade at 800 gives none, which is displayed as "".
                        If poTrade.AtBidOrOffer = BidOffer.Offer Then
                            If tradeVolCash > theoCash AndAlso poStrategyItem.VegaDollars > 0 OrElse
                                    tradeVolCash < theoCash AndAlso poStrategyItem.VegaDollars < 0 Then
                                netEdge = Price.FromCash(poTrade.Market, Math.Abs(tradeVolCash - theoCash))
                            End If
                        ElseIf poTrade.AtBidOrOffer = BidOffer.Bid Then
                            If tradeVolCash < theoCash AndAlso poStrategyItem.VegaDollars > 0 OrElse
                                    tradeVolCash > theoCash AndAlso poStrategyItem.VegaDollars < 0 Then
                                netEdge = Price.FromCash(poTrade.Market, Math.Abs(theoCash - tradeVolCash))
                            End If
                        End If

                        ' Signed: trade minus theo. A trade at 800
                        ' against a theo of 1,000 gives FromCash(-200).
                        Dim netEdgeSigned As Nullable(Of Price) = Nothing
                        netEdgeSigned = Price.FromCash(poTrade.Market, tradeVolCash - theoCash)

                        ' The absolute vega cash is taken so the sign of the volatility difference
                        ' depends only on trade minus theo.
                        Dim vegaAbs As Double = Math.Abs(vegaCash)

                        ' This is the cash difference divided by absolute vega cash, then by 100.
                        ' A trade at 800 cash with a theo of 1,000 and vega cash of 50 gives (-200
                        ' / 50) / 100 = -0.04. A vega cash of 0 divides by zero and yields an
                        ' infinite or NaN Double.
                        Dim volatilityDifference As Double = (((tradeVolCash - theoCash) / vegaAbs) / 100)

                        ' Bid with vega cash >= 0, or offer with vega cash <= 0, counts as a buy
                        ' of volatility. The opposite pairs count as a sell. Over and under come
                        ' from trade versus theo, and a trade exactly at theo leaves the label
                        ' empty.
                        Dim volatilityInitiator = ""
                        '$0,000 vega $ (a positive $ if long the bid or short the offer)
                        If (poTrade.AtBidOrOffer = BidOffer.Bid AndAlso vegaCash >= 0) OrElse (poTrade.AtBidOrOffer = BidOffer.Offer AndAlso vegaCash <= 0) Then
                            If tradeVolCash > theoCash Then
                                volatilityInitiator = cstrBoughtOver
                            ElseIf tradeVolCash < theoCash Then
                                volatilityInitiator = cstrBoughtUnder
                            End If
                        ElseIf (poTrade.AtBidOrOffer = BidOffer.Offer AndAlso vegaCash >= 0) OrElse (poTrade.AtBidOrOffer = BidOffer.Bid AndAlso vegaCash <= 0) Then
                            If tradeVolCash > theoCash Then
                                volatilityInitiator = cstrSoldOver
                            ElseIf tradeVolCash < theoCash Then
                                volatilityInitiator = cstrSoldUnder
                            End If
                        End If

                        Dim other As System.Double
                        Dim multY As Integer = 1
                        ' Trades at the offer flip the sign. At the offer with a trade volume of
                        ' 10 and vega cash of 50, the trade vega cash is -500, and the same
                        ' formula on LastTradeTotalVolume gives the volume vega cash.
                        If poTrade.AtBidOrOffer = BidOffer.Offer Then multY = -1
                        other = multY * poTrade.LastTrade.Volume * vegaCash
                        Dim theTradeVolumeVegaCash As Price = Price.FromCash(poTrade.Market, other)

                        Dim other2 As Double
                        other2 = multY * poTrade.LastTradeTotalVolume * vegaCash
                        Dim theVolumeVegaCash As Price = Price.FromCash(poTrade.Market, other2)

                        ' The array follows OHColDataIndex from position 0 to position 33. The
                        ' cash columns use "${0:###,###,###}", which rounds to whole units and
                        ' prints a zero as a bare "$". The raw netEdge goes last at position 33
                        ' for the filter.
                        l_aryRowData = New Object() {poTrade.Market, poTrade.Market.Display.ShortDescription(False), poTrade.Market.ExpiryDate,
                                                    DateTimeDisplay.Create(poTrade.Time).LocalDate, poTrade.DisplayLastTradePriceString, poTrade.LastTradeTotalVolume,
                                                    l_Style, poTrade.TotalTradedVolume, sType, poTrade.LastTrade.Volume, poTrade.Market.Exchange.ExchangeID,
                                                    poTrade.Market.Contract.ContractID,
                                                    poTrade.Market.ContractType.ToString,
                                                    Price.ToDisplayRounded(poStrategyItem.IMarketConversion, poStrategyItem.Theo, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo),
                                                    String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.DeltaPrecisionFullFormat,
                                                                  poStrategyItem.Delta),
                                                    Price.ToDisplayRounded(poStrategyItem.IMarketConversion, poStrategyItem.Vega, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionVega),
                                                    String.Format("${0:###,###,###}", vegaCash),
                                                    String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.OEPrecisionFullFormat, poStrategyItem.OEV),
                                                    String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.GammaPrecisionFullFormat, poStrategyItem.Gamma),
                                                    String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.OEPrecisionFullFormat, poStrategyItem.OEG),
                                                    Price.ToDisplayRounded(poStrategyItem.IMarketConversion, poStrategyItem.Theta, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheta),
                                                    String.Format("${0:###,###,###}", Price.ToCash(poStrategyItem.IMarketConversion, poStrategyItem.Theta)),
                                                    String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.OEPrecisionFullFormat, poStrategyItem.OET),
                                                    If(netEdge.HasValue, Price.ToDisplayRounded(poStrategyItem.IMarketConversion, netEdge, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo), ""),
                                                    Price.ToDisplayRounded(poStrategyItem.IMarketConversion, netEdgeSigned, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo),
                                                    poStrategyItem.DescriptionUnderlyingPrice,
                                                    poStrategyItem.DescriptionCruxVol,
                                                    String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.VolatilityPrecisionFullFormat, volatilityDifference),
                                                    volatilityInitiator,
                                                    String.Format("${0:###,###,###}", other), '  TradeVolumeVegaCash  
                                                    Price.ToDisplayRounded(poStrategyItem.IMarketConversion, theTradeVolumeVegaCash, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionVega), ' TradeVolumeVega
                                                    String.Format("${0:###,###,###}", other2), '  VolumeVegaCash
                                                    Price.ToDisplayRounded(poStrategyItem.IMarketConversion, theVolumeVegaCash, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionVega), '  VolumeVega
                                                    netEdge}

                        ' The computed net edge feeds IsRowAlert, so for InRoleANTS1 users the
                        ' sound follows the same net edge rule as the row filter.
                        If IsRowAlert(poTrade.Market, poTrade.LastTrade.Volume, sType, netEdge) Then
                            Alerts.PlayWavResource(TradeVolumeSoundFileName)
                        End If
                    Else

                        ' The enum description is localised through a ConfigContext whose
                        ' resources are looked up against the DisqualifyingReason type.
                        Dim l_Config As New DALLEDEX.T4Grid.Configuration.ConfigContext
                        l_Config.Localize = Function(s As String) ResourceManager.GetResourceString(GetType(DisqualifyingReason), s)
                        Dim strReason As String = DALLEDEX.T4Grid.Configuration.ConfigUtil.GetEnumValueDescription(poStrategyItem.DisqualifyingReason, l_Config)
                        'TICK-3555-3: at least show the price if its all disqualified
                        l_aryRowData = New Object() {poTrade.Market, poTrade.Market.Display.ShortDescription(False), poTrade.Market.ExpiryDate,
                                                    DateTimeDisplay.Create(poTrade.Time).LocalDate, poTrade.DisplayLastTradePriceString, poTrade.LastTradeTotalVolume,
                                                    l_Style, poTrade.TotalTradedVolume, sType, poTrade.LastTrade.Volume, poTrade.Market.Exchange.ExchangeID,
                                                    poTrade.Market.Contract.ContractID, poTrade.Market.ContractType.ToString,
                                                    strReason, strReason, strReason, strReason, strReason, strReason, strReason, strReason, strReason, strReason,
                                                    strReason, strReason, strReason, strReason, strReason, strReason, strReason, strReason, strReason, strReason,
                                                    strReason}

                        If IsRowAlert(poTrade.Market, poTrade.LastTrade.Volume, sType, New Price) Then
                            Alerts.PlayWavResource(TradeVolumeSoundFileName)
                        End If
                    End If

                    ' The row is added after the alert check, for both the qualified and the
                    ' disqualified case.
                    l_Row = pgMarket.AddRow(l_aryRowData)

                Else
                    DisplayTrade(poTrade)
                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

        End Sub

#End Region
#Region "Themes and Settings"
        ''' <summary>
        ''' Reacts only when the Display bit is set in SettingType. It rebuilds the tab font from
        ''' the tab display style, resizes the strategy filter to its text, re-reads the
        ''' spread-trade setting and re-themes tooltips.
        ''' </summary>
        Protected Overrides Sub OnCoreSettingsChanged(SettingType As DefaultSettings.SettingType)
            If (SettingType And DefaultSettings.SettingType.Display) = DefaultSettings.SettingType.Display Then

                Dim enHistoryFont As New Font(ddTabs.Font.FontFamily,
                         CType(SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontSize, Single),
                         SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontStyle)
                ddTabs.Font = enHistoryFont
                Me.tsmfMarketFilter.Font = enHistoryFont

                Using g = Me.CreateGraphics
                    Dim MMF = g.MeasureString(tsmfMarketFilter.Text, enHistoryFont)
                    ' The width is the measured text plus 13, truncated, with a minimum of 32.
                    ' Text measuring 50.4 gives Int(63.4) = 63.
                    tsmfMarketFilter.Width = Math.Max(32, CInt(Int(MMF.Width + 13)))
                End Using

                ' The row filter is re-run only when the spread-trade setting actually changed.
                ' The repaint below happens every time.
                If mbShowSpreadTrades <> GlobalCore.Host.Settings.LastTradeSpd Then
                    mbShowSpreadTrades = GlobalCore.Host.Settings.LastTradeSpd
                    pgMarket.SetRowFilter(Nothing)
                End If
                pgMarket.Refresh()
                ThemeController.ApplyThemeToTip(ttTips)

            End If
        End Sub

#End Region
#Region "Screen Controls"
        ''' <summary>
        ''' Rebuilds the expiry tabs on the UI thread. An "All" tab with Tag 0 comes first, followed
        ''' by one tab per expiry integer in SortedSet order. The tab in msLoaded_TabName is then
        ''' selected, falling back to "All".
        ''' </summary>
        Private Sub CreateTabList(ByVal expiries As SortedSet(Of Integer))
            If Me.InvokeRequired Then
                GUIInvoke(Me, Sub() Me.CreateTabList(expiries))
            Else
                ddTabs.Clear()

                Dim MyMarketTabs As New List(Of DropDownItem)
                Dim MyMarket As New DropDownItem
                With MyMarket
                    .Name = "All"
                    .TextUnChecked = "All"
                    .ToolTip = .TextUnChecked
                    ' Tag 0 is what ddTabs_CheckedChanged copies into miExpiryDate, and 0 switches
                    ' the expiry filter off.
                    .Tag = 0
                    .ParentListName = .Name
                    .Width = 50
                End With
                MyMarketTabs.Add(MyMarket)

                If expiries IsNot Nothing Then
                    Try
                        For Each M In expiries
                            Dim oItem As New DropDownItem
                            With oItem
                                .Name = M.ToString
                                ' Each expiry tab is named by its integer, so a saved Expiry
                                ' attribute can find it again, while its text uses the host's
                                ' expiry display format.
                                .TextUnChecked = MarketUtil.GetExpiryDate(M, APIPlus.Settings.ExpiryDisplay)
                                .Tag = M
                                .ParentListName = .Name
                                .ToolTip = .TextUnChecked
                                .Width = 50
                            End With
                            MyMarketTabs.Add(oItem)
                        Next M
                    Catch ex As Exception
                        modTrace.TraceException(TraceLevel.Error, ex)
                    End Try

                End If
                ddTabs.SetTabs(MyMarketTabs)
                If String.IsNullOrWhiteSpace(msLoaded_TabName) Then
                    ddTabs.SelectItem("All", True)
                Else
                    ddTabs.SelectItem(msLoaded_TabName, True)
                End If
                ' If the saved tab name no longer matches any expiry, nothing ends up selected, so
                ' "All" is selected instead.
                If ddTabs.DropDownItem Is Nothing Then ddTabs.SelectItem("All", True)
            End If
        End Sub
        ''' <summary>
        ''' Keeps the header panel and every toolbar item at the tab strip's height, so the header
        ''' row lines up after font changes.
        ''' </summary>
        Private Sub ddTabs_SizeChanged(sender As Object, e As EventArgs) Handles ddTabs.SizeChanged

            If pnlHeader.Height <> ddTabs.Height Then pnlHeader.Height = ddTabs.Height
            If tsTools.Height <> ddTabs.Height Then tsTools.Height = ddTabs.Height
            If wsbNew.Height <> ddTabs.Height Then wsbNew.Height = ddTabs.Height
            If tscbLock.Height <> ddTabs.Height Then tscbLock.Height = ddTabs.Height
            If tsbProperties.Height <> ddTabs.Height Then tsbProperties.Height = ddTabs.Height
            If tssbPrint.Height <> ddTabs.Height Then tssbPrint.Height = ddTabs.Height
            If tsbNew.Height <> ddTabs.Height Then tsbNew.Height = ddTabs.Height
            If tsmfMarketFilter.Height <> ddTabs.Height Then tsmfMarketFilter.Height = ddTabs.Height

        End Sub

        ''' <summary>
        ''' Takes the expiry from the checked tab's Tag, re-filters the rows and raises
        ''' DescriptionChanged, because Description includes the tab text.
        ''' </summary>
        Private Sub ddTabs_CheckedChanged(sender As Object, poDropDownItem As DropDownItem) Handles ddTabs.CheckedChanged
            If Not mbUpdatingTabs Then

                miExpiryDate = CInt(poDropDownItem.Tag)

                pgMarket.SetRowFilter(Nothing)
                RaiseEvent DescriptionChanged()
            End If
        End Sub

        ''' <summary>
        ''' Sizes the toolbar to the sum of its item widths, so it is exactly as wide as its
        ''' buttons.
        ''' </summary>
        Private Sub tsTools_Resize(sender As Object, e As EventArgs) Handles tsTools.Resize
            Try
                Dim width As Integer = 0
                Dim item As System.Windows.Forms.ToolStripItem
                For Each item In tsTools.Items
                    width += item.Width
                Next

                If tsTools.Width <> width Then
                    tsTools.Width = width
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

        End Sub

        ''' <summary>
        ''' Locking freezes the scroll position. Unlocking returns to the top, where the newest rows
        ''' sit under the default descending Time sort.
        ''' </summary>
        Private Sub tscbLock_CheckedChanged(sender As Object, e As EventArgs) Handles tscbLock.CheckedChanged
            If tscbLock.Checked Then
                pgMarket.ScrollBehavior = ScrollBehavior.Locked
            Else
                pgMarket.ScrollBehavior = ScrollBehavior.Normal
                pgMarket.ScrollToVerticalPosition(0)
            End If
        End Sub

#End Region

#Region "Live Updates"
        ''' <summary>
        ''' Callback for the history request made in Init(list). It replays RFQs and trades that
        ''' happened before the first live event of each kind, and a failed or empty request is only
        ''' traced.
        ''' </summary>
        Private Sub OnChartDataComplete(poRequest As APIPlus.IChartDataRequest)

            Try

                If poRequest.Status <> ChartDataRequestStatus.Complete Then
                    Tracing.ErrorTrace("OptionHistoryGrid::OnChartDataComplete Consolidated chart data request failed: {0}", poRequest.StatusMessage)
                    Exit Sub
                End If

                If poRequest.Data Is Nothing Then
                    Tracing.InfoTrace("OptionHistoryGrid::OnChartDataComplete Consolidated chart data returned no data")
                    Exit Sub
                End If
                ' Holds the last history trade per MarketID, which is passed to the next
                ' MarketHistoryTrade for the same market so consecutive trades are chained.
                Dim d As New Dictionary(Of String, MarketHistoryTrade)
                While poRequest.Data.Read

                    Select Case poRequest.Data.Change
                        Case ChartDataChange.RFQ
                            ' An RFQ is added only while no live RFQ has arrived, or when it is
                            ' earlier than the first live one. That prevents the feed and the
                            ' history from both showing the same RFQ.
                            If mdFirstRFQ.Ticks = 0 OrElse mdFirstRFQ > poRequest.Data.Time Then
                                Dim oMarket As Market = GlobalCore.Host.MarketData.Markets(poRequest.Data.MarketID)
                                If (oMarket IsNot Nothing) Then
                                    DisplayRFQ(oMarket, poRequest.Data.BuySell, poRequest.Data.Volume, "", poRequest.Data.Time)
                                Else
                                    Tracing.ErrorTrace("OptionHistoryGrid::OnChartDataComplete Market [{0}] not found for RFQ", poRequest.Data.MarketID)
                                End If

                            End If

                        Case ChartDataChange.Trade
                            ' Same rule for trades against mdFirstTrade. History trades go through
                            ' the plain DisplayTrade, so they never carry strategy columns.
                            If mdFirstTrade.Ticks = 0 OrElse mdFirstTrade > CDate(poRequest.Data.Time) Then
                                Dim oMarket As Market = GlobalCore.Host.MarketData.Markets(poRequest.Data.MarketID)
                                If (oMarket IsNot Nothing) Then

                                    Dim dLast As MarketHistoryTrade = Nothing
                                    d.TryGetValue(poRequest.Data.MarketID, dLast)

                                    Dim l_oTrade As New MarketHistoryTrade(GlobalCore.Host, poRequest.Data, oMarket, dLast)
                                    d(poRequest.Data.MarketID) = l_oTrade
                                    DisplayTrade(l_oTrade)

                                Else
                                    Tracing.ErrorTrace("OptionHistoryGrid::OnChartDataComplete Market [{0}] not found for Trade", poRequest.Data.MarketID)
                                End If
                            End If
                    End Select


                End While

                Tracing.InfoTrace("OptionHistoryGrid::OnChartDataComplete Rowcount now: {0}", pgMarket.RowCount)

            Catch ex As Exception
                Tracing.ErrorTrace("OptionHistoryGrid::OnChartDataComplete  Could not read data.  Error: {0}", ex.ToString)
                Exit Sub
            End Try

        End Sub

#End Region
#Region "UI"

        ''' <summary>
        ''' Sets the localised menu texts and tooltips. Whether tooltips show is governed by the
        ''' global ShowTooltips option.
        ''' </summary>
        Protected Sub InitializeScreenText()
            tsbProperties.AutoToolTip = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            tsbProperties.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Properties")
            tscbLock.AutoToolTip = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            tscbLock.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Scrollbar Lock")
            tssbPrint.AutoToolTip = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            tssbPrint.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Print")
            mnuClear.Text = ResourceManager.GetResourceString(Me.GetType, "Clear")
            mnuTrade.Text = ResourceManager.GetResourceString(Me.GetType, "Trade Contract")
            mnuSendToSolver.Text = ResourceManager.GetResourceString(Me.GetType, "Send to Solver")
            mnuSave.Text = ResourceManager.GetResourceString(Me.GetType, "Save Strategy")
            tsmfMarketFilter.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Strategy Picker")
            tsmfMarketFilter.AutoToolTip = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
        End Sub

        ''' <summary>
        ''' Copies the current settings into moOptionHistoryConfig and opens the shared properties
        ''' dialog below the button. The callback writes back only values that differ, through the
        ''' setters, so only real changes re-run the row filter.
        ''' </summary>
        Private Sub tsbProperties_Click(sender As Object, e As EventArgs) Handles tsbProperties.Click
            Dim oForm = TryCast(ParentForm, frmCore)
            If oForm IsNot Nothing Then
                With moOptionHistoryConfig
                    .TradeType = Me.TradeType
                    .VolumeFilter = Me.VolumeFilter
                    .HighlightFilter = Me.HighlightFilter
                    .TradeVolumeSound = Me.TradeVolumeSound
                    ' The sound file is offered to the dialog only when it exists on disk.
                    ' Otherwise SoundFile is Nothing, and the callback then keeps the current
                    ' path.
                    Dim oFile As New IO.FileInfo(Me.TradeVolumeSoundFileName)
                    If oFile IsNot Nothing AndAlso oFile.Exists Then
                        .SoundFile = New FileOpenEditor.FileDetails(oFile.Name, oFile.FullName)
                    Else
                        .SoundFile = Nothing
                    End If

                    .RFQ = Me.ShowRFQs
                    .HighlightNetEdgeFilter = Me.HighlightNetEdgeFilter
                    .NetEdgeFilter = Me.NetEdgeFilter
                    .OneClickContractWindow = Me.OneClickContractWindow
                End With
                oForm.DisplayProperties(
                    Sub(a As DALLEDEX.T4Grid.Configuration.PostConfigArgs)
                        ' The callback can fire for any of the configs passed in, so only changes
                        ' to this config object are applied here.
                        If a.ObjectID = moOptionHistoryConfig.ObjectId Then
                            With moOptionHistoryConfig
                                If Me.TradeType <> .TradeType Then Me.TradeType = .TradeType
                                If Me.VolumeFilter <> .VolumeFilter Then Me.VolumeFilter = .VolumeFilter
                                If Me.HighlightFilter <> .HighlightFilter Then Me.HighlightFilter = .HighlightFilter
                                If Me.TradeVolumeSound <> .TradeVolumeSound Then Me.TradeVolumeSound = .TradeVolumeSound
                                If .SoundFile IsNot Nothing AndAlso Me.TradeVolumeSoundFileName <> .SoundFile.FullName Then Me.TradeVolumeSoundFileName = .SoundFile.FullName
                                If Me.ShowRFQs <> .RFQ Then Me.ShowRFQs = .RFQ
                                If Me.HighlightNetEdgeFilter <> .HighlightNetEdgeFilter Then Me.HighlightNetEdgeFilter = .HighlightNetEdgeFilter
                                If Me.NetEdgeFilter <> .NetEdgeFilter Then Me.NetEdgeFilter = .NetEdgeFilter
                                If Me.OneClickContractWindow <> .OneClickContractWindow Then Me.OneClickContractWindow = .OneClickContractWindow
                            End With
                        End If
                    End Sub,
                    Me.PointToScreen(New System.Drawing.Point(tsbProperties.Bounds.X, tsbProperties.Bounds.Y + tsbProperties.Bounds.Height)),
                    pgMarket,
                    moDisplayConfig, moColumnConfig, moOptionHistoryConfig
                )
            End If
        End Sub

        ''' <summary>
        ''' Opens the chosen window kind for the single loaded contract, using the selected tab name
        ''' where the target accepts one. With any other contract count the click does nothing.
        ''' </summary>
        Private Sub wsbNew_WindowClick(sender As Object, e As WindowSplitButtonEventArgs) Handles wsbNew.WindowClick


            Try

                If moContractGroup.Count = 1 Then
                    Dim oContract As Contract = moContractGroup.GetFirstContract
                    Select Case e.Window
                        Case T4ClientWindow.AdvOptionBoard
                            If oContract IsNot Nothing Then
                                If oContract.ContractType = ContractType.Options Then
                                    GlobalCore.NewAdvancedOptionBoardWindow(Nothing, oContract, ddTabs.DropDownItem.Name)
                                Else
                                    ' For a non-option contract, the board opens on the first
                                    ' related options contract that the market data can resolve,
                                    ' and only that one.
                                    For Each Relation As APIPlus.ContractRelation In oContract.Relations.GetOptionsRelations
                                        Dim newContract As Contract = GlobalCore.Host.MarketData.GetContract(Relation.ExchangeID, Relation.ContractID)
                                        If newContract IsNot Nothing Then
                                            GlobalCore.NewAdvancedOptionBoardWindow(Nothing, newContract, ddTabs.DropDownItem.Name)
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If

                        Case T4ClientWindow.OptionHistory
                            If oContract IsNot Nothing Then
                                GlobalCore.NewOptionHistoryWindow(Nothing, oContract, ddTabs.DropDownItem.Name)
                            End If

                        Case T4ClientWindow.FastBoard
                            If oContract IsNot Nothing Then
                                GlobalCore.NewFastBoardWindow(Nothing, oContract)
                            End If

                    End Select
                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

        End Sub

#End Region

#Region "Contextmenu"

        ''' <summary>
        ''' The market under the last mouse action, read from position 0 of the row. The context
        ''' menu entries and the one-click handler act on it.
        ''' </summary>
        Dim moSelectedMarket As Market
        Private Sub pgMarket_MouseAction(ByVal poRow As GridRow, ByVal poCol As GridColumn, ByVal pblnMouseUp As Boolean, ByVal pMouseButton As System.Windows.Forms.MouseButtons, ByVal poHitInfo As HitInfo) Handles pgMarket.MouseAction

            Try

                If poRow Is Nothing Then
                    moSelectedMarket = Nothing
                Else
                    moSelectedMarket = CType(poRow(0), Market)
                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

        End Sub

        ''' <summary>
        ''' Has no null check of its own. The entry is hidden by mnuContext_Opening when no market
        ''' is selected, and any exception is traced.
        ''' </summary>
        Private Sub mnuTrade_Click(sender As Object, e As EventArgs) Handles mnuTrade.Click

            Try
                GlobalCore.NewContractWindow(Nothing, moSelectedMarket.Contract, moSelectedMarket.MarketID)
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

        End Sub
        ''' <summary>
        ''' Opens another history window for the selected market's contract, starting on the same
        ''' expiry tab name.
        ''' </summary>
        Private Sub mnuContractHistory_Click(sender As Object, e As EventArgs) Handles mnuContractHistory.Click

            Try
                If moSelectedMarket IsNot Nothing Then
                    GlobalCore.NewOptionHistoryWindow(Nothing, moSelectedMarket.Contract, ddTabs.DropDownItem.Name)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

        End Sub
        Private Sub mnuFaSTBoard_Click(sender As Object, e As EventArgs) Handles mnuFaSTBoard.Click

            Try
                If moSelectedMarket IsNot Nothing Then
                    GlobalCore.NewFastBoardWindow(Nothing, moSelectedMarket.Contract)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

        End Sub
        ''' <summary>
        ''' Option contracts open directly. Other contracts open the first resolvable related
        ''' options contract, mirroring wsbNew_WindowClick.
        ''' </summary>
        Private Sub mnuOptionBoard_Click(sender As Object, e As EventArgs) Handles mnuOptionBoard.Click
            Try
                If moSelectedMarket IsNot Nothing Then

                    If moSelectedMarket.Contract.ContractType = ContractType.Options Then
                        GlobalCore.NewAdvancedOptionBoardWindow(Nothing, moSelectedMarket.Contract, ddTabs.DropDownItem.Name)
                    Else
                        For Each Relation As APIPlus.ContractRelation In moSelectedMarket.Contract.Relations.GetOptionsRelations
                            Dim newContract As Contract = GlobalCore.Host.MarketData.GetContract(Relation.ExchangeID, Relation.ContractID)
                            If newContract IsNot Nothing Then
                                GlobalCore.NewAdvancedOptionBoardWindow(Nothing, newContract, ddTabs.DropDownItem.Name)
                                Exit For
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

        End Sub

        ''' <summary>
        ''' With no selected market every entry is hidden. Otherwise Trade and Contract History are
        ''' always shown, and the solver, save, option board and fast board entries are shown only
        ''' for option contracts, with labels naming the contract.
        ''' </summary>
        Private Sub mnuContext_Opening(sender As Object, e As EventArgs) Handles mnuContext.Opening
            Try
                If moSelectedMarket Is Nothing Then
                    mnuTrade.Visible = False
                    mnuSendToSolver.Visible = False
                    mnuSave.Visible = False
                    mnuContractHistory.Visible = False
                    mnuOptionBoard.Visible = False
                    mnuFaSTBoard.Visible = False
                Else
                    mnuTrade.Visible = True
                    ' Solver, save, option board and FaST board entries are shown only for options.
                    Dim blnOption As Boolean = OptionsMath.Util.Modeling.GetFutureOption(moSelectedMarket.ContractType) = OptionsMath.FutureOptionType.Option
                    mnuSendToSolver.Visible = blnOption
                    mnuSave.Visible = blnOption
                    mnuContractHistory.Visible = True
                    mnuOptionBoard.Visible = blnOption
                    mnuFaSTBoard.Visible = blnOption

                    If blnOption Then
                        GlobalCore.SetupSendToSolverMenuitem(mnuSendToSolver, moSelectedMarket)
                        GlobalCore.SetupSaveStrategyMenuitem(mnuSave)
                    End If

                    'market label
                    Me.mnuTrade.Text = $"{ResourceManager.GetResourceString(Me.GetType, "Trade Contract")} [{moSelectedMarket.Contract.Display.FullDetailedDescription()} {moSelectedMarket.Display.ExpiryDate}]"
                    Me.mnuContractHistory.Text = $"{ResourceManager.GetResourceString(Me.GetType, "Contract History")} [{moSelectedMarket.Contract.Display.FullDetailedDescription()}]"
                    Me.mnuOptionBoard.Text = $"{ResourceManager.GetResourceString(Me.GetType, "Option Board")} [{moSelectedMarket.Contract.Display.FullDetailedDescription()}]"
                    Me.mnuFaSTBoard.Text = $"{ResourceManager.GetResourceString(Me.GetType, "FaST Board")} [{moSelectedMarket.Contract.Display.FullDetailedDescription()}]"

                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Builds a strategy item from the selected market and sends it to the solver. The entry is
        ''' visible only for option markets.
        ''' </summary>
        Private Sub mnuSendToSolver_Click(sender As Object, e As EventArgs) Handles mnuSendToSolver.Click

            Try
                GlobalCore.OptionStrategySolverAddStrategyItem(StrategyItem.FromMarket(moSelectedMarket))
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        Private Sub mnuSaveStrategy_Click(sender As Object, e As EventArgs) Handles mnuSave.Click

            Try
                OptionSavedStrategy.SavedStrategies.Instance.AddStrategyItem(StrategyItem.FromMarket(moSelectedMarket), False)

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Removes every row from the grid. The subscriptions stay active, so new trades keep
        ''' arriving afterwards.
        ''' </summary>
        Private Sub mnuClear_Click(sender As Object, e As EventArgs) Handles mnuClear.Click

            pgMarket.ClearRows()

        End Sub

        ''' <summary>
        ''' When the group's market lists are ready, it initialises the strategy filter on the UI
        ''' thread and re-filters. The filter's ExpiriesChanged event then builds the tabs.
        ''' </summary>
        Private Sub moContractGroup_MarketListsComplete()
            Try
                If Me.InvokeRequired Then
                    GUIInvoke(Me, Sub() moContractGroup_MarketListsComplete())
                Else
                    tsmfMarketFilter.Init(moContractGroup.GetContracts)
                    pgMarket.SetRowFilter(Nothing)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Handles live trades. The first one sets mdFirstTrade so that later history is trimmed.
        ''' Each trade gets strategy columns only for InRoleANTS1 users whose contract has a
        ''' manager, and every other trade goes through the plain DisplayTrade.
        ''' </summary>
        Private Sub moContractGroup_ContractTrade(ByVal poContract As Contract, ByVal poData As APIPlus.ContractTradeData)

            Try

                Dim l_Trade As MarketHistoryTrade

                For Each l_MarketTrade In poData.Trades
                    If mdFirstTrade.Ticks = 0 Then mdFirstTrade = l_MarketTrade.Time
                    l_Trade = New MarketHistoryTrade(GlobalCore.Host, l_MarketTrade)

                    If GlobalCore.Host.UserData.InRoleANTS1 Then
                        Dim oManager As StrategySnapshotItemManager = Nothing
                        If moStrategyItemManagers.TryGetValue(poContract.ContractKey, oManager) Then

                            ' The manager snapshots the strategy state for this trade. A Nothing
                            ' result makes DisplayTrade fall back to the plain row.
                            Dim oStrategyItem As StrategySnapshotItem = oManager.CreateStrategy(l_Trade)

                            DisplayTrade(l_Trade, oStrategyItem)
                        Else
                            DisplayTrade(l_Trade)
                        End If
                    Else
                        DisplayTrade(l_Trade)
                    End If

                Next l_MarketTrade
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

        End Sub

        ''' <summary>
        ''' Records the first live RFQ time before anything else, then shows the RFQ only if its
        ''' contract belongs to the loaded group.
        ''' </summary>
        Private Sub moMarketData_MarketRFQ(ByVal poMarket As Market, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal psID As String, ByVal pdTime As Date) Handles moMarketData.MarketRFQ
            If mdFirstRFQ.Ticks = 0 Then mdFirstRFQ = pdTime
            If moContractGroup IsNot Nothing Then
                If moContractGroup.Contains(poMarket.Contract) Then
                    DisplayRFQ(poMarket, penBuySell, piVolume, psID, pdTime)
                End If
            End If
        End Sub

#End Region

#Region "Print and Copy functions"

        ''' <summary>
        ''' Prints the grid fitted to page width. The title is the parent form's text with every ":"
        ''' replaced by a space, so "History: X" becomes "History  X".
        ''' </summary>
        Private Sub Print()
            Try
                Dim label As String = Me.ParentForm.Text
                label = label.Replace(":", " ")
                Dim doc As System.Drawing.Printing.PrintDocument = pgMarket.GetPrintDocument(PrintDocRows.Auto, PrintDocStyles.PrintDocument, PrintDocFitting.FitPageWidth, label)
                PrintDocument(doc, Me.ParentForm)
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

        End Sub

        ''' <summary>
        ''' Shared handler for the print split button and its drop-down items. Picking an item
        ''' copies its Name, tooltip and image onto the button, so later button clicks repeat the
        ''' last chosen action, which the Tag then dispatches.
        ''' </summary>
        Private Sub OnToolStripSplitClick(ByVal sender As System.Object, ByVal e As System.EventArgs)

            Dim label As String = Me.ParentForm.Text
            label = label.Replace(":", " ")
            Dim newToolStripItem As ToolStripBetterMenuItem

            ' if user selected from submenu, copy down to button
            If Not (TypeOf sender Is ToolStripSplitButton) Then
                ' Any sender other than the split button itself must be a ToolStripBetterMenuItem,
                ' or CType throws here.
                newToolStripItem = CType(sender, ToolStripBetterMenuItem)
                tssbPrint.Tag = newToolStripItem.Name
                tssbPrint.ToolTipText = newToolStripItem.ToolTipText
                tssbPrint.AutoToolTip = True
                tssbPrint.Image = newToolStripItem.Image
            End If

            ' after copying (if required), dispatch to action item...
            Select Case CType(Me.tssbPrint.Tag, String)
                Case "Print"
                    Print()
                Case "PDF"
                    GridToPDF(Me.pgMarket, Me.ParentForm, label)
                Case "Copy"
                    GridToClipboard(Me.pgMarket, Me.ParentForm, label, label)
                Case "Excel"
                    ' The spreadsheet export names its sheet after the selected tab name, so a tab
                    ' must be selected.
                    Dim label1 As String = ddTabs.DropDownItem.Name
                    OpenXMLUtil.GridToExcel(Me.pgMarket, ParentForm, label, label1)
            End Select

        End Sub

        ''' <summary>
        ''' Rebuilds the four print/export items (Print, PDF, Copy, spreadsheet) and resets the
        ''' button to Print. The Name of each item is the Tag value that OnToolStripSplitClick
        ''' dispatches on.
        ''' </summary>
        Private Sub CreateSplitItems()
            Try

                tssbPrint.DropDownItems.Clear()

                Dim font As System.Drawing.Font = New System.Drawing.Font(Me.Font.FontFamily, 10)

                Dim newToolStripItem As ToolStripBetterMenuItem = Nothing

                ' Default item
                newToolStripItem = tssbPrint.AddItem(ResourceManager.GetResourceString(Me.GetType, "Print"), PngResource.PrinterPage, AddressOf OnToolStripSplitClick)
                newToolStripItem.Name = "Print"
                newToolStripItem.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Print")
                newToolStripItem.AutoToolTip = True
                newToolStripItem.ImageScaling = ToolStripItemImageScaling.None
                newToolStripItem.Height = 20
                newToolStripItem.Font = font

                newToolStripItem = tssbPrint.AddItem("Save to PDF", PngResource.PDFPage, AddressOf OnToolStripSplitClick)
                newToolStripItem.Name = "PDF"
                newToolStripItem.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Save to an Adobe PDF file")
                newToolStripItem.AutoToolTip = True
                newToolStripItem.ImageScaling = ToolStripItemImageScaling.None
                newToolStripItem.Height = 20
                newToolStripItem.Font = font

                newToolStripItem = tssbPrint.AddItem(ResourceManager.GetResourceString(Me.GetType, "Copy to clipboard"), PngResource.ClipboardPage, AddressOf OnToolStripSplitClick)
                newToolStripItem.Name = "Copy"
                newToolStripItem.AutoToolTip = True
                newToolStripItem.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Copy to the clipboard")
                newToolStripItem.ImageScaling = ToolStripItemImageScaling.None
                newToolStripItem.Height = 20
                newToolStripItem.Font = font

                newToolStripItem = tssbPrint.AddItem(ResourceManager.GetResourceString(Me.GetType, "Save to Excel"), PngResource.XLS, AddressOf OnToolStripSplitClick)
                newToolStripItem.Name = "Excel"
                newToolStripItem.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Save to an Excel spreadsheet file")
                newToolStripItem.AutoToolTip = True
                newToolStripItem.ImageScaling = ToolStripItemImageScaling.None
                newToolStripItem.Height = 20
                newToolStripItem.Font = font


                ' Set the initial action based on the first menu item
                tssbPrint.ImageResource = PngResource.PrinterPage
                tssbPrint.Tag = "Print"
                tssbPrint.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Print")
                newToolStripItem.AutoToolTip = True
                ' Removing before adding keeps exactly one ButtonClick handler, however often Init
                ' calls this method.
                RemoveHandler tssbPrint.ButtonClick, AddressOf OnToolStripSplitClick
                AddHandler tssbPrint.ButtonClick, AddressOf OnToolStripSplitClick
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Picks a theme colour for the buy/sell cells. Highlighted cells get the flat-style text
        ''' colour on the bid or offer alternate background. Other cells get buy or sell text on the
        ''' normal grid background. On error it returns an empty Color.
        ''' </summary>
        Private Function SetOptionBuySellCellColor(ByVal buycolors As Boolean, ByVal forecolor As Boolean, ByVal highlight As Boolean) As Color
            SetOptionBuySellCellColor = New Color
            Try

                If highlight Then
                    If forecolor Then
                        SetOptionBuySellCellColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                    Else
                        If buycolors Then
                            SetOptionBuySellCellColor = Theme.Instance.Styles.BidDisplay.AlternateBackColor
                        Else
                            SetOptionBuySellCellColor = Theme.Instance.Styles.OfferDisplay.AlternateBackColor
                        End If
                    End If
                Else
                    If forecolor Then
                        If buycolors Then
                            SetOptionBuySellCellColor = Theme.Instance.Styles.BuyOrderHistoryDisplay.FontColor
                        Else
                            SetOptionBuySellCellColor = Theme.Instance.Styles.SellOrderHistoryDisplay.FontColor
                        End If
                    Else
                        SetOptionBuySellCellColor = Theme.Instance.Styles.GridDisplay.BackColor
                    End If
                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

        End Function

        ''' <summary>
        ''' Lets the user pick contracts, with the current ones preselected, and reloads the grid
        ''' through Init when the picker confirms a non-null list.
        ''' </summary>
        Private Sub tsbNew_Click(sender As Object, e As EventArgs) Handles tsbNew.Click
            Try
                Dim l_mktContracts As List(Of Contract) = Nothing
                If GlobalCore.Host.MarketData.ContractMultiPicker(l_mktContracts, ResourceManager.GetResourceString(Me.GetType, "Select Option History Contracts"),
                                                                  ResourceManager.GetResourceString(Me.GetType, "Select the contracts to display", ResourceStringFormatType.Generic),
                                                                  GetContracts) Then
                    If l_mktContracts IsNot Nothing Then
                        Me.Init(l_mktContracts)
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine("OptionHistoryGrid::bbNew_Click Error: " & ex.ToString, "Error")
            End Try
        End Sub

        ''' <summary>
        ''' The filter may raise this event off the UI thread, so the call is marshalled back before
        ''' the rows are re-filtered.
        ''' </summary>
        Private Sub tsmfMarketFilter_MarketFilterChanged() Handles tsmfMarketFilter.MarketFilterChanged
            If Me.InvokeRequired Then
                GUIInvoke(Me, Sub() tsmfMarketFilter_MarketFilterChanged())
            Else
                pgMarket.SetRowFilter(Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the expiry tabs from the strategy filter's expiries, marshalled to the UI
        ''' thread.
        ''' </summary>
        Private Sub tsmfMarketFilter_ExpiriesChanged() Handles tsmfMarketFilter.ExpiriesChanged
            If Me.InvokeRequired Then
                GUIInvoke(Me, Sub() tsmfMarketFilter_ExpiriesChanged())
            Else
                CreateTabList(tsmfMarketFilter.GetExpiries)
            End If
        End Sub


        ''' <summary>
        ''' Positions of Volume and Time in the current sort order, or -1 when not sorted.
        ''' pgMarket_FilterSortChanged keeps them up to date.
        ''' </summary>
        Private miVolumeSortIndex As Int32 = -1
        Private miTimeSortIndex As Int32 = -1
        ''' <summary>
        ''' Tie-breaker applied only when the grid's own comparison gives 0. A sort on Volume
        ''' without Time breaks ties by time (position 3), and a sort on Time without Volume breaks
        ''' ties by volume (position 5).
        ''' </summary>
        Private Sub pgMarket_CustomSortRows(sender As Object, e As CustomSortEventArgs) Handles pgMarket.CustomSortRows

            If e.CompareResult = 0 Then
                If miVolumeSortIndex >= 0 AndAlso miTimeSortIndex < 0 Then
                    e.CompareResult = DirectCast(e.Row1.RowData(3), IComparable).CompareTo(e.Row2.RowData(3))
                ElseIf miTimeSortIndex >= 0 AndAlso miVolumeSortIndex < 0 Then
                    If e.Row1.RowData(5) IsNot Nothing AndAlso e.Row2.RowData(5) IsNot Nothing Then '' this check should not be neccessary, but it was found happend for some other unknown and undocumented reason.
                        e.CompareResult = DirectCast(e.Row1.RowData(5), IComparable).CompareTo(e.Row2.RowData(5))
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Recomputes, after each sort change, where Volume and Time appear in the sorted column
        ''' list. Their position counts from 0.
        ''' </summary>
        Private Sub pgMarket_FilterSortChanged(sender As Object, e As EventArgs) Handles pgMarket.FilterSortChanged
            Dim SortVolumeIndex As Int32 = -1
            Dim SortTimeIndex As Int32 = -1
            Dim sortindex As Int32 = 0
            For Each col As GridColumn In pgMarket.SortedGridColumns
                If col.Name = OHColDataIndex.Volume.ToString Then
                    SortVolumeIndex = sortindex
                ElseIf col.Name = OHColDataIndex.Time.ToString Then
                    SortTimeIndex = sortindex
                End If
                sortindex += 1
            Next
            miVolumeSortIndex = SortVolumeIndex
            miTimeSortIndex = SortTimeIndex
        End Sub

    End Class


End Namespace
