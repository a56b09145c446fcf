' Builds an order book grid control: the constructor sets up screen text, grid, tools and ticket,
' then builds a column set for each order view type when GlobalCore is available. The four
' Spreader views get columns only for users in the strategy role. Exchange and contract checkbox
' events and the MBO subscription manager's market updates are wired in the same guarded block.
' Dispose reverses that wiring, disposing the subscription manager and designer components.
Imports T4.T4Automation
Imports DALLEDEX.T4Screen2.Properties
Imports DALLEDEX.T4Screen2.Properties.Config
Imports DALLEDEX.T4Screen2.OrderBook.Config
Imports System.Deployment.Application
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports T4.T4ToolKit
Imports DALLEDEX.T4Spreader
Imports T4.CMEConst.Fix50.OrdType
Imports T4.CMEConst.Fix50
Imports System.ComponentModel
Imports ICSharpCode.TextEditor.Document
Imports DALLEDEX.APIPlus
Imports DALLEDEX.Plugin
Imports T4.Core
Imports T4.T4Message
Imports T4.T4DataTypes
Imports T4.T4JsonUtils.Json
Imports T4.T4JsonUtils
Imports T4.T4OptionsMath
Imports T4.Theme

Namespace OrderBook
    Partial Public Class OrderBookGrid
        Inherits ctlCoreBase
        Implements APIPlus.ISettings

#Region " enums / variables "

        ''' <summary>
        ''' The grid starts on the All view, one of the view types that the constructor builds
        ''' columns for.
        ''' </summary>
        Dim meOrderViewType As OrderBookGrid.OrderViewType = OrderBookGrid.OrderViewType.All

        Dim moGridCellBorder = SystemColors.Control

        Dim mblnFilterFirm As Boolean = False
        Dim mblnFilterExchange As Boolean = False
        Dim mblnFilterChecked As Boolean = False
        Dim mblnTradeFilterChecked As Boolean = False

        Dim mblnGridDataExtraction As Boolean = False


        Private moOrderTagEditor As New DALLEDEX.T4Grid.UserEdit.Editors.ComboBoxEditor

        ''' <summary>
        ''' Field initializers such as this one run before the body of New, so this object exists
        ''' even when GlobalCore is Nothing and no other setup happens.
        ''' </summary>
        Private moDisplayConfig As New DALLEDEX.T4Screen2.Properties.Config.DisplayConfig(Me, True)

        Private moColumnConfig As New DALLEDEX.T4Screen2.OrderBook.Config.ColumnConfig()

#End Region

#Region " Properties "

        ' Variables for handling selected rows
        Private moCheckedRows As New HashSet(Of CheckedRow)

        Dim mblnMBOSubscriptionRequired As Boolean = False

        ''' <summary>
        ''' Created with every instance, but its MBOMarketUpdate event is only handled when the
        ''' constructor's GlobalCore check passes. Dispose releases it.
        ''' </summary>
        Private moMBOSubscriptionManager As New MBOSubscriptionManager()

#End Region

#Region " Startup - Shutdown "

        ''' <summary>
        ''' New
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()

            InitializeComponent()

            ' All setup depends on GlobalCore; without it the control keeps only what
            ' InitializeComponent created.
            Try
                If Not GlobalCore Is Nothing Then
                    Me.SuspendLayout()

                    ' Iterate through the various grid types and create their columns
                    InitializeScreenText()

                    InitGrid()

                    InitTools()
                    InitTicket()

                    ' Each call builds the columns for one view type, all of them once at
                    ' construction.
                    CreateColumns(OrderViewType.All)
                    CreateColumns(OrderViewType.CurrentDayAll)
                    CreateColumns(OrderViewType.Canceled)
                    CreateColumns(OrderViewType.Filled)

                    CreateColumns(OrderViewType.RolloverAndBackofficeFills)
                    CreateColumns(OrderViewType.BackofficeFills)
                    CreateColumns(OrderViewType.CurrentDayFills)
                    CreateColumns(OrderViewType.CurrentDayFillsNoPit)
                    CreateColumns(OrderViewType.Held)

                    CreateColumns(OrderViewType.Rejected)
                    CreateColumns(OrderViewType.Working)
                    CreateColumns(OrderViewType.WorkingGTC)
                    CreateColumns(OrderViewType.WorkingNoGTC)

                    CreateColumns(OrderViewType.WorkingAndHeld)

                    ' The Spreader view types get columns only for users in the strategy role. For
                    ' other users these four views have no columns built.
                    If GlobalCore.Host.UserData.InRoleStrategy Then

                        CreateColumns(OrderViewType.SpreaderAll)
                        CreateColumns(OrderViewType.SpreaderFilled)
                        CreateColumns(OrderViewType.SpreaderWorking)
                        CreateColumns(OrderViewType.SpreaderCancelled)

                    End If

                    CreateColumns(OrderViewType.Shared)

                    ' These handlers are attached inside the GlobalCore check, so a control built
                    ' without GlobalCore never receives these events.
                    AddHandler bcbExchanges.CheckedChanged, AddressOf bcbExchanges_CheckedChanged
                    AddHandler bcbContracts.CheckedChanged, AddressOf bcbContracts_CheckedChanged
                    AddHandler moMBOSubscriptionManager.MBOMarketUpdate, AddressOf MBOMarketUpdate
                End If
            Catch ex As Exception
                ' A failure in any setup step is traced at error level and swallowed. The control
                ' still gets constructed, possibly with only some of its column sets built.
                TraceException(TraceLevel.Error, ex, "", "")
            Finally
                ' Runs even after an exception, so layout is always resumed. False skips forcing
                ' an immediate layout pass.
                Me.ResumeLayout(False)
            End Try
        End Sub

        ''' <summary>
        ''' Dispose
        ''' </summary>
        ''' <param name="disposing"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then

                ' *** Disconnect from events for Core objects
                moOrderbook = Nothing

                ' Setting the manager to Nothing afterwards means a repeated Dispose(True) skips
                ' this block.
                If moMBOSubscriptionManager IsNot Nothing Then
                    RemoveHandler moMBOSubscriptionManager.MBOMarketUpdate, AddressOf MBOMarketUpdate
                    moMBOSubscriptionManager.Dispose()
                    moMBOSubscriptionManager = Nothing
                End If
                ' The toolbar may already be disposed, so its handler is removed only while it is
                ' still live.
                If tssbTools IsNot Nothing AndAlso Not tssbTools.IsDisposed Then
                    RemoveHandler tssbTools.ButtonClick, AddressOf ToolClick
                End If
                ' *** Dispose components container and controls
                If (Not (components) Is Nothing) Then
                    components.Dispose()
                End If
            End If

            ' Dispose of base class
            MyBase.Dispose(disposing)
        End Sub

#End Region

#Region " Filter Exchange Checkboxes "

        Private moFilterExchanges As New Dictionary(Of String, Exchange)
        Private moFilterContracts As New Dictionary(Of String, Contract)

#End Region

#Region " Controls "

        Private WithEvents ttTips As APIPlus.BetterTip

#End Region
    End Class
End Namespace
