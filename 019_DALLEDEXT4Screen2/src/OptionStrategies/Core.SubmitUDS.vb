''' <summary>
''' Core's user-defined strategy request for the option strategies (StrategyItem.CreateRFQUDS): the
''' legs, in the order given, become one UDS creation request of the current account.
''' </summary>
Partial Public Class Core

    ''' <summary>
    ''' Sends a request to create a user-defined strategy of the given type from the legs (side,
    ''' ratio as volume, leg price and delta). Nothing is sent when the user may not create
    ''' strategies or a leg is refused (another exchange, or an exchange without UDS); the reason
    ''' is traced.
    ''' </summary>
    Public Sub SubmitUDS(ByVal penStrategyType As StrategyType, ByVal poLegs As List(Of IStrategyLeg))
        Try
            If poLegs Is Nothing OrElse poLegs.Count = 0 OrElse Account Is Nothing Then Exit Sub
            Dim loUDS As APIPlus.CreateUDS = Host.MarketData.CreateUDS(penStrategyType, Account)
            If loUDS Is Nothing Then Exit Sub
            loUDS.OrderSource = OrderSource.Strategy
            For Each loLeg As IStrategyLeg In poLegs
                Dim loUDSLeg As New APIPlus.CreateUDS.Leg(loLeg.Market, loLeg.BuySell, loLeg.Ratio)
                loUDSLeg.Price = loLeg.LegPrice
                loUDSLeg.Delta = loLeg.LegDelta
                Dim lsError As String = loUDS.AddLeg(loUDSLeg)
                If lsError <> "" Then
                    Tracing.ErrorTrace("Core.SubmitUDS(): {0}", lsError)
                    Exit Sub
                End If
            Next
            loUDS.Send()
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

End Class
