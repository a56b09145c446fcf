' Implements an account board control that combines a stacked account grid with a secondary
' performance grid, search and tab panels, and account and position context menus. The constructor
' first builds the designer controls, then sets up screen text, performance monitoring and the
' grid, and only then runs general initialization. Everything after InitializeComponent is wrapped
' so that errors are traced rather than thrown. Disposal releases the data adapter, a tool button
' handler and the drawing objects this control creates for itself.
Imports System.ComponentModel
Imports DALLEDEX.APIPlus
Imports T4.Definitions
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.Performance
Imports DALLEDEX.T4Screen2.Properties.Config


Namespace AccountBoard
Partial Public Class AccountBoardGrid2
    Inherits ctlCoreBase
    Implements IConfigHost, ISettings

#Region " Designer Fields "

    'Required by the Component Designer
    Private components As IContainer

    Friend WithEvents picFocus As PictureBox
    Friend WithEvents pnlHeader As Panel
    Friend WithEvents pnlSearch As Panel
    Friend WithEvents txtSearch As TextBox
    Friend WithEvents lblSearch As BetterLabel2
    Friend WithEvents bcbCase As BetterCheckboxButton2
    Friend WithEvents mnuAcctSwitchAccount As ToolStripBetterMenuItem
    Friend WithEvents mnuAcctShowOrders As ToolStripBetterMenuItem
    Friend WithEvents ttTips As BetterTip
    Friend WithEvents pnlSearchMiddle As Panel
    Friend WithEvents lblSearchStatus As BetterLabel2
    Friend WithEvents mnuAcctAccountReport As ToolStripBetterMenuItem
    Friend WithEvents mnuAcctAnalyzer As ToolStripBetterMenuItem
    Friend WithEvents mnuAcctActivity As ToolStripBetterMenuItem
    Friend WithEvents mnuAcctDDESeperator As ToolStripSeparator
    Friend WithEvents mnuAcctCopyDDERTDLink As ToolStripBetterMenuItem
    ''' <summary>
    ''' pgAccounts and gridGridPerf are paired in the constructor, where gridGridPerf displays the
    ''' performance monitor that belongs to pgAccounts.
    ''' </summary>
    Friend WithEvents pgAccounts As StackedPerfGrid
    Friend WithEvents ddTabs As DropDownTabStrip2
    Friend WithEvents ddcbFirms As DropDownCheckBox
    Friend WithEvents pnlTabs As Panel
    Friend WithEvents tsTools As ToolStripEX
    Friend WithEvents tsbProperties As ToolStripBetterButton
    Friend WithEvents tssbTools As ToolStripBetterSplitButton
    Friend WithEvents mnuAcctQuoteBoardFromPositions As ToolStripBetterMenuItem
    Friend WithEvents mnuPosContext As ContextMenuStrip
    Friend WithEvents mnuPosAccountContract As ToolStripBetterMenuItem
    Friend WithEvents mnuPosCopyDDELink As ToolStripBetterMenuItem
    Friend WithEvents mnuPosContract As ToolStripBetterMenuItem
    Friend WithEvents mnuPosChart As ToolStripBetterMenuItem
    Friend WithEvents cmnuAcctDDESeperator As ToolStripBetterMenuItem
    Friend WithEvents cmnuAcctCopyDDELink As ToolStripBetterMenuItem
    Friend WithEvents mnuAcctContext As ContextMenuStrip
    Friend WithEvents mnuPosDDESeperator As ToolStripSeparator
    Friend WithEvents tsbSearch As ToolStripBetterButton
    Friend WithEvents tsbFavorites As ToolStripBetterButton
    Friend WithEvents bbClearSearch As BetterButton2
    Friend WithEvents mnuAcctShowFills As ToolStripBetterMenuItem
    Friend WithEvents mnuPosExtreamsReport As ToolStripBetterMenuItem
    Friend WithEvents mnuPosResetExtremes As ToolStripBetterMenuItem
    Friend WithEvents mnuPosExtreamsSeperator As ToolStripSeparator
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents gridGridPerf As DALLEDEX.T4Grid.T4Grid
    Friend WithEvents bldlFirm As BetterLeftDocLabel
    Friend WithEvents mnuExpandAll As ToolStripBetterMenuItem
    Friend WithEvents mnuCollapseAll As ToolStripBetterMenuItem
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents tsbDDERTD As ToolStripBetterButton

#End Region

#Region " API Code "

    Public Event ViewDescription As ViewDescriptionEventHandler

    ''' <summary>
    ''' Owned by this control: Dispose disposes it and sets it to Nothing, so code that runs after
    ''' disposal must expect Nothing here.
    ''' </summary>
    Private moGridAdapter As AccountBoardGridDataAdapter

    ''' <summary>
    ''' Starts on the All view type until something changes it.
    ''' </summary>
    Private meAccountViewType As AccountViewType = definitions.AccountViewType.All
    Private mstrFirm As String

    Private mblnFilterFirm As Boolean = False

    Private moSelectedAccount As Account
    Private moSelectedMarket As Market

    Private moGoodColor As Color = Color.Green
    Private moThresholdColor As Color = Color.Gold
    Private moBadColor As Color = Color.Red

    ''' <summary>
    ''' These brushes copy the colour values when the instance is created, because Color is a
    ''' structure, so later changes to the colour fields do not recolour them.
    ''' </summary>
    Private moGoodBrush As New SolidBrush(moGoodColor)
    Private moThresholdBrush As New SolidBrush(moThresholdColor)
    Private moBadBrush As New SolidBrush(moBadColor)
    ''' <summary>
    ''' One-pixel mid-gray pen, created per instance and released in Dispose.
    ''' </summary>
    Private moRiskRegionPen As New Pen(Color.FromArgb(128, 128, 128), 1)

    Private msMouseAccountID As String = ""
    Private msMouseMarketID As String = ""
    Private msMouseColumn As String = ""

    Private moDisplayConfig As New DisplayConfig(Me, True)

    '***** Performance Monitor *****
    Private moPerfMonitorGridController As PerformanceMonitorGridController

    ' Best Fit columns
    Private moBestFitController As MenuControllerBestFitColumns
    Private moBestFitController2 As MenuControllerBestFitColumns
    Private mstrLoadedExpandedRows As String

    ' Added for test timing..
    Dim moGridPT As New PerformanceTimer
    Dim moGridPT2 As New PerformanceTimer

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Any exception from the initialization steps below is traced at Error level and
        ' swallowed, so the constructor still returns, but the control may be only partly set up.
        Try

            'Init Text
            InitializeScreenText()

            If Not Me.DesignMode Then

                ' The controller feeds the secondary grid from the main grid's performance
                ' monitor. Tracking starts off and Panel2 starts collapsed, so that grid begins
                ' hidden and idle.
                Me.moPerfMonitorGridController = New PerformanceMonitorGridController(Me.gridGridPerf, Me.pgAccounts.PerformanceMonitor)
                Me.pgAccounts.TrackPerformance = False
                Me.SplitContainer1.Panel2Collapsed = True

            End If

            ' These calls sit outside the DesignMode check, so they also run in the designer.
            Me.InitGrid()
            Me.Init()
            ' Add any initialization after the InitializeComponent() call.
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Set only when disposing is True, so other members of this control can tell that managed
    ''' teardown has begun.
    ''' </summary>
    Private mblnDisposed As Boolean = False
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            mblnDisposed = True

            If moGridAdapter IsNot Nothing Then
                moGridAdapter.Dispose()
                moGridAdapter = Nothing
            End If
            ' The handler is removed only while the split button still exists and is not already
            ' disposed, which avoids touching a dead control.
            If tssbTools IsNot Nothing AndAlso Not tssbTools.IsDisposed Then
                RemoveHandler tssbTools.ButtonClick, AddressOf ToolClick
            End If

            ' The pen and these brushes are GDI objects created per instance by field
            ' initializers, so each control must release its own.
            moGoodBrush.Dispose()
            moThresholdBrush.Dispose()
            moBadBrush.Dispose()
            moRiskRegionPen.Dispose()

            ' Disposes the container that holds the designer-created components.
            If components IsNot Nothing Then components.Dispose()
        End If

        ' The base class always gets its turn, whether or not managed disposal ran.
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region " Custom Code "

#Region " Declares "

#End Region

#Region " Properties "

    ''' <summary>
    ''' Shared, so every instance of this class uses one context.
    ''' </summary>
    Private Shared moContext As ConfigContext

    ''' <summary>
    ''' Satisfies IConfigHost, so hosts can subscribe through the interface.
    ''' </summary>
    Public Event ConfigurationChanged As EventHandler(Of ConfigChangedEventArgs) Implements IConfigHost.ConfigurationChanged

#End Region

#Region " Inner Classes "

#End Region

#End Region

End Class
End Namespace
