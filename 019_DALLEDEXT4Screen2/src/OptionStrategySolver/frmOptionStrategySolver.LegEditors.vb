Namespace OptionStrategySolver
Partial Public Class frmOptionStrategySolver

    ''' <summary>The leg editor's cross: the leg leaves the strategy.</summary>
    Private Sub LegEditor_Remove(ByVal sender As Object, ByVal e As System.EventArgs)
        RemoveLegEditor(TryCast(sender, StrategyLegEditor))
    End Sub

    ''' <summary>A leg's side, ratio, price or delta changed: the templates and the strategy follow.</summary>
    Private Sub LegEditor_Changed(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            UpdateApplicableTemplateTabs()
            UpdateStrategyItem()
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
End Class
End Namespace
