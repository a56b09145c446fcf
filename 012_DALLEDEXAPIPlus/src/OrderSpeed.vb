''' <summary>
''' Reports how long an order spent in each processing layer: the API, the user handler, the account
''' handler and the exchange handler. The subclass stores each layer's round trip, and each one
''' wraps the round trip of the layer inside it. Each "only" time is found by subtracting the next
''' inner round trip from that layer's own. OrderSpeedReal fills the four durations from a
''' performance message, or sets only the API duration. Complete is true when all four durations are
''' nonzero.
''' </summary>
Public MustInherit Class OrderSpeed

    Public MustOverride ReadOnly Property Complete As Boolean
    Public ReadOnly Property APIOnlyTime As Integer
        Get
            ' For example, an API round trip of 120 and a user handler round trip of 90 give 30.
            ' If the inner value is larger, Math.Max returns 0 instead of a negative time.
            Return Math.Max(0, APIRoundTrip - UserHandlerRoundTrip)
        End Get
    End Property
    Public ReadOnly Property UserHandlerOnlyTime As Integer
        Get
            Return Math.Max(0, UserHandlerRoundTrip - AccountHandlerRoundTrip)
        End Get
    End Property
    Public ReadOnly Property AccountHandlerOnlyTime As Integer
        Get
            Return Math.Max(0, AccountHandlerRoundTrip - ExchangeHandlerRoundTrip)
        End Get
    End Property
    Public ReadOnly Property ExchangeHandlerOnlyTime As Integer
        Get
            ' The exchange handler is the innermost layer, so nothing is subtracted from it.
            Return ExchangeHandlerRoundTrip
        End Get
    End Property
    Public MustOverride ReadOnly Property APIRoundTrip As Integer
    Public MustOverride ReadOnly Property UserHandlerRoundTrip As Integer
    Public MustOverride ReadOnly Property AccountHandlerRoundTrip As Integer
    Public MustOverride ReadOnly Property ExchangeHandlerRoundTrip As Integer

End Class
Public Class OrderSpeedReal
    Inherits OrderSpeed
    Private mbComplete As Boolean = False
    Private miAPI As Integer = 0
    Private miUserHandler As Integer = 0
    Private miAccountHandler As Integer = 0
    Private miExchangeHandler As Integer = 0
    Friend Sub New()

    End Sub
    ''' <summary>
    ''' Copies each of the four durations and notes whether any of them changed. It returns True
    ''' only when something changed and all four are now nonzero, so a repeated or partial update
    ''' returns False.
    ''' </summary>
    Friend Function Update(poMessage As Messages.MsgOrderPerformance3, poUpdate As Messages.MsgOrderPerformance3.Order) As Boolean
        Dim bChanged = False
        If Not miAPI = poUpdate.APIDuration Then
            miAPI = poUpdate.APIDuration
            bChanged = True
        End If
        If Not miUserHandler = poUpdate.UHDuration Then
            miUserHandler = poUpdate.UHDuration
            bChanged = True
        End If
        If Not miAccountHandler = poUpdate.AHDuration Then
            miAccountHandler = poUpdate.AHDuration
            bChanged = True
        End If
        If Not miExchangeHandler = poUpdate.EHDuration Then
            miExchangeHandler = poUpdate.EHDuration
            bChanged = True
        End If
        ' A duration of 0 counts as not reported. Complete stays false until every layer has a
        ' nonzero value.
        mbComplete = Not miAPI = 0 AndAlso Not miUserHandler = 0 AndAlso Not miAccountHandler = 0 AndAlso Not miExchangeHandler = 0
        Return bChanged AndAlso mbComplete
    End Function
    ''' <summary>
    ''' Sets only the API duration, with no change tracking. It then recomputes Complete by the same
    ''' all-nonzero rule.
    ''' </summary>
    Friend Sub Update(piAPIDuration As Integer)
        Me.miAPI = piAPIDuration
        mbComplete = Not miAPI = 0 AndAlso Not miUserHandler = 0 AndAlso Not miAccountHandler = 0 AndAlso Not miExchangeHandler = 0
    End Sub
    Overrides ReadOnly Property Complete As Boolean
        Get
            Return mbComplete
        End Get
    End Property
    Overrides ReadOnly Property AccountHandlerRoundTrip As Integer
        Get
            Return miAccountHandler
        End Get
    End Property
    Overrides ReadOnly Property APIRoundTrip As Integer
        Get
            Return miAPI
        End Get
    End Property
    Overrides ReadOnly Property ExchangeHandlerRoundTrip As Integer
        Get
            Return miExchangeHandler
        End Get
    End Property
    Overrides ReadOnly Property UserHandlerRoundTrip As Integer
        Get
            Return miUserHandler
        End Get
    End Property
End Class
