Imports System.Xml
Imports DALLEDEX.APIPlus

''' <summary>
''' The OCO ticket's working part: the ticket is filled from an order submit (NewOCO, NewAutoOCO)
''' or from a linked working order (ReviseOrder, PullOrder); its fields write straight into the
''' submit's or revise's actions, which validate themselves (OrderSubmit / OrderRevise).
''' OCO: a limit and a stop on one side. AutoOCO: a trigger order and a held limit and stop on the
''' other side, with zero volume.
''' </summary>
Partial Public Class OCOOrderTicket

#Region " Members "
    ''' <summary>
    ''' The four type names serve as the drop-down item names, the resource keys for their captions
    ''' and the values the type handlers switch on, so renaming one changes all three uses.
    ''' </summary>
    Private Const cstrTypeMarket As String = "Market"
    Private Const cstrTypeLimit As String = "Limit"
    Private Const cstrTypeStop As String = "Stop"
    Private Const cstrTypeStopLimit As String = "Stop Limit"
    ''' <summary>
    ''' TicketSize adds this same height for the button bar that PopulateDisplay docks at the
    ''' bottom, so the two stay in step.
    ''' </summary>
    Private Const ciButtonsHeight As Integer = 30

    Private WithEvents pnlButtons As Panel
    Private WithEvents btnSubmit As Button
    Private WithEvents btnCancel As Button
    ''' <summary>
    ''' Set only by PullOrder, to the same OrderRevise object that moRevise holds. When it is not
    ''' Nothing, the title, ValidateTicket and SubmitTicket take the pull path. Init and ReviseOrder
    ''' clear it.
    ''' </summary>
    Private moPull As OrderRevise
    ''' <summary>
    ''' True while code is writing actions into the controls. Every change handler exits while it is
    ''' set, so the values being shown are not written back into the actions they came from.
    ''' </summary>
    Private mblnDisplaying As Boolean
#End Region

#Region " Properties "
    Public ReadOnly Property Mode() As OrderTicketMode
        Get
            Return meMode
        End Get
    End Property

    ''' <summary>OCO_TICKET or AUTOOCO (None until Init).</summary>
    Public Property OrderLink() As OrderLink
        Get
            Return meOrderLink
        End Get
        Set(ByVal value As OrderLink)
            meOrderLink = value
        End Set
    End Property

    ''' <summary>The ticket's title: the kind, the action and the market.</summary>
    Public ReadOnly Property Description() As String
        Get
            Dim lsKind As String = If(IsAutoOCO(), ResourceManager.GetResourceString(Me.GetType(), "AutoOCO"), ResourceManager.GetResourceString(Me.GetType(), "OCO"))
            Dim lsAction As String
            ' A pull is loaded through ReviseOrder, so it is tested before the mode and gets the
            ' Pull wording.
            If moPull IsNot Nothing Then
                lsAction = ResourceManager.GetResourceString(Me.GetType(), "Pull")
            ElseIf meMode = OrderTicketMode.ReviseOrders Then
                lsAction = ResourceManager.GetResourceString(Me.GetType(), "Revise")
            Else
                lsAction = ResourceManager.GetResourceString(Me.GetType(), "New")
            End If
            ' Before NewOCO, NewAutoOCO or ReviseOrder has loaded anything there is no market, so
            ' the title leaves it out.
            If moMarket Is Nothing Then Return String.Format("{0} {1}", lsAction, lsKind)
            Return String.Format("{0} {1} - {2}", lsAction, lsKind, moMarket.Display.Description(True))
        End Get
    End Property

    ''' <summary>
    ''' The size the ticket needs for its link and mode: the top bar, the panels (at least the mode's
    ''' height, and as tall as the rows and summary the tallest of them shows) and the buttons.
    ''' </summary>
    Public ReadOnly Property TicketSize() As Size
        Get
            Dim liHeight As Integer
            Dim liWidth As Integer
            Dim laPanels As Control()
            If IsAutoOCO() Then
                liHeight = If(meMode = OrderTicketMode.ReviseOrders, DEF_AOCORevisePullHeight, DEF_AOCOFullHeight)
                ' The width is the sum of the visible panels' widths, raised to the minimum when
                ' narrower. For example, panels of 200 each give 600 against a minimum of 500, so
                ' the result is 600.
                liWidth = Math.Max(DEF_AOCOMinWidth, pnlTrigger.Width + pnlLimit.Width + pnlStop.Width)
                laPanels = {pnlTrigger, pnlLimit, pnlStop}
            Else
                liHeight = If(meMode = OrderTicketMode.ReviseOrders, DEF_OCORevisePullHeight, DEF_OCOFullHeight)
                liWidth = Math.Max(DEF_OCOMinWidth, pnlLimit.Width + pnlStop.Width)
                laPanels = {pnlLimit, pnlStop}
            End If
            ' The tallest panel's shown height can only raise the mode's base height, never lower
            ' it.
            liHeight = Math.Max(liHeight, laPanels.Max(Function(p) ShownHeight(p)))
            ' The total height is the top bar plus the panels plus the button bar.
            Return New Size(liWidth, pnlTop.Height + liHeight + ciButtonsHeight)
        End Get
    End Property

    ''' <summary>The height of a panel's rows (docked at its top) and of its summary's text under them, with the panel's padding.</summary>
    Private Shared Function ShownHeight(ByVal poPanel As Control) As Integer
        ' The count starts from the panel's top and bottom padding.
        Dim liHeight As Integer = poPanel.Padding.Vertical
        For Each loControl As Control In poPanel.Controls
            If loControl.Dock = DockStyle.Top Then liHeight += loControl.Height
            ' The fill control is measured at its current width with an open height, so wrapped
            ' summary text counts in full. It gets at least one font line even when empty.
            If loControl.Dock = DockStyle.Fill Then liHeight += Math.Max(loControl.Font.Height, loControl.GetPreferredSize(New Size(loControl.Width, 0)).Height)
        Next
        Return liHeight
    End Function
#End Region

#Region " Init "
    ''' <summary>Empties the ticket and lays it out for the mode and link.</summary>
    Public Sub Init(ByVal peMode As OrderTicketMode, ByVal peOrderLink As OrderLink)
        ' This clears every loaded submit, revise, pull and market, so nothing carries over from
        ' the previous order.
        meMode = peMode
        meOrderLink = peOrderLink
        moSubmit = Nothing
        moRevise = Nothing
        moPull = Nothing
        moMarket = Nothing
        ' The ticket stays disabled until NewOCO, NewAutoOCO, ReviseOrder or PullOrder loads
        ' actions and enables it.
        Me.Enabled = False
        LayoutPanels()
        lblTriggerSummary.Text = ""
        lblLimitSummary.Text = ""
        lblStopSummary.Text = ""
    End Sub

    Private Function IsAutoOCO() As Boolean
        ' Both the standard and the non-standard AutoOCO links get the three-panel layout and the
        ' trigger logic.
        Return meOrderLink = OrderLink.AutoOCO OrElse meOrderLink = OrderLink.NonStandardAutoOCO
    End Function

    Private Sub LayoutPanels()
        Dim lblnRevise As Boolean = (meMode = OrderTicketMode.ReviseOrders)
        ' Layout is suspended so that the visibility and width changes settle in one pass.
        Me.SuspendLayout()
        If IsAutoOCO() Then
            pnlTrigger.Visible = True
            pnlLimit.Width = pnlLimitWidthAOCO
            pnlStop.Width = pnlStopWidthAOCO
            ' In AutoOCO the trigger panel takes the same width as the limit panel.
            pnlTrigger.Width = pnlLimitWidthAOCO
        Else
            pnlTrigger.Visible = False
            pnlLimit.Width = pnlLimitWidthOCO
            pnlStop.Width = pnlStopWidthOCO
        End If
        ' A revision keeps prices only: side, open/close and time type are the working orders'.
        c1cBuySell.Enabled = Not lblnRevise
        c1cOpenClose.Enabled = Not lblnRevise
        bcbGTC.Enabled = Not lblnRevise
        ddTriggerPriceType.Enabled = Not lblnRevise
        ddStopPriceType.Enabled = Not lblnRevise
        bcbMIT.Enabled = Not lblnRevise
        Me.ResumeLayout()
    End Sub
#End Region

#Region " PopulateDisplay "
    ''' <summary>Fills the lists and type strips and adds the Submit / Cancel bar.</summary>
    Private Sub PopulateDisplay()
        c1cBuySell.Items.Clear()
        ' The enum values themselves are the items, so the handlers can test and cast SelectedItem
        ' as BuySell directly.
        c1cBuySell.Items.Add(BuySell.Buy)
        c1cBuySell.Items.Add(BuySell.Sell)
        c1cBuySell.DropDownStyle = ComboBoxStyle.DropDownList

        c1cOpenClose.Items.Clear()
        ' GetValues gives one entry per enum name. Distinct keeps one item per value, so names
        ' that share a value do not show twice.
        For Each leOpenClose As OpenClose In [Enum].GetValues(GetType(OpenClose)).Cast(Of OpenClose)().Distinct()
            c1cOpenClose.Items.Add(leOpenClose)
        Next
        c1cOpenClose.DropDownStyle = ComboBoxStyle.DropDownList

        ' The trigger can be any of the four types, while the stop leg offers only Stop and Stop
        ' Limit.
        ddTriggerPriceType.SetTabs({TypeItem(cstrTypeMarket, "Trigger"), TypeItem(cstrTypeLimit, "Trigger"), TypeItem(cstrTypeStop, "Trigger"), TypeItem(cstrTypeStopLimit, "Trigger")})
        ddStopPriceType.SetTabs({TypeItem(cstrTypeStop, "Stop"), TypeItem(cstrTypeStopLimit, "Stop")})

        ' The bar's height is the same constant that TicketSize reserves for it.
        pnlButtons = New Panel With {.Dock = DockStyle.Bottom, .Height = ciButtonsHeight}
        btnCancel = New Button With {.Text = ResourceManager.GetResourceString(Me.GetType(), "Cancel"), .Dock = DockStyle.Right, .Width = 80}
        btnSubmit = New Button With {.Text = ResourceManager.GetResourceString(Me.GetType(), "Submit"), .Dock = DockStyle.Right, .Width = 80}
        pnlButtons.Controls.Add(btnSubmit)
        ' Both buttons dock right. In WinForms the control added last is docked first, so Cancel
        ' sits rightmost with Submit to its left.
        pnlButtons.Controls.Add(btnCancel)
        Me.Controls.Add(pnlButtons)
    End Sub

    Private Function TypeItem(ByVal psName As String, ByVal psList As String) As DropDownItem
        ' The type name is the resource key, and its text fills both display strings of the item.
        Dim lsText As String = ResourceManager.GetResourceString(Me.GetType(), psName)
        Return New DropDownItem(psName, psList, lsText, lsText)
    End Function
#End Region

#Region " New orders "
    ''' <summary>An OCO from the clicked order: a limit and a stop of its side, volume and account.</summary>
    Public Sub NewOCO(ByVal poOrderSubmit As OrderSubmit)
        ' Only the first action of the clicked submit is used. A null or empty submit leaves the
        ' ticket as it was.
        Dim loFirst As OrderSubmitAction = FirstAction(poOrderSubmit)
        If loFirst Is Nothing Then Exit Sub
        moMarket = loFirst.Market
        ' The ticket's legs go into the submit obtained here, not into poOrderSubmit.
        Dim loSubmit As OrderSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.ScreenRight, OrderSourceMethod.OrderTicket)
        loSubmit.OrderLink = OrderLink.OCO
        ' The clicked order's limit price is used if it has one, else its stop price. Both legs
        ' start at that price: a clicked stop at 101 with no limit gives a limit at 101 and a stop
        ' at 101.
        Dim loPrice As Price? = If(loFirst.LimitPrice, loFirst.StopPrice)
        ' The limit leg is added before the stop leg, so moSubmit(0) is the limit when ShowSubmit
        ' reads the entry.
        loSubmit.Add(loFirst.Account, moMarket, loFirst.BuySell, PriceType.Limit, TimeType.Day, loFirst.Volume, poLimitPrice:=loPrice, poActivation:=New Activation(moMarket, ActivationType.Immediate))
        loSubmit.Add(loFirst.Account, moMarket, loFirst.BuySell, PriceType.StopMarket, TimeType.Day, loFirst.Volume, poStopPrice:=loPrice, poActivation:=New Activation(moMarket, ActivationType.Immediate))
        moSubmit = loSubmit
        ShowSubmit()
    End Sub

    ''' <summary>
    ''' An AutoOCO from the clicked order: it becomes the trigger, and a held limit (target) and a
    ''' held stop (loss) of the other side follow it once it fills.
    ''' </summary>
    Public Sub NewAutoOCO(ByVal poOrderSubmit As OrderSubmit)
        Dim loFirst As OrderSubmitAction = FirstAction(poOrderSubmit)
        If loFirst Is Nothing Then Exit Sub
        moMarket = loFirst.Market
        Dim loSubmit As OrderSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.ScreenRight, OrderSourceMethod.OrderTicket)
        loSubmit.OrderLink = OrderLink.AutoOCO
        ' The held legs take the side opposite the trigger: a Buy trigger gets a Sell limit and a
        ' Sell stop.
        Dim leOther As BuySell = If(loFirst.BuySell = BuySell.Buy, BuySell.Sell, BuySell.Buy)
        ' The trigger is added first and keeps the clicked order's type, time type, prices and
        ' trail. It is the first action without Hold, which is what GetTriggerAction looks for.
        loSubmit.Add(loFirst.Account, moMarket, loFirst.BuySell, loFirst.PriceType, loFirst.TimeType, loFirst.Volume, loFirst.LimitPrice, loFirst.StopPrice, poTrailPrice:=loFirst.TrailPrice, poActivation:=New Activation(moMarket, ActivationType.Immediate))
        Dim loPrice As Price? = If(loFirst.LimitPrice, loFirst.StopPrice)
        ' Zero volume with Hold activation. The volume handler skips these legs, so they keep zero
        ' while the trigger's volume changes.
        loSubmit.Add(loFirst.Account, moMarket, leOther, PriceType.Limit, TimeType.Day, 0, poLimitPrice:=loPrice, poActivation:=New Activation(moMarket, ActivationType.Hold))
        loSubmit.Add(loFirst.Account, moMarket, leOther, PriceType.StopMarket, TimeType.Day, 0, poStopPrice:=loPrice, poActivation:=New Activation(moMarket, ActivationType.Hold))
        moSubmit = loSubmit
        ShowSubmit()
    End Sub

    Private Function FirstAction(ByVal poOrderSubmit As OrderSubmit) As OrderSubmitAction
        If poOrderSubmit Is Nothing OrElse poOrderSubmit.Count = 0 Then Return Nothing
        Return poOrderSubmit(0)
    End Function

    Private Sub ShowSubmit()
        ' The pickers get the market first, so the prices written next use its decimals.
        SetMarket()
        mblnDisplaying = True
        Try
            Dim loLimit As OrderAction = GetLimitAction()
            ' The first action is the limit leg for an OCO and the trigger for an AutoOCO, since
            ' both are added first.
            Dim loEntry As OrderSubmitAction = moSubmit(0)
            numVolume.Value = loEntry.Volume
            c1cBuySell.SelectedItem = loEntry.BuySell
            c1cOpenClose.SelectedItem = loEntry.OpenClose
            bcbGTC.Checked = (loEntry.TimeType = TimeType.GoodTillCancel)
            ' MIT shows checked only when the limit leg's price type is MarketIfTouched. With no
            ' limit leg it is unchecked.
            bcbMIT.Checked = (loLimit IsNot Nothing AndAlso CType(loLimit, OrderSubmitAction).PriceType = PriceType.MarketIfTouched)
        Finally
            mblnDisplaying = False
        End Try
        ' DisplayActions must run before ValidateTicket, because validation may overwrite the stop
        ' summary that DisplayActions has just written.
        DisplayActions()
        Me.Enabled = True
        ' The panel rows have just changed height, so listeners are told to re-read TicketSize.
        RaiseSuggestedSizeChanged()
        ValidateTicket()
    End Sub
#End Region

#Region " Revise and pull "
    ''' <summary>Loads the order and the working orders linked with it for revision; False when none is working.</summary>
    Public Function ReviseOrder(ByVal poOrder As Order) As Boolean
        If poOrder Is Nothing Then Return False
        ' Each linked working order is added. When none is working this returns False before any
        ' state changes.
        Dim loRevise As OrderRevise = GlobalCore.Host.AccountData.OrderRevise()
        For Each loOrder As Order In LinkedOrders(poOrder)
            loRevise.Add(loOrder)
        Next
        If loRevise.Count = 0 Then Return False
        moMarket = poOrder.Market
        ' This clears any earlier pull so a plain revise is not sent as a pull. PullOrder sets it
        ' again after this returns.
        moPull = Nothing
        moRevise = loRevise
        SetMarket()
        mblnDisplaying = True
        Try
            ' This shows the remaining current volume of the clicked order, not its original
            ' volume.
            numVolume.Value = poOrder.CurrentVolume
            c1cBuySell.SelectedItem = poOrder.BuySell
            bcbGTC.Checked = (poOrder.TimeType = TimeType.GoodTillCancel)
        Finally
            mblnDisplaying = False
        End Try
        DisplayActions()
        Me.Enabled = True
        RaiseSuggestedSizeChanged()
        ValidateTicket()
        Return True
    End Function

    ''' <summary>Loads the order and its linked working orders; Submit then pulls them all.</summary>
    Public Sub PullOrder(ByVal poOrder As Order)
        If ReviseOrder(poOrder) Then
            ' Pull reuses the revise's order list. From here on ValidateTicket treats the ticket
            ' as valid and SubmitTicket pulls.
            moPull = moRevise
            btnSubmit.Text = ResourceManager.GetResourceString(Me.GetType(), "Pull")
            ' A pull sends no edits, so the volume and the price panels are locked.
            numVolume.Enabled = False
            pnlLimit.Enabled = False
            pnlStop.Enabled = False
            pnlTrigger.Enabled = False
        End If
    End Sub

    ''' <summary>The order and the working orders of its position that carry the same link.</summary>
    Private Function LinkedOrders(ByVal poOrder As Order) As List(Of Order)
        Dim loList As New List(Of Order)
        ' The clicked order is included only while it is still working.
        If poOrder.IsWorking Then loList.Add(poOrder)
        Dim loPosition As Position = Nothing
        Try
            ' A failed position lookup is logged as a warning, and only the clicked order (if
            ' working) is returned.
            loPosition = poOrder.Account.Positions(poOrder.Market)
        Catch ex As Exception
            TraceException(TraceLevel.Warning, ex, "", "")
        End Try
        ' An empty group id means the order is not linked, so no other orders are searched.
        If loPosition IsNot Nothing AndAlso Not String.IsNullOrEmpty(poOrder.OrdersLinked) Then
            For Each loOrder As Order In loPosition.Orders
                ' Orders match when they have the same link type and the same group id. The
                ' clicked order is skipped by reference so it is not added twice.
                If loOrder IsNot poOrder AndAlso loOrder.IsWorking AndAlso loOrder.OrderLink = poOrder.OrderLink AndAlso loOrder.OrdersLinked = poOrder.OrdersLinked Then
                    loList.Add(loOrder)
                End If
            Next
        End If
        Return loList
    End Function
#End Region

#Region " Actions shown in the panels "
    Private Function Actions() As OrderAction()
        ' A loaded submit wins over a revise. Nothing loaded gives an empty array, so all lookups
        ' return Nothing.
        If moSubmit IsNot Nothing Then Return moSubmit.ToArray()
        If moRevise IsNot Nothing Then Return moRevise.ToArray()
        Return New OrderAction() {}
    End Function

    ''' <summary>The AutoOCO's entry order (the first not held); Nothing on an OCO.</summary>
    Private Function GetTriggerAction() As OrderAction
        If Not IsAutoOCO() Then Return Nothing
        For Each loAction As OrderAction In Actions()
            ' The trigger is the first action whose activation is missing or is not Hold. For a
            ' revise this depends on the working orders' own activations.
            If loAction.Activation Is Nothing OrElse loAction.Activation.Type <> ActivationType.Hold Then Return loAction
        Next
        Return Nothing
    End Function

    Private Function GetLimitAction() As OrderAction
        For Each loAction As OrderAction In Actions()
            ' The limit leg is the first limit action that is not the trigger, so in an AutoOCO a
            ' limit-type trigger is never taken as the target.
            If loAction IsNot GetTriggerAction() AndAlso loAction.IsLimit Then Return loAction
        Next
        Return Nothing
    End Function

    Private Function GetStopAction() As OrderAction
        For Each loAction As OrderAction In Actions()
            If loAction IsNot GetTriggerAction() AndAlso loAction.IsStop Then Return loAction
        Next
        Return Nothing
    End Function

    ''' <summary>The price pickers take the market (their text takes its decimals: no price change).</summary>
    Private Sub SetMarket()
        mblnDisplaying = True
        ' Setting a picker's market can change its text and raise TextChanged. The guard keeps
        ' Prices_TextChanged from writing those values into the actions.
        For Each loPicker As NumPicker2 In {numLimitPrice, numStopStopPrice, numStopLimitPrice, numStopTrailPrice, numTriggerLimitPrice, numTriggerStopPrice, numTriggerTrailPrice}
            loPicker.Market = moMarket
        Next
        mblnDisplaying = False
        mblnGTCSupported = True
    End Sub

    Private Sub DisplayActions()
        mblnDisplaying = True
        Try
            Dim loLimit As OrderAction = GetLimitAction()
            Dim loStop As OrderAction = GetStopAction()
            ' LimitPrice is a nullable Price. The second .Value is the price's own numeric value.
            If loLimit IsNot Nothing AndAlso loLimit.LimitPrice.HasValue Then numLimitPrice.Value = loLimit.LimitPrice.Value.Value
            ' Rows are hidden by zero height rather than Visible, so ShownHeight counts them as
            ' nothing. A shown row is its picker's height plus 6.
            pnlLimitLimitPrice.Height = If(loLimit Is Nothing, 0, numLimitPrice.Height + 6)
            If loStop IsNot Nothing Then
                If loStop.StopPrice.HasValue Then numStopStopPrice.Value = loStop.StopPrice.Value.Value
                If loStop.LimitPrice.HasValue Then numStopLimitPrice.Value = loStop.LimitPrice.Value.Value
                If loStop.TrailPrice.HasValue Then numStopTrailPrice.Value = loStop.TrailPrice.Value.Value
                ddStopPriceType.SelectItem(If(loStop.IsLimit, cstrTypeStopLimit, cstrTypeStop))
                ' Trailing shows checked only for a trail price that is present and nonzero.
                bcbStopTrailing.Checked = loStop.TrailPrice.HasValue AndAlso loStop.TrailPrice.Value.Value <> 0
            End If
            pnlStopStopPrice.Height = If(loStop Is Nothing, 0, numStopStopPrice.Height + 6)
            pnlStopLimitPrice.Height = If(loStop IsNot Nothing AndAlso loStop.IsLimit, numStopLimitPrice.Height + 6, 0)
            ' The trailing row follows the checkbox, which was just set from the stop leg when
            ' there is one.
            pnlStopTrailingPrice.Height = If(bcbStopTrailing.Checked, numStopTrailPrice.Height + 6, 0)
            lblLimitSummary.Text = If(loLimit Is Nothing, "", loLimit.GetOrderTypeSummary())
            lblStopSummary.Text = If(loStop Is Nothing, "", loStop.GetOrderTypeSummary())
        Finally
            mblnDisplaying = False
        End Try
        ' The trigger is drawn after this guard is released, and it sets its own guard.
        DisplayTriggerAction()
        ResizeActivationBox()
    End Sub

    Private Sub DisplayTriggerAction()
        Dim loTrigger As OrderAction = GetTriggerAction()
        mblnDisplaying = True
        Try
            If loTrigger Is Nothing Then
                pnlTriggerLimit.Height = 0
                pnlTriggerStop.Height = 0
                pnlTriggerTrail.Height = 0
                lblTriggerSummary.Text = ""
                ' Exit Sub inside the Try still runs the Finally, so the guard is cleared.
                Exit Sub
            End If
            ' The type is worked out from the leg's flags: stop and limit give Stop Limit, only
            ' stop gives Stop, only limit gives Limit, and neither gives Market.
            Dim lsType As String = cstrTypeMarket
            If loTrigger.IsStop AndAlso loTrigger.IsLimit Then
                lsType = cstrTypeStopLimit
            ElseIf loTrigger.IsStop Then
                lsType = cstrTypeStop
            ElseIf loTrigger.IsLimit Then
                lsType = cstrTypeLimit
            End If
            ddTriggerPriceType.SelectItem(lsType)
            If loTrigger.LimitPrice.HasValue Then numTriggerLimitPrice.Value = loTrigger.LimitPrice.Value.Value
            If loTrigger.StopPrice.HasValue Then numTriggerStopPrice.Value = loTrigger.StopPrice.Value.Value
            If loTrigger.TrailPrice.HasValue Then numTriggerTrailPrice.Value = loTrigger.TrailPrice.Value.Value
            bcbTriggerTrailing.Checked = loTrigger.TrailPrice.HasValue AndAlso loTrigger.TrailPrice.Value.Value <> 0
            pnlTriggerLimit.Height = If(loTrigger.IsLimit, numTriggerLimitPrice.Height + 6, 0)
            pnlTriggerStop.Height = If(loTrigger.IsStop, numTriggerStopPrice.Height + 6, 0)
            pnlTriggerTrail.Height = If(bcbTriggerTrailing.Checked, numTriggerTrailPrice.Height + 6, 0)
            ' Checked for Hold or any other activation that is not Immediate. A missing activation
            ' leaves it unchecked.
            bcbTriggerActivation.Checked = loTrigger.Activation IsNot Nothing AndAlso loTrigger.Activation.Type <> ActivationType.Immediate
            txtActivation.Text = If(loTrigger.Activation Is Nothing, "", loTrigger.Activation.ToString())
            lblTriggerSummary.Text = loTrigger.GetOrderTypeSummary()
        Finally
            mblnDisplaying = False
        End Try
    End Sub

    ''' <summary>The activation line shows only while the trigger has an activation other than Immediate.</summary>
    Private Sub ResizeActivationBox()
        Dim loTrigger As OrderAction = GetTriggerAction()
        If loTrigger IsNot Nothing AndAlso loTrigger.Activation IsNot Nothing AndAlso loTrigger.Activation.Type <> ActivationType.Immediate Then
            ' The line is as tall as its bordered box plus 6.
            pnlTriggerActivation.Height = pnlActivationBorder.Height + 6
        Else
            pnlTriggerActivation.Height = 0
        End If
    End Sub

    Private Sub RaiseSuggestedSizeChanged()
        RaiseEvent SuggestedSizeChanged()
    End Sub

    ''' <summary>Submit is offered only while the submit or revise is valid; the messages go to the summary labels and to listeners.</summary>
    Private Sub ValidateTicket()
        ' This stays False when nothing is loaded, so Submit is disabled.
        Dim lblnValid As Boolean
        Dim loMessages As ValidationMessageList = Nothing
        Dim loWarnings As ValidationMessageList = Nothing
        If moPull IsNot Nothing Then
            ' A pull carries no prices to check, so it is always offered.
            lblnValid = True
        ElseIf moSubmit IsNot Nothing Then
            lblnValid = moSubmit.IsValid()
            loMessages = moSubmit.GetAllValidationMessages()
            loWarnings = moSubmit.GetAllValidationWarningMessages()
        ElseIf moRevise IsNot Nothing Then
            lblnValid = moRevise.IsValid()
            loMessages = moRevise.GetAllValidationMessages()
            loWarnings = moRevise.GetAllValidationWarningMessages()
        End If
        ' The button is Nothing until PopulateDisplay has created it.
        If btnSubmit IsNot Nothing Then btnSubmit.Enabled = lblnValid
        ' Listeners hear only when a submit or revise has produced message lists.
        If loMessages IsNot Nothing OrElse loWarnings IsNot Nothing Then
            RaiseEvent DisplayValidationMessages(loMessages, loWarnings)
        End If
        If Not lblnValid Then
            Dim lsText As String = If(moSubmit IsNot Nothing, moSubmit.FirstMessageText, If(moRevise IsNot Nothing, moRevise.FirstMessageText, ""))
            ' The first error replaces the stop summary. The next price change or DisplayActions
            ' call puts the order summary back.
            If Not String.IsNullOrEmpty(lsText) Then lblStopSummary.Text = lsText
        End If
    End Sub

    Private Sub SetColors()
        moBidColor = DALLEDEX.APIPlus.Theme.Instance.Styles.BidDisplay.BackColor
        moOfferColor = DALLEDEX.APIPlus.Theme.Instance.Styles.OfferDisplay.BackColor
        ' A Sell selection takes the offer color. Buy, or no selection, takes the bid color.
        Dim loSide As Color = If(TypeOf c1cBuySell.SelectedItem Is BuySell AndAlso CType(c1cBuySell.SelectedItem, BuySell) = BuySell.Sell, moOfferColor, moBidColor)
        lblBuySell.ForeColor = loSide
    End Sub
#End Region

#Region " Field changes into the actions "
    Private Sub numVolume_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles numVolume.TextChanged
        If mblnDisplaying Then Exit Sub
        ' An empty picker counts as 0. CInt rounds a fractional value to the nearest whole number.
        Dim liVolume As Integer = CInt(numVolume.Value.GetValueOrDefault())
        For Each loAction As OrderAction In Actions()
            ' AutoOCO held orders keep zero volume: they take the trigger's fills.
            If IsAutoOCO() AndAlso loAction IsNot GetTriggerAction() Then Continue For
            ' On an OCO every leg gets the volume. On an AutoOCO only the trigger does.
            loAction.Volume = liVolume
        Next
        ValidateTicket()
    End Sub

    ''' <summary>A pick changes the list's text; Mono's drop-down lists raise no TextChanged for a pick, so the index change is joined too (here and for open / close).</summary>
    Private Sub c1cBuySell_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles c1cBuySell.TextChanged, c1cBuySell.SelectedIndexChanged
        ' Side is edited only on a new submit. A revise keeps the working orders' sides.
        If mblnDisplaying OrElse moSubmit Is Nothing OrElse Not TypeOf c1cBuySell.SelectedItem Is BuySell Then Exit Sub
        Dim leSide As BuySell = CType(c1cBuySell.SelectedItem, BuySell)
        Dim leOther As BuySell = If(leSide = BuySell.Buy, BuySell.Sell, BuySell.Buy)
        Dim loTrigger As OrderAction = GetTriggerAction()
        For Each loAction As OrderSubmitAction In moSubmit.ToArray()
            ' In an AutoOCO the held legs take the opposite side: choosing Sell makes the trigger
            ' a sell and the limit and stop buys.
            If IsAutoOCO() AndAlso loAction IsNot loTrigger Then
                loAction.BuySell = leOther
            Else
                loAction.BuySell = leSide
            End If
        Next
        SetColors()
        ValidateTicket()
    End Sub

    Private Sub c1cOpenClose_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles c1cOpenClose.TextChanged, c1cOpenClose.SelectedIndexChanged
        If mblnDisplaying OrElse moSubmit Is Nothing OrElse Not TypeOf c1cOpenClose.SelectedItem Is OpenClose Then Exit Sub
        For Each loAction As OrderSubmitAction In moSubmit.ToArray()
            ' Every leg gets the same open/close choice.
            loAction.OpenClose = CType(c1cOpenClose.SelectedItem, OpenClose)
        Next
        ValidateTicket()
    End Sub

    Private Sub bcbGTC_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles bcbGTC.CheckedChanged
        If mblnDisplaying OrElse moSubmit Is Nothing Then Exit Sub
        For Each loAction As OrderSubmitAction In moSubmit.ToArray()
            ' Every leg gets the same time type: checked is GoodTillCancel, unchecked is Day.
            loAction.TimeType = If(bcbGTC.Checked, TimeType.GoodTillCancel, TimeType.Day)
        Next
        ValidateTicket()
    End Sub

    Private Sub bcbMIT_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles bcbMIT.CheckedChanged
        If mblnDisplaying OrElse moSubmit Is Nothing Then Exit Sub
        Dim loLimit As OrderSubmitAction = TryCast(GetLimitAction(), OrderSubmitAction)
        ' Only the limit leg changes type. Unchecking returns it to a plain Limit.
        If loLimit IsNot Nothing Then loLimit.PriceType = If(bcbMIT.Checked, PriceType.MarketIfTouched, PriceType.Limit)
        ' The type change alters the limit's summary, so the actions are shown again.
        DisplayActions()
        ValidateTicket()
    End Sub

    Private Sub Prices_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles numLimitPrice.TextChanged, numStopStopPrice.TextChanged, numStopLimitPrice.TextChanged, numStopTrailPrice.TextChanged, numTriggerLimitPrice.TextChanged, numTriggerStopPrice.TextChanged, numTriggerTrailPrice.TextChanged
        If mblnDisplaying Then Exit Sub
        Dim loLimit As OrderAction = GetLimitAction()
        Dim loStop As OrderAction = GetStopAction()
        Dim loTrigger As OrderAction = GetTriggerAction()
        ' Each picker writes only its own field, as a Price from ValueAsPrice.
        If sender Is numLimitPrice AndAlso loLimit IsNot Nothing Then loLimit.LimitPrice = numLimitPrice.ValueAsPrice
        If sender Is numStopStopPrice AndAlso loStop IsNot Nothing Then loStop.StopPrice = numStopStopPrice.ValueAsPrice
        ' The stop's limit price is written only while the stop leg is a Stop Limit.
        If sender Is numStopLimitPrice AndAlso loStop IsNot Nothing AndAlso loStop.IsLimit Then loStop.LimitPrice = numStopLimitPrice.ValueAsPrice
        If sender Is numStopTrailPrice AndAlso loStop IsNot Nothing Then loStop.TrailPrice = numStopTrailPrice.ValueAsPrice
        If loTrigger IsNot Nothing Then
            If sender Is numTriggerLimitPrice AndAlso loTrigger.IsLimit Then loTrigger.LimitPrice = numTriggerLimitPrice.ValueAsPrice
            If sender Is numTriggerStopPrice AndAlso loTrigger.IsStop Then loTrigger.StopPrice = numTriggerStopPrice.ValueAsPrice
            ' The trail price is written whatever the trigger's type.
            If sender Is numTriggerTrailPrice Then loTrigger.TrailPrice = numTriggerTrailPrice.ValueAsPrice
            lblTriggerSummary.Text = loTrigger.GetOrderTypeSummary()
        End If
        If loLimit IsNot Nothing Then lblLimitSummary.Text = loLimit.GetOrderTypeSummary()
        ' The summaries are refreshed before validation, which may then replace the stop summary
        ' with an error.
        If loStop IsNot Nothing Then lblStopSummary.Text = loStop.GetOrderTypeSummary()
        ValidateTicket()
    End Sub

    Private Sub ddStopPriceType_CheckedChanged(ByVal sender As Object, ByVal poDropDownItem As DropDownItem) Handles ddStopPriceType.CheckedChanged
        If mblnDisplaying OrElse moSubmit Is Nothing OrElse poDropDownItem Is Nothing Then Exit Sub
        Dim loStop As OrderSubmitAction = TryCast(GetStopAction(), OrderSubmitAction)
        If loStop Is Nothing Then Exit Sub
        If poDropDownItem.Name = cstrTypeStopLimit Then
            loStop.PriceType = PriceType.StopLimit
            ' Switching to Stop Limit seeds the limit with the stop price: a stop at 99.50 gets a
            ' limit of 99.50.
            loStop.LimitPrice = loStop.StopPrice
        Else
            loStop.PriceType = PriceType.StopMarket
            loStop.LimitPrice = Nothing
        End If
        DisplayActions()
        ' The stop-limit row has appeared or gone, so the suggested size changes.
        RaiseSuggestedSizeChanged()
        ValidateTicket()
    End Sub

    Private Sub ddTriggerPriceType_CheckedChanged(ByVal sender As Object, ByVal poDropDownItem As DropDownItem) Handles ddTriggerPriceType.CheckedChanged
        If mblnDisplaying OrElse moSubmit Is Nothing OrElse poDropDownItem Is Nothing Then Exit Sub
        Dim loTrigger As OrderSubmitAction = TryCast(GetTriggerAction(), OrderSubmitAction)
        If loTrigger Is Nothing Then Exit Sub
        ' The trigger's existing price carries over to the new type: its limit price if set, else
        ' its stop price. For example, a Limit at 100 switched to Stop becomes a stop at 100 with
        ' no limit.
        Dim loPrice As Price? = If(loTrigger.LimitPrice, loTrigger.StopPrice)
        Select Case poDropDownItem.Name
            Case cstrTypeMarket
                loTrigger.PriceType = PriceType.Market
                ' Market clears both prices, so a later switch away from Market has no price to
                ' carry over.
                loTrigger.LimitPrice = Nothing
                loTrigger.StopPrice = Nothing
            Case cstrTypeLimit
                loTrigger.PriceType = PriceType.Limit
                loTrigger.LimitPrice = loPrice
                loTrigger.StopPrice = Nothing
            Case cstrTypeStop
                loTrigger.PriceType = PriceType.StopMarket
                loTrigger.StopPrice = loPrice
                loTrigger.LimitPrice = Nothing
            Case cstrTypeStopLimit
                loTrigger.PriceType = PriceType.StopLimit
                loTrigger.StopPrice = loPrice
                loTrigger.LimitPrice = loPrice
        End Select
        DisplayTriggerAction()
        RaiseSuggestedSizeChanged()
        ValidateTicket()
    End Sub

    Private Sub Trailing_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles bcbStopTrailing.CheckedChanged, bcbTriggerTrailing.CheckedChanged
        If mblnDisplaying Then Exit Sub
        Dim loAction As OrderAction = If(sender Is bcbStopTrailing, GetStopAction(), GetTriggerAction())
        Dim loBox As CheckBox = CType(sender, CheckBox)
        ' Unchecking clears that leg's trail price. The rows and both boxes are then redrawn from
        ' the actions.
        If loAction IsNot Nothing AndAlso Not loBox.Checked Then loAction.TrailPrice = Nothing
        DisplayActions()
        RaiseSuggestedSizeChanged()
        ValidateTicket()
    End Sub
#End Region

#Region " Submit and cancel "
    Private Sub btnSubmit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSubmit.Click
        SubmitTicket()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        RaiseEvent Complete()
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As Keys) As Boolean
        Select Case keyData
            Case Keys.Enter
                ' Enter submits only while Submit is enabled, but the key is consumed either way.
                If btnSubmit IsNot Nothing AndAlso btnSubmit.Enabled Then SubmitTicket()
                Return True
            Case Keys.Escape
                ' Escape closes the ticket just as Cancel does.
                RaiseEvent Complete()
                Return True
        End Select
        ' Any other key goes to the normal handling.
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>Sends the submit, revise or pull through the core; Complete follows from the submit's and revise's own events.</summary>
    Private Sub SubmitTicket()
        Try
            If moPull IsNot Nothing Then
                ' The pull is sent and the ticket closes at once.
                GlobalCore.PullOrders(Me.ParentForm, moPull, "")
                RaiseEvent Complete()
            ElseIf moSubmit IsNot Nothing Then
                GlobalCore.SubmitOrder(Me.ParentForm, moSubmit)
            ElseIf moRevise IsNot Nothing Then
                Dim leResult As OrderSendResult = moRevise.Revise()
                ' A failed revise keeps the ticket open and validates again so the messages show.
                ' Any other result closes it.
                If leResult = OrderSendResult.Failed Then
                    ValidateTicket()
                Else
                    RaiseEvent Complete()
                End If
            End If
        Catch ex As Exception
            ' Any error from sending is logged, and the ticket stays open.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
#End Region

End Class

''' <summary>Keyboard state the order tickets read.</summary>
Friend Module OrderTicketKeys
    ''' <summary>True while a Ctrl key is held.</summary>
    Public Function ControlDown() As Boolean
        ' Only the Control bit is tested, so Ctrl held together with Shift or Alt still counts as
        ' down.
        Return (Control.ModifierKeys And Keys.Control) = Keys.Control
    End Function
End Module
