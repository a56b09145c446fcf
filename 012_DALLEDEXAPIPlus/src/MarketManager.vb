' Wraps one contract, keeps it subscribed for quotes and trades, and forwards the completion of
' its market list as MarketListComplete. The constructor hooks the contract's subscription
' request, but Init must be called to hook list completion, and Init runs the completion path at
' once if the list is already complete. Completion raises the event and then subscribes the
' contract; Dispose detaches both handlers and unsubscribes.
Imports T4.Connection

Public Class MarketManager
    Implements IDisposable

    Public Event MarketListComplete(ByVal poManager As MarketManager)

    Public ReadOnly Contract As Contract

    Public Sub New(ByVal poContract As Contract)
        MyBase.New()
        Contract = poContract
        AddHandler Contract.ContractSubscriptionNeeded, AddressOf Contract_ContractSubscriptionNeeded
    End Sub

    Public Sub Init()
        ' The handler is attached before Complete is checked, so a list that completes after the
        ' check is still caught.
        AddHandler Contract.Markets.MarketListComplete, AddressOf OnMarketListComplete
        If Complete = True Then
            OnMarketListComplete(Contract.Markets)
        End If
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                RemoveHandler Contract.Markets.MarketListComplete, AddressOf OnMarketListComplete
                RemoveHandler Contract.ContractSubscriptionNeeded, AddressOf Contract_ContractSubscriptionNeeded
                Contract.Unsubscribe()
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable "

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    Public Function GetExpiry(ByVal piExpiry As Integer) As ContractExpiry

        ' Indexes the contract's expiries directly; the index must be valid for that collection.
        Return Contract.Expiries(piExpiry)

    End Function

    Private Sub OnMarketListComplete(ByVal poList As MarketList)

        RaiseEvent MarketListComplete(Me)

        ' Subscribing happens only after the market list is complete and listeners have been told.
        Contract.Subscribe(True, True)

    End Sub

    Private Sub Contract_ContractSubscriptionNeeded(ByVal poContract As Contract, ByRef pbQuotes As Boolean, ByRef pbTrades As Boolean)

        ' Always asks for both quotes and trades whenever the contract requests its subscription
        ' needs.
        pbQuotes = True
        pbTrades = True

    End Sub

    Public ReadOnly Property Complete() As Boolean
        Get
            Return Contract.Markets.Complete
        End Get
    End Property

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls
#End Region

End Class
