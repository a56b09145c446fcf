' Builds the option board's grid screen: the constructor configures the toolbar, tab picker and
' icons, then runs InitGrid, InitTools, InitTicket and CreateColumns in that order. CreateColumns
' registers every column under the "Options" grid layout, which SetView later selects, hands to
' the column config and sorts by strike. Dispose reverses the wiring by detaching market handlers
' from each grid row and from the underlying future market before releasing components. The
' ISettings properties read from the loaded contract and fall back to the stored IDs when no
' contract is set.
#Region " Imports "

Option Explicit On

Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Spreader
Imports T4.Properties
Imports System.ComponentModel
Imports DALLEDEX.T4Spreader.Serialisation
Imports System.Drawing

#End Region


Namespace OptionBoard2

Partial Public Class OptionBoardGrid2
	Inherits ctlCoreBase
	Implements DALLEDEX.APIPlus.ISettings

#Region " Variables "

	'Required by the Windows Form Designer

	Private mbIsDisposing As Boolean = False

	''' <summary>
	''' Bid, offer and trade each get a strong foreground colour paired with a lighter background
	''' colour.
	''' </summary>
	Private moBidColor As Color = Color.FromArgb( 96, 96, 255 )
	Private moBidColorBackground As Color = Color.LightBlue
	Private moOfferColor As Color = Color.FromArgb( 255, 96, 96 )
	Private moOfferColorBackground As Color = Color.LightPink
	Private moTradeColor As Color = Color.FromArgb( 96, 128, 96 )
	Private moTradeColorBackground As Color = System.Drawing.Color.DarkSeaGreen

	''' <summary>
	''' The calls side uses a lighter grey (240) than the puts side (190), so the two halves of the
	''' board are shaded differently.
	''' </summary>
	Private moCallsBackground As Color = Color.FromArgb( 240, 240, 240 )
	Private moPutsBackground As Color = Color.FromArgb( 190, 190, 190 )
	Private moCallsForecolor As Color = Color.SaddleBrown
	Private moPutsForecolor As Color = Color.DarkGreen


	Private miRestoreExpiry As Integer = 0
	Private msTopStrike As String = ""
	Private mhashGridRows As New Hashtable

	Dim mbUpdatingTabs As Boolean = False

	Private mbInitialScrollToComplete As Boolean = False

#End Region

#Region " Constructor "

	''' <summary>
	''' Create a new OptionBoardSimple.
	''' </summary>
	Public Sub New()
		' In VB the field initialisers, including moDisplayConfig and moColumnConfig, run right
		' after this base call and before InitializeComponent.
		MyBase.New()

		InitializeComponent()

		' Layout stays suspended for the whole setup. ResumeLayout sits outside the Try, so layout
		' resumes even when a step throws.
		Me.SuspendLayout()

		' Any exception is traced and swallowed, so the control is still created. Steps after the
		' failing one are skipped, which can leave the board partly configured.
		Try
			tsTools.ShowItemToolTips = False
			pgMarkets.Visible = True
			' Filling the client area and bringing the grid to the front puts it above any sibling
			' controls docked in the same container.
			pgMarkets.Dock = System.Windows.Forms.DockStyle.Fill
			pgMarkets.BringToFront()

			tsbProperties.ImageResource = PngResource.blue_gear_pad
			' new icon for properties

			TabPicker1.ClearTabs()
			' The comparer decides tab order from here on, so tabs added later are placed by it
			' rather than by insertion order.
			TabPicker1.AutoSizeMinWidth = 55
			TabPicker1.SortUsing(New OptionBoardTabComparer)

			tsbDDE.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.ImageAndText
			tsbDDE.ImageResource = PngResource.DDE_store
			' Strings are looked up by this control's type, with the English text acting as the
			' resource key.
			tsbDDE.ToolTipText = ResourceManager.GetResourceString( Me.GetType, "Copy DDE links for this optionboard" )
			tsbDDE.Text = ResourceManager.GetResourceString( Me.GetType, "DDE" )
			tsbDDE.AutoToolTip = True

			acctSearch.Text = ""
			acctSearch.ImageResource = PngResource.person_rounded_blue
			acctSearch.DynamicImageMode = DynamicImageMode.Brightness
			acctSearch.ScaleMode = DALLEDEX.APIPlus.ImageScaleMode.FitToItemBounds

			' Screen text is set before the grid is initialised, and CreateColumns runs after
			' InitGrid because it adds columns to pgMarkets.
			InitializeScreenText()

			Me.InitGrid()
			Me.InitTools()
			Me.InitTicket()
			' The "Options" layout built here is the one SetView later selects and sorts.
			Me.CreateColumns()


			mobSummary.Clear()

			' The window menus are built with moContract as it stands at this point in
			' construction.
			wsbNew.ShowWindowMenus(ClientWindows.AllOptionWindows, Me.moContract, Nothing)

			wsbNew.DefaultWindowMenu = T4ClientWindow.OptionHistory

			' Set off white renderer to context strip and also tool strip checkbutton
			mnuContext.Renderer = DALLEDEX.APIPlus.StandardRenderer.DefaultRenderer()

			' DONT fly with this!  Must always show context menu like a normal right click
			' otherwise users will get confused by eitehr having to learn 2 right click behaviours
			' or keep guessing which behaviour their about to get
			mnuContext.ShowCheckMargin = False
			mnuContext.ShowImageMargin = False

			'''' until all icons have been updated ...
			tsbProperties.ImageResource = PngResource.blue_gear_pad
			' These repeat the icon settings made earlier in the constructor. These later
			' assignments are the values that remain.
			acctSearch.ImageResource = PngResource.person_rounded_blue
			acctSearch.DynamicImageMode = DynamicImageMode.Brightness
			tsbDDE.ImageResource = PngResource.DDE_store


		Catch ex As Exception
			' The empty strings are passed as the two extra trace arguments. The exception is only
			' logged and is not rethrown.
			modTrace.TraceException(DALLEDEX.APIPlus.TraceLevel.Error, ex, "", "")
		End Try

		' False restores layout without forcing an immediate layout pass.
		Me.ResumeLayout( False )

	End Sub

#End Region

	'Control overrides dispose to clean up the component list.
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		' Managed cleanup runs only when disposing is True. The mbIsDisposing flag makes a
		' repeated Dispose skip straight to the base call.
		If disposing Then
			If Not mbIsDisposing Then
				mbIsDisposing = True

				' Clear all calls in the grid to remove market event handlers. 
				If Not pgMarkets Is Nothing Then
					If Not pgMarkets.Rows Is Nothing Then
						If pgMarkets.Rows.Count > 0 Then
							Dim GridRow As GridRow
							Dim CallGridRow As OptionGridRow2
							' The object at index 1 of each row is treated as the row's
							' OptionGridRow2. Its MarketUpdate handler is removed before Dispose
							' so market events stop reaching this board.
							For Each GridRow In pgMarkets.Rows
								CallGridRow = GridRow(1)
								RemoveHandler CallGridRow.MarketUpdate, AddressOf Me.OnMarketUpdate
								CallGridRow.Dispose()
							Next
						End If
					End If
				End If

				' The three event handlers are detached first. The depth subscription is then
				' changed to DepthLevels.None, and the reference is cleared so this block runs
				' only once.
				If moUnderlyingFutureMarket Is Nothing = False Then
					With moUnderlyingFutureMarket
						RemoveHandler .MarketDepthUpdate, AddressOf moUnderlyingFutureMarket_MarketDepthUpdate
						RemoveHandler .MarketCheckSubscription, AddressOf moUnderlyingFutureMarket_MarketCheckSubscription
						RemoveHandler .MarketDetails, AddressOf moUnderlyingFutureMarket_MarketDetails
						.DepthSubscribe( _
							DALLEDEX.DepthBuffer.MarketEvents, _
							DALLEDEX.DepthLevels.None)
					End With
					moUnderlyingFutureMarket = Nothing
				End If

				' The ButtonClick handler is removed only while the split button is still
				' undisposed.
				If Not tssbTools Is Nothing Then
					If Not tssbTools.IsDisposed Then
						RemoveHandler tssbTools.ButtonClick, AddressOf ToolClick
					End If
				End If

				' The account combo controller is disposed and cleared, so a later check against
				' Nothing skips it.
				If Not moAccountComboController Is Nothing Then
					moAccountComboController.Dispose()
					moAccountComboController = Nothing
				End If

				' Designer components are released last, after every handler above has been
				' detached.
				If Not components Is Nothing Then
					components.Dispose()
				End If
			End If
		End If
		' The base Dispose runs on every call, including repeated calls and calls with disposing
		' set to False.
		MyBase.Dispose(disposing)

	End Sub

	''' <summary>
	''' Only the base theme handling takes effect, because the Try block below is empty.
	''' </summary>
	Protected Overrides Sub OnThemeChanged(ByVal sendsender As System.Object, ByVal e As System.EventArgs)
		MyBase.OnThemeChanged(sendsender, e)

		If Not Me.Disposing Then
			Try
			Catch ex As Exception
				modTrace.TraceException(DALLEDEX.APIPlus.TraceLevel.Error, ex, "", "")
			End Try
		End If
	End Sub

	#Region " ISettings Implementation "

	' Used for ISettings

	Public ReadOnly Property ExchangeID() As String

		Get
			' With no contract loaded, this returns the stored msExchangeID instead of reading a
			' contract.
			If moContract Is Nothing = True Then Return msExchangeID
			Return moContract.ExchangeID
		End Get
	End Property


	Public ReadOnly Property ContractID() As String

		Get
			' The fallback is msContractID, used in the same way as for ExchangeID.
			If moContract Is Nothing = True Then Return msContractID
			Return moContract.ContractID
		End Get
	End Property

	Public ReadOnly Property Description() As String
		Get
			' With no contract, this returns the contract ID rather than a description. With a
			' contract, it returns Display.Description(True).
			If moContract Is Nothing = True Then Return msContractID
			Return moContract.Display.Description(True)
		End Get
	End Property

	''' <summary>
	''' The getter parses the text box, so "25" returns 25, while empty or non-numeric text makes
	''' CInt throw. The setter writes the integer through an implicit conversion to string.
	''' </summary>
	Public Property LeftVolume As Integer
		Get
			Return CInt( numLeftVolume.Text )
		End Get
		Set( ByVal iNew As Integer )
			numLeftVolume.Text = iNew
		End Set
	End Property

	''' <summary>
	''' Built during field initialisation with Me, False and an empty string array, so it exists
	''' before the constructor body runs.
	''' </summary>
	Private moDisplayConfig As New DALLEDEX.T4Screen2.Properties.Config.DisplayConfig(Me, False, New String() {})
	''' <summary>
	''' It receives the "Options" layout's columns each time SetView runs.
	''' </summary>
	Private moColumnConfig As New DALLEDEX.T4Screen2.OptionBoard2.Config.ColumnConfig

	#End Region

	#Region " Methods & Functions "

	''' <summary>
	''' Selects the "Options" layout, passes its columns to moColumnConfig, and applies a default
	''' strike sort. Drawing is paused with BeginUpdate for the whole step.
	''' </summary>
	Private Sub SetView()

		Me.SuspendLayout()

		' Disable layout and drawing temporarily
		pgMarkets.BeginUpdate()
		Try

			pgMarkets.SetGridLayout( "Options" )
			moColumnConfig.SetLayoutColumns(pgMarkets.SelectedGridLayout.Columns)

			' The default sort is applied only when the layout has no sorted columns, so an
			' existing sort is kept.
			If Not pgMarkets.SelectedGridLayout Is Nothing Then
				If pgMarkets.SelectedGridLayout.SortedColumns.Count = 0 Then
					' The column is found by its key, the enum name from ToString, which is the
					' same key CreateColumns used.
					Dim oColumn As PerfGridColumn = pgMarkets.SelectedGridLayout.Columns.Item( OptionGridRow2.ColumnDataIndex.StrikeValue.ToString )
					' If no strike column exists under that key, the grid is left unsorted.
					If oColumn Is Nothing = False Then
						pgMarkets.SortColumn( oColumn, SortDirection.Ascending, False )
					End If
				End If
			End If

		Catch ex As Exception
			modTrace.TraceException(DALLEDEX.APIPlus.TraceLevel.Error, ex, "", "")
		Finally
			' Re-enable drawing
			pgMarkets.EndUpdate()
			' Finally ensures EndUpdate and ResumeLayout run even when selecting the layout or
			' sorting throws.
			Me.ResumeLayout()
		End Try

	End Sub

	''' <summary>
	''' Each column is keyed by its ColumnDataIndex name and carries a distinct number: 2 to 10 for
	''' shared columns, 11 to 29 for calls and 30 to 48 for puts. The last argument labels the group
	''' as Call, Put or empty for shared columns.
	''' </summary>
	Private Sub CreateColumns()

		Dim gc As GridColumn = Nothing

		Try

			' These localised labels are the group names for the call and put columns. Their
			' variable names say buy and sell, but the texts are "Call" and "Put".
			Dim sBuyText As String = ResourceManager.GetResourceString(Me.GetType, "Call")
			Dim sSellText As String = ResourceManager.GetResourceString(Me.GetType, "Put")

			' This is the only column keyed by a literal name rather than an enum value. vbCrLf
			' splits its header over two lines, and it is the only column added with True as the
			' tenth argument.
			gc = pgMarkets.AddColumn("Options", "WordWrap", 2, "Word" & vbCrLf & "Wrap", False, TextAlignment.MiddleCenter, FormatType.Text, "", 80, True, False, "", Nothing, "")
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.Currency.ToString, 5, ResourceManager.GetResourceString(Me.GetType, "Currency"), False, TextAlignment.MiddleCenter, FormatType.Text, "", 80, False, False, "", Nothing, "")
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.ExpiryDate.ToString, 6, ResourceManager.GetResourceString(Me.GetType, "Expiry Date"), False, TextAlignment.MiddleCenter, FormatType.Text, "", 90, False, False, "", Nothing, "")
			gc.UserSortable = False

			' The market mode columns are the narrowest, at 14 pixels wide.
			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.CallMarketMode.ToString, 23, ResourceManager.GetResourceString(Me.GetType, "Market Mode"), True, TextAlignment.MiddleCenter, FormatType.Text, "", 14, False, False, "", Nothing, sBuyText)
			gc.UserSortable = False

			' A non-empty twelfth argument gives the column a tooltip. Here it repeats the header,
			' while the bid and offer columns use longer click hints.
			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.CallOpenInterest.ToString, 26, ResourceManager.GetResourceString(Me.GetType, "Open Interest"), True, TextAlignment.MiddleRight, FormatType.NoCommas, "", 74, False, False, ResourceManager.GetResourceString(Me.GetType, "Open Interest"), Nothing, sBuyText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.CallNetChange.ToString, 21, ResourceManager.GetResourceString(Me.GetType, "Net Change"), False, TextAlignment.MiddleRight, FormatType.Text, "", 64, False, False, "", Nothing, sBuyText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.CallLastTradePrice.ToString, 19, ResourceManager.GetResourceString(Me.GetType, "Last Trade Price"), True, TextAlignment.MiddleRight, FormatType.Text, "", 56, False, False, "", Nothing, sBuyText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.CallBestBidPrice.ToString, 15, ResourceManager.GetResourceString(Me.GetType, "Bid Price"), True, TextAlignment.MiddleRight, FormatType.NoCommas, "", 60, False, False, ResourceManager.GetResourceString(Me.GetType, "Best Bid Price (Click To Join Bid)"), Nothing, sBuyText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.CallBestOfferPrice.ToString, 17, ResourceManager.GetResourceString(Me.GetType, "Offer Price"), True, TextAlignment.MiddleRight, FormatType.NoCommas, "", 60, False, False, ResourceManager.GetResourceString(Me.GetType, "Best Offer Price (Click To Join Offer)"), Nothing, sBuyText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.CallBestBidVolume.ToString, 16, ResourceManager.GetResourceString(Me.GetType, "Bid Vol"), False, TextAlignment.MiddleRight, FormatType.NoCommas, "", 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Best Bid Volume (Click To Hit Bid)"), Nothing, sBuyText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.CallBestOfferVolume.ToString, 18, ResourceManager.GetResourceString(Me.GetType, "Offer Vol"), False, TextAlignment.MiddleRight, FormatType.NoCommas, "", 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Best Offer Volume (Click To Hit Offer)"), Nothing, sBuyText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.CallRange.ToString, 14, ResourceManager.GetResourceString(Me.GetType, "Range"), False, TextAlignment.MiddleCenter, FormatType.Text, "", 40, False, False, "", Nothing, sBuyText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.CallLastTradeVolume.ToString, 22, ResourceManager.GetResourceString(Me.GetType, "Last Trade Vol"), False, TextAlignment.MiddleRight, FormatType.Text, "", 40, False, False, "", Nothing, sBuyText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.CallLastSettlement.ToString, 24, ResourceManager.GetResourceString(Me.GetType, "Settlement"), False, TextAlignment.MiddleRight, FormatType.NoCommas, "", 90, False, False, "", Nothing, sBuyText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.CallOpen.ToString, 11, ResourceManager.GetResourceString(Me.GetType, "Open"), False, TextAlignment.MiddleRight, FormatType.NoCommas, "", 60, False, False, "", Nothing, sBuyText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.CallHigh.ToString, 12, ResourceManager.GetResourceString(Me.GetType, "High"), False, TextAlignment.MiddleRight, FormatType.NoCommas, "", 60, False, False, "", Nothing, sBuyText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.CallLow.ToString, 13, ResourceManager.GetResourceString(Me.GetType, "Low"), False, TextAlignment.MiddleRight, FormatType.NoCommas, "", 60, False, False, "", Nothing, sBuyText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.CallTotalTradedVolume.ToString, 20, ResourceManager.GetResourceString(Me.GetType, "Total Traded"), False, TextAlignment.MiddleRight, FormatType.Text, "", 70, False, False, "", Nothing, sBuyText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.CallLastTradingDate.ToString, 25, ResourceManager.GetResourceString(Me.GetType, "Last Trading Date"), False, TextAlignment.MiddleCenter, FormatType.ShortDate, "", 100, False, False, "", Nothing, sBuyText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.CallClearedVolume.ToString, 27, ResourceManager.GetResourceString(Me.GetType, "Cleared Volume"), False, TextAlignment.MiddleRight, FormatType.NoCommas, "", 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Cleared volume (Previous day official TTV)"), Nothing, sBuyText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.CallNetChangePercent.ToString, 28, ResourceManager.GetResourceString(Me.GetType, "Net Change Percent"), False, TextAlignment.MiddleRight, FormatType.Text, "", 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Net Change Percent"), Nothing, sBuyText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.CallMarketID.ToString, 29, ResourceManager.GetResourceString(Me.GetType, "Market ID"), False, TextAlignment.MiddleCenter, FormatType.Text, "", 90, False, False, "", Nothing, sBuyText)
			gc.UserSortable = False

			' Strike is the only column that aligns both its cells and its header to the left and
			' lets the user sort it. SetView sorts by this column when no sort is set.
			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.StrikeValue.ToString, 3, ResourceManager.GetResourceString(Me.GetType, "Strike"), True, TextAlignment.MiddleLeft, FormatType.Text, "", 70, False, False, "", Nothing, "")
			gc.HeaderStyle.TextAlignment = TextAlignment.MiddleLeft
			gc.UserSortable = True

			' Strike Cash is the other user-sortable column. All remaining columns are locked
			' against user sorting.
			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.StrikeCash.ToString, 4, ResourceManager.GetResourceString(Me.GetType, "Strike Cash"), False, TextAlignment.MiddleLeft, FormatType.Text, "", 70, False, False, "", Nothing, "")
			gc.HeaderStyle.TextAlignment = TextAlignment.MiddleLeft
			gc.UserSortable = True

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.ExchangeID.ToString, 7, ResourceManager.GetResourceString(Me.GetType, "Exchange ID"), False, TextAlignment.MiddleCenter, FormatType.Text, "", 90, False, False, "", Nothing, "")
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.ContractID.ToString, 8, ResourceManager.GetResourceString(Me.GetType, "Contract ID"), False, TextAlignment.MiddleCenter, FormatType.Text, "", 90, False, False, "", Nothing, "")
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.DaysRemaining.ToString, 9, ResourceManager.GetResourceString(Me.GetType, "Days Remaining"), False, TextAlignment.MiddleCenter, FormatType.Text, "", 60, False, False, "", Nothing, "")
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.LastTradingDate.ToString, 10, ResourceManager.GetResourceString(Me.GetType, "Last Trading Date"), False, TextAlignment.MiddleCenter, FormatType.ShortDate, "", 90, False, False, "", Nothing, "")
			gc.UserSortable = False

			' Each put column's number is its call counterpart's plus 19. For example, CallOpen 11
			' becomes PutOpen 30, and CallMarketID 29 becomes PutMarketID 48.
			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.PutLastTradePrice.ToString, 38, ResourceManager.GetResourceString(Me.GetType, "Last Trade Price"), True, TextAlignment.MiddleRight, FormatType.Text, "", 56, False, False, "", Nothing, sSellText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.PutBestBidPrice.ToString, 34, ResourceManager.GetResourceString(Me.GetType, "Bid Price"), True, TextAlignment.MiddleRight, FormatType.NoCommas, "", 60, False, False, ResourceManager.GetResourceString(Me.GetType, "Best Bid Price (Click To Join Bid)"), Nothing, sSellText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.PutBestOfferPrice.ToString, 36, ResourceManager.GetResourceString(Me.GetType, "Offer Price"), True, TextAlignment.MiddleRight, FormatType.NoCommas, "", 60, False, False, ResourceManager.GetResourceString(Me.GetType, "Best Offer Price (Click To Join Offer)"), Nothing, sSellText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.PutOpenInterest.ToString, 45, ResourceManager.GetResourceString(Me.GetType, "Open Interest"), True, TextAlignment.MiddleRight, FormatType.NoCommas, "", 74, False, False, ResourceManager.GetResourceString(Me.GetType, "Open Interest"), Nothing, sSellText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.PutNetChange.ToString, 40, ResourceManager.GetResourceString(Me.GetType, "Net Change"), False, TextAlignment.MiddleRight, FormatType.Text, "", 64, False, False, "", Nothing, sSellText)
			gc.UserSortable = False

			' The put market mode column appears further along this sequence than its call
			' counterpart did.
			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.PutMarketMode.ToString, 42, ResourceManager.GetResourceString(Me.GetType, "Market Mode"), True, TextAlignment.MiddleCenter, FormatType.Text, "", 14, False, False, "", Nothing, sSellText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.PutBestBidVolume.ToString, 35, ResourceManager.GetResourceString(Me.GetType, "Bid Vol"), False, TextAlignment.MiddleRight, FormatType.NoCommas, "", 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Best Bid Volume (Click To Hit Bid)"), Nothing, sSellText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.PutBestOfferVolume.ToString, 37, ResourceManager.GetResourceString(Me.GetType, "Offer Vol"), False, TextAlignment.MiddleRight, FormatType.NoCommas, "", 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Best Offer Volume (Click To Hit Offer)"), Nothing, sSellText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.PutRange.ToString, 33, ResourceManager.GetResourceString(Me.GetType, "Range"), False, TextAlignment.MiddleCenter, FormatType.Text, "", 40, False, False, "", Nothing, sSellText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.PutLastTradeVolume.ToString, 41, ResourceManager.GetResourceString(Me.GetType, "Last Trade Vol"), False, TextAlignment.MiddleRight, FormatType.Text, "", 40, False, False, "", Nothing, sSellText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.PutLastSettlement.ToString, 43, ResourceManager.GetResourceString(Me.GetType, "Settlement"), False, TextAlignment.MiddleRight, FormatType.NoCommas, "", 90, False, False, "", Nothing, sSellText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.PutOpen.ToString, 30, ResourceManager.GetResourceString(Me.GetType, "Open"), False, TextAlignment.MiddleRight, FormatType.NoCommas, "", 60, False, False, "", Nothing, sSellText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.PutHigh.ToString, 31, ResourceManager.GetResourceString(Me.GetType, "High"), False, TextAlignment.MiddleRight, FormatType.NoCommas, "", 60, False, False, "", Nothing, sSellText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.PutLow.ToString, 32, ResourceManager.GetResourceString(Me.GetType, "Low"), False, TextAlignment.MiddleRight, FormatType.NoCommas, "", 60, False, False, "", Nothing, sSellText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.PutTotalTradedVolume.ToString, 39, ResourceManager.GetResourceString(Me.GetType, "Total Traded"), False, TextAlignment.MiddleRight, FormatType.Text, "", 70, False, False, "", Nothing, sSellText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.PutLastTradingDate.ToString, 44, ResourceManager.GetResourceString(Me.GetType, "Last Trading Date"), False, TextAlignment.MiddleCenter, FormatType.ShortDate, "", 100, False, False, "", Nothing, sSellText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.PutClearedVolume.ToString, 46, ResourceManager.GetResourceString(Me.GetType, "Cleared Volume"), False, TextAlignment.MiddleRight, FormatType.NoCommas, "", 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Cleared volume (Previous day official TTV)"), Nothing, sSellText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.PutNetChangePercent.ToString, 47, ResourceManager.GetResourceString(Me.GetType, "Net Change Percent"), False, TextAlignment.MiddleRight, FormatType.Text, "", 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Net Change Percent"), Nothing, sSellText)
			gc.UserSortable = False

			gc = pgMarkets.AddColumn("Options", OptionGridRow2.ColumnDataIndex.PutMarketID.ToString, 48, ResourceManager.GetResourceString(Me.GetType, "Market ID"), False, TextAlignment.MiddleCenter, FormatType.Text, "", 90, False, False, "", Nothing, sSellText)
			gc.UserSortable = False

		Catch ex As Exception
			' A failure partway through leaves the columns already added in place and the later
			' ones missing, because the exception is only traced.
			modTrace.TraceException(DALLEDEX.APIPlus.TraceLevel.Error, ex, "", "")

		End Try

	End Sub

#End Region


End Class
End Namespace
