Namespace Functions

    ''' <summary>
    ''' Closed-form approximations of American options (generalized cost of carry b): Barone-Adesi
    ''' and Whaley (1987) and Bjerksund and Stensland (1993). Greeks come from finite differences
    ''' on the approximated value (NumericalGreeks), in the units of the tree models.
    ''' </summary>
    Public Module American

        ''' <summary>
        ''' Loop cap for the two Newton searches below. Because each loop runs from 0 To
        ''' MaxIterations, it makes up to 101 passes. If it has not converged by then, the last
        ''' estimate is returned without any signal.
        ''' </summary>
        Private Const MaxIterations As Integer = 100

        ''' <summary>
        ''' Barone-Adesi and Whaley quadratic approximation.
        ''' </summary>
        Public Function EBAWAmericanApprox(ByVal output As Util.ModelOutputType, ByVal callput As CallPutType,
                                           ByVal S As Double, ByVal X As Double, ByVal T As Double,
                                           ByVal r As Double, ByVal b As Double, ByVal v As Double,
                                           ByVal daysinyear As Integer, ByVal tick As Double) As Double?
            Try
                ' Call_ and Put_ share the values of Call and Put, so they pass this check.
                ' Undefined, its aliases and Call_Put (2) return Nothing before any pricing is
                ' done.
                If callput <> CallPutType.Call AndAlso callput <> CallPutType.Put Then Return Nothing

                ' The lambda fixes the strike and the side. FromPrice supplies shifted S, T, r, b
                ' and v and calls it once or more per output, e.g. two prices for delta and four
                ' for dddv.
                Return NumericalGreeks.FromPrice(output,
                                                 Function(s_, t_, r_, b_, v_) BAWAmericanApprox(callput, s_, X, t_, r_, b_, v_),
                                                 S, T, r, b, v, daysinyear, tick)
            Catch ex As Exception
                ' Any exception inside the approximation or the differencing is logged here and
                ' the function falls through to Nothing. The exception is not passed on to the
                ' caller.
                Trace.WriteLine($"EBAWAmericanApprox Error:  {ex.ToString}")
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Bjerksund and Stensland (1993) flat-boundary approximation.
        ''' </summary>
        Public Function EBSAmericanApprox(ByVal output As Util.ModelOutputType, ByVal callput As CallPutType,
                                          ByVal S As Double, ByVal X As Double, ByVal T As Double,
                                          ByVal r As Double, ByVal b As Double, ByVal v As Double,
                                          ByVal daysinyear As Integer, ByVal tick As Double) As Double?
            Try
                ' The same side filter as EBAWAmericanApprox: only values 1 and -1 reach the
                ' pricer.
                If callput <> CallPutType.Call AndAlso callput <> CallPutType.Put Then Return Nothing

                ' The lambda fixes X and the side, so FromPrice differences the
                ' Bjerksund-Stensland value in exactly the way it differences the
                ' Barone-Adesi-Whaley value.
                Return NumericalGreeks.FromPrice(output,
                                                 Function(s_, t_, r_, b_, v_) BSAmericanApprox(callput, s_, X, t_, r_, b_, v_),
                                                 S, T, r, b, v, daysinyear, tick)
            Catch ex As Exception
                Trace.WriteLine($"EBSAmericanApprox Error:  {ex.ToString}")
            End Try
            Return Nothing
        End Function

        ' ----------------------------  Barone-Adesi and Whaley  ----------------------------

        ' Both approximations floor volatility at 0.0001, as the trees do: below it their exponents
        ' overflow.

        Friend Function BAWAmericanApprox(ByVal callput As CallPutType, ByVal S As Double, ByVal X As Double,
                                          ByVal T As Double, ByVal r As Double, ByVal b As Double, ByVal v As Double) As Double
            ' Flooring T keeps Sqrt(T) in the d1 denominators above zero. It also lets a theta
            ' shift of T - oneday past expiry still produce a value.
            T = Math.Max(T, 0.000000001)
            v = Math.Max(v, 0.0001)

            If callput = CallPutType.Call Then
                ' Without a reason to exercise early (b >= r) the American call is the European.
                If b >= r Then Return GBlackScholes(CallPutType.Call, S, X, T, r, b, v)

                ' Sk is the exercise boundary for this T, found iteratively. The premium terms
                ' below are anchored to it.
                Dim Sk As Double = BAWCriticalCall(X, T, r, b, v)
                Dim N As Double = 2.0 * b / (v * v)
                Dim K As Double = 2.0 * r / (v * v * (1.0 - Math.Exp(-r * T)))
                Dim d1 As Double = (Math.Log(Sk / X) + (b + v * v / 2.0) * T) / (v * Math.Sqrt(T))
                ' Q2 is the positive root of the quadratic. Worked example with b = 0, r = 0.05, v
                ' = 0.2 and T = 1: N = 0, K is about 51.26 and Q2 is about 7.68.
                Dim Q2 As Double = (-(N - 1.0) + Math.Sqrt((N - 1.0) ^ 2 + 4.0 * K)) / 2.0
                ' At S = Sk the factor (S/Sk)^Q2 equals 1, so the premium is exactly a2 there.
                ' This is what joins the continuation value to the exercise value at the boundary.
                Dim a2 As Double = (Sk / Q2) * (1.0 - Math.Exp((b - r) * T) * CND(d1))
                ' Q2 is positive, so the early-exercise premium shrinks toward zero as S falls
                ' below Sk.
                If S < Sk Then
                    Return GBlackScholes(CallPutType.Call, S, X, T, r, b, v) + a2 * (S / Sk) ^ Q2
                Else
                    ' At or above the critical price the call is worth its immediate exercise
                    ' value.
                    Return S - X
                End If
            Else
                Dim Sk As Double = BAWCriticalPut(X, T, r, b, v)
                Dim N As Double = 2.0 * b / (v * v)
                Dim K As Double = 2.0 * r / (v * v * (1.0 - Math.Exp(-r * T)))
                Dim d1 As Double = (Math.Log(Sk / X) + (b + v * v / 2.0) * T) / (v * Math.Sqrt(T))
                ' Q1 is the negative root. Raising S/Sk to it makes the put premium decay as S
                ' rises above Sk.
                Dim Q1 As Double = (-(N - 1.0) - Math.Sqrt((N - 1.0) ^ 2 + 4.0 * K)) / 2.0
                Dim a1 As Double = -(Sk / Q1) * (1.0 - Math.Exp((b - r) * T) * CND(-d1))
                If S > Sk Then
                    Return GBlackScholes(CallPutType.Put, S, X, T, r, b, v) + a1 * (S / Sk) ^ Q1
                Else
                    ' At or below the critical put price the value is the intrinsic X - S.
                    Return X - S
                End If
            End If
        End Function

        ''' <summary>
        ''' Critical price above which the call is exercised, by Newton-Raphson from the seed of
        ''' Barone-Adesi and Whaley.
        ''' </summary>
        Private Function BAWCriticalCall(ByVal X As Double, ByVal T As Double, ByVal r As Double, ByVal b As Double, ByVal v As Double) As Double
            Dim sqrtT As Double = Math.Sqrt(T)
            Dim N As Double = 2.0 * b / (v * v)
            Dim m As Double = 2.0 * r / (v * v)
            ' q2u is Q2 with K replaced by m, its limit as T grows. su is therefore the boundary
            ' at infinite maturity.
            Dim q2u As Double = (-(N - 1.0) + Math.Sqrt((N - 1.0) ^ 2 + 4.0 * m)) / 2.0
            Dim su As Double = X / (1.0 - 1.0 / q2u)
            Dim h2 As Double = -(b * T + 2.0 * v * sqrtT) * X / (su - X)
            ' The seed lies between X (where h2 is 0) and su (where h2 is very negative), weighted
            ' by maturity and volatility.
            Dim Si As Double = X + (su - X) * (1.0 - Math.Exp(h2))

            Dim K As Double = 2.0 * r / (v * v * (1.0 - Math.Exp(-r * T)))
            Dim Q2 As Double = (-(N - 1.0) + Math.Sqrt((N - 1.0) ^ 2 + 4.0 * K)) / 2.0
            Dim carry As Double = Math.Exp((b - r) * T)

            For i As Integer = 0 To MaxIterations
                Dim d1 As Double = (Math.Log(Si / X) + (b + v * v / 2.0) * T) / (v * sqrtT)
                Dim LHS As Double = Si - X
                Dim RHS As Double = GBlackScholes(CallPutType.Call, Si, X, T, r, b, v) + (1.0 - carry * CND(d1)) * Si / Q2
                ' Convergence is measured relative to the strike. A tolerance of 1e-6 on X = 100
                ' means the two sides must agree to 0.0001.
                If Math.Abs(LHS - RHS) / X <= 0.000001 Then Exit For
                ' bi is the slope of RHS with respect to Si, as used in the Newton step.
                Dim bi As Double = carry * CND(d1) * (1.0 - 1.0 / Q2) + (1.0 - carry * ND(d1) / (v * sqrtT)) / Q2
                ' Linearising Si - X = RHS + bi * (Snew - Si) and solving for Snew gives Snew = (X
                ' + RHS - bi * Si) / (1 - bi).
                Si = (X + RHS - bi * Si) / (1.0 - bi)
            Next
            Return Si
        End Function

        ''' <summary>
        ''' Critical price below which the put is exercised.
        ''' </summary>
        Private Function BAWCriticalPut(ByVal X As Double, ByVal T As Double, ByVal r As Double, ByVal b As Double, ByVal v As Double) As Double
            Dim sqrtT As Double = Math.Sqrt(T)
            Dim N As Double = 2.0 * b / (v * v)
            Dim m As Double = 2.0 * r / (v * v)
            Dim q1u As Double = (-(N - 1.0) - Math.Sqrt((N - 1.0) ^ 2 + 4.0 * m)) / 2.0
            Dim su As Double = X / (1.0 - 1.0 / q1u)
            Dim h1 As Double = (b * T - 2.0 * v * sqrtT) * X / (X - su)
            ' This mirrors the call seed. Si starts between su and X, moving toward X as h1
            ' becomes more negative.
            Dim Si As Double = su + (X - su) * Math.Exp(h1)

            Dim K As Double = 2.0 * r / (v * v * (1.0 - Math.Exp(-r * T)))
            Dim Q1 As Double = (-(N - 1.0) - Math.Sqrt((N - 1.0) ^ 2 + 4.0 * K)) / 2.0
            Dim carry As Double = Math.Exp((b - r) * T)

            For i As Integer = 0 To MaxIterations
                Dim d1 As Double = (Math.Log(Si / X) + (b + v * v / 2.0) * T) / (v * sqrtT)
                Dim LHS As Double = X - Si
                Dim RHS As Double = GBlackScholes(CallPutType.Put, Si, X, T, r, b, v) - (1.0 - carry * CND(-d1)) * Si / Q1
                If Math.Abs(LHS - RHS) / X <= 0.000001 Then Exit For
                Dim bi As Double = -carry * CND(-d1) * (1.0 - 1.0 / Q1) - (1.0 + carry * ND(-d1) / (v * sqrtT)) / Q1
                ' Newton step from X - Snew = RHS + bi * (Snew - Si), which gives Snew = (X - RHS
                ' + bi * Si) / (1 + bi).
                Si = (X - RHS + bi * Si) / (1.0 + bi)
            Next
            Return Si
        End Function

        ' ---------------------------  Bjerksund and Stensland 1993  ---------------------------

        Friend Function BSAmericanApprox(ByVal callput As CallPutType, ByVal S As Double, ByVal X As Double,
                                         ByVal T As Double, ByVal r As Double, ByVal b As Double, ByVal v As Double) As Double
            T = Math.Max(T, 0.000000001)
            v = Math.Max(v, 0.0001)

            If callput = CallPutType.Call Then
                Return BSAmericanCall(S, X, T, r, b, v)
            Else
                ' Put-call transformation: P(S, X, T, r, b, v) = C(X, S, T, r - b, -b, v).
                Return BSAmericanCall(X, S, T, r - b, -b, v)
            End If
        End Function

        Private Function BSAmericanCall(ByVal S As Double, ByVal X As Double, ByVal T As Double,
                                        ByVal r As Double, ByVal b As Double, ByVal v As Double) As Double
            ' Past this line b < r, so the r - b used for B0 is positive.
            If b >= r Then Return GBlackScholes(CallPutType.Call, S, X, T, r, b, v)

            Dim v2 As Double = v * v
            ' With b < r, Beta is greater than 1, so BInfinity below is finite and above X.
            Dim Beta As Double = (0.5 - b / v2) + Math.Sqrt((b / v2 - 0.5) ^ 2 + 2.0 * r / v2)
            Dim BInfinity As Double = Beta / (Beta - 1.0) * X
            ' B0 is the boundary at expiry. With r = 0.05 and b = 0.02, r / (r - b) is about
            ' 1.667, so B0 is about 1.667 * X.
            Dim B0 As Double = Math.Max(X, r / (r - b) * X)
            Dim ht As Double = -(b * T + 2.0 * v * Math.Sqrt(T)) * B0 / (BInfinity - B0)
            ' Flat exercise boundary I.
            Dim I As Double = B0 + (BInfinity - B0) * (1.0 - Math.Exp(ht))

            If S >= I Then Return S - X

            ' alpha * S^Beta with alpha = (I - X) * I^-Beta, written as (S / I)^Beta so large prices
            ' do not overflow.
            Return (I - X) * (S / I) ^ Beta -
                   (I - X) * Phi(S, T, Beta, I, I, r, b, v, I) +
                   Phi(S, T, 1.0, I, I, r, b, v, 1.0) -
                   Phi(S, T, 1.0, X, I, r, b, v, 1.0) -
                   X * Phi(S, T, 0.0, I, I, r, b, v, 1.0) +
                   X * Phi(S, T, 0.0, X, I, r, b, v, 1.0)
        End Function

        ''' <summary>
        ''' The phi function of Bjerksund and Stensland, with S^gamma taken as (S / scale)^gamma.
        ''' </summary>
        Private Function Phi(ByVal S As Double, ByVal T As Double, ByVal gamma As Double, ByVal H As Double, ByVal I As Double,
                             ByVal r As Double, ByVal b As Double, ByVal v As Double, ByVal scale As Double) As Double
            Dim v2 As Double = v * v
            ' lambda holds the drift of S^gamma over T. It is applied below through Math.Exp.
            Dim lambda As Double = (-r + gamma * b + 0.5 * gamma * (gamma - 1.0) * v2) * T
            Dim d As Double = -(Math.Log(S / H) + (b + (gamma - 0.5) * v2) * T) / (v * Math.Sqrt(T))
            ' kappa is the exponent of the reflection term at the barrier I.
            Dim kappa As Double = 2.0 * b / v2 + (2.0 * gamma - 1.0)
            ' The (I/S)^kappa term subtracts the paths that cross I. The callers pass scale = 1
            ' for gamma 0 and 1, so S^gamma is exact; only the Beta term is scaled by I.
            Return Math.Exp(lambda) * (S / scale) ^ gamma * (CND(d) - (I / S) ^ kappa * CND(d - 2.0 * Math.Log(I / S) / (v * Math.Sqrt(T))))
        End Function

    End Module

End Namespace
