Namespace Functions
Public Module Bachelier
    ''' <summary>
    ''' Returns the Bachelier model output chosen by OutPut, or Nothing when OutPut has no matching
    ''' case or any step throws; v is a volatility in units that basiscash scales, so v = 20 with
    ''' basiscash = 0.01 gives an absolute volatility of 0.2.
    ''' </summary>
    Public Function BachelierCalc(ByVal OutPut As DALLEDEX.OptionsMath.Util.ModelOutputType, ByVal thetadays As Integer, ByVal basiscash As Double, Optional ByVal CallPut As CallPutType = CallPutType.none_, Optional ByVal S As Double = 0.0, Optional ByVal x As Double = 0.0, Optional ByVal T As Double = 0.0, Optional ByVal r As Double = 0.0, Optional ByVal b As Double = 0.0, Optional ByVal v As Double = 0.0, Optional ByVal tickvalue As Double = 0.01) As Nullable(Of Double)
        Try
            ' Clamps expiry to a tiny positive time so Math.Sqrt(T) stays nonzero; the recursive
            ' calls below that pass T - 1/thetadays get clamped here as well.
            T = Math.Max(T, 0.000000001)

            Select Case OutPut
                Case DALLEDEX.OptionsMath.Util.ModelOutputType.p ' Option Price 
                    Return BachelierPrice(CallPut, S, x, T, r, b, v * basiscash)
                Case DALLEDEX.OptionsMath.Util.ModelOutputType.d ' Delta
                    ' Analytic delta: a call uses (S - x) over the scaled volatility times root T,
                    ' and a put negates the same function taken at (x - S).
                    Return If(CallPut = CallPutType.call_, CND((S - x) / (v * basiscash * Math.Sqrt(T))), -1 * CND((x - S) / (v * basiscash * Math.Sqrt(T))))
                Case DALLEDEX.OptionsMath.Util.ModelOutputType.dt
                    ' Delta change over one step of time, where 1/thetadays is one step; with
                    ' thetadays = 365 and T = 0.5, the shifted T is about 0.49726.
                    Return BachelierCalc(DALLEDEX.OptionsMath.Util.ModelOutputType.d, thetadays, basiscash, CallPut, S, x, T - (1 / thetadays), r, b, v) - BachelierCalc(DALLEDEX.OptionsMath.Util.ModelOutputType.d, thetadays, basiscash, CallPut, S, x, T, r, b, v)
                Case DALLEDEX.OptionsMath.Util.ModelOutputType.dddv
                    Return BachelierCalc(DALLEDEX.OptionsMath.Util.ModelOutputType.d, thetadays, basiscash, CallPut, S, x, T, r, b, v + 1) - BachelierCalc(DALLEDEX.OptionsMath.Util.ModelOutputType.d, thetadays, basiscash, CallPut, S, x, T, r, b, v)
                Case DALLEDEX.OptionsMath.Util.ModelOutputType.g ' Gamma
                    ' Gamma is scaled by tickvalue, which is the only output that uses that
                    ' argument.
                    Return (1 / (v * basiscash * Math.Sqrt(T))) * (ND((S - x) / (v * basiscash * Math.Sqrt(T))) * tickvalue)
                Case DALLEDEX.OptionsMath.Util.ModelOutputType.v ' Vega
                    ' Vega by finite difference: raising v by 1 adds one basiscash to the scaled
                    ' volatility, so 20 to 21 with basiscash 0.01 moves it from 0.2 to 0.21.
                    Return BachelierPrice(CallPut, S, x, T, r, b, (v + 1) * basiscash) - BachelierPrice(CallPut, S, x, T, r, b, v * basiscash)
                Case DALLEDEX.OptionsMath.Util.ModelOutputType.vt ' VetaDTE
                    Return BachelierCalc(DALLEDEX.OptionsMath.Util.ModelOutputType.v, thetadays, basiscash, CallPut, S, x, T - (1 / thetadays), r, b, v) - BachelierCalc(DALLEDEX.OptionsMath.Util.ModelOutputType.v, thetadays, basiscash, CallPut, S, x, T, r, b, v)
                Case DALLEDEX.OptionsMath.Util.ModelOutputType.dvdv
                    Return BachelierCalc(DALLEDEX.OptionsMath.Util.ModelOutputType.v, thetadays, basiscash, CallPut, S, x, T, r, b, v + 1) - BachelierCalc(DALLEDEX.OptionsMath.Util.ModelOutputType.v, thetadays, basiscash, CallPut, S, x, T, r, b, v)
                Case DALLEDEX.OptionsMath.Util.ModelOutputType.t
                    Return BachelierPrice(CallPut, S, x, T - (1 / thetadays), r, b, v * basiscash) - BachelierPrice(CallPut, S, x, T, r, b, v * basiscash)
                Case DALLEDEX.OptionsMath.Util.ModelOutputType.dddi
                    ' Changes r by 0.01 and reports the change in delta.
                    Return BachelierCalc(DALLEDEX.OptionsMath.Util.ModelOutputType.d, thetadays, basiscash, CallPut, S, x, T, r + 0.01, b, v) - BachelierCalc(DALLEDEX.OptionsMath.Util.ModelOutputType.d, thetadays, basiscash, CallPut, S, x, T, r, b, v)
                Case Else
                    ' Logs only; no Return runs, so the function ends and gives Nothing.
                    Trace.WriteLine($"Bachelier Error: Invalid parameter.")
            End Select
        Catch ex As Exception
            Trace.WriteLine($"Bachelier Error:  {ex.ToString}")
        End Try

    End Function

    ''' <summary>
    ''' Expects v already multiplied by basiscash; if CallPut is neither call_ nor put_, the price
    ''' stays 0.
    ''' </summary>
    Private Function BachelierPrice(ByVal CallPut As CallPutType, ByVal S As Double, ByVal x As Double, ByVal T As Double, ByVal r As Double, ByVal b As Double, ByVal v As Double) As Double
        Dim price As Double = 0.0
        Dim D As Double = (S - x) / (v * Math.Sqrt(T))

        If CallPut = CallPutType.call_ Then
            price = (S - x) * CND(D) + v * Math.Sqrt(T) * ND(D)
        ElseIf CallPut = CallPutType.put_ Then
            ' The put leg uses CND(-D), while the second term reuses ND(D), the same as the call
            ' leg.
            price = (x - S) * CND(-D) + v * Math.Sqrt(T) * ND(D)
        End If

        Return price
    End Function

End Module
End Namespace
