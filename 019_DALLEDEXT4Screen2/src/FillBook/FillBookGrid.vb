' Declares the fields, child controls, constructor and disposal of a fills grid user control that
' can display fills grouped by order or by position, with or without leg fills. The constructor
' fills in screen text, sets up the grid and tools, builds columns for each of the four view types
' and commits them to the grid. Dispose drops the orderbook link, unhooks the tool button handler
' and releases designer components.
Imports DALLEDEX.APIPlus
Imports System.Drawing
Imports DALLEDEX.T4Grid
Imports DALLEDEX.OptionsMath
Imports DALLEDEX.T4Grid.T4GridLicense
Imports T4.T4Analytics.TxUDVolatility.ImpliedVolatility
Imports Newtonsoft.Json
Imports T4.MiniMarket
Imports DALLEDEX.T4Screen2.Properties.Config

Namespace FillBook
Partial Public Class FillBookGrid
    Inherits ctlCoreBase
    Implements APIPlus.ISettings

#Region " Declarations "
    Public Event ViewDescription As ViewDescriptionEventHandler

    Private Const HIGHLIGHTSECONDS As Integer = 1
    Dim WithEvents moOrderbook As APIPlus.Orderbook
    ''' <summary>
    ''' Starts in the by-price, grouped-by-order view, one of the four views given columns in the
    ''' constructor.
    ''' </summary>
    Private meFillViewType As FillViewType = FillViewType.FillsByPriceGrpByOrder
    Private moGridCellBorder As Color = SystemColors.Control

    Private moAccountSpecific As Account
    Private mblnFilterFirm As Boolean = False
    Private mblnFilterExchange As Boolean = False
    Private meGeneralFilter As DayFilterType = DayFilterType.Undefined

    Dim mstrFirm As String
    Dim mstrExchangeID As String
    ''' <summary>
    ''' Built by a field initializer, so it already holds a reference to this control before the
    ''' constructor body runs.
    ''' </summary>
    Dim moDisplayConfig As New DisplayConfig(Me, True)
    Dim moColumnConfig As New Config.ColumnConfig()
    ''' <summary>
    ''' Grouped-by-order and grouped-by-position views each keep their own column configuration
    ''' object.
    ''' </summary>
    Dim moColumnConfigGrpByOrder As New Config.ColumnConfigByPriceGrpByOrder
    Dim moColumnConfigGrpByPosition As New Config.ColumnConfigByPriceGrpByPosition
    Private meLastAvgPriceCalculation As APIPlus.Settings.AvgPriceCalculationType
    Dim mblnOrderFilterChecked As Boolean = False
    Dim mstrOrderChecked As String
    Dim mblnTradeFilterChecked As Boolean = False
    Dim mstrTradeChecked As String
    Private moBestFitController As MenuControllerBestFitColumns
    Private mstrVersion As String
    Private mblnRefreshing As Boolean = False

#End Region

#Region " Controls "
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents pgFills As DALLEDEX.T4Screen2.PerfGrid
    Friend WithEvents picFocus As System.Windows.Forms.PictureBox
    Friend WithEvents chkSelectedAccount As DALLEDEX.APIPlus.BetterCheckboxButton3
    Friend WithEvents pnlHeader As System.Windows.Forms.Panel
    Friend WithEvents ddTabs As DropDownTabStrip2
    Private WithEvents ttTips As DALLEDEX.APIPlus.BetterTip
    Friend WithEvents lblCount As DALLEDEX.APIPlus.BetterLabel2
    Friend WithEvents ddcbFirms As DropDownLabelCheckBox
    Friend WithEvents ddcbExchanges As DropDownLabelCheckBox
    Friend WithEvents tmrHighlight As System.Windows.Forms.Timer
    Friend WithEvents sfdSave As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ofdFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents pnlTabs As System.Windows.Forms.Panel

#End Region

#Region " Constructor"
    Public Sub New()
        InitializeComponent()
        ' ResumeLayout sits outside the Try, so layout resumes even when a setup step throws.
        Me.SuspendLayout()
        Try
            InitializeScreenText()
            InitGrid()

            InitTools()
            ' create columns in multiple views
            CreateColumns(FillViewType.FillsByPriceGrpByPosition)
            CreateColumns(FillViewType.FillsAndLegFillsByPriceGrpByPosition)
            CreateColumns(FillViewType.FillsByPriceGrpByOrder)
            CreateColumns(FillViewType.FillsAndLegFillsByPriceGrpByOrder)

            pgFills.CommitChanges()
        Catch ex As Exception
            ' The exception is traced and swallowed, so the control is still constructed, possibly
            ' with an incomplete grid.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Me.ResumeLayout(False)
    End Sub

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Setting a WithEvents field to Nothing also detaches its event handlers.
            moOrderbook = Nothing
            ' The handler is removed only while the tool button still exists and is not disposed.
            If Not tssbTools Is Nothing AndAlso Not tssbTools.IsDisposed Then RemoveHandler tssbTools.ButtonClick, AddressOf ToolClick
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base class is disposed whether or not managed cleanup ran.
        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class
End Namespace
