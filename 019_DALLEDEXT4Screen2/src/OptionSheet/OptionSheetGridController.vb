Namespace OptionSheet
    Partial Friend Class OptionSheetGridController
        Implements IDisposable

        ''' <summary>
        ''' Event indicating that the market list is complete
        ''' </summary>
        Public Event MarketListComplete As MarketListCompleteEventHandler

        ''' <summary>
        ''' Occures when dynamic data changes.  The dynamic data handler is responsible
        ''' for handling selection of dynamic data to be displayed in the grid.
        ''' </summary>
        Public Event DynamicDataHandlerChanged As DynamicDataHandlerChangedEventHandler

        ''' <summary>
        ''' Occures when an underlying market's depth changes
        ''' </summary>
        Public Event UnderlyingMarketDepthUpdate As UnderlyingMarketDepthUpdateEventHandler

        ''' <summary>
        ''' Occures when an underlying market's session settlement changes
        ''' </summary>
        Public Event UnderlyingMarketSettlement As UnderlyingMarketSettlementEventHandler

        ''' <summary>
        ''' Occures when the centering of the sheet is complete
        ''' </summary>
        Public Event CenterAndBestFitComplete As CenterAndBestFitCompleteEventHandler

        ''' <summary>
        ''' Occurs when the sheet is done having those contents and appearance item
        ''' properties reapplied.
        ''' </summary>
        Public Event DisplayRefreshed As DisplayRefreshedEventHandler

        ''' <summary>
        ''' Occures when the build of the sheet is completed.
        ''' </summary>
        Public Event BuildSheetComplete As BuildSheetCompleteEventHandler

        ''' <summary>
        ''' The grid in which we work
        ''' </summary>
        Private WithEvents moGrid As DALLEDEX.T4Grid.T4Grid

        ''' <summary>
        ''' The Drag-Sort controller
        ''' </summary>
        Private WithEvents moDragSortGridController As DALLEDEX.T4Grid.Controllers.DragSort.DragSortController

        ''' <summary>
        ''' Declared WithEvents, so assigning a new MarketManager moves any Handles-clause handlers
        ''' from the old instance to the new one, and setting it to Nothing stops them.
        ''' </summary>
        Private WithEvents moMarkets As DALLEDEX.APIPlus.MarketManager

        ''' <summary>
        ''' Not declared WithEvents, so no Handles clause can bind to the account's events.
        ''' </summary>
        Private moAccount As DALLEDEX.APIPlus.Account

        ''' <summary>
        ''' A Windows Forms timer raises Tick on the UI thread's message loop, so its handler can
        ''' touch the grid without marshalling, and ticks stop while that thread is blocked.
        ''' </summary>
        Private WithEvents moCheckTimer As System.Windows.Forms.Timer

        'Prevents multiple calls to Dispose

        Private moDynamicDataHandler As DynamicDataHandler
        Private meLayout As modOptions.OptionSheetLayoutType

        Private moContractExpiry As DALLEDEX.APIPlus.ContractExpiry

        ''' <summary>
        ''' Nullable so that no recorded zoom or margin value can be told apart from a recorded
        ''' zero.
        ''' </summary>
        Private mdblLastZoom As Double?
        Private mintLastMargins As Integer?

        Private mMouseDownHitInfo As SheetHitInfo

    End Class

End Namespace
