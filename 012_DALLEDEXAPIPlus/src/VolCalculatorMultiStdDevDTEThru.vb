' Computes the volatility for a cash strike from the profile's knots. When the requested cash
' equals the reference cash, it reads that knot's volatility directly. Otherwise it builds a
' spline over knots whose strikes are passed through
' StdDevDTE.StandardDeviationStrikeTransformation relative to the at-the-money cash, then
' evaluates that spline at the requested cash. The spline is cached with the floated cash and time
' in years it was built for. It is rebuilt when either of those changes or after
' OnClearInterpolants, and the skew methods rewrite the knots through SetKnots. Failures are
' traced and yield Nothing, False or an empty list instead of throwing.
Imports T4.AlgorithmLib

Public Class VolCalculatorMultiStdDevDTEThru
    Inherits VolCalculatorBase

#Region " Private Members "

    ''' <summary>
    ''' Floated cash the cached spline was built for; TryGetInterpolant compares it exactly against
    ''' the current value to decide whether to rebuild.
    ''' </summary>
    Private mdblInterpFuturesCash As Double? = Nothing
    ''' <summary>
    ''' Time in years the cached spline was built for; while it is Nothing, GetValueOrDefault reads
    ''' it as 0, but a missing moInterpolant forces a build anyway.
    ''' </summary>
    Private mdblInterpTIY As Double? = Nothing
    ''' <summary>
    ''' Cached spline, reused until the floated cash or time in years moves or OnClearInterpolants
    ''' clears it.
    ''' </summary>
    Private moInterpolant As alglib.spline1dinterpolant

#End Region ' Private Members

#Region " Constructors "

    Protected Friend Sub New(profile As VolatilityProfileBase)
        MyBase.New(profile)
    End Sub

#End Region ' Constructors

#Region " Private Methods "

    ''' <summary>
    ''' Returns Nothing when xcash is Nothing, when the reference knot is missing, when atmcash is
    ''' Nothing, when no interpolant can be built, or on any exception.
    ''' </summary>
    Protected Friend Overrides Function OnGetVolatility(xcash As Double?, atmcash As Double?) As Double?
        Dim dblVolatility As Double? = Nothing

        Try

            Dim oInterpolant As alglib.spline1dinterpolant = Nothing
            If xcash IsNot Nothing Then

                ' Exact Double equality: only a strike identical to the reference cash takes the
                ' direct lookup; a value off by a rounding error is interpolated instead.
                If ProfileConfig.ReferenceCash IsNot Nothing AndAlso xcash.Value.Equals(ProfileConfig.ReferenceCash.Value) Then

                    ' We are pricing off the frontmonth future (or our standard deviation reference)
                    Dim oKnots = ProfileConfig.Knots
                    Dim oKnotItem As VolatilityItem = Nothing
                    ' If no knot is keyed by this cash, the result stays Nothing; there is no
                    ' fallback to interpolation here.
                    If oKnots.TryGetValue(xcash.GetValueOrDefault(), oKnotItem) Then
                        dblVolatility = oKnotItem.Volatility
                    End If

                Else

                    ' Otherwise interpolate
                    If atmcash IsNot Nothing AndAlso TryGetInterpolant(oInterpolant, atmcash) Then

                        ' The spline's x values are the transformed strikes, while the lookup uses
                        ' the untransformed xcash.
                        dblVolatility = alglib.spline1dcalc(oInterpolant, xcash.GetValueOrDefault())

                    End If

                End If

            End If

        Catch ex As Exception
            ' Don't want a failure here to cascade
            Trace.WriteLine(String.Format("VolCalculatorMultiStdDevDTEThru::GetVol Error:{0}", ex.ToString(), "Error"))
        End Try

        Return dblVolatility

    End Function

    ' In this pricing method I use atmCash (who's standard deviation changes with every tick) to translate thru the standard deviation
    ' transformation. I want memoization so we only have to calculate a translation when the underlying future has traveled a 1/2 a strike width or more.
    '
    ' Failing that invalidation requirement, I have to recalculate as the time to expire increases, or there will be drift as the normal
    ' distribution flattens.
    Private Function TryGetInterpolant(ByRef interpolant As alglib.spline1dinterpolant, atmcash As Double?) As Boolean
        ' Fewer than three knots, or a missing atmcash, reference cash or StandardDevTIY, leaves
        ' the result False.
        Dim bReturn = False
        Try
            Dim oKnots = ProfileConfig.Knots
            If oKnots.Count > 2 Then

                If atmcash IsNot Nothing AndAlso ProfileConfig.ReferenceCash IsNot Nothing AndAlso
                   ProfileConfig.StandardDevTIY IsNot Nothing Then

                    ' Used only as part of the cache key below; the transform itself receives
                    ' atmcash.
                    Dim dblFuturesCash = GetFloatedCash(ProfileConfig.ReferenceCash, atmcash)
                    Dim dblTimeInYears = Me.Profile.Model.GetTimeInYears(False)
                    Dim dblThruVolatility = GetCruxVolatility()

                    ' If time is not right, add a knot to vertex curve at (vertex = strike and time to expire = standard deviation list)
                    If dblThruVolatility IsNot Nothing AndAlso
                       dblTimeInYears IsNot Nothing AndAlso Math.Round(dblTimeInYears.GetValueOrDefault(), 8) <> Math.Round(ProfileConfig.StandardDevTIY.GetValueOrDefault(), 8) Then

                        ' Times are compared after rounding to 8 decimals so float noise does not
                        ' trigger an adjustment; the adjusted set replaces only the local oKnots,
                        ' not ProfileConfig.Knots.
                        oKnots = StdDevDTE.GetStandardDeviationTimeChangeKnots(oKnots, ProfileConfig.ReferenceCash,
                                                                                dblThruVolatility, ProfileConfig.StandardDevTIY, dblTimeInYears)

                    End If

                    ' Have to perform the standard deviation translation and strike transform.
                    If moInterpolant Is Nothing OrElse
                       Not dblFuturesCash.GetValueOrDefault().Equals(mdblInterpFuturesCash.GetValueOrDefault()) OrElse
                       Not dblTimeInYears.GetValueOrDefault().Equals(mdblInterpTIY.GetValueOrDefault()) Then

                        ' Unlike the rounded comparison above, this cache check uses exact
                        ' equality on floated cash and time in years.
                        Dim oSortTransposed As New SortedList(Of Double, VolatilityItem)
                        For Each oKnot In oKnots.Values
                            ' FloatRate, when present, is converted to Double? before being
                            ' passed; otherwise Nothing is passed.
                            Dim oKnotItem = New VolatilityItem(StdDevDTE.StandardDeviationStrikeTransformation(oKnot.StrikeCash,
                                                                                            ProfileConfig.ReferenceCash, atmcash, dblThruVolatility, ProfileConfig.StandardDevTIY.Value,
                                                                                            If(ProfileConfig.FloatRate Is Nothing, Nothing, New Double?(Convert.ToDouble(ProfileConfig.FloatRate.GetValueOrDefault())))),
                                                                                            oKnot.Volatility)

                            ' Indexer assignment means two knots that transform to the same strike
                            ' do not throw; the later one replaces the earlier, and SortedList
                            ' keeps strikes ascending for the spline.
                            oSortTransposed(oKnotItem.StrikeCash) = oKnotItem
                        Next

                        ' The cache fields are updated together only on success; if creation
                        ' fails, they keep their old values and the method returns False.
                        If VolCalculatorBase.TryCreateSpline1dInterpolant(ProfileConfig.KnotInterpolationMethod, oSortTransposed, interpolant) Then

                            mdblInterpFuturesCash = dblFuturesCash
                            mdblInterpTIY = dblTimeInYears
                            moInterpolant = interpolant
                            bReturn = True

                        End If
                    ElseIf moInterpolant IsNot Nothing Then
                        ' Do not recalculate
                        interpolant = moInterpolant
                        ' Cache hit: floated cash and time in years match the values stored at the
                        ' last build.
                        bReturn = True
                    End If

                End If

            Else
                ' Too few knots for a spline, so the caller gets no interpolant.
                interpolant = Nothing
                bReturn = False
            End If

        Catch ex As Exception
            ' Don't want a failure here to cascade
            Trace.WriteLine(String.Format("VolCalculatorMultiStdDevDTEThru::TryGetInterpolant Error:{0}", ex.ToString(), "Error"))
        End Try
        ' After an exception, whatever bReturn held at that point is returned.
        Return bReturn
    End Function

    ''' <summary>
    ''' Dropping the spline forces TryGetInterpolant to rebuild on its next call even if the cash
    ''' and time keys still match.
    ''' </summary>
    Protected Friend Overrides Sub OnClearInterpolants()

        ' Clear the standard interpolants.
        moInterpolant = Nothing

    End Sub

    ''' <summary>
    ''' Returns an empty list when GetCruxVolatility gives Nothing or when an exception is traced.
    ''' </summary>
    Protected Friend Overrides Function GetIncrementedKnots(volatilityincrement As Double?) As Collections.Generic.List(Of VolatilityItem)
        Dim oVolatilityItems As New Generic.List(Of VolatilityItem)
        Try

            Dim dblVertexVolatility = GetCruxVolatility()
            If dblVertexVolatility IsNot Nothing Then
                Dim oKnots = Me.ProfileConfig.Knots
                ' Works on the stored, untransformed knots with the reference cash and
                ' StandardDevTIY; atmcash plays no part here.
                oVolatilityItems = StdDevDTE.GetIncrementedKnots(oKnots.Values, volatilityincrement, ProfileConfig.ReferenceCash, dblVertexVolatility, ProfileConfig.StandardDevTIY)
            End If

        Catch ex As Exception
            Trace.WriteLine(String.Format("VolCalculatorMultiStdDevDTEThru::IncrementKnotsVolatility Error:{0}", ex.ToString(), "Error"))
        End Try

        Return oVolatilityItems

    End Function

#End Region ' Private Methods 

#Region " Skew and Curvature "

    ''' <summary>
    ''' atmcash is not used; the knots are tilted around the reference cash, using the smallest
    ''' strike spacing, and written back through SetKnots.
    ''' </summary>
    Public Overrides Sub TiltSkew(skewincrement As Double?, atmcash As Double?)
        Try

            Dim dblMinInterval = GetMinimumStrikeCashInterval()
            If skewincrement IsNot Nothing AndAlso ProfileConfig.ReferenceCash IsNot Nothing AndAlso dblMinInterval IsNot Nothing Then
                Dim oKnots = ProfileConfig.Knots
                Dim oVolatilityItems = GetTiltedKnots(oKnots.Values, skewincrement, dblMinInterval, ProfileConfig.ReferenceCash)
                SetKnots(oVolatilityItems)
            End If

        Catch ex As Exception
            Trace.WriteLine(String.Format("VolCalculatorMultiStdDevDTEThru::TiltSkew Error:{0}", ex.ToString(), "Error"))
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as TiltSkew, but the knots are widened; nothing changes unless an increment, a
    ''' reference cash and a minimum interval are all present.
    ''' </summary>
    Public Overrides Sub WidenSkew(skewincrement As Double?, atmcash As Double?)
        Try

            If skewincrement IsNot Nothing AndAlso ProfileConfig.ReferenceCash IsNot Nothing Then
                Dim dblMinInterval = GetMinimumStrikeCashInterval()
                If dblMinInterval IsNot Nothing Then
                    Dim oKnots = ProfileConfig.Knots
                    Dim oVolatilityItems = GetWidenedKnots(oKnots.Values, skewincrement, dblMinInterval, ProfileConfig.ReferenceCash)
                    SetKnots(oVolatilityItems)
                End If
            End If

        Catch ex As Exception
            Trace.WriteLine(String.Format("VolCalculatorMultiStdDevDTEThru::WidenSkew Error:{0}", ex.ToString(), "Error"))
        End Try
    End Sub

#End Region ' Skew and Curvature

End Class
