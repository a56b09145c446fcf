' Converts quoted interest rates to continuously compounded rates and provides normal-distribution
' helpers: a density, two cumulative approximations, an inverse cumulative, a bivariate density
' and four bivariate cumulative approximations. The bivariate routines take their one-dimensional
' terms from CND, which in turn delegates to CNDImp for the tail area. CBND3 calls itself
' recursively to rewrite each sign pattern of its inputs into the all-nonpositive case. No state
' is kept between calls: every coefficient table is a local array refilled on each call, so the
' functions can be called in any order.
Namespace Functions
Public Module Distributions

    ''' <summary>
    ''' Convert rates to continuously compounding form r(cc)
    ''' </summary>
    ''' <param name="rate"></param>
    ''' <param name="timeinyears"></param>
    ''' <param name="compounding"></param>
    ''' <returns></returns>
    Public Function ConvertingToCCRate(rate As Double, timeinyears As Double, ByVal compounding As ModelRateType) As Double

        ' Each fixed frequency n uses n * Log(1 + rate / n); for example, 0.12 quoted monthly
        ' gives 12 * Log(1.01), about 0.1194.
        Select Case compounding
            Case ModelRateType.Annually
                Return 1 * Math.Log(1 + rate / 1)
            Case ModelRateType.Monthly
                Return 12 * Math.Log(1 + rate / 12)
            Case ModelRateType.Quarterly
                Return 4 * Math.Log(1 + rate / 4)
            Case ModelRateType.SemiAnnually
                Return 2 * Math.Log(1 + rate / 2)
            ' The Daily case takes its period count from timeinyears, so 1/365 gives 365
            ' compoundings, while any span over one year is floored to 1 and becomes an annual
            ' conversion.
            Case ModelRateType.Daily
                ' A zero timeinyears makes 1 / 0 positive infinity in Double, so the count is
                ' infinity and the result infinity times Log(1), which is NaN.
                Dim compoundings As Double = Math.Max(1, (1 / timeinyears))
                Return compoundings * Math.Log(1 + rate / compoundings)
            ' Any other ModelRateType is assumed to be continuously compounded already, so the
            ' rate is returned unchanged and timeinyears is ignored.
            Case Else
                Return rate
        End Select

    End Function

    ''' <summary>
    ''' The CNDEV Function
    ''' </summary>
    ''' <param name="U"></param>
    ''' <returns>Calculates the inverse cumulative normal distribution</returns>
    Public Function CNDEV(ByVal U As Double) As Double

        Dim P(3) As Double
        Dim Q(3) As Double
        Dim R(8) As Double
        Dim V, U1, X As Double
        'V - result from center of distribution
        'U1 - result from one of the tails

        P(0) = 0.50662823884
        P(1) = -18.61500062529
        P(2) = 41.39119773534
        P(3) = -25.44106049637

        Q(0) = -8.4735109309
        Q(1) = 23.08336743743
        Q(2) = -21.06224101826
        Q(3) = 3.13082909833

        R(0) = 0.337475482272615
        R(1) = 0.976169019091719
        R(2) = 0.160797971491821
        R(3) = 0.0276438810333863
        R(4) = 0.0038405729373609
        R(5) = 0.0003951896511919
        R(6) = 0.0000321767881767818
        R(7) = 0.0000002888167364
        R(8) = 0.0000003960315187

        ' U1 is the distance from the median; U = 0.5 gives U1 = 0, so the central branch returns
        ' exactly 0.
        U1 = U - 0.5

        ' The central rational formula serves U strictly between 0.08 and 0.92; nearer the ends
        ' the tail series is used instead.
        If Math.Abs(U1) < 0.42 Then
            V = U1 * U1
            V = U1 * (((P(3) * V + P(2)) * V + P(1)) * V + P(0)) / ((((Q(3) * V + Q(2)) * V + Q(1)) * V + Q(0)) * V + 1)
            Return V
        Else
            ' Only the smaller of U and 1 - U is fed to the double log, so both tails share one
            ' series and the sign is restored at the end. U = 1 makes V zero, the logs run to
            ' infinity and the result is positive infinity, and U = 0 gives negative infinity.
            V = U
            If U1 >= 0 Then
                V = 1 - U
            End If
            V = Math.Log(-Math.Log(V))
            X = R(0) + V * (R(1) + V * (R(2) + V * (R(3) + V * (R(4) + V * (R(5) + V * (R(6) + V * (R(7) + V * R(8))))))))
            If U1 < 0 Then
                X = -X
            End If
            Return X
        End If

    End Function

    ''' <summary>
    ''' Bivariate Normal Cummulative Distribution Function
    ''' </summary>
    ''' <param name="A"></param>
    ''' <param name="b"></param>
    ''' <param name="rho"></param>
    Public Function CBND2(ByVal A As Double, ByVal b As Double, ByVal rho As Double) As Double

        Dim R As Double()
        Dim X As Double()
        Dim i As Integer
        Dim RR, XX, ENTRY As Double
        Dim test As Double

        ReDim R(4)
        ReDim X(4)
        R(0) = 0.018854042
        R(1) = 0.038088059
        R(2) = 0.0452707394
        R(3) = 0.038088059
        R(4) = 0.018854042

        X(0) = 0.04691008
        X(1) = 0.23076534
        X(2) = 0.5
        X(3) = 0.76923466
        X(4) = 0.95308992

        ' ENTRY sums the five weighted samples of the integrand at the correlations X(i) * rho;
        ' because every X(i) is below 1, XX stays positive for any rho in [-1, 1].
        ENTRY = 0
        For i = 0 To 4
            RR = X(i) * rho
            XX = 1.0# - Math.Pow(RR, 2)
            test = (2.0# * A * b * RR - Math.Pow(A, 2) - Math.Pow(b, 2)) / XX / 2.0#
            ENTRY = ENTRY + R(i) * Math.Exp(test) / Math.Sqrt(XX)
        Next

        ' The weighted sum is scaled by rho and added to the independent product; with rho = 0
        ' this reduces to CND(A) * CND(b).
        test = rho * ENTRY + CND(A) * CND(b)
        Return test

    End Function

    ''' <summary>
    ''' The ND Function
    ''' </summary>
    ''' <param name="x"></param>
    ''' <returns>Normal Density Function.</returns>
    Public Function ND(ByVal x As Double) As Double

        ND = (1.0# / Math.Sqrt(2.0# * Math.PI)) * Math.Exp(-1.0# * Math.Pow(x, 2) / 2.0#)

    End Function

    ''' <summary>
    ''' The CND Function
    ''' </summary>
    ''' <param name="x"></param>
    ''' <returns>Cumulative Normal Distribution.</returns>
    Public Function CND(ByVal x As Double) As Double
        Dim L, w As Double


        L = Math.Abs(x)

        ' Beyond an absolute value of 37 the tail area is set to exactly 0, so CND returns 0 for x
        ' < -37 and 1 for x > 37.
        If L > 37.0# Then
            w = 0.0
        Else
            w = CNDImp(L)
        End If
        ' w holds the lower tail for the mirrored value -|x|; a positive x takes the complement.
        ' For x = 0, w = 0.5 and is returned unchanged.
        If x > 0 Then
            w = 1.0# - w
        End If

        Return w

    End Function

    ''' <summary>
    ''' Cumulative Normal Distribution Support
    ''' </summary>
    ''' <param name="y"></param>
    ''' <remarks>
    ''' Reference: West,G. (2005) Better approximations to cumulative normal functions,
    ''' Wilmott Magazine, (September), 70_76.
    ''' </remarks>
    ''' <returns></returns>
    Private Function CNDImp(ByVal y As Double) As Double

        Dim nd As Double
        Dim result As Double
        Dim temp1 As Double
        Dim temp2 As Double

        ' y is always nonnegative here, because CND passes Abs(x), and the result is the upper
        ' tail area beyond y. At y = 0, nd is 1 and temp1 / temp2 is 220.206867912376 /
        ' 440.413735824752, which is 0.5.
        nd = Math.Exp(-(Math.Pow(y, 2.0#) / 2.0#))
        If (y < 7.07106781186547) Then
            temp1 = 0.0352624965998911 * y + 0.700383064443688
            temp1 = temp1 * y + 6.37396220353165
            temp1 = temp1 * y + 33.912866078383
            temp1 = temp1 * y + 112.079291497871
            temp1 = temp1 * y + 221.213596169931
            temp1 = temp1 * y + 220.206867912376
            temp2 = 0.0883883476483184 * y + 1.75566716318264
            temp2 = temp2 * y + 16.064177579207
            temp2 = temp2 * y + 86.7807322029461
            temp2 = temp2 * y + 296.564248779674
            temp2 = temp2 * y + 637.333633378831
            temp2 = temp2 * y + 793.826512519948
            temp2 = temp2 * y + 440.413735824752
            result = nd * temp1 / temp2
        Else
            ' Above the cut-off the rational form is replaced by a continued fraction evaluated
            ' from the innermost term outward.
            temp1 = y + 0.65
            temp1 = y + 4.0# / temp1
            temp1 = y + 3.0# / temp1
            temp1 = y + 2.0# / temp1
            temp1 = y + 1.0# / temp1
            result = nd / (temp1 * 2.506628274631)
        End If

        Return result

    End Function

    ''' <summary>
    ''' Alternative Cumulative Normal Distribution Function
    ''' </summary>
    ''' <param name="x"></param>
    ''' <returns></returns>
    Public Function CND2(ByVal x As Double) As Double

        Dim term As Double
        Dim k As Double

        ' Zero is answered directly with 0.5; other inputs use a five-term polynomial in k on |x|,
        ' mirrored for negative x.
        If x = 0.0 Then
            CND2 = 1.0 / 2.0
        Else
            term = Math.Abs(x)
            k = 1.0 / (1.0 + 0.2316419 * term)

            CND2 = 1.0 - 1.0 / Math.Sqrt(2 * Math.PI) * Math.Exp(-Math.Pow(term, 2.0) / 2) *
            (0.31938153 * k - 0.356563782 * Math.Pow(k, 2.0) + 1.781477937 * Math.Pow(k, 3.0) - 1.821255978 *
             Math.Pow(k, 4.0) + 1.330274429 * Math.Pow(k, 5.0))

            If x < 0.0 Then
                CND2 = 1.0 - CND2
            End If
        End If

    End Function

    ''' <summary>
    ''' Bivariate Cumulative Normal Function
    ''' </summary>
    ''' <param name="A"></param>
    ''' <param name="b"></param>
    ''' <param name="rho"></param>
    ''' <returns>Returns the probability of X &lt;= a and Y &lt;= b.</returns>
    Public Function CBND4(ByVal A As Double, ByVal b As Double, ByVal rho As Double) As Double

        Dim i As Integer
        Dim lA, lB, CBND, R(4), RR(4) As Double
        Dim STP, RTP, ASR, SN, a1, a2, Xs, RS, ISs, SN2, ExpRatio As Double

        R(0) = 0.04691008
        R(1) = 0.23076534
        R(2) = 0.5
        R(3) = 0.76923466
        R(4) = 0.95308992
        RR(0) = 0.018854042
        RR(1) = 0.038088059
        RR(2) = 0.0452707394
        RR(3) = 0.038088059
        RR(4) = 0.018854042
        lA = A
        lB = b
        ASR = (lA * lA + lB * lB) / 2.0
        ' High correlations switch to a series around the perfectly correlated limit; a negative
        ' rho is handled by negating b here and reflecting the result at the end.
        If (Math.Abs(rho) >= 0.7) Then
            STP = 1.0 - rho * rho
            RTP = Math.Sqrt(STP)
            If rho < 0 Then
                lB = -lB
            End If
            Xs = lA * lB
            RS = Math.Exp(-Xs / 2.0)
            ' For |rho| = 1 the series is skipped and CBND stays at its default 0, so rho = 1
            ' gives CND(Min(a, b)) and rho = -1 gives CND(a) - CND(Min(a, -b)).
            If (Math.Abs(rho) < 1.0) Then
                SN = Math.Abs(lA - lB)
                a1 = SN * SN / 2.0
                SN = SN / RTP
                ISs = 0.5 - Xs / 8.0
                a2 = 3.0 - 2.0 * ISs * a1
                CBND = 0.13298076 * SN * a2 * (1.0 - CND(SN)) - Math.Exp(-a1 / STP) * (a2 + ISs * STP) * 0.053051647
                For i = 0 To 4
                    SN = RTP * R(i)
                    SN2 = SN * SN
                    STP = Math.Sqrt(1.0 - SN2)
                    ' RS is zero once Exp(-Xs / 2) underflows, and this check keeps the ratio from
                    ' dividing by it.
                    If RS = 0.0 Then
                        ExpRatio = 0.0
                    Else
                        ExpRatio = Math.Exp(-Xs / (1.0 + STP)) / STP / RS
                    End If
                    CBND = CBND - RR(i) * Math.Exp(-a1 / SN2) * (ExpRatio - 1.0 - ISs * SN2)
                Next
            End If
            CBND = CBND * RTP * RS + CND(Math.Min(lA, lB))
            If (rho < 0.0) Then
                CBND = CND(lA) - CBND
            End If
        Else
            STP = lA * lB
            ' With rho = 0 the loop is skipped and CBND keeps its default 0, so only the product
            ' of the marginals remains.
            If (rho <> 0.0) Then
                For i = 0 To 4
                    SN = rho * R(i)
                    ISs = 1.0 - SN * SN
                    CBND = CBND + RR(i) * Math.Exp((SN * STP - ASR) / ISs) / Math.Sqrt(ISs)
                Next
            End If
            CBND = CND(lA) * CND(lB) + rho * CBND
        End If
        Return CBND

    End Function

    ''' <summary>
    ''' Bivariate Cumulative Normal Distribution Function Adaptor
    ''' </summary>
    ''' <param name="TypeFlag"></param>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <param name="rho"></param>
    ''' <remarks></remarks>
    Public Function CBNDGeneral(ByVal TypeFlag As Integer, ByVal x As Double, ByVal y As Double, ByVal rho As Double) As Double

        Dim bXLeftYLeft As Double

        ' Flags 1 to 4 choose CBND2, CBND3, CBND4 and CBND; any other flag leaves the result at
        ' its default of 0.
        Select Case TypeFlag
            Case 1
                bXLeftYLeft = CBND2(x, y, rho)
            Case 2
                bXLeftYLeft = CBND3(x, y, rho)
            Case 3
                bXLeftYLeft = CBND4(x, y, rho)
            Case 4
                bXLeftYLeft = CBND(x, y, rho)
        End Select

        Return bXLeftYLeft

    End Function

    ''' <summary>
    ''' Bivariate Normal Density Function
    ''' </summary>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <param name="rho"></param>
    ''' <returns>The probability of X = x and Y = y</returns>
    Public Function BND(ByVal x As Double, ByVal y As Double, ByVal rho As Double) As Double
        ' The factor Sqrt(1 - rho^2) is in a denominator, so rho must lie strictly between -1 and
        ' 1.
        BND = 1 / (2 * Math.PI * Math.Sqrt(1 - Math.Pow(rho, 2))) *
        Math.Exp(-1 / (2 * (1 - Math.Pow(rho, 2))) * (Math.Pow(x, 2) + Math.Pow(y, 2) - 2 * x * y * rho))
    End Function

    ''' <summary>
    ''' Cumulative Bivariate Normal Function
    ''' </summary>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <param name="rho"></param>
    ''' <returns>Probability of X &lt;= x and Y &lt;= y.</returns>
    Public Function CBND(ByVal x As Double, ByVal y As Double, ByVal rho As Double) As Double

        Dim k1, k2, Points2Loop, PointCategory As Integer
        Dim W(10, 3) As Double
        Dim Y1(10, 3) As Double

        Dim Rs, Rm, SSQ, Result, A As Double
        Dim z1, z2, Ar, B1, B2, S1, S2 As Double
        Dim D, C As Double

        Y1(1, 1) = 0.17132449237917
        W(1, 1) = -0.932469514203152
        Y1(2, 1) = 0.360761573048138
        W(2, 1) = -0.661209386466265
        Y1(3, 1) = 0.46791393457269
        W(3, 1) = -0.238619186083197
        Y1(1, 2) = 0.0471753363865118
        W(1, 2) = -0.981560634246719
        Y1(2, 2) = 0.106939325995318
        W(2, 2) = -0.904117256370475
        Y1(3, 2) = 0.160078328543346
        W(3, 2) = -0.769902674194305
        Y1(4, 2) = 0.203167426723066
        W(4, 2) = -0.587317954286617
        Y1(5, 2) = 0.233492536538355
        W(5, 2) = -0.36783149899818
        Y1(6, 2) = 0.249147045813403
        W(6, 2) = -0.125233408511469
        Y1(1, 3) = 0.0176140071391521
        W(1, 3) = -0.993128599185095
        Y1(2, 3) = 0.0406014298003869
        W(2, 3) = -0.963971927277914
        Y1(3, 3) = 0.0626720483341091
        W(3, 3) = -0.912234428251326
        Y1(4, 3) = 0.0832767415767048
        W(4, 3) = -0.839116971822219
        Y1(5, 3) = 0.10193011981724
        W(5, 3) = -0.746331906460151
        Y1(6, 3) = 0.118194531961518
        W(6, 3) = -0.636053680726515
        Y1(7, 3) = 0.131688638449177
        W(7, 3) = -0.510867001950827
        Y1(8, 3) = 0.142096109318382
        W(8, 3) = -0.37370608871542
        Y1(9, 3) = 0.149172986472604
        W(9, 3) = -0.227785851141645
        Y1(10, 3) = 0.152753387130726
        W(10, 3) = -0.0765265211334973

        ' The table has three columns holding 3, 6 and 10 rows; larger |rho| takes the longer
        ' column. Each row is used twice, with k2 = -1 and k2 = +1, for 6, 12 or 20 evaluations.
        If Math.Abs(rho) < 0.3 Then
            Points2Loop = 1
            PointCategory = 3
        ElseIf Math.Abs(rho) < 0.75 Then
            Points2Loop = 2
            PointCategory = 6
        Else
            Points2Loop = 3
            PointCategory = 10
        End If

        ' The computation runs on the negated limits, so CND(-A) and CND(-C) below are the
        ' marginals at x and y.
        A = -x
        C = -y
        D = A * C
        Result = 0

        ' Below 0.925 the integral is taken over the angle Asin(rho) and added to the independent
        ' product; rho = 0 returns CND(x) * CND(y) alone.
        If Math.Abs(rho) < 0.925 Then
            If Math.Abs(rho) > 0 Then
                Rs = (A * A + C * C) / 2
                Rm = Math.Asin(rho)
                For k1 = 1 To PointCategory
                    For k2 = -1 To 1 Step 2
                        SSQ = Math.Sin(Rm * (k2 * W(k1, Points2Loop) + 1) / 2)
                        Result = Result + Y1(k1, Points2Loop) * Math.Exp((SSQ * D - Rs) / (1 - SSQ * SSQ))
                    Next k2
                Next k1
                Result = Result * Rm / (4 * Math.PI)
            End If
            Result = Result + CND(-A) * CND(-C)
        Else
            ' Negating C and D reflects a negative correlation onto the positive case, and the
            ' final step undoes the reflection.
            If rho < 0 Then
                C = -C
                D = -D
            End If
            ' At |rho| = 1 the series is skipped and Result stays 0, so rho = 1 yields CND(Min(x,
            ' y)) and rho = -1 yields CND(x) + CND(y) - 1 when that is positive, else 0.
            If Math.Abs(rho) < 1 Then
                z1 = (1 - rho) * (1 + rho)
                z2 = Math.Sqrt(z1)
                Ar = Math.Pow((A - C), 2)
                B1 = (4 - D) / 8
                B2 = (12 - D) / 16
                Rs = -(Ar / z1 + D) / 2
                ' Terms whose exponent falls below -100 are dropped because their contribution is
                ' negligible.
                If Rs > -100 Then
                    Result = z2 * Math.Exp(Rs) * (1.0 - B1 * (Ar - z1) * (1 - B2 * Ar / 5) / 3 + B1 * B2 * z1 * z1 / 5)
                End If

                If -D < 100 Then
                    S1 = Math.Sqrt(Ar)
                    Result = Result - Math.Exp(-D / 2) * Math.Sqrt(2 * Math.PI) * CND(-S1 / z2) * S1 * (1 - B1 * Ar * (1 - B2 * Ar / 5) / 3)
                End If

                z2 = z2 / 2
                For k1 = 1 To PointCategory
                    For k2 = -1 To 1 Step 2
                        S2 = Math.Pow((z2 * (k2 * W(k1, Points2Loop) + 1)), 2)
                        S1 = Math.Sqrt(1 - S2)
                        Rs = -(Ar / S2 + D) / 2
                        If Rs > -100 Then
                            Result = Result + z2 * Y1(k1, Points2Loop) * Math.Exp(Rs) * (Math.Exp(-D * (1 - S1) / (2 * (1 + S1))) / S1 - (1 + B1 * S2 * (1 + B2 * S2)))
                        End If
                    Next
                Next k1
                Result = -Result / (2 * Math.PI)
            End If
            ' For positive rho the upper limit bound is added back; for negative rho the result is
            ' negated and the reflected difference is added only when C exceeds A.
            If rho > 0 Then
                Result = Result + CND(-Math.Max(A, C))
            Else
                Result = -Result
                If C > A Then
                    Result = Result + CND(C) - CND(A)
                End If
            End If
        End If

        CBND = Result

        Return CBND

    End Function

    ''' <summary>
    ''' Generalized Bivariate Normal Cumulative Distribution Function (CBND)
    ''' </summary>
    ''' <param name="A"></param>
    ''' <param name="b"></param>
    ''' <param name="rho"></param>
    Public Function CBND3(ByVal A As Double, ByVal b As Double, ByVal rho As Double) As Double

        Dim aprime As Double
        Dim bprime As Double
        Dim ab As Double
        Dim cbnd As Double
        Dim i, j As Integer
        Dim Weights(4) As Double
        Dim Xvalues(4) As Double
        Dim Xs As Double
        Dim Ys As Double
        Dim SumT As Double    ' Computed approximation

        cbnd = 0
        Weights(0) = 0.24840615
        Weights(1) = 0.39233107
        Weights(2) = 0.21141819
        Weights(3) = 0.03324666
        Weights(4) = 0.00082485334
        Xvalues(0) = 0.10024215
        Xvalues(1) = 0.48281397
        Xvalues(2) = 1.0609498
        Xvalues(3) = 1.7797294
        Xvalues(4) = 2.6697604

        ' The scaled limits divide by Sqrt(2 * (1 - rho^2)), so |rho| must be below 1.
        aprime = A / Math.Sqrt(2 * (1 - Math.Pow(rho, 2)))
        bprime = b / Math.Sqrt(2 * (1 - Math.Pow(rho, 2)))
        ' The weighted 5 by 5 sum is evaluated directly only when A, b and rho are all
        ' nonpositive; every other sign pattern is rewritten in terms of this case.
        If A <= 0 And b <= 0 And rho <= 0 Then
            SumT = 0
            For i = 0 To 4
                For j = 0 To 4
                    SumT +=
                    Weights(i) * Weights(j) * Math.Exp(aprime * (2 * Xvalues(i) - aprime) +
                                                       bprime * (2 * Xvalues(j) - bprime) +
                                                       2 * rho * (Xvalues(i) - aprime) * (Xvalues(j) - bprime))
                Next j
            Next i
            cbnd = ((Math.Sqrt(1 - Math.Pow(rho, 2))) / Math.PI) * SumT
        ElseIf A <= 0 And b >= 0 And rho >= 0 Then

            ' Uses P(X <= A) minus the probability with b and rho negated, which moves b onto the
            ' nonpositive side.
            cbnd = (CND(A) - CBND3(A, -b, -rho))

        ElseIf A >= 0 And b <= 0 And rho >= 0 Then

            cbnd = CND(b) - CBND3(-A, b, -rho)

        ElseIf A >= 0 And b >= 0 And rho <= 0 Then

            ' Both limits nonnegative with rho nonpositive: the marginals minus one, plus the call
            ' with both limits negated, which falls into the first case.
            cbnd = (CND(A) + CND(b) - 1 + CBND3(-A, -b, rho))

        ElseIf A * b * rho > 0 Then

            ' The remaining case splits the probability into two calls with a zero second limit
            ' and derived correlations Xs and Ys. For A = 1, b = 1 and rho = 0.5, Xs and Ys are
            ' both -0.5 and ab is 0.
            Xs = (rho * A - b) * Math.Sign(A) / Math.Sqrt(Math.Pow(A, 2) - 2 * rho * A * b + Math.Pow(b, 2))
            Ys = (rho * b - A) * Math.Sign(b) / Math.Sqrt(Math.Pow(A, 2) - 2 * rho * A * b + Math.Pow(b, 2))
            ' ab is 0 when A and b share a sign and 0.5 when their signs differ.
            ab = (1 - Math.Sign(A) * Math.Sign(b)) / 4

            ' Each recursive call has a zero second limit, so it lands in one of the four sign
            ' cases above. In the example, CBND3(1, 0, -0.5) becomes CND(1) + CND(0) - 1 +
            ' CBND3(-1, 0, -0.5), which is the direct sum.
            cbnd = CBND3(A, 0, Xs) + CBND3(b, 0, Ys) - ab

        End If

        Return cbnd
    End Function

End Module
End Namespace
