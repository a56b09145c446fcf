' Hosts an order-ticket control in a window that is reused from call to call rather than rebuilt
' each time. The public entry points point the control at a mode and order link, hand it the
' order, and copy the control's description into the title. They then size the window around the
' control's ticket size. NewAutoOCO, NewOCO, ReviseOrder and PullOrder reinitialize the control
' only when its current mode or link differs from the one requested. The control's Complete event
' and user closes both just hide the window, so the instance and its state survive for the next
' call.
Imports System.ComponentModel

Imports DALLEDEX.Plugin

Public Class frmOCOOrderTicket
    Inherits frmCore

#Region "Basic Form Code"
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub New(ByVal poParams As WindowStartupParams)
        MyBase.New(poParams, T4ClientWindow.Undefined, IcoResource.OrderTicket)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#End Region

    Public Overrides Sub LoadSettings(Optional ByVal poNode As Xml.XmlNode = Nothing)
        MyBase.LoadSettings(poNode)

        lotTicket.LoadSettings(poNode)
    End Sub
    Public Overrides Sub SaveSettings(ByVal poNode As Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False)
        MyBase.SaveSettings(poNode, pblnMinimum)
        ' The ticket control is always given False, so it saves its full settings even when the
        ' base form is asked for minimal ones.
        Dim pblnMinimumInner As Boolean = False
        lotTicket.SaveSettings(poNode, pblnMinimumInner)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        ' The control stays hidden and layout stays suspended while the stored settings are
        ' applied, so it is not shown partway through the update.
        Me.SuspendLayout()

        lotTicket.Visible = False
        LoadSettings(Me.StartupParams.Settings)
        lotTicket.Visible = True

        Me.ResumeLayout(False)
    End Sub

    Public ReadOnly Property Mode() As OrderTicketMode
        Get
            Return Me.lotTicket.Mode
        End Get
    End Property
    Public ReadOnly Property OrderLink() As OrderLink
        Get
            Return Me.lotTicket.OrderLink
        End Get
    End Property

    Private Sub ResizeTicket()
        Dim ticketSize As Size = Me.lotTicket.TicketSize

        ' The client area is the ticket size plus padding on both sides. For example, a 300x200
        ' ticket with padding of 4 on every edge gives a 308x208 client area.
        Me.ClientSize = New Size(ticketSize.Width + Me.Padding.Horizontal, ticketSize.Height + Me.Padding.Vertical)

        Me.Invalidate()
    End Sub

    Public Sub Reset(ByVal peMode As OrderTicketMode, ByVal penOrderLink As OrderLink, ByVal poOwner As Form)
        Me.Owner = poOwner

        ' Unlike the other entry points, Reset always reinitializes the control. The title is only
        ' set for NewOrders and ReviseOrders; any other mode keeps the previous title.
        Me.lotTicket.Init(peMode, penOrderLink)

        Select Case peMode
            Case OrderTicketMode.NewOrders
                Me.Text = ResourceManager.GetResourceString(Me.GetType, "New Orders")

            Case OrderTicketMode.ReviseOrders
                Me.Text = ResourceManager.GetResourceString(Me.GetType, "Revise Orders")

        End Select

        ResizeTicket()

    End Sub

    Public Sub NewAutoOCO(ByVal poOrderSubmit As APIPlus.OrderSubmit)

        ' Records whether Show already ran inside the Try block, so that Finally does not call
        ' Show a second time.
        Dim pblnShown As Boolean = False

        Try
            Me.SuspendLayout()

            ' Reinitializes only when the link or mode differs, so repeated auto OCO calls reuse
            ' the ticket as it stands. Unlike NewOCO, the window is not hidden first.
            If (Me.lotTicket.OrderLink <> OrderLink.AUTOOCO) Or (Me.lotTicket.Mode <> OrderTicketMode.NewOrders) Then
                Me.lotTicket.Init(OrderTicketMode.NewOrders, OrderLink.AUTOOCO)
            End If

            ' Showing creates the window handle before the control is handed the order.
            If Not Me.IsHandleCreated Then
                Me.Show()
                pblnShown = True
            End If

            'Get ticket source object
            Me.lotTicket.NewAutoOCO(poOrderSubmit)

            '''
            ''' Customize the ticket
            '''

            Me.Text = Me.lotTicket.Description

            Me.Invalidate()

            ResizeTicket()
        Catch ex As Exception
            ' Errors are traced, not rethrown. Finally still shows the window and brings it
            ' forward, even when filling the ticket failed.
            Trace.WriteLine("frmOrderTicket::NewAutoOCO Error: " & ex.ToString, "Error")
        Finally
            Me.ResumeLayout()
            If Not pblnShown Then
                Me.Show()
            End If
            BringToFront()
        End Try
    End Sub

    Public Sub NewOCO(ByVal poOrderSubmit As APIPlus.OrderSubmit)
        Dim pblnShown As Boolean = False

        Try
            Me.SuspendLayout()

            If (Me.lotTicket.OrderLink <> OrderLink.OCO_TICKET) Or (Me.lotTicket.Mode <> OrderTicketMode.NewOrders) Then
                ' Hides the window before the control is rebuilt for OCO_TICKET, so the old layout
                ' is not seen during the switch.
                Me.Hide()
                Me.lotTicket.Init(OrderTicketMode.NewOrders, OrderLink.OCO_TICKET)
            End If

            If Not Me.IsHandleCreated Then
                Me.Show()
                pblnShown = True
            End If

            'Get ticket source object
            Me.lotTicket.NewOCO(poOrderSubmit)

            '''
            ''' Customize the ticket
            '''

            Me.Text = Me.lotTicket.Description

            Me.Invalidate()

            ResizeTicket()
        Catch ex As Exception
            Trace.WriteLine("frmOrderTicket::NewOCO Error: " & ex.ToString, "Error")
        Finally
            Me.ResumeLayout()
            If Not pblnShown Then
                Me.Show()
            End If
            BringToFront()
        End Try

    End Sub

    Public Sub ReviseOrder(ByVal poOrderRevise As APIPlus.OrderRevise)
        ' Decides in Finally whether the window is shown or an error dialog is raised and the
        ' window closed.
        Dim pblnSuccess As Boolean = False
        Try
            Me.SuspendLayout()
            Me.Invalidate()

            ' Only the first entry is used. A Nothing or empty list, or a first order with no
            ' link, leaves pblnSuccess False and leads to the error dialog.
            If poOrderRevise IsNot Nothing AndAlso poOrderRevise.Count > 0 AndAlso poOrderRevise(0).Order.OrderLink <> OrderLink.None Then
                If (Me.lotTicket.OrderLink <> poOrderRevise(0).Order.OrderLink) Or (Me.lotTicket.Mode <> OrderTicketMode.ReviseOrders) Then
                    Me.Hide()
                    Me.lotTicket.Init(OrderTicketMode.ReviseOrders, poOrderRevise(0).Order.OrderLink)
                End If

                ' The control reports whether it accepted the order. A False result also falls
                ' through to the error dialog.
                If Me.lotTicket.ReviseOrder(poOrderRevise(0).Order) Then
                    pblnSuccess = True
                    Me.Text = Me.lotTicket.Description

                    ResizeTicket()
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine("frmOrderTicket::ReviseOrder Error: " & ex.ToString, "Error")
        Finally
            Me.ResumeLayout()
            If pblnSuccess Then
                Me.Show()
            Else
                ' Falls back to None when there is no first entry, so the lookup key becomes
                ' "Invalid [None] order".
                Dim penLink As OrderLink = If(poOrderRevise IsNot Nothing AndAlso poOrderRevise.Count > 0, poOrderRevise(0).Order.OrderLink, OrderLink.None)
                Dim pstrKey As String = String.Format("Invalid [{0}] order", penLink.ToString)
                Dialogs.Confirm(GlobalCore.Forms.MainForm, ResourceManager.GetResourceString(Me.GetType, "Cannot revise.  Please try and cancel and replace."), ResourceManager.GetResourceString(Me.GetType, pstrKey, True), False, False, True, False, -1)

                Me.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Unlike ReviseOrder, no success is checked here. The window is shown in Finally even when the
    ''' input was empty or had no link.
    ''' </summary>
    Public Sub PullOrder(ByVal poOrderPull As APIPlus.OrderRevise)
        Try
            Me.SuspendLayout()
            Me.Invalidate()

            If poOrderPull IsNot Nothing AndAlso poOrderPull.Count > 0 AndAlso poOrderPull(0).Order.OrderLink <> OrderLink.None Then
                If (Me.lotTicket.OrderLink <> poOrderPull(0).Order.OrderLink) Or (Me.lotTicket.Mode <> OrderTicketMode.ReviseOrders) Then
                    Me.Hide()
                    Me.lotTicket.Init(OrderTicketMode.ReviseOrders, poOrderPull(0).Order.OrderLink)
                End If

                Me.lotTicket.PullOrder(poOrderPull(0).Order)
                Me.Text = Me.lotTicket.Description

                ResizeTicket()
            End If
        Catch ex As Exception
            Trace.WriteLine("frmOrderTicket::PullOrder Error: " & ex.ToString, "Error")
        Finally
            Me.ResumeLayout()
            Me.Show()
        End Try

    End Sub


    Private Sub Ticket_Complete() Handles lotTicket.Complete
        ' Hiding rather than closing keeps the instance and its ticket state for the next call.
        Me.Hide()
    End Sub


    Private Sub frmOrderTicket_Move(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Move
    End Sub

    Private Sub lotTicket_SuggestedSizeChanged() Handles lotTicket.SuggestedSizeChanged
        ' Refits the window whenever the control reports a new suggested size.
        ResizeTicket()
    End Sub

    Private Sub frmOCOOrderTicket_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Close() in ReviseOrder also lands here, so a failed revise leaves the instance alive for
        ' the next call. Closing by the owner or by application shutdown is let through.
        Dim poArgs As FormClosingEventArgs = TryCast(e, FormClosingEventArgs)
        If poArgs IsNot Nothing AndAlso poArgs.CloseReason <> CloseReason.UserClosing AndAlso poArgs.CloseReason <> CloseReason.None Then
            Return
        End If
        e.Cancel = True ' Does not actually close, just hide so reset of state works
        Me.Hide()
    End Sub
End Class
