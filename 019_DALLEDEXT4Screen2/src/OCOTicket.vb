' Builds the order ticket control: it declares the designer-managed labels, number pickers,
' combos, checkbox buttons and nested panels, the size constants for its OCO and AOCO layouts, and
' the state fields that its methods share. The constructor runs the designer setup first. Then,
' with layout suspended, it fills in screen text and display values, gives five checkbox buttons
' their PNG images, and collapses a set of panels to zero size. Dispose releases the submit,
' revise and activation form references before disposing the designer components and calling the
' base class.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.APIPlus.DynamicImageMode
Imports DALLEDEX.APIPlus.PNGResource
Imports T4.Message
Imports DALLEDEX.T4Screen2.PopUpMessage
Imports System.Linq
Imports T4.Common

Partial Public Class OCOOrderTicket
    Inherits ctlCoreBase
    Implements DALLEDEX.APIPlus.ISettings

#Region "Constants and Enumerations"
    ''' <summary>
    ''' Each AOCO panel width is the OCO width plus 80 (141 to 221 for limit, 168 to 248 for stop).
    ''' The stop panel is 27 wider than the limit panel in both layouts.
    ''' </summary>
    Private Const pnlLimitWidthOCO As Integer = 141
    Private Const pnlStopWidthOCO As Integer = 168
    Private Const pnlLimitWidthAOCO As Integer = 221
    Private Const pnlStopWidthAOCO As Integer = 248

    ''' <summary>
    ''' The AOCO layout is taller than the OCO one (202 against 126 when full, and 200 against 58
    ''' for the revise height). Both layouts share the same 496 minimum width.
    ''' </summary>
    Const DEF_OCOFullHeight As Integer = 126
    Const DEF_OCORevisePullHeight As Integer = 58
    Const DEF_OCOMinWidth As Integer = 496
    Const DEF_AOCOFullHeight As Integer = 202
    Const DEF_AOCORevisePullHeight As Integer = 200
    Const DEF_AOCOMinWidth As Integer = 496
#End Region

#Region "Controls"
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lblVolume As System.Windows.Forms.Label
    Friend WithEvents lblLimitPrice As System.Windows.Forms.Label
    Friend WithEvents lblLimitDollars As System.Windows.Forms.Label
    Friend WithEvents numLimitPrice As NumPicker2
    Friend WithEvents lblLossStopPrice As System.Windows.Forms.Label
    Friend WithEvents lblStopPrice As System.Windows.Forms.Label
    Friend WithEvents lblStopDollars As System.Windows.Forms.Label
    Friend WithEvents lblLossTrailPrice As System.Windows.Forms.Label
    Friend WithEvents lblLossTrailDollars As System.Windows.Forms.Label
    Friend WithEvents c1cBuySell As DALLEDEX.APIPlus.BetterCombo2
    Friend WithEvents bcbMIT As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents c1cOpenClose As DALLEDEX.APIPlus.BetterCombo2
    Friend WithEvents lblBuySell As System.Windows.Forms.Label
    Friend WithEvents lblOpenClose As System.Windows.Forms.Label
    Friend WithEvents numVolume As NumPicker2
    Friend WithEvents numStopLimitPrice As NumPicker2
    Friend WithEvents numStopTrailPrice As NumPicker2
    Friend WithEvents ddStopPriceType As DropDownTabStrip2
    Friend WithEvents bcbStopTrailing As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents pnlStopTrailingPrice As System.Windows.Forms.Panel
    Friend WithEvents pnlStopLimitPrice As System.Windows.Forms.Panel
    Friend WithEvents pnlTriggerTrail As System.Windows.Forms.Panel
    Friend WithEvents pnlTriggerLimit As System.Windows.Forms.Panel
    Friend WithEvents pnlTriggerStop As System.Windows.Forms.Panel
    Friend WithEvents numTriggerTrailPrice As NumPicker2
    Friend WithEvents numTriggerLimitPrice As NumPicker2
    Friend WithEvents numTriggerStopPrice As NumPicker2
    Friend WithEvents bcbTriggerTrailing As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents ddTriggerPriceType As DropDownTabStrip2
    Friend WithEvents numStopStopPrice As NumPicker2
    Friend WithEvents pnlStopStopPrice As System.Windows.Forms.Panel
    Friend WithEvents pnlStopTop As System.Windows.Forms.Panel
    Friend WithEvents pnlLimitTop As System.Windows.Forms.Panel
    Friend WithEvents pnlLimitLimitPrice As System.Windows.Forms.Panel
    Friend WithEvents pnlSharedTop As System.Windows.Forms.Panel
    Friend WithEvents pnlStopBottom As System.Windows.Forms.Panel
    Friend WithEvents lblTriggerTrailPrice As System.Windows.Forms.Label
    Friend WithEvents lblTriggerLimitPrice As System.Windows.Forms.Label
    Friend WithEvents lblTriggerStopPrice As System.Windows.Forms.Label
    Friend WithEvents txtActivation As System.Windows.Forms.TextBox
    Friend WithEvents pnlActivationBorder As DALLEDEX.APIPlus.BetterPanel
    Friend WithEvents lblActivation As System.Windows.Forms.Label
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents pnlTrigger As DALLEDEX.APIPlus.BetterPanel
    Friend WithEvents pnlLimit As DALLEDEX.APIPlus.BetterPanel
    Friend WithEvents pnlStop As DALLEDEX.APIPlus.BetterPanel
    Friend WithEvents pnlRight As System.Windows.Forms.Panel
    Friend WithEvents bcbTriggerActivation As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents pnlTriggerBottom As System.Windows.Forms.Panel
    Friend WithEvents pnlTriggerActivation As System.Windows.Forms.Panel
    Friend WithEvents lblStop As System.Windows.Forms.Label
    Friend WithEvents lblLimit As System.Windows.Forms.Label
    Friend WithEvents lblTrigger As System.Windows.Forms.Label
    Friend WithEvents pnlTriggerActivation1 As System.Windows.Forms.Panel
    Friend WithEvents bcbGTC As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents lblTriggerSummary As System.Windows.Forms.Label
    Friend WithEvents lblLimitSummary As System.Windows.Forms.Label
    Friend WithEvents lblStopSummary As System.Windows.Forms.Label
    Friend WithEvents pnlTriggerSummarySpacer As System.Windows.Forms.Panel
    Friend WithEvents pnlLimitSummarySpacer As System.Windows.Forms.Panel
    Friend WithEvents pnlStopSummarySpacer As System.Windows.Forms.Panel
#End Region

#Region "Members"
    Private moMarket As DALLEDEX.APIPlus.Market
    Private mblnGTCSupported As Boolean
#End Region

#Region "Properties and Events"

    Public Event Complete As CompleteEventHandler
    Public Event SuggestedSizeChanged As SuggestedSizeChangedEventHandler
    Public Event DisplayValidationMessages As DisplayValidationMessagesEventHandler

    ''' <summary>
    ''' Because these are declared WithEvents, Handles clauses can bind to the submit and revise
    ''' objects' events, and assigning Nothing to them in Dispose also detaches those handlers.
    ''' </summary>
    Private WithEvents moSubmit As DALLEDEX.APIPlus.OrderSubmit
    Private WithEvents moRevise As DALLEDEX.APIPlus.OrderRevise

#Region "Brought from OrderDisplay for ControlProxy and IOrderDisplay support"

    ''' <summary>
    ''' These colours are kept per control instance and start as the default Color until something
    ''' assigns them.
    ''' </summary>
    Private moBidColor As System.Drawing.Color
    Private moOfferColor As System.Drawing.Color
    Private moBidOfferTextColor As System.Drawing.Color
    Private moBidColorBackground As System.Drawing.Color
    Private moOfferColorBackground As System.Drawing.Color

#End Region

    Private mblnSettingLinkOrder As Boolean

    Private meMode As OrderTicketMode

    Private meOrderLink As OrderLink

#End Region


#Region "Constructors, Destructors and Clean Up Code"
    ''' <summary>
    ''' InitializeComponent must run first, because every later step here touches controls that it
    ''' creates.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()

        ' Layout is suspended so that the text fill, image setup and many size changes below do
        ' not each trigger their own layout pass.
        Me.SuspendLayout()
        InitializeScreenText()
        PopulateDisplay()

        ' Each checkbox button gets a PNG resource and the same dynamic colour mode, so all five
        ' icons are drawn in one consistent style.
        With bcbGTC
            .ImageResource = PNGResource.Good_Til_Cancel
            .DynamicImageMode = PngDynamicColorMode
        End With
        With bcbStopTrailing
            .ImageResource = PNGResource.Trailing_Order
            .DynamicImageMode = PngDynamicColorMode
        End With
        With bcbTriggerTrailing
            .ImageResource = PNGResource.Trailing_Order
            .DynamicImageMode = PngDynamicColorMode
        End With
        With bcbMIT
            .ImageResource = PNGResource.Market_if_Touched_Order
            .DynamicImageMode = PngDynamicColorMode
        End With
        With bcbTriggerActivation
            .ImageResource = PNGResource.Clock_Red
            .DynamicImageMode = PngDynamicColorMode
        End With

        'some things are a certain height or width when the click "=>" or "<=" while in the designer
        'so let us force it to the right size or width here
        pnlTriggerBottom.Height = 0
        pnlStopBottom.Height = 0
        pnlRight.Width = 0
        pnlTriggerActivation.Height = 0

        ' The price-entry panels inside the trigger and stop sections also start at zero height,
        ' so the ticket opens with them hidden.
        pnlTriggerTrail.Height = 0
        pnlTriggerStop.Height = 0
        pnlTriggerLimit.Height = 0
        pnlStopLimitPrice.Height = 0
        pnlStopStopPrice.Height = 0
        pnlStopTrailingPrice.Height = 0
        ' Passing False resumes layout without forcing an immediate pass. The size changes above
        ' are applied together on the next layout.
        Me.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' Managed references are released only when disposing is True, while the base Dispose is
    ''' called in both cases.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Setting these WithEvents fields to Nothing unhooks their event handlers, so the
            ' submit, revise and activation objects no longer call back into a disposed control.
            moSubmit = Nothing
            moRevise = Nothing
            mfrmActivation = Nothing

            ' components stays Nothing when the designer added no component-tray items, and this
            ' check keeps Dispose from failing in that case.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base class is called last, after this class has released its own references.
        MyBase.Dispose(disposing)
    End Sub

#End Region


#Region " Framework Methods & Values "

    ''' <summary>
    ''' These fields start as False and 0 until the control sets them, so code that reads them
    ''' before that point sees those defaults.
    ''' </summary>
    Private mblnIsSet As Boolean
    Private miTriggerSummaryHeight As Integer
    Private miLimitSummaryHeight As Integer
    Private miStopSummaryHeight As Integer

    ''' <summary>
    ''' The activation form is held WithEvents so that its events can be handled here, and Dispose
    ''' clears this field along with the submit and revise references.
    ''' </summary>
    Private WithEvents mfrmActivation As frmActivation

#End Region

End Class
