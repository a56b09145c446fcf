' Values American or European calls and puts on recombining lattices: one trinomial tree and three
' binomial trees that differ only in how they set the up and down factors and the branch
' probabilities. Every tree function follows the same path. It clamps the inputs, fills one array
' with payoffs at maturity, rolls that array back to the root in place, and reads delta, gamma and
' sometimes theta from the nodes that remain near the root. Results go out through ByRef
' nullables, and any exception is traced and turns the return value False. The Models classes
' check their nullable inputs and forward them, with rates taken from ModelBase for the given
' time, to pricing functions elsewhere.
Imports DALLEDEX.OptionsMath.Util

Namespace OptionsMath

    Public Module StandardTrees


        ' Trinomial trees
        ' --------------------------------------------

        Function TrinomialTree _
      (ByVal AmericanEuropean As AmericanEuropeanType _
      , ByVal CallPut As CallPutType _
      , ByVal S As Double _
      , ByVal X As Double _
      , ByVal T As Double _
      , ByVal r As Double _
      , ByVal b As Double _
      , ByVal v As Double _
      , ByVal n As Integer _
      , ByVal thetadays As Integer _
      , Optional ByRef optionval As Nullable(Of Double) = Nothing _
      , Optional ByRef delta As Nullable(Of Double) = Nothing _
      , Optional ByRef gamma As Nullable(Of Double) = Nothing _
      , Optional ByRef theta As Nullable(Of Double) = Nothing _
      ) As Boolean

            ' Starts as False so that an exception caught below leaves the caller with a failure
            ' flag and the ByRef outputs untouched.
            TrinomialTree = False

            Try

                ' Trap invalid data
                ' 020815: trap changed from 0.001 to 0.0001
                S = Math.Max(S, 0.0001)
                ' The clamps keep the Sqrt, Exp and division steps finite. For example, a
                ' volatility of 15 becomes 9.9999, and a negative rate or carry becomes 0.0001, so
                ' negative carry is never modelled here.
                X = Math.Max(X, 0.0001)
                v = Math.Max(Math.Min(9.9999, v), 0.0001)
                T = Math.Max(T, 0.000000001)
                r = Math.Max(r, 0.0001)
                b = Math.Max(b, 0.0001)

                ' Initialize working dataholders for result data
                Dim optionval_ As Nullable(Of Double) = Nothing
                ' Working copies are filled first and copied to the ByRef outputs only at the end,
                ' so a failure partway through never leaves half-written results.
                Dim delta_ As Nullable(Of Double) = Nothing
                Dim gamma_ As Nullable(Of Double) = Nothing
                Dim theta_ As Nullable(Of Double) = Nothing


                ' The upper bound 2n+1 gives 2n+2 slots, while the terminal layer uses indices
                ' 0..2n. Index i stands for a net move of i-n, so index n is the unchanged price
                ' S.
                Dim optionvalue(n * 2 + 1) As Double   'option valuation array uses whole tree
                Dim cpSign As Integer   'option sign flag
                ' For any CallPut other than Call_ or Put_, cpSign stays 0, every payoff becomes 0
                ' and the option is worth 0.
                If CallPut = CallPutType.Call_ Then cpSign = 1 Else If CallPut = CallPutType.Put_ Then cpSign = -1

                ' set up model variables
                Dim deltaT As Double = (T / n)    'delta t, discrete time step
                ' Each step moves by a factor of exp(±v·sqrt(2·deltaT)) or stays level, so d = 1/u
                ' and the tree recombines.
                Dim u As Double = Math.Exp(v * Math.Sqrt(2 * deltaT))   'u
                Dim d As Double = Math.Exp(-v * Math.Sqrt(2 * deltaT))  'd, or 1 / u
                ' Pu and Pd are squared ratios built on a half-step of width v·sqrt(deltaT/2), and
                ' Pm takes whatever probability remains so the three sum to 1.
                Dim Pu As Double = ((Math.Exp(b * deltaT / 2) - Math.Exp(-v * Math.Sqrt(deltaT / 2))) / (Math.Exp(v * Math.Sqrt(deltaT / 2)) - Math.Exp(-v * Math.Sqrt(deltaT / 2)))) ^ 2   'probability of up movement
                Dim Pd As Double = ((Math.Exp(v * Math.Sqrt(deltaT / 2)) - Math.Exp(b * deltaT / 2)) / (Math.Exp(v * Math.Sqrt(deltaT / 2)) - Math.Exp(-v * Math.Sqrt(deltaT / 2)))) ^ 2   'probability of down movement
                Dim Pm As Double = 1 - Pu - Pd    'probability of middle movement
                Dim discount As Double = Math.Exp(-r * deltaT)  'discount factor


                For i = 0 To 2 * n
                    ' Price at node i is S·u^(i-n) above the middle and S·d^(n-i) below it. With
                    ' n=3, i=5 gives S·u², i=1 gives S·d² and i=3 gives S.
                    optionvalue(i) = Math.Max(0, CDbl(cpSign) * (S * u ^ Math.Max((i - n), 0) * d ^ Math.Max((n - i), 0) - X))   ' set terminal values for option
                Next i

                ' Rolls back one time step per pass. At step NodeCount the live nodes are
                ' 0..2·NodeCount, and node j reads its children j (down), j+1 (middle) and j+2
                ' (up) from the previous layer.
                For NodeCount As Integer = (n - 1) To 0 Step -1
                    For PreviousNodeCount As Integer = 0 To NodeCount * 2
                        ' Overwriting in ascending order is safe because slots j+1 and j+2 have
                        ' not yet been rewritten in this pass.
                        optionvalue(PreviousNodeCount) = ((Pu * optionvalue(PreviousNodeCount + 2) + Pm * optionvalue(PreviousNodeCount + 1) + Pd * optionvalue(PreviousNodeCount)) * discount)
                        If AmericanEuropean = AmericanEuropeanType.American Then
                            ' For American options the node value becomes the larger of
                            ' continuation and immediate exercise, where immediate exercise is the
                            ' intrinsic value at that node's price.
                            optionvalue(PreviousNodeCount) = Math.Max((cpSign * (S * (u ^ (Math.Max((PreviousNodeCount - NodeCount), 0)) * (d ^ (Math.Max((NodeCount - PreviousNodeCount), 0)))) - X)), optionvalue(PreviousNodeCount))
                        End If
                    Next PreviousNodeCount
                    ' After the pass for NodeCount=1, slots 0, 1 and 2 hold the values at prices
                    ' S·d, S and S·u one step in. If n is 1 this pass never runs, and delta, gamma
                    ' and theta stay Nothing.
                    If NodeCount = 1 Then   'nodecount=1 is required for calculating greeks
                        delta_ = (optionvalue(2) - optionvalue(0)) / (S * u - S * d)    'delta requires only the first node row
                        ' Gamma is the change between the two one-sided slopes, divided by half
                        ' the price span from S·d to S·u.
                        gamma_ = ((optionvalue(2) - optionvalue(1)) / (S * u - S) - (optionvalue(1) - optionvalue(0)) / (S - S * d)) / (0.5 * (S * u - S * d)) 'gamma nodecount=2
                        ' Keeps the value at the unchanged price S one step later. The root value
                        ' is subtracted from it after the rollback.
                        theta_ = optionvalue(1)
                    End If
                Next NodeCount

                ' finish off theta param (all other model's return raw theta to be divided by number of days in year by the client of the model)
                If theta_.HasValue Then theta_ = (theta_ - optionvalue(0)) / deltaT / CDbl(thetadays)

                ' Slot 0 holds the root value once the loop has finished at NodeCount=0.
                optionval_ = optionvalue(0)


                ' Assign working result values to out params
                optionval = optionval_
                delta = delta_
                gamma = gamma_
                theta = theta_


                ' optionval_ is always set from a Double before this point, so any run that
                ' reaches here returns True.
                If optionval.HasValue Then TrinomialTree = True

            Catch ex As Exception
                TrinomialTree = False
                ' The failure is only written to the trace listeners and is not rethrown.
                System.Diagnostics.Trace.WriteLine(String.Format("StandardTrees::TrinomialTree Error:  {0}", ex.ToString))
            End Try

        End Function


        ' ---------------------  BINOMIAL TREE MODELS -----------------------------

        Public Function CRRBinomial _
        (ByVal AmericanEuropean As AmericanEuropeanType _
        , ByVal CallPut As CallPutType _
        , ByVal S As Double _
        , ByVal X As Double _
        , ByVal T As Double _
        , ByVal r As Double _
        , ByVal b As Double _
        , ByVal v As Double _
        , ByVal n As Integer _
        , ByVal thetadays As Integer _
        , Optional ByRef optionval As Nullable(Of Double) = Nothing _
        , Optional ByRef delta As Nullable(Of Double) = Nothing _
        , Optional ByRef gamma As Nullable(Of Double) = Nothing _
        , Optional ByRef theta As Nullable(Of Double) = Nothing _
        ) As Boolean

            ' Starts as False so that any exception caught below reports failure.
            CRRBinomial = False

            Try

                ' Trap invalid data
                S = Math.Max(S, 0.0001)
                X = Math.Max(X, 0.0001)
                v = Math.Max(Math.Min(9.9999, v), 0.0001)
                T = Math.Max(T, 0.00001)
                r = Math.Max(r, 0.0001)
                ' Carry is floored at 0 here, while the trinomial tree floors it at 0.0001.
                b = Math.Max(b, 0.0)

                ' Initialize working dataholders for result data
                Dim optionval_ As Nullable(Of Double) = Nothing
                Dim delta_ As Nullable(Of Double) = Nothing
                Dim gamma_ As Nullable(Of Double) = Nothing
                Dim theta_ As Nullable(Of Double) = Nothing

                Dim callputsign As Integer
                ' Only slots 0..n are used. Slot i holds the node reached by i up moves.
                Dim OptionValue(n + 1) As Double

                ' Worked example: v=0.2 and DeltaT=0.01 give u≈1.0202 and d≈0.9802. With b=0,
                ' Pu=(1−0.9802)/(1.0202−0.9802)≈0.495.
                Dim DeltaT As Double = T / n
                Dim u As Double = Math.Exp(v * Math.Sqrt(DeltaT))
                Dim d As Double = 1 / u
                ' The risk-neutral up probability makes the expected growth over one step equal
                ' exp(b·DeltaT).
                Dim Pu As Double = (Math.Exp(b * DeltaT) - d) / (u - d)
                Dim Discount As Double = Math.Exp(-r * DeltaT)

                If CallPut = CallPutType.Call_ Then
                    callputsign = 1
                ElseIf CallPut = CallPutType.Put_ Then
                    callputsign = -1
                End If

                ' Initialize option values at maturity

                For i As Integer = 0 To n
                    ' With i ups and n-i downs and d=1/u, node i sits at S·u^(2i−n).
                    OptionValue(i) = Math.Max(0, callputsign * (S * (u ^ i) * ((d) ^ (n - i)) - X))
                Next i

                ' Step backwards
                For TreeColumn As Integer = n - 1 To 0 Step -1
                    ' Node j at column TreeColumn combines its children j and j+1 from the next
                    ' column and overwrites slot j. This is safe in ascending order because slot
                    ' j+1 is read before it is rewritten.
                    For PreviousLevel As Integer = 0 To TreeColumn
                        If AmericanEuropean = AmericanEuropeanType.European Then
                            OptionValue(PreviousLevel) = ((Pu * OptionValue(PreviousLevel + 1)) + ((1 - Pu) * OptionValue(PreviousLevel))) * Discount
                        ElseIf AmericanEuropean = AmericanEuropeanType.American Then
                            ' The exercise value uses that node's price S·u^j·d^(TreeColumn−j) and
                            ' is not floored at zero, which does not matter because continuation
                            ' is never negative.
                            OptionValue(PreviousLevel) = Math.Max(callputsign * ((S * (u ^ PreviousLevel) * ((d) ^ (TreeColumn - PreviousLevel))) - X), ((Pu * OptionValue(PreviousLevel + 1)) + ((1 - Pu) * OptionValue(PreviousLevel))) * Discount)
                        End If
                    Next PreviousLevel
                    ' At column 2 the nodes sit at prices S·d², S and S·u², so gamma uses those
                    ' three points. This branch runs only when n is at least 3.
                    If TreeColumn = 2 Then ' calculate option gamma
                        gamma_ = (((OptionValue(2) - OptionValue(1)) / ((S * (u ^ 2)) - S)) - ((OptionValue(1) - OptionValue(0)) / (S - (S * (d ^ 2))))) / (0.5 * ((S * (u ^ 2)) - (S * (d ^ 2))))
                        ' Holds the value at price S two steps in, which is why the theta
                        ' difference below is divided by 2·DeltaT.
                        theta_ = OptionValue(1)
                    End If

                    If TreeColumn = 1 Then ' calculate option delta
                        ' Delta is the slope between the two nodes one step in and is set only
                        ' when n is at least 2.
                        delta_ = (OptionValue(1) - OptionValue(0)) / ((S * u) - (S * d))
                    End If
                Next TreeColumn
                ' finish off theta param (all other model's return raw theta to be divided by number of days in year by the client of the model)
                theta_ = (theta_ - OptionValue(0)) / (2.0 * DeltaT) / CDbl(thetadays)


                ' Slot 0 holds the root value once the loop has finished at TreeColumn=0.
                optionval_ = OptionValue(0)


                ' Assign working result values to out params
                optionval = optionval_
                delta = delta_
                gamma = gamma_
                theta = theta_


                If optionval.HasValue Then CRRBinomial = True

            Catch ex As Exception
                ' Any failure, including from the Nullable or exponent arithmetic, ends here and
                ' only traces the exception.
                CRRBinomial = False
                System.Diagnostics.Trace.WriteLine(String.Format("StandardTrees::CRRBinomial Error:  {0}", ex.ToString))
            End Try

        End Function


        ''' <summary>
        ''' Builds its binomial tree around the Black-Scholes d1 and d2 so that the lattice follows
        ''' the analytical value closely. An even n is raised by one before the tree is built.
        ''' </summary>
        Public Function LeisenReimerBinomial _
        (ByVal AmericanEuropean As AmericanEuropeanType _
        , ByVal CallPut As CallPutType _
        , ByVal S As Double _
        , ByVal X As Double _
        , ByVal T As Double _
        , ByVal r As Double _
        , ByVal b As Double _
        , ByVal v As Double _
        , ByVal n As Integer _
        , Optional ByRef optionval As Nullable(Of Double) = Nothing _
        , Optional ByRef delta As Nullable(Of Double) = Nothing _
        , Optional ByRef gamma As Nullable(Of Double) = Nothing _
        ) As Boolean

            ' n must be an odd number

            LeisenReimerBinomial = False

            ' Everything through the result assignment is inside the Try, so exceptions are traced
            ' and reported as False.
            Try

                ' Trap invalid data
                S = Math.Max(S, 0.0001)
                X = Math.Max(X, 0.0001)
                v = Math.Max(Math.Min(9.9999, v), 0.0001)
                T = Math.Max(T, 0.00001)
                r = Math.Max(r, 0.0001)
                b = Math.Max(b, 0.0001)

                ' Initialize working dataholders for result data
                Dim optionval_ As Nullable(Of Double) = Nothing
                Dim delta_ As Nullable(Of Double) = Nothing
                Dim gamma_ As Nullable(Of Double) = Nothing
                ' theta is not implemented for this model

                If (Math.IEEERemainder(n, 2) = 0) Then n = n + 1


                Dim cpSign As Integer
                ' n is odd at this point, so the array has exactly the n+1 terminal slots.
                Dim OptionValue(n) As Double

                If CallPut = CallPutType.Call_ Then
                    cpSign = 1
                ElseIf CallPut = CallPutType.Put_ Then
                    cpSign = -1
                End If

                ' These are the usual Black-Scholes d1 and d2 with carry b, computed from the
                ' clamped inputs.
                Dim d1 As Double = (Math.Log(S / X) + (b + (v ^ 2) / 2) * T) / (v * Math.Sqrt(T))
                Dim d2 As Double = d1 - v * Math.Sqrt(T)

                ' Peizer-Pratt inversion maps d1 and d2 to step probabilities, with the sign of d
                ' picking the side of 0.5. For d=0, Math.Sign returns 0 and the probability is
                ' exactly 0.5.
                Dim pDash As Double = 0.5 + Math.Sign(d1) * (0.25 - (0.25 * Math.Exp(-(((d1 / (n + 1.0 / 3.0 + 0.1 / (n + 1))) ^ 2) * (n + 1.0 / 6.0))))) ^ 0.5
                Dim pBar As Double = 0.5 + Math.Sign(d2) * (0.25 - (0.25 * Math.Exp(-(((d2 / (n + 1.0 / 3.0 + 0.1 / (n + 1))) ^ 2) * (n + 1.0 / 6.0))))) ^ 0.5

                Dim dt As Double = T / n
                Dim p As Double = pBar

                ' u is scaled by pDash/pBar, and d is then solved from p·u + (1−p)·d = exp(b·dt),
                ' so the expected growth per step matches the carry.
                Dim u As Double = (Math.Exp(b * dt) * pDash) / pBar
                Dim d As Double = (Math.Exp(b * dt) - (p * u)) / (1 - p)
                Dim discount As Double = Math.Exp(-r * dt)

                ' Set options values at maturity
                For i As Integer = 0 To n
                    ' u·d is generally not 1 here, so node i sits at S·u^i·d^(n−i) and not at a
                    ' power of u alone.
                    OptionValue(i) = Math.Max(0, cpSign * (S * (u ^ i) * (d ^ (n - i)) - X))
                Next i

                ' Step backwards
                For DiscountLevel As Integer = n - 1 To 0 Step -1
                    ' The in-place ascending rollback works the same way as the CRR tree: slot i+1
                    ' is read before it is overwritten.
                    For i As Integer = 0 To DiscountLevel
                        If AmericanEuropean = AmericanEuropeanType.European Then
                            OptionValue(i) = (p * OptionValue(i + 1) + (1 - p) * OptionValue(i)) * discount
                        ElseIf AmericanEuropean = AmericanEuropeanType.American Then
                            OptionValue(i) = Math.Max(cpSign * (S * (u ^ i) * (d ^ (DiscountLevel - i)) - X), (p * OptionValue(i + 1) + (1 - p) * OptionValue(i)) * discount)
                        End If
                    Next i

                    ' Gamma's middle node uses S·u·d, not S, because this tree's factors do not
                    ' multiply to 1.
                    If DiscountLevel = 2 Then
                        ' calculate option gamma
                        gamma_ = (((OptionValue(2) - OptionValue(1)) / ((S * (u ^ 2)) - (S * u * d))) - ((OptionValue(1) - OptionValue(0)) / ((S * u * d) - (S * (d ^ 2))))) / (0.5 * ((S * (u ^ 2)) - (S * (d ^ 2))))
                    End If

                    ' calculate option delta
                    If DiscountLevel = 1 Then
                        ' Delta is taken from the two nodes one step in, which exist only when n
                        ' is at least 2.
                        delta_ = (OptionValue(1) - OptionValue(0)) / ((S * u) - (S * d))
                    End If
                Next

                ' Theta is never computed for this model, so the caller gets only the value, delta
                ' and gamma.
                optionval_ = OptionValue(0)


                ' Assign working result values to out params
                optionval = optionval_
                delta = delta_
                gamma = gamma_


                If optionval.HasValue Then LeisenReimerBinomial = True

            Catch ex As Exception
                ' On failure, the ByRef outputs keep whatever values the caller passed in.
                LeisenReimerBinomial = False
                System.Diagnostics.Trace.WriteLine(String.Format("StandardTrees::LeisenReimerBinomial Error:  {0}", ex.ToString))
            End Try
        End Function


        ''' <summary>
        ''' The factors carry the drift term (b−v²/2)·dt, and the branch probability is fixed at one
        ''' half.
        ''' </summary>
        Public Function JarrowRuddBinomial _
        (ByVal AmericanEuropean As AmericanEuropeanType _
        , ByVal CallPut As CallPutType _
        , ByVal S As Double _
        , ByVal X As Double _
        , ByVal T As Double _
        , ByVal r As Double _
        , ByVal b As Double _
        , ByVal v As Double _
        , ByVal n As Integer _
        , Optional ByRef optionval As Nullable(Of Double) = Nothing _
        , Optional ByRef delta As Nullable(Of Double) = Nothing _
        , Optional ByRef gamma As Nullable(Of Double) = Nothing _
        , Optional ByVal theta As Nullable(Of Double) = Nothing _
        ) As Boolean

            ' Starts as False so that any exception caught below reports failure.
            JarrowRuddBinomial = False

            Try

                ' Trap invalid data
                S = Math.Max(S, 0.0001)
                X = Math.Max(X, 0.0001)
                v = Math.Max(Math.Min(9.9999, v), 0.0001)
                T = Math.Max(T, 0.00001)
                r = Math.Max(r, 0.0001)
                b = Math.Max(b, 0.0001)

                ' Initialize working dataholders for result data
                Dim optionval_ As Nullable(Of Double) = Nothing
                Dim delta_ As Nullable(Of Double) = Nothing
                Dim gamma_ As Nullable(Of Double) = Nothing
                ' theta is not implemented for this model


                Dim CallPutSign As Integer
                ' Only slots 0..n are used, with slot i reached by i up moves.
                Dim OptionValue(n + 1) As Double

                Dim deltaxt As Double = T / n
                ' Example: b=0.05, v=0.2, dt=0.01 give a drift of 0.0003 and a spread of 0.02, so
                ' u=exp(0.0203) and d=exp(−0.0197).
                Dim u As Double = Math.Exp(((b - ((v ^ 2) / 2)) * deltaxt) + (v * Math.Sqrt(deltaxt)))
                Dim d As Double = Math.Exp(((b - ((v ^ 2) / 2)) * deltaxt) - (v * Math.Sqrt(deltaxt)))
                ' The drift is built into u and d, so the probability stays at 0.5 for every step.
                Dim Pu As Double = 0.5
                Dim Discount As Double = Math.Exp(-r * deltaxt)

                If CallPut = CallPutType.Call_ Then
                    CallPutSign = 1
                ElseIf CallPut = CallPutType.Put_ Then
                    CallPutSign = -1
                End If

                For DiscountLevel As Integer = 0 To n
                    ' The loop variable is used here as the terminal node index, with
                    ' DiscountLevel up moves.
                    OptionValue(DiscountLevel) = Math.Max(0, CallPutSign * (S * (u ^ DiscountLevel) * d ^ (n - DiscountLevel) - X))
                Next DiscountLevel


                ' Rolls back in place, with node i combining slots i and i+1 using equal weights.
                For DiscountLevel As Integer = n - 1 To 0 Step -1
                    For i As Integer = 0 To DiscountLevel
                        If AmericanEuropean = AmericanEuropeanType.European Then
                            OptionValue(i) = (Pu * OptionValue(i + 1) + (1 - Pu) * OptionValue(i)) * Discount
                        ElseIf AmericanEuropean = AmericanEuropeanType.American Then
                            OptionValue(i) = Math.Max(CallPutSign * (S * (u ^ i) * (d ^ (DiscountLevel - i)) - X), (Pu * OptionValue(i + 1) + (1 - Pu) * OptionValue(i)) * Discount)
                        End If
                    Next i

                    ' calculate option gamma
                    If DiscountLevel = 2 Then
                        ' Gamma's middle price is S·u·d because u·d differs from 1 whenever the
                        ' drift term is not zero.
                        gamma_ = (((OptionValue(2) - OptionValue(1)) / (S * (u ^ 2) - (S * u * d))) - ((OptionValue(1) - OptionValue(0)) / ((S * u * d) - (S * (d ^ 2))))) / (0.5 * ((S * (u ^ 2)) - (S * (d ^ 2))))
                    End If

                    ' calculate option delta
                    If DiscountLevel = 1 Then
                        ' Delta is the slope over the two nodes one step in, set only when n is at
                        ' least 2.
                        delta_ = (OptionValue(1) - OptionValue(0)) / ((S * u) - (S * d))
                    End If
                Next

                ' Slot 0 holds the root value once the loop has finished at level 0.
                optionval_ = OptionValue(0)


                ' Assign working result values to out params
                optionval = optionval_
                delta = delta_
                gamma = gamma_


                If optionval.HasValue Then JarrowRuddBinomial = True

            Catch ex As Exception
                ' Exceptions are traced and not rethrown, so callers must check the return value.
                JarrowRuddBinomial = False
                System.Diagnostics.Trace.WriteLine(String.Format("StandardTrees::JarrowRuddBinomial Error:  {0}", ex.ToString))
            End Try

        End Function

    End Module


End Namespace

Namespace Models

    ' ======================  BACHELIER (NORMAL) MODEL  ======================= '

    ' Description: Bachelier Model Class
    '*********************************************************************************
    Public Class Bachelier
        Inherits ModelBase


        ' Member Declarations
        '*****************************************
        Private mId As Guid
        ''' <summary>
        ''' The value 25 is always replaced in the constructor by pdblBasisCash.
        ''' </summary>
        Private mdblBasisCash As Double = 25


        ' Public Properties
        '*****************************************
        Public Overrides ReadOnly Property ModelType() As ModelType
            Get
                Return ModelType.Bachelier
            End Get
        End Property


        ' Constructors
        '*****************************************
        Public Sub New(ByVal dblRFR As Double, ByVal penRFRType As ModelRateType, ByVal dblCOC As Double, ByVal penCOCType As ModelRateType, ByVal piDaysInYear As Integer, ByVal pdblBasisCash As Double)
            ' Rates, rate types and days in year are held by ModelBase, which supplies DaysInYear
            ' and the rate getters used in OnGetValue.
            MyBase.New(dblRFR, penRFRType, dblCOC, penCOCType, piDaysInYear)
            ' Each instance gets its own new Guid.
            mId = Guid.NewGuid()
            mdblBasisCash = pdblBasisCash
        End Sub


        ' Methods
        ' *****************************************
        Friend Overrides Function OnGetValue(modeloutput As ModelOutputType, callput As CallPutType, futurecash As Double?, strikecash As Double?, volatility As Double?, timeinyears As Double?, tickcashvalue As Double?) As Double?
            OnGetValue = Nothing
            ' Returns Nothing when callput is Def or any price, volatility or tick input is
            ' missing. timeinyears is not checked, and GetValueOrDefault turns a missing time into
            ' 0.
            If callput = CallPutType.Def OrElse Not volatility.HasValue OrElse Not strikecash.HasValue OrElse Not futurecash.HasValue OrElse Not tickcashvalue.HasValue Then Exit Function
            ' The rates are looked up from the base class for the same time to expiry that is
            ' passed to the calculation.
            OnGetValue = Functions.Bachelier.BachelierCalc(modeloutput, DaysInYear, mdblBasisCash, callput, futurecash.GetValueOrDefault, strikecash.GetValueOrDefault, timeinyears.GetValueOrDefault, Me.GetCCRiskFreeRate(timeinyears.GetValueOrDefault), Me.GetCCCostOfCarry(timeinyears.GetValueOrDefault), volatility.Value, tickcashvalue.Value)
        End Function

    End Class

    ' ==========================  BJERKSUND-STENSTLAND ANALYTICAL APPROXIMATION (1993) ========================= '

    '*********************************************************************************
    Public Class BjerksundStensland93
        Inherits ModelBase


        ' Member Declarations
        '*****************************************
        Private mId As Guid


        ' Public Properties
        '*****************************************
        Public Overrides ReadOnly Property ModelType() As ModelType
            Get
                Return ModelType.BjerksundStensland93
            End Get
        End Property


        ' Constructors
        '*****************************************
        Public Sub New(ByVal dblRFR As Double, ByVal penRFRType As ModelRateType, ByVal dblCOC As Double, ByVal penCOCType As ModelRateType, ByVal piDaysInYear As Integer)
            MyBase.New(dblRFR, penRFRType, dblCOC, penCOCType, piDaysInYear)
            mId = Guid.NewGuid()
            ' This model always starts in analytical mode.
            Me.NumericalAnalytical = Util.NumericalAnalytical.Analytical
        End Sub


        ' Methods
        ' *****************************************
        Friend Overrides Function OnGetValue(modeloutput As ModelOutputType, callput As CallPutType, futrealdecimalprice As Double?, strikerealdecimalprice As Double?, volatility As Double?, timeinyears As Double?, tickvalue As Double?) As Double?
            OnGetValue = Nothing
            ' Same input checks as the other models. A missing timeinyears is passed through as 0.
            If callput = CallPutType.Def OrElse Not volatility.HasValue OrElse Not strikerealdecimalprice.HasValue OrElse Not futrealdecimalprice.HasValue OrElse Not tickvalue.HasValue Then Exit Function
            OnGetValue = Functions.American.EBSAmericanApprox(modeloutput, callput, futrealdecimalprice.GetValueOrDefault, strikerealdecimalprice.GetValueOrDefault, timeinyears.GetValueOrDefault, Me.GetCCRiskFreeRate(timeinyears.GetValueOrDefault), Me.GetCCCostOfCarry(timeinyears.GetValueOrDefault), volatility.GetValueOrDefault, Me.DaysInYear, tickvalue.GetValueOrDefault)
        End Function


    End Class


    ' ==========================   BLACK-SCHOLES-MERTON MODEL   ========================= '

    '*********************************************************************************
    Public Class BlackScholesMertonModel
        Inherits ModelBase


        ' Member Declarations
        '*****************************************
        Private mId As Guid


        ' Public Properties
        '*****************************************
        Public Overrides ReadOnly Property ModelType() As ModelType
            Get
                Return ModelType.BlackScholesMerton
            End Get
        End Property


        ' Constructors
        '*****************************************
        Public Sub New(ByVal dblRFR As Double, ByVal penRFRType As ModelRateType, ByVal dblCOC As Double, ByVal penCOCType As ModelRateType, ByVal piDaysInYear As Integer)
            MyBase.New(dblRFR, penRFRType, dblCOC, penCOCType, piDaysInYear)
            mId = Guid.NewGuid()
            ' The analytical branch stays reachable if a caller later sets NumericalAnalytical to
            ' Analytical.
            Me.NumericalAnalytical = Util.NumericalAnalytical.Numerical     ' Explicitly set here as default because BlackScholes formula is analytical, but we want trees to be preferred for greeks beyond delta, therefore we will use a tree by default to be more accurate for gamma, theta, etc.
        End Sub


        ' Methods
        '*****************************************
        Friend Overrides Function OnGetValue(modeloutput As ModelOutputType, callput As CallPutType, futurecash As Double?, strikecash As Double?, volatility As Double?, timeinyears As Double?, tickcashvalue As Double?) As Double?
            OnGetValue = Nothing
            If callput = CallPutType.Def OrElse Not volatility.HasValue OrElse Not strikecash.HasValue OrElse Not futurecash.HasValue OrElse Not tickcashvalue.HasValue Then Exit Function
            ' The analytical path passes 0.0 for its last two arguments and no tick value, while
            ' the numerical path passes the tick value and DaysInYear in a different position.
            If Me.NumericalAnalytical = Util.NumericalAnalytical.Analytical Then
                OnGetValue = Functions.BlackScholesMerton.BlackScholesAnalytical(modeloutput, DaysInYear, callput, futurecash.GetValueOrDefault, strikecash.GetValueOrDefault, timeinyears.GetValueOrDefault, Me.GetCCRiskFreeRate(timeinyears.GetValueOrDefault), Me.GetCCCostOfCarry(timeinyears.GetValueOrDefault), volatility.GetValueOrDefault, 0.0, 0.0)
                Exit Function
            ElseIf Me.NumericalAnalytical = Util.NumericalAnalytical.Numerical Then
                ' For a NumericalAnalytical value that is neither Analytical nor Numerical,
                ' neither branch runs and the result stays Nothing.
                OnGetValue = Functions.BlackScholesMerton.BlackScholesNumerical(modeloutput, callput, futurecash.GetValueOrDefault, strikecash.GetValueOrDefault, timeinyears.GetValueOrDefault, Me.GetCCRiskFreeRate(timeinyears.GetValueOrDefault), Me.GetCCCostOfCarry(timeinyears.GetValueOrDefault), volatility.GetValueOrDefault, DaysInYear, tickcashvalue.GetValueOrDefault)
            End If
        End Function


    End Class


End Namespace
