' Declares the fields of the QuoteBoardGrid control, which derives from ctlCoreBase and implements
' IConfigHost and ISettings. It holds a component container, a context menu with four custom menu
' items, a tooltip, order-entry helpers, six highlight background colors, and a configuration
' context with its change event. No methods appear here, so no call order is required.
#Region "_____ USING _____"

#Region "MICROSOFT"
Imports System.Drawing
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Windows.Forms
Imports System.Runtime.CompilerServices
#End Region

#Region "FENNEBEX"
Imports DALLEDEX.T4Grid
Imports T4.T4Message.Messages
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.Configuration
#End Region

#End Region

#Region "_____ NAMESPACE _____"

Namespace QuoteBoard


  ''' <summary>
  ''' Summary of QuoteBoardGrid.
  ''' </summary>
  Partial Public Class QuoteBoardGrid
    Inherits ctlCoreBase
    Implements DALLEDEX.T4Grid.Configuration.IConfigHost, DALLEDEX.APIPlus.ISettings

#Region "_____ MEMBER VARIABLES _____"

#Region "DISPOSABLE OBJECTS"
    ''' <summary>
    ''' Container for designer-created components; it stays Nothing until it is assigned.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses attach to these menu controls, and assigning a new object to
    ''' a field moves those handlers onto it.
    ''' </summary>
    Friend WithEvents mnuContext As System.Windows.Forms.ContextMenuStrip

    Friend WithEvents mnuRemove As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuTradeMarket As ToolStripBetterMenuItem
    Friend WithEvents mnuOptionBoard As ToolStripBetterMenuItem
    Friend WithEvents mnuOptionBoard2 As ToolStripBetterMenuItem
    Private WithEvents ttTips As BetterTip


    'added 9/3/2009 -BUG 862

#End Region

#Region "FENNEBEX APIPLUS"

#End Region


#Region "History Dot Properties"
#End Region

#Region "Order Entry"
    ''' <summary>
    ''' The order-entry references start as Nothing, and the Integer count starts at zero, until
    ''' code assigns them.
    ''' </summary>
    Private moOrderTicketSubmit As OrderSubmit



    Private miAsyncLoadCount As Integer
    Private moMouseDownRow As T4Grid.GridRow
    Private moTktAccountComboController As AccountComboController
    Private moButtonController As T4Grid.UserEdit.ButtonController
#End Region

#Region "CONFIGS"
#End Region

#Region "Fields"
    ''' <summary>
    ''' Color is a structure, so each of these six fields holds Color.Empty until it is assigned.
    ''' </summary>
    Private moBidPriceHighlightBackground As Color
    Private moBidVolumeHighlightBackground As Color
    Private moOfferPriceHighlightBackground As Color
    Private moOfferVolumeHighlightBackground As Color
    Private moSettlementHighlightBackground As Color
    Private moTradeHighlightBackground As Color

#Region "Alternate Accounts"
#End Region

#End Region

#End Region

#Region "CONSTANTS"


#Region "Chart"
    ''' <summary>
    ''' The default height (in pixels) of the chart.
    ''' </summary>
    ''' <remarks>Copied from the FPGA chart code.</remarks>
    Private Const DefaultChartHeight As Integer = 350

#End Region
#End Region

#Region "Groupings"
#End Region

#Region "IConfigHost"
    Private moContext As ConfigContext
    ''' <summary>
    ''' Required by IConfigHost; raising it passes ConfigChangedEventArgs to every subscriber.
    ''' </summary>
    Public Event ConfigurationChanged As EventHandler(Of DALLEDEX.T4Grid.Configuration.ConfigChangedEventArgs) Implements DALLEDEX.T4Grid.Configuration.IConfigHost.ConfigurationChanged
#End Region

  End Class

End Namespace

#End Region
