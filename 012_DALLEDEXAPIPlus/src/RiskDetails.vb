''' <summary>
''' An account's risk limits, read from the JSON text in MsgAccountDetails.RiskDetails. Values the
''' text does not give stay Nothing; text that is not JSON leaves them all Nothing.
''' </summary>
Public Class RiskDetails
    Public Property ComparisonPCChangeUnderlying As Decimal?
    Public Property ComparisonPCChangeVolatility As Decimal?
    Public Property ComparisonRiskNumber As Decimal?
    Public Property ComparisonNetLiqBalPCRiskNumber As Decimal?
    Public Property ComparisonWarningLevel As Decimal?
    Public Property MaxDailyTheoLoss As Decimal?
    Public Property MaxDailyTheoLossPCWarning As Decimal?
    Public Property GreekDelta As Decimal?
    Public Property GreekDeltaWarning As Decimal?
    Public Property GreekVega As Decimal?
    Public Property GreekVegaWarning As Decimal?
    Public Property GreekGamma As Decimal?
    Public Property GreekGammaWarning As Decimal?
    Public Property GreekTheta As Decimal?
    Public Property GreekThetaWarning As Decimal?

    Public Sub New()
    End Sub

    Public Sub New(ByVal psJSON As String)
        If String.IsNullOrWhiteSpace(psJSON) Then Return
        Try
            Newtonsoft.Json.JsonConvert.PopulateObject(psJSON, Me)
        Catch ex As Exception
            Tracing.WarnTrace("RiskDetails.New(), unreadable risk details: {0}", ex.Message)
        End Try
    End Sub
End Class
