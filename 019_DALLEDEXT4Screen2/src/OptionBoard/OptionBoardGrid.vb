' Shows the option strategy markets of one contract in a grid, grouped by tabs for each expiry
' and, below those, each strategy, with click-to-trade cells and a docked keyboard order ticket. A
' contract arrives through Init or LoadSettings. Once its market list is complete,
' moMarkets_MarketListComplete builds the tab tree, fills the grid and subscribes to snapshot,
' quote and trade events, and those events keep pushing fresh row arrays into the grid. Selecting
' a tab copies an expiry and strategy pair into meStrategyType and miExpiryDate, and
' pgMarkets_CustomFilterRow hides every row that does not match that pair. Drawing, sorting, menus
' and order entry all read the row's IOptionGridRow back from slot 1 of the row array. Orders
' either go straight to the order dialog or are loaded into the docked ticket, whose pending
' submit lives in moOrderTicketSubmit until SubmitTicket, bbTicket_Click or DisableTicket clears
' it.
Imports DALLEDEX.APIPlus
Imports T4.AutomationClient

Namespace OptionBoard
Friend Class OptionBoardGrid
    Inherits ctlCoreBase
    Implements APIPlus.ISettings

#Region "Enumerators"
    ''' <summary>
    ''' Positions in each grid row array. CreateColumns passes each member's name as the column name
    ''' and its integer as the column's data index, so lookups by name and direct RowData reads must
    ''' agree with these values. The direct reads are slot 0 for the saved top row, 1 for the
    ''' IOptionGridRow, and 4, 17 and 24 in the row filter.
    ''' </summary>
    Public Enum MColDataIndex
        UniqueID = 0
        Tag = 1
        Contract = 2
        Currency = 3
        ExpiryDate = 4
        Open = 5
        High = 6
        Low = 7
        Range = 8
        BestBidPrice = 9
        BestBidVolume = 10
        BestOfferPrice = 11
        BestOfferVolume = 12
        LastTradePrice = 13
        TotalTradedVolume = 14
        NetChange = 15
        LastTradeVolume = 16
        MarketMode = 17
        LastSettlement = 18
        LastTradingDate = 19
        OpenInterest = 20
        ClearedVolume = 21
        NetChangePercent = 22
        DaysRemaining = 23
        StrategyType = 24
        MarketRef = 25
    End Enum
#End Region

#Region "Class Variables"

    ''' <summary>
    ''' Raised with True at the end of a successful MarketListComplete run, and with False when
    ''' LoadSettings cannot resolve the saved contract. When LoadSettings finds an empty exchange or
    ''' contract ID, it raises neither.
    ''' </summary>
    Public Event Loaded(pbSuccess As Boolean)

    Private moBidColor As Color = Color.FromArgb(96, 96, 255)
    ''' <summary>
    ''' SetupTicket paints the ticket panel with the bid background for buys and the offer
    ''' background for any other side.
    ''' </summary>
    Private moBidColorBackground As Color = Color.LightBlue
    Private moOfferColor As Color = Color.FromArgb(255, 96, 96)
    Private moOfferColorBackground As Color = Color.LightPink
    Private moTradeColor As Color = Color.FromArgb(96, 128, 96)
    Private moTradeColorBackground As Color = Color.DarkSeaGreen

    Private miHistoryDotWidth As Integer = 2
    Private miHistoryDotHeight As Integer = 2
    Private mbHistoryLeftToRight As Boolean = False
    Private miTotalFadeMinutes As Integer = 30
    Private miMaxHistory As Integer = 30

    ''' <summary>
    ''' Pending order of the docked ticket. It is Nothing while the ticket is disabled, so
    ''' SubmitTicket and bbTicket_Click only act after a SetupTicket call has filled it.
    ''' OnCoreSettingsChanged also reads the side of its first action to pick the ticket colors.
    ''' </summary>
    Private moOrderTicketSubmit As APIPlus.OrderSubmit
    Private miMarketCount As Integer
    ''' <summary>
    ''' Row under the pointer at the last mouse down. pgMarkets_MouseUp only places a click order
    ''' when the left button is released over this same row, and clears it afterwards.
    ''' </summary>
    Private moMouseDownRow As T4Grid.GridRow
    ''' <summary>
    ''' Cell recorded by the last MouseAction. The context menu's Opening handler reads the column,
    ''' and mnuCopyDDELink_Click reads both row and column.
    ''' </summary>
    Private moMouseRow As T4Grid.GridRow
    Private moMouseCol As T4Grid.GridColumn
    Private moContract As APIPlus.Contract
    ''' <summary>
    ''' Market list of moContract. It is declared WithEvents, so assigning it hooks
    ''' MarketListComplete and NewMarketDetails to the handlers further down.
    ''' </summary>
    Private WithEvents moMarkets As APIPlus.MarketList
    Private msTopRow As String = ""
    Private moAccountComboController As AccountComboController
    Private msExchangeID As String
    Private msContractID As String
    Private mbIsDisposed As Boolean = False
    ''' <summary>
    ''' Tab IDs read by LoadSettings. The next UpdateTabPicker run that finds a complete market list
    ''' selects them and then clears the list.
    ''' </summary>
    Private moRestoreTabs As New List(Of String)

    ''' <summary>
    ''' Display and column configuration. LoadSettings restores it, SaveSettings writes it, SetView
    ''' applies the column part, and the properties panel edits both.
    ''' </summary>
    Private moDisplayConfig As Properties.Config.DisplayConfig = New Properties.Config.DisplayConfig(Me, False)
    Private moColumnConfig As Config.ColumnConfig = New Config.ColumnConfig

    Private moContractSnapshotData As APIPlus.ContractSnapshotData
    Private moBestFitController As MenuControllerBestFitColumns

    'Filters
    Private meStrategyType As StrategyType = StrategyType.None
    ''' <summary>
    ''' Current tab filter, copied from the selected tab's Tuple tag. Parent tabs carry
    ''' StrategyType.Unknown and child tabs carry a real strategy, so the pair always comes from
    ''' whichever tab level is selected.
    ''' </summary>
    Private miExpiryDate As Integer = 0

#End Region

#Region "Class Construction"
    ''' <summary>
    ''' Builds the control in this order: designer layout, tab sorting, menu and tool styling,
    ''' screen text, grid, tools, ticket and columns. Layout stays suspended throughout so the many
    ''' property changes apply in one pass. An exception inside the Try block is traced, and the
    ''' control is left with whatever parts were set up before it.
    ''' </summary>
    Public Sub New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.SuspendLayout()

        pgMarkets.Visible = True
        pgMarkets.Dock = DockStyle.Fill
        pgMarkets.BringToFront()

        TabPicker1.ClearTabs()
        TabPicker1.AutoSizeMinWidth = 55

        ' Parents and children are ordered by OptionBoardTabComparer, which reads the Tuple tags
        ' that UpdateTabPicker puts on each tab.
        Me.TabPicker1.SortUsing(New OptionBoardTabComparer())

        mnuContext.Renderer = StandardRenderer.DefaultRenderer
        mnuContext.ShowCheckMargin = False
        mnuContext.ShowImageMargin = False
        tsTools.ShowItemToolTips = False

        acctSearch.Text = ""
        tsbDDE.DisplayStyle = ToolStripItemDisplayStyle.ImageAndText
        tsbDDE.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Copy DDE links for this optionboard")
        tsbDDE.AutoToolTip = True
        tsbDDE.Text = ResourceManager.GetResourceString(Me.GetType(), "DDE")

        Try

            InitializeScreenText()

            InitGrid()
            InitTools()
            ' InitTicket creates moAccountComboController, which OnCoreSettingsChanged and both
            ' SetupTicket overloads call directly, so it has to exist before any of them run.
            InitTicket()

            ' InitGrid runs before any column exists, so its SetGridStyles call finds no columns
            ' and does nothing. The column colors are applied later, when OnCoreSettingsChanged
            ' runs its display branch.
            CreateColumns()

            tsbProperties.ImageResource = PngResource.menu_properties
            acctSearch.ImageResource = PngResource.Magnifier_Grid
            acctSearch.DynamicImageMode = DynamicImageMode.Auto

            tsbDDE.ImageResource = PngResource.copy16x16

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Re-themes the account combo after the base class has applied the theme, and skips that step
    ''' while the control is disposing. LoadSettings also calls this directly once the saved state
    ''' is restored.
    ''' </summary>
    Protected Overrides Sub OnThemeChanged(sendsender As Object, e As EventArgs)
        MyBase.OnThemeChanged(sendsender, e)

        If Not Me.Disposing Then
            Try
                cboAccount.ApplyThemeToCombo()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End If
    End Sub
#End Region

#Region "Properties"

    ''' <summary>
    ''' Until a contract is resolved, this and ContractID return the IDs read by LoadSettings.
    ''' SaveSettings can therefore write them back even when the saved contract was not found.
    ''' </summary>
    Public ReadOnly Property ExchangeID As String
        Get
            If moContract Is Nothing Then
                Return msExchangeID
            Else
                Return moContract.ExchangeID
            End If
        End Get
    End Property

    Public ReadOnly Property ContractID As String
        Get
            If moContract Is Nothing Then
                Return msContractID
            Else
                Return moContract.ContractID
            End If
        End Get
    End Property

    ''' <summary>
    ''' With no contract loaded, this returns the saved contract ID rather than a description.
    ''' </summary>
    Public ReadOnly Property Description As String
        Get
            If moContract Is Nothing Then
                Return msContractID
            Else
                Return moContract.Display.Description(True)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Volume for mouse click orders and the starting volume of a keyboard ticket. It is stored as
    ''' the text of numLeftVolume, which the Load handler limits to 0 through 99999.
    ''' </summary>
    Public Property LeftVolume As Integer
        Get
            Return CInt(numLeftVolume.Text)
        End Get

        Set(value As Integer)
            numLeftVolume.Text = value
        End Set
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Selects the "Options" layout that CreateColumns filled and applies the saved column
    ''' configuration. A layout with no sort then gets a descending sort on Contract. The outer
    ''' Finally releases BeginUpdate and SuspendLayout even when the inner block throws.
    ''' </summary>
    Private Sub SetView()
        Me.SuspendLayout()
        pgMarkets.BeginUpdate()
        Try
            Try
                pgMarkets.SetGridLayout("Options")

                'Apply column config
                moColumnConfig.SetLayoutColumns(pgMarkets.SelectedGridLayout.Columns)

                If Not pgMarkets.SelectedGridLayout Is Nothing Then
                    ' Only a layout with no sorted column gets the default, so a user's own sort
                    ' restored by pgMarkets.LoadSettings is kept.
                    If pgMarkets.SelectedGridLayout.SortedColumns.Count = 0 Then
                        Dim oCol = pgMarkets.SelectedGridLayout.Columns.Item(MColDataIndex.Contract.ToString())

                        If Not oCol Is Nothing Then
                            'Sort Descending
                            pgMarkets.SortColumn(oCol, T4Grid.SortDirection.DESC, False)
                        End If
                    End If
                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try

        Finally
            pgMarkets.EndUpdate()
            Me.ResumeLayout()
        End Try

    End Sub

    ''' <summary>
    ''' Adds every column to the "Options" layout that SetView selects. Each call pairs the
    ''' MColDataIndex name with the same integer, followed by a translated caption, alignment,
    ''' format, width and an optional tooltip. Grouping is then switched off.
    ''' </summary>
    Private Sub CreateColumns()
        Try

            Dim poGridColumn As T4Grid.GridColumn = Nothing

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.Contract.ToString(), 2, ResourceManager.GetResourceString(Me.GetType(), "Contract"), True, T4Grid.TextAlignment.CenterLeft, T4Grid.FormatType.Text, "", 100, False, False, "")
            ' Contract is the only column with UserSortable set to True; sorting on it is resolved
            ' by pgMarkets_CustomSortRows.
            poGridColumn.UserSortable = True

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.MarketMode.ToString(), 17, ResourceManager.GetResourceString(Me.GetType(), "Market Mode"), True, T4Grid.TextAlignment.CenterLeft, T4Grid.FormatType.Text, "", 20, False, False, "")
            poGridColumn.UserSortable = False

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.NetChange.ToString(), 15, ResourceManager.GetResourceString(Me.GetType(), "Net Change"), True, T4Grid.TextAlignment.CenterRight, T4Grid.FormatType.Text, "", 40, False, False, "")
            poGridColumn.UserSortable = False

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.Range.ToString(), 8, ResourceManager.GetResourceString(Me.GetType(), "Range"), False, T4Grid.TextAlignment.CenterLeft, T4Grid.FormatType.Text, "", 40, False, False, "")
            poGridColumn.UserSortable = False

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.LastTradePrice.ToString(), 13, ResourceManager.GetResourceString(Me.GetType(), "Last Trade Price"), True, T4Grid.TextAlignment.CenterRight, T4Grid.FormatType.Price, "", 60, False, False, "")
            poGridColumn.UserSortable = False

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.LastTradeVolume.ToString(), 16, ResourceManager.GetResourceString(Me.GetType(), "Last Trade Vol"), True, T4Grid.TextAlignment.CenterRight, T4Grid.FormatType.Price, "", 40, False, False, "")
            poGridColumn.UserSortable = False

            ' The tooltips on the four bid and offer columns describe what pgMarkets_MouseUp does:
            ' a price cell joins that side and a volume cell trades against it.
            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.BestBidPrice.ToString(), 9, ResourceManager.GetResourceString(Me.GetType(), "Bid Price"), True, T4Grid.TextAlignment.CenterRight, T4Grid.FormatType.Price, "", 90, False, False, ResourceManager.GetResourceString(Me.GetType(), "Best Bid Price (Click To Join Bid)"))
            poGridColumn.UserSortable = False

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.BestBidVolume.ToString(), 10, ResourceManager.GetResourceString(Me.GetType(), "Bid Vol"), True, T4Grid.TextAlignment.CenterRight, T4Grid.FormatType.Price, "", 80, False, False, ResourceManager.GetResourceString(Me.GetType(), "Best Bid Volume (Click To Hit Bid)"))
            poGridColumn.UserSortable = False

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.BestOfferPrice.ToString(), 11, ResourceManager.GetResourceString(Me.GetType(), "Offer Price"), True, T4Grid.TextAlignment.CenterRight, T4Grid.FormatType.Price, "", 90, False, False, ResourceManager.GetResourceString(Me.GetType(), "Best Offer Price (Click To Join Offer)"))
            poGridColumn.UserSortable = False

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.BestOfferVolume.ToString(), 12, ResourceManager.GetResourceString(Me.GetType(), "Offer Vol"), True, T4Grid.TextAlignment.CenterRight, T4Grid.FormatType.Price, "", 80, False, False, ResourceManager.GetResourceString(Me.GetType(), "Best Offer Volume (Click To Hit Offer)"))
            poGridColumn.UserSortable = False

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.LastSettlement.ToString(), 18, ResourceManager.GetResourceString(Me.GetType(), "Settlement"), False, T4Grid.TextAlignment.CenterRight, T4Grid.FormatType.Price, "", 90, False, False, "")
            poGridColumn.UserSortable = False

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.Currency.ToString(), 3, ResourceManager.GetResourceString(Me.GetType(), "Currency"), False, T4Grid.TextAlignment.CenterLeft, T4Grid.FormatType.Text, "", 80, False, False, "")
            poGridColumn.UserSortable = False

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.ExpiryDate.ToString(), 4, ResourceManager.GetResourceString(Me.GetType(), "Expiry Date"), False, T4Grid.TextAlignment.CenterLeft, T4Grid.FormatType.Text, "", 90, False, False, "")
            poGridColumn.UserSortable = False

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.Open.ToString(), 5, ResourceManager.GetResourceString(Me.GetType(), "Open"), False, T4Grid.TextAlignment.CenterRight, T4Grid.FormatType.Price, "", 60, False, False, "")
            poGridColumn.UserSortable = False

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.High.ToString(), 6, ResourceManager.GetResourceString(Me.GetType(), "High"), False, T4Grid.TextAlignment.CenterRight, T4Grid.FormatType.Price, "", 60, False, False, "")
            poGridColumn.UserSortable = False

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.Low.ToString(), 7, ResourceManager.GetResourceString(Me.GetType(), "Low"), False, T4Grid.TextAlignment.CenterRight, T4Grid.FormatType.Price, "", 60, False, False, "")
            poGridColumn.UserSortable = False


            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.TotalTradedVolume.ToString(), 14, ResourceManager.GetResourceString(Me.GetType(), "Total Traded"), False, T4Grid.TextAlignment.CenterRight, T4Grid.FormatType.Price, "", 70, False, False, "")
            poGridColumn.UserSortable = False

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.LastTradingDate.ToString(), 19, ResourceManager.GetResourceString(Me.GetType(), "Last Trading Date"), False, T4Grid.TextAlignment.CenterLeft, T4Grid.FormatType.Date, "", 100, False, False, "")
            poGridColumn.UserSortable = False

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.OpenInterest.ToString(), 20, ResourceManager.GetResourceString(Me.GetType(), "Open Interest"), False, T4Grid.TextAlignment.CenterRight, T4Grid.FormatType.Price, "", 80, False, False, ResourceManager.GetResourceString(Me.GetType(), "Open Interest"))
            poGridColumn.UserSortable = False

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.ClearedVolume.ToString(), 21, ResourceManager.GetResourceString(Me.GetType(), "Cleared Volume"), False, T4Grid.TextAlignment.CenterRight, T4Grid.FormatType.Price, "", 80, False, False, ResourceManager.GetResourceString(Me.GetType(), "Cleared volume (Previous day official TTV)"))
            poGridColumn.UserSortable = False

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.NetChangePercent.ToString(), 22, ResourceManager.GetResourceString(Me.GetType(), "Net Change Percent"), False, T4Grid.TextAlignment.CenterRight, T4Grid.FormatType.Price, "", 80, False, False, ResourceManager.GetResourceString(Me.GetType(), "Net Change Percent"))
            poGridColumn.UserSortable = False

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.DaysRemaining.ToString, 23, ResourceManager.GetResourceString(Me.GetType(), "Days Remaining"), False, T4Grid.TextAlignment.CenterLeft, T4Grid.FormatType.Text, "", 60, False, False, "")
            poGridColumn.UserSortable = False

            poGridColumn = pgMarkets.AddColumn("Options", MColDataIndex.MarketRef.ToString, 25, ResourceManager.GetResourceString(Me.GetType(), "Market Ref"), False, T4Grid.TextAlignment.CenterRight, T4Grid.FormatType.Text, "", 60, False, False, "")
            poGridColumn.UserSortable = False


            pgMarkets.GroupMode = T4Grid.GroupMode.None
            pgMarkets.GroupSelectionMode = T4Grid.GroupSelectionMode.Standard
            pgMarkets.IndentGroups = False
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Colors the bid, offer, trade, settlement, high and low columns from the current theme and
    ''' sets the default selected-row style. It only runs once columns exist. OnCoreSettingsChanged
    ''' calls it on each display change so new theme colors take effect.
    ''' </summary>
    Private Sub SetGridStyles()
        If pgMarkets.Columns.Count > 0 Then
            With pgMarkets.Columns.Item(MColDataIndex.BestBidPrice.ToString()).Style
                .BackColor = Theme.Instance.Styles.BidPriceDisplay.BackColor
                .ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
            End With

            With pgMarkets.Columns.Item(MColDataIndex.BestBidVolume.ToString()).Style
                .BackColor = Theme.Instance.Styles.BidDisplay.BackColor
                .ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
            End With

            With pgMarkets.Columns.Item(MColDataIndex.BestOfferPrice.ToString()).Style
                .BackColor = Theme.Instance.Styles.OfferPriceDisplay.BackColor
                .ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
            End With

            With pgMarkets.Columns.Item(MColDataIndex.BestOfferVolume.ToString()).Style
                .BackColor = Theme.Instance.Styles.OfferDisplay.BackColor
                .ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
            End With

            With pgMarkets.Columns.Item(MColDataIndex.LastTradePrice.ToString()).Style
                .BackColor = Theme.Instance.Styles.TradeDisplay.BackColor
                .ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
            End With

            With pgMarkets.Columns.Item(MColDataIndex.LastTradeVolume.ToString()).Style
                .BackColor = Theme.Instance.Styles.TradeDisplay.BackColor
                .ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
            End With

            With pgMarkets.Columns.Item(MColDataIndex.TotalTradedVolume.ToString()).Style
                .BackColor = Theme.Instance.Styles.TradeDisplay.BackColor
                .ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
            End With


            With pgMarkets.Columns.Item(MColDataIndex.LastSettlement.ToString()).Style
                .BackColor = Theme.Instance.Styles.SettlementDisplay.BackColor
            End With

            With pgMarkets.Columns.Item(MColDataIndex.High.ToString()).Style
                .ForeColor = Theme.Instance.Styles.HighDisplay.FontColor
            End With

            With pgMarkets.Columns.Item(MColDataIndex.Low.ToString()).Style
                .ForeColor = Theme.Instance.Styles.LowDisplay.FontColor
            End With

            ' Default selected-row colors. pgMarkets_CustomCellStyle then overrides them cell by
            ' cell for selected rows.
            With pgMarkets.DefaultGridStyles.SelectedRow
                .BackColor = Color.LightGray
                .ForeColor = Color.Black
            End With

        End If
    End Sub

    ''' <summary>
    ''' Owner-draws two columns: Market Mode as an icon followed by the mode text in the mode's
    ''' color, and Contract as the market's short description. Each branch saves the graphics state,
    ''' clips drawing to the cell so nothing bleeds into its neighbors, and restores the state in
    ''' Finally. e.Handled ends up True only when a branch completes; every other column, and any
    ''' branch that throws, falls back to the grid's own drawing.
    ''' </summary>
    Private Sub pgMarkets_CustomDrawGridCell(sender As Object, e As T4Grid.CustomDrawGridCellEventArgs) Handles pgMarkets.CustomDrawGridCell
        Dim blnHandled As Boolean
        Dim oGS As Drawing2D.GraphicsState

        Select Case e.Column.Name
            Case MColDataIndex.MarketMode.ToString()
                Dim iImageOffset As Integer
                oGS = e.Graphics.Save()
                Try
                    e.Graphics.SetClip(e.BoundingRect, Drawing2D.CombineMode.Intersect)
                    Dim poOptionRow = CType(e.Row(1), IOptionGridRow)

                    blnHandled = True
                    e.DrawCellBackground()
                    e.DrawCellBorder()

                    Dim MarketDepth As DALLEDEX.APIPlus.MarketDepth = poOptionRow.Market.GetDepth()

                    Dim oImage As Image = GetMarketModeImage(MarketDepth.Mode())

                    If Not oImage Is Nothing Then
                        ' Centers the icon vertically and insets it by 1 pixel. For a
                        ' 20-pixel-high cell and a 16-pixel icon, padding is Int(4/2) = 2 and the
                        ' drawn height is Min(18, 16) = 16. The icon is drawn square at the
                        ' smaller of its clamped height and width.
                        Dim topPadding As Integer = System.Math.Max(Int((e.BoundingRect.Height - oImage.Height) / 2), 0)
                        Dim imageHeight As Integer = System.Math.Min(e.BoundingRect.Height - 2, oImage.Height)
                        Dim imageWidth As Integer = System.Math.Min(e.BoundingRect.Width - 2, oImage.Width)
                        Dim imageSize As Integer = System.Math.Min(imageHeight, imageWidth)
                        Dim rect As New Rectangle(e.BoundingRect.X + 1, e.BoundingRect.Y + topPadding + 1, imageSize, imageSize)
                        e.Graphics.DrawImage(oImage, rect)
                        ' The text offset uses the icon's full width even when the drawn icon was
                        ' shrunk to fit a narrow cell.
                        iImageOffset = oImage.Width
                    End If

                    Dim sText As String = MarketDepth.Mode().ToString
                    ' Text starts 4 pixels past the icon offset. With no icon the offset stays 0,
                    ' so the text starts 4 pixels into the cell.
                    Dim rectF As New RectangleF(e.BoundingRect.X + iImageOffset + 4, e.BoundingRect.Y, e.BoundingRect.Width - (iImageOffset + 4), e.BoundingRect.Height)
                    e.Graphics.DrawString(sText, e.GraphicsCache.GetFont(e.Style, pgMarkets.Font), e.GraphicsCache.GetBrush(MarketDepth.MarketModeColor), rectF, e.GraphicsCache.GetStringFormat(e.Style, sText))

                Catch ex As Exception
                    blnHandled = False

                    TraceException(TraceLevel.Error, ex)
                Finally
                    e.Graphics.Restore(oGS)
                End Try


            Case MColDataIndex.Contract.ToString()
                oGS = e.Graphics.Save()
                Try
                    blnHandled = True
                    e.Graphics.SetClip(e.BoundingRect, Drawing2D.CombineMode.Intersect)
                    e.DrawCellBackground()
                    e.DrawCellBorder()
                    Dim moDefaultMarket As APIPlus.Market = Nothing
                    Dim moOptionGridRow = CType(e.Row(1), IOptionGridRow)

                    ' A row without a market still gets its background and border, and the cell is
                    ' still reported as handled, so it shows blank.
                    If Not moOptionGridRow Is Nothing AndAlso Not moOptionGridRow.Market Is Nothing Then

                        ' NoWrap together with Trimming None keeps the description on one line;
                        ' the clip set above cuts off anything wider than the cell.
                        Using oSF As New StringFormat(StringFormatFlags.FitBlackBox Or StringFormatFlags.NoWrap Or StringFormatFlags.NoClip)
                            Using oBrush As New SolidBrush(e.Style.ForeColor)
                                oSF.Trimming = StringTrimming.None
                                oSF.LineAlignment = StringAlignment.Center
                                oSF.Alignment = StringAlignment.Near

                                e.Graphics.DrawString(moOptionGridRow.Market.Display.ShortDescription(False), e.GraphicsCache.GetFont(e.Style, pgMarkets.Font), oBrush, e.BoundingRect, oSF)
                            End Using
                        End Using
                    End If

                Catch ex As Exception
                    blnHandled = False

                    TraceException(TraceLevel.Error, ex)
                Finally
                    e.Graphics.Restore(oGS)
                End Try
        End Select
        e.Handled = blnHandled
    End Sub

    ''' <summary>
    ''' Adjusts the style of each cell. On a selected row, the colored bid, offer, trade and
    ''' settlement columns keep their own background but darkened, and every other cell takes the
    ''' theme's selected-row colors. The two net change columns always take the net change color of
    ''' the market's trade, selected or not.
    ''' </summary>
    Private Sub pgMarkets_CustomCellStyle(sender As Object, e As T4Grid.CustomCellStyleEventArgs) Handles pgMarkets.CustomCellStyle

        Try

            If e.Row.IsSelected Then

                Select Case e.Column.Name
                    Case MColDataIndex.BestBidPrice.ToString(), MColDataIndex.BestBidVolume.ToString(), MColDataIndex.BestOfferPrice.ToString(), MColDataIndex.BestOfferVolume.ToString(), MColDataIndex.LastTradePrice.ToString(), MColDataIndex.LastTradeVolume.ToString(), MColDataIndex.TotalTradedVolume.ToString(), MColDataIndex.LastSettlement.ToString()
                        ' Don't mess with the selected style of columns that have the displays with different colored backgrounds
                        e.Style.BackColor = Color.FromArgb(Math.Max(e.Column.Style.BackColor.R - 20, 0), Math.Max(e.Column.Style.BackColor.G - 20, 0), Math.Max(e.Column.Style.BackColor.B - 20, 0))

                    Case Else
                        e.Style.BackColor = Theme.Instance.Styles.GridRowSelectedDisplay.BackColor
                        e.Style.ForeColor = Theme.Instance.Styles.GridRowSelectedDisplay.FontColor
                End Select
            End If

            If e.Column.Name = MColDataIndex.NetChange.ToString() OrElse e.Column.Name = MColDataIndex.NetChangePercent.ToString() Then
                Dim poOptionGridRow = CType(e.Row(1), IOptionGridRow)
                If Not poOptionGridRow Is Nothing AndAlso Not poOptionGridRow.Market Is Nothing Then

                    Dim trade As MarketTrade = poOptionGridRow.Market.GetTrade()
                    e.Style.ForeColor = trade.NetChangeColor
                End If
                Return
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Records the cell under the pointer for the copy-link item. On a right-button release, it
    ''' tags the context menu with the market of the focused row (not poRow), or with Nothing, and
    ''' shows the menu. The Opening handler cancels the menu when the tag is empty, and every menu
    ''' item reads its market from the tag.
    ''' </summary>
    Private Sub pgMarkets_MouseAction(poRow As T4Grid.GridRow, poCol As T4Grid.GridColumn, pblnMouseUp As Boolean, pMouseButton As MouseButtons, poHitInfo As T4Grid.HitInfo) Handles pgMarkets.MouseAction
        Try
            moMouseRow = poRow
            moMouseCol = poCol

            If pblnMouseUp Then

                If pMouseButton = MouseButtons.Right Then
                    mnuContext.Tag = Nothing
                    Dim poOptionGridRow = CType(pgMarkets.FocusedRow(1), IOptionGridRow)
                    If Not poOptionGridRow Is Nothing Then

                        Dim moDefaultMarket = poOptionGridRow.Market

                        If Not moDefaultMarket Is Nothing Then
                            mnuContext.Tag = moDefaultMarket
                        End If
                    End If

                    mnuContext.Show(pgMarkets, poHitInfo.Point)

                    moMouseDownRow = Nothing
                End If

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns a left click on a bid or offer cell into a limit day order for LeftVolume, but only
    ''' when the press and the release landed on the same row. A release that misses a row or column
    ''' clears the selection, unless keyboard ticket mode is on.
    ''' </summary>
    Private Sub pgMarkets_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pgMarkets.MouseUp

        Dim oHitInfo As T4Grid.HitInfo
        Dim sColName As String

        Try
            oHitInfo = pgMarkets.ComputeHitInfo(e.X, e.Y)
            If Not oHitInfo Is Nothing Then

                If Not oHitInfo.Row Is Nothing AndAlso Not oHitInfo.Column Is Nothing Then
                    If Not moMouseDownRow Is Nothing AndAlso e.Button = MouseButtons.Left AndAlso oHitInfo.Row.Equals(moMouseDownRow) Then
                        sColName = oHitInfo.Column.Name

                        Select Case sColName
                            Case MColDataIndex.BestBidPrice.ToString, MColDataIndex.BestBidVolume.ToString, MColDataIndex.BestOfferPrice.ToString, MColDataIndex.BestOfferVolume.ToString

                                Dim poOptionGridRow = CType(oHitInfo.Row(1), IOptionGridRow)
                                If Not poOptionGridRow Is Nothing AndAlso Not poOptionGridRow.Market Is Nothing Then
                                    ' A mouse-sourced submit is built for each click. The Finally
                                    ' block below hands it either to the ticket or to the order
                                    ' dialog.
                                    Dim oOrderSubmit As APIPlus.OrderSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.OptionBoard, OrderSourceMethod.Mouse)
                                    Dim oBS As BuySell

                                    Dim oMarketDepth As APIPlus.MarketDepth = poOptionGridRow.Market.GetDepth()

                                    Try
                                        Dim oPrice As Price? = Nothing


                                        ' Price cells join a side and volume cells trade against
                                        ' it. Bid price buys at the best bid, bid volume sells at
                                        ' the best bid, offer price sells at the best offer, and
                                        ' offer volume buys at the best offer. All four prices
                                        ' include implied depth.
                                        Select Case sColName
                                            Case MColDataIndex.BestBidPrice.ToString()
                                                oBS = BuySell.Buy
                                                oPrice = oMarketDepth.BestBidWithImplied.Price

                                            Case MColDataIndex.BestBidVolume.ToString()
                                                oBS = BuySell.Sell
                                                oPrice = oMarketDepth.BestBidWithImplied.Price
                                            Case MColDataIndex.BestOfferPrice.ToString()
                                                oBS = BuySell.Sell
                                                oPrice = oMarketDepth.BestOfferWithImplied.Price

                                            Case MColDataIndex.BestOfferVolume.ToString()
                                                oBS = BuySell.Buy
                                                oPrice = oMarketDepth.BestOfferWithImplied.Price
                                        End Select

                                        ' In a Boolean test the enum counts as True only for a
                                        ' nonzero value, so an action is added only when a nonzero
                                        ' side was set.
                                        If oBS Then
                                            oOrderSubmit.Add(GlobalCore.Account, poOptionGridRow.Market, oBS, PriceType.Limit, TimeType.Day, LeftVolume, oPrice, Nothing, OpenClose.None, "", Nothing, Nothing, GlobalCore.IsPrimaryUser)
                                        End If
                                    Catch ex As Exception
                                        Trace.WriteLine("OptionBoardGrid::flxMarkets_MouseUp New Order Error: " + ex.ToString(), "Error")
                                    Finally
                                        ' Runs whatever happened above. With the ticket visible,
                                        ' its first action is loaded into the ticket for editing;
                                        ' otherwise the whole submit opens in the order dialog.
                                        If pnlTicket.Visible Then
                                            SetupTicket(oOrderSubmit(0))
                                        Else
                                            GlobalCore.NewOrderDialog(oOrderSubmit, False)
                                        End If
                                    End Try
                                End If
                        End Select
                    End If

                    ' Clearing the press row makes each order need its own press and release.
                    moMouseDownRow = Nothing
                Else

                    If Not GlobalCore.Settings.OrderTicketSettings.KeyboardTicket Then
                        Me.ClearSelection()
                    End If
                End If
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        Try
            Dim oSelectedGridRows As T4Grid.GridRow() = pgMarkets.SelectedRows()
            Dim oSelGrdOptionGridRow As IOptionGridRow = Nothing
            If oSelectedGridRows.Length() = 1 Then
                oSelGrdOptionGridRow = CType(oSelectedGridRows(0)(1), IOptionGridRow)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Remembers the row under the press point, which may be Nothing, for the same-row check in
    ''' pgMarkets_MouseUp.
    ''' </summary>
    Private Sub pgMarkets_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pgMarkets.MouseDown

        Dim oHitInfo As T4Grid.HitInfo
        oHitInfo = pgMarkets.ComputeHitInfo(e.X, e.Y)
        If Not oHitInfo Is Nothing Then
            moMouseDownRow = oHitInfo.Row
        End If

    End Sub

    ''' <summary>
    ''' Compares two rows by Market.CompareTo, taking the direction from the Contract column.
    ''' Ascending compares row 2 against row 1, and descending compares row 1 against row 2. A pair
    ''' where either side has no market leaves CompareResult as the grid supplied it.
    ''' </summary>
    Private Sub pgMarkets_CustomSortRows(sender As Object, e As T4Grid.CustomSortEventArgs) Handles pgMarkets.CustomSortRows
        Try
            Dim oGridColumn As T4Grid.GridColumn = pgMarkets.Columns.Item(MColDataIndex.Contract.ToString())
            Dim poOptionGridRow1 = CType(e.Row1(1), IOptionGridRow)
            Dim poOptionGridRow2 = CType(e.Row2(1), IOptionGridRow)

            If oGridColumn IsNot Nothing AndAlso poOptionGridRow1 IsNot Nothing AndAlso poOptionGridRow1.Market IsNot Nothing _
                        AndAlso poOptionGridRow2 IsNot Nothing AndAlso poOptionGridRow2.Market IsNot Nothing Then

                If oGridColumn.SortDirection = T4Grid.SortDirection.ASC Then
                    e.CompareResult = poOptionGridRow2.Market.CompareTo(poOptionGridRow1.Market)
                Else
                    e.CompareResult = poOptionGridRow1.Market.CompareTo(poOptionGridRow2.Market)
                End If
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads a contract chosen in code; Nothing is ignored. Assigning moMarkets hooks its events.
    ''' If the list is already complete, the completion handler is called directly so the board
    ''' fills without waiting for an event.
    ''' </summary>
    Friend Sub Init(ByVal poContract As APIPlus.Contract)
        If Not poContract Is Nothing Then
            moContract = poContract

            'Wire up the market list
            moMarkets = moContract.Markets
            If moMarkets.Complete Then moMarkets_MarketListComplete(moMarkets)
        End If
    End Sub

    ''' <summary>
    ''' Limits the left-click volume box to 0 through 99999, right aligned.
    ''' </summary>
    Private Sub OptionBoardGrid_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        With numLeftVolume
            .TextAlign = HorizontalAlignment.Right
            .Maximum = 99999
            .Minimum = 0
        End With

    End Sub

    ''' <summary>
    ''' Sets up a grid with whole-row focus, no editing and no grouping, where row focus wraps
    ''' around at the ends and best fit measures 10 rows. The best-fit controller is given both the
    ''' grid and the context menu.
    ''' </summary>
    Private Sub InitGrid()
        Try

            With pgMarkets
                .AsyncMode = T4Grid.AsyncMode.None
                .SelectionMode = T4Grid.SelectionMode.FocusRow

                .SetFindDataIndex(0)
                .AutoSizeOnFontChange = T4Grid.BestFitType.Off Or T4Grid.BestFitType.Header Or T4Grid.BestFitType.Columns
                .DefaultGridStyles.Grid.AllMargins = 2
                .BestFitMaxRows = 10
                .GroupMode = T4Grid.GroupMode.None
                .WrapRowFocus = True

                SetGridStyles()
                .EditMode = T4Grid.EditMode.None
                .FocusMode = T4Grid.FocusMode.FocusRow Or T4Grid.FocusMode.FocusNavigation
                .UpdateStyle()
                .Refresh()
            End With

            moBestFitController = New MenuControllerBestFitColumns(pgMarkets, mnuContext)

        Catch ex As Exception
            Trace.WriteLine("OptionBoardGrid::InitGrid Error: " + ex.ToString(), "Error")
        End Try
    End Sub

    Public Sub InitTools()
        Try
            Me.tsTools.Renderer = DALLEDEX.APIPlus.StandardRenderer.DefaultRenderer()
            Me.tssbTools.DropDown.Renderer = DALLEDEX.APIPlus.StandardRenderer.DefaultRenderer()

            CreateToolList()
        Catch ex As Exception
            Trace.WriteLine("OptionBoardGrid::InitTools Error: " + ex.ToString(), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the tool split button with Print, Copy and Excel items, each with a fixed Name and
    ''' each routed to ToolClick. Clicking the split button itself also goes to ToolClick, which
    ''' runs whichever item its Tag names; that is "Print" until the user picks another item.
    ''' </summary>
    Private Sub CreateToolList()
        Try

            Me.tssbTools.DropDownItems.Clear()

            ' Sets the font for all the submenu, otherwise the submenu is clamped to 8.5 f (XP)
            Dim oFont As Font = New Font(Font.FontFamily(), 10.0F)

            Dim oMItem As APIPlus.ToolStripBetterMenuItem = Nothing

            oMItem = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType(), "Print"), PngResource.printer_16, AddressOf ToolClick)
            oMItem.Name = "Print"
            oMItem.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Print")
            oMItem.AutoToolTip = True
            oMItem.ImageScaling = ToolStripItemImageScaling.None
            oMItem.Height = 20
            oMItem.Font = oFont

            oMItem = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType(), "Copy to clipboard"), PngResource.copy16x16, AddressOf ToolClick)
            oMItem.Name = "Copy"
            oMItem.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Copy to the clipboard")
            oMItem.AutoToolTip = True
            oMItem.ImageScaling = ToolStripItemImageScaling.None
            oMItem.Height = 20
            oMItem.Font = oFont

            oMItem = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType(), "Save to Excel"), PngResource.excel2007_xlsx_16, AddressOf ToolClick)
            oMItem.Name = "Excel"
            oMItem.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Save an Excel spreadsheet file")
            oMItem.AutoToolTip = True
            oMItem.ImageScaling = ToolStripItemImageScaling.None
            oMItem.Height = 20
            oMItem.Font = oFont

            tssbTools.ImageResource = PngResource.printer_16

            tssbTools.Tag = "Print"
            tssbTools.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Print")
            oMItem.AutoToolTip = True

            AddHandler tssbTools.ButtonClick, AddressOf ToolClick
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' This handler and the menu handlers after it take their market from mnuContext.Tag, which
    ''' pgMarkets_MouseAction sets. Each opens the matching window or action for that market, then
    ''' restores the default focused row when keyboard ticket mode is on.
    ''' </summary>
    Private Sub mnuTradeMarket_Click(sender As Object, e As EventArgs) Handles mnuTradeMarket.Click
        Try

            Dim poMarket As Market = Nothing

            If Not mnuContext.Tag Is Nothing AndAlso TypeOf mnuContext.Tag Is APIPlus.Market Then
                poMarket = CType(mnuContext.Tag, APIPlus.Market)
            End If

            If Not poMarket Is Nothing Then
                If Not poMarket.Contract Is Nothing Then
                    GlobalCore.NewContractWindow(Nothing, poMarket.Contract, poMarket.MarketID)
                End If
            End If

            SelectDefaultRow()
        Catch ex As Exception
            Trace.WriteLine("OptionBoardGrid::mnuTradeMarket_Click Error: " + ex.ToString(), "Error")
        End Try
    End Sub

    Private Sub mnuChart_Click(sender As System.Object, e As System.EventArgs) Handles mnuChart.Click
        Try

            Dim moMarket As Market = Nothing

            If Not mnuContext.Tag Is Nothing AndAlso TypeOf mnuContext.Tag Is APIPlus.Market Then moMarket = CType(mnuContext.Tag, APIPlus.Market)

            If Not moMarket Is Nothing AndAlso Not moMarket.Contract Is Nothing Then
                GlobalCore.NewChartWindow(Nothing, moMarket.Contract, moMarket.MarketID)
            End If

            SelectDefaultRow()
        Catch ex As Exception
            Trace.WriteLine("OptionBoardGrid::mnuChart_Click Error: " + ex.ToString(), "Error")
        End Try
    End Sub

    Private Sub mnuMarketProfile_Click(sender As System.Object, e As System.EventArgs) Handles mnuMarketProfile.Click
        Try

            Dim moMarket As Market = Nothing

            If Not mnuContext.Tag Is Nothing AndAlso TypeOf mnuContext.Tag Is APIPlus.Market Then moMarket = CType(mnuContext.Tag, APIPlus.Market)

            If Not moMarket Is Nothing AndAlso Not moMarket.Contract Is Nothing Then
                GlobalCore.NewMarketProfileWindow(Nothing, moMarket.Contract, moMarket.MarketID)
            End If

            SelectDefaultRow()
        Catch ex As Exception
            Trace.WriteLine("OptionBoardGrid::mnuMarketProfile_Click Error: " + ex.ToString(), "Error")
        End Try
    End Sub

    Private Sub mnuMarketHistory_Click(sender As Object, e As EventArgs) Handles mnuMarketHistory.Click
        Try

            Dim moMarket As Market = Nothing

            If Not mnuContext.Tag Is Nothing AndAlso TypeOf mnuContext.Tag Is APIPlus.Market Then moMarket = CType(mnuContext.Tag, APIPlus.Market)

            If Not moMarket Is Nothing AndAlso Not moMarket.Contract Is Nothing Then
                GlobalCore.NewMarketHistoryWindow(Nothing, moMarket.Contract, moMarket.MarketID)
            End If

            SelectDefaultRow()
        Catch ex As Exception
            Trace.WriteLine("OptionBoardGrid::mnuMarketHistory_Click Error: " + ex.ToString(), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the market in a strategy item and hands it to the option strategy solver.
    ''' </summary>
    Private Sub mnuSendToSolver_Click(sender As Object, e As EventArgs) Handles mnuSendToSolver.Click
        Try
            Dim moMarket As Market = Nothing
            If Not mnuContext.Tag Is Nothing AndAlso TypeOf (mnuContext.Tag) Is APIPlus.Market Then
                moMarket = CType(mnuContext.Tag, APIPlus.Market)
            End If

            If Not moMarket Is Nothing Then
                GlobalCore.OptionStrategySolverAddStrategyItem(OptionStrategies.StrategyItem.FromMarket(moMarket))
            End If

            SelectDefaultRow()
        Catch ex As Exception
            Trace.WriteLine("OptionBoardGrid::mnuSendToSolver_Click Error: " + ex.ToString(), "Error")
        End Try
    End Sub

    Private Sub mnuSaveStrategy_Click(sender As Object, e As EventArgs) Handles mnuSaveStrategy.Click
        Try
            Dim moMarket As Market = Nothing
            If Not mnuContext.Tag Is Nothing AndAlso TypeOf (mnuContext.Tag) Is APIPlus.Market Then
                moMarket = CType(mnuContext.Tag, APIPlus.Market)
            End If

            If Not moMarket Is Nothing Then
                ' Wraps the market in a strategy item and adds it to the shared saved-strategies
                ' list.
                OptionSavedStrategy.SavedStrategies.Instance.AddStrategyItem(OptionStrategies.StrategyItem.FromMarket(moMarket), False)
            End If

            SelectDefaultRow()
        Catch ex As Exception
            Trace.WriteLine("OptionBoardGrid::mnuSaveStrategy_Click Error: " + ex.ToString(), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Cancels the menu when no market was tagged. Otherwise GlobalCore prepares the chart,
    ''' profile, solver, save and RFQ items for this market. The copy-link item and its separator
    ''' appear only when the column last under the pointer is a field the link builder supports.
    ''' </summary>
    Private Sub mnuContext_Opening(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles mnuContext.Opening
        Try

            Dim moMarket As Market = Nothing
            If Not mnuContext.Tag Is Nothing AndAlso TypeOf mnuContext.Tag Is APIPlus.Market Then
                moMarket = CType(mnuContext.Tag, APIPlus.Market)
            End If

            If Not moMarket Is Nothing Then

                mnuTradeMarket.Visible = True
                GlobalCore.SetupChartMenuitem(Me.mnuChart)
                GlobalCore.SetupMarketProfileMenuitem(Me.mnuMarketProfile, "Market Profile")
                GlobalCore.SetupSendToSolverMenuitem(mnuSendToSolver, moMarket)
                GlobalCore.SetupSaveStrategyMenuitem(mnuSaveStrategy)
                GlobalCore.SetupRFQMenuitem(mnuRFQ, moMarket)

                mnuMarketHistory.Visible = True

                If pgMarkets.Visible AndAlso DDE.IsMarketFieldSupported(moMouseCol.Name) Then
                    mnuCopyDDELink.Visible = True
                    mnuDDESeperator.Visible = True
                Else
                    mnuCopyDDELink.Visible = False
                    mnuDDESeperator.Visible = False
                End If
            Else
                e.Cancel = True
            End If
        Catch ex As Exception
            Trace.WriteLine("OptionBoardGrid::mnuContext_Popup Error: " + ex.ToString(), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' A click on the header bar restores the default focused row, as the menu actions do.
    ''' </summary>
    Private Sub pnlHeader_MouseDown(sender As Object, e As MouseEventArgs) Handles pnlHeader.MouseDown
        SelectDefaultRow()
    End Sub

    ''' <summary>
    ''' Restores state in a fixed order. IDs, the top row and the expired filter come first. Next
    ''' come the tab IDs to restore and the contract lookup, which may fill the board at once. Then
    ''' left volume, display configuration, font handling and grid settings are loaded. Last come
    ''' SetView, focus, the default tool, the theme and a full settings pass.
    ''' </summary>
    Public Sub LoadSettings(Optional poNode As Xml.XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
        Try
            msExchangeID = GetAttribute(poNode, "ExchangeID", "")
            msContractID = GetAttribute(poNode, "ContractID", "")

            msTopRow = GetAttribute(poNode, "toprow", "")

            Dim sFilterExpired = GetAttribute(poNode, "FilterExpired", "False")
            ' Only the exact text "True" checks the filter. SaveSettings writes this attribute
            ' only when the filter is checked, so a missing attribute means unchecked.
            If sFilterExpired = "True" Then
                tscbExpired.Checked = True
            End If

            ' Tabs and the contract are restored only when both IDs are non-empty. Otherwise the
            ' board stays empty and Loaded is never raised.
            If msExchangeID <> "" AndAlso msContractID <> "" Then

                moRestoreTabs.Clear()

                Dim selectedTabNode As Xml.XmlElement = Nothing
                If Not poNode Is Nothing Then
                    selectedTabNode = TryCast(poNode.SelectSingleNode("child::SelectedTabs"), Xml.XmlElement)
                End If

                If selectedTabNode IsNot Nothing Then
                    ' Tab IDs are kept in saved order; UpdateTabPicker selects them in that order,
                    ' so the last one found ends up selected.
                    For Each node As Xml.XmlNode In selectedTabNode.SelectNodes("child::Tab")
                        Dim sID = GetAttribute(node, "ID")
                        moRestoreTabs.Add(sID)
                    Next
                End If

                moContract = GlobalCore.Host.MarketData.GetContract(msExchangeID, msContractID)
                If Not moContract Is Nothing Then
                    'Wire up the market list
                    moMarkets = moContract.Markets
                    If moMarkets.Complete Then moMarkets_MarketListComplete(moMarkets)
                Else
                    RaiseEvent Loaded(False)
                End If
            End If

            ' A missing LVol attribute gives "0"; a present value must be numeric text for CInt.
            LeftVolume = CInt(GetAttribute(poNode, "LVol", "0"))
            T4Grid.Configuration.ConfigUtil.RestoreConfigSettings(moDisplayConfig, poNode, False, T4Grid.Configuration.ConfigContext.Default)

            If Me.pgMarkets.IsLocalFont Then
                moDisplayConfig.LocalFont = True
            End If

            Me.pgMarkets.SetLocalFontCompatabilityHelper(moDisplayConfig)

            ' Load the grid properties
            pgMarkets.LoadSettings(poNode)
            SetView()

            SelectDefaultRow()

            pgMarkets.Visible = True
            pgMarkets.Focus()

            'set the drop down default
            Dim sName As String = GetAttribute(poNode, "Tool", "Print")

            ' Looks the saved tool up by the item Names set in CreateToolList. A missing or
            ' unknown name falls back to Print.
            Dim oMenu As APIPlus.ToolStripBetterMenuItem = TryCast(tssbTools.DropDownItems(sName), APIPlus.ToolStripBetterMenuItem)

            If Not oMenu Is Nothing Then
                tssbTools.ImageResource = oMenu.ImageResource
                tssbTools.Tag = oMenu.Name
                tssbTools.ToolTipText = oMenu.ToolTipText
                tssbTools.AutoToolTip = True
            Else
                tssbTools.ImageResource = PngResource.printer_16

                tssbTools.Tag = "Print"
                tssbTools.AutoToolTip = True

                tssbTools.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Print")
            End If

            ' Runs the theme pass and the full settings pass so colors, fonts, ticket visibility
            ' and the selected account all follow the restored state.
            Me.OnThemeChanged(Me, EventArgs.Empty)
            OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.All)
        Catch ex As Exception
            Trace.WriteLine("OptionBoardGrid::LoadSettings Error: " + ex.ToString(), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Always writes the grid settings, display configuration and left volume. When pblnMinimum is
    ''' False, it also writes the contract IDs, selected tabs, top row, a non-default tool and the
    ''' expired filter. Values equal to LoadSettings' defaults (tool Print, filter unchecked) are
    ''' left out, so loading them gives the same result.
    ''' </summary>
    Public Sub SaveSettings(ByVal poNode As Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
        Try
            Dim selectedTabNode As Xml.XmlElement
            Dim oRow As T4Grid.GridRow

            pgMarkets.SaveSettings(poNode)
            T4Grid.Configuration.ConfigUtil.SaveConfigSettings(moDisplayConfig, poNode, False, False, T4Grid.Configuration.ConfigContext.Default, True)

            SaveAttribute(poNode, "LVol", CStr(LeftVolume))

            If pblnMinimum = False Then
                SaveAttribute(poNode, "ExchangeID", ExchangeID)
                SaveAttribute(poNode, "ContractID", ContractID)

                selectedTabNode = poNode.OwnerDocument.CreateElement("SelectedTabs")

                ' The first Tab element records the picker's selected tab. After it, each parent
                ' adds its selected child only when that child is not the parent's first tab. For
                ' example, a parent whose second child is selected writes that child's ID, and one
                ' still on its first child writes nothing.
                If Not Me.TabPicker1.SelectedTab Is Nothing Then
                    Dim node As Xml.XmlElement = poNode.OwnerDocument.CreateElement("Tab")
                    selectedTabNode.AppendChild(node)
                    SaveAttribute(node, "ID", Me.TabPicker1.SelectedTab.ID)
                End If

                For Each oTab As DALLEDEX.T4Controls.Controls.TabItem In Me.TabPicker1.Tabs
                    If oTab.Count > 0 AndAlso Not oTab.SelectedTab Is Nothing Then
                        If oTab.SelectedTab.ID <> oTab.Tabs.First().ID Then
                            Dim node As Xml.XmlElement = poNode.OwnerDocument.CreateElement("Tab")
                            selectedTabNode.AppendChild(node)
                            SaveAttribute(node, "ID", oTab.SelectedTab.ID)
                        End If

                    End If
                Next

                ' The SelectedTabs element is appended only when it received at least one Tab, so
                ' an empty selection leaves no node for LoadSettings to find.
                If selectedTabNode.HasChildNodes Then
                    poNode.AppendChild(selectedTabNode)
                End If

                oRow = pgMarkets.GetTopViewportRow()

                If oRow Is Nothing Then
                    SaveAttribute(poNode, "toprow", "")
                Else
                    ' Stores slot 0, the UniqueID position, of the first row in the viewport.
                    SaveAttribute(poNode, "toprow", oRow(0).ToString())
                End If

                ' Print is the default in LoadSettings, so only another tool needs saving.
                If Not tssbTools.Tag Is Nothing AndAlso CType(tssbTools.Tag, String) <> "Print" Then
                    SaveAttribute(poNode, "Tool", CStr(tssbTools.Tag))
                End If

                If tscbExpired.Checked Then
                    SaveAttribute(poNode, "FilterExpired", tscbExpired.Checked.ToString)
                End If

            End If

        Catch ex As Exception
            Trace.WriteLine("OptionBoardGrid::SaveSettings Error: " + ex.ToString(), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' When a side is chosen and the theme colors tickets by bid and offer, the panel takes the bid
    ''' or offer background and the labels, buttons and editors switch to fixed black and window
    ''' colors, overriding the global flat style. In every other case the ticket goes flat: theme
    ''' editor colors and the flat background, with the market label in the buy-order color for Buy
    ''' and the sell-order color for anything else, None included.
    ''' </summary>
    Private Sub SetTicketColor(ByVal penBuySell As BuySell)
        '-----------------------------------------------------------------------------------------------
        ' Procedure:   SetTicketColor
        ' Description: Set the ticket colors to red or blue
        '-----------------------------------------------------------------------------------------------
        If penBuySell <> BuySell.None AndAlso Theme.Instance.Styles.TicketsUseBidOffer Then
            lblMarket.ForeColor = Color.Black

            cbkGTC.ForeColor = Color.Black
            lblTktLimitPrice.ForeColor = Color.Black
            lblMarket.ForeColor = Color.Black
            lblTktVolume.ForeColor = Color.Black
            lblTktAccount.ForeColor = Color.Black
            cboAccount.BackColor = Color.FromKnownColor(KnownColor.Window)

            cboAccount.ForeColor = Color.FromKnownColor(KnownColor.WindowText)

            bbCancel.ForeColor = Color.Black
            bbSubmit.ForeColor = Color.Black
            bbTicket.ForeColor = Color.Black
            lblTktLimitPrice.OverrideGlobalFlatStyle = True
            lblMarket.OverrideGlobalFlatStyle = True
            lblTktVolume.OverrideGlobalFlatStyle = True
            lblTktAccount.OverrideGlobalFlatStyle = True
            bbCancel.OverrideGlobalFlatStyle = True
            bbSubmit.OverrideGlobalFlatStyle = True
            bbTicket.OverrideGlobalFlatStyle = True
            numPrice.OverrideGlobalFlatStyle = True
            numVol.OverrideGlobalFlatStyle = True

            If penBuySell = BuySell.Buy Then
                pnlTicket.BackColor = Theme.Instance.Styles.BidDisplay.BackColor
            Else
                pnlTicket.BackColor = Theme.Instance.Styles.OfferDisplay.BackColor
            End If

            numPrice.EditorBackColor = Color.FromKnownColor(KnownColor.Window)
            numPrice.EditorForeColor = Color.FromKnownColor(KnownColor.WindowText)
            numPrice.DropDownForeColor = Color.FromKnownColor(KnownColor.WindowText)
            numPrice.DropDownBackColor = pnlTicket.BackColor

            numVol.EditorBackColor = Color.FromKnownColor(KnownColor.Window)
            numVol.EditorForeColor = Color.FromKnownColor(KnownColor.WindowText)
            numVol.DropDownForeColor = Color.FromKnownColor(KnownColor.WindowText)
            numVol.DropDownBackColor = pnlTicket.BackColor

        Else
            lblTktLimitPrice.OverrideGlobalFlatStyle = False
            lblMarket.OverrideGlobalFlatStyle = True
            lblTktVolume.OverrideGlobalFlatStyle = False
            lblTktAccount.OverrideGlobalFlatStyle = False

            If penBuySell = BuySell.Buy Then
                lblMarket.ForeColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
            Else
                lblMarket.ForeColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
            End If

            cbkGTC.ForeColor = Me.ForeColor
            cboAccount.BackColor = Theme.Instance.Styles.EditorDisplay.BackColor
            cboAccount.ForeColor = Theme.Instance.Styles.EditorDisplay.FontColor
            bbCancel.OverrideGlobalFlatStyle = False
            bbSubmit.OverrideGlobalFlatStyle = False
            bbTicket.OverrideGlobalFlatStyle = False
            pnlTicket.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
        End If
    End Sub

    Private Sub RefreshGrid()
        '-----------------------------------------------------------------------------------------------
        ' Procedure:   RefreshGrid
        ' Description: Refresh the grid
        '-----------------------------------------------------------------------------------------------
        pgMarkets.Refresh()
    End Sub

    ''' <summary>
    ''' Masks the incoming flags, so a combined value such as the one LoadSettings passes can run
    ''' both the display branch and the global branch. The display branch sets fonts, colors, ticket
    ''' colors and control sizes; the global branch sets ticket visibility and the account, then
    ''' pushes every row again.
    ''' </summary>
    Protected Overrides Sub OnCoreSettingsChanged(SettingType As Settings.DefaultSettings.SettingType)
        Dim oFont As Font
        Dim blnRefresh As Boolean

        If (SettingType And Settings.DefaultSettings.SettingType.Display) = Settings.DefaultSettings.SettingType.Display Then

            oFont = New Font(TabPicker1.Font.FontFamily, CType(Settings.SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontSize, Single), Settings.SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontStyle)

            Me.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
            Me.BackColor = Theme.Instance.Styles.FormDisplay.BackColor

            Dim enBuySell As BuySell = BuySell.None

            ' With a pending ticket, its side keeps the ticket colors; with none, the None colors
            ' apply.
            If Not moOrderTicketSubmit Is Nothing AndAlso moOrderTicketSubmit.Count > 0 Then
                Dim oOrderAction As APIPlus.OrderSubmitAction = moOrderTicketSubmit(0)
                enBuySell = oOrderAction.BuySell
            End If

            SetTicketColor(enBuySell)

            TabPicker1.Font = oFont

            tssbTools.Font = oFont
            numLeftVolume.Font = oFont

            tsbDDE.Font = oFont

            tscbExpired.Font = oFont

            Using oGR As Graphics = Me.CreateGraphics
                Dim measuredMaxSize As Integer = 1000
                Dim checkSize As SizeF

                ' Keep in mind the extra margins added later that need to be incorporated here to calulate the right size.
                checkSize = oGR.MeasureString(tscbExpired.Text, oFont, measuredMaxSize)
                Dim iWidth As Integer = CType(checkSize.Width, Integer) + 5
                Dim iHeight As Integer = CType(checkSize.Height, Integer) + 5

                If Not tscbExpired.Width = iWidth Then
                    tscbExpired.Width = iWidth
                End If

                checkSize = oGR.MeasureString(tsbDDE.Text, oFont, measuredMaxSize)
                iWidth = CType(checkSize.Width, Integer) + 16 + 5

                If Not tsbDDE.Width = iWidth Then
                    tsbDDE.Width = iWidth
                End If

                TabPicker1.Height = iHeight
            End Using

            SetGridStyles()
            ThemeController.ApplyThemeToTip(Me.ttTips)

            ' The grid refresh is posted through GUIInvoke after the new styles are set.
            GUIInvoke(Me, New MethodInvoker(AddressOf RefreshGrid))

        End If

        If (SettingType And Settings.DefaultSettings.SettingType.Global) = Settings.DefaultSettings.SettingType.Global Then
            ' The ticket panel is shown only in keyboard ticket mode, and the account combo is
            ' reset to the current global account.
            pnlTicket.Visible = GlobalCore.Settings.OrderTicketSettings.KeyboardTicket

            ' Force the order to the correct account
            moAccountComboController.SelectAccount(GlobalCore.Account)
            blnRefresh = True
        End If

        If blnRefresh Then
            ' Force a grid refresh
            Dim oRow As T4Grid.GridRow
            ' Passes each row's own IOptionGridRow array back to AddRow so the cells pick up the
            ' changed settings.
            For Each oRow In pgMarkets.Rows
                Dim poOptionGridRow As IOptionGridRow = CType(oRow(1), IOptionGridRow)
                pgMarkets.AddRow(poOptionGridRow.ToArray())
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, re-posting itself through the delegate when called from another
    ''' thread, and does nothing once disposed. The handlers are removed before they are added, so
    ''' repeated runs from Init, LoadSettings and the event each leave one subscription per handler.
    ''' Tabs are built first so the filter pair is set before rows arrive, and the contract is
    ''' subscribed last so updates reach a filled grid.
    ''' </summary>
    Private Sub moMarkets_MarketListComplete(poMarketList As MarketList) Handles moMarkets.MarketListComplete
        If mbIsDisposed = True Then Exit Sub

        If pgMarkets.InvokeRequired Then
            GUIInvoke(Me, New MarketListCompleteDelegate(AddressOf moMarkets_MarketListComplete), New Object() {poMarketList})
            Exit Sub
        End If

        Try
            RemoveHandler moContract.ContractQuote, AddressOf OnContractQuote
            RemoveHandler moContract.ContractTrade, AddressOf OnContractTrade

            RemoveHandler moContract.ContractSubscriptionNeeded, AddressOf OnContractSubscriptionNeeded

            RemoveHandler moContract.ContractSnapshot, AddressOf OnContractSnapshot

            UpdateTabPicker()

            DisplayMarkets()

            ' Add back in the subscripes.  This is where the snapshot is setup.
            AddHandler moContract.ContractQuote, AddressOf OnContractQuote
            AddHandler moContract.ContractTrade, AddressOf OnContractTrade

            AddHandler moContract.ContractSubscriptionNeeded, AddressOf OnContractSubscriptionNeeded

            AddHandler moContract.ContractSnapshot, AddressOf OnContractSnapshot

            ' Subscribes to the contract with both flags True; the comment above ties the snapshot
            ' setup to this point.
            moContract.Subscribe(True, True)

            RaiseEvent Loaded(True)

        Catch ex As Exception
            Trace.WriteLine(String.Format("OptionBoardGrid::MarketListComplete Error: {0}", ex.ToString()), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Snapshot, quote and trade updates all apply the same test before a row is pushed. The market
    ''' must be enabled, must have a strategy type other than None, and must have a delist date
    ''' after the cutoff. Each pushed row is a fresh MarketGridRow array handed to SetRowData.
    ''' </summary>
    Private Sub OnContractSnapshot(poContract As APIPlus.Contract, poData As APIPlus.ContractSnapshotData)
        ' The cutoff is the remote time minus one day. With a remote time of noon, a market
        ' delisting at noon the previous day or earlier is skipped, and one delisting later than
        ' that is shown.
        Dim oEarliestListDate As Date = GlobalCore.Host.RemoteTime().AddDays(-1)

        For Each oMarket As APIPlus.Market In poData
            If oMarket.Enabled AndAlso Not oMarket.StrategyType = StrategyType.None AndAlso oMarket.DelistDate > oEarliestListDate Then

                Dim poGridRow As MarketGridRow = New MarketGridRow(oMarket)
                pgMarkets.SetRowData(poGridRow.ToArray())

            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies the same market test to every market in the quote batch.
    ''' </summary>
    Private Sub OnContractQuote(poContract As APIPlus.Contract, poData As APIPlus.ContractQuoteData)
        Dim oEarliestListDate As Date = GlobalCore.Host.RemoteTime().AddDays(-1)
        For Each oMarket As APIPlus.Market In poData.Quotes
            If oMarket.Enabled AndAlso Not oMarket.StrategyType = StrategyType.None AndAlso oMarket.DelistDate > oEarliestListDate Then
                Dim poGridRow As MarketGridRow = New MarketGridRow(oMarket)
                pgMarkets.SetRowData(poGridRow.ToArray())
            End If
        Next

    End Sub

    Private Sub OnContractTrade(poContract As APIPlus.Contract, poData As APIPlus.ContractTradeData)
        Dim oMarket As APIPlus.Market = Nothing
        Dim oEarliestListDate As Date = GlobalCore.Host.RemoteTime().AddDays(-1)

        For Each oMarketTrade As APIPlus.MarketTrade In poData.Trades
            oMarket = oMarketTrade.Market

            ' Trade entries may carry no market; those are skipped before the usual test.
            If Not oMarket Is Nothing AndAlso oMarket.Enabled AndAlso Not oMarket.StrategyType = StrategyType.None AndAlso oMarket.DelistDate > oEarliestListDate Then
                Dim poGridRow As MarketGridRow = New MarketGridRow(oMarket)
                pgMarkets.SetRowData(poGridRow.ToArray())
            End If
        Next

    End Sub

    ''' <summary>
    ''' Requests both quotes and trades while the control is alive. After disposal, the ByRef flags
    ''' are left as the caller passed them.
    ''' </summary>
    Private Sub OnContractSubscriptionNeeded(poContract As APIPlus.Contract, ByRef pbQuotes As Boolean, ByRef pbTrades As Boolean)

        If mbIsDisposed = True Then Exit Sub

        pbQuotes = True
        pbTrades = True

    End Sub

    ''' <summary>
    ''' Builds the two-level tab tree from the sorted market list: one parent per expiry and one
    ''' child per expiry and strategy, skipping markets with no strategy and combos. Existing tabs
    ''' are found by key and reused, so a later call only adds what is new. It then restores saved
    ''' tabs, or falls back to the first parent's first child, copies the selected tab's filter pair
    ''' and re-applies the row filter. Nothing happens until the market list is complete.
    ''' </summary>
    Private Sub UpdateTabPicker(Optional ByVal poNewMarket As Market = Nothing)
        Dim oSortingHat As SortedList = New SortedList

        TabPicker1.BeginUpdate()
        Try
            If Not moMarkets Is Nothing AndAlso moMarkets.Complete Then

                Dim poTabItemSelect As DALLEDEX.T4Controls.Controls.TabItem = TabPicker1.SelectedTab

                Dim poSelectTabNewItem As DALLEDEX.T4Controls.Controls.TabItem = Nothing
                For Each oMarket As APIPlus.Market In moMarkets.Sorted
                    Select Case oMarket.StrategyType
                        Case StrategyType.None

                        Case StrategyType.Combo
                            ' skip

                        Case Else
                            ' For a market with ExpiryDate E and a strategy whose integer value is
                            ' S, the parent key is "E" and the child key is "E_S". Two strategies
                            ' on the same expiry therefore share a parent but get separate
                            ' children.
                            Dim sKey As String = String.Format("{0}", oMarket.ExpiryDate)
                            Dim sKeyFull As String = String.Format("{0}_{1}", oMarket.ExpiryDate, CInt(oMarket.StrategyType))

                            ' Make the parents
                            Dim poTabItem As DALLEDEX.T4Controls.Controls.TabItem = TabPicker1.FindTab(sKey)

                            If poTabItem Is Nothing Then
                                poTabItem = New DALLEDEX.T4Controls.Controls.TabItem(sKey, sKey, Nothing, 50, New OptionBoardTabComparer)
                                ' Parent tags carry StrategyType.Unknown. Selecting a parent
                                ' therefore shows only rows whose strategy is Unknown for that
                                ' expiry.
                                poTabItem.Tag = New Tuple(Of Integer, StrategyType)(oMarket.ExpiryDate, StrategyType.Unknown)

                                TabPicker1.AddTab(poTabItem)
                            End If

                            If Not poTabItem Is Nothing Then
                                Dim sName As String = ""
                                ' The child caption combines the displayed expiry with the
                                ' strategy name, while the key keeps the raw integers.
                                sName = String.Format("{0} {1}", oMarket.Display.ExpiryDate, oMarket.StrategyType.ToString())

                                Dim poTabItemChild = poTabItem.FindTab(sKeyFull)

                                If poTabItemChild Is Nothing Then
                                    poTabItemChild = New DALLEDEX.T4Controls.Controls.TabItem(sKeyFull, sName, Nothing, 100)
                                    poTabItemChild.Tag = New Tuple(Of Integer, StrategyType)(oMarket.ExpiryDate, oMarket.StrategyType)

                                    ' Add the child to the parent
                                    poTabItem.AddTab(poTabItemChild)
                                End If

                                If oMarket Is poNewMarket Then
                                    poSelectTabNewItem = poTabItemChild
                                End If
                            End If
                    End Select
                Next

                ' Saved IDs that match no tab are ignored. The list is cleared afterwards so a
                ' later market update does not override the user's own choice.
                For Each sTab In moRestoreTabs
                    Dim poTab As DALLEDEX.T4Controls.Controls.TabItem = TabPicker1.FindTab(sTab)

                    If Not poTab Is Nothing Then
                        TabPicker1.SelectTab(poTab, True)
                    End If
                Next

                moRestoreTabs.Clear()

                ' An existing selection is left as it is; only an empty selection falls through to
                ' the default.
                If Not TabPicker1.SelectedTab Is Nothing Then

                ElseIf TabPicker1.Tabs.Count() > 0 Then
                    'Select the first top level
                    Dim poTabItem As DALLEDEX.T4Controls.Controls.TabItem = TabPicker1.Tabs.First()
                    If Not poTabItem Is Nothing Then
                        poTabItem = poTabItem.Tabs.First()
                        If Not poTabItem Is Nothing Then
                            TabPicker1.SelectTab(poTabItem, True)
                        End If
                    End If
                End If

                If Not TabPicker1.SelectedTab Is Nothing Then
                    Dim filters = CType(TabPicker1.SelectedTab.Tag, Tuple(Of Integer, StrategyType))

                    meStrategyType = filters.Item2
                    miExpiryDate = filters.Item1
                End If

                ' Re-applies the row filter so pgMarkets_CustomFilterRow sees the new pair.
                pgMarkets.SetRowFilter(Nothing)
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        Finally
            ' Tab sizes and the end of the update run even when the rebuild throws.
            TabPicker1.AutoSizeAllTabs()
            TabPicker1.EndUpdate()
        End Try

    End Sub

    ''' <summary>
    ''' Adds tabs for a market whose details arrived, switching to the UI thread first. The grid
    ''' rows are not touched here.
    ''' </summary>
    Private Sub moMarkets_NewMarketDetails(poMarket As APIPlus.Market) Handles moMarkets.NewMarketDetails

        If pgMarkets.InvokeRequired Then
            GUIInvoke(Me, New NewMarketDetailsDelegate(AddressOf moMarkets_NewMarketDetails), New Object() {poMarket})
            Exit Sub
        End If

        Try
            UpdateTabPicker(poMarket)

        Catch ex As Exception
            Trace.WriteLine(String.Format("OptionBoardGrid::NewMarketDetails [{0}] Error: {1}", poMarket.MarketID, ex.ToString()), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a link for the cell last under the pointer, in RTD form with the configured price
    ''' display when the RTD server is enabled and in DDE form otherwise. The result is put on the
    ''' clipboard with the copy flag set, so it stays there after the application exits.
    ''' </summary>
    Private Sub mnuCopyDDELink_Click(sender As Object, e As EventArgs) Handles mnuCopyDDELink.Click
        Try
            If Not moMouseRow Is Nothing AndAlso Not moMouseCol Is Nothing Then
                Dim poOptionGridRow = CType(moMouseRow(1), IOptionGridRow)

                If Not poOptionGridRow Is Nothing AndAlso Not poOptionGridRow.Market Is Nothing Then
                    Dim link As String = ""

                    If GlobalCore.Settings.RTDSettings.EnableRTDServer Then
                        RTD.TryGetMarketLink(poOptionGridRow.Market, moMouseCol.Name, GlobalCore.Settings.RTDSettings.PriceDisplay, link)
                    Else
                        DDE.TryGetMarketLink(poOptionGridRow.Market, moMouseCol.Name, link)
                    End If

                    Clipboard.SetDataObject(link, True)
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies a tab-separated table of links. The header line holds the captions of visible columns
    ''' whose field the link builder supports; each visible row with a market then adds one line of
    ''' links in the same column order. With Bid Price and Offer Price as the only such columns, the
    ''' header is "Bid Price", a tab, "Offer Price".
    ''' </summary>
    Private Sub tsbDDE_Click(sender As Object, e As EventArgs) Handles tsbDDE.Click
        Try
            Dim oSB As New System.Text.StringBuilder
            Dim sHeaders As String = ""
            Dim oGrdColumn As T4Grid.GridColumn
            Dim sColText As String
            Dim oOptionGridRow As IOptionGridRow

            For Each oGrdColumn In pgMarkets.Columns
                If oGrdColumn.Visible Then
                    If DDE.IsMarketFieldSupported(oGrdColumn.Name) Then
                        If sHeaders <> "" Then
                            sHeaders = String.Format("{0}{1}{2}", sHeaders, vbTab, oGrdColumn.Caption)
                        Else
                            sHeaders = oGrdColumn.Caption
                        End If
                    End If
                End If
            Next

            oSB.AppendLine(sHeaders)

            For Each oGrdRow In pgMarkets.Rows
                ' Only rows passing the current tab and expired filter are exported.
                If pgMarkets.Rows.VisibleRows.Contains(oGrdRow) Then

                    oOptionGridRow = CType(oGrdRow(1), IOptionGridRow)
                    If Not oOptionGridRow.Market Is Nothing Then
                        sColText = ""

                        For Each oGrdColumn In pgMarkets.Columns
                            If oGrdColumn.Visible Then

                                If DDE.IsMarketFieldSupported(oGrdColumn.Name) Then

                                    Dim sLink As String = ""

                                    If GlobalCore.Settings.RTDSettings.EnableRTDServer Then
                                        RTD.TryGetMarketLink(oOptionGridRow.Market, oGrdColumn.Name, GlobalCore.Settings.RTDSettings.PriceDisplay, sLink)
                                    Else
                                        DDE.TryGetMarketLink(oOptionGridRow.Market, oGrdColumn.Name, sLink)
                                    End If

                                    If sColText <> "" Then
                                        sColText = String.Format("{0}{1}{2}", sColText, vbTab, sLink)
                                    Else
                                        sColText = sLink
                                    End If
                                End If

                            End If
                        Next
                        oSB.AppendLine(sColText)
                    End If
                End If
            Next

            Clipboard.SetDataObject(oSB.ToString, True)

        Catch ex As Exception
            Trace.WriteLine("OptionBoardGrid::bbCopyDDELinks_Click Error: " + ex.ToString(), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Focus on the control is passed on to the grid.
    ''' </summary>
    Private Sub OptionBoardGrid_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        Me.ActiveControl = pgMarkets
    End Sub

#End Region

#Region "Ticket"
    ''' <summary>
    ''' Returns False when the key was consumed here and True to let the caller handle it; with the
    ''' ticket hidden, every key returns True. Up and Down move grid focus unless a ticket input has
    ''' focus. Page keys step the focused number box. F5 and F6 open a buy or sell ticket at that
    ''' side's own best price, and F9 and F10 open one at the opposite side's price. Home and End
    ''' jump only when more than one row is visible, and Left, Right, F7 and F8 pass straight
    ''' through.
    ''' </summary>
    Friend Function TicketOnKeyDown(ByVal e As KeyEventArgs) As Boolean
        Try
            Dim blnReturn As Boolean = True

            If pnlTicket.Visible Then 'Order Ticket is open first check those keys
                Select Case e.KeyCode
                    Case Keys.Up
                        If TicketInputHasFocus() Then
                            ' We don't want the up and down keys to do anything while the combobox has focus
                        Else
                            pgMarkets.FocusPreviousRow()
                            e.Handled = True
                            blnReturn = False
                        End If

                    Case Keys.Down
                        If TicketInputHasFocus() Then
                            ' We don't want the up and down keys to do anything while the combobox has focus
                        Else
                            pgMarkets.FocusNextRow()
                            e.Handled = True
                            blnReturn = False
                        End If

                    Case Keys.Prior
                        Select Case True

                            Case Me.ActiveControl Is numVol
                                numVol.PageUpButton()
                                e.Handled = True
                                blnReturn = False
                            Case Me.ActiveControl Is numPrice
                                numPrice.PageUpButton()
                                e.Handled = True
                                blnReturn = False
                        End Select

                    Case Keys.Next
                        Select Case True
                            Case Me.ActiveControl Is numVol
                                numVol.PageDownButton()
                                e.Handled = True
                                blnReturn = False
                            Case Me.ActiveControl Is numPrice
                                numPrice.PageDownButton()
                                e.Handled = True
                                blnReturn = False
                        End Select

                    Case Keys.F5
                        SetupTicket(BuySell.Buy)
                        e.Handled = True
                        blnReturn = False

                    Case Keys.F6
                        SetupTicket(BuySell.Sell)
                        e.Handled = True
                        blnReturn = False

                    Case Keys.F9
                        SetupTicket(BuySell.Buy, True)
                        e.Handled = True
                        blnReturn = False

                    Case Keys.F10
                        SetupTicket(BuySell.Sell, True)
                        e.Handled = True
                        blnReturn = False

                    Case Keys.Home
                        If pgMarkets.Rows.VisibleRows.Count > 1 Then
                            pgMarkets.FocusFirstRow()
                            e.Handled = True
                            blnReturn = False
                        End If
                    Case Keys.End
                        If pgMarkets.Rows.VisibleRows.Count > 1 Then
                            pgMarkets.FocusLastRow()
                            e.Handled = True
                            blnReturn = False
                        End If

                    Case Keys.Left
                        Return True

                    Case Keys.Right
                        Return True

                    Case Keys.F7
                        Return True

                    Case Keys.F8
                        Return True
                End Select
            End If

            Return blnReturn
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Function

    ''' <summary>
    ''' Uses the same return convention as TicketOnKeyDown. Plus and minus step the focused number
    ''' box, or open a buy or sell ticket when neither box has focus. Enter submits the ticket,
    ''' Escape or slash cancels it, and asterisk moves to the next control. Period and comma pass
    ''' through so they reach the number boxes.
    ''' </summary>
    Friend Function TicketOnKeyPress(ByVal e As KeyPressEventArgs) As Boolean
        Try
            Dim blnReturn As Boolean = True

            If pnlTicket.Visible Then 'Order Ticket is open first check those keys
                Select Case e.KeyChar
                    Case "+"c
                        If Me.ActiveControl Is numVol Then
                            numVol.UpButton()
                        ElseIf Me.ActiveControl Is numPrice Then
                            numPrice.UpButton()
                        Else
                            SetupTicket(BuySell.Buy)
                        End If
                        e.Handled = True
                        blnReturn = False

                    Case "-"c
                        If Me.ActiveControl Is numVol Then
                            numVol.DownButton()
                        ElseIf Me.ActiveControl Is numPrice Then
                            numPrice.DownButton()
                        Else
                            SetupTicket(BuySell.Sell)
                        End If
                        e.Handled = True
                        blnReturn = False

                    Case Convert.ToChar(Keys.Enter)
                        SubmitTicket()
                        e.Handled = True
                        blnReturn = False

                    Case Convert.ToChar(Keys.Escape), "/"c
                        DisableTicket()
                        e.Handled = True
                        blnReturn = False

                    Case "*"c
                        SelectNextControl(Me.ActiveControl, True, True, True, True)
                        e.Handled = True
                        blnReturn = False

                    Case "."c
                        Return True

                    Case ","c
                        Return True

                End Select
            End If

            Return blnReturn
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Function

    ''' <summary>
    ''' Loads an action built on the mouse path into a new keyboard-sourced submit, copying its
    ''' volume, market and limit price into the editors. It then selects the current account, colors
    ''' and labels the ticket and focuses the volume box. Ampersands in the description are doubled
    ''' so the label shows them instead of treating them as mnemonic markers.
    ''' </summary>
    Private Sub SetupTicket(ByVal poAction As APIPlus.OrderSubmitAction)

        moOrderTicketSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.OptionBoard, OrderSourceMethod.Keyboard)
        moOrderTicketSubmit.Add(poAction)

        numVol.Value = poAction.Volume
        numPrice.Market = poAction.Market
        numPrice.Value = CType(poAction.LimitPrice.GetValueOrDefault(), Decimal)


        ' Force the order to the correct account
        moAccountComboController.SelectAccount(GlobalCore.Account)


        pnlTicket.Enabled = True
        If poAction.BuySell = BuySell.Buy Then
            pnlTicket.BackColor = moBidColorBackground
        Else
            pnlTicket.BackColor = moOfferColorBackground
        End If

        SetTicketColor(poAction.BuySell)
        lblMarket.Text = poAction.Market.Display.Description(True).Replace("&", "&&")
        numVol.Focus()
    End Sub


    ''' <summary>
    ''' Opens the ticket for the focused row's market at LeftVolume and puts a limit day order into
    ''' a new keyboard submit. With no focused row or no market, the ticket is disabled instead, and
    ''' the volume box still receives focus.
    ''' </summary>
    Private Sub SetupTicket(ByVal penBuySell As BuySell, Optional ByVal pblnHit As Boolean = False)
        Dim oOrderSubmitAction As APIPlus.OrderSubmitAction = Nothing

        Try

            Dim poOptionGridRow As IOptionGridRow = Nothing
            If Not pgMarkets.FocusedRow Is Nothing Then
                poOptionGridRow = CType(pgMarkets.FocusedRow(1), IOptionGridRow)
            End If

            If Not poOptionGridRow Is Nothing AndAlso Not poOptionGridRow.Market Is Nothing Then
                moOrderTicketSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.OptionBoard, OrderSourceMethod.Keyboard)
                numVol.Value = LeftVolume


                Dim MarketDepth As APIPlus.MarketDepth = poOptionGridRow.Market.GetDepth()
                numPrice.Market = poOptionGridRow.Market


                Dim oPrice As Price? = Nothing


                ' A joining ticket prices at its own side (buy at the best bid, sell at the best
                ' offer). A hit ticket (pblnHit) prices against the opposite side (buy at the best
                ' offer, sell at the best bid). These display prices are a different depth
                ' property from the implied prices the mouse path uses.
                If pblnHit = False Then


                    If penBuySell = BuySell.Buy Then
                        oPrice = MarketDepth.DisplayBestBid.Price
                    Else
                        oPrice = MarketDepth.DisplayBestOffer.Price
                    End If
                Else


                    If penBuySell = BuySell.Buy Then
                        oPrice = MarketDepth.DisplayBestOffer.Price
                    Else
                        oPrice = MarketDepth.DisplayBestBid.Price
                    End If
                End If

                numPrice.Value = CType(oPrice.GetValueOrDefault(), Decimal)

                ' The action is built from the editor values just set, so numVol and numPrice
                ' already agree with it.
                moOrderTicketSubmit.Add(GlobalCore.Account, poOptionGridRow.Market, penBuySell, PriceType.Limit, TimeType.Day, CInt(numVol.Value.GetValueOrDefault()), numPrice.ValueAsPrice, Nothing, OpenClose.None, "", Nothing, Nothing, True)
                oOrderSubmitAction = moOrderTicketSubmit(0)

                moAccountComboController.SelectAccount(GlobalCore.Account)

                SetTicketColor(penBuySell)
                pnlTicket.Enabled = True

                If oOrderSubmitAction.BuySell = BuySell.Buy Then
                    pnlTicket.BackColor = moBidColorBackground
                Else
                    pnlTicket.BackColor = moOfferColorBackground
                End If

                lblMarket.Text = oOrderSubmitAction.Market.Display.Description(True).Replace("&", "&&")
            Else
                DisableTicket()
            End If

            numVol.Focus()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    Private Sub bbSubmit_Click(sender As Object, e As EventArgs) Handles bbSubmit.Click
        SubmitTicket()
    End Sub

    ''' <summary>
    ''' Copies GTC, price, volume and account from the ticket controls into the pending action,
    ''' validates it and submits it. On a failed check, the first validation message is shown as a
    ''' tip. The ticket closes when the result is Submit or when trade confirmations are off; any
    ''' other result leaves it open. With no pending action or a hidden ticket, the ticket is simply
    ''' disabled.
    ''' </summary>
    Private Sub SubmitTicket()
        Try

            Dim moOrderSubmitAction As APIPlus.OrderSubmitAction = Nothing

            If Not moOrderTicketSubmit Is Nothing AndAlso moOrderTicketSubmit.Count > 0 Then
                moOrderSubmitAction = moOrderTicketSubmit(0)
            End If

            If Not moOrderSubmitAction Is Nothing AndAlso pnlTicket.Visible Then
                moOrderSubmitAction.PriceType = PriceType.Limit

                If cbkGTC.Checked Then
                    moOrderSubmitAction.TimeType = TimeType.GoodTillCancel
                Else
                    moOrderSubmitAction.TimeType = TimeType.Day
                End If

                Dim blnValid As Boolean = True
                moOrderSubmitAction.LimitPrice = numPrice.ValueAsPrice
                moOrderSubmitAction.Volume = CInt(numVol.Value.GetValueOrDefault())
                moOrderSubmitAction.Account = GetTicketAccount()


                blnValid = moOrderTicketSubmit.IsValid()

                If blnValid Then
                    Dim enmResult As OrderSendResult

                    enmResult = GlobalCore.SubmitOrder(Me.ParentForm, moOrderTicketSubmit)
                    If enmResult = OrderSendResult.Submit OrElse GlobalCore.Settings.OrderEntrySettings.TradeConfirmations = TradeConfirm.None Then
                        DisableTicket()
                    End If
                Else
                    If moOrderTicketSubmit.FirstMessage Is Nothing = False Then
                        Dialogs.Tip(Me.ParentForm, moOrderTicketSubmit.FirstMessage.Message, 1000)
                    End If
                End If
            Else
                DisableTicket()
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    Private Sub bbCancel_Click(sender As Object, e As EventArgs) Handles bbCancel.Click
        DisableTicket()
    End Sub

    ''' <summary>
    ''' Drops the pending submit and resets the panel to control color, no market text, disabled
    ''' state, None colors and GTC unchecked, then returns focus to the grid.
    ''' </summary>
    Private Sub DisableTicket()
        Try
            'Clear the values
            moOrderTicketSubmit = Nothing
            pnlTicket.BackColor = Color.FromKnownColor(KnownColor.Control)
            lblMarket.Text = ""

            pnlTicket.Enabled = False
            SetTicketColor(BuySell.None)
            cbkGTC.Checked = False

            pgMarkets.Focus()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the account controller over the combo and its search box, preselects the current
    ''' account's item when GlobalCore.AccountItems has one (Nothing otherwise), and starts with the
    ''' ticket disabled.
    ''' </summary>
    Private Sub InitTicket()
        moAccountComboController = New AccountComboController(cboAccount, acctSearch)
        Dim poAccount As Account = GlobalCore.Account
        Dim poAccountItem As AccountItem = Nothing

        If Not poAccount Is Nothing Then
            GlobalCore.AccountItems.TryGetValue(poAccount.AccountID, poAccountItem)
        End If

        moAccountComboController.Init(poAccountItem)
        DisableTicket()
    End Sub

    Private Sub PopulateTicketAccounts()

        If moAccountComboController IsNot Nothing Then
            moAccountComboController.Init()
        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing when the controller has no account or throws; the order validation in
    ''' SubmitTicket then sees a missing account.
    ''' </summary>
    Private Function GetTicketAccount() As Account

        Dim oAccount As Account = Nothing
        Try
            moAccountComboController.TryGetAccount(oAccount)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return oAccount

    End Function

    ''' <summary>
    ''' Selecting all text on focus lets typing replace the whole value.
    ''' </summary>
    Private Sub numvol_GotFocus(sender As Object, e As EventArgs) Handles numVol.GotFocus
        numVol.SelectAll()
    End Sub
    Private Sub numprice_GotFocus(sender As Object, e As EventArgs) Handles numPrice.GotFocus
        numPrice.SelectAll()
    End Sub
#End Region
    ''' <summary>
    ''' Only in keyboard ticket mode: focuses the first visible row when no row is focused, or
    ''' clears the selection when no row is visible.
    ''' </summary>
    Private Sub SelectDefaultRow()
        Try
            If GlobalCore.Settings.OrderTicketSettings.KeyboardTicket Then

                If pgMarkets.Rows.VisibleRows.Count > 0 Then
                    If pgMarkets.FocusedRow Is Nothing Then
                        pgMarkets.FocusFirstRow()
                    End If
                Else
                    ClearSelection()
                End If

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

#Region "RFQ"
    Private Sub pgMarkets_GotFocus(sender As Object, e As EventArgs) Handles pgMarkets.GotFocus
        SetFocus()
    End Sub

    ''' <summary>
    ''' Called on every grid focus. The test reads as Not ((ActiveControl Is pgMarkets) = True), so
    ''' the first branch runs when the grid is not the active control. In that branch, an enabled
    ''' ticket keeps or takes focus on the volume box, and a disabled one sends focus to the grid
    ''' with the default row. When the grid is already active, a default row is set only if more
    ''' than one row is visible and none is focused.
    ''' </summary>
    Public Sub SetFocus()
        Try
            If Not Me.ActiveControl Is pgMarkets = True Then

                If pnlTicket.Enabled Then
                    If TicketInputHasFocus() Then
                        ' Already selected, don't mess with it
                        Exit Sub
                    End If

                    numVol.Focus()
                Else
                    pgMarkets.Focus()
                    SelectDefaultRow()
                End If
            Else
                If pgMarkets.Rows.VisibleRows.Count > 1 AndAlso pgMarkets.FocusedRow Is Nothing Then
                    SelectDefaultRow()
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' True when a ticket editor has focus, including any child control hosted inside the account
    ''' combo. The arrow keys are then left to that editor.
    ''' </summary>
    Private Function TicketInputHasFocus() As Boolean
        Dim ticketInputHasControl As Boolean = Me.ActiveControl IsNot Nothing AndAlso Me.ActiveControl.Parent Is cboAccount

        ' Ignore up and down keys if we have selected these fields
        Return _
                Me.ActiveControl Is numVol OrElse
                Me.ActiveControl Is numPrice OrElse
                Me.ActiveControl Is cboAccount OrElse ticketInputHasControl
    End Function

    Private Sub cboAccount_GotFocus(sender As Object, e As EventArgs)
        cboAccount.DroppedDown = True
    End Sub

    ''' <summary>
    ''' Moves the ticket's values into the full order dialog as a day limit order, whatever the GTC
    ''' box shows, and disables the ticket first so its pending submit is handed off rather than
    ''' kept.
    ''' </summary>
    Private Sub bbTicket_Click(sender As Object, e As EventArgs) Handles bbTicket.Click
        If Not moOrderTicketSubmit Is Nothing AndAlso moOrderTicketSubmit.Count > 0 AndAlso pnlTicket.Visible Then
            Dim poOrderSubmit As APIPlus.OrderSubmit = moOrderTicketSubmit
            Dim poOrderSubmitAction As APIPlus.OrderSubmitAction = poOrderSubmit(0)

            poOrderSubmitAction.PriceType = PriceType.Limit
            poOrderSubmitAction.TimeType = TimeType.Day
            poOrderSubmitAction.LimitPrice = numPrice.ValueAsPrice
            poOrderSubmitAction.Volume = CInt(numVol.Value.GetValueOrDefault())
            poOrderSubmitAction.Account = GetTicketAccount()

            DisableTicket()
            GlobalCore.NewOrderDialog(poOrderSubmit, False)
        End If
    End Sub
#End Region

    ' Used to initialize screen text.
    Protected Sub InitializeScreenText()
        'Set menu text
        Me.mnuTradeMarket.Text = ResourceManager.GetResourceString(Me.GetType(), "Trade Contract")
        Me.mnuChart.Text = ResourceManager.GetResourceString(Me.GetType(), "Chart")
        Me.mnuMarketHistory.Text = ResourceManager.GetResourceString(Me.GetType(), "Market History")

        Me.mnuSendToSolver.Text = ResourceManager.GetResourceString(Me.GetType(), "Send To Solver")
        Me.mnuSaveStrategy.Text = ResourceManager.GetResourceString(Me.GetType(), "Save Strategy")

        Me.mnuCopyDDELink.Text = ResourceManager.GetResourceString(Me.GetType(), "Copy DDE Link")

        Me.bbSubmit.Text = ResourceManager.GetResourceString(Me.GetType(), "Submit")
        Me.bbCancel.Text = ResourceManager.GetResourceString(Me.GetType(), "Cancel")
        Me.bbTicket.Text = ResourceManager.GetResourceString(Me.GetType(), "TKT")
        Me.cbkGTC.Text = ResourceManager.GetResourceString(Me.GetType(), "GTC", ResourceStringFormatType.SingleCap)
        Me.lblTktAccount.Text = ResourceManager.GetResourceString(Me.GetType(), "Acct", ResourceStringFormatType.SingleCap)
        Me.lblTktLimitPrice.Text = ResourceManager.GetResourceString(Me.GetType(), "Limit", ResourceStringFormatType.SingleCap)
        Me.lblTktVolume.Text = ResourceManager.GetResourceString(Me.GetType(), "Vol", ResourceStringFormatType.SingleCap)

        Me.ttTips.SetToolTip(bbSubmit, ResourceManager.GetResourceString(Me.GetType(), "Submit"))
        Me.ttTips.SetToolTip(bbCancel, ResourceManager.GetResourceString(Me.GetType(), "Cancel"))
        Me.ttTips.SetToolTip(bbTicket, ResourceManager.GetResourceString(Me.GetType(), "Order Ticket"))
        Me.ttTips.SetToolTip(Me.numLeftVolume, ResourceManager.GetResourceString(Me.GetType(), "Left Click Volume"))

        tsbProperties.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Properties")

        Me.ttTips.SetToolTip(cboAccount, ResourceManager.GetResourceString(Me.GetType(), "Account"))

        Me.ttTips.SetToolTip(cboAccount, ResourceManager.GetResourceString(Me.GetType(), "Account"))

        tsbDDE.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Copy DDE links to the clipboard")
        tsbDDE.AutoToolTip = True

    End Sub

    ''' <summary>
    ''' Clears both the selection and the focused row, then repaints.
    ''' </summary>
    Public Sub ClearSelection()
        Try
            If Not pgMarkets Is Nothing Then
                pgMarkets.ClearSelection()
                pgMarkets.ClearFocus()
                pgMarkets.Refresh()
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the selected tab's filter pair and re-filters the rows. Tabs without a tag leave the
    ''' current filter unchanged.
    ''' </summary>
    Private Sub TabPicker1_TabSelected(sender As Object, e As DALLEDEX.T4Controls.Controls.TabSelectedEventArgs) Handles TabPicker1.TabSelected

        If Not e.SelectedTab.Tag Is Nothing Then
            Dim filters = CType(e.SelectedTab.Tag, Tuple(Of Integer, StrategyType))

            meStrategyType = filters.Item2
            miExpiryDate = filters.Item1

            pgMarkets.SetRowFilter(Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Pushes a row for every enabled market with a strategy and a delist date after yesterday's
    ''' cutoff, walking the sorted list in reverse between BeginSort and EndSort. Combo markets get
    ''' rows here, but no tab carries the Combo strategy, so the filter always hides them.
    ''' </summary>
    Private Sub DisplayMarkets()
        Try

            pgMarkets.BeginUpdate()

            pgMarkets.BeginSort()
            Try

                Dim oEarliestListDate As Date = GlobalCore.Host.RemoteTime().AddDays(-1)

                For Each oMarket As APIPlus.Market In moMarkets.Sorted.Reverse()
                    If Not oMarket Is Nothing AndAlso oMarket.Enabled AndAlso oMarket.DelistDate > oEarliestListDate Then

                        Select Case oMarket.StrategyType
                            Case StrategyType.None


                            Case Else
                                Dim poGridRow As MarketGridRow = New MarketGridRow(oMarket)
                                pgMarkets.SetRowData(poGridRow.ToArray())

                        End Select
                    End If
                Next

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            Finally
                pgMarkets.EndSort()
                pgMarkets.EndUpdate()
            End Try

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    Private Sub TabPicker1_GotFocus(sender As Object, e As EventArgs) Handles TabPicker1.GotFocus
        pgMarkets.Focus()
    End Sub

    ''' <summary>
    ''' Opens the properties panel below the button, for the grid and both configurations, only when
    ''' the parent form is a frmCore.
    ''' </summary>
    Private Sub tsbProperties_Click(sender As Object, e As EventArgs) Handles tsbProperties.Click
        Dim oFrmCore As frmCore = TryCast(Me.ParentForm, frmCore)

        If Not oFrmCore Is Nothing Then oFrmCore.DisplayProperties(tsTools.PointToScreen(tsbProperties.Bounds.Location), tsbProperties.Bounds.Size, pgMarkets, moDisplayConfig, moColumnConfig)
    End Sub

    ''' <summary>
    ''' A click on a menu item makes that item the split button's default (name, tooltip and image)
    ''' and then runs it. A click on the split button itself runs the current default named in its
    ''' Tag. Copy and the spreadsheet export need a selected tab, whose caption is passed on with
    ''' the board title.
    ''' </summary>
    Private Sub ToolClick(sender As Object, e As EventArgs)
        Try

            If Not TypeOf (sender) Is ToolStripSplitButton Then
                Dim poMItem As APIPlus.ToolStripBetterMenuItem = CType(sender, APIPlus.ToolStripBetterMenuItem)

                tssbTools.Tag = poMItem.Name
                tssbTools.ToolTipText = poMItem.ToolTipText
                tssbTools.AutoToolTip = True

                tssbTools.ImageResource = poMItem.ImageResource
            End If

            Select Case CStr(tssbTools.Tag)
                Case "Print"
                    pgMarkets.PrintDialog(Me.ParentForm, Me.PointToScreen(New Point(tssbTools.Bounds.X, tssbTools.Bounds.Y + tssbTools.Bounds.Height)))

                Case "Copy"
                    If Not Me.TabPicker1.SelectedTab Is Nothing Then
                        GridToClipboard(pgMarkets, Me.ParentForm, ResourceManager.GetResourceString(Me.GetType(), "Option Strategy Board"), Me.TabPicker1.SelectedTab.Caption)
                    End If

                Case "Excel"
                    If Not Me.TabPicker1.SelectedTab Is Nothing Then
                        OpenXMLUtil.GridToExcel(pgMarkets, Me.ParentForm, ResourceManager.GetResourceString(Me.GetType(), "Option Strategy Board"), Me.TabPicker1.SelectedTab.Caption)
                    End If
            End Select
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the header panel, the tool buttons and the order panel (plus its vertical padding) at
    ''' the tab strip's height, writing each height only when it differs.
    ''' </summary>
    Private Sub TabPicker1_SizeChanged(sender As Object, e As EventArgs) Handles TabPicker1.SizeChanged
        If Not pnlHeader.Height = TabPicker1.Height Then
            pnlHeader.Height = TabPicker1.Height
        End If

        If Not pnlOrderControls.Height = TabPicker1.Height + pnlOrderControls.Padding.Top + pnlOrderControls.Padding.Bottom Then
            pnlOrderControls.Height = TabPicker1.Height + pnlOrderControls.Padding.Top + pnlOrderControls.Padding.Bottom
        End If

        If Not tsbProperties.Height = TabPicker1.Height Then
            tsbProperties.Height = TabPicker1.Height
        End If

        If Not tsbDDE.Height = TabPicker1.Height Then
            tsbDDE.Height = TabPicker1.Height
        End If

        If Not tssbTools.Height = TabPicker1.Height Then
            tssbTools.Height = TabPicker1.Height
        End If

        If Not tscbExpired.Height = TabPicker1.Height Then
            tscbExpired.Height = TabPicker1.Height
        End If
    End Sub

    ''' <summary>
    ''' For a strategy market that is neither None nor a combo, whose depth mode is None or Expired
    ''' and whose exchange has UDS set, it calls SubmitUDS. Every other market gets an RFQ order
    ''' with no side, zero volume and no price, submitted at once.
    ''' </summary>
    Private Sub mnuRFQ_Click(sender As Object, e As EventArgs) Handles mnuRFQ.Click
        Try

            Dim poMarket As Market = Nothing

            If Not mnuContext.Tag Is Nothing AndAlso TypeOf mnuContext.Tag Is APIPlus.Market Then

                poMarket = CType(mnuContext.Tag, APIPlus.Market)

            End If

            If Not poMarket Is Nothing Then

                If poMarket.StrategyType <> StrategyType.None AndAlso poMarket.StrategyType <> StrategyType.Combo AndAlso ((poMarket.GetDepth().Mode = MarketMode.None) OrElse (poMarket.GetDepth().Mode = MarketMode.Expired)) AndAlso poMarket.Exchange.UDS Then

                    GlobalCore.SubmitUDS(poMarket, OrderSource.OptionBoard)

                Else

                    Dim oOrderSubmit As APIPlus.OrderSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.OptionBoard, OrderSourceMethod.RFQMenu)
                    oOrderSubmit.Add(GlobalCore.Account, poMarket, BuySell.None, PriceType.RFQ, TimeType.Day, 0, Nothing, Nothing, OpenClose.None, "", Nothing, Nothing, True, 0, "")

                    oOrderSubmit.Submit()

                End If

            End If

            SelectDefaultRow()
        Catch ex As Exception
            Trace.WriteLine("OptionBoardGrid::mnuRFQ_Click Error: " + ex.ToString(), "Error")
        End Try
    End Sub

    ' Happens when the grid is doing a refresh.   Likely due to a filter change.  ct 152927
    Private Sub pgMarkets_CustomFilterRow(sender As Object, e As T4Grid.CustomFilterEventArgs) Handles pgMarkets.CustomFilterRow
        ' Hides a row unless its strategy and expiry both equal the selected tab's pair, and also
        ' hides expired rows while the expired box is unchecked. For a tab (E, S), a row (E, S) in
        ' Open mode is shown, a row (E, T) is hidden, and a row (E, S) in Expired mode shows only
        ' when the box is checked. A failure leaves e.Filtered as the grid supplied it.
        Try

            Dim enumStrategyType As StrategyType = CType(e.Row.RowData(24), StrategyType)
            Dim intExpiry As Integer = CType(e.Row.RowData(4), Integer)
            Dim enumMarketMode As MarketMode = CType(e.Row.RowData(17), MarketMode)

            e.Filtered = Not (enumStrategyType.Equals(meStrategyType) AndAlso intExpiry = miExpiryDate) OrElse (enumMarketMode = MarketMode.Expired AndAlso Not tscbExpired.Checked)
        Catch ex As Exception
            Trace.WriteLine("OptionBoardGrid::pgMarkets_CustomFilterRow Error: " & ex.ToString(), "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Toggling the expired box re-applies the row filter so expired rows appear or disappear at
    ''' once.
    ''' </summary>
    Private Sub tsbExpired_CheckedChanged(sender As Object, e As EventArgs) Handles tscbExpired.CheckedChanged
        pgMarkets.SetRowFilter(Nothing)
    End Sub

#Region "Classes"
    ' A helper class for sort of the tab items in the tab picker.   There are parents which contain
    ' the expiry and the children which have the strategy.
    Private Class OptionBoardTabComparer
        Implements IComparer(Of DALLEDEX.T4Controls.Controls.TabItem)

        ''' <summary>
        ''' Compares the Tuple tags: strategy value first, then strategy name, then expiry. All
        ''' parents share StrategyType.Unknown, so they line up by expiry; the children of one
        ''' parent share an expiry, so they line up by strategy. The result is -1 whenever either
        ''' item or either tag is Nothing.
        ''' </summary>
        Public Function Compare(x As DALLEDEX.T4Controls.Controls.TabItem, y As DALLEDEX.T4Controls.Controls.TabItem) As Integer Implements IComparer(Of DALLEDEX.T4Controls.Controls.TabItem).Compare
            Dim intResult As Integer = -1

            Try
                If Not x Is Nothing AndAlso Not y Is Nothing AndAlso Not x.Tag Is Nothing AndAlso Not y.Tag Is Nothing Then
                    Dim xTag As Tuple(Of Integer, StrategyType) = CType(x.Tag, Tuple(Of Integer, StrategyType))
                    Dim yTag As Tuple(Of Integer, StrategyType) = CType(y.Tag, Tuple(Of Integer, StrategyType))

                    ' Sort by strategy, then expiry
                    intResult = xTag.Item2.CompareTo(yTag.Item2)
                    If intResult = 0 Then
                        intResult = xTag.Item2.ToString().CompareTo(yTag.Item2.ToString)
                    End If
                    If intResult = 0 Then
                        intResult = xTag.Item1.CompareTo(yTag.Item1)
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try

            Return intResult
        End Function
    End Class
#End Region

#Region "Delegates"

    ''' <summary>
    ''' Delegate types used by the two market list handlers to re-post themselves onto the UI
    ''' thread.
    ''' </summary>
    Private Delegate Sub MarketListCompleteDelegate(ByVal poMarketList As DALLEDEX.APIPlus.MarketList)
    Private Delegate Sub NewMarketDetailsDelegate(ByVal poMarket As DALLEDEX.APIPlus.Market)

#End Region

End Class
End Namespace
