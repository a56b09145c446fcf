''' <summary>
''' Abstract base for a spreader host. Subclasses supply disposal and position creation, and call
''' SendAPIMessages to raise the Messages event. That call traces any exception thrown by a handler
''' instead of passing it to the caller.
''' </summary>
Public MustInherit Class SpreaderHost
    Implements IDisposable

    Public MustOverride Sub Dispose() Implements IDisposable.Dispose

    Public MustOverride Function CreatePosition(poHost As Host, poAccount As Account, poMarket As Market) As Position

    Friend Event Messages(poMessage As DALLEDEX.Messages.Message())
    Protected Sub SendAPIMessages(poMessages() As DALLEDEX.Messages.Message)
        Try
            RaiseEvent Messages(poMessages)
        Catch ex As Exception
            Tracing.ErrorTrace("SpreaderHost.SendAPIMessage(), Error: {0}", ex)
        End Try
    End Sub

End Class
