Option Strict On

Imports DALLEDEX.Plugin

''' <summary>
''' An abstraction for time that returns T4Screen remote time if available
''' </summary>
Public Class HostTimeProvider
    Implements ITimeProvider

    ''' <summary>
    ''' Returns remote time if available
    ''' </summary>
    Public ReadOnly Property SystemTime() As DateTime Implements ITimeProvider.SystemTime
        Get
            ' With no host, the local high-resolution clock is used. Otherwise the host's
            ' remote time is returned so times line up with the host.
            If modMain.GlobalCore.Host Is Nothing Then
                Return HighResolutionDateTime.Now
            Else
                Return modMain.GlobalCore.Host.RemoteTime()
            End If
        End Get
    End Property
End Class
