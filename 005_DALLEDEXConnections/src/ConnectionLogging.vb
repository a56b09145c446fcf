''' <summary>
''' Global instance of ConnectionLogWriter static class.
''' </summary>
Public NotInheritable Class ConnectionLogging
    ''' <summary>
    ''' Read when a ConnectionLog is constructed, so later changes affect only instances created
    ''' afterwards.
    ''' </summary>
    Public Shared Property Writer As IConnectionLogWriter
    Public Shared Property FileLoggingEnabled As Boolean = False

    Private Sub New()
    End Sub
End Class
