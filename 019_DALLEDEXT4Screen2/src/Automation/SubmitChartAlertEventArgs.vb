' Carries a chart alert submission: the target chart plus two configuration objects created with
' the instance and never reassigned, so callers edit them in place.
Imports DALLEDEX.Automation.Messages.Client
Imports DALLEDEX.Automation.Alerts

Namespace Automation

    Public Class SubmitChartAlertEventArgs
        Public Property Chart As T4Chart.TradeChart
        Public ReadOnly Property Config As New ChartAlertConfig
        Public ReadOnly Property AlertConfig As New AlertDetailConfig


        Public Overrides Function ToString() As String
            Return String.Format("Chart Alert: {0}", Chart.Description)
        End Function

        Public Sub New(ByVal poChart As T4Chart.TradeChart)
            Chart = poChart

        End Sub
    End Class
End Namespace
