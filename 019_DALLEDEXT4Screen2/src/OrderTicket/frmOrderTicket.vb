' A Windows form that hosts an order ticket control (otTicket) for entering new orders or revising
' existing ones, and titles itself by mode and ticket state. Callers push orders in through the
' two AddOrder overloads. These re-initialise the control when the mode differs or the form is
' hidden, pass the order on, then show the form and bring it forward. The control's StateChanged
' event refreshes the title and is re-raised to listeners, and its Complete event closes the form.
' Settings load and save are forwarded to the control, and the minimum size follows the
' advanced-mode setting.
Imports DALLEDEX.T4Screen2.Settings.DefaultSettings
Imports DALLEDEX.APIPlus
Imports System.Xml

Namespace OrderTicket
Public Class frmOrderTicket
    Inherits frmCore

#Region "Events..."

    ''' <summary>
    ''' Raised after the control's state changes and the title has been refreshed; the sender is
    ''' this form and the event arguments are Nothing.
    ''' </summary>
    Public Event StateChanged(ByVal sender As Object, ByVal e As EventArgs)

#End Region

#Region "Constructors..."

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub New(ByVal poParams As WindowStartupParams)

        MyBase.New(poParams, T4ClientWindow.Undefined, IcoResource.iOrderTicketDefault)

        Call InitializeComponent()

        Call InitializeScreenText()

        Size = New Size(650, 165)

        If Not GlobalCore Is Nothing Then
            ' Only a ticket built while the controller holds no tickets becomes primary; if
            ' GlobalCore is Nothing the flag stays False.
            If GlobalCore.OrderTicketControler.Count = 0 Then
                mblnPrimary = True
            End If
        End If

    End Sub

#End Region

#Region "Member Variables..."

    Private meMode As OrderTicketMode
    Private mblnPrimary As Boolean

#End Region

#Region "Public Properties..."

    Public ReadOnly Property Mode() As OrderTicketMode
        Get
            Mode = meMode
        End Get
    End Property

    Public ReadOnly Property Primary() As Boolean
        Get
            Primary = mblnPrimary
        End Get
    End Property

    Public Property State() As OrderTicketState
        Get
            State = otTicket.State
        End Get
        Set(ByVal value As OrderTicketState)
            otTicket.State = value
        End Set
    End Property

#End Region

#Region "Public Methods..."

    ''' <summary>
    ''' Always re-initialises the control, even when the mode is unchanged, and then rebuilds the
    ''' title so it matches the new mode.
    ''' </summary>
    Public Sub Reset(ByVal peMode As OrderTicketMode, ByVal poOwner As Form)

        Owner = poOwner
        meMode = peMode
        otTicket.Init(meMode)

        Call SetTitle()

    End Sub

#End Region

#Region "Private Methods..."

    Private Sub SetTitle()

        Dim lstrState As String

        ' Only the Active and Pinned states add a suffix such as " - Active"; any other state
        ' gives a bare title.
        Select Case otTicket.State
            Case OrderTicketState.Active
                lstrState = " - " & ResourceManager.GetResourceString(Me.GetType(), "Active")
            Case OrderTicketState.Pinned
                lstrState = " - " & ResourceManager.GetResourceString(Me.GetType(), "Pinned")
            Case Else
                lstrState = ""
        End Select

        ' Modes not listed here leave Text unchanged, so it keeps the "Order Ticket" text set at
        ' construction.
        Select Case meMode
            Case OrderTicketMode.NewOrders, OrderTicketMode.NewOrdersEmpty
                Text = ResourceManager.GetResourceString(Me.GetType(), "New Orders") & lstrState
            Case OrderTicketMode.ReviseOrders
                Text = ResourceManager.GetResourceString(Me.GetType(), "Revise Orders") & lstrState
        End Select

    End Sub

#End Region

#Region "Event Overrides..."

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

        MyBase.OnLoad(e)

        Call BringToFront()

    End Sub

    Public Sub AddOrder(ByVal poOrderSubmit As OrderSubmit)

        Try
            SuspendLayout()

            ' A visible ticket already in NewOrders mode keeps adding to its current orders, while
            ' a hidden one is re-initialised. NewOrdersEmpty counts as a different mode, so it is
            ' switched to NewOrders.
            If meMode <> OrderTicketMode.NewOrders OrElse Not Visible Then
                meMode = OrderTicketMode.NewOrders
                otTicket.Init(meMode)
                Call SetTitle()
            End If

            otTicket.NewOrder(poOrderSubmit)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            ' The Finally block still shows the form when adding the order throws. Setting TopMost
            ' to True and then back to False, unless the global setting keeps it, lifts the window
            ' above others once without pinning it there.
            ResumeLayout()
            Show()
            TopMost = True
            If Not GlobalCore.Settings.GlobalSettings.TopMost Then
                TopMost = False
            End If
            BringToFront()
            Invalidate()
        End Try

    End Sub

    Public Sub AddOrder(ByVal poOrderRevise As OrderRevise)

        Try
            SuspendLayout()

            ' Same rule as for new orders: switching to ReviseOrders, or reopening a hidden form,
            ' starts the control afresh.
            If meMode <> OrderTicketMode.ReviseOrders OrElse Not Visible Then
                meMode = OrderTicketMode.ReviseOrders
                otTicket.Init(meMode)
                Call SetTitle()
            End If

            otTicket.ReviseOrder(poOrderRevise)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            ResumeLayout()
            Show()
            TopMost = True
            If Not GlobalCore.Settings.GlobalSettings.TopMost Then
                TopMost = False
            End If
            BringToFront()
            Invalidate()
        End Try

    End Sub

    Private Sub Ticket_Complete() Handles otTicket.Complete

        Call Close()

    End Sub

    Private Sub otTicket_StateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles otTicket.StateChanged

        SetTitle()
        RaiseEvent StateChanged(Me, Nothing)

    End Sub

    Public Overrides Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing)

        MyBase.LoadSettings(poNode)

        otTicket.LoadSettings(poNode)

        ' Reapplies the global settings after loading, so MinimumSize matches the advanced-mode
        ' flag just loaded.
        Call OnCoreSettingsChanged(DALLEDEX.T4Screen2.Settings.DefaultSettings.SettingType.Global)

    End Sub

    Public Overrides Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False)

        MyBase.SaveSettings(poNode, pblnMinimum)

        ' The control is always saved in full, whatever value pblnMinimum has.
        otTicket.SaveSettings(poNode, False)

    End Sub

    Protected Overrides Sub OnCoreSettingsChanged(ByVal SettingType As DALLEDEX.T4Screen2.Settings.DefaultSettings.SettingType)

        MyBase.OnCoreSettingsChanged(SettingType)

        ' SettingType is tested as a bit flag, so a combined value that includes Global also
        ' resizes the form. Advanced mode raises the minimum height from 128 to 180.
        If (SettingType And DALLEDEX.T4Screen2.Settings.DefaultSettings.SettingType.Global) = DALLEDEX.T4Screen2.Settings.DefaultSettings.SettingType.Global Then
            If GlobalCore.Settings.OrderTicketSettings.OrderTicketAdvancedMode Then
                MinimumSize = New Size(120, 180)
            Else
                MinimumSize = New Size(120, 128)
            End If
        End If

    End Sub

    Protected Sub InitializeScreenText()

        Text = ResourceManager.GetResourceString(Me.GetType(), "Order Ticket")

    End Sub

    Private Sub frmOrderTicket_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        'We need to notify OTLite to unsub from MBO when we close, otherwise OTLite will keep its subscriptions
        'This fix reduces CPU when Market Depth isn't used. NOTE this doesn't happen if Windows Lookup is sent to the server.
        otTicket.UnsubscribeMBO()

    End Sub

#End Region

End Class
End Namespace
