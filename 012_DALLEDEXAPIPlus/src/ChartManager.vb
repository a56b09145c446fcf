' Manages a lazily opened connection to the chart data servers. Requests go straight out when the
' connection is logged in; otherwise they are queued, and the first one opens the connection. A
' successful login flushes the queue in arrival order, and chart replies coming back are re-raised
' as ProcessChartData. A one-second timer started on connect closes the connection after a minute
' with no request or login, so the next request reopens it. SyncRoot guards the connection, the
' queue and the activity time across callers, the timer thread and connection events.
Imports DALLEDEX.Messages
Imports System.Timers

Friend Class ChartManager
    Friend Event ProcessChartData(poMessage As Message)

#Region "Member Variables"
    Private moHost As Host

    ''' <summary>
    ''' WithEvents ties the Handles clauses below to whichever connection is assigned here; setting
    ''' it to Nothing unhooks them.
    ''' </summary>
    Private WithEvents moConChart As HostConnection

    ''' <summary>
    ''' Requests waiting for a logged-in connection, sent in FIFO order on login.
    ''' </summary>
    Private moChartDataRequestQueue As Queue(Of Message) = New Queue(Of Message)
    Private ReadOnly SyncRoot As Object = New Object

    Private WithEvents moChartTimer As Timers.Timer
    ''' <summary>
    ''' Time of the last request or successful login; the timer compares it with now to detect a
    ''' minute of idleness.
    ''' </summary>
    Private mdLastChartData As Date
#End Region

#Region "Constructor"
    Public Sub New(ByVal poHost As Host)
        moHost = poHost
    End Sub
#End Region

    ''' <summary>
    ''' Stop and Dispose errors are swallowed separately, so disposal runs even if Stop throws. The
    ''' chart timer keeps running; its next tick finds no connection and stops itself.
    ''' </summary>
    Public Sub Disconnect()
        SyncLock SyncRoot
            If moConChart IsNot Nothing Then
                Try
                    moConChart.Stop()
                Catch ex As Exception
                End Try
                Try
                    moConChart.Dispose()
                Catch ex As Exception
                End Try
                moConChart = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Grants requests only to users in the basic charting role; the message is not inspected, so
    ''' every other user is refused.
    ''' </summary>
    Private Function IsRequestPermissioned(ByVal poMessage As MsgChartDataRequestBase) As Boolean
        If moHost.UserData.InRoleBasicCharting Then
            ' Basic Chart Users have no permissions Check.
            Return True
        End If

        Return False
    End Function

    Public Function RequestChartData(ByVal poMessage As MsgChartDataRequestBase) As Boolean
        If Not IsRequestPermissioned(poMessage) Then
            Tracing.ErrorTrace("ChartManager.RequestChartData(), Not authorized.")
            Return False
        End If

        SyncLock SyncRoot
            ' With no chart servers configured the request is refused and never queued.
            If moHost.Settings.Config.ChartDataConnections.Count > 0 Then
                mdLastChartData = HighResolutionDateTime.Now
                ' On the first request, or the first after an idle close, the message is queued
                ' before the connection starts, so the login handler sends it.
                If moConChart Is Nothing Then
                    moChartDataRequestQueue.Enqueue(poMessage)
                    moConChart = New HostConnectionReal(moHost, DriverMode.ChartDataConnection, _
                                                        moHost.Settings.Config.ChartDataConnections, String.Empty)
                    moConChart.Start()
                Else
                    ' A connection that exists but is not logged in gets the message queued for
                    ' the login flush instead of sent.
                    If moConChart.IsLoggedIn Then
                        If goSwitchTrace.TraceVerbose Then Trace.WriteLine("ChartManager::ProcessChartDataRequest Sending chart data request: " & poMessage.ToXML, "T4APIPlus")
                        If goSwitchTrace.TraceInfo Then Trace.WriteLine(String.Format("ChartManager::ProcessChartDataRequest(), Sending chart data request {0} to chart servrer", _
                                                                                       poMessage.RequestID))

                        moConChart.SendMessage(poMessage) ' send msg
                        Return True
                    End If
                    moChartDataRequestQueue.Enqueue(poMessage)
                End If
            Else
                Trace.WriteLine("ChartManager::ProcessChartDataRequest(), Error: No chart data servers defined", "Error")
                Return False
            End If
        End SyncLock

        ' True means sent or queued, not that a reply will arrive.
        Return True
    End Function

    ''' <summary>
    ''' Same flow as the overload above, for cache generation requests, with the role check done
    ''' inline.
    ''' </summary>
    Public Function RequestChartData(ByVal poMessage As MsgChartCacheGenerationRequest) As Boolean
        If Not moHost.UserData.InRoleBasicCharting Then
            Tracing.ErrorTrace("ChartManager.RequestChartData(), Not authorized.")
            Return False
        End If

        SyncLock SyncRoot
            If moHost.Settings.Config.ChartDataConnections.Count > 0 Then
                mdLastChartData = HighResolutionDateTime.Now
                If moConChart Is Nothing Then
                    moChartDataRequestQueue.Enqueue(poMessage)
                    moConChart = New HostConnectionReal(moHost, DriverMode.ChartDataConnection, _
                                                        moHost.Settings.Config.ChartDataConnections, String.Empty)
                    moConChart.Start()
                Else
                    If moConChart.IsLoggedIn Then
                        Tracing.InfoTrace("ChartManager.ProcessChartDataRequest(), Sending chart caceh generation request to chart server. Max Gen: {0:MM/dd/yyyy HH:mm:ss}", _
                                           poMessage.CurrentGeneration)
                        moConChart.SendMessage(poMessage) ' send msg
                        Return True
                    End If
                    moChartDataRequestQueue.Enqueue(poMessage)
                End If
            Else
                Tracing.ErrorTrace("ChartManager.ProcessChartDataRequest(), Error: No chart data servers defined.")
                Return False
            End If
        End SyncLock

        Return True
    End Function

    ''' <summary>
    ''' Runs every second on a timer thread. With last activity at time t, the first tick after t
    ''' plus 60 s disposes the timer and the connection; the next request creates both again. Errors
    ''' while closing are swallowed and never leave the timer thread.
    ''' </summary>
    Private Sub moChartTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles moChartTimer.Elapsed
        If moChartTimer IsNot Nothing Then
            SyncLock SyncRoot
                Try
                    If moConChart IsNot Nothing Then
                        If mdLastChartData.AddMinutes(1) < HighResolutionDateTime.Now Then
                            moChartTimer.Stop()
                            moChartTimer.Dispose()
                            moChartTimer = Nothing
                            Try
                                moConChart.Dispose()
                            Catch ex As Exception
                            End Try
                            moConChart = Nothing
                        End If
                    Else 'moConChart is nothing so the connection has disconnected. Why is the timer still running?
                        moChartTimer.Stop()
                        moChartTimer.Dispose()
                        moChartTimer = Nothing
                    End If
                Catch ex As Exception
                End Try
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Forwards only the listed chart reply types; exceptions from ProcessChartData subscribers are
    ''' logged so they do not reach the connection. Series-done, quote list and all other types are
    ''' ignored.
    ''' </summary>
    Private Sub moConChart_Message(ByVal poCon As HostConnection, ByVal poMessage As DALLEDEX.Messages.Message) Handles moConChart.Message
        Select Case (poMessage.MessageType)
            Case MessageType.MsgChartDataResponseProfile2, MessageType.MsgChartCacheMarketDone, _
                 MessageType.MsgChartCacheLastOptExp, MessageType.MsgChartCacheAccessTime, _
                 MessageType.ChartContractData, MessageType.ChartDataBatch, MessageType.ChartConsolidatedData, MessageType.ChartCacheGeneration
                Try
                    RaiseEvent ProcessChartData(poMessage)
                Catch ex As Exception
                    Tracing.ErrorTrace("ChartManager.moConChart_Message(), Error processing chart data response: {0}", _
                                         ex)
                End Try
            Case MessageType.MsgChartCacheSeriesDone
            Case MessageType.MsgXQListQuotes
        End Select
    End Sub

    Private Sub moConChart_Connected(ByVal poCon As HostConnection) Handles moConChart.Connected
        If goSwitchTrace.TraceInfo Then Trace.WriteLine("ChartManager::moConChart_Connected", "T4APIPlus")
        ' Each connect starts a new one-second idle timer; assigning the WithEvents field hooks
        ' its Elapsed handler.
        moChartTimer = New System.Timers.Timer(1000) ' Interval=1 second
        moChartTimer.Start()
    End Sub

    ''' <summary>
    ''' A disconnect changes no state; the connection field and timer stay until Disconnect or the
    ''' idle check clears them.
    ''' </summary>
    Private Sub moConChart_Disconnected(ByVal poCon As HostConnection, ByVal psReason As String) Handles moConChart.Disconnected
        If goSwitchTrace.TraceInfo Then Trace.WriteLine("ChartManager::moConChart_Disconnected", "T4APIPlus")
    End Sub

    Private Sub moConChart_LoginResponse(ByVal poCon As HostConnection, _
                                         ByVal poMessage As DALLEDEX.Messages.MsgLoginResponse2) _
                                         Handles moConChart.LoginMasterSuccess
        SyncLock SyncRoot
            ' Login counts as activity, restarting the one-minute idle window before the queued
            ' requests go out.
            mdLastChartData = HighResolutionDateTime.Now
            While moChartDataRequestQueue.Count > 0
                Dim loMessage As Message = moChartDataRequestQueue.Dequeue

                ' A failed send is logged and that request is lost, as it is already dequeued; the
                ' remaining ones are still sent.
                Try
                    moConChart.SendMessage(loMessage) ' send msg
                Catch ex As Exception
                    Tracing.ErrorTrace("ChartManager.moConChart_LoginResponse Error sending request {0} : {1}", _
                                       loMessage.ToXML, ex)
                End Try
            End While
        End SyncLock
    End Sub

End Class
