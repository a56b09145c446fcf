' Runs a themed popup dialog where the user picks the condition that releases an order (a time, a
' market mode, or a trade, bid or offer price reaching a level), plus optional cancel times, and
' hands the result back through the ActivationChanged event. Display themes the form, stores the
' market and existing activation through Init, turns the XMouse contract setting off until Closed
' restores it, and shows the popup. On Load, InitDialog fills the combo and then SetupDialog
' copies the existing activation into the controls. Checking a type radio button makes CreateTabs
' rebuild the tab strip, whose items carry the group box that ddTabs_CheckedChanged brings to the
' front. OK builds a new Activation from the controls and either raises the event and closes, or
' shows the first validation message.
Imports System.ComponentModel
Imports DALLEDEX

Public Class frmActivation

    Inherits APIPlus.frmThemePopup

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Layout is suspended while handlers are wired and defaults set, and resumed without an
        ' immediate layout pass at the end of the constructor.
        Me.SuspendLayout()
        ' Must run after InitializeComponent, because AddHandlers walks Me.Controls and would find
        ' no children before the designer has created them.
        AddHandlers()
        ' Setup dialog defaults
        Me.grpMarketMode.BringToFront()
        ' The pickers start at the host's remote time rather than the local clock, so a time the
        ' user does not change is already in server time.
        Dim loTime As DateTime = modMain.GlobalCore.Host.RemoteTime
        Me.CancelOrderTime.DateTime = loTime
        Me.ActivationTime.DateTime = loTime
        Me.CancelActivationTime.DateTime = loTime
        Me.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' The activation being edited. OK and the None button replace it with a new object, and
    ''' ActivationType_CheckedChanged reads its Type to decide whether the entered price is kept.
    ''' </summary>
    Private moActivation As APIPlus.Activation
    ''' <summary>
    ''' Stored only through Init. Used for the supported order types, default prices, and the depth,
    ''' trade and settlement lookups behind the At-or-Above and At-or-Below defaults.
    ''' </summary>
    Private moMarket As APIPlus.Market
    ''' <summary>
    ''' Cursor position in form client coordinates at mouse down. MouseMoveHandler keeps the cursor
    ''' at this offset while the form is dragged.
    ''' </summary>
    Private moDragPoint As Point
    ''' <summary>
    ''' Raised with the new activation only when OK produces a valid one, or at once when None is
    ''' checked.
    ''' </summary>
    Public Event ActivationChanged(ByVal poActivation As APIPlus.Activation)
    ''' <summary>
    ''' Holds the XMouse value from before Display switched it off. frmActivation_Closed writes it
    ''' back.
    ''' </summary>
    Private mblnXMouse As Boolean
    ''' <summary>
    ''' When true, InitDialog disables the activation type panel, so the type of an existing
    ''' activation cannot be changed.
    ''' </summary>
    Private mblnRevision As Boolean

    '------------------------------------------------------------------------------------------
    '  PURPOSE:  Open the dialog.
    '------------------------------------------------------------------------------------------
    Public Sub Display(ByVal pOwner As Form, _
                       ByVal poLoc As Point, _
                       ByVal poMarket As APIPlus.Market, _
                       ByVal poActivation As APIPlus.Activation, _
                       Optional ByVal pblnRevision As Boolean = False)

        ' With no market, Display does nothing: the dialog is neither initialised nor shown.
        If Not poMarket Is Nothing Then

            '  Set the theme settings for this dialog
            Me.BackColor = APIPlus.Theme.Instance.Styles.FormDisplay.BackColor
            Me.ForeColor = APIPlus.Theme.Instance.Styles.FlatStyleDisplay.FontColor

            ' Themes the combo to match the form colours set just above.
            Me.cboMarketMode.ApplyThemeToCombo()

            Me.pnlBorder.BackColor = APIPlus.Theme.Instance.Styles.FlatStyleDisplay.BorderColor

            ' The validation box and its border panel use the theme's important style so that
            ' failures from OK stand out.
            Me.txtValidationMessages.ForeColor = APIPlus.Theme.Instance.Styles.ImportantDisplay.FontColor
            Me.txtValidationMessages.BackColor = APIPlus.Theme.Instance.Styles.ImportantDisplay.BackColor

            ' Hides any message left from an earlier OK on this instance before it is shown again.
            ClearMessages()

            ' Must come before ShowPopup, because the Load handler, which fires on first show,
            ' reads moMarket, moActivation and mblnRevision.
            Init(poMarket, poActivation, pblnRevision)

            ' The current XMouse value is saved and then cleared for as long as the popup is open.
            ' frmActivation_Closed restores it.
            mblnXMouse = GlobalCore.Settings.ContractSettings.XMouse
            GlobalCore.Settings.ContractSettings.XMouse = False

            ' Shows the form as a popup of pOwner at poLoc. Showing the form is what triggers Load
            ' and so InitDialog and SetupDialog.
            T4Grid.Util.PopupHelper.ShowPopup(pOwner, Me, poLoc)

        End If

    End Sub

    ''' <summary>
    ''' Can be called without Display. When the market is Nothing, all three arguments are ignored
    ''' and the previously stored values stay.
    ''' </summary>
    Public Overloads Sub Init(ByVal poMarket As APIPlus.Market, _
                              ByVal poActivation As APIPlus.Activation, _
                              Optional ByVal pblnRevision As Boolean = False)

        If Not poMarket Is Nothing Then
            moMarket = poMarket
            moActivation = poActivation
            mblnRevision = pblnRevision
        End If


    End Sub

    ''' <summary>
    ''' InitDialog must run before SetupDialog. SetupDialog sets cboMarketMode.SelectedIndex up to
    ''' 2, and index 2 exists only after InitDialog has added the third item.
    ''' </summary>
    Private Sub frmActivation_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitDialog()
        SetupDialog()
    End Sub

    ''' <summary>
    ''' Wires drag handling for the form surface itself, then hands each top-level child to the
    ''' recursive overload.
    ''' </summary>
    Private Overloads Sub AddHandlers()
        AddHandler MouseDown, AddressOf MouseDownHandler
        AddHandler MouseUp, AddressOf MouseUpHandler
        AddHandler MouseMove, AddressOf MouseMoveHandler

        For Each loChild As Control In Me.Controls
            AddHandlers(loChild)
        Next

    End Sub
    ''' <summary>
    ''' Recurses through the whole control tree. Handlers go only on controls that have children, or
    ''' whose exact type is Label or DropDownTabStrip2. Leaf inputs such as buttons and combos are
    ''' not wired, so clicking them never starts a drag. The GetType Is comparison matches exact
    ''' types only, so a subclass of Label is skipped.
    ''' </summary>
    Private Overloads Sub AddHandlers(ByVal poControl As Control)
        If Not poControl Is Nothing Then
            Dim blnChilds As Boolean
            ' Containers are wired as well as recursed into, so pressing on empty panel or group
            ' box space also drags the form.
            If Not poControl.Controls Is Nothing AndAlso poControl.Controls.Count > 0 Then
                blnChilds = True
                For Each loChild As Control In poControl.Controls
                    AddHandlers(loChild)
                Next
            Else
                If poControl.GetType Is GetType(Label) Or poControl.GetType Is GetType(DropDownTabStrip2) Then
                    blnChilds = True
                End If
            End If

            If blnChilds Then
                AddHandler poControl.MouseDown, AddressOf MouseDownHandler
                AddHandler poControl.MouseUp, AddressOf MouseUpHandler
                AddHandler poControl.MouseMove, AddressOf MouseMoveHandler
            End If
        End If
    End Sub
    ''' <summary>
    ''' Whichever control raised the event, the point is taken from the global cursor in form client
    ''' coordinates, so all wired controls share one drag origin. Setting Capture on the form sends
    ''' the following moves to it until MouseUpHandler releases capture.
    ''' </summary>
    Private Sub MouseDownHandler(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim loControl As Control = CType(sender, Control)
        moDragPoint = Me.PointToClient(MousePosition)
        Me.Capture = True

    End Sub
    ''' <summary>
    ''' Moves the form by the cursor's offset from moDragPoint. For example, with the drag point at
    ''' (10,10) and the cursor now at client (15,12), the form moves by (5,2). That brings the
    ''' cursor back to (10,10) in client terms, so each move applies only the new movement.
    ''' </summary>
    Private Sub MouseMoveHandler(ByVal sender As Object, ByVal e As MouseEventArgs)
        If Me.Capture Then
            Dim loControl As Control = CType(sender, Control)
            Dim drag As System.Drawing.Point
            drag = New Point(Me.PointToClient(Control.MousePosition).X - moDragPoint.X, _
            Me.PointToClient(Control.MousePosition).Y - moDragPoint.Y)
            Me.SetDesktopLocation(Me.DesktopLocation.X + drag.X, Me.DesktopLocation.Y + drag.Y)
        End If
    End Sub
    ''' <summary>
    ''' Releasing capture ends the drag. Later moves without Capture are ignored by
    ''' MouseMoveHandler.
    ''' </summary>
    Private Sub MouseUpHandler(ByVal sender As Object, ByVal e As MouseEventArgs)
        Me.Capture = False
    End Sub

    '------------------------------------------------------------------------------------------
    '  PURPOSE:  Create all necessary tabs for the dialog
    '------------------------------------------------------------------------------------------
    Private Sub CreateTabs()
        ' Builds the tab list for the checked activation type, then hands it to ddTabs. Each
        ' item's Tag is the group box that ddTabs_CheckedChanged brings forward.
        Try
            Dim loDropDownItems As New List(Of DropDownItem)
            Dim loDropDownItem As DropDownItem


            ' Select Case True takes the first checked type radio button. Because these are radio
            ' buttons, at most one is checked.
            Select Case True
                ' A time activation gets the submit-time tab and the order-cancel tab.
                Case brbTime.Checked

                    loDropDownItem = New DropDownItem
                    loDropDownItem.Name = "ActivationTime"
                    loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType, "Activation Time")
                    loDropDownItem.ParentListName = "ActivationTime"
                    loDropDownItem.Tag = Me.grpActivationTime
                    loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType, "The order will be submitted at this time")
                    loDropDownItem.Width = 120
                    loDropDownItems.Add(loDropDownItem)

                    loDropDownItem = New DropDownItem
                    loDropDownItem.Name = "OrderCancelTime"
                    loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType, "Order Cancel Time")
                    loDropDownItem.Tag = Me.grpCancelOrderTime
                    loDropDownItem.ParentListName = "OrderCancelTime"
                    loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType, "The order will be canceled at this time")
                    loDropDownItem.Width = 120
                    loDropDownItems.Add(loDropDownItem)

                ' A market-mode activation gets the mode tab and the order-cancel tab. It has no
                ' activation-cancel tab, which matches bbOK_Click reading CancelActivationTime
                ' only for the price types.
                Case brbMarketMode.Checked = True

                    loDropDownItem = New DropDownItem
                    loDropDownItem.Name = "MarketMode"
                    loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType, "Market Mode")
                    loDropDownItem.ParentListName = "MarketMode"
                    loDropDownItem.Tag = Me.grpMarketMode
                    loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType, "The order will be submitted when the market enters this mode")
                    loDropDownItem.Width = 80
                    loDropDownItems.Add(loDropDownItem)

                    loDropDownItem = New DropDownItem
                    loDropDownItem.Name = "OrderCancelTime"
                    loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType, "Order Cancel Time")
                    loDropDownItem.Tag = Me.grpCancelOrderTime
                    loDropDownItem.ParentListName = "OrderCancelTime"
                    loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType, "The order will be canceled at this time")
                    loDropDownItem.Width = 120
                    loDropDownItems.Add(loDropDownItem)

                ' Every price type (trade, bid, offer) gets three tabs: price, activation cancel
                ' time and order cancel time. The three cases differ only in tooltip text.
                Case brbTradePrice.Checked = True

                    loDropDownItem = New DropDownItem
                    loDropDownItem.Name = "Price"
                    loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType, "Price")
                    loDropDownItem.ParentListName = "Price"
                    loDropDownItem.Tag = Me.grpPrice
                    loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType, "The order will be submitted when the market trades at this price")
                    loDropDownItem.Width = 80
                    loDropDownItems.Add(loDropDownItem)

                    loDropDownItem = New DropDownItem
                    loDropDownItem.Name = "ActivationCancelTime"
                    loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType, "Activation Cancel Time")
                    loDropDownItem.Tag = Me.grpCancelActivationTime
                    loDropDownItem.ParentListName = "ActivationCancelTime"
                    loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType, "The order will no longer be activated after this time")
                    loDropDownItem.Width = 130
                    loDropDownItems.Add(loDropDownItem)

                    loDropDownItem = New DropDownItem
                    loDropDownItem.Name = "OrderCancelTime"
                    loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType, "Order Cancel Time")
                    loDropDownItem.Tag = Me.grpCancelOrderTime
                    loDropDownItem.ParentListName = "OrderCancelTime"
                    loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType, "The order will be canceled at this time")
                    loDropDownItem.Width = 120
                    loDropDownItems.Add(loDropDownItem)

                ' Same tab set as the trade case. The bid and offer cases share one tooltip text.
                Case brbBidPrice.Checked = True

                    loDropDownItem = New DropDownItem
                    loDropDownItem.Name = "Price"
                    loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType, "Price")
                    loDropDownItem.ParentListName = "Price"
                    loDropDownItem.Tag = Me.grpPrice
                    loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType, "The order will be submitted when the market bid of offer is at this price")
                    loDropDownItem.Width = 80
                    loDropDownItems.Add(loDropDownItem)

                    loDropDownItem = New DropDownItem
                    loDropDownItem.Name = "ActivationCancelTime"
                    loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType, "Activation Cancel Time")
                    loDropDownItem.Tag = Me.grpCancelActivationTime
                    loDropDownItem.ParentListName = "ActivationCancelTime"
                    loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType, "The order will no longer be activated after this time")
                    loDropDownItem.Width = 130
                    loDropDownItems.Add(loDropDownItem)

                    loDropDownItem = New DropDownItem
                    loDropDownItem.Name = "OrderCancelTime"
                    loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType, "Order Cancel Time")
                    loDropDownItem.Tag = Me.grpCancelOrderTime
                    loDropDownItem.ParentListName = "OrderCancelTime"
                    loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType, "The order will be canceled at this time")
                    loDropDownItem.Width = 120
                    loDropDownItems.Add(loDropDownItem)

                Case brbOfferPrice.Checked = True

                    loDropDownItem = New DropDownItem
                    loDropDownItem.Name = "Price"
                    loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType, "Price")
                    loDropDownItem.ParentListName = "Price"
                    loDropDownItem.Tag = Me.grpPrice
                    loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType, "The order will be submitted when the market bid of offer is at this price")
                    loDropDownItem.Width = 80
                    loDropDownItems.Add(loDropDownItem)

                    loDropDownItem = New DropDownItem
                    loDropDownItem.Name = "ActivationCancelTime"
                    loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType, "Activation Cancel Time")
                    loDropDownItem.Tag = Me.grpCancelActivationTime
                    loDropDownItem.ParentListName = "ActivationCancelTime"
                    loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType, "The order will no longer be activated after this time")
                    loDropDownItem.Width = 130
                    loDropDownItems.Add(loDropDownItem)

                    loDropDownItem = New DropDownItem
                    loDropDownItem.Name = "OrderCancelTime"
                    loDropDownItem.TextUnChecked = ResourceManager.GetResourceString(Me.GetType, "Order Cancel Time")
                    loDropDownItem.Tag = Me.grpCancelOrderTime
                    loDropDownItem.ParentListName = "OrderCancelTime"
                    loDropDownItem.ToolTip = ResourceManager.GetResourceString(Me.GetType, "The order will be canceled at this time")
                    loDropDownItem.Width = 120
                    loDropDownItems.Add(loDropDownItem)

                Case Else
                    ' DON'T SHOW A TAB IN THIS INSTANCE

            End Select

            ' Replaces the strip's items with the list built above.
            ddTabs.SetTabs(loDropDownItems)
            ' Selects the first item, which is the condition tab (Time, Market Mode or Price) in
            ' each case that adds tabs.
            loDropDownItems(0).SelectItem(True)


        Catch excpt As Exception

            ' The error is written to Trace and swallowed, so the radio-button handler that called
            ' CreateTabs continues with its own resets.
            Trace.WriteLine("frmContractProperties::CreateTabs Error: " & excpt.ToString, "Error")

        End Try
    End Sub

    '------------------------------------------------------------------------------------------
    '  PURPOSE:  Initialize the contents of the combo boxes.
    '------------------------------------------------------------------------------------------
    Private Sub InitDialog()

        ' The order of the items is a contract: index 0 is Pre Open, 1 is Open and 2 is
        ' HonorAfterClose, both in SetupDialog and in bbOK_Click.
        cboMarketMode.Items.Add("Pre Open")
        cboMarketMode.Items.Add("Open")
        ' The third mode is offered only when the market supports the HonorAfterClose order type,
        ' so for other markets index 2 never exists.
        If moMarket.IsOrderTypeSupported(OrderType.HonorAfterClose) Then
            cboMarketMode.Items.Add("Pre Closed")
        End If
        ' In revision mode the type radio buttons sit in a disabled panel, so only the values of
        ' the current type can be edited.
        If mblnRevision Then
            pnlActivationType.Enabled = False
        End If

    End Sub

    '------------------------------------------------------------------------------------------
    '  PURPOSE:  Set up the values in the dialog.
    '------------------------------------------------------------------------------------------
    Private Sub SetupDialog()

        ' Defaults to Pre Open. A market-mode activation overrides this further down.
        cboMarketMode.SelectedIndex = 0

        ' Bid and offer triggers are hidden when the host reports a server older than the given
        ' version, leaving only the trade price trigger.
        If Not GlobalCore.Host.Settings.IsServerVersionAtLeast("4.3.56") Then
            brbBidPrice.Visible = False
            brbOfferPrice.Visible = False
        End If

        ' With no activation there is nothing to copy, and the default-type block below picks the
        ' starting radio button.
        If Not moActivation Is Nothing Then

            ' In each case the type radio is checked first. That fires
            ' ActivationType_CheckedChanged, which rebuilds the tabs, resets both cancel time
            ' controls to None and may clear the price. Only values assigned after the radio is
            ' checked survive.
            Select Case moActivation.Type
                Case ActivationType.TradeAtAbove, ActivationType.TradeAtBelow


                    ' Trace for TradeAtAbove: checking Trade finds no direction checked, so the
                    ' handler clears the price and disables OK. Checking At-or-Above then loads a
                    ' market default price and re-enables OK. The activation's own price is
                    ' assigned last, so it wins.
                    If Not brbTradePrice.Checked Then brbTradePrice.Checked = True

                    ' The implied option applies only to bid and offer triggers.
                    lblImplied.Visible = False
                    bcbImplied.Visible = False

                    '  Get trigger condition
                    If moActivation.Type = ActivationType.TradeAtAbove Then
                        If Not brbAtAbove.Checked Then brbAtAbove.Checked = True
                    Else
                        If Not brbAtBelow.Checked Then brbAtBelow.Checked = True
                    End If

                    ' The market is assigned to the price control before any Value is set on it.
                    numTriggerPrice.Market = moMarket

                    '  Get trigger price
                    If moActivation.Price IsNot Nothing Then
                        ' A stored price replaces the default that the direction handler has just
                        ' written.
                        Me.numTriggerPrice.Value = moActivation.Price
                    Else
                        ' Set Dialog Default
                        Me.numTriggerPrice.Value = moMarket.DefaultPrice
                    End If

                    '  Get Volume
                    Me.numVolume.Value = Math.Max(1, moActivation.Volume)

                    '  Get Cancel Trigger price order delay
                    If moActivation.ActCancelDelay > 0 Then
                        ' A positive delay takes precedence over an absolute time. A time with
                        ' zero ticks (the DateTime default) counts as unset. For example, delay 0
                        ' and an unset time give None.
                        Me.CancelActivationTime.TimeLapse = moActivation.ActCancelDelay
                        Me.CancelActivationTime.ActivationTimeType = ActivationTimeType.TimeLapse
                    ElseIf moActivation.ActCancelTime.Ticks > 0 Then
                        Me.CancelActivationTime.DateTime = moActivation.ActCancelTime
                        Me.CancelActivationTime.ActivationTimeType = ActivationTimeType.DateTime
                    Else
                        ' Neither a delay nor a time was stored, so the activation never expires
                        ' before firing.
                        Me.CancelActivationTime.ActivationTimeType = ActivationTimeType.None
                    End If

                    ' Order cancel follows the same precedence: a positive delay first, then a
                    ' time with nonzero ticks, otherwise None.
                    If moActivation.CancelDelay > 0 Then
                        Me.CancelOrderTime.TimeLapse = moActivation.CancelDelay
                        Me.CancelOrderTime.ActivationTimeType = ActivationTimeType.TimeLapse
                    ElseIf moActivation.CancelTime.Ticks > 0 Then
                        Me.CancelOrderTime.DateTime = moActivation.CancelTime
                        Me.CancelOrderTime.ActivationTimeType = ActivationTimeType.DateTime
                    Else
                        Me.CancelOrderTime.ActivationTimeType = ActivationTimeType.None
                    End If

                ' A time activation has no price or activation-cancel values. Only submit and
                ' order cancel are restored.
                Case ActivationType.AtTime
                    If Not brbTime.Checked Then brbTime.Checked = True

                    '  Get the submit delay from activation
                    If moActivation.SubmitDelay > 0 Then
                        ' A positive SubmitDelay is shown as a time lapse in preference to
                        ' SubmitTime.
                        Me.ActivationTime.TimeLapse = moActivation.SubmitDelay
                        Me.ActivationTime.ActivationTimeType = ActivationTimeType.TimeLapse
                    ElseIf moActivation.SubmitTime.Ticks > 0 Then
                        Me.ActivationTime.DateTime = moActivation.SubmitTime
                        Me.ActivationTime.ActivationTimeType = ActivationTimeType.DateTime
                    Else
                        Me.ActivationTime.ActivationTimeType = ActivationTimeType.None
                    End If

                    '  Get the cancel delay from activation
                    If moActivation.CancelDelay > 0 Then
                        ' Same cancel precedence as for the price types.
                        Me.CancelOrderTime.TimeLapse = moActivation.CancelDelay
                        Me.CancelOrderTime.ActivationTimeType = ActivationTimeType.TimeLapse
                    ElseIf moActivation.CancelTime.Ticks > 0 Then
                        Me.CancelOrderTime.DateTime = moActivation.CancelTime
                        Me.CancelOrderTime.ActivationTimeType = ActivationTimeType.DateTime
                    Else
                        Me.CancelOrderTime.ActivationTimeType = ActivationTimeType.None
                    End If


                ' Checking Market Mode rebuilds the tabs before the mode and cancel values are
                ' restored.
                Case ActivationType.AtMarketMode
                    If Not brbMarketMode.Checked Then brbMarketMode.Checked = True
                    ' Maps the stored mode to the combo index fixed by InitDialog. Any mode other
                    ' than Open or HonorAfterClose shows as Pre Open.
                    Select Case moActivation.MarketMode
                        Case MarketMode.Open
                            Me.cboMarketMode.SelectedIndex = 1
                        Case MarketMode.HonorAfterClose
                            ' Index 2 is present only if InitDialog added Pre Closed for this
                            ' market.
                            Me.cboMarketMode.SelectedIndex = 2
                        Case Else
                            Me.cboMarketMode.SelectedIndex = 0
                    End Select

                    '  Get the cancel delay from activation
                    If moActivation.CancelDelay > 0 Then
                        Me.CancelOrderTime.TimeLapse = moActivation.CancelDelay
                        Me.CancelOrderTime.ActivationTimeType = ActivationTimeType.TimeLapse
                    ElseIf moActivation.CancelTime.Ticks > 0 Then
                        Me.CancelOrderTime.DateTime = moActivation.CancelTime
                        Me.CancelOrderTime.ActivationTimeType = ActivationTimeType.DateTime
                    Else
                        Me.CancelOrderTime.ActivationTimeType = ActivationTimeType.None
                    End If


                ' Both market-price types come from either the Bid or the Offer radio. The stored
                ' BidOffer picks which one, and any value other than Bid selects Offer.
                Case ActivationType.AtMarketPriceAbove, ActivationType.AtMarketPriceBelow

                    If moActivation.BidOffer = BidOffer.Bid Then
                        If Not brbBidPrice.Checked Then brbBidPrice.Checked = True
                    Else
                        If Not brbOfferPrice.Checked Then brbOfferPrice.Checked = True
                    End If

                    ' Implied is shown again for bid and offer, since the trade branch may have
                    ' hidden it.
                    lblImplied.Visible = True
                    bcbImplied.Visible = True

                    ' The direction is checked before the price is set, for the same reason as in
                    ' the trade case.
                    If moActivation.Type = ActivationType.AtMarketPriceAbove Then
                        If Not brbAtAbove.Checked Then brbAtAbove.Checked = True
                    Else
                        If Not brbAtBelow.Checked Then brbAtBelow.Checked = True
                    End If

                    numTriggerPrice.Market = moMarket

                    '  Get trigger price
                    If Not moActivation.Price Is Nothing Then
                        Me.numTriggerPrice.Value = moActivation.Price
                    Else
                        ' Set Dialog Default
                        Me.numTriggerPrice.Value = moMarket.DefaultPrice
                    End If

                    '  Get Volume
                    Me.numVolume.Value = Math.Max(1, moActivation.Volume)

                    '  Get Implied
                    Me.bcbImplied.Checked = moActivation.Implied

                    '  Get Cancel Trigger price order delay
                    If moActivation.ActCancelDelay > 0 Then
                        Me.CancelActivationTime.TimeLapse = moActivation.ActCancelDelay
                        Me.CancelActivationTime.ActivationTimeType = ActivationTimeType.TimeLapse
                    ElseIf moActivation.ActCancelTime.Ticks > 0 Then
                        Me.CancelActivationTime.DateTime = moActivation.ActCancelTime
                        Me.CancelActivationTime.ActivationTimeType = ActivationTimeType.DateTime
                    Else
                        Me.CancelActivationTime.ActivationTimeType = ActivationTimeType.None
                    End If

                    If moActivation.CancelDelay > 0 Then
                        Me.CancelOrderTime.TimeLapse = moActivation.CancelDelay
                        Me.CancelOrderTime.ActivationTimeType = ActivationTimeType.TimeLapse
                    ElseIf moActivation.CancelTime.Ticks > 0 Then
                        Me.CancelOrderTime.DateTime = moActivation.CancelTime
                        Me.CancelOrderTime.ActivationTimeType = ActivationTimeType.DateTime
                    Else
                        Me.CancelOrderTime.ActivationTimeType = ActivationTimeType.None
                    End If

            End Select

        End If

        '  Need to set the default radio button to market mode
        If Not moMarket Is Nothing Then
            ' Runs after any restore. If no type radio ended up checked, Market Mode is the
            ' default when the market supports ActivateAtMarketMode. Otherwise that option is
            ' disabled and Time is checked instead. Either assignment fires
            ' ActivationType_CheckedChanged, so the tabs get built.
            If Not brbTime.Checked And Not brbMarketMode.Checked And Not brbTradePrice.Checked _
                And Not brbBidPrice.Checked And Not brbOfferPrice.Checked Then
                If moMarket.IsOrderTypeSupported(OrderType.ActivateAtMarketMode) Then
                    brbMarketMode.Checked = True
                Else
                    brbMarketMode.Enabled = False
                    brbTime.Checked = True
                End If

            End If
        End If


        '  If we have NEITHER a market or an activation disable everything
        '  (need to do this for the widget support where we have no market or activation)
        If moMarket Is Nothing AndAlso moActivation Is Nothing Then
            ' Init stores values only when given a market, so both fields are Nothing only when
            ' Init never stored anything. The dialog is then left view-only.
            pnlRight.Enabled = False
            pnlActivationType.Enabled = False
            bbOK.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Closing without OK raises no event, so the caller keeps its previous activation.
    ''' </summary>
    Private Sub bbCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' A fresh Activation is built from the controls for every type rather than the existing one
    ''' being edited. Values the dialog does not show are therefore not carried over.
    ''' </summary>
    Private Sub bbOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbOK.Click

        '  ACTIVATION DEFINITIONS
        '  Time                        - activation.submittime
        '  Market Mode                 - activation.markermode
        '  Trade Price                 - activation.type
        '  Bid/Offer                   - activation.bidoffer
        '  Price Trigger at market     - activation.type

        '  Cancelativation delay       - activation.activcanceldelay

        '  Cancel Order delay          - activation.canceldelay


        '  SELECT ORDER OR PRICE TRIGGER 
        Select Case True

            ' For each time control, the TimeLapse type writes the delay. Any other type,
            ' including None, writes the control's DateTime.
            Case brbTime.Checked
                ' Each new Activation is created for the stored market with the type that matches
                ' the checked radio.
                moActivation = New APIPlus.Activation(moMarket, ActivationType.AtTime)

                '  Get the submit delay from dialog box
                If Me.ActivationTime.ActivationTimeType = ActivationTimeType.TimeLapse Then
                    moActivation.SubmitDelay = Me.ActivationTime.TimeLapse
                Else
                    moActivation.SubmitTime = Me.ActivationTime.DateTime
                End If

                '  Get the cancel delay from dialog box
                If Me.CancelOrderTime.ActivationTimeType = ActivationTimeType.TimeLapse Then
                    moActivation.CancelDelay = Me.CancelOrderTime.TimeLapse
                Else
                    moActivation.CancelTime = Me.CancelOrderTime.DateTime
                End If

            Case brbMarketMode.Checked = True
                moActivation = New APIPlus.Activation(moMarket, ActivationType.AtMarketMode)

                ' Maps the combo index back to the mode, in the same order as InitDialog. An index
                ' outside 0 to 2 leaves the MarketMode the constructor set.
                Select Case Me.cboMarketMode.SelectedIndex
                    Case 0
                        moActivation.MarketMode = MarketMode.PreOpen
                    Case 1
                        moActivation.MarketMode = MarketMode.Open
                    Case 2
                        moActivation.MarketMode = MarketMode.HonorAfterClose
                End Select

                '  Get the cancel delay from dialog box
                If Me.CancelOrderTime.ActivationTimeType = ActivationTimeType.TimeLapse Then
                    moActivation.CancelDelay = Me.CancelOrderTime.TimeLapse
                Else
                    moActivation.CancelTime = Me.CancelOrderTime.DateTime
                End If

            ' The trade price trigger uses the TradeAt types, with direction taken from
            ' At-or-Above. Anything else, including no direction checked, becomes TradeAtBelow.
            Case brbTradePrice.Checked = True

                '  PRICE TRIGGERED ORDER
                If brbAtAbove.Checked Then
                    moActivation = New APIPlus.Activation(moMarket, ActivationType.TradeAtAbove)
                Else
                    moActivation = New APIPlus.Activation(moMarket, ActivationType.TradeAtBelow)
                End If

                '  Get trigger price
                moActivation.Price = Me.numTriggerPrice.ValueAsPrice

                ' Volume is assigned only when above 1, so a volume of 1 leaves whatever the
                ' Activation constructor set.
                Dim liVolume As Int32 = Me.numVolume.Value
                If liVolume > 1 Then moActivation.Volume = liVolume

                '  Get cancel price trigger delay from dialog box
                If Me.CancelActivationTime.ActivationTimeType = ActivationTimeType.TimeLapse Then
                    ' The activation cancel time is read only for price types, matching the tabs
                    ' CreateTabs adds for them.
                    moActivation.ActCancelDelay = Me.CancelActivationTime.TimeLapse
                Else
                    moActivation.ActCancelTime = Me.CancelActivationTime.DateTime
                End If

                '  Get the cancel delay from dialog box
                If Me.CancelOrderTime.ActivationTimeType = ActivationTimeType.TimeLapse Then
                    moActivation.CancelDelay = Me.CancelOrderTime.TimeLapse
                Else
                    moActivation.CancelTime = Me.CancelOrderTime.DateTime
                End If

            ' Bid and offer triggers share the AtMarketPrice types and differ only in the BidOffer
            ' value set below.
            Case brbBidPrice.Checked = True

                '  BID PRICE TRIGGERED ORDER
                If brbAtAbove.Checked Then
                    moActivation = New APIPlus.Activation(moMarket, ActivationType.AtMarketPriceAbove)
                Else
                    moActivation = New APIPlus.Activation(moMarket, ActivationType.AtMarketPriceBelow)
                End If

                '  Get trigger price
                moActivation.Price = Me.numTriggerPrice.ValueAsPrice

                Dim liVolume As Int32 = Me.numVolume.Value
                If liVolume > 1 Then moActivation.Volume = liVolume

                ' Bid marks the trigger as watching the bid side. SetupDialog reads this back to
                ' choose the Bid radio.
                moActivation.BidOffer = BidOffer.Bid
                ' Implied is copied for bid and offer triggers only. The trade branch never sets
                ' it.
                moActivation.Implied = Me.bcbImplied.Checked

                '  Get cancel price trigger delay from dialog box
                If Me.CancelActivationTime.ActivationTimeType = ActivationTimeType.TimeLapse Then
                    moActivation.ActCancelDelay = Me.CancelActivationTime.TimeLapse
                Else
                    moActivation.ActCancelTime = Me.CancelActivationTime.DateTime
                End If

                '  Get the cancel delay from dialog box
                If Me.CancelOrderTime.ActivationTimeType = ActivationTimeType.TimeLapse Then
                    moActivation.CancelDelay = Me.CancelOrderTime.TimeLapse
                Else
                    moActivation.CancelTime = Me.CancelOrderTime.DateTime
                End If

            Case brbOfferPrice.Checked = True

                '  OFFER PRICE TRIGGERED ORDER
                If brbAtAbove.Checked Then
                    moActivation = New APIPlus.Activation(moMarket, ActivationType.AtMarketPriceAbove)
                Else
                    moActivation = New APIPlus.Activation(moMarket, ActivationType.AtMarketPriceBelow)
                End If

                '  Get trigger price
                moActivation.Price = Me.numTriggerPrice.ValueAsPrice

                Dim liVolume As Int32 = Me.numVolume.Value
                If liVolume > 1 Then moActivation.Volume = liVolume

                ' Offer marks the trigger as watching the offer side. Any non-Bid value restores
                ' as the Offer radio.
                moActivation.BidOffer = BidOffer.Offer
                moActivation.Implied = Me.bcbImplied.Checked

                '  Get cancel price trigger delay from dialog box
                If Me.CancelActivationTime.ActivationTimeType = ActivationTimeType.TimeLapse Then
                    moActivation.ActCancelDelay = Me.CancelActivationTime.TimeLapse
                Else
                    moActivation.ActCancelTime = Me.CancelActivationTime.DateTime
                End If

                '  Get the cancel delay from dialog box
                If Me.CancelOrderTime.ActivationTimeType = ActivationTimeType.TimeLapse Then
                    moActivation.CancelDelay = Me.CancelOrderTime.TimeLapse
                Else
                    moActivation.CancelTime = Me.CancelOrderTime.DateTime
                End If


            ' A blank activation, built from the market alone.
            Case brbNone.Checked = True

                '  BLANK ACTIVATION
                moActivation = New APIPlus.Activation(moMarket)

        End Select

        ' The new activation's own IsValid decides the outcome. If valid, the event is raised and
        ' the form closes. If not, the dialog stays open with the first validation message and its
        ' border shown.
        If moActivation.IsValid Then
            RaiseEvent ActivationChanged(moActivation)
            Me.Close()
        Else
            Me.txtValidationMessages.Text = moActivation.ValidationMessages.FirstMessageText
            Me.txtValidationMessages.Visible = True
            Me.pnlBorder.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Handles all five type radios. CheckedChanged fires for the button being unchecked too, so
    ''' the Checked test makes the body run once per switch, for the newly checked button.
    ''' </summary>
    Private Sub ActivationType_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles brbTime.CheckedChanged, brbTradePrice.CheckedChanged _
                                                                                    , brbBidPrice.CheckedChanged, brbOfferPrice.CheckedChanged, brbMarketMode.CheckedChanged

        If CType(sender, APIPlus.BetterRadioButton2).Checked Then

            ' Rebuilds the tabs for the new type before the controls on them are reset.
            CreateTabs()

            ' Clears any message from a failed OK, since it described the previous type.
            ClearMessages()

            ' Both cancel times go back to None on every type change. SetupDialog relies on
            ' assigning its restored values after this runs.
            Me.CancelActivationTime.ActivationTimeType = ActivationTimeType.None
            Me.CancelOrderTime.ActivationTimeType = ActivationTimeType.None

            ' Switching to a price type that does not match the current activation, or with no
            ' direction checked, clears the direction and price, and keeps OK disabled until a
            ' direction is picked. Bid and
            ' Offer both map to the AtMarketPrice types, so switching between them keeps the
            ' entered values.
            If ((sender Is brbTradePrice AndAlso (moActivation Is Nothing OrElse _
                Not (moActivation.Type = ActivationType.TradeAtAbove OrElse moActivation.Type = ActivationType.TradeAtBelow))) OrElse _
                (sender Is brbBidPrice AndAlso (moActivation Is Nothing OrElse _
                Not (moActivation.Type = ActivationType.AtMarketPriceAbove OrElse moActivation.Type = ActivationType.AtMarketPriceBelow))) OrElse _
                (sender Is brbOfferPrice AndAlso (moActivation Is Nothing OrElse _
                Not (moActivation.Type = ActivationType.AtMarketPriceAbove OrElse moActivation.Type = ActivationType.AtMarketPriceBelow))) OrElse _
                ((sender Is brbTradePrice OrElse sender Is brbBidPrice OrElse sender Is brbOfferPrice) AndAlso _
                Not brbAtAbove.Checked AndAlso Not brbAtBelow.Checked)) Then

                ' Clearing the direction and price forces the user to pick At-or-Above or
                ' At-or-Below, whose handlers load a default price and re-enable the inputs and
                ' OK.
                If brbAtAbove.Checked Then brbAtAbove.Checked = False
                If brbAtBelow.Checked Then brbAtBelow.Checked = False
                Me.numTriggerPrice.Value = Nothing

                ' Volume and implied follow the price control's enabled state, so all three stay
                ' disabled until a direction is picked.
                If Me.numTriggerPrice.Enabled Then Me.numTriggerPrice.Enabled = False
                Me.numVolume.Enabled = Me.numTriggerPrice.Enabled
                Me.bcbImplied.Enabled = Me.numTriggerPrice.Enabled

                If bbOK.Enabled Then bbOK.Enabled = False

                ' Implied is shown only for bid and offer triggers. For a trade trigger both the
                ' label and the checkbox are hidden.
                lblImplied.Visible = brbBidPrice.Checked OrElse brbOfferPrice.Checked
                bcbImplied.Visible = brbBidPrice.Checked OrElse brbOfferPrice.Checked

            Else

                ' Time and Market Mode always land here, as does a price type whose current
                ' activation matches and has a direction. OK becomes available.
                If Not bbOK.Enabled Then bbOK.Enabled = True

            End If

        End If
    End Sub

    ''' <summary>
    ''' Picking None commits at once: a blank activation is raised and the form closes, with no OK
    ''' press and no IsValid check.
    ''' </summary>
    Private Sub brbNone_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles brbNone.CheckedChanged

        moActivation = New APIPlus.Activation(moMarket)
        RaiseEvent ActivationChanged(moActivation)
        Me.Close()

    End Sub

    ''' <summary>
    ''' The default for At or Above is taken in order: the displayed best offer, then the last
    ''' trade, then the settlement price, otherwise empty. For example, with no offer in depth but a
    ''' last trade, the last trade price is used.
    ''' </summary>
    Private Sub brbAtAbove_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles brbAtAbove.CheckedChanged

        '  Get default value from depth, trade or settlement
        If Not moMarket Is Nothing Then
            Dim loDepth As APIPlus.MarketDepth = moMarket.GetDepth
            Dim loTrade As APIPlus.MarketTrade = moMarket.GetTrade
            Dim loSettlement As APIPlus.MarketSettlement = moMarket.GetSettlement

            ' The market is assigned to the price control before the default Value is set.
            Me.numTriggerPrice.Market = moMarket
            '  BEST OFFER
            If loDepth.DisplayBestOffer.Price IsNot Nothing Then
                Me.numTriggerPrice.Value = loDepth.DisplayBestOffer.Price
                'LAST TRADE
            ElseIf loTrade.LastTrade.Price IsNot Nothing Then
                Me.numTriggerPrice.Value = loTrade.LastTrade.Price
                'SETTLEMENT PRICE
            ElseIf loSettlement.Price IsNot Nothing Then
                Me.numTriggerPrice.Value = loSettlement.Price
            Else
                Me.numTriggerPrice.Value = Nothing
            End If

        End If

        ' A direction is now chosen, so OK and the price, volume and implied inputs are enabled.
        If Not bbOK.Enabled Then bbOK.Enabled = True

        If Not Me.numTriggerPrice.Enabled Then Me.numTriggerPrice.Enabled = True
        Me.numVolume.Enabled = Me.numTriggerPrice.Enabled
        Me.bcbImplied.Enabled = Me.numTriggerPrice.Enabled


    End Sub

    ''' <summary>
    ''' Mirrors brbAtAbove_CheckedChanged but starts from the displayed best bid, then falls back to
    ''' the last trade, then settlement, otherwise empty.
    ''' </summary>
    Private Sub brbAtBelow_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles brbAtBelow.CheckedChanged

        '  Get default value from depth, trade or settlement
        If Not moMarket Is Nothing Then
            Dim loDepth As APIPlus.MarketDepth = moMarket.GetDepth
            Dim loTrade As APIPlus.MarketTrade = moMarket.GetTrade
            Dim loSettlement As APIPlus.MarketSettlement = moMarket.GetSettlement

            Me.numTriggerPrice.Market = moMarket

            '  BEST BID
            If loDepth.DisplayBestBid.Price IsNot Nothing Then
                Me.numTriggerPrice.Value = loDepth.DisplayBestBid.Price
            ElseIf loTrade.LastTrade.Price IsNot Nothing Then
                Me.numTriggerPrice.Value = loTrade.LastTrade.Price
            ElseIf loSettlement.Price IsNot Nothing Then
                Me.numTriggerPrice.Value = loSettlement.Price
            Else
                Me.numTriggerPrice.Value = Nothing
            End If

        End If

        ' OK and the price inputs are re-enabled as in the At-or-Above handler.
        If Not bbOK.Enabled Then bbOK.Enabled = True

        If Not Me.numTriggerPrice.Enabled Then Me.numTriggerPrice.Enabled = True
        Me.numVolume.Enabled = Me.numTriggerPrice.Enabled
        Me.bcbImplied.Enabled = Me.numTriggerPrice.Enabled

    End Sub

    ''' <summary>
    ''' Hides the validation box and its border together. It is called on Display, on each type
    ''' change and on changes to the wired time pickers.
    ''' </summary>
    Private Sub ClearMessages()
        Me.txtValidationMessages.Text = ""
        Me.txtValidationMessages.Visible = False
        pnlBorder.Visible = False
    End Sub

    ''' <summary>
    ''' Only ActivationTime and CancelActivationTime are wired here. Editing CancelOrderTime leaves
    ''' an existing message visible.
    ''' </summary>
    Private Sub DateTime_ValueChanged() Handles ActivationTime.ValueChanged, CancelActivationTime.ValueChanged
        ClearMessages()
    End Sub

    ''' <summary>
    ''' Each tab item's Tag is the group box assigned in CreateTabs. The group boxes are stacked, so
    ''' bringing one to the front is what shows it.
    ''' </summary>
    Private Sub ddTabs_CheckedChanged(ByVal sender As System.Object, ByVal poDropDownItem As DropDownItem) Handles ddTabs.CheckedChanged

        '  BRING TO THE FRONT THE SELECTED TAB GRIDVIEW
        Me.SuspendLayout()
        ' An item without a Tag changes nothing. A non-null Tag must be a GroupBox, or the CType
        ' throws.
        If poDropDownItem.Tag IsNot Nothing Then
            Dim loGB As GroupBox = CType(poDropDownItem.Tag, GroupBox)
            loGB.BringToFront()
        End If
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Restores the XMouse value saved by Display, whether the form was closed by OK, Cancel or
    ''' None.
    ''' </summary>
    Private Sub frmActivation_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        GlobalCore.Settings.ContractSettings.XMouse = mblnXMouse
    End Sub

    ''' <summary>
    ''' Loads the localized captions through ResourceManager, keyed by this form's type and the
    ''' English text.
    ''' </summary>
    Protected Sub InitializeScreenText()

        grpActivationType.Text = ResourceManager.GetResourceString(Me.GetType, "Activation Type")
        Me.brbNone.Text = ResourceManager.GetResourceString(Me.GetType, "None")
        Me.brbTradePrice.Text = ResourceManager.GetResourceString(Me.GetType, "Trade")
        Me.brbBidPrice.Text = ResourceManager.GetResourceString(Me.GetType, "Bid")
        Me.brbOfferPrice.Text = ResourceManager.GetResourceString(Me.GetType, "Offer")
        Me.brbMarketMode.Text = ResourceManager.GetResourceString(Me.GetType, "Market Mode")
        brbTime.Text = ResourceManager.GetResourceString(Me.GetType, "Time")

        Me.grpActivationTime.Text = ResourceManager.GetResourceString(Me.GetType, "Time")
        Me.grpMarketMode.Text = ResourceManager.GetResourceString(Me.GetType, "Market Mode")
        Me.grpPrice.Text = ResourceManager.GetResourceString(Me.GetType, "Price")

        Me.brbAtBelow.Text = ResourceManager.GetResourceString(Me.GetType, "At or Below")
        Me.brbAtAbove.Text = ResourceManager.GetResourceString(Me.GetType, "At or Above")

        bbOK.Text = ResourceManager.GetResourceString(Me.GetType, "OK")
        bbCancel.Text = ResourceManager.GetResourceString(Me.GetType, "Cancel")

        ' Starts the validation box empty. Its visibility is controlled by ClearMessages and
        ' bbOK_Click.
        Me.txtValidationMessages.Text = ""

        Me.grpCancelActivationTime.Text = ResourceManager.GetResourceString(Me.GetType, "Activation Cancel Time")
        Me.grpCancelOrderTime.Text = ResourceManager.GetResourceString(Me.GetType, "Order Cancel Time")
        Me.lblVolume.Text = ResourceManager.GetResourceString(Me.GetType, "Volume")
        Me.lblPrice.Text = ResourceManager.GetResourceString(Me.GetType, "Trade Price")
        Me.lblAtLeast.Text = ResourceManager.GetResourceString(Me.GetType, "At Least")

    End Sub

End Class
