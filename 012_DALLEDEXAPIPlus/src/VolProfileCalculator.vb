Imports T4.AlgorithmLib.alglib
Imports System.Math

''' <summary>
''' Creates an empty interpolant using the profile.
''' </summary>
''' <remarks></remarks>
Public Class VolCalculatorEmpty : Inherits VolCalculatorBase
    Public Sub New(profile As VolatilityProfileBase)
        ' The profile is required. It is stored directly rather than passed to the base
        ' constructor.
        If (profile Is Nothing) Then
            Throw New Exception("VolCalculatorBase::New Error: Profile can not be nothing.")
        End If
        moProfile = profile
    End Sub

    ''' <summary>
    ''' Ensures there is no interpolant
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Overrides Sub OnClearInterpolants()
    End Sub

    ''' <summary>
    ''' Returns the minimum volatility.
    ''' </summary>
    ''' <param name="xcash"></param>
    ''' <param name="atmcash"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Friend Overrides Function OnGetVolatility(xcash As Double?, atmcash As Double?) As Double?
        ' The same floor volatility is returned for every strike, because there are no knots.
        Return 0.0001
    End Function

    Public Overrides Function GetBaseVolatilities() As SortedList(Of Double, VolatilityItem)
        Return New SortedList(Of Double, VolatilityItem)
    End Function

    Public Overrides Function GetFloatVolatilities(atmcash As Double?, basevolatilities As SortedList(Of Double, VolatilityItem)) As SortedList(Of Double, VolatilityItem)
        Return New SortedList(Of Double, VolatilityItem)
    End Function

    Public Overrides Function GetMinimumStrikeCashInterval() As Double?
        Return Nothing
    End Function
End Class

''' <summary>
''' Creates a smooth line accross the knots using the Polynomial interpolation method.  
''' </summary>
''' <remarks></remarks>
Public Class VolCalculatorMultiSlopeSmooth : Inherits VolCalculatorBase

    ''' <summary>
    ''' This is the MaxCurves value the cached polynomial was built with. A change forces a
    ''' rebuild.
    ''' </summary>
    Private miInterpolantMaxCurves As Integer? = Nothing
    Private moInterpolant As barycentricinterpolant ' not using .net 4.0 lazy instantiation due to additional state check

    Protected Friend Sub New(profile As VolatilityProfileBase)
        MyBase.New(profile)
    End Sub

    ''' <summary>
    ''' Gets the implied volatility for the strike converted to Strike Cash applying linear extrapolation on both ends.
    ''' </summary>
    ''' <param name="xcash">StrikeCash</param>
    ''' <param name="atmcash"></param>
    ''' <returns></returns>
    ''' <remarks>Called as subroutine in Export:Reset()</remarks>
    Protected Friend Overrides Function OnGetVolatility(xcash As Double?, atmcash As Double?) As Double?
        Dim ldblvol As Double? = Nothing
        Dim xcashmin As Double? = Nothing
        Dim xcashmax As Double? = Nothing
        Dim linterpolant As barycentricinterpolant = Nothing
        Dim iKnotCount As Integer

        Try
            ' Without a usable interpolant or a strike, the result stays Nothing. Errors are
            ' traced and also return Nothing.
            If (xcash Is Nothing OrElse TryGetInterpolant(linterpolant) = False) Then
                Exit Try
            End If

            Dim slist As SortedList(Of Double, VolatilityItem) = ProfileConfig.Knots
            xcashmin = slist.Values(0).StrikeCash
            iKnotCount = ProfileConfig.Knots.Count
            xcashmax = slist.Values(iKnotCount - 1).StrikeCash

            ' Outside the knot range the curve is held flat at the end knot's value. For
            ' example, with knots from 90 to 110, a strike cash of 80 gets the value at 90. If
            ' either end strike cash is Nothing, no clamping is done.
            If (xcashmin Is Nothing OrElse xcashmax Is Nothing) Then
                ldblvol = barycentriccalc(linterpolant, xcash.Value)
            ElseIf (xcash.Value < xcashmin) Then
                ldblvol = barycentriccalc(linterpolant, xcashmin.Value)
            ElseIf (xcash.Value > xcashmax) Then
                ldblvol = barycentriccalc(linterpolant, xcashmax.Value)
            Else
                ' STANDARD CALL
                ldblvol = barycentriccalc(linterpolant, xcash.Value)
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(String.Format("VolCalculatorMultiSlopeSmooth::OnGetVolatility Error:{0}", ex.ToString, "Error"))
        End Try

        Return ldblvol
    End Function

    Private Function TryGetInterpolant(ByRef interpolant As barycentricinterpolant) As Boolean
        Dim lblnInterpolant As Boolean = False
        Try

            Dim slist As SortedList(Of Double, VolatilityItem) = ProfileConfig.Knots
            ' At least three knots are needed. With two or fewer this returns False, even if
            ' an interpolant is cached.
            If (slist.Count > 2) Then
                ' The cache is keyed only on MaxCurves. Knot changes must go through
                ' OnClearInterpolants, or the old curve keeps being used.
                If (moInterpolant IsNot Nothing AndAlso miInterpolantMaxCurves IsNot Nothing AndAlso ProfileConfig.MaxCurves.Equals(miInterpolantMaxCurves.Value)) Then
                    interpolant = moInterpolant
                    lblnInterpolant = True
                ElseIf (ProfileConfig.ReferenceCash.HasValue) Then
                    If (TryCreatePolynomialInterpolant(ProfileConfig.MaxCurves, slist, interpolant)) Then
                        moInterpolant = interpolant
                        ' The MaxCurves value is recorded together with the cached
                        ' interpolant, so a later MaxCurves change is detected.
                        miInterpolantMaxCurves = ProfileConfig.MaxCurves ' store when interpolant is shared, basical caching it in memory
                        lblnInterpolant = True
                    End If
                End If

            Else
                interpolant = Nothing
                lblnInterpolant = False
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(String.Format("VolCalculatorMultiSlopeSmooth::TryGetInterpolant Error:{0}", ex.ToString, "Error"))
        End Try
        Return lblnInterpolant
    End Function

    ''' <summary>
    ''' Ensures there are no private variables saved that should get recalculated.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Overrides Sub OnClearInterpolants()
        moInterpolant = Nothing
    End Sub

    ''' <summary>
    ''' Returns true if when using this interpolant the floated cash will convert to a base knot.
    ''' </summary>
    ''' <param name="floatedcash">The floating strike cash value to test.</param>
    ''' <returns></returns>
    ''' <remarks>Overrides this function to prevent skew management issues with new notches.</remarks>
    Protected Friend Overrides Function IsConvertableFloatKnot(floatedcash As Double?) As Boolean
        Dim lblnFloatCreated As Boolean = False
        Try
            Dim slist As SortedList(Of Double, VolatilityItem) = ProfileConfig.Knots
            ' This is False only for anchor-created knots under polynomial interpolation when
            ' the float lies beyond the first or last knot. A Nothing float compares as
            ' Nothing and falls to True. With no knots, indexing throws and the result stays
            ' False.
            If (ProfileConfig.KnotCreateMethod = KnotCreateMethodType.Anchor AndAlso ProfileConfig.KnotInterpolationMethod = KnotInterpolationMethodType.Polynomial) AndAlso (floatedcash < slist.Keys(0) OrElse floatedcash > slist.Keys(slist.Count - 1)) Then
                lblnFloatCreated = False ' when the floatcash value is outside the smile, the float is sloppy under the polynomial solution.
            Else
                lblnFloatCreated = True
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(String.Format("VolCalculatorMultiSlopeSmooth::IsConvertableFloatKnot Error:{0}", ex.ToString, "Error"))
        End Try
        Return lblnFloatCreated
    End Function

    Public Overrides Sub TiltSkew(skewincrement As Double?, atmcash As Double?)
        Try
            ' Skipped when there is no minimum strike interval, because the tilt is scaled per
            ' interval. The tilt pivots on CruxCash.
            Dim dblstrikeknotinterval As Double? = GetMinimumStrikeCashInterval()
            If dblstrikeknotinterval IsNot Nothing Then
                Dim slist As SortedList(Of Double, VolatilityItem) = ProfileConfig.Knots
                Dim updatedknots As List(Of VolatilityItem) = GetTiltedKnots(slist.Values, skewincrement, dblstrikeknotinterval, ProfileConfig.CruxCash)
                SetKnots(updatedknots)
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(String.Format("VolCalculatorMultiSlopeSmooth::TiltSkew Error:{0}", ex.ToString, "Error"))
        End Try
    End Sub

    Public Overrides Sub WidenSkew(skewincrement As Double?, atmcash As Double?)
        Try
            ' Skipped when there is no minimum strike interval, because the widening is scaled
            ' per interval. It pivots on CruxCash.
            Dim dblstrikeknotinterval As Double? = GetMinimumStrikeCashInterval()
            If dblstrikeknotinterval IsNot Nothing Then
                Dim slist As SortedList(Of Double, VolatilityItem) = ProfileConfig.Knots
                Dim updatedknots As List(Of VolatilityItem) = GetWidenedKnots(slist.Values, skewincrement, dblstrikeknotinterval, ProfileConfig.CruxCash)
                SetKnots(updatedknots)
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(String.Format("VolCalculatorMultiSlopeSmooth::WidenSkew Error:{0}", ex.ToString, "Error"))
        End Try
    End Sub

    Public Overrides Function GetCruxVolatility() As Double?
        Dim ldblcruxvol As Double? = Nothing
        Try
            ' Without a reference cash, the floor volatility 0.0001 is returned instead of
            ' interpolating.
            If ProfileConfig.ReferenceCash Is Nothing Then
                ldblcruxvol = 0.0001
            Else
                ' This will cause a loop reference, therefore, set call to Nothing to get the Interpolated value bypassing the FloatedCash check.
                ldblcruxvol = GetVolatility(ProfileConfig.CruxCash, Nothing)
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(String.Format("VolCalculatorBase::GetCruxVolatility Error:{0}", ex.ToString, "Error"))
        End Try
        Return ldblcruxvol
    End Function

End Class

''' <summary>
''' Interpolates volatility through the knots with an ALGLIB 1-D spline of the profile's
''' interpolation method.
''' </summary>
Public Class VolCalculatorMultiSlopeThru : Inherits VolCalculatorBase

    Private moInterpolant As spline1dinterpolant ' not using .net 4.0 lazy instantiation due to additional state check

    Protected Friend Sub New(profile As VolatilityProfileBase)
        MyBase.New(profile)
    End Sub

    ''' <summary>
    ''' Gets the implied volatility for the strike converted to Strike Cash applying linear extrapolation on both ends.
    ''' </summary>
    ''' <param name="xcash">StrikeCash</param>
    ''' <param name="atmcash"></param>
    ''' <returns></returns>
    ''' <remarks>Called as subroutine in Export:Reset()</remarks>
    Protected Friend Overrides Function OnGetVolatility(xcash As Double?, atmcash As Double?) As Double?
        Dim ldblvol As Double? = Nothing
        Dim linterpolant As spline1dinterpolant = Nothing

        Try
            ' The spline is evaluated directly at the strike, with no clamping to the knot
            ' range.
            If (xcash IsNot Nothing AndAlso TryGetInterpolant(linterpolant)) Then
                ldblvol = spline1dcalc(linterpolant, xcash.Value)
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(String.Format("VolCalculatorMultiSlopeThru::OnGetVolatility Error:{0}", ex.ToString, "Error"))
        End Try
        Return ldblvol
    End Function

    Private Function TryGetInterpolant(ByRef interpolant As spline1dinterpolant) As Boolean
        Dim lblnInterpolant As Boolean = False
        Try

            Dim slist As SortedList(Of Double, VolatilityItem) = ProfileConfig.Knots
            ' At least three knots are needed. With two or fewer this returns False, even if
            ' an interpolant is cached.
            If (slist.Count > 2) Then
                ' The cached spline is reused with no key check. Knot or method changes rely
                ' on OnClearInterpolants to clear it.
                If (moInterpolant IsNot Nothing) Then
                    interpolant = moInterpolant
                    lblnInterpolant = True
                ElseIf (ProfileConfig.ReferenceCash.HasValue) Then
                    Dim lbln As Boolean = TryCreateSpline1dInterpolant(ProfileConfig.KnotInterpolationMethod, slist, interpolant)
                    If (lbln) Then
                        moInterpolant = interpolant
                        lblnInterpolant = True
                    End If
                End If

            Else
                interpolant = Nothing
                lblnInterpolant = False
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(String.Format("VolCalculatorMultiSlopeThru::TryGetInterpolant Error:{0}", ex.ToString, "Error"))
        End Try
        Return lblnInterpolant
    End Function

    ''' <summary>
    ''' Ensures there are no private variables saved that should get recalculated.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Overrides Sub OnClearInterpolants()
        moInterpolant = Nothing
    End Sub

    Public Overrides Sub TiltSkew(skewincrement As Double?, atmcash As Double?)
        Try
            Dim dblstrikeknotinterval As Double? = GetMinimumStrikeCashInterval()
            If dblstrikeknotinterval IsNot Nothing Then
                Dim slist As SortedList(Of Double, VolatilityItem) = ProfileConfig.Knots
                Dim updatedknots As List(Of VolatilityItem) = GetTiltedKnots(slist.Values, skewincrement, dblstrikeknotinterval, ProfileConfig.CruxCash)
                SetKnots(updatedknots)
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(String.Format("VolCalculatorMultiSlopeSmooth::TiltSkew Error:{0}", ex.ToString, "Error"))
        End Try
    End Sub

    Public Overrides Sub WidenSkew(skewincrement As Double?, atmcash As Double?)
        Try
            Dim dblstrikeknotinterval As Double? = GetMinimumStrikeCashInterval()
            If dblstrikeknotinterval IsNot Nothing Then
                Dim slist As SortedList(Of Double, VolatilityItem) = ProfileConfig.Knots
                Dim updatedknots As List(Of VolatilityItem) = GetWidenedKnots(slist.Values, skewincrement, dblstrikeknotinterval, ProfileConfig.CruxCash)
                SetKnots(updatedknots)
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(String.Format("VolCalculatorMultiSlopeSmooth::WidenSkew Error:{0}", ex.ToString, "Error"))
        End Try
    End Sub

    Public Overrides Function GetCruxVolatility() As Double?
        Dim ldblcruxvol As Double? = Nothing
        Try
            ' Without a reference cash, the floor volatility 0.0001 is returned instead of
            ' interpolating.
            If ProfileConfig.ReferenceCash Is Nothing Then
                ldblcruxvol = 0.0001
            Else
                ' This will cause a loop reference, therefore, set call to Nothing to get the Interpolated value bypassing the FloatedCash check.
                ldblcruxvol = GetVolatility(ProfileConfig.CruxCash, Nothing)
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(String.Format("VolCalculatorBase::GetCruxVolatility Error:{0}", ex.ToString, "Error"))
        End Try
        Return ldblcruxvol
    End Function

End Class

''' <summary>
''' Polynomial interpolation over strikes transformed by standard deviation around the reference
''' cash. The knots are rescaled when time to expiry moves away from StandardDevTIY.
''' </summary>
Public Class VolCalculatorMultiStdDevDTESmooth : Inherits VolCalculatorBase

    ''' <summary>
    ''' These hold the inputs the cached interpolant was built from, so the cache can be checked
    ''' for staleness.
    ''' </summary>
    Private mdblInterpFuturesCash As Double? = Nothing
    Private mdblInterpTIY As Double? = Nothing
    Private mdblInterpCashMin As Double? = Nothing
    Private mdblInterpCashMax As Double? = Nothing
    Private miInterpolantMaxCurves As Integer? = Nothing
    Private moInterpolant As barycentricinterpolant ' not using .net 4.0 lazy instantiation due to additional state check

    Protected Friend Sub New(profile As VolatilityProfileBase)
        MyBase.New(profile)
    End Sub

    ''' <summary>
    ''' Gets the implied volatility for the strike converted to Strike Cash applying linear extrapolation on both ends.
    ''' </summary>
    ''' <param name="xcash">StrikeCash</param>
    ''' <param name="atmcash"></param>
    ''' <returns></returns>
    ''' <remarks>Called as subroutine in Export:Reset()</remarks>
    Protected Friend Overrides Function OnGetVolatility(xcash As Double?, atmcash As Double?) As Double?
        Dim ldblvol As Double? = Nothing
        Dim xcashmin As Double? = Nothing
        Dim xcashmax As Double? = Nothing
        Dim linterpolant As barycentricinterpolant = Nothing

        Try
            If xcash Is Nothing Then
                Exit Try
            End If

            Dim dict As SortedList(Of Double, VolatilityItem) = ProfileConfig.Knots
            ' When the strike equals the reference cash exactly, the stored knot volatility is
            ' returned as is, not interpolated. If that strike is not a knot key, the result
            ' stays Nothing, because the interpolant branch below is not tried.
            If (ProfileConfig.ReferenceCash IsNot Nothing AndAlso xcash.Value.Equals(ProfileConfig.ReferenceCash.Value)) Then
                Dim vitem As VolatilityItem = Nothing ' when in base, the option atm is the same as the unadjusted base item so use it because it has a display value
                If (dict.TryGetValue(xcash, vitem)) Then
                    ldblvol = vitem.Volatility
                End If
            ElseIf (TryGetInterpolant(linterpolant, atmcash)) Then
                ' The clamp range comes from the transformed strikes the interpolant was
                ' built on, not from the profile's stored knots.
                xcashmin = mdblInterpCashMin
                xcashmax = mdblInterpCashMax

                ' Outside the knot range the curve is held flat at the end knot's value. For
                ' example, with knots from 90 to 110, a strike cash of 80 gets the value at
                ' 90. If either end strike cash is Nothing, no clamping is done.
                If (xcashmin Is Nothing OrElse xcashmax Is Nothing) Then
                    ldblvol = barycentriccalc(linterpolant, xcash.Value)
                ElseIf (xcash.Value < xcashmin) Then
                    ldblvol = barycentriccalc(linterpolant, xcashmin.Value)
                ElseIf (xcash.Value > xcashmax) Then
                    ldblvol = barycentriccalc(linterpolant, xcashmax.Value)
                Else
                    ' Standard Call
                    ldblvol = barycentriccalc(linterpolant, xcash.Value)
                End If
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(String.Format("VolCalculatorMultiStdDevDTESmooth::GetVol Error:{0}", ex.ToString, "Error"))
        End Try
        Return ldblvol
    End Function

    Private Function TryGetInterpolant(ByRef interpolant As barycentricinterpolant, atmcash As Double?) As Boolean
        Dim lblnInterpolant As Boolean = False
        Try

            Dim slist As SortedList(Of Double, VolatilityItem) = ProfileConfig.Knots
            ' when the vol changes, you always need to update the vol levels for the Multi Std Dev DTE Axis
            If (slist.Count > 2) Then

                ' An atm cash, reference cash and StandardDevTIY are all required. Without any
                ' of them this returns False, even when a cached interpolant exists.
                If (atmcash IsNot Nothing AndAlso ProfileConfig.ReferenceCash IsNot Nothing AndAlso ProfileConfig.StandardDevTIY IsNot Nothing) Then
                    ' create a new interpolant and store it if not or if there are changes.  
                    ' In a Profile, the values are stored as the keys in the shared Definitions.
                    Dim lndblFloatedCash As Double? = GetFloatedCash(ProfileConfig.ReferenceCash, atmcash)
                    ' Time in years comes from the profile's model. It is both a cache key and
                    ' a trigger for rescaling the knots.
                    Dim ldblTIY As Double? = Profile.Model.GetTimeInYears(False)
                    Dim ldblvol As Double? = GetCruxVolatility()
                    ' Times are compared at 8 decimals. When the model's time in years differs
                    ' from StandardDevTIY, the knots are rescaled for the time change before
                    ' transforming. Otherwise they are used as stored.
                    If (ldblvol IsNot Nothing AndAlso ldblTIY IsNot Nothing AndAlso Math.Round(ldblTIY.Value, 8) <> Math.Round(ProfileConfig.StandardDevTIY.GetValueOrDefault, 8)) Then
                        'When DateSpan is changed, the knots save to Profile are the updated Knots.
                        slist = StdDevDTE.GetStandardDeviationTimeChangeKnots(slist, ProfileConfig.ReferenceCash, ldblvol, ProfileConfig.StandardDevTIY, ldblTIY)
                    End If

                    ' Rebuild when the floated cash, MaxCurves or time in years differ from
                    ' the values the cache was built with. Nothing reads as 0 in these
                    ' compares, and Double equality is exact here, unlike the 8-decimal check
                    ' above.
                    If (moInterpolant Is Nothing OrElse lndblFloatedCash.GetValueOrDefault.Equals(mdblInterpFuturesCash.GetValueOrDefault) = False OrElse ProfileConfig.MaxCurves.Equals(miInterpolantMaxCurves.GetValueOrDefault) = False OrElse ldblTIY.GetValueOrDefault.Equals(mdblInterpTIY.GetValueOrDefault) = False) Then
                        Dim dict As New SortedList(Of Double, VolatilityItem)
                        For Each item As VolatilityItem In slist.Values
                            Dim sitem As New VolatilityItem(StdDevDTE.StandardDeviationStrikeTransformation(item.StrikeCash, ProfileConfig.ReferenceCash, atmcash, ldblvol, ProfileConfig.StandardDevTIY.Value, ProfileConfig.FloatRate), item.Volatility)
                            ' Assigning by key means two knots that transform to the same
                            ' strike collapse into one, and the later knot wins. This leaves
                            ' fewer points for the polynomial.
                            dict.Item(sitem.StrikeCash) = sitem
                        Next

                        If (TryCreatePolynomialInterpolant(ProfileConfig.MaxCurves, dict, interpolant)) Then
                            miInterpolantMaxCurves = ProfileConfig.MaxCurves ' store when interpolant is shared, basical caching it in memory
                            mdblInterpFuturesCash = lndblFloatedCash
                            mdblInterpTIY = ldblTIY
                            mdblInterpCashMin = dict.Keys(0)
                            mdblInterpCashMax = dict.Keys(dict.Count - 1)
                            moInterpolant = interpolant
                            lblnInterpolant = True
                        End If
                    Else
                        If (moInterpolant IsNot Nothing) Then
                            interpolant = moInterpolant
                            lblnInterpolant = True
                        End If
                    End If
                End If
            Else
                interpolant = Nothing
                lblnInterpolant = False
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(String.Format("VolCalculatorMultiStdDevDTESmooth::TryGetInterpolant Error:{0}", ex.ToString, "Error"))
        End Try
        Return lblnInterpolant
    End Function

    ''' <summary>
    ''' Ensures there are no private variables saved that should get recalculated.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Overrides Sub OnClearInterpolants()
        moInterpolant = Nothing
    End Sub

    ''' <summary>
    ''' Gets the volatility knots incremented for the StandardDeviationDTE interpolant.
    ''' </summary>
    ''' <param name="volatilityincrement">The increment to offset all the knots.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Friend Overrides Function GetIncrementedKnots(volatilityincrement As Double?) As List(Of VolatilityItem)
        Dim items As New List(Of VolatilityItem)
        Try
            ' Without a crux volatility the result is an empty list. Errors also leave it
            ' empty.
            Dim ldblbasevol As Double? = GetCruxVolatility()
            If ldblbasevol IsNot Nothing Then
                Dim slist As SortedList(Of Double, VolatilityItem) = ProfileConfig.Knots
                items = StdDevDTE.GetIncrementedKnots(slist.Values, volatilityincrement, ProfileConfig.ReferenceCash, ldblbasevol, ProfileConfig.StandardDevTIY)
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(String.Format("VolCalculatorMultiStdDevDTESmooth::IncrementKnotsVolatility Error:{0}", ex.ToString, "Error"))
        End Try
        Return items
    End Function

    ''' <summary>
    ''' Returns true if when using this interpolant the floated cash will convert to a base knot.
    ''' </summary>
    ''' <param name="floatedcash">The floating strike cash value to test.</param>
    ''' <returns></returns>
    ''' <remarks>Overrides this function to prevent skew management issues with new notches.</remarks>
    Protected Friend Overrides Function IsConvertableFloatKnot(floatedcash As Double?) As Boolean
        Dim lblnFloatCreated As Boolean = False
        Try
            Dim slist As SortedList(Of Double, VolatilityItem) = ProfileConfig.Knots
            If (ProfileConfig.KnotCreateMethod = KnotCreateMethodType.Anchor AndAlso ProfileConfig.KnotInterpolationMethod = KnotInterpolationMethodType.Polynomial) AndAlso (floatedcash < slist.Keys(0) OrElse floatedcash > slist.Keys(slist.Count - 1)) Then
                lblnFloatCreated = False ' when the floatcash value is outside the smile, the float is sloppy under the polynomial solution.
            Else
                lblnFloatCreated = True
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(String.Format("VolCalculatorMultiStdDevDTESmooth::IsConvertableFloatKnot Error:{0}", ex.ToString, "Error"))
        End Try
        Return lblnFloatCreated
    End Function

    Public Overrides Sub TiltSkew(skewincrement As Double?, atmcash As Double?)
        Try
            Dim dblstrikeincrement As Double? = GetMinimumStrikeCashInterval()
            Dim slist As SortedList(Of Double, VolatilityItem) = ProfileConfig.Knots

            ' The tilt is skipped silently if the skew increment, atm cash, reference cash or
            ' minimum strike interval is Nothing.
            If (skewincrement IsNot Nothing AndAlso atmcash IsNot Nothing AndAlso ProfileConfig.ReferenceCash IsNot Nothing AndAlso dblstrikeincrement IsNot Nothing) Then
                Dim items As New List(Of VolatilityItem)
                For Each item As VolatilityItem In slist.Values
                    If (item.StrikeCash > ProfileConfig.ReferenceCash) Then
                        ' The tilt is linear around the reference cash, with the same sign
                        ' rule on both sides. With reference 100, interval 5 and skew 0.01,
                        ' strike 110 gains 0.02 and strike 90 loses 0.02. A knot at the
                        ' reference is unchanged.
                        Dim ldblIncrement As Double = ((item.StrikeCash - ProfileConfig.ReferenceCash.Value) / dblstrikeincrement.Value * skewincrement.Value)
                        ' Rounding is done in Decimal to 4 places. Math.Round on Decimal
                        ' rounds midpoints to even by default.
                        items.Add(New VolatilityItem(item.StrikeCash, Convert.ToDouble(Math.Round(CDec(item.Volatility + ldblIncrement), 4))))
                    Else
                        Dim ldblIncrement As Double = ((ProfileConfig.ReferenceCash.Value - item.StrikeCash) / dblstrikeincrement.Value * (skewincrement.Value * -1))
                        items.Add(New VolatilityItem(item.StrikeCash, Convert.ToDouble(Math.Round(CDec(item.Volatility + ldblIncrement), 4))))
                    End If
                Next
                SetKnots(items)
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(String.Format("VolCalculatorMultiStdDevDTESmooth::TiltSkew Error:{0}", ex.ToString, "Error"))
        End Try
    End Sub

    ''' <summary>
    ''' The widening is skipped silently if the skew increment, atm cash, reference cash or
    ''' minimum strike interval is Nothing.
    ''' </summary>
    Public Overrides Sub WidenSkew(skewincrement As Double?, atmcash As Double?)
        Try
            If (skewincrement IsNot Nothing AndAlso atmcash IsNot Nothing) Then
                Dim dblstrikeincrement As Double? = GetMinimumStrikeCashInterval()
                If (ProfileConfig.ReferenceCash IsNot Nothing AndAlso dblstrikeincrement IsNot Nothing) Then
                    Dim items As New List(Of VolatilityItem)
                    Dim slist As SortedList(Of Double, VolatilityItem) = ProfileConfig.Knots
                    For Each item As VolatilityItem In slist.Values
                        If (item.StrikeCash > ProfileConfig.ReferenceCash) Then
                            ' Widening adds the same amount on both sides, scaled by distance
                            ' from the reference. With reference 100, interval 5 and skew
                            ' 0.01, strikes 90 and 110 both gain 0.02.
                            Dim ldblIncrement As Double = ((item.StrikeCash - ProfileConfig.ReferenceCash.Value) / dblstrikeincrement.Value * skewincrement.Value)
                            items.Add(New VolatilityItem(item.StrikeCash, Convert.ToDouble(Math.Round(CDec(item.Volatility + ldblIncrement), 4))))
                        Else
                            Dim ldblIncrement As Double = ((ProfileConfig.ReferenceCash.Value - item.StrikeCash) / dblstrikeincrement.Value * skewincrement.Value)
                            items.Add(New VolatilityItem(item.StrikeCash, Convert.ToDouble(Math.Round(CDec(item.Volatility + ldblIncrement), 4))))
                        End If
                    Next
                    SetKnots(items)
                End If
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(String.Format("VolCalculatorMultiStdDevDTESmooth::WidenSkew Error:{0}", ex.ToString, "Error"))
        End Try
    End Sub
End Class
