''' <summary>
''' The DDE server "T4Screen" of the main window: started with the window, and its changed items
''' pushed to the DDE clients on a timer whose interval a client can set (COMMAND topic "TMR_n").
''' </summary>
Partial Public Class frmMain

    Private moDDE As DDE
    Private WithEvents moDDETimer As New Timer With {.Interval = 500}

    Private Sub StartDDE()
        Try
            moDDE = New DDE(Me)
            moDDE.Start()
            moDDETimer.Start()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    Private Sub StopDDE()
        moDDETimer.Stop()
        If moDDE IsNot Nothing Then
            moDDE.Dispose()
            moDDE = Nothing
        End If
    End Sub

    ''' <summary>The interval (ms) of the timer that pushes DDE updates: 10 to 60000.</summary>
    Public Function UpdateDDETimer(ByVal piInterval As Integer) As Boolean
        If piInterval < 10 OrElse piInterval > 60000 Then Return False
        moDDETimer.Interval = piInterval
        Return True
    End Function

    Private Sub moDDETimer_Tick(sender As Object, e As EventArgs) Handles moDDETimer.Tick
        If moDDE IsNot Nothing Then moDDE.OnTimer()
    End Sub
End Class
