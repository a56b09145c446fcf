' Tracks how many distinct subscription keys are currently active for each of four kinds (depth,
' MBO, quote and trade) and publishes each count as an EventSource polling counter. Each Mark
' method adds its key to that kind's set on subscribe and removes it otherwise. The counters read
' the set sizes whenever a listener polls, so the reported numbers follow the latest calls. All
' callers share the sets through the Log instance.
Imports System.Collections.Concurrent
Imports System.Diagnostics.Tracing

<EventSource(Name:="T4Screens-StreamingSubscriptionDiagnostics")>
Public Class StreamingSubscriptionDiagnostics
    Inherits EventSource
    ''' <summary>
    ''' Shared instance through which every subscription change is reported.
    ''' </summary>
    Public Shared ReadOnly Log As New StreamingSubscriptionDiagnostics

    ''' <summary>
    ''' Used as a set: key and value are the same subscription key, and only Count is read from
    ''' outside.
    ''' </summary>
    Private _depthSubscriptions As New ConcurrentDictionary(Of String, String)
    Private _mboSubscriptions As New ConcurrentDictionary(Of String, String)
    Private _quoteSubscriptions As New ConcurrentDictionary(Of String, String)
    Private _tradeSubscriptions As New ConcurrentDictionary(Of String, String)
    ''' <summary>
    ''' Each counter polls its set's Count, giving the number of distinct keys currently marked as
    ''' subscribed.
    ''' </summary>
    Private ReadOnly _depthSubscriptionCounter As PollingCounter
    Private ReadOnly _mboSubscriptionCounter As PollingCounter
    Private ReadOnly _quoteSubscriptionCounter As PollingCounter
    Private ReadOnly _tradeSubscriptionCounter As PollingCounter

    Public Sub New()
        _depthSubscriptionCounter = New PollingCounter("depth-subscriptions", Me,
                                                       Function() _depthSubscriptions.Count) With
                                                        {.DisplayName = "Depth Subscriptions"}
        _mboSubscriptionCounter = New PollingCounter("mbo-subscriptions", Me,
                                                       Function() _mboSubscriptions.Count) With
                                            {.DisplayName = "MBO Subscriptions"}
        _quoteSubscriptionCounter = New PollingCounter("quote-subscriptions", Me,
                                                        Function() _quoteSubscriptions.Count) With
                                            {.DisplayName = "Quote Subscriptions"}

        _tradeSubscriptionCounter = New PollingCounter("trade-subscriptions", Me,
                                                        Function() _tradeSubscriptions.Count) With
                                            {.DisplayName = "Trade Subscriptions"}
    End Sub

    ''' <summary>
    ''' Report a subscription event on behalf of on observer
    ''' </summary>
    ''' <param name="subscriptionKey"></param>
    ''' <param name="subscribe"></param>
    Public Sub MarkDepthSubscription(subscriptionKey As String,
                                     subscribe As Boolean)
        ' Subscribing a key that is already present changes nothing, so repeated subscribes count
        ' once, and a single unsubscribe removes the key however many subscribes came before it.
        If subscribe Then
            ' ConcurrentDictionary throws ArgumentNullException for a Nothing key, so
            ' subscriptionKey must be set.
            _depthSubscriptions.TryAdd(subscriptionKey, subscriptionKey)
        Else
            ' TryRemove needs an output variable; the removed value is not used, and removing an
            ' absent key does nothing.
            Dim dummy As String
            _depthSubscriptions.TryRemove(subscriptionKey, dummy)
        End If
    End Sub

    ''' <summary>
    ''' Follows the same set rules as MarkDepthSubscription, applied to the MBO set.
    ''' </summary>
    Public Sub MarkMBOSubscription(subscriptionKey As String,
                                             subscribe As Boolean)
        If subscribe Then
            _mboSubscriptions.TryAdd(subscriptionKey, subscriptionKey)
        Else
            Dim dummy As String
            _mboSubscriptions.TryRemove(subscriptionKey, dummy)
        End If
    End Sub

    ''' <summary>
    ''' Follows the same set rules, applied to the quote set.
    ''' </summary>
    Public Sub MarkQuoteSubscription(subscriptionKey As String,
                                             subscribe As Boolean)
        If subscribe Then
            _quoteSubscriptions.TryAdd(subscriptionKey, subscriptionKey)
        Else
            Dim dummy As String
            _quoteSubscriptions.TryRemove(subscriptionKey, dummy)
        End If
    End Sub

    ''' <summary>
    ''' Follows the same set rules, applied to the trade set.
    ''' </summary>
    Public Sub MarkTradeSubscription(subscriptionKey As String,
                                             subscribe As Boolean)
        If subscribe Then
            _tradeSubscriptions.TryAdd(subscriptionKey, subscriptionKey)
        Else
            Dim dummy As String
            _tradeSubscriptions.TryRemove(subscriptionKey, dummy)
        End If
    End Sub
End Class
