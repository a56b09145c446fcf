' Computes volatility from a barycentric polynomial interpolant over the profile's knots, built by
' TryCreatePolynomialInterpolant using ProfileConfig.MaxCurves. The interpolant is cached with the
' MaxCurves value it was built for. It is rebuilt when that setting changes or after
' OnClearInterpolants. Lookups outside the range from the first to the last knot return the value
' at the nearer end, so the curve is flat beyond the outermost knots. IsConvertableFloatKnot
' applies that range as a bound only for delta-created knots with polynomial interpolation.
Imports T4.AlgorithmLib

Public Class VolCalculatorVolPerStrikeSmooth
    Inherits VolCalculatorBase

    ''' <summary>
    ''' MaxCurves at the last build; a changed ProfileConfig.MaxCurves makes the cached interpolant
    ''' stale.
    ''' </summary>
    Private miInterpolantMaxCurves As Integer? = Nothing
    Private moInterpolant As alglib.barycentricinterpolant

    Protected Friend Sub New(profile As VolatilityProfileBase)
        MyBase.New(profile)
    End Sub

    Protected Friend Overrides Function OnGetVolatility(xcash As Double?, atmcash As Double?) As Double?

        Dim dblVolatility As Double? = Nothing
        Try

            Dim oInterpolant As alglib.barycentricinterpolant = Nothing
            If xcash IsNot Nothing AndAlso TryGetInterpolant(oInterpolant) Then
                Dim oKnots = ProfileConfig.Knots
                ' The first and last knot entries are taken as the range ends for clamping below.
                Dim dblFirstCash = New Double?(oKnots.Values(0).StrikeCash)
                Dim dblLastCash = New Double?(oKnots.Values(ProfileConfig.Knots.Count - 1).StrikeCash)
                If dblFirstCash IsNot Nothing AndAlso dblLastCash IsNot Nothing Then
                    ' Example: with knots from 90 to 110, an xcash of 85 is evaluated at 90, and
                    ' 120 at 110.
                    If xcash.Value < dblFirstCash.Value Then
                        ' Outside global range, use leftmost
                        dblVolatility = alglib.barycentriccalc(oInterpolant, dblFirstCash.Value)
                    ElseIf xcash.Value > dblLastCash.Value Then
                        ' Outside global range, use rightmost
                        dblVolatility = alglib.barycentriccalc(oInterpolant, dblLastCash.Value)
                    Else
                        dblVolatility = alglib.barycentriccalc(oInterpolant, xcash.Value)
                    End If
                Else
                    dblVolatility = alglib.barycentriccalc(oInterpolant, xcash.Value)
                End If
            End If

        Catch ex As Exception
            Trace.WriteLine(String.Format("VolCalculatorVolPerStrikeSmooth::OnGetVolatility Error:{0}", ex.ToString(), "Error"))
        End Try
        Return dblVolatility

    End Function

    Private Function TryGetInterpolant(ByRef interpolant As alglib.barycentricinterpolant) As Boolean
        Dim bReturn = False
        Try
            Dim oKnots = ProfileConfig.Knots
            ' At least three knots are required; otherwise no interpolant is produced.
            If oKnots.Count > 2 Then
                If moInterpolant IsNot Nothing AndAlso
                    miInterpolantMaxCurves IsNot Nothing AndAlso
                    ProfileConfig.MaxCurves.Equals(miInterpolantMaxCurves.Value) Then
                    ' Here we check to make sure the interpolant is fresh (we have the expected number of curves)
                    interpolant = moInterpolant
                    bReturn = True
                Else
                    ' Otherwise recalculate
                    If ProfileConfig.ReferenceCash IsNot Nothing AndAlso TryCreatePolynomialInterpolant(ProfileConfig.MaxCurves, oKnots, interpolant) Then

                        moInterpolant = interpolant
                        miInterpolantMaxCurves = ProfileConfig.MaxCurves
                        bReturn = True
                    End If
                End If
            Else
                interpolant = Nothing
                bReturn = False
            End If

        Catch ex As Exception
            Trace.WriteLine(String.Format("VolCalculatorVolPerStrikeSmooth::TryGetInterpolant Error:{0}", ex.ToString(), "Error"))
        End Try
        Return bReturn
    End Function

    Protected Friend Overrides Sub OnClearInterpolants()

        ' Clear the standard interpolants.
        moInterpolant = Nothing

    End Sub

    ''' <summary>
    ''' Returns True except for delta-created, polynomially interpolated knots when floatedcash lies
    ''' outside the first-to-last key range. With Nothing, the comparisons give Nothing, which If
    ''' treats as False, so the result is True. An exception, such as indexing empty knots, gives
    ''' False.
    ''' </summary>
    Protected Friend Overrides Function IsConvertableFloatKnot(floatedcash As Double?) As Boolean
        Dim bReturn = False
        Try
            Dim oKnots = ProfileConfig.Knots
            If (ProfileConfig.KnotCreateMethod = KnotCreateMethodType.Delta AndAlso
                ProfileConfig.KnotInterpolationMethod = KnotInterpolationMethodType.Polynomial) AndAlso
                (floatedcash < oKnots.Keys(0) OrElse floatedcash > oKnots.Keys(oKnots.Count - 1)) Then
                ' Out of bounds
            Else
                bReturn = True
            End If

        Catch ex As Exception
            Trace.WriteLine(String.Format("VolCalculatorVolPerStrikeSmooth::IsConvertableFloatKnot Error:{0}", ex.ToString(), "Error"))
        End Try
        Return bReturn

    End Function

End Class
