Imports System.Threading

''' <summary>
''' A named, re-entrant lock. EnterLock, EnterReadLock and EnterWriteLock all take the same
''' monitor, so a thread may nest them in any order (a read lock taken inside a write lock, or the
''' other way round, never deadlocks or throws), and ExitLock releases whichever the thread took
''' last. Wait and Pulse work while holding it. The tags name the caller in timeout errors.
''' </summary>
Public Class SyncController

    Public ReadOnly Name As String
    Private ReadOnly moLock As New Object

    Public Sub New(psName As String)
        Name = psName
    End Sub

    Public Sub EnterLock(psTag As String)
        Monitor.Enter(moLock)
    End Sub

    Public Function TryEnterLock(psTag As String) As Boolean
        Return Monitor.TryEnter(moLock)
    End Function

    Public Sub EnterReadLock(psTag As String, Optional piTimeout As Integer = Timeout.Infinite)
        EnterWithTimeout(psTag, piTimeout)
    End Sub

    Public Sub EnterWriteLock(psTag As String, Optional piTimeout As Integer = Timeout.Infinite)
        EnterWithTimeout(psTag, piTimeout)
    End Sub

    Private Sub EnterWithTimeout(psTag As String, piTimeout As Integer)
        If Not Monitor.TryEnter(moLock, piTimeout) Then
            Throw New TimeoutException(String.Format("{0}: lock not taken in {1} ms [{2}]", Name, piTimeout, psTag))
        End If
    End Sub

    Public Sub ExitLock(psTag As String)
        Monitor.Exit(moLock)
    End Sub

    ''' <summary>Releases the lock until pulsed (the caller holds it).</summary>
    Public Function Wait(Optional piTimeout As Integer = Timeout.Infinite) As Boolean
        Return Monitor.Wait(moLock, piTimeout)
    End Function

    Public Sub Pulse()
        Monitor.Pulse(moLock)
    End Sub

    Public Sub PulseAll()
        Monitor.PulseAll(moLock)
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function

End Class
