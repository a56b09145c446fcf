Namespace Functions

    ''' <summary>
    ''' Generalized Black-Scholes-Merton (cost of carry b): b = r for a stock, b = r - q with a
    ''' dividend yield q, b = 0 for an option on a future (Black 76). Rates are continuous.
    ''' </summary>
    Public Module BlackScholesMerton

        ''' <summary>
        ''' Closed-form value and Greeks. Vega and the volatility differences are per 0.01 of
        ''' volatility, theta per day of thetadays; dt, vt and dddi are one-day and 0.01-rate
        ''' differences, as in the tree models. x1 and x2 are not used by these outputs.
        ''' </summary>
        Public Function BlackScholesAnalytical(ByVal output As Util.ModelOutputType, ByVal thetadays As Integer,
                                               ByVal callput As CallPutType, ByVal S As Double, ByVal X As Double,
                                               ByVal T As Double, ByVal r As Double, ByVal b As Double, ByVal v As Double,
                                               ByVal x1 As Double, ByVal x2 As Double) As Double?
            Try
                If callput <> CallPutType.Call AndAlso callput <> CallPutType.Put Then Return Nothing

                T = Math.Max(T, 0.000000001)
                v = Math.Max(v, 0.0000001)
                Dim sqrtT As Double = Math.Sqrt(T)
                Dim d1 As Double = (Math.Log(S / X) + (b + v * v / 2.0) * T) / (v * sqrtT)
                Dim d2 As Double = d1 - v * sqrtT
                Dim carry As Double = Math.Exp((b - r) * T)
                Dim discount As Double = Math.Exp(-r * T)
                Dim oneday As Double = 1.0 / thetadays

                Select Case output
                    Case Util.ModelOutputType.p
                        Return GBlackScholes(callput, S, X, T, r, b, v)
                    Case Util.ModelOutputType.d
                        If callput = CallPutType.Call Then
                            Return carry * CND(d1)
                        Else
                            Return carry * (CND(d1) - 1.0)
                        End If
                    Case Util.ModelOutputType.g
                        Return carry * ND(d1) / (S * v * sqrtT)
                    Case Util.ModelOutputType.v
                        Return S * carry * ND(d1) * sqrtT / 100.0
                    Case Util.ModelOutputType.t
                        Dim decay As Double = -S * carry * ND(d1) * v / (2.0 * sqrtT)
                        If callput = CallPutType.Call Then
                            Return (decay - (b - r) * S * carry * CND(d1) - r * X * discount * CND(d2)) / thetadays
                        Else
                            Return (decay + (b - r) * S * carry * CND(-d1) + r * X * discount * CND(-d2)) / thetadays
                        End If
                    Case Util.ModelOutputType.dddv
                        ' Vanna.
                        Return -carry * ND(d1) * d2 / v * 0.01
                    Case Util.ModelOutputType.dvdv
                        ' Vomma.
                        Return S * carry * ND(d1) * sqrtT * d1 * d2 / v * 0.0001
                    Case Util.ModelOutputType.dddi
                        Return BlackScholesAnalytical(Util.ModelOutputType.d, thetadays, callput, S, X, T, r + 0.01, b, v, x1, x2) -
                               BlackScholesAnalytical(Util.ModelOutputType.d, thetadays, callput, S, X, T, r, b, v, x1, x2)
                    Case Util.ModelOutputType.dt
                        Return BlackScholesAnalytical(Util.ModelOutputType.d, thetadays, callput, S, X, T - oneday, r, b, v, x1, x2) -
                               BlackScholesAnalytical(Util.ModelOutputType.d, thetadays, callput, S, X, T, r, b, v, x1, x2)
                    Case Util.ModelOutputType.vt
                        Return BlackScholesAnalytical(Util.ModelOutputType.v, thetadays, callput, S, X, T - oneday, r, b, v, x1, x2) -
                               BlackScholesAnalytical(Util.ModelOutputType.v, thetadays, callput, S, X, T, r, b, v, x1, x2)
                    Case Else
                        Trace.WriteLine($"BlackScholesAnalytical: output {output} is not computed.")
                End Select
            Catch ex As Exception
                Trace.WriteLine($"BlackScholesAnalytical Error:  {ex.ToString}")
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Closed-form value; Greeks by finite differences on it (NumericalGreeks), gamma scaled
        ''' by tick like the tree models.
        ''' </summary>
        Public Function BlackScholesNumerical(ByVal output As Util.ModelOutputType, ByVal callput As CallPutType,
                                              ByVal S As Double, ByVal X As Double, ByVal T As Double,
                                              ByVal r As Double, ByVal b As Double, ByVal v As Double,
                                              ByVal daysinyear As Integer, ByVal tick As Double) As Double?
            Try
                If callput <> CallPutType.Call AndAlso callput <> CallPutType.Put Then Return Nothing

                Return NumericalGreeks.FromPrice(output,
                                                 Function(s_, t_, r_, b_, v_) GBlackScholes(callput, s_, X, t_, r_, b_, v_),
                                                 S, T, r, b, v, daysinyear, tick)
            Catch ex As Exception
                Trace.WriteLine($"BlackScholesNumerical Error:  {ex.ToString}")
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Generalized Black-Scholes-Merton value. Time and volatility are floored just above
        ''' zero, so an expired option is worth its discounted intrinsic value.
        ''' </summary>
        Friend Function GBlackScholes(ByVal callput As CallPutType, ByVal S As Double, ByVal X As Double,
                                      ByVal T As Double, ByVal r As Double, ByVal b As Double, ByVal v As Double) As Double
            T = Math.Max(T, 0.000000001)
            v = Math.Max(v, 0.0000001)
            Dim d1 As Double = (Math.Log(S / X) + (b + v * v / 2.0) * T) / (v * Math.Sqrt(T))
            Dim d2 As Double = d1 - v * Math.Sqrt(T)

            If callput = CallPutType.Call Then
                Return S * Math.Exp((b - r) * T) * CND(d1) - X * Math.Exp(-r * T) * CND(d2)
            Else
                Return X * Math.Exp(-r * T) * CND(-d2) - S * Math.Exp((b - r) * T) * CND(-d1)
            End If
        End Function

    End Module

End Namespace
