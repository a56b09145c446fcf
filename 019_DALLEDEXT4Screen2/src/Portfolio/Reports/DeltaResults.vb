Imports DALLEDEX.OptionsMath.Util
Imports DALLEDEX.T4Screen2.Portfolio.Config

Namespace Portfolio.Reports

    ''' <summary>
    ''' Futures-equivalent delta of positions at each slide step, for the margin spread charge. A
    ''' contract month's positions add up to its "Delta" (ContractMonthSum); adding the months of a
    ''' contract (ContractSum) keeps the long and short month deltas apart, and the smaller side is
    ''' the number of inter-month "Spreads": months of +5 and -3 give LongDelta 5, ShortDelta -3,
    ''' Spreads 3.
    ''' </summary>
    Friend Class DeltaResults
        Inherits ResultsBase

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal lowerbound As Integer, ByVal length As Integer)
            MyBase.New(lowerbound, length)
        End Sub

        Public Shared Function CreateDeltaResults(ByVal slideintervals As SlideIntervalResults, ByVal netpos As NetPositionInfo, ByVal marketinfo As MarketInfo,
                                                  ByVal undmarketinfo As UndMarketInfo, ByVal afcresults As AFCResults, ByVal config As AnalyzerFormConfig) As DeltaResults
            If slideintervals Is Nothing OrElse slideintervals.Length < 1 Then Return New DeltaResults()
            Dim result As New DeltaResults(slideintervals.LowerBound, slideintervals.Length)
            Try
                If netpos IsNot Nothing AndAlso marketinfo IsNot Nothing AndAlso afcresults IsNot Nothing Then
                    Dim pricer As New PositionPricer(marketinfo, undmarketinfo, config)
                    If pricer.IsPriced Then
                        Dim qty As Integer = netpos.GetNet(config)
                        For x As Integer = result.LowerBound To result.HigherBound
                            Dim afc As Double? = Nothing
                            If afcresults.TryGetValue("AFC", x, afc) Then
                                result.SetValue("Delta", x, qty * pricer.Greek(ModelOutputType.d, afc.Value, pricer.Volatility(afc.Value)))
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return result
        End Function

        Private Shared Function GetBounds(ByVal value1 As DeltaResults, ByVal value2 As DeltaResults) As DeltaResults
            If value1 IsNot Nothing AndAlso value1.Length > 0 Then Return value1
            If value2 IsNot Nothing AndAlso value2.Length > 0 Then Return value2
            Return Nothing
        End Function

        ''' <summary>The deltas of positions in one contract month added step by step.</summary>
        Public Shared Function ContractMonthSum(ByVal value1 As DeltaResults, ByVal value2 As DeltaResults) As DeltaResults
            Dim bounds As DeltaResults = GetBounds(value1, value2)
            If bounds Is Nothing Then Return New DeltaResults()
            Dim result As New DeltaResults(bounds.LowerBound, bounds.Length)
            result.SumAndApply(If(value1 Is Nothing, New Dictionary(Of String, Double?()), value1.ResultList),
                               If(value2 Is Nothing, New Dictionary(Of String, Double?()), value2.ResultList))
            Return result
        End Function

        ''' <summary>
        ''' Adds one contract month (its "Delta") to the running contract totals: the month's delta
        ''' goes to LongDelta or ShortDelta by sign, and Spreads is the smaller of the two sides.
        ''' </summary>
        Public Shared Function ContractSum(ByVal month As DeltaResults, ByVal total As DeltaResults) As DeltaResults
            Dim bounds As DeltaResults = GetBounds(month, total)
            If bounds Is Nothing Then Return New DeltaResults()
            Dim result As New DeltaResults(bounds.LowerBound, bounds.Length)
            Try
                For x As Integer = result.LowerBound To result.HigherBound
                    Dim delta As Double? = Nothing
                    Dim longdelta As Double? = Nothing
                    Dim shortdelta As Double? = Nothing
                    If month IsNot Nothing Then month.TryGetValue("Delta", x, delta)
                    If total IsNot Nothing Then
                        total.TryGetValue("LongDelta", x, longdelta)
                        total.TryGetValue("ShortDelta", x, shortdelta)
                    End If
                    Dim d As Double = delta.GetValueOrDefault()
                    Dim l As Double = longdelta.GetValueOrDefault() + Math.Max(d, 0)
                    Dim s As Double = shortdelta.GetValueOrDefault() + Math.Min(d, 0)
                    result.SetValue("LongDelta", x, l)
                    result.SetValue("ShortDelta", x, s)
                    result.SetValue("Spreads", x, Math.Min(l, -s))
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return result
        End Function

        Public Overrides Function TryGetFieldDisplayFormat(ByVal field As String, ByRef value As String) As Boolean
            value = "{0:#,##0.00}"
            Return True
        End Function
    End Class

End Namespace
