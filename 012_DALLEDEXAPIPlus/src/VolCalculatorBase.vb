Imports T4.AlgorithmLib
Imports T4.AlgorithmLib.alglib

''' <summary>
''' Base of the volatility calculators: a curve of volatility against strike cash through the
''' profile's knots. Subclasses build and cache the interpolant (OnGetVolatility,
''' OnClearInterpolants); the base keeps the knots, floats strikes with the underlying
''' (FloatRate) and moves the knots for skew tilting, widening and volatility increments.
''' </summary>
Public MustInherit Class VolCalculatorBase

    Protected moProfile As VolatilityProfileBase

    Protected Sub New()
    End Sub

    Protected Friend Sub New(ByVal profile As VolatilityProfileBase)
        If profile Is Nothing Then
            Throw New Exception("VolCalculatorBase::New Error: Profile can not be nothing.")
        End If
        moProfile = profile
    End Sub

    Public ReadOnly Property Profile As VolatilityProfileBase
        Get
            Return moProfile
        End Get
    End Property

    Public ReadOnly Property ProfileConfig As ProfileConfig
        Get
            Return moProfile.Config
        End Get
    End Property

#Region " Interpolation "

    ''' <summary>The volatility at a (base) strike cash; Nothing when the curve cannot give one.</summary>
    Protected Friend MustOverride Function OnGetVolatility(ByVal xcash As Double?, ByVal atmcash As Double?) As Double?

    ''' <summary>Drops the cached interpolants, so that the next call rebuilds them from the knots.</summary>
    Protected Friend MustOverride Sub OnClearInterpolants()

    ''' <summary>
    ''' The volatility at strike cash xcash. With an at-the-money cash the strike is first moved
    ''' back to the base curve by the profile's float rate; without one the curve is read as it is.
    ''' The result is kept within VolatilityItem's limits.
    ''' </summary>
    Public Function GetVolatility(ByVal xcash As Double?, Optional ByVal atmcash As Double? = Nothing) As Double?
        If xcash Is Nothing Then Return Nothing
        Dim basecash As Double? = xcash
        If atmcash IsNot Nothing AndAlso ProfileConfig.ReferenceCash IsNot Nothing AndAlso ProfileConfig.FloatRate IsNot Nothing Then
            basecash = Vol.GetBaseCash(xcash, ProfileConfig.ReferenceCash, Convert.ToDouble(ProfileConfig.FloatRate.Value), atmcash)
        End If
        Dim dblVol As Double? = OnGetVolatility(basecash, atmcash)
        If dblVol Is Nothing OrElse Double.IsNaN(dblVol.Value) Then Return Nothing
        Return Math.Min(VolatilityItem.MaxVolatility, Math.Max(VolatilityItem.MinVolatility, dblVol.Value))
    End Function

    ''' <summary>The volatility at the crux (the pivot of the smile, else the reference cash).</summary>
    Public Overridable Function GetCruxVolatility() As Double?
        Dim cash As Double? = If(ProfileConfig.CruxCash, ProfileConfig.ReferenceCash)
        If cash Is Nothing Then Return Nothing
        Return GetVolatility(cash, Nothing)
    End Function

    ''' <summary>Where a base strike cash lies when the underlying is at atmcash.</summary>
    Public Function GetFloatedCash(ByVal basecash As Double?, ByVal atmcash As Double?) As Double?
        If atmcash Is Nothing Then Return basecash
        Dim floatrate As Double? = If(ProfileConfig.FloatRate Is Nothing, CType(Nothing, Double?), Convert.ToDouble(ProfileConfig.FloatRate.Value))
        Dim floated As Double? = Vol.GetFloatCash(basecash, ProfileConfig.ReferenceCash, floatrate, atmcash)
        Return If(floated, basecash)
    End Function

    ''' <summary>
    ''' A cubic-type spline through the knots in the given interpolation method (Linear is a
    ''' straight-line join). False with fewer than two knots or when the build fails.
    ''' </summary>
    Public Shared Function TryCreateSpline1dInterpolant(ByVal method As KnotInterpolationMethodType, ByVal knots As SortedList(Of Double, VolatilityItem), ByRef interpolant As spline1dinterpolant) As Boolean
        interpolant = Nothing
        If knots Is Nothing OrElse knots.Count < 2 Then Return False
        Try
            Dim x As Double() = knots.Values.Select(Function(k) k.StrikeCash).ToArray()
            Dim y As Double() = knots.Values.Select(Function(k) k.Volatility).ToArray()
            Select Case method
                Case KnotInterpolationMethodType.Linear
                    alglib.spline1dbuildlinear(x, y, interpolant)
                Case KnotInterpolationMethodType.CatmullRom, KnotInterpolationMethodType.SkewedStrike
                    alglib.spline1dbuildcatmullrom(x, y, interpolant)
                Case KnotInterpolationMethodType.Monotone, KnotInterpolationMethodType.HeightenedStrike
                    alglib.spline1dbuildmonotone(x, y, interpolant)
                Case KnotInterpolationMethodType.QuarticCubic
                    alglib.spline1dbuildakima(x, y, interpolant)
                Case Else
                    alglib.spline1dbuildcubic(x, y, interpolant)
            End Select
            Return interpolant IsNot Nothing
        Catch ex As Exception
            Trace.WriteLine(String.Format("VolCalculatorBase::TryCreateSpline1dInterpolant Error:{0}", ex.ToString()), "Error")
            interpolant = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A least-squares polynomial through the knots with at most maxcurves bends (degree
    ''' maxcurves + 1; a parabola when maxcurves is not set), never of higher degree than the knots
    ''' allow. False with fewer than two knots or when the fit fails.
    ''' </summary>
    Public Shared Function TryCreatePolynomialInterpolant(ByVal maxcurves As Integer, ByVal knots As SortedList(Of Double, VolatilityItem), ByRef interpolant As barycentricinterpolant) As Boolean
        interpolant = Nothing
        If knots Is Nothing OrElse knots.Count < 2 Then Return False
        Try
            Dim x As Double() = knots.Values.Select(Function(k) k.StrikeCash).ToArray()
            Dim y As Double() = knots.Values.Select(Function(k) k.Volatility).ToArray()
            Dim m As Integer = If(maxcurves > 0, maxcurves + 2, 3)
            m = Math.Min(m, x.Length)
            Dim info As Integer
            Dim rep As polynomialfitreport = Nothing
            alglib.polynomialfit(x, y, m, info, interpolant, rep)
            If info <= 0 Then interpolant = Nothing
            Return interpolant IsNot Nothing
        Catch ex As Exception
            Trace.WriteLine(String.Format("VolCalculatorBase::TryCreatePolynomialInterpolant Error:{0}", ex.ToString()), "Error")
            interpolant = Nothing
            Return False
        End Try
    End Function

#End Region

#Region " Knots "

    ''' <summary>Replaces the profile's knots, drops the interpolants and marks the profile for saving.</summary>
    Public Sub SetKnots(ByVal knots As IEnumerable(Of VolatilityItem))
        ProfileConfig.SetKnots(knots)
        OnClearInterpolants()
        moProfile.SetSaveRequired()
    End Sub

    Public Sub ClearKnotsAndInterpolants()
        ProfileConfig.SetKnots(New List(Of VolatilityItem))
        OnClearInterpolants()
    End Sub

    ''' <summary>The stored knots (the base curve).</summary>
    Public Overridable Function GetBaseVolatilities() As SortedList(Of Double, VolatilityItem)
        Dim result As New SortedList(Of Double, VolatilityItem)
        For Each knot In ProfileConfig.Knots.Values
            result(knot.StrikeCash) = New VolatilityItem(knot.StrikeCash, knot.Volatility)
        Next
        Return result
    End Function

    ''' <summary>The base knots moved to where they lie with the underlying at atmcash.</summary>
    Public Overridable Function GetFloatVolatilities(ByVal atmcash As Double?, ByVal basevolatilities As SortedList(Of Double, VolatilityItem)) As SortedList(Of Double, VolatilityItem)
        Dim result As New SortedList(Of Double, VolatilityItem)
        If basevolatilities Is Nothing Then Return result
        For Each knot In basevolatilities.Values
            Dim floated As Double? = GetFloatedCash(knot.StrikeCash, atmcash)
            If floated IsNot Nothing AndAlso IsConvertableFloatKnot(floated) Then
                result(floated.Value) = New VolatilityItem(floated, knot.Volatility)
            End If
        Next
        Return result
    End Function

    ''' <summary>True when a floated knot can be turned back into a base knot under this curve.</summary>
    Protected Friend Overridable Function IsConvertableFloatKnot(ByVal floatedcash As Double?) As Boolean
        Return True
    End Function

    ''' <summary>The smallest distance between neighbouring knots; Nothing with fewer than two.</summary>
    Public Overridable Function GetMinimumStrikeCashInterval() As Double?
        Dim keys As IList(Of Double) = ProfileConfig.Knots.Keys
        Dim result As Double? = Nothing
        For i As Integer = 1 To keys.Count - 1
            Dim d As Double = keys(i) - keys(i - 1)
            If d > 0 AndAlso (result Is Nothing OrElse d < result.Value) Then result = d
        Next
        Return result
    End Function

    ''' <summary>Every knot's volatility raised by volatilityincrement.</summary>
    Protected Friend Overridable Function GetIncrementedKnots(ByVal volatilityincrement As Double?) As List(Of VolatilityItem)
        Dim items As New List(Of VolatilityItem)
        For Each knot In ProfileConfig.Knots.Values
            items.Add(New VolatilityItem(knot.StrikeCash, Math.Round(knot.Volatility + volatilityincrement.GetValueOrDefault(), 4)))
        Next
        Return items
    End Function

    Public Sub IncrementKnotsVolatility(ByVal volatilityincrement As Double?)
        If volatilityincrement Is Nothing Then Return
        SetKnots(GetIncrementedKnots(volatilityincrement))
    End Sub

    ''' <summary>Tilts the smile about the reference cash by skewincrement per minimum strike interval.</summary>
    Public Overridable Sub TiltSkew(ByVal skewincrement As Double?, ByVal atmcash As Double?)
        Dim interval As Double? = GetMinimumStrikeCashInterval()
        If skewincrement Is Nothing OrElse interval Is Nothing OrElse ProfileConfig.ReferenceCash Is Nothing Then Return
        SetKnots(GetTiltedKnots(ProfileConfig.Knots.Values, skewincrement, interval, ProfileConfig.ReferenceCash))
    End Sub

    ''' <summary>Widens the smile about the reference cash by skewincrement per minimum strike interval.</summary>
    Public Overridable Sub WidenSkew(ByVal skewincrement As Double?, ByVal atmcash As Double?)
        Dim interval As Double? = GetMinimumStrikeCashInterval()
        If skewincrement Is Nothing OrElse interval Is Nothing OrElse ProfileConfig.ReferenceCash Is Nothing Then Return
        SetKnots(GetWidenedKnots(ProfileConfig.Knots.Values, skewincrement, interval, ProfileConfig.ReferenceCash))
    End Sub

    ''' <summary>
    ''' Each knot moved by skewincrement per interval of distance from pivotcash: up above the pivot,
    ''' down below it (rounded to 4 places). No change without a pivot, interval or increment.
    ''' </summary>
    Protected Function GetTiltedKnots(ByVal knots As IEnumerable(Of VolatilityItem), ByVal skewincrement As Double?, ByVal interval As Double?, ByVal pivotcash As Double?) As List(Of VolatilityItem)
        Dim items As New List(Of VolatilityItem)
        For Each knot In knots
            If skewincrement Is Nothing OrElse interval Is Nothing OrElse pivotcash Is Nothing OrElse interval.Value = 0 Then
                items.Add(knot)
            Else
                Dim inc As Double = (knot.StrikeCash - pivotcash.Value) / interval.Value * skewincrement.Value
                items.Add(New VolatilityItem(knot.StrikeCash, Convert.ToDouble(Math.Round(CDec(knot.Volatility + inc), 4))))
            End If
        Next
        Return items
    End Function

    ''' <summary>
    ''' Each knot raised by skewincrement per interval of distance from pivotcash, on both sides
    ''' (rounded to 4 places). No change without a pivot, interval or increment.
    ''' </summary>
    Protected Function GetWidenedKnots(ByVal knots As IEnumerable(Of VolatilityItem), ByVal skewincrement As Double?, ByVal interval As Double?, ByVal pivotcash As Double?) As List(Of VolatilityItem)
        Dim items As New List(Of VolatilityItem)
        For Each knot In knots
            If skewincrement Is Nothing OrElse interval Is Nothing OrElse pivotcash Is Nothing OrElse interval.Value = 0 Then
                items.Add(knot)
            Else
                Dim inc As Double = Math.Abs(knot.StrikeCash - pivotcash.Value) / interval.Value * skewincrement.Value
                items.Add(New VolatilityItem(knot.StrikeCash, Convert.ToDouble(Math.Round(CDec(knot.Volatility + inc), 4))))
            End If
        Next
        Return items
    End Function

#End Region

End Class
