Option Explicit On
Imports System.Threading

''' <summary>
''' Holds every live connection and, once a second, lets each one connect (OnConnectTimer) and
''' send or check heartbeats (OnHeartbeatTimer). Both count their calls as seconds, so the
''' period must stay at 1,000 ms.
''' </summary>
Friend Class ConnectionThread

    Private Const mciPeriod As Integer = 1000

    Private ReadOnly moConnections As New List(Of BaseConnection)
    Private ReadOnly moLock As New Object
    Private moTimer As Timer
    Private miInTimer As Integer = 0

    Public Sub AddConnection(ByVal poConnection As BaseConnection)
        SyncLock moLock
            If Not moConnections.Contains(poConnection) Then moConnections.Add(poConnection)
            If moTimer Is Nothing Then moTimer = New Timer(AddressOf OnTimer, Nothing, mciPeriod, mciPeriod)
        End SyncLock
    End Sub

    Public Sub RemoveConnection(ByVal poConnection As BaseConnection)
        SyncLock moLock
            moConnections.Remove(poConnection)
            If moConnections.Count = 0 AndAlso moTimer IsNot Nothing Then
                moTimer.Dispose()
                moTimer = Nothing
            End If
        End SyncLock
    End Sub

    Public ReadOnly Property ConnectionCount As Integer
        Get
            SyncLock moLock
                Return moConnections.Count
            End SyncLock
        End Get
    End Property

    Private Sub OnTimer(ByVal state As Object)
        ' A tick that finds the previous one still running is skipped rather than stacked.
        If Interlocked.Exchange(miInTimer, 1) = 1 Then Exit Sub
        Try
            Dim loConnections() As BaseConnection
            SyncLock moLock
                loConnections = moConnections.ToArray
            End SyncLock
            For Each loConnection As BaseConnection In loConnections
                loConnection.OnConnectTimer()
                loConnection.OnHeartbeatTimer()
            Next
        Catch ex As Exception
            Trace.WriteLine("ConnectionThread::OnTimer Error: " & ex.ToString, "Error")
        Finally
            Interlocked.Exchange(miInTimer, 0)
        End Try
    End Sub

End Class
