' Computes volatility from a spline built directly over the profile's knots, with no strike
' transform. The spline is created once and reused until OnClearInterpolants drops it.
Imports T4.AlgorithmLib

Public Class VolCalculatorVolPerStrikeThru
    Inherits VolCalculatorBase

    ''' <summary>
    ''' Holds the spline once built; it has no cache key, so knot edits are only seen after
    ''' OnClearInterpolants.
    ''' </summary>
    Private moInterpolant As alglib.spline1dinterpolant

    Protected Friend Sub New(profile As VolatilityProfileBase)
        MyBase.New(profile)
    End Sub

    Protected Friend Overrides Function OnGetVolatility(xcash As Double?, atmcash As Double?) As Double?
        Dim dblVolatility As Double? = Nothing
        Try

            Dim oInterpolant As alglib.spline1dinterpolant = Nothing
            If xcash IsNot Nothing AndAlso
                TryGetInterpolant(oInterpolant) Then
                ' No clamping is done here, so a strike beyond the outer knots is evaluated by the
                ' spline's own extrapolation.
                dblVolatility = alglib.spline1dcalc(oInterpolant, xcash.GetValueOrDefault())
            End If

        Catch ex As Exception
            Trace.WriteLine(String.Format("VolCalculatorVolPerStrikeThru::OnGetVolatility Error:{0}", ex.ToString(), "Error"))
        End Try
        Return dblVolatility
    End Function

    Private Function TryGetInterpolant(ByRef interpolant As alglib.spline1dinterpolant) As Boolean
        Dim bReturn = False
        Try
            Dim oKnots = ProfileConfig.Knots
            ' Requires at least three knots; with fewer, the result is False and the interpolant
            ' is Nothing.
            If oKnots.Count > 2 Then
                If moInterpolant IsNot Nothing Then
                    interpolant = moInterpolant
                    bReturn = True
                Else
                    ' The spline is built with ProfileConfig.KnotInterpolationMethod; on failure
                    ' nothing is cached and False is returned.
                    If ProfileConfig.ReferenceCash IsNot Nothing AndAlso TryCreateSpline1dInterpolant(ProfileConfig.KnotInterpolationMethod, oKnots, interpolant) Then
                        moInterpolant = interpolant
                        bReturn = True
                    End If
                End If
            Else
                interpolant = Nothing
                bReturn = False
            End If

        Catch ex As Exception
            Trace.WriteLine(String.Format("VolCalculatorVolPerStrikeThru::TryGetInterpolant Error:{0}", ex.ToString(), "Error"))
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Clearing the spline makes the next volatility request rebuild it from the current knots.
    ''' </summary>
    Protected Friend Overrides Sub OnClearInterpolants()

        ' Clear the standard interpolants.
        moInterpolant = Nothing
    End Sub

End Class
