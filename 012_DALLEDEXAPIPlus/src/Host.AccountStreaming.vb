Imports DALLEDEX.APIPlus.T4APIPlus

Partial Public Class Host

    Private mbConnectionLogsAccountEnable As Boolean

    ''' <summary>The web API address of the server kind logged in to, without the closing "/".</summary>
    Public ReadOnly Property BaseUrl As String
        Get
            Return Settings.ServerType.GetBaseUrl().TrimEnd("/"c)
        End Get
    End Property

    ''' <summary>Whether the account streaming connection writes a connection log.</summary>
    Public Property ConnectionLogsAccountEnable As Boolean
        Get
            Return mbConnectionLogsAccountEnable
        End Get
        Set(ByVal value As Boolean)
            mbConnectionLogsAccountEnable = value
        End Set
    End Property

    ''' <summary>
    ''' Asks the server for a token for its web services (MsgAuthenticationTokenRequest) and gives
    ''' it when the answer comes; Nothing when the answer is a failure or none comes in 30 seconds.
    ''' </summary>
    Public Async Function GetAuthTokenAsync() As Task(Of String)
        Dim loAnswer As New TaskCompletionSource(Of MsgAuthenticationTokenResponse)
        Dim loHandler As AuthenticationTokenEventHandler = Sub(poMsg) loAnswer.TrySetResult(poMsg)
        AddHandler AuthenticationToken, loHandler
        Try
            SendMessage(New MsgAuthenticationTokenRequest With {.UserID = UserData.UserID}, False)
            If Await Task.WhenAny(loAnswer.Task, Task.Delay(TimeSpan.FromSeconds(30))) IsNot loAnswer.Task Then
                Tracing.ErrorTrace("Host.GetAuthTokenAsync(), No answer to the token request in 30 seconds")
                Return Nothing
            End If
        Finally
            RemoveHandler AuthenticationToken, loHandler
        End Try
        Dim loMsg As MsgAuthenticationTokenResponse = loAnswer.Task.Result
        If Not String.IsNullOrEmpty(loMsg.FailureReason) Then
            Tracing.ErrorTrace("Host.GetAuthTokenAsync(), Token request failed: {0}", loMsg.FailureReason)
            Return Nothing
        End If
        Return loMsg.Token
    End Function

End Class
