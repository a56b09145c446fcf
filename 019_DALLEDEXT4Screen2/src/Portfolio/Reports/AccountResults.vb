Namespace Portfolio.Reports

    ''' <summary>
    ''' One account's totals for the account net report: theo P&amp;L and net greeks from the summed
    ''' GreekResults; the worst of the four shock impact scenarios at the centre step of the summed
    ''' SlideResults, and how much of the account's risk number it uses; the position equity change
    ''' at each slide step.
    ''' </summary>
    Friend Class AccountResults
        Public ReadOnly DayTheoPL As Double?
        Public ReadOnly Delta As Double?
        Public ReadOnly Vega As Double?
        Public ReadOnly Gamma As Double?
        Public ReadOnly Theta As Double?
        Public ReadOnly WorstCaseShockImpactCash As Double?
        Public ReadOnly WorstCaseShockImpactLocation As String = ""
        Public ReadOnly RiskNumber As Decimal?
        Public ReadOnly RiskNumberPercentageUsed As Double?
        Public ReadOnly EquitySlides As SlideResults

        Private Shared ReadOnly ShockImpactFields As String() = {"PEChangeShockImpactUndUpVolUp", "PEChangeShockImpactUndUpVolDown", "PEChangeShockImpactUndDownVolUp", "PEChangeShockImpactUndDownVolDown"}
        Private Shared ReadOnly ShockImpactLocations As String() = {"Und. Up Vol. Up", "Und. Up Vol. Down", "Und. Down Vol. Up", "Und. Down Vol. Down"}

        Public Sub New(ByVal accountinfo As AccountInfo, ByVal greeks As GreekResults, ByVal slides As SlideResults)
            If greeks IsNot Nothing Then
                greeks.TryGetValue("TheoPL", DayTheoPL)
                greeks.TryGetValue("NetDelta", Delta)
                greeks.TryGetValue("NetVega", Vega)
                greeks.TryGetValue("NetGamma", Gamma)
                greeks.TryGetValue("NetTheta", Theta)
            End If
            EquitySlides = If(slides, New SlideResults())
            If accountinfo IsNot Nothing Then RiskNumber = accountinfo.NonComparisonRiskNumber

            If slides IsNot Nothing AndAlso slides.Length > 0 Then
                Dim centre As Integer = If(slides.LowerBound <= 0 AndAlso slides.HigherBound >= 0, 0, slides.LowerBound)
                For i As Integer = 0 To ShockImpactFields.Length - 1
                    Dim v As Double? = Nothing
                    If slides.TryGetValue(ShockImpactFields(i), centre, v) Then
                        If Not WorstCaseShockImpactCash.HasValue OrElse v.Value < WorstCaseShockImpactCash.Value Then
                            WorstCaseShockImpactCash = v
                            WorstCaseShockImpactLocation = ShockImpactLocations(i)
                        End If
                    End If
                Next
            End If
            ' A loss of 5,000 against a risk number of 20,000 uses 25%.
            If WorstCaseShockImpactCash.HasValue AndAlso RiskNumber.HasValue AndAlso RiskNumber.Value <> 0 Then
                RiskNumberPercentageUsed = Math.Abs(Math.Min(WorstCaseShockImpactCash.Value, 0)) / CDbl(RiskNumber.Value)
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("AccountResults = DayTheoPL: {0} Delta: {1} WorstCaseShockImpact: {2} ({3}) RiskNumberUsed: {4}", DayTheoPL, Delta, WorstCaseShockImpactCash, WorstCaseShockImpactLocation, RiskNumberPercentageUsed)
        End Function
    End Class

End Namespace
