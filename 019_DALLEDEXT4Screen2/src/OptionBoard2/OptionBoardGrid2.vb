' Holds the state of an options board grid control derived from ctlCoreBase that implements
' ISettings. This state covers the rows and column tracked under the mouse, the selected contract
' with its underlying market list and future market, the order ticket fields, and the child
' controls, menus and toolbar items. Every field starts as Nothing, or zero for the Integer, until
' assigned.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.collections.generic
Imports System.Data.SqlClient
Imports System.Diagnostics.Process
Imports System.String
Imports System.Math
Imports System.Windows.Forms
Imports DALLEDEX.APIPlus
Imports DALLEDEX.APIPlus.XmlHelper
Imports T4.Contract
Imports T4.Definitions
Imports T4.Order
Imports T4.Profile
Imports T4.Spreader
Imports DALLEDEX.T4Grid
Imports T4.User
Imports T4.Utility
Imports T4.Market
Imports System.Timers
Imports T4.T4AlgLib
Imports T4OptionsMath.Math.VolatilitySmiles

Namespace OptionBoard2
Partial Public Class OptionBoardGrid2
    Inherits ctlCoreBase
    Implements APIPlus.ISettings


    ''' <summary>
    ''' Fires after we have loaded the XML layout
    ''' </summary>
    Public Event Loaded As LoadedEventHandler

#Region " Declares "

    Private moOrderTicketSubmit As OrderSubmit
    ''' <summary>
    ''' An Integer field starts at zero, so a count read before it is first set reads as no markets.
    ''' </summary>
    Private miMarketCount As Integer

    ''' <summary>
    ''' Kept apart from moMouseRow, so the row recorded at mouse down and the row now under the
    ''' pointer can differ.
    ''' </summary>
    Private moMouseDownRow As GridRow
    Private moMouseRow As GridRow
    Private moMouseCol As GridColumn
    Private moContract As APIPlus.Contract
    Private moContractMarketsUnderlying As MarketList
    Private moUnderlyingFutureMarket As APIPlus.Market

    Private moTicketMarket As APIPlus.Market
    Private moAccountComboController As AccountComboController


    ''' <summary>
    ''' Both IDs are Nothing, not empty strings, until assigned, so code that compares or
    ''' concatenates them must allow for Nothing.
    ''' </summary>
    Private msExchangeID As String
    Private msContractID As String
    Private moBestFitController As MenuControllerBestFitColumns
#End Region

#Region " Control "

    ''' <summary>
    ''' A container for components the designer creates; components added to it are disposed when it
    ''' is disposed.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declaring these controls WithEvents lets a Handles clause anywhere in the partial class bind
    ''' to their events, and rebinds the handlers when a field is reassigned.
    ''' </summary>
    Friend WithEvents picFocus As System.Windows.Forms.PictureBox
    Friend WithEvents pgMarkets As PerfGrid
    Friend WithEvents pnlHeader As System.Windows.Forms.Panel
    Friend WithEvents mnuTradeMarket As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents ttTips As DALLEDEX.APIPlus.BetterTip
    Friend WithEvents mnuMarketHistory As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuCopyDDELink As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuDDESeperator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuContext As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents pnlTicket As System.Windows.Forms.Panel
    Friend WithEvents lblTktAccount As DALLEDEX.APIPlus.BetterLabel2
    Friend WithEvents lblTktLimitPrice As DALLEDEX.APIPlus.BetterLabel2
    Friend WithEvents lblTktVolume As DALLEDEX.APIPlus.BetterLabel2
    Friend WithEvents lblMarket As DALLEDEX.APIPlus.BetterLabel2
    Friend WithEvents bbSubmit As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbCancel As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents mnuMarketProfile As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents bbTicket As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents cbkGTC As System.Windows.Forms.CheckBox

    Friend WithEvents pnlOrderControls As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents numLeftVolume As NumPicker2
    Friend WithEvents lblLVol As System.Windows.Forms.Label

    Friend WithEvents tsTools As ToolStripEX
    Friend WithEvents tsbProperties As ToolStripBetterButton
    Friend WithEvents tssbTools As ToolStripBetterSplitButton
    Friend WithEvents tsbDDE As ToolStripBetterButton
    Friend WithEvents pnlTicketControl As FlowLayoutPanel
    Friend WithEvents pnlTicketControl2 As Panel
    Friend WithEvents mobSummary As OBSummary

#End Region


End Class
End Namespace
