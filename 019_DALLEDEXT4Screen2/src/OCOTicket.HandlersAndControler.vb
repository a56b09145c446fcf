' Event handlers for an OCO order ticket and a controller that manages the order ticket windows.
' The ticket half keeps the trigger activation checkbox, the activation popup and the trigger
' OrderAction in agreement. It refreshes and revalidates the ticket after each change, and it
' raises Complete when a submit is sent or a revise stops working. The controller keeps a list of
' frmOrderTicket windows and one current ticket. It creates new tickets or reuses hidden primary
' ones, cascades their positions within the screen's working area, and keeps exactly one unpinned
' ticket Active. Its dialog entry points re-post themselves onto the main form's thread before
' touching any window.
Option Strict On

Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Reflection
Imports System.Linq
Imports System.Math
Imports System.Xml
Imports DALLEDEX
Imports DALLEDEX.Automation.OmneService
Imports T4.Trading
Imports T4.Event
Imports T4.Interface.Message
Imports DALLEDEX.APIPlus
Imports DALLEDEX.APIPlus.Order.Action
Imports T4.MainApplicationMessage
Imports DALLEDEX.T4Screen2.Settings
Imports DALLEDEX.T4Screen2.Settings.DefaultSettings
Imports DALLEDEX.T4Screen2.OrderTicket
Imports DALLEDEX.APIPlus.Exceptions
Imports DALLEDEX.T4Screen2.Settings.ScreenDefaultSettings

Partial Public Class OCOOrderTicket
    Inherits ctlCoreBase
    Implements ISettings
#Region " Events "
    Public Delegate Sub CompleteEventHandler()
    Public Delegate Sub SuggestedSizeChangedEventHandler()
    Public Delegate Sub DisplayValidationMessagesEventHandler(ByVal poValidationMessages As ValidationMessageList,
        ByVal poWarningMessages As ValidationMessageList)
#End Region
#Region " Variables "
#End Region

#Region " bcbTriggerActivation_CheckedChanged "
    ''' <summary>
    ''' Checking the box opens the activation popup. Unchecking it sets the trigger action back to
    ''' Immediate and refreshes the ticket. Nothing happens when there is no trigger action.
    ''' </summary>
    Private Sub bcbTriggerActivation_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles bcbTriggerActivation.CheckedChanged
        Try
            Dim loActivation As Activation = Nothing
            Dim loAction As OrderAction = GetTriggerAction()
            If loAction IsNot Nothing Then
                If bcbTriggerActivation.Checked Then
                    Dim loLoc As Point
                    Select Case loAction.Activation.Type
                        ' Only activation types in these two enum ranges are copied into the popup
                        ' as a starting value. For any other type, loActivation stays Nothing and
                        ' the popup opens without a preset.
                        Case ActivationType.MarketMode To ActivationType.AtTime, ActivationType.TimeInterval To ActivationType.TimeOfDayRange
                            loActivation = New Activation(loAction.Activation)
                    End Select
                    ' A new popup is created each time and placed just under the checkbox,
                    ' converted to screen coordinates through pnlSharedTop. The last argument
                    ' tells it whether the ticket is revising orders.
                    mfrmActivation = New frmActivation()
                    loLoc = pnlSharedTop.PointToScreen(New Point(bcbTriggerActivation.Location.X, bcbTriggerActivation.Location.Y + bcbTriggerActivation.Height))
                    mfrmActivation.Display(Me.ParentForm, loLoc, moMarket, loActivation, meMode = OrderTicketMode.ReviseOrders)
                Else
                    ' ResizeActivationBox runs before RaiseSuggestedSizeChanged, so listeners hear
                    ' about the size change only after the box has been resized. Validation runs
                    ' last, against the new activation.
                    loAction.Activation = New Activation(moMarket, ActivationType.Immediate)
                    DisplayTriggerAction()
                    ResizeActivationBox()
                    RaiseSuggestedSizeChanged()
                    ValidateTicket()
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
#End Region
#Region " mfrmActivation_ActivationChanged "
    ''' <summary>
    ''' Receives the activation the user picked in the popup and copies it into the trigger action,
    ''' so later edits in the popup do not change the action's object.
    ''' </summary>
    Private Sub mfrmActivation_ActivationChanged(ByVal poActivation As Activation) Handles mfrmActivation.ActivationChanged
        Try
            Dim loAction As OrderAction = GetTriggerAction()
            If loAction IsNot Nothing Then
                ' An Undefined result counts as clearing the activation, and the action falls back
                ' to Immediate on its own market.
                If poActivation.Type = ActivationType.Undefined Then
                    loAction.Activation = New Activation(loAction.Market, ActivationType.Immediate)
                Else
                    loAction.Activation = New Activation(poActivation)
                End If
            End If
            ' The checkbox follows whether the activation is anything other than Immediate.
            ' Changing Checked re-enters bcbTriggerActivation_CheckedChanged, so the direct
            ' refresh in the Else branch runs only when the box already agrees with the action.
            Dim lblnChecked As Boolean = (loAction.Activation.Type <> ActivationType.Immediate)
            If Not bcbTriggerActivation.Checked = lblnChecked Then
                bcbTriggerActivation.Checked = lblnChecked
            Else
                DisplayTriggerAction()
                ResizeActivationBox()
                RaiseSuggestedSizeChanged()
                ValidateTicket()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
#End Region
#Region " mfrmActivation_Closed "
    ''' <summary>
    ''' When the popup closes without sending a change, the checkbox is brought back in line with
    ''' the action. For example, if the box was checked but the activation is still Immediate, the
    ''' box is unchecked, which re-runs the Immediate reset and refresh.
    ''' </summary>
    Private Sub mfrmActivation_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles mfrmActivation.Closed
        Dim loAction As OrderAction = GetTriggerAction()
        Dim lblnChecked As Boolean = (loAction.Activation.Type <> ActivationType.Immediate)
        If Not bcbTriggerActivation.Checked = lblnChecked Then
            bcbTriggerActivation.Checked = lblnChecked
        End If
    End Sub
#End Region
#Region " OnCoreSettingsChanged "
    Protected Overrides Sub OnCoreSettingsChanged(ByVal SettingType As DefaultSettings.SettingType)
        MyBase.OnCoreSettingsChanged(SettingType)
        ' SettingType is treated as bit flags. Colors are reapplied whenever the Display bit is
        ' set, even when other bits are set as well.
        If (SettingType And DefaultSettings.SettingType.Display) = DefaultSettings.SettingType.Display Then
            SetColors()
        End If
    End Sub
#End Region
#Region " LoadSettings "
    ''' <summary>
    ''' The node is not read here. Loading applies the current theme and then the display colors
    ''' through the same path as a settings change.
    ''' </summary>
    Public Overloads Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements ISettings.LoadSettings
        OnThemeChanged(Me, EventArgs.Empty)
        Me.OnCoreSettingsChanged(DefaultSettings.SettingType.Display)
    End Sub
#End Region
#Region " SaveSettings "
    Public Overloads Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
    End Sub
#End Region
#Region " OnCoreAccountChanged "
    Protected Overrides Sub OnCoreAccountChanged()
        ' Each action in moSubmit is moved to the current global account and the ticket is
        ' revalidated. When moSubmit is Nothing or empty, nothing is changed and validation is not
        ' run.
        If moSubmit IsNot Nothing AndAlso moSubmit.Count > 0 Then
            For lngIndex1 As Integer = 0 To moSubmit.Count - 1
                CType(moSubmit.Item(lngIndex1), OrderAction).Account = GlobalCore.Account
            Next
            ValidateTicket()
        End If
    End Sub
#End Region
#Region " InstantFillChanged "
    ''' <summary>
    ''' Both the submit and revise collections report instant fill changes here. The validation is
    ''' handed to GUIInvoke with this control rather than being called directly from the event.
    ''' </summary>
    Private Sub InstantFillChanged(ByVal poOrderAction As OrderAction) Handles moSubmit.InstantFillChanged, moRevise.InstantFillChanged
        GUIInvoke(Me, New MethodInvoker(AddressOf OnInstantFillChanged), Nothing, False)
    End Sub
#End Region
#Region " OnInstantFillChanged "
    Private Sub OnInstantFillChanged()
        ValidateTicket()
    End Sub
#End Region
#Region " InstantTriggerChanged "
    ''' <summary>
    ''' Works like InstantFillChanged: trigger changes from either collection lead to a revalidation
    ''' through GUIInvoke.
    ''' </summary>
    Private Sub InstantTriggerChanged(ByVal poOrderAction As OrderAction) Handles moSubmit.InstantTriggerChanged, moRevise.InstantTriggerChanged
        GUIInvoke(Me, New MethodInvoker(AddressOf OnInstantTriggerChanged), Nothing, False)
    End Sub
#End Region
#Region " OnInstantTriggerChanged "
    Private Sub OnInstantTriggerChanged()
        ValidateTicket()
    End Sub
#End Region
#Region " moRevise_OrderUpdate "
    ''' <summary>
    ''' The revise action is passed as the single element of the argument array, matching the
    ''' OrderUpdateDelegate signature.
    ''' </summary>
    Private Sub moRevise_OrderUpdate(ByVal poOrderReviseAction As OrderReviseAction) Handles moRevise.OrderUpdate
        GUIInvoke(Me, New OrderUpdateDelegate(AddressOf OnOrderUpdate), New Object() {poOrderReviseAction}, False)
    End Sub
#End Region
#Region " OnOrderUpdate "
    Private Delegate Sub OrderUpdateDelegate(ByVal poOrderReviseAction As OrderReviseAction)
    ''' <summary>
    ''' Complete is raised only once the revise action is no longer working. Updates that arrive
    ''' while it is still working are ignored.
    ''' </summary>
    Private Sub OnOrderUpdate(ByVal poOrderReviseAction As OrderReviseAction)
        If Not poOrderReviseAction.IsWorking Then
            RaiseEvent Complete()
        End If
    End Sub
#End Region
#Region " moSubmit_OrderSubmitSent "
    Private Sub moSubmit_OrderSubmitSent(ByVal poOrderSubmit As OrderSubmit) Handles moSubmit.OrderSubmitSent
        GUIInvoke(Me, New OrderSubmitSentDelegate(AddressOf OrderSubmitSent), New Object() {poOrderSubmit}, False)
    End Sub
#End Region
#Region " OrderSubmitSent "
    Private Delegate Sub OrderSubmitSentDelegate(ByVal poOrderSubmit As OrderSubmit)
    ''' <summary>
    ''' Unlike a revise, a submit counts as complete as soon as it has been sent.
    ''' </summary>
    Private Sub OrderSubmitSent(ByVal poOrderSubmit As OrderSubmit)
        RaiseEvent Complete()
    End Sub
#End Region

#Region " InitializeScreenText "
    ''' <summary>
    ''' Each label gets localized text, looked up by this control's type and an English key and
    ''' formatted as a label.
    ''' </summary>
    Protected Sub InitializeScreenText()
        lblVolume.Text = ResourceManager.GetResourceString(Me.GetType(), "Volume", ResourceStringFormatType.Label)
        lblLimitPrice.Text = ResourceManager.GetResourceString(Me.GetType(), "Price", ResourceStringFormatType.Label)
        lblLossTrailPrice.Text = ResourceManager.GetResourceString(Me.GetType(), "Trail Dist", ResourceStringFormatType.Label)
        lblStopPrice.Text = ResourceManager.GetResourceString(Me.GetType(), "Limit Price", ResourceStringFormatType.Label)
        lblLossStopPrice.Text = ResourceManager.GetResourceString(Me.GetType(), "Stop Price", ResourceStringFormatType.Label)
        lblOpenClose.Text = ResourceManager.GetResourceString(Me.GetType(), "Open / Close", ResourceStringFormatType.Label)
        lblBuySell.Text = ResourceManager.GetResourceString(Me.GetType(), "Buy / Sell", ResourceStringFormatType.Label)
        lblTriggerTrailPrice.Text = ResourceManager.GetResourceString(Me.GetType(), "Trail Price", ResourceStringFormatType.Label)
        lblTriggerLimitPrice.Text = ResourceManager.GetResourceString(Me.GetType(), "Limit Price", ResourceStringFormatType.Label)
        lblTriggerStopPrice.Text = ResourceManager.GetResourceString(Me.GetType(), "Stop Price", ResourceStringFormatType.Label)
        lblActivation.Text = ResourceManager.GetResourceString(Me.GetType(), "Activation", ResourceStringFormatType.Label)
    End Sub
#End Region
End Class

''' <summary>Manages the opening and closing of the OrderTicket objects.</summary>
Public Class OrderTicketControler
    Implements ISettings
    ''' <summary>
    ''' The current ticket, which receives new and revised orders. It is Nothing when no unpinned
    ''' ticket is available, for example when the only ticket is pinned.
    ''' </summary>
    Private moOrderTicket As frmOrderTicket
    ''' <summary>
    ''' Every ticket this controller created and that has not yet closed. Hidden primary tickets
    ''' stay in the list so they can be reused.
    ''' </summary>
    Private moOrderTicketList As New List(Of OrderTicket.frmOrderTicket)
    ''' <summary>
    ''' Settings node kept from LoadSettings and passed to every ticket created later.
    ''' </summary>
    Private moOrderTicketNode As System.Xml.XmlNode

    ''' <summary>
    ''' The activated ticket becomes current when it is not pinned. When a pinned ticket is
    ''' activated, current is cleared and every unpinned ticket goes Inactive.
    ''' </summary>
    Private Sub OnOrderTicketActivated(ByVal sender As Object, ByVal e As EventArgs)
        Dim loOrderTicket = CType(sender, frmOrderTicket)
        If loOrderTicket.State <> OrderTicketState.Pinned Then
            moOrderTicket = loOrderTicket
        Else
            moOrderTicket = Nothing
        End If
        ' Make the tickets leaving the focus inactive.
        For Each loOrderTicket In moOrderTicketList
            ' The current ticket is skipped, and pinned tickets keep their state whatever happens.
            If loOrderTicket Is moOrderTicket Then Continue For
            If loOrderTicket.State <> OrderTicketState.Inactive AndAlso loOrderTicket.State <> OrderTicketState.Pinned Then
                loOrderTicket.State = OrderTicketState.Inactive
            End If
        Next
        ' When the activated ticket is pinned, moOrderTicket is Nothing here, so no ticket is made
        ' Active.
        If moOrderTicket IsNot Nothing AndAlso moOrderTicket.State <> OrderTicketState.Active AndAlso moOrderTicket.State <> OrderTicketState.Pinned Then
            moOrderTicket.State = OrderTicketState.Active
        End If
    End Sub
    ''' <summary>
    ''' A primary ticket closed by the user is hidden instead of closed. It stays in
    ''' moOrderTicketList, where InitOrderTicket finds it as a primary ticket that is not visible
    ''' and reuses it. Closes for other reasons go ahead.
    ''' </summary>
    Private Sub OnOrderTicketFormClosing(sender As Object, ByVal e As FormClosingEventArgs)
        Dim loOrderTicket As frmOrderTicket
        loOrderTicket = TryCast(sender, frmOrderTicket)
        If loOrderTicket IsNot Nothing Then
            If loOrderTicket.Primary AndAlso e.CloseReason = CloseReason.UserClosing Then
                e.Cancel = True
                loOrderTicket.Hide()
            End If
        End If
    End Sub
    ''' <summary>
    ''' The four handlers attached in InitOrderTicket are detached and the ticket leaves the list.
    ''' OnStateChanged then picks a new current ticket from the remaining ones; it ignores its
    ''' arguments, so Nothing is passed.
    ''' </summary>
    Private Sub OnOrderTicketFormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs)
        Dim loOrderTicket As frmOrderTicket = TryCast(sender, frmOrderTicket)
        If loOrderTicket IsNot Nothing Then
            RemoveHandler loOrderTicket.Activated, AddressOf OnOrderTicketActivated
            RemoveHandler loOrderTicket.FormClosed, AddressOf OnOrderTicketFormClosed
            RemoveHandler loOrderTicket.FormClosing, AddressOf OnOrderTicketFormClosing
            RemoveHandler loOrderTicket.StateChanged, AddressOf OnStateChanged
            moOrderTicketList.Remove(loOrderTicket)
        End If
        OnStateChanged(Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Chooses the current ticket from the unpinned ones. The one that is Form.ActiveForm wins;
    ''' otherwise it is the last unpinned ticket in list order, because loAlternateOrderTicket is
    ''' overwritten on each pass. For example, with [A pinned, B Inactive, C Inactive] and A
    ''' focused, C becomes current and Active while B stays Inactive. With no unpinned tickets,
    ''' current becomes Nothing.
    ''' </summary>
    Private Sub OnStateChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim loOrderTicket As frmOrderTicket = Nothing
        Dim loAlternateOrderTicket As frmOrderTicket = Nothing
        Dim loActiveOrderTicket As frmOrderTicket = Nothing
        Dim lngIndex1 As Integer

        If moOrderTicketList.Count > 0 Then
            For lngIndex1 = 0 To moOrderTicketList.Count - 1
                loOrderTicket = moOrderTicketList.Item(lngIndex1)
                If loOrderTicket.State <> OrderTicketState.Pinned Then
                    If loOrderTicket Is Form.ActiveForm Then
                        loActiveOrderTicket = loOrderTicket
                    Else
                        loAlternateOrderTicket = loOrderTicket
                    End If
                End If
            Next
        End If

        If loActiveOrderTicket Is Nothing Then
            loActiveOrderTicket = loAlternateOrderTicket
        End If

        moOrderTicket = loActiveOrderTicket
        For lngIndex1 = 0 To moOrderTicketList.Count - 1
            loOrderTicket = moOrderTicketList.Item(lngIndex1)
            If loOrderTicket.State <> OrderTicketState.Pinned Then
                If loOrderTicket Is moOrderTicket Then
                    ' The current ticket is promoted only from Inactive or Undefined, and other
                    ' tickets are demoted only from Active or Undefined. Any other state is left
                    ' alone.
                    If loOrderTicket.State = OrderTicketState.Inactive OrElse _
                        loOrderTicket.State = OrderTicketState.Undefined Then

                        loOrderTicket.State = OrderTicketState.Active
                    End If
                Else
                    If loOrderTicket.State = OrderTicketState.Active OrElse _
                        loOrderTicket.State = OrderTicketState.Undefined Then

                        loOrderTicket.State = OrderTicketState.Inactive
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Makes sure a current ticket exists and is in the requested mode. Without a current ticket,
    ''' or when a new one is forced, it reuses the first hidden primary ticket or creates one below
    ''' the last ticket in the list. It ends with Reset when a reset was requested or needed.
    ''' </summary>
    Private Sub InitOrderTicket(ByVal peOrderTicketMode As OrderTicketMode, _
        Optional ByVal pblnReset As Boolean = False, _
        Optional ByVal pblnForceNew As Boolean = False, _
        Optional ByVal poSettings As System.Xml.XmlNode = Nothing)

        Dim lblnReset As Boolean
        Dim lblnFound As Boolean
        Dim loLoc As Point
        ' With an existing current ticket and no force, the ticket is kept and reset only if its
        ' mode differs. For example, a NewOrders ticket asked for ReviseOrders is reset.
        If pblnForceNew OrElse moOrderTicket Is Nothing Then
            ' Check to see if any primary order ticket is available
            For Each loTicket In moOrderTicketList
                If loTicket.Primary AndAlso Not loTicket.Visible Then
                    moOrderTicket = loTicket
                    lblnFound = True
                    Exit For
                End If
            Next
            If Not lblnFound Then
                ' Get the location of the last order ticket created.
                If Count > 0 Then
                    With moOrderTicketList.Item(moOrderTicketList.Count - 1)
                        loLoc = New Point(.Location.X, .Location.Y + .Height)
                    End With
                End If
                ' Each new ticket starts from the stored node. poSettings is loaded on top of it
                ' only when passed, which happens only through LoadSettings.
                moOrderTicket = New frmOrderTicket(New WindowStartupParams(T4ClientWindow.Undefined, moOrderTicketNode))
                If poSettings IsNot Nothing Then
                    moOrderTicket.LoadSettings(poSettings)
                End If
                ' The handlers attached here are the ones OnOrderTicketFormClosed removes, so the
                ' two lists must stay in step.
                moOrderTicketList.Add(moOrderTicket)
                AddHandler moOrderTicket.Activated, AddressOf OnOrderTicketActivated
                AddHandler moOrderTicket.FormClosed, AddressOf OnOrderTicketFormClosed
                AddHandler moOrderTicket.FormClosing, AddressOf OnOrderTicketFormClosing
                AddHandler moOrderTicket.StateChanged, AddressOf OnStateChanged
            End If
            ' Tickets that are not forced are hidden and marked for reset. Forced callers such as
            ' NewOrderDialog reset and show the ticket themselves.
            If Not pblnForceNew Then
                moOrderTicket.Hide()
                lblnReset = True
            End If
            If Not loLoc.IsEmpty Then
                ' when we cascade the orderticket, set the OrderTickets position 
                ' but only once
                SetLocation(moOrderTicket, loLoc)
            End If
        Else
            If Not moOrderTicket.Mode = peOrderTicketMode Then
                lblnReset = True
            End If
        End If

        If (lblnReset = True OrElse pblnReset = True) Then
            moOrderTicket.Reset(peOrderTicketMode, GlobalCore.Forms.MainForm)
        End If

    End Sub
    ''' <summary>
    ''' Cascades a position away from existing tickets. When another ticket sits exactly at poLoc,
    ''' the point moves by 10,10 and the check repeats. For example, with tickets at 100,200 and
    ''' 110,210, a request for 100,200 ends at 120,220. The result is then kept inside the screen
    ''' limits. If an exception occurs, the point reached so far is returned.
    ''' </summary>
    Private Function CheckLocation(ByVal poOrderTicket As frmOrderTicket, ByVal poLoc As Point) As Point
        ' Check for stacked windows and shift location
        Dim loNewLoc As Point = poLoc
        Try

            For Each loTicket In moOrderTicketList
                If loTicket.Location.Equals(poLoc) AndAlso
                   (poLoc.X > 30 OrElse poLoc.Y > 30) Then 'If the ticket is off the screen, don't shift it further
                    ' Need to shift
                    loNewLoc.X = loTicket.Location.X + 10
                    loNewLoc.Y = loTicket.Location.Y + 10
                    If Not loNewLoc.Equals(poLoc) Then
                        loNewLoc = CheckLocation(poOrderTicket, loNewLoc)
                    End If
                    Exit For
                End If
            Next
            ' Now, see if we went off screen in X or Y
            Dim location As Point = CheckScreenLocation(poOrderTicket, loNewLoc)
            ' When clamping moved the point, the stacking check runs again from the clamped point.
            ' It stops at the bottom-right limit point, where further shifts would only be clamped
            ' back to the same place.
            If Not location.Equals(loNewLoc) AndAlso Not location.Equals(MaxScreenLocation(poOrderTicket)) Then
                loNewLoc = CheckLocation(poOrderTicket, location)
            Else
                loNewLoc = location
            End If
        Catch loEx As Exception
            'ignore to protect the main application.
        End Try
        Return loNewLoc

    End Function
    ''' <summary>
    ''' The point 30 pixels inside the right and bottom edges of the working area of the ticket's
    ''' screen. These are the same upper limits CheckScreenLocation clamps to, so a point clamped on
    ''' both axes equals this point.
    ''' </summary>
    Private Function MaxScreenLocation(ByVal poOrderTicket As frmOrderTicket) As Point
        Dim loScreenWASize As Rectangle = Screen.GetWorkingArea(poOrderTicket)
        Return New Point(loScreenWASize.Right - 30, loScreenWASize.Bottom - 30)
    End Function
    ''' <summary>
    ''' Y is kept between Top and Bottom minus 30. X is kept between Left minus Width plus 75 and
    ''' Right minus 30, so at least 75 pixels of a ticket stay visible on the left. For example,
    ''' with Left 0 and a 300-pixel-wide ticket, the minimum X is -225.
    ''' </summary>
    Private Function CheckScreenLocation(ByVal poOrderTicket As frmOrderTicket, ByVal poLoc As Point) As Point
        ' Check for screen above or left of the client area - we'll allow partially off screen, but not totally	
        Dim loNewLoc As Point = poLoc
        Try
            Dim loScreenSize As Rectangle = Screen.GetWorkingArea(poOrderTicket)
            If loNewLoc.Y > loScreenSize.Bottom - 30 Then
                loNewLoc.Y = loScreenSize.Bottom - 30
            ElseIf loNewLoc.Y < loScreenSize.Top Then
                loNewLoc.Y = loScreenSize.Top
            End If
            If loNewLoc.X > loScreenSize.Right - 30 Then
                loNewLoc.X = loScreenSize.Right - 30
            ElseIf loNewLoc.X < loScreenSize.Left - poOrderTicket.Width + 75 Then
                loNewLoc.X = loScreenSize.Left - poOrderTicket.Width + 75
            End If
        Catch loEx As Exception
            'ignore to protect the main application.
        End Try
        Return loNewLoc
    End Function
    Private Sub SetLocation(ByVal poOrderTicket As frmOrderTicket, ByRef poLoc As Point)
        ' Check for stacked windows and shift location
        Dim loNewLoc As Point
        ' The location is applied only after the cascade and screen checks.
        loNewLoc = CheckLocation(poOrderTicket, poLoc)
        poOrderTicket.Location = loNewLoc
    End Sub
    ''' <summary>
    ''' Forwards to the current ticket. Returns False when there is no current ticket.
    ''' </summary>
    Public Function TryCenterIfOffScreen() As Boolean
        Dim lblnCentered As Boolean
        If moOrderTicket IsNot Nothing Then
            lblnCentered = moOrderTicket.TryCenterIfOffScreen()
        Else
        End If
        Return lblnCentered
    End Function
    Public ReadOnly Property Count() As Integer
        Get
            Return moOrderTicketList.Count
        End Get
    End Property
#Region " LoadSettings "
    ''' <summary>
    ''' The node is kept first because InitOrderTicket passes moOrderTicketNode to any ticket it
    ''' creates. The ticket prepared here is left hidden in NewOrders mode.
    ''' </summary>
    Public Sub LoadSettings(Optional poNode As XmlNode = Nothing) Implements ISettings.LoadSettings
        moOrderTicketNode = poNode    'Save the node for the creation of our future screens
        InitOrderTicket(OrderTicketMode.NewOrders, False, False, poNode)
    End Sub
#End Region
#Region " SaveSettings "
    ''' <summary>
    ''' Only the first primary ticket in the list writes its settings. Other tickets are not saved,
    ''' and pblnMinimum is not passed on; False is used instead.
    ''' </summary>
    Public Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
        If moOrderTicketList IsNot Nothing Then
            For Each loOE In moOrderTicketList
                If loOE.Primary = True Then
                    loOE.SaveSettings(poNode, False)
                    Exit For
                End If
            Next
        End If
    End Sub
#End Region

    Public Delegate Sub NewOrderDialogEventHandler(ByVal poOrderSubmit As OrderSubmit, ByVal pblnForceNew As Boolean)
    Public Sub NewOrderDialog(ByVal poOrderSubmit As OrderSubmit, Optional ByVal pblnForceNew As Boolean = False)

        ' The checks and the re-post below appear in the same form in all three dialog methods.
        ' The main form must exist and have a handle before BeginInvoke can be used.
        If GlobalCore.Forms.MainForm Is Nothing Then
            Tracing.ErrorTrace("OrderTicketController.NewOrderDialog(), Main application window does not exist.")
            Exit Sub
        End If
        If Not GlobalCore.Forms.MainForm.IsHandleCreated Then
            Tracing.ErrorTrace("OrderTicketController.NewOrderDialog(), Main application window handle is not created.")
            Exit Sub
        End If

        ' Off the UI thread, the call is queued on the main form with the same arguments and this
        ' call returns at once, so the ticket work happens later and the caller does not wait for
        ' it.
        If GlobalCore.Forms.MainForm.InvokeRequired Then
            GlobalCore.Forms.MainForm.BeginInvoke(New NewOrderDialogEventHandler(AddressOf Me.NewOrderDialog), New Object() {poOrderSubmit, pblnForceNew})
            Exit Sub
        End If

        Try
            ' With no submit and no force, nothing happens.
            If poOrderSubmit IsNot Nothing OrElse pblnForceNew Then
                If poOrderSubmit IsNot Nothing Then
                    poOrderSubmit.OrderSourceMethod = OrderSourceMethod.OrderTicket
                End If
                ' A forced ticket is set to NewOrdersEmpty, reset and shown. TopMost is switched
                ' on to bring it to the front, then switched off again unless the global TopMost
                ' setting is on.
                If pblnForceNew Then
                    InitOrderTicket(OrderTicketMode.NewOrdersEmpty, True, pblnForceNew, Nothing)
                    moOrderTicket.Show()
                    moOrderTicket.TopMost = True
                    If GlobalCore.Settings.GlobalSettings.TopMost = False Then
                        moOrderTicket.TopMost = False
                    End If
                Else
                    ' Without force, the current ticket, or a hidden or new one, is put in
                    ' NewOrders mode and the submit is added to it.
                    InitOrderTicket(OrderTicketMode.NewOrders, False, False, Nothing)
                    moOrderTicket.AddOrder(poOrderSubmit)
                End If
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine("Core::NewOrderDialog Error: " & ex.ToString, "Error")
        End Try
    End Sub

    Public Delegate Sub ReviseOrderDialogEventHandler(ByVal poOrderRevise As OrderRevise)
    Public Sub ReviseOrderDialog(ByVal poOrderRevise As OrderRevise)

        If GlobalCore.Forms.MainForm Is Nothing Then
            Tracing.ErrorTrace("OrderTicketController.ReviseOrderDialog(), Main application window does not exist.")
            Exit Sub
        End If
        If Not GlobalCore.Forms.MainForm.IsHandleCreated Then
            Tracing.ErrorTrace("OrderTicketController.ReviseOrderDialog(), Main application window handle is not created.")
            Exit Sub
        End If

        If GlobalCore.Forms.MainForm.InvokeRequired Then
            GlobalCore.Forms.MainForm.BeginInvoke(New ReviseOrderDialogEventHandler(AddressOf Me.ReviseOrderDialog), New Object() {poOrderRevise})
            Exit Sub
        End If

        ' A revise that is Nothing or holds no orders is ignored.
        If poOrderRevise IsNot Nothing AndAlso poOrderRevise.Count > 0 Then
            ' The ticket is reset unless ControlDown() returns True. When Control is held and the
            ' current ticket is already in ReviseOrders mode, Reset is skipped before the revise
            ' is added.
            InitOrderTicket(OrderTicketMode.ReviseOrders, Not ControlDown(), False, Nothing)
            moOrderTicket.AddOrder(poOrderRevise)
        End If

    End Sub

    Public Delegate Sub PullOrderDialogEventHandler(ByVal poOrderPull As OrderRevise)
    Public Sub PullOrderDialog(ByVal poOrderPull As OrderRevise)

        If GlobalCore.Forms.MainForm Is Nothing Then
            Tracing.ErrorTrace("OrderTicketController.PullOrderDialog(), Main application window does not exist.")
            Exit Sub
        End If
        If Not GlobalCore.Forms.MainForm.IsHandleCreated Then
            Tracing.ErrorTrace("OrderTicketController.PullOrderDialog(), Main application window handle is not created.")
            Exit Sub
        End If

        If GlobalCore.Forms.MainForm.InvokeRequired Then
            GlobalCore.Forms.MainForm.BeginInvoke(New PullOrderDialogEventHandler(AddressOf Me.PullOrderDialog), New Object() {poOrderPull})
            Exit Sub
        End If

        If poOrderPull IsNot Nothing AndAlso poOrderPull.Count > 0 Then
            ' Pulls use the same ReviseOrders mode but always reset the ticket first.
            InitOrderTicket(OrderTicketMode.ReviseOrders, True, False, Nothing)
            moOrderTicket.AddOrder(poOrderPull)
        End If

    End Sub

End Class
