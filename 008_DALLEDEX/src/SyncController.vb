Imports System.Threading

''' <summary>
''' A named, re-entrant lock. EnterLock is a monitor (so Wait and Pulse work while holding it);
''' EnterReadLock and EnterWriteLock use a reader/writer lock. ExitLock releases the lock this
''' thread took last, whichever kind it is. The tags name the caller for tracing.
''' </summary>
Public Class SyncController

    Private Enum LockKind
        Monitor
        Read
        Write
    End Enum

    Public ReadOnly Name As String
    Private ReadOnly moLock As New Object
    Private ReadOnly moRWLock As New ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion)
    Private ReadOnly moHeld As New ThreadLocal(Of Stack(Of LockKind))(Function() New Stack(Of LockKind))

    Public Sub New(psName As String)
        Name = psName
    End Sub

    Public Sub EnterLock(psTag As String)
        Monitor.Enter(moLock)
        moHeld.Value.Push(LockKind.Monitor)
    End Sub

    Public Function TryEnterLock(psTag As String) As Boolean
        If Not Monitor.TryEnter(moLock) Then Return False
        moHeld.Value.Push(LockKind.Monitor)
        Return True
    End Function

    Public Sub EnterReadLock(psTag As String, Optional piTimeout As Integer = -1)
        If Not moRWLock.TryEnterReadLock(piTimeout) Then
            Throw New TimeoutException(String.Format("{0}: read lock not taken in {1} ms [{2}]", Name, piTimeout, psTag))
        End If
        moHeld.Value.Push(LockKind.Read)
    End Sub

    Public Sub EnterWriteLock(psTag As String, Optional piTimeout As Integer = -1)
        If Not moRWLock.TryEnterWriteLock(piTimeout) Then
            Throw New TimeoutException(String.Format("{0}: write lock not taken in {1} ms [{2}]", Name, piTimeout, psTag))
        End If
        moHeld.Value.Push(LockKind.Write)
    End Sub

    Public Sub ExitLock(psTag As String)
        Dim loHeld As Stack(Of LockKind) = moHeld.Value
        If loHeld.Count = 0 Then
            Throw New SynchronizationLockException(String.Format("{0}: ExitLock without a lock held [{1}]", Name, psTag))
        End If
        Select Case loHeld.Pop()
            Case LockKind.Read
                moRWLock.ExitReadLock()
            Case LockKind.Write
                moRWLock.ExitWriteLock()
            Case Else
                Monitor.Exit(moLock)
        End Select
    End Sub

    ''' <summary>Releases the monitor until pulsed (the caller holds EnterLock).</summary>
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
