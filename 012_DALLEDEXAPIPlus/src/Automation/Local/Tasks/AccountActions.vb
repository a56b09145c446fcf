' Binds one position's flatten and reverse order-submit actions, which must belong to the same
' account object, and relays what happens to the flatten order to listeners. The constructor
' validates its inputs and hands FlattenAction a callback. When that callback delivers an order,
' the class subscribes to the order's update and removal events and re-raises them as its own
' events, passing itself. Dispose detaches those subscriptions, and each handler does nothing once
' the instance is disposed.
Namespace Automation.Local.Tasks

    Friend Class AccountActions : Implements IDisposable

        ''' <summary>
        ''' Raised with this instance rather than the order, so listeners read the current order
        ''' through FlattenOrder.
        ''' </summary>
        Public Event OrderUpdate(ByVal accountactions As AccountActions)
        Public Event OrderRemoved(ByVal accountactions As AccountActions)

        ''' <summary>
        ''' Set only by OnFlattenOrderCreated and cleared by Dispose; it is Nothing until
        ''' FlattenAction reports a created order.
        ''' </summary>
        Private moFlattenOrder As Order

        Public ReadOnly Property FlattenAction As OrderSubmitAction

        Public ReadOnly Property ReverseAction As OrderSubmitAction

        Private ReadOnly Property Configs As PositionFlattenReverseConfigs

        Public ReadOnly Property FlattenOrder As Order
            Get
                Return moFlattenOrder
            End Get
        End Property

        Public Sub New(ByVal configs As PositionFlattenReverseConfigs, ByVal flattenaction As OrderSubmitAction, ByVal reverseaction As OrderSubmitAction)
            If configs Is Nothing Then Throw New ApplicationException("AccountActions::New Error: Configs can not be nothing.")
            If flattenaction Is Nothing Then Throw New ApplicationException("AccountActions::New Error: FlattenAction can not be nothing.")
            If reverseaction Is Nothing Then Throw New ApplicationException("AccountActions::New Error: ReverseAction can not be nothing.")

            ' IsNot compares references, so all three must hold the very same Account instance;
            ' two different objects for the same account still fail.
            If configs.Position.Account IsNot flattenaction.Account OrElse configs.Position.Account IsNot reverseaction.Account Then Throw New ApplicationException("AccountActions::New Error: Accounts have to agree.")

            'Set Accounts
            Me.FlattenAction = flattenaction
            Me.ReverseAction = reverseaction
            Me.Configs = configs

            'Tell FlattenAction where to send the OrderCreated event on condition it's used to create a flatten order (this would be a reverse as well)
            Me.FlattenAction.OrderCreated = AddressOf OnFlattenOrderCreated

        End Sub

        Private Sub OnFlattenOrderCreated(ByVal order As Order)
            If Not IsDisposed Then

                ' A Nothing order is ignored, which leaves any earlier order and its subscriptions
                ' in place.
                If order IsNot Nothing Then
                    moFlattenOrder = order
                    AddHandler moFlattenOrder.OrderUpdate, AddressOf OnFlattenOrderUpdate
                    AddHandler moFlattenOrder.OrderRemoved, AddressOf OnFlattenOrderRemoved
                End If
            End If
        End Sub

        Private Sub OnFlattenOrderUpdate(ByVal poOrder As Order)
            If Not IsDisposed Then
                Trace.WriteLine("Flatten Order Update raising order update " & poOrder.UniqueID)
                RaiseEvent OrderUpdate(Me)
            End If
        End Sub

        Private Sub OnFlattenOrderRemoved(ByVal poOrder As Order)
            If Not IsDisposed Then
                RaiseEvent OrderRemoved(Me)
            End If
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return disposedValue
            End Get
        End Property

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' Nothing here if no flatten order was ever created. RemoveHandler must name
                    ' the same handler methods that OnFlattenOrderCreated added, or the order
                    ' keeps calling into this instance.
                    If moFlattenOrder IsNot Nothing Then
                        RemoveHandler moFlattenOrder.OrderUpdate, AddressOf OnFlattenOrderUpdate
                        RemoveHandler moFlattenOrder.OrderRemoved, AddressOf OnFlattenOrderRemoved
                        moFlattenOrder = Nothing
                    End If
                End If
            End If
            ' Set even on a repeated call; once it is true, every handler above returns without
            ' raising events.
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub

#End Region

    End Class

End Namespace
