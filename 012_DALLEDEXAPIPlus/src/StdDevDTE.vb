''' <summary>
''' Converts between a strike price and its distance from a reference price measured in standard
''' deviations, where one deviation spans referencecash * vol * Sqrt(timeinyears).
''' GetImpliedStandardDeviation and GetStrikeCashFromStandardDeviation are exact inverses, and the
''' other methods chain them: they re-project knots to a new time, move strikes when the volatility
''' is incremented, and shift a strike when the reference floats away from the at-the-money price.
''' Every method catches and traces its own exceptions, then returns Nothing, 0 or whatever it has
''' built so far.
''' </summary>
Public Class StdDevDTE
    ''' <summary>
    ''' Returns Nothing unless vol, reference and time all have values. For example, ref 100, vol
    ''' 0.2, stddev 1 and t 0.25 give Sqrt 0.5, so 100 * (1 + 0.1) = 110.
    ''' </summary>
    Public Shared Function GetStrikeCashFromStandardDeviation(stddev As Double, cruxvol As Double?, referencecash As Double?, timeinyears As Double?) As Double?
        Dim cash As Double? = Nothing
        Try
            If cruxvol.HasValue AndAlso referencecash.HasValue AndAlso timeinyears.HasValue Then
                cash = referencecash.Value * (1 + cruxvol.Value * stddev * Math.Sqrt(timeinyears.Value))
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("StdDevDTE::GetStrikeCashFromStandardDeviation Error:{0}", ex.ToString(), "Error"))
        End Try
        Return cash
    End Function
    ''' <summary>
    ''' Returns 0 when xcash or atmcash is missing, or when reference or vol is zero or missing. A
    ''' zero atmcash returns xcash unchanged. A missing time makes the implied deviation Nothing,
    ''' which also leaves the result at 0.
    ''' </summary>
    Public Shared Function StandardDeviationStrikeTransformation(xcash As Double?, referencecash As Double?, atmcash As Double?, cruxvol As Double?, timeinyears As Double?, floatrate As Double?) As Double
        Dim cash As Double
        Try
            If xcash.HasValue AndAlso atmcash.HasValue AndAlso referencecash.GetValueOrDefault() <> 0 AndAlso cruxvol.GetValueOrDefault() <> 0 Then 'has required parameters
                If atmcash = 0 Then
                    cash = xcash.Value
                Else
                    Dim impliedstddev As Double? = GetImpliedStandardDeviation(xcash, referencecash, cruxvol, timeinyears)
                    If impliedstddev.HasValue Then
                        Dim basestrikecash = Vol.GetFloatCash(referencecash, referencecash, floatrate, atmcash)
                        ' Projects the float offset (basestrike minus reference) by the implied
                        ' deviation and adds only the growth to xcash. For example, ref 100, atm
                        ' 98, floatrate 0.5, vol 0.2, t 0.25 and x 110 give sd 1 and base 99. That
                        ' makes invol -1 and outvol -1.1, so delta is -0.1 and the result is
                        ' 109.9.
                        Dim outvol As Double? = GetStrikeCashFromStandardDeviation(impliedstddev.Value, cruxvol, basestrikecash.GetValueOrDefault() - referencecash, timeinyears)
                        Dim invol As Double? = basestrikecash.GetValueOrDefault() - referencecash
                        Dim delta As Double? = outvol - invol
                        cash = xcash.Value + delta.Value
                    End If
                End If

            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("StdDevDTE::StandardDeviationStrikeTransformation Error:{0}", ex.ToString(), "Error"))
        End Try
        Return cash
    End Function
    Public Shared Function GetImpliedStandardDeviation(xcash As Double?, referencecash As Double?, cruxvol As Double?, timeinyears As Double?) As Double?
        Dim sd As Double? = Nothing
        Try
            If xcash.HasValue AndAlso referencecash.HasValue AndAlso timeinyears.HasValue AndAlso cruxvol.HasValue Then
                If referencecash.Value <> 0.0 AndAlso cruxvol <> 0 AndAlso timeinyears <> 0 Then
                    ' Inverse of GetStrikeCashFromStandardDeviation. For example, x 110, ref 100,
                    ' vol 0.2 and t 0.25 give 10 / (100 * 0.2 * 0.5) = 1. A zero reference, vol or
                    ' time yields Nothing instead of dividing.
                    sd = (xcash.Value - referencecash.Value) / (referencecash.Value * cruxvol.Value * Math.Sqrt(timeinyears.Value))
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("StdDevDTE::GetImpliedStandardDeviation Error:{0}", ex.ToString(), "Error"))
        End Try
        Return sd
    End Function
    Public Shared Function GetStandardDeviationTimeChangeKnots(knots As SortedList(Of Double, VolatilityItem), referencecash As Double?, crux As Double?, referencetimeinyears As Double?, timeinyears As Double?) As SortedList(Of Double, VolatilityItem)
        Dim chgknots As New SortedList(Of Double, VolatilityItem)
        Try
            For Each item As VolatilityItem In knots.Values
                ' Holds each knot's deviation fixed while changing the time. For example, strike
                ' 110 at t 0.25 (sd 1) becomes 100 * (1 + 0.2 * 0.25) = 105 at t 0.0625.
                Dim sd As Double? = GetImpliedStandardDeviation(item.StrikeCash, referencecash, crux, referencetimeinyears)
                If sd.HasValue Then
                    Dim newcash As Double? = GetStrikeCashFromStandardDeviation(sd.Value, crux, referencecash, timeinyears)
                    If newcash.HasValue Then
                        ' Keys are the new strikes, so two knots mapping to the same strike
                        ' overwrite each other. The volatility is rounded to 5 decimals through
                        ' Decimal. A Nothing knots list throws, is caught, and an empty list is
                        ' returned.
                        chgknots(newcash.Value) = New VolatilityItem(newcash, CDbl(Math.Round(CDec(item.Volatility), 5)))
                    End If
                End If
            Next
        Catch ex As Exception
            Trace.WriteLine(String.Format("StdDevDTE::StandardDeviationTimeChange Error:{0}", ex.ToString(), "Error"))
        End Try
        Return chgknots
    End Function
    Public Shared Function StandardDeviationIncrementVolatility(xcash As Double?, referencecash As Double?, crux As Double?, timeinyears As Double?, increment As Double?) As Double
        Dim cash As Double
        Try
            ' Because crux.HasValue is tested before the nullable comparison, hasVol always has a
            ' value. The block therefore runs only when every check passes.
            Dim hasVol As Boolean? = xcash.HasValue AndAlso referencecash.HasValue AndAlso referencecash.Value <> 0.0 AndAlso crux.HasValue AndAlso crux <> 0
            If Not hasVol.HasValue OrElse hasVol.GetValueOrDefault() Then
                If increment.HasValue AndAlso hasVol.HasValue Then
                    Dim impliedstddev As Double? = GetImpliedStandardDeviation(xcash, referencecash, crux, timeinyears)
                    If impliedstddev.HasValue Then
                        Dim xvol As Double = impliedstddev.Value
                        ' Keeps the strike's deviation fixed under the old vol and re-projects it
                        ' with crux + increment. For example, x 110, ref 100, crux 0.2, t 0.25 and
                        ' increment 0.02 give sd 1, so 100 * (1 + 0.22 * 0.5) = 111. Any missing
                        ' input leaves 0.
                        Dim outstrikecash As Double? = GetStrikeCashFromStandardDeviation(xvol, crux + increment, referencecash, timeinyears)
                        cash = outstrikecash.GetValueOrDefault()
                    End If
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("StdDevDTE::StandardDeviationIncrementVolatility Error:{0}", ex.ToString(), "Error"))
        End Try
        Return cash
    End Function
    Public Shared Function GetIncrementedKnots(knots As IEnumerable(Of VolatilityItem), volatilityincrement As Double?, referencecash As Double?, crux As Double?, timeinyears As Double?) As List(Of VolatilityItem)
        Dim incrknots As New List(Of VolatilityItem)
        Try
            If Not knots Is Nothing AndAlso crux.HasValue Then
                For Each item As VolatilityItem In knots
                    Dim newcash = StandardDeviationIncrementVolatility(item.StrikeCash, referencecash, crux, timeinyears, volatilityincrement)
                    ' The output keeps the input order, and a knot whose strike can't be computed
                    ' gets strike 0. A Nothing increment throws on .Value, so the caught error
                    ' returns only the knots added before it.
                    incrknots.Add(New VolatilityItem(newcash, CDbl(Math.Round(CDec(item.Volatility + volatilityincrement.Value), 5))))
                Next
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("StdDevDTE::GetIncrementedKnots Error:{0}", ex.ToString(), "Error"))
        End Try
        Return incrknots
    End Function
End Class
