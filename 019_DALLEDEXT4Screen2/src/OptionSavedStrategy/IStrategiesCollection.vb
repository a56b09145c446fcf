' Defines a strategies collection that looks up strategies by ID, removes them all and subscribes,
' and raises events on removal, update and subscription checks.
Imports DALLEDEX.T4Screen2.OptionStrategies

Namespace OptionSavedStrategy
    Interface IStrategiesCollection
        ''' <summary>
        ''' Because the flag is ByRef, handlers can set it and the raiser reads the result back.
        ''' </summary>
        Event StrategyCheckSubscription(sender As IStrategiesCollection, ByRef bSubscriptionRequired As Boolean)
        Event StrategyRemoved(sender As Object, e As StrategyUpdateEventArgs)
        Event StrategyUpdated(sender As Object, e As StrategyUpdateEventArgs)

        Function TryGetStrategy(strategyid As String, ByRef strategy As StrategyItem) As Boolean
        Sub RemoveAll()
        Sub Subscribe(bSubscriptionRequired As Boolean)
    End Interface
End Namespace
