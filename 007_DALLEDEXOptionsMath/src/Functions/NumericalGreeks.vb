Namespace Functions

    ''' <summary>
    ''' Risk measures by finite differences on a pricing function, for the models that have a
    ''' price formula only (numerical Black-Scholes-Merton, the American approximations). The
    ''' units are those of the tree models: delta per unit of the underlying, gamma times the point
    ''' value, vega and the volatility differences per 0.01 of volatility, theta and the time
    ''' differences over one day of daysinyear, dddi for a rise of 0.01 in the rate.
    ''' </summary>
    Friend Module NumericalGreeks

        ''' <summary>
        ''' price(S, T, r, b, v) values the option; strike and side are bound by the caller.
        ''' Returns Nothing for an output it does not compute.
        ''' </summary>
        Friend Function FromPrice(ByVal output As Util.ModelOutputType,
                                  ByVal price As Func(Of Double, Double, Double, Double, Double, Double),
                                  ByVal S As Double, ByVal T As Double, ByVal r As Double, ByVal b As Double, ByVal v As Double,
                                  ByVal daysinyear As Integer, ByVal tick As Double) As Double?

            Dim dS As Double = Math.Max(S * 0.001, 0.000001)
            Dim oneday As Double = 1.0 / daysinyear

            Select Case output
                Case Util.ModelOutputType.p
                    Return price(S, T, r, b, v)
                Case Util.ModelOutputType.d
                    Return (price(S + dS, T, r, b, v) - price(S - dS, T, r, b, v)) / (2.0 * dS)
                Case Util.ModelOutputType.g
                    Return (price(S + dS, T, r, b, v) - 2.0 * price(S, T, r, b, v) + price(S - dS, T, r, b, v)) / (dS * dS) * tick
                Case Util.ModelOutputType.v
                    Return (price(S, T, r, b, v + 0.01) - price(S, T, r, b, v - 0.01)) / 2.0
                Case Util.ModelOutputType.t
                    Return price(S, T - oneday, r, b, v) - price(S, T, r, b, v)
                Case Util.ModelOutputType.dddv
                    Return (FromPrice(Util.ModelOutputType.d, price, S, T, r, b, v + 0.01, daysinyear, tick) -
                            FromPrice(Util.ModelOutputType.d, price, S, T, r, b, v - 0.01, daysinyear, tick)) / 2.0
                Case Util.ModelOutputType.dvdv
                    Return price(S, T, r, b, v + 0.01) - 2.0 * price(S, T, r, b, v) + price(S, T, r, b, v - 0.01)
                Case Util.ModelOutputType.dddi
                    Return FromPrice(Util.ModelOutputType.d, price, S, T, r + 0.01, b, v, daysinyear, tick) -
                           FromPrice(Util.ModelOutputType.d, price, S, T, r, b, v, daysinyear, tick)
                Case Util.ModelOutputType.dt
                    Return FromPrice(Util.ModelOutputType.d, price, S, T - oneday, r, b, v, daysinyear, tick) -
                           FromPrice(Util.ModelOutputType.d, price, S, T, r, b, v, daysinyear, tick)
                Case Util.ModelOutputType.vt
                    Return FromPrice(Util.ModelOutputType.v, price, S, T - oneday, r, b, v, daysinyear, tick) -
                           FromPrice(Util.ModelOutputType.v, price, S, T, r, b, v, daysinyear, tick)
                Case Else
                    Trace.WriteLine($"NumericalGreeks: output {output} is not computed.")
                    Return Nothing
            End Select
        End Function

    End Module

End Namespace
