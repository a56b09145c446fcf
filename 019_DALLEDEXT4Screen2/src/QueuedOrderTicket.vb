Imports System.Xml
Imports DALLEDEX.APIPlus

''' <summary>
''' Manages queued orders (orders held with a Queue or Hold activation): one line each, with
''' Release (revise them to an immediate activation, so they go to the market), Pull, and, for
''' manual fills handed over by BustManualFills, Bust (pull the fills).
''' </summary>
Public Class QueuedOrderTicket
    Inherits ctlCoreBase
    Implements ISettings

    ''' <summary>
    ''' Complete is raised by Close without sending anything, and after a Release or Pull/Bust whose
    ''' result is neither Failed nor NotSent; after a failed send the ticket stays open and shows
    ''' the message instead.
    ''' </summary>
    Public Event Complete()

    ''' <summary>
    ''' Keeps the revise passed in, from which the rows are built; the buttons never send this
    ''' revise itself, only the fresh one CheckedRevise builds from the ticked rows.
    ''' </summary>
    Private moRevise As OrderRevise
    Private mblnBust As Boolean

    Private WithEvents lvOrders As ListView
    Private WithEvents btnRelease As Button
    Private WithEvents btnPull As Button
    Private WithEvents btnClose As Button
    Private lblMessage As Label

    Public Sub New()
        MyBase.New()
        ' CheckBoxes decide which orders the buttons act on, not the selection; every row starts
        ' ticked when it is loaded.
        lvOrders = New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .CheckBoxes = True}
        For Each lsColumn As String In {"Account", "Market", "Buy/Sell", "Volume", "Type", "Activation", "Status"}
            ' The Market and Activation columns get 150 pixels and all the others 70, because
            ' those two hold the longest text.
            lvOrders.Columns.Add(ResourceManager.GetResourceString(Me.GetType(), lsColumn), If(lsColumn = "Market" OrElse lsColumn = "Activation", 150, 70))
        Next
        ' With RightToLeft flow the first control added sits at the right edge, so Close ends up
        ' rightmost, then Pull, then Release on the left.
        Dim loBar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 32, .FlowDirection = FlowDirection.RightToLeft}
        btnClose = New Button With {.Text = ResourceManager.GetResourceString(Me.GetType(), "Close")}
        btnPull = New Button With {.Text = ResourceManager.GetResourceString(Me.GetType(), "Pull")}
        btnRelease = New Button With {.Text = ResourceManager.GetResourceString(Me.GetType(), "Release"), .Width = 90}
        loBar.Controls.AddRange({btnClose, btnPull, btnRelease})
        lblMessage = New Label With {.Dock = DockStyle.Bottom, .Height = 16, .ForeColor = Color.DarkRed}
        ' Docking is laid out from the last control added to the first, so the button bar takes
        ' the bottom, the message label sits above it, and the list fills what is left.
        Controls.Add(lvOrders)
        Controls.Add(lblMessage)
        Controls.Add(loBar)
    End Sub

    ''' <summary>Empties the ticket.</summary>
    Public Sub Init()
        moRevise = Nothing
        mblnBust = False
        lvOrders.Items.Clear()
        lblMessage.Text = ""
        ' Undoes what BustManualFills changes, so a ticket that was used for a bust goes back to
        ' showing Release and Pull.
        btnRelease.Visible = True
        btnPull.Text = ResourceManager.GetResourceString(Me.GetType(), "Pull")
        UpdateButtons()
    End Sub

    ''' <summary>Shows the revise's queued orders, each ticked for Release or Pull.</summary>
    Public Sub ReviseOrder(ByVal poOrderRevise As OrderRevise)
        ' Init runs first so that no rows, message or bust mode remain from an earlier call.
        Init()
        Load(poOrderRevise)
    End Sub

    ''' <summary>Shows manual fills; the one action offered is Bust (pull them).</summary>
    Public Sub BustManualFills(ByVal poOrderRevise As OrderRevise)
        Init()
        mblnBust = True
        btnRelease.Visible = False
        ' In bust mode the relabelled Pull button still runs btnPull_Click, so Bust pulls the
        ' ticked fills through GlobalCore.PullOrders.
        btnPull.Text = ResourceManager.GetResourceString(Me.GetType(), "Bust")
        Load(poOrderRevise)
    End Sub

    Private Sub Load(ByVal poOrderRevise As OrderRevise)
        moRevise = poOrderRevise
        ' A Nothing revise leaves the ticket empty, with both buttons disabled by Init.
        If moRevise Is Nothing Then Exit Sub
        For Each loAction As OrderReviseAction In moRevise.ToArray()
            Dim loOrder As Order = loAction.Order
            ' The Tag keeps the action so CheckedRevise can rebuild a revise from it; an order
            ' without an account or market shows a blank cell.
            Dim loItem As New ListViewItem(If(loOrder.Account Is Nothing, "", loOrder.Account.AccountNumber)) With {.Tag = loAction, .Checked = True}
            loItem.SubItems.Add(If(loOrder.Market Is Nothing, "", loOrder.Market.Display.Description(True)))
            loItem.SubItems.Add(loOrder.BuySell.ToString())
            loItem.SubItems.Add(loOrder.CurrentVolume.ToString())
            loItem.SubItems.Add(loAction.GetOrderTypeSummary())
            loItem.SubItems.Add(If(loOrder.Activation Is Nothing, "", ResourceManager.GetResourceEnumString(loOrder.Activation.Type)))
            loItem.SubItems.Add(loOrder.Status.ToString())
            lvOrders.Items.Add(loItem)
        Next
        UpdateButtons()
    End Sub

    ''' <summary>A revise of the ticked orders only.</summary>
    Private Function CheckedRevise() As OrderRevise
        ' Unticked rows are left out, so their orders are not touched: with three rows and one
        ' unticked, the revise holds two actions.
        Dim loRevise As OrderRevise = GlobalCore.Host.AccountData.OrderRevise()
        For Each loItem As ListViewItem In lvOrders.CheckedItems
            loRevise.Add(CType(loItem.Tag, OrderReviseAction))
        Next
        Return loRevise
    End Function

    Private Sub UpdateButtons()
        ' With no ticked rows there is nothing to send, so both action buttons are disabled.
        Dim lblnAny As Boolean = lvOrders.CheckedItems.Count > 0
        btnRelease.Enabled = lblnAny
        btnPull.Enabled = lblnAny
    End Sub

    Private Sub lvOrders_ItemChecked(ByVal sender As Object, ByVal e As ItemCheckedEventArgs) Handles lvOrders.ItemChecked
        UpdateButtons()
    End Sub

    Private Sub btnRelease_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRelease.Click
        Try
            Dim loRevise As OrderRevise = CheckedRevise()
            For Each loAction As OrderReviseAction In loRevise.ToArray()
                ' Each ticked action is given an Immediate activation in its own market, which
                ' replaces its Queue or Hold activation before Revise sends it.
                loAction.Activation = New Activation(loAction.Market, ActivationType.Immediate)
            Next
            Finish(loRevise.Revise(), loRevise)
        Catch ex As Exception
            ' On an exception the error is traced and the ticket stays open, but no message is
            ' shown.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub btnPull_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPull.Click
        Try
            Dim loRevise As OrderRevise = CheckedRevise()
            Finish(GlobalCore.PullOrders(ParentForm, loRevise, ""), loRevise)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub Finish(ByVal peResult As OrderSendResult, ByVal poRevise As OrderRevise)
        If peResult = OrderSendResult.Failed OrElse peResult = OrderSendResult.NotSent Then
            ' The first message text of the revise is shown if there is one; otherwise the name of
            ' the result is shown. Complete is not raised, so the user can try again.
            lblMessage.Text = If(String.IsNullOrEmpty(poRevise.FirstMessageText), peResult.ToString(), poRevise.FirstMessageText)
        Else
            RaiseEvent Complete()
        End If
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.Click
        RaiseEvent Complete()
    End Sub

#Region " Settings "
    Public Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing) Implements ISettings.LoadSettings
        ' Without a node the columns keep their default widths.
        If poNode Is Nothing Then Exit Sub
        For Each loColumn As ColumnHeader In lvOrders.Columns
            Dim liWidth As Integer
            ' Each column is stored under its index, for example QueuedColumn3 for Volume; a value
            ' that is not a number, or is zero or less, is ignored.
            If Integer.TryParse(GetAttribute(poNode, "QueuedColumn" & loColumn.Index, ""), liWidth) AndAlso liWidth > 0 Then loColumn.Width = liWidth
        Next
    End Sub

    Public Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
        If poNode Is Nothing Then Exit Sub
        For Each loColumn As ColumnHeader In lvOrders.Columns
            ' Widths are saved under the same attribute names that LoadSettings reads.
            SaveAttribute(poNode, "QueuedColumn" & loColumn.Index, loColumn.Width)
        Next
    End Sub
#End Region

End Class
