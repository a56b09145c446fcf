Imports System.Xml
Imports DALLEDEX.APIPlus

Namespace OrderTicket

    ''' <summary>
    ''' The order ticket's body: the orders handed to it (new orders from OrderSubmits, or the
    ''' actions of an OrderRevise), one line each. The selected line's volume and prices can be
    ''' changed; Submit sends them all through the core, Cancel drops them. The pin keeps the ticket
    ''' out of the controller's reuse (State Pinned).
    ''' </summary>
    Public Class OrderTicket
        Inherits ctlCoreBase
        Implements ISettings

        ''' <summary>
        ''' Raised after a submit in which every order went out, and after Cancel.
        ''' </summary>
        Public Event Complete()
        ''' <summary>
        ''' Raised only when State really changes, never for a set to the current value.
        ''' </summary>
        Public Event StateChanged(ByVal sender As Object, ByVal e As EventArgs)

        ''' <summary>
        ''' Kept so Cancel can empty the ticket again in the same mode.
        ''' </summary>
        Private meMode As OrderTicketMode
        Private meState As OrderTicketState = OrderTicketState.Undefined
        ''' <summary>
        ''' Submits still to send; Submit removes each one that goes out, so a retry resends only
        ''' those that failed.
        ''' </summary>
        Private ReadOnly moSubmits As New List(Of OrderSubmit)
        ''' <summary>
        ''' At most one revise is held; later revises are merged into it by ReviseOrder.
        ''' </summary>
        Private moRevise As OrderRevise
        ''' <summary>
        ''' True while code writes into the editors or the pin box, so their change handlers do not
        ''' write the value back into the action or the state.
        ''' </summary>
        Private mblnDisplaying As Boolean

        Private WithEvents lvOrders As ListView
        Private WithEvents numVolume As NumericUpDown
        Private WithEvents numLimit As NumericUpDown
        Private WithEvents numStop As NumericUpDown
        Private WithEvents chkPin As CheckBox
        Private WithEvents btnSubmit As Button
        Private WithEvents btnCancel As Button
        Private lblMessage As Label

        Public Sub New()
            MyBase.New()
            ' Single selection, and HideSelection off keeps the edited line marked while focus is
            ' in the editors below.
            lvOrders = New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False, .MultiSelect = False}
            For Each lsColumn As String In {"Account", "Market", "Buy/Sell", "Volume", "Type", "Limit", "Stop"}
                ' Column order matches the sub-item indexes ShowLine fills; Market gets 150
                ' pixels, the rest 70.
                lvOrders.Columns.Add(ResourceManager.GetResourceString(Me.GetType(), lsColumn), If(lsColumn = "Market", 150, 70))
            Next
            Dim loBar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 30, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False}
            numVolume = New TypedUpDown With {.Maximum = 99999, .Width = 70}
            numLimit = New TypedUpDown With {.Maximum = 99999999D, .Minimum = -99999999D, .DecimalPlaces = 4, .Width = 90}
            numStop = New TypedUpDown With {.Maximum = 99999999D, .Minimum = -99999999D, .DecimalPlaces = 4, .Width = 90}
            chkPin = New CheckBox With {.Text = ResourceManager.GetResourceString(Me.GetType(), "Pin"), .AutoSize = True}
            ' Disabled until UpdateTicket finds at least one line and every order valid.
            btnSubmit = New Button With {.Text = ResourceManager.GetResourceString(Me.GetType(), "Submit"), .Enabled = False}
            btnCancel = New Button With {.Text = ResourceManager.GetResourceString(Me.GetType(), "Cancel")}
            loBar.Controls.Add(New Label With {.Text = ResourceManager.GetResourceString(Me.GetType(), "Volume", ResourceStringFormatType.Label), .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)})
            loBar.Controls.Add(numVolume)
            loBar.Controls.Add(New Label With {.Text = ResourceManager.GetResourceString(Me.GetType(), "Limit", ResourceStringFormatType.Label), .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)})
            loBar.Controls.Add(numLimit)
            loBar.Controls.Add(New Label With {.Text = ResourceManager.GetResourceString(Me.GetType(), "Stop", ResourceStringFormatType.Label), .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)})
            loBar.Controls.Add(numStop)
            loBar.Controls.Add(btnSubmit)
            loBar.Controls.Add(btnCancel)
            loBar.Controls.Add(chkPin)
            lblMessage = New Label With {.Dock = DockStyle.Bottom, .Height = 16, .ForeColor = Color.DarkRed}
            ' The fill list is added first so it takes the space left once the label and the bar,
            ' added later, are docked at the bottom; the bar, added last, sits lowest.
            Controls.Add(lvOrders)
            Controls.Add(lblMessage)
            Controls.Add(loBar)
        End Sub

#Region " Properties "
        Public Property State() As OrderTicketState
            Get
                Return meState
            End Get
            Set(ByVal value As OrderTicketState)
                If meState = value Then Exit Property
                meState = value
                ' The guard stops chkPin_CheckedChanged from feeding the change back through
                ' Pinned.
                mblnDisplaying = True
                chkPin.Checked = (meState = OrderTicketState.Pinned)
                mblnDisplaying = False
                RaiseEvent StateChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property Pinned() As Boolean
            Get
                Return meState = OrderTicketState.Pinned
            End Get
            Set(ByVal value As Boolean)
                ' True always pins; False unpins, to Active, only a pinned ticket, so False on an
                ' Undefined or Active ticket leaves the state as it is.
                If value Then
                    State = OrderTicketState.Pinned
                ElseIf meState = OrderTicketState.Pinned Then
                    State = OrderTicketState.Active
                End If
            End Set
        End Property
#End Region

#Region " Orders "
        ''' <summary>Empties the ticket for the mode.</summary>
        Public Sub Init(ByVal peMode As OrderTicketMode)
            ' State is left untouched, so a pinned ticket stays pinned when emptied.
            meMode = peMode
            moSubmits.Clear()
            moRevise = Nothing
            lvOrders.Items.Clear()
            lblMessage.Text = ""
            UpdateTicket()
        End Sub

        ''' <summary>Adds the submit's orders to the ticket.</summary>
        Public Sub NewOrder(ByVal poOrderSubmit As OrderSubmit)
            If poOrderSubmit Is Nothing Then Exit Sub
            ' The submit is kept whole for sending, while its actions become one line each.
            moSubmits.Add(poOrderSubmit)
            For Each loAction As OrderAction In poOrderSubmit.ToArray()
                AddLine(loAction)
            Next
            UpdateTicket()
        End Sub

        ''' <summary>Adds the revise's orders to the ticket (a later revise joins the earlier one's orders).</summary>
        Public Sub ReviseOrder(ByVal poOrderRevise As OrderRevise)
            If poOrderRevise Is Nothing Then Exit Sub
            ' The first revise is kept as it is; a later one adds only actions for orders not yet
            ' in it by UniqueID, so an order already on the ticket keeps its edited action.
            If moRevise Is Nothing Then
                moRevise = poOrderRevise
            Else
                For Each loAction As OrderReviseAction In poOrderRevise.ToArray()
                    If Not moRevise.Contains(loAction.Order.UniqueID) Then moRevise.Add(loAction)
                Next
            End If
            ' The lines are rebuilt from the merged revise's actions.
            lvOrders.Items.Clear()
            For Each loAction As OrderAction In moRevise.ToArray()
                AddLine(loAction)
            Next
            UpdateTicket()
        End Sub

        Private Sub AddLine(ByVal poAction As OrderAction)
            ' The Tag carries the action; ShowLine, SelectedAction and the editors all reach it
            ' through the line.
            Dim loItem As New ListViewItem With {.Tag = poAction}
            ' Six empty sub-items make indexes 1 to 6 exist before ShowLine writes them.
            loItem.SubItems.AddRange({"", "", "", "", "", ""})
            lvOrders.Items.Add(loItem)
            ShowLine(loItem)
            ' Only the first line added gets selected, so the editors show it without a click.
            If lvOrders.SelectedItems.Count = 0 Then loItem.Selected = True
        End Sub

        Private Sub ShowLine(ByVal poItem As ListViewItem)
            Dim loAction As OrderAction = CType(poItem.Tag, OrderAction)
            poItem.Text = If(loAction.Account Is Nothing, "", loAction.Account.AccountNumber)
            poItem.SubItems(1).Text = If(loAction.Market Is Nothing, "", loAction.Market.Display.Description(True))
            ' Side comes from a submit action or from the revised order; any other action shows
            ' Undefined.
            Dim leSide As BuySell = BuySell.Undefined
            If TypeOf loAction Is OrderSubmitAction Then leSide = CType(loAction, OrderSubmitAction).BuySell
            If TypeOf loAction Is OrderReviseAction Then leSide = CType(loAction, OrderReviseAction).Order.BuySell
            poItem.SubItems(2).Text = leSide.ToString()
            poItem.SubItems(3).Text = loAction.Volume.ToString()
            poItem.SubItems(4).Text = loAction.GetOrderTypeSummary()
            poItem.SubItems(5).Text = If(loAction.LimitPrice.HasValue, loAction.LimitPrice.Value.ToString(), "")
            poItem.SubItems(6).Text = If(loAction.StopPrice.HasValue, loAction.StopPrice.Value.ToString(), "")
        End Sub

        Private Function SelectedAction() As OrderAction
            If lvOrders.SelectedItems.Count = 0 Then Return Nothing
            Return CType(lvOrders.SelectedItems(0).Tag, OrderAction)
        End Function

        ''' <summary>Shows the selected order in the editors and offers Submit only while every order is valid.</summary>
        Private Sub UpdateTicket()
            Dim loAction As OrderAction = SelectedAction()
            ' The guard is reset in Finally so an exception while filling the editors cannot leave
            ' later edits ignored.
            mblnDisplaying = True
            Try
                numVolume.Enabled = loAction IsNot Nothing
                ' An editor is enabled only when the action has that price; for a market order
                ' both price editors stay off.
                numLimit.Enabled = loAction IsNot Nothing AndAlso loAction.LimitPrice.HasValue
                numStop.Enabled = loAction IsNot Nothing AndAlso loAction.StopPrice.HasValue
                If loAction IsNot Nothing Then
                    ' The prices step by the market's tick.
                    If loAction.Market IsNot Nothing AndAlso loAction.Market.MinPriceIncrement.Value > 0 Then
                        numLimit.Increment = loAction.Market.MinPriceIncrement.Value
                        numStop.Increment = numLimit.Increment
                    End If
                    ' Clamped to the editor's range, 0 to 99999, so a larger volume still
                    ' displays.
                    numVolume.Value = Math.Max(0, Math.Min(numVolume.Maximum, loAction.Volume))
                    ' LimitPrice is a nullable Price, so the first Value unwraps it and the second
                    ' gives the number.
                    If loAction.LimitPrice.HasValue Then numLimit.Value = loAction.LimitPrice.Value.Value
                    If loAction.StopPrice.HasValue Then numStop.Value = loAction.StopPrice.Value.Value
                End If
            Finally
                mblnDisplaying = False
            End Try
            ' No lines means nothing to send. Any invalid submit or revise disables Submit, and
            ' the message shown is the last invalid one's, the revise winning as it is checked
            ' last.
            Dim lblnValid As Boolean = lvOrders.Items.Count > 0
            Dim lsMessage As String = ""
            For Each loSubmit As OrderSubmit In moSubmits
                If Not loSubmit.IsValid() Then
                    lblnValid = False
                    lsMessage = loSubmit.FirstMessageText
                End If
            Next
            If moRevise IsNot Nothing AndAlso Not moRevise.IsValid() Then
                lblnValid = False
                lsMessage = moRevise.FirstMessageText
            End If
            lblMessage.Text = lsMessage
            btnSubmit.Enabled = lblnValid
        End Sub

        Private Sub lvOrders_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lvOrders.SelectedIndexChanged
            UpdateTicket()
        End Sub

        Private Sub Editors_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles numVolume.ValueChanged, numLimit.ValueChanged, numStop.ValueChanged
            ' Skips the writes UpdateTicket itself makes while showing a line.
            If mblnDisplaying Then Exit Sub
            Dim loAction As OrderAction = SelectedAction()
            If loAction Is Nothing Then Exit Sub
            ' The edit goes straight into the action object held by its submit or revise, so
            ' Submit sends the edited values.
            If sender Is numVolume Then loAction.Volume = CInt(numVolume.Value)
            If sender Is numLimit Then loAction.LimitPrice = New Price(numLimit.Value)
            If sender Is numStop Then loAction.StopPrice = New Price(numStop.Value)
            ' Redraws the edited line, then revalidates so Submit and the message follow the
            ' change.
            ShowLine(lvOrders.SelectedItems(0))
            UpdateTicket()
        End Sub

        Private Sub chkPin_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkPin.CheckedChanged
            ' Skips the box change State makes while showing the pin.
            If mblnDisplaying Then Exit Sub
            Pinned = chkPin.Checked
        End Sub

        Private Sub btnSubmit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSubmit.Click
            Try
                Dim lblnSent As Boolean = True
                ' Iterates a copy because sent submits are removed from the list inside the loop.
                For Each loSubmit As OrderSubmit In moSubmits.ToArray()
                    Dim leResult As OrderSendResult = GlobalCore.SubmitOrder(ParentForm, loSubmit)
                    ' Failed and NotSent both count as not sent and keep the submit for another
                    ' try.
                    If leResult = OrderSendResult.Failed OrElse leResult = OrderSendResult.NotSent Then
                        lblnSent = False
                    Else
                        moSubmits.Remove(loSubmit)
                    End If
                Next
                If moRevise IsNot Nothing Then
                    ' For the revise only Failed counts as not sent; any other result drops it.
                    If moRevise.Revise() = OrderSendResult.Failed Then
                        lblnSent = False
                    Else
                        moRevise = Nothing
                    End If
                End If
                ' With every order out the list is cleared and Complete raised; otherwise
                ' UpdateTicket refreshes the editors, the message and Submit.
                If lblnSent Then
                    lvOrders.Items.Clear()
                    RaiseEvent Complete()
                Else
                    UpdateTicket()
                End If
            Catch ex As Exception
                ' The exception is traced and swallowed, leaving the ticket as it was at that
                ' point.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
            ' The revise is cancelled before Init drops it.
            If moRevise IsNot Nothing Then moRevise.Cancel()
            Init(meMode)
            RaiseEvent Complete()
        End Sub

        ''' <summary>The ticket shows no market depth of its own, so it holds no MBO subscription to end.</summary>
        Public Sub UnsubscribeMBO()
        End Sub
#End Region

        ''' <summary>
        ''' An editor whose every typed change counts. Mono's NumericUpDown marks the text it writes, to tell it from
        ''' typing, and clears the mark on the text's change; writing the text the box already shows (a typed value
        ''' taken back) leaves the mark set, the next key typed then passes for its own write and Value never takes it.
        ''' </summary>
        Private Class TypedUpDown
            Inherits NumericUpDown

            Protected Overrides Sub UpdateEditText()
                MyBase.UpdateEditText()
                ' The mark is cleared after every write whether or not the text changed, so the
                ' next key typed always reaches Value.
                ChangingText = False
            End Sub
        End Class

#Region " Settings "
        Public Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing) Implements ISettings.LoadSettings
            ' With no node every column keeps its built-in width.
            If poNode Is Nothing Then Exit Sub
            For Each loColumn As ColumnHeader In lvOrders.Columns
                Dim liWidth As Integer
                ' The attribute name ends with the column index, for example OrderTicketColumn1
                ' for Market; a missing, non-numeric or non-positive value keeps the current
                ' width.
                If Integer.TryParse(GetAttribute(poNode, "OrderTicketColumn" & loColumn.Index, ""), liWidth) AndAlso liWidth > 0 Then loColumn.Width = liWidth
            Next
        End Sub

        Public Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
            If poNode Is Nothing Then Exit Sub
            For Each loColumn As ColumnHeader In lvOrders.Columns
                ' Writes every column's width under the same index-keyed names LoadSettings reads.
                SaveAttribute(poNode, "OrderTicketColumn" & loColumn.Index, loColumn.Width)
            Next
        End Sub
#End Region

    End Class

End Namespace
