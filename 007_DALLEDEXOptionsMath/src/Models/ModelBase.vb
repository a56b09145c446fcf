' Base class for option models that caches model outputs and builds derived measures on top of
' them. A derived class supplies OnGetValue, and every lookup goes through GetValueGroup.
' GetValueGroup finds or creates a ValueGroup for an output type, side, strike and time, and that
' group remembers each OnGetValue result per pair of future cash and volatility. All groups are
' dropped whenever the point cash value differs from the last one seen, or when the shared group
' count passes ClearCacheThres. On this cache sit finite-difference slopes, ratios against values
' at atmstrikecash, straddle sums, skew and slope measures, bisection searches for implied
' volatility, and strike-distance and display helpers.
Option Infer On

Imports System
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports DALLEDEX.OptionsMath.Functions
Imports DALLEDEX.OptionsMath.Util
Imports DALLEDEX.OptionsMath.Econometrics


Namespace Models

    ''' <summary>
    ''' Derived models implement OnGetValue and ModelType, and all other logic is shared here. The
    ''' six group dictionaries and the last point value are per instance, but the group count they
    ''' are checked against is shared by every model.
    ''' </summary>
    Public MustInherit Class ModelBase : Implements IDisposable

        ''' <summary>
        ''' Limit on ValueGroup.InstanceCount. Once more groups than this have been built since the
        ''' last clear, the next GetValueGroup call clears every cache before it looks anything up.
        ''' </summary>
        Private Const ClearCacheThres As Integer = 100000

        ''' <summary>
        ''' A new Guid is made for each model instance when it is constructed.
        ''' </summary>
        Private mId As Guid = Guid.NewGuid

        ''' <summary>
        ''' Rates are stored exactly as passed, each with its ModelRateType. They are converted only
        ''' when GetCCRiskFreeRate or GetCCCostOfCarry is called with a time.
        ''' </summary>
        Private mdblRiskFreeRate As Double
        Private meRFRType As ModelRateType
        Private mdblCostOfCarry As Double
        Private meCoCType As ModelRateType

        ''' <summary>
        ''' These hold the last converted values from before the floor is applied, so they can sit
        ''' below the 0.000000001 that the getters return. Each getter call overwrites its field.
        ''' </summary>
        Private mdblCCCostOfCarry As Double
        Private mdblCCRiskFreeRate As Double

        ''' <summary>
        ''' ReadOnly, yet assignable in a constructor. The parameterless constructor leaves it at
        ''' 365, and the other constructor replaces it with podaysinyear.
        ''' </summary>
        Public ReadOnly DaysInYear As Integer = 365

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Only stores its arguments and does no conversion or validation. A zero or negative
        ''' podaysinyear is kept as given.
        ''' </summary>
        Public Sub New(ByVal dblRFR As Double,
                       ByVal penRFRType As ModelRateType,
                       ByVal dblCOC As Double,
                       ByVal penCOCType As ModelRateType,
                       ByVal podaysinyear As Integer)

            meCoCType = penCOCType
            meRFRType = penRFRType
            mdblRiskFreeRate = dblRFR
            mdblCostOfCarry = dblCOC
            DaysInYear = podaysinyear
        End Sub

        ''' <summary>
        ''' Converts again on every call because the result depends on timeinyears. The Max floor
        ''' means any zero or negative converted rate comes back as 0.000000001, never lower.
        ''' </summary>
        Public Overridable Function GetCCRiskFreeRate(ByVal timeinyears As Double) As Double
            mdblCCRiskFreeRate = ConvertingToCCRate(mdblRiskFreeRate,
                                                    timeinyears,
                                                    meRFRType)
            Return Math.Max(mdblCCRiskFreeRate, 0.000000001)
        End Function

        ''' <summary>
        ''' Same conversion and floor as GetCCRiskFreeRate, applied to the cost of carry and its own
        ''' rate type.
        ''' </summary>
        Public Overridable Function GetCCCostOfCarry(ByVal timeinyears As Double) As Double
            mdblCCCostOfCarry = ConvertingToCCRate(mdblCostOfCarry,
                                                   timeinyears,
                                                   meCoCType)

            Return Math.Max(mdblCCCostOfCarry, 0.000000001)
        End Function

        ''' <summary>
        ''' Does the model's own calculation for one set of inputs. ValueGroup.GetValue calls it
        ''' only when all inputs are present and the side is Call or Put, so an override can read
        ''' .Value on each. tickvalue receives the group's Decimal point cash value converted to
        ''' Double. The first result for an input set is reused, so later changes to model state go
        ''' unseen until the cache is cleared.
        ''' </summary>
        Friend MustOverride Function OnGetValue(ByVal modeloutput As ModelOutputType,
                                                ByVal callput As CallPutType,
                                                ByVal futurecash As Double?,
                                                ByVal strikecash As Double?,
                                                ByVal volatility As Double?,
                                                ByVal timeinyears As Double?,
                                                ByVal tickvalue As Double?) As Double?

        Public MustOverride ReadOnly Property ModelType() As ModelType

        Public Overridable Property NumericalAnalytical As NumericalAnalytical

        ''' <summary>
        ''' Holds the fixed part of a lookup: output type, side, strike, time and point cash value.
        ''' It memoizes the parent's OnGetValue for each future cash and volatility pair.
        ''' GetValueGroup shares these groups through its dictionaries, except Undefined, which gets
        ''' a fresh group on every call.
        ''' </summary>
        Public Class ValueGroup

            ''' <summary>
            ''' Model whose OnGetValue fills this group's cache.
            ''' </summary>
            Private ReadOnly Parent As ModelBase

            Public ReadOnly ModelOutput As ModelOutputType
            Public ReadOnly CallPut As CallPutType
            Public ReadOnly StrikeCash As Double?
            Public ReadOnly TimeInYears As Double?
            ''' <summary>
            ''' Point cash value this group was built for. GetValueGroup clears all groups when the
            ''' point value changes, so a stored group is never handed out for a different one.
            ''' </summary>
            Public ReadOnly CashValue As Decimal?

            ''' <summary>
            ''' Keys are the exact Double values, so 100 and 100.0000001 are separate entries.
            ''' ConcurrentDictionary.GetOrAdd can run the factory more than once when threads race
            ''' for one key, but only one result is stored and returned.
            ''' </summary>
            Private ReadOnly moDic As New ConcurrentDictionary(Of (futurecash As Double, volatility As Double), Double?)()

            ''' <summary>
            ''' Shared by every ValueGroup of every model. It goes up in the constructor and back to
            ''' 0 in any model's ClearCache, and GetValueGroup compares it with ClearCacheThres.
            ''' </summary>
            Friend Shared InstanceCount As Integer = 0

            Friend Sub New(ByVal parent As ModelBase,
                           ByVal modeloutput As ModelOutputType,
                           ByVal callput As CallPutType,
                           ByVal strikecash As Double?,
                           ByVal timeinyears As Double?,
                           ByVal pointcashvalue As Decimal?)

                ' Counted on construction, so uncached Undefined groups and groups discarded by a
                ' GetOrAdd race also count toward the threshold.
                InstanceCount += 1

                Me.Parent = parent
                Me.ModelOutput = modeloutput
                Me.CallPut = callput
                Me.StrikeCash = strikecash
                Me.TimeInYears = timeinyears
                CashValue = pointcashvalue
            End Sub

            ''' <summary>
            ''' Returns Nothing when any input is missing or the side is Undefined, apart from the
            ''' near-expiry shortcut below.
            ''' </summary>
            Public Function GetValue(ByVal futurecash As Double?,
                                     ByVal volatility As Double?) As Double?

                ' At or below 0.0000001 years, every output except p is settled here without
                ' calling the model, and p still goes to OnGetValue. A Nothing time makes this
                ' test Nothing, which If treats as False, so execution reaches the null check and
                ' returns Nothing.
                If (TimeInYears <= 0.0000001) AndAlso
                   (ModelOutput <> ModelOutputType.p) Then

                    ' Example with strike 100: a call at future 100 gives 1, a put at 100 gives
                    ' -1, and a put at 101 falls through to 0. A Nothing future makes both
                    ' comparisons fail, which also gives 0.
                    If ModelOutput = ModelOutputType.d Then

                        If (CallPut = CallPutType.Call) AndAlso
                           (futurecash >= StrikeCash) Then

                            Return 1
                        ElseIf (CallPut = CallPutType.Put) AndAlso
                           (futurecash <= StrikeCash) Then

                            Return -1
                        End If
                    End If
                    ' Every other output, and d outside those ranges, is 0 at expiry.
                    Return 0
                End If

                ' All six inputs must be present and the side must be Call or Put, so OnGetValue
                ' never sees Nothing.
                If (volatility IsNot Nothing) AndAlso
                   (futurecash IsNot Nothing) AndAlso
                   (CallPut <> CallPutType.Undefined) AndAlso
                   (StrikeCash IsNot Nothing) AndAlso
                   (TimeInYears IsNot Nothing) AndAlso
                   (CashValue IsNot Nothing) Then

                    ' Only future cash and volatility go into the key, because the group already
                    ' fixes everything else.
                    Dim key As (futurecash As Double, volatility As Double)
                    key.futurecash = futurecash.Value
                    key.volatility = volatility.Value

                    ' The factory passes the outer futurecash and volatility rather than k, but
                    ' they hold the same values as the key. The result can itself be Nothing, and
                    ' that Nothing is cached too.
                    Return moDic.GetOrAdd(key,
                        Function(k)
                            Return Parent.OnGetValue(ModelOutput,
                                                     CallPut,
                                                     futurecash,
                                                     StrikeCash,
                                                     volatility,
                                                     TimeInYears,
                                                     CashValue)
                        End Function)
                Else
                    Return Nothing
                End If
            End Function

        End Class

        ''' <summary>
        ''' Groups for the p output, split by side and keyed by strike and time. Every side other
        ''' than Call lands in the put dictionary, and Undefined never gets this far.
        ''' </summary>
        Private moCallpValueGroups As ConcurrentDictionary(Of (strikecash As Double?, timeinyears As Double?), ValueGroup) =
                                             New ConcurrentDictionary(Of (strikecash As Double?, timeinyears As Double?), ValueGroup)()

        Private moPutpValueGroups As ConcurrentDictionary(Of (strikecash As Double?, timeinyears As Double?), ValueGroup) =
                                            New ConcurrentDictionary(Of (strikecash As Double?, timeinyears As Double?), ValueGroup)()

        ''' <summary>
        ''' Groups for the d output, keyed the same way as the p groups.
        ''' </summary>
        Private moCalldValueGroups As ConcurrentDictionary(Of (strikecash As Double?, timeinyears As Double?), ValueGroup) =
                                                 New ConcurrentDictionary(Of (strikecash As Double?, timeinyears As Double?), ValueGroup)()

        Private moPutdValueGroups As ConcurrentDictionary(Of (strikecash As Double?, timeinyears As Double?), ValueGroup) =
                                                New ConcurrentDictionary(Of (strikecash As Double?, timeinyears As Double?), ValueGroup)()


        ''' <summary>
        ''' Every other output type. The output type is part of the key, so v, t and g groups for
        ''' the same strike and time stay apart.
        ''' </summary>
        Private moCallValueGroups As ConcurrentDictionary(Of (modeloutput As ModelOutputType, strikecash As Double?, timeinyears As Double?), ValueGroup) =
                                             New ConcurrentDictionary(Of (modeloutput As ModelOutputType, strikecash As Double?, timeinyears As Double?), ValueGroup)()

        Private moPutValueGroups As ConcurrentDictionary(Of (modeloutput As ModelOutputType, strikecash As Double?, timeinyears As Double?), ValueGroup) =
                                            New ConcurrentDictionary(Of (modeloutput As ModelOutputType, strikecash As Double?, timeinyears As Double?), ValueGroup)()

        ''' <summary>
        ''' Point cash value of the last GetValueGroup call. It starts as Nothing, so the first call
        ''' that carries a value triggers a clear of the still-empty caches.
        ''' </summary>
        Private mdecLastPointValue As Decimal? =
                                     Nothing

        ''' <summary>
        ''' Entry point for every cached value; it returns the shared group for its inputs and
        ''' creates it on first use. A stored group's fields always match the request. The
        ''' dictionary and key fix output type, side, strike and time, and the clear check below
        ''' fixes the point value.
        ''' </summary>
        Public Function GetValueGroup(ByVal modeloutput As ModelOutputType,
                                      ByVal callput As CallPutType,
                                      ByVal strikecash As Double?,
                                      ByVal timeinyears As Double?,
                                      ByVal pointcashvalue As Decimal?) As ValueGroup

            ' Nullable Equals treats two Nothing values as equal, so a run of calls without a
            ' point value never clears. Example: point values 10, 10, 25 clear on the first and
            ' third calls. Alternating between two values clears on every switch.
            If (mdecLastPointValue.Equals(pointcashvalue) = False) OrElse
                (ValueGroup.InstanceCount > ClearCacheThres) Then

                ' The point value is recorded before clearing, so groups made after the clear
                ' belong to the new value.
                mdecLastPointValue = pointcashvalue
                ClearCache()
            End If

            ' Undefined gets a group of its own that is not cached, so it never takes the place of
            ' a put group.
            If callput = CallPutType.Undefined Then
                ' This group is not cached. For the p output its GetValue always returns Nothing,
                ' and other outputs return Nothing except through the near-expiry shortcut.
                Return New ValueGroup(Me, modeloutput, callput, strikecash, timeinyears, pointcashvalue)
            End If

            Select Case modeloutput
                Case ModelOutputType.p
                    ' The key is a tuple of nullable strike and time, so Nothing is a valid part
                    ' of it. Groups stored under such a key return Nothing from GetValue.
                    Dim key = (strikecash, timeinyears)
                    ' Anything other than Call is stored in the put dictionaries.
                    If callput = CallPutType.Call Then
                        Return moCallpValueGroups.GetOrAdd(key,
                            Function(k)
                                Return New ValueGroup(Me, modeloutput, callput, strikecash, timeinyears, pointcashvalue)
                            End Function)
                    Else
                        Return moPutpValueGroups.GetOrAdd(key,
                            Function(k)
                                Return New ValueGroup(Me, modeloutput, callput, strikecash, timeinyears, pointcashvalue)
                            End Function)
                    End If

                Case ModelOutputType.d
                    Dim key = (strikecash, timeinyears)
                    If callput = CallPutType.Call Then
                        Return moCalldValueGroups.GetOrAdd(key,
                            Function(k)
                                Return New ValueGroup(Me, modeloutput, callput, strikecash, timeinyears, pointcashvalue)
                            End Function)
                    Else
                        Return moPutdValueGroups.GetOrAdd(key,
                            Function(k)
                                Return New ValueGroup(Me, modeloutput, callput, strikecash, timeinyears, pointcashvalue)
                            End Function)
                    End If

                Case Else
                    ' The output type joins the key here because one pair of dictionaries serves
                    ' all remaining outputs.
                    Dim key = (modeloutput, strikecash, timeinyears)
                    If callput = CallPutType.Call Then
                        Return moCallValueGroups.GetOrAdd(key,
                            Function(k)
                                Return New ValueGroup(Me, modeloutput, callput, strikecash, timeinyears, pointcashvalue)
                            End Function)
                    Else
                        Return moPutValueGroups.GetOrAdd(key,
                            Function(k)
                                Return New ValueGroup(Me, modeloutput, callput, strikecash, timeinyears, pointcashvalue)
                            End Function)
                    End If

            End Select
        End Function

        ''' <summary>
        ''' One-shot lookup that finds or creates the group, then reads the value for this future
        ''' cash and volatility from it.
        ''' </summary>
        Public Function GetValue(ByVal modeloutput As ModelOutputType,
                                 ByVal callput As CallPutType,
                                 ByVal futurecash As Double?,
                                 ByVal strikecash As Double?,
                                 ByVal volatility As Double?,
                                 ByVal timeinyears As Double?,
                                 ByVal pointcashvalue As Decimal?) As Double?

            Return GetValueGroup(modeloutput,
                                 callput,
                                 strikecash,
                                 timeinyears,
                                 pointcashvalue).GetValue(
                                     futurecash,
                                     volatility)

        End Function

        ''' <summary>
        ''' Drops every group of this model and resets the count shared by all groups. Groups
        ''' already handed out keep their own cached values for as long as callers hold them.
        ''' </summary>
        Protected Sub ClearCache()
            ValueGroup.InstanceCount = 0
            moCallpValueGroups.Clear()
            moPutpValueGroups.Clear()
            moCalldValueGroups.Clear()
            moPutdValueGroups.Clear()
            moCallValueGroups.Clear()
            moPutValueGroups.Clear()
            Trace.WriteLine("ModelBase::Cache cleared")
        End Sub

        ''' <summary>
        ''' Slope of the p output between two points, each with its own future cash and volatility,
        ''' read from one cached group. Errors are logged and leave the result as Nothing.
        ''' </summary>
        Public Function GetIterativeDelta(ByVal callput As CallPutType,
                                          ByVal strikecash As Double?,
                                          ByVal timeinyears As Double?,
                                          ByVal pointcashvalue As Decimal?,
                                          ByVal lowvolatility As Double?,
                                          ByVal highvolatility As Double?,
                                          ByVal lowfuturecash As Double?,
                                          ByVal highfuturecash As Double?) As Double?

            GetIterativeDelta = Nothing

            Try
                Dim valuegroup = GetValueGroup(ModelOutputType.p,
                                               callput,
                                               strikecash,
                                               timeinyears,
                                               pointcashvalue)

                ' Both values are read before the expiry check, so OnGetValue runs for p even at
                ' expiry.
                Dim highvalue = valuegroup.GetValue(highfuturecash,
                                            highvolatility)
                Dim lowvalue = valuegroup.GetValue(lowfuturecash,
                                            lowvolatility)
                ' Reading .Value on a missing end throws. The Catch logs that, and the result
                ' stays Nothing.
                Dim deltafuturecash As Double? = Abs(highfuturecash.Value - lowfuturecash.Value)

                ' The midpoint is used only by the near-expiry step below.
                Dim midfuturecash As Double? = Nothing
                If (highfuturecash IsNot Nothing) AndAlso
                   (lowfuturecash IsNot Nothing) Then

                    Dim temp = highfuturecash + lowfuturecash
                    midfuturecash = temp / 2
                End If

                ' Near expiry the slope gives way to a step: 1 for a call whose midpoint is at or
                ' above the strike, -1 for a put at or below it, otherwise 0. Example: low 98,
                ' high 104 and strike 100 give midpoint 101, so a call gets 1 and a put gets 0.
                If (timeinyears IsNot Nothing) AndAlso
                   (timeinyears <= 0.0000001) Then
                    If (midfuturecash IsNot Nothing) AndAlso
                       (timeinyears IsNot Nothing) Then

                        GetIterativeDelta = 0
                        If ((callput = CallPutType.Call) AndAlso (midfuturecash >= strikecash)) OrElse
                           ((callput = CallPutType.Put) AndAlso (midfuturecash <= strikecash)) Then

                            If callput = CallPutType.Put Then
                                GetIterativeDelta = -1
                            Else
                                GetIterativeDelta = 1
                            End If
                        End If
                        Exit Function
                    End If
                End If

                ' Example: high future 101 gives 3.2 and low 99 gives 2.2, so the result is (3.2 -
                ' 2.2) / 2 = 0.5. Zero spacing or a missing value leaves Nothing.
                If (highvalue IsNot Nothing) AndAlso
                   (lowvalue IsNot Nothing) AndAlso
                   (deltafuturecash IsNot Nothing) AndAlso
                   (deltafuturecash <> 0) Then

                    GetIterativeDelta = (highvalue - lowvalue) / deltafuturecash
                End If

            Catch ex As Exception
                Trace.WriteLine($"ModelBase::GetIterativeDelta Error:  {ex.ToString}")
            End Try

        End Function

        ''' <summary>
        ''' Change between two finite-difference slopes of the p output, one on each side of
        ''' futurecash, scaled by the point cash value. Errors are logged and return Nothing.
        ''' </summary>
        Public Function GetIterativeGamma(ByVal callput As CallPutType,
                                          ByVal futurecash As Double?,
                                          ByVal strikecash As Double?,
                                          ByVal strikevolatility As Double?,
                                          ByVal timeinyears As Double?,
                                          ByVal pointcashvalue As Decimal?,
                                          ByVal lowvolatility As Double?,
                                          ByVal highvolatility As Double?,
                                          ByVal lowfuturecash As Double?,
                                          ByVal highfuturecash As Double?) As Double?

            GetIterativeGamma = Nothing

            Try

                Dim VG = GetValueGroup(ModelOutputType.p,
                                       callput,
                                       strikecash,
                                       timeinyears,
                                       pointcashvalue)

                ' Four points are read. One is the high end. Another is halfway between the high
                ' end and futurecash, with volatility halfway between highvolatility and
                ' strikevolatility. The low side gets the same two.
                Dim higher_value = VG.GetValue(highfuturecash,
                                               highvolatility)

                Dim high_value = VG.GetValue((highfuturecash + futurecash) / 2,
                                             (highvolatility + strikevolatility) / 2)
                Dim low_value = VG.GetValue(lowfuturecash,
                                            lowvolatility)

                Dim lower_value = VG.GetValue((lowfuturecash + futurecash) / 2,
                                              (lowvolatility + strikevolatility) / 2)

                ' Half the distance from futurecash to the high end. Both slopes divide by it, so
                ' the low-side slope matches its own spacing only when lowfuturecash lies as far
                ' below futurecash as highfuturecash lies above.
                Dim futurecashdelta As Double? = (Abs(highfuturecash.Value - futurecash.Value) / 2)

                If (timeinyears IsNot Nothing) AndAlso
                           (timeinyears <= 0.0000001) Then

                    ' Any time at or below 0.0000001 gives 0, even when some of the four values
                    ' are missing.
                    GetIterativeGamma = 0

                ElseIf futurecashdelta <> 0 Then

                    Dim highdelta As Double? = Nothing
                    Dim lowdelta As Double? = Nothing

                    If (higher_value IsNot Nothing) AndAlso
                       (high_value IsNot Nothing) AndAlso
                       (low_value IsNot Nothing) AndAlso
                       (lower_value IsNot Nothing) AndAlso
                       (futurecashdelta IsNot Nothing) Then

                        'Calculate the delta graph slopes.
                        If (futurecashdelta IsNot Nothing) AndAlso
                           (futurecashdelta <> 0) Then

                            highdelta = (higher_value - high_value) / futurecashdelta
                            lowdelta = (lower_value - low_value) / futurecashdelta

                        End If
                    End If

                    ' A Nothing point value makes the <> 0 test Nothing, which fails and leaves
                    ' the result as Nothing.
                    If (highdelta IsNot Nothing) AndAlso
                       (lowdelta IsNot Nothing) AndAlso
                       (pointcashvalue <> 0) Then

                        Dim deltadifference = highdelta - lowdelta

                        Dim deltarange As Double? = Nothing
                        Dim futurecashrange As Double? = Nothing

                        ' The net result is deltadifference * pointcashvalue / (3 *
                        ' futurecashdelta). Example: future 100 and high 102 give futurecashdelta
                        ' 1. Values 4.0, 3.4, 2.0 and 1.5 give slopes 0.6 and 0.5, a difference of
                        ' 0.1. With point value 50, betaopcash is 0.06 and the result is about
                        ' 1.667.
                        deltarange = 3 * futurecashdelta
                        futurecashrange = CType(pointcashvalue, Double?)

                        'Divine the ranges into each other.
                        Dim betaopcash As Double? = Nothing
                        betaopcash = deltarange / futurecashrange

                        'Take the difference between the two deltas and divide it by the divined
                        'ranges above. Return the point/deltaoption cash.
                        GetIterativeGamma = deltadifference / betaopcash

                    End If

                End If

            Catch ex As Exception
                Trace.WriteLine($"ModelBase::GetIterativeGamma Error:  {ex.ToString}")
            End Try

        End Function

        ''' <summary>
        ''' Ratio of the v output at strikecash to the v output at atmstrikecash. Each is read with
        ''' the side that GetCallPutFromATMStrike returns for its strike. The result is 0 near
        ''' expiry and Nothing when either value is missing.
        ''' </summary>
        Public Function GetOEV(ByVal futurecash As Double?,
                               ByVal strikecash As Double?,
                               ByVal volatility As Double?,
                               ByVal atmstrikecash As Double?,
                               ByVal atmvolatility As Double?,
                               ByVal timeinyears As Double?,
                               ByVal pointcashvalue As Decimal?) As Double?

            GetOEV = Nothing

            If (timeinyears IsNot Nothing) AndAlso
               (timeinyears <= 0.0000001) Then

                GetOEV = 0
            Else

                Dim atmvega_fcash As Double? = Nothing
                Dim vega_fcash As Double? = Nothing

                atmvega_fcash = GetValue(ModelOutputType.v,
                                         GetCallPutFromATMStrike(futurecash, atmstrikecash),
                                         futurecash,
                                         atmstrikecash,
                                         atmvolatility,
                                         timeinyears,
                                         pointcashvalue)
                vega_fcash = GetValue(ModelOutputType.v,
                                      GetCallPutFromATMStrike(futurecash, strikecash),
                                      futurecash,
                                      strikecash,
                                      volatility,
                                      timeinyears,
                                      pointcashvalue)

                If (atmvega_fcash IsNot Nothing) AndAlso
                   (vega_fcash IsNot Nothing) Then

                    ' A zero or negative atm value is replaced by 0.00001 in the denominator.
                    ' Example: 0.2 over 0.4 gives 0.5.
                    GetOEV = vega_fcash.Value / Max(atmvega_fcash.Value, 0.00001)
                End If
            End If
        End Function

        ''' <summary>
        ''' Ratio of the t output at strikecash to the t output at atmstrikecash, with the same side
        ''' selection and expiry rule as GetOEV.
        ''' </summary>
        Public Function GetOET(ByVal futurecash As Double?,
                               ByVal strikecash As Double?,
                               ByVal volatility As Double?,
                               ByVal atmstrikecash As Double?,
                               ByVal atmvolatility As Double?,
                               ByVal timeinyears As Double?,
                               ByVal pointcashvalue As Decimal?) As Double?

            GetOET = Nothing

            If (timeinyears IsNot Nothing) AndAlso
               (timeinyears <= 0.0000001) Then

                GetOET = 0
            Else
                Dim atmtheta_fcash As Double? = Nothing
                Dim theta_fcash As Double? = Nothing

                atmtheta_fcash = GetValue(ModelOutputType.t,
                                          GetCallPutFromATMStrike(futurecash, atmstrikecash),
                                          futurecash,
                                          atmstrikecash,
                                          atmvolatility,
                                          timeinyears,
                                          pointcashvalue)
                theta_fcash = GetValue(ModelOutputType.t,
                                       GetCallPutFromATMStrike(futurecash, strikecash),
                                       futurecash,
                                       strikecash,
                                       volatility,
                                       timeinyears,
                                       pointcashvalue)

                If (atmtheta_fcash IsNot Nothing) AndAlso
                   (theta_fcash IsNot Nothing) Then

                    ' Min with -1 keeps the denominator at -1 or below, so a small atm value
                    ' cannot push it toward zero. Example: -0.5 over -2 gives 0.25, while -0.5
                    ' over -0.3 divides by -1 and gives 0.5.
                    GetOET = theta_fcash.Value / Min(atmtheta_fcash.Value, -1)
                End If
            End If
        End Function


        ''' <summary>
        ''' Same as GetOEV but with the g output, including the 0.00001 floor on the atm value.
        ''' </summary>
        Public Function GetOEG(ByVal futurecash As Double?,
                               ByVal strikecash As Double?,
                               ByVal volatility As Double?,
                               ByVal atmstrikecash As Double?,
                               ByVal atmvolatility As Double?,
                               ByVal timeinyears As Double?,
                               ByVal pointcashvalue As Decimal?) As Double?

            GetOEG = Nothing

            If (timeinyears IsNot Nothing) AndAlso
               (timeinyears <= 0.0000001) Then

                GetOEG = 0
            Else
                Dim atmgamma_fcash As Double? = Nothing
                Dim gamma_fcash As Double? = Nothing

                atmgamma_fcash = GetValue(ModelOutputType.g,
                                          GetCallPutFromATMStrike(futurecash, atmstrikecash),
                                          futurecash,
                                          atmstrikecash,
                                          atmvolatility,
                                          timeinyears,
                                          pointcashvalue)

                gamma_fcash = GetValue(ModelOutputType.g,
                                       GetCallPutFromATMStrike(futurecash, strikecash),
                                       futurecash,
                                       strikecash,
                                       volatility,
                                       timeinyears,
                                       pointcashvalue)

                If (atmgamma_fcash IsNot Nothing) AndAlso
                   (gamma_fcash IsNot Nothing) Then

                    GetOEG = gamma_fcash.Value / Max(atmgamma_fcash.Value, 0.00001)
                End If
            End If
        End Function

        ''' <summary>
        ''' Variant that takes both g values from GetIterativeGamma. The atm call passes
        ''' atmvolatility and its own low and high volatilities. Both calls share lowfuturecash and
        ''' highfuturecash, so both gammas use the same future-cash spacing.
        ''' </summary>
        Public Function GetOEG(ByVal futurecash As Double?,
                               ByVal strikecash As Double?,
                               ByVal volatility As Double?,
                               ByVal atmstrikecash As Double?,
                               ByVal atmvolatility As Double?,
                               ByVal timeinyears As Double?,
                               ByVal pointcashvalue As Decimal?,
                               ByVal lowvolatility As Double?,
                               ByVal highvolatility As Double?,
                               ByVal lowfuturecash As Double?,
                               ByVal highfuturecash As Double?,
                               ByVal atmlowvolatility As Double?,
                               ByVal atmhighvolatility As Double?) As Double?

            GetOEG = Nothing

            If (timeinyears IsNot Nothing) AndAlso
               (timeinyears <= 0.0000001) Then

                GetOEG = 0
            Else

                Dim atmiteratedgamma_fcash As Double? = Nothing
                Dim iteratedgamma_fcash As Double? = Nothing

                ' GetIterativeGamma logs its own errors and returns Nothing, and a Nothing from
                ' either call leaves this result as Nothing.
                atmiteratedgamma_fcash = GetIterativeGamma(GetCallPutFromATMStrike(futurecash, atmstrikecash),
                                                           futurecash,
                                                           atmstrikecash,
                                                           atmvolatility,
                                                           timeinyears,
                                                           pointcashvalue,
                                                           atmlowvolatility,
                                                           atmhighvolatility,
                                                           lowfuturecash,
                                                           highfuturecash)


                iteratedgamma_fcash = GetIterativeGamma(GetCallPutFromATMStrike(futurecash, strikecash),
                                                        futurecash,
                                                        strikecash,
                                                        volatility,
                                                        timeinyears,
                                                        pointcashvalue,
                                                        lowvolatility,
                                                        highvolatility,
                                                        lowfuturecash,
                                                        highfuturecash)


                If (atmiteratedgamma_fcash IsNot Nothing) AndAlso
                   (iteratedgamma_fcash IsNot Nothing) Then

                    GetOEG = iteratedgamma_fcash.Value / Max(atmiteratedgamma_fcash.Value, 0.00001)
                End If
            End If
        End Function

        ''' <summary>
        ''' Sum of the call and put p outputs at one strike, taken from two separate cached groups.
        ''' Nothing when either side is missing. The straddle overload of GetImpliedVolatility
        ''' searches on this sum.
        ''' </summary>
        Public Function GetStraddleCash(ByVal futurecash As Double?,
                                        ByVal strikecash As Double?,
                                        ByVal volatility As Double?,
                                        ByVal timeinyears As Double?,
                                        ByVal pointcashvalue As Decimal?) As Double?

            GetStraddleCash = Nothing

            Dim call_value As Double? = Nothing
            Dim put_value As Double? = Nothing

            call_value = GetValue(ModelOutputType.p,
                                  CallPutType.Call,
                                  futurecash,
                                  strikecash,
                                  volatility,
                                  timeinyears,
                                  pointcashvalue)

            put_value = GetValue(ModelOutputType.p,
                                 CallPutType.Put,
                                 futurecash,
                                 strikecash,
                                 volatility,
                                 timeinyears,
                                 pointcashvalue)

            If (call_value IsNot Nothing) AndAlso
               (put_value IsNot Nothing) Then

                GetStraddleCash = call_value.Value + put_value.Value
            End If
        End Function

        ''' <summary>
        ''' Scales the v output at the strike by the gap between atmvolatility and strikevolatility,
        ''' times 100. It returns Nothing unless that v output is at least 0.01.
        ''' </summary>
        Public Function GetSlopePremium(ByVal strikecash As Double?,
                                        ByVal strikevolatility As Double?,
                                        ByVal futurecash As Double?,
                                        ByVal atmvolatility As Double?,
                                        ByVal timeinyears As Double?,
                                        ByVal pointcashvalue As Decimal?) As Double?

            Dim vega_strikecash As Double? = Nothing
            GetSlopePremium = Nothing

            vega_strikecash = GetValue(ModelOutputType.v,
                                       GetCallPutFromATMStrike(futurecash, strikecash),
                                       futurecash,
                                       strikecash,
                                       strikevolatility,
                                       timeinyears,
                                       pointcashvalue)

            If (vega_strikecash IsNot Nothing) AndAlso
               (vega_strikecash >= 0.01) Then

                Dim pointvalue As Double? = Nothing
                Dim slopevalue As Double? = Nothing

                'Calculate the slope value and the point value of each
                'vega that would be impacted by this option.
                slopevalue = (atmvolatility - strikevolatility) * vega_strikecash
                pointvalue = slopevalue * 100

                GetSlopePremium = pointvalue

            End If
        End Function

        ''' <summary>
        ''' Change in one output when volatility is shifted by how far the strike is from
        ''' floatedbasecash, counted in strikecashinterval steps. It returns 0, never Nothing,
        ''' whenever it cannot compute.
        ''' </summary>
        Public Function GetSkewRiskForUpsideDownside(ByVal skewrisktype As SkewRiskType,
                                                     ByVal futurecash As Double?,
                                                     ByVal callput As CallPutType,
                                                     ByVal strikecash As Double?,
                                                     ByVal volatility As Double?,
                                                     ByVal timeinyears As Double?,
                                                     ByVal pointcashvalue As Decimal?,
                                                     ByVal strikecashinterval As Double?,
                                                     ByVal sloperiskincrement As Double?,
                                                     ByVal floatedbasecash As Double?) As Double
            Dim skewriskforupdown As Double = 0

            Dim optionoutputtype As ModelOutputType
            Dim backupvolatility As Double? = Nothing
            Dim valuegroup As ValueGroup
            Dim currentvalue As Double?
            Dim oppositevalue As Double?
            Dim strikecashincrement As Double?
            Dim temp1 As Double?
            Dim temp2 As Double?
            Dim temp3 As Double?

            currentvalue = Nothing
            oppositevalue = Nothing
            backupvolatility = Nothing

            ' A Nothing sloperiskincrement makes the <> test Nothing, which fails in the same way
            ' as a zero.
            If (sloperiskincrement <> 0) AndAlso
               (futurecash IsNot Nothing) AndAlso
               (callput <> CallPutType.Undefined) AndAlso
               (strikecash IsNot Nothing) AndAlso
               (volatility IsNot Nothing) AndAlso
               (timeinyears IsNot Nothing) AndAlso
               (pointcashvalue IsNot Nothing) AndAlso
               (strikecashinterval IsNot Nothing) AndAlso
               (floatedbasecash IsNot Nothing) Then

                ' Both branches add the shift, so with a positive sloperiskincrement, strikes on
                ' either side of the base raise volatility. Example: strike 110, base 100,
                ' interval 5, increment 0.01, volatility 0.2 gives 10 / 5 = 2 steps and 0.02
                ' shift, so 0.22. Strike 90 gives the same.
                If (strikecash > floatedbasecash) Then
                    'Set the original volatility value.
                    backupvolatility = volatility

                    temp1 = (strikecash - floatedbasecash)
                    temp2 = temp1 / strikecashinterval
                    temp3 = temp2 * sloperiskincrement
                    temp1 = volatility + temp3
                    backupvolatility = temp1

                ElseIf strikecash <= floatedbasecash Then
                    'Set the original volatility value.
                    backupvolatility = volatility

                    temp1 = (floatedbasecash - strikecash)
                    temp2 = (temp1 / strikecashinterval)
                    temp3 = temp2 * sloperiskincrement
                    temp1 = backupvolatility + temp3
                    backupvolatility = temp1

                End If

                ' Delta reads the d output, Vega reads v, and Dollars or Undefined read p.
                optionoutputtype = ModelOutputType.p
                Select Case skewrisktype
                    Case ModelBase.SkewRiskType.Delta
                        optionoutputtype = ModelOutputType.d
                    Case ModelBase.SkewRiskType.Vega
                        optionoutputtype = ModelOutputType.v
                End Select

                valuegroup = GetValueGroup(optionoutputtype,
                                           callput,
                                           strikecash,
                                           timeinyears,
                                           pointcashvalue)

                ' Both reads share one group, so only the volatility differs between them.
                ' Example: 3.0 at 0.2 and 3.4 at 0.22 give a result of 0.4.
                currentvalue = valuegroup.GetValue(futurecash,
                                                   volatility)

                oppositevalue = valuegroup.GetValue(futurecash,
                                                    backupvolatility)

                If (currentvalue IsNot Nothing) AndAlso
                   (oppositevalue IsNot Nothing) Then

                    skewriskforupdown = (oppositevalue.Value - currentvalue.Value)
                End If
            End If

            Return skewriskforupdown
        End Function

        ''' <summary>
        ''' Theta and vega both come from groups for the same strike, side and strike volatility, so
        ''' only the output type differs between the two reads.
        ''' </summary>
        Public Function GetVolToOffsetTheta(ByVal strikecash As Double?,
                                            ByVal strikevolatility As Double?,
                                            ByVal futurecash As Double?,
                                            ByVal atmstrikecash As Double?,
                                            ByVal atmvolatility As Double?,
                                            ByVal timeinyears As Double?,
                                            ByVal pointcashvalue As Decimal?) As Double?

            GetVolToOffsetTheta = Nothing

            Dim theta_fcash As Double? = Nothing
            Dim vega_fcash As Double? = Nothing

            theta_fcash = GetValue(ModelOutputType.t,
                                   GetCallPutFromATMStrike(futurecash, strikecash),
                                   futurecash,
                                   strikecash,
                                   strikevolatility,
                                   timeinyears,
                                   pointcashvalue)

            vega_fcash = GetValue(ModelOutputType.v,
                                  GetCallPutFromATMStrike(futurecash, strikecash),
                                  futurecash,
                                  strikecash,
                                  strikevolatility,
                                  timeinyears,
                                  pointcashvalue)

            ' Runs only when theta is at most -0.01 and vega is above 0.0001, so the result,
            ' -vega / theta, is always positive. Example: vega 0.5 and theta -0.1 give 5.
            ' Otherwise the result is Nothing.
            If (theta_fcash IsNot Nothing AndAlso theta_fcash <= -0.01) AndAlso
               (vega_fcash IsNot Nothing AndAlso vega_fcash > 0.0001) Then

                GetVolToOffsetTheta = (vega_fcash / theta_fcash) * -1
            End If

        End Function

        'Implied volatility.

        Public Function GetImpliedVolatility(ByVal type As ContractType,
                             ByVal futurecash As Double?,
                             ByVal strikecash As Double?,
                             ByVal timeinyears As Double?,
                             ByVal optioncash As Double?,
                             ByVal pointcashvalue As Decimal?) As Double?

            ' Any ContractType other than Call or Put maps to Undefined. That side gets an
            ' uncached group whose p output is Nothing, so the result is Nothing.
            Dim calltype As CallPutType
            If type = ContractType.Call Then
                calltype = CallPutType.Call
            ElseIf type = ContractType.Put Then
                calltype = CallPutType.Put
            Else
                calltype = CallPutType.Undefined
            End If

            Return GetImpliedVolatility(calltype,
                                    futurecash,
                                    strikecash,
                                    timeinyears,
                                    optioncash,
                                    pointcashvalue)
        End Function

        ''' <summary>
        ''' Bisection on volatility for the p output to match optioncash. It raises low when the
        ''' output at the midpoint is below optioncash and lowers high otherwise, so it finds a
        ''' match only when the output rises with volatility.
        ''' </summary>
        Public Function GetImpliedVolatility(ByVal type As CallPutType,
                     ByVal futurecash As Double?,
                     ByVal strikecash As Double?,
                     ByVal timeinyears As Double?,
                     ByVal optioncash As Double?,
                     ByVal pointcashvalue As Decimal?) As Double?

            GetImpliedVolatility = Nothing
            ' The search starts between 0.00001 and 0.1, and the upper bound grows by doubling
            ' until it brackets the target.
            Dim low As Double = 0.00001
            Dim high As Double = 0.1
            Dim decPrecise As Double

            Dim valuegroup = GetValueGroup(ModelOutputType.p,
                                           type,
                                           strikecash,
                                           timeinyears,
                                           pointcashvalue)

            Dim lowProbability As Double? = Nothing
            lowProbability = valuegroup.GetValue(futurecash,
                                                 low)

            If (optioncash IsNot Nothing) AndAlso
               (lowProbability IsNot Nothing) Then

                ' If the lowest volatility already gives an output above optioncash, it returns
                ' the fixed 0.0001 without searching.
                If (lowProbability > optioncash) Then
                    GetImpliedVolatility = 0.0001
                    Return GetImpliedVolatility
                End If

                Dim highProbability As Double? = Nothing
                highProbability = valuegroup.GetValue(futurecash,
                                                      high)

                ' From 0.1 the bound check allows at most 17 doublings, ending at 13107.2. A
                ' Nothing output makes the comparison Nothing and ends the loop.
                While (highProbability < optioncash) AndAlso
                      (high <= 9999.9999) AndAlso
                      (high >= 0.0001)

                    high = 2 * high
                    highProbability = valuegroup.GetValue(futurecash,
                                                          high)
                End While

                ' The search stops when two successive midpoints differ by less than 0.00001 and
                ' returns the midpoint rounded to 5 places. If 100 steps pass without that, the
                ' result stays Nothing. decPrecise starts at 0, so the first step stops only if
                ' the first midpoint is under 0.00001.
                decPrecise = 0
                For i As Integer = 0 To 99
                    ' Example: bounds 0.00001 and 0.2 give a first midpoint of 0.100005.
                    Dim candidate As Double = (high + low) * 0.5
                    highProbability = valuegroup.GetValue(futurecash,
                                                          candidate)

                    If Abs(decPrecise - candidate) < 0.00001 Then
                        GetImpliedVolatility = Math.Round(candidate, 5)
                        Exit For
                    Else
                        If highProbability.Value - optioncash.Value < 0 Then
                            low = candidate
                        Else
                            high = candidate
                        End If
                    End If
                    decPrecise = candidate
                Next
            End If

        End Function


        ''' <summary>
        ''' Same bisection against GetStraddleCash, the call plus put p outputs, instead of one
        ''' side. Every failure returns 0 rather than Nothing.
        ''' </summary>
        Public Function GetImpliedVolatility(ByVal futurecash As Double?,
                             ByVal strikecash As Double?,
                             ByVal timeinyears As Double?,
                             ByVal straddlecash As Double?,
                             ByVal pointcashvalue As Decimal?) As Double?

            Dim low As Double = 0.00001
            Dim high As Double = 0.1
            Dim decPrecise As Double

            Dim lowProbability As Double? = Nothing
            lowProbability = GetStraddleCash(futurecash,
                                             strikecash,
                                             low,
                                             timeinyears,
                                             pointcashvalue)

            ' A Nothing straddle or target returns 0, like the other failures.
            If (lowProbability Is Nothing) OrElse
               (straddlecash Is Nothing) OrElse
               (lowProbability > straddlecash) Then
                Return 0
            End If

            Dim highProbability As Double? = Nothing
            highProbability = GetStraddleCash(futurecash,
                                              strikecash,
                                              high,
                                              timeinyears,
                                              pointcashvalue)

            ' From 0.1, high exceeds 100 at 102.4 after 10 doublings. The function then returns 0,
            ' even when the straddle at 102.4 would already bracket the target.
            While (highProbability < straddlecash)

                high = 2 * high
                highProbability = GetStraddleCash(futurecash,
                                                  strikecash,
                                                  high,
                                                  timeinyears,
                                                  pointcashvalue)
                If high > 100 Then Return 0
            End While

            ' Up to 101 midpoints, with the same stop rule and rounding as the one-sided search.
            ' It returns 0 if the midpoints never settle.
            decPrecise = 0
            For i As Integer = 0 To 100
                Dim candidate As Double = (high + low) * 0.5
                highProbability = GetStraddleCash(futurecash,
                                                  strikecash,
                                                  candidate,
                                                  timeinyears,
                                                  pointcashvalue)

                If Abs(decPrecise - candidate) < 0.00001 Then
                    Return Math.Round(candidate, 5)
                Else
                    If highProbability.Value - straddlecash.Value < 0 Then
                        low = candidate
                    Else
                        high = candidate
                    End If
                End If
                decPrecise = candidate
            Next

            Return 0
        End Function

        ''' <summary>
        ''' Relative distance of the strike from the future. Example: strike 105 and future 100 give
        ''' 0.05. A missing strike, or a future below 0.01 or missing, gives 0.
        ''' </summary>
        Public Function GetStrikeDistancePercentage(ByVal strikecash As Double?,
                                                    ByVal futurecash As Double?) As Double
            Dim strikedistance As Double = 0
            Try
                If strikecash IsNot Nothing Then
                    If futurecash >= 0.01 Then

                        strikedistance = (strikecash.Value - futurecash.Value) / futurecash.Value
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine($"ModelBase::GetStrikeDistancePercentage Error:  {ex.ToString}")
            End Try

            Return strikedistance
        End Function

        ''' <summary>
        ''' Strike distance measured in units of future * cruxvol scaled by sqrt(daysuntilexpiry /
        ''' daysinayear). Example: future 100, cruxvol 0.2, 36.5 of 365 days give factor sqrt(10) =
        ''' 3.162 and sigma 6.325. Strike 110 then gives about 1.581.
        ''' </summary>
        Public Function GetStrikeStandardDeviationDTE(ByVal strikecash As Double?,
                                                      ByVal futurecash As Double?,
                                                      ByVal daysuntilexpiry As Double?,
                                                      ByVal daysinayear As Integer?,
                                                      ByVal cruxvol As Double?) As Double
            Dim strikestandarddeviation As Double = 0
            Try
                If (strikecash IsNot Nothing) AndAlso
                   (futurecash IsNot Nothing) AndAlso
                   (futurecash >= 0.01) AndAlso
                   (daysuntilexpiry IsNot Nothing) AndAlso
                   (cruxvol IsNot Nothing) Then

                    Dim volatilitytimesanadjustmentfactor As Double? = Nothing
                    ' A missing daysinayear counts as 0 through GetValueOrDefault. This uses the
                    ' passed day count, not the model's DaysInYear.
                    volatilitytimesanadjustmentfactor = Math.Sqrt(daysinayear.GetValueOrDefault() / daysuntilexpiry.Value)

                    If volatilitytimesanadjustmentfactor IsNot Nothing Then
                        Dim sigmacall As Double = futurecash.Value * cruxvol.Value / volatilitytimesanadjustmentfactor.Value
                        strikestandarddeviation = (strikecash.Value - futurecash.Value) / sigmacall
                    End If
                End If
            Catch ex As Exception
                Trace.WriteLine($"ModelBase::GetStrikeStandardDeviationDTE Error:  {ex.ToString}")
            End Try

            Return strikestandarddeviation
        End Function

        ''' <summary>
        ''' Same measure without any time scaling. Example: strike 110, future 100 and cruxvol 0.2
        ''' give 10 / 20 = 0.5. Missing inputs or a future below 0.01 give 0.
        ''' </summary>
        Public Function GetStrikeStandardDeviation(ByVal strikecash As Double?,
                                                   ByVal futurecash As Double?,
                                                   ByVal cruxvol As Double?) As Double
            Dim strikestandarddeviation As Double = 0
            Try
                If (strikecash IsNot Nothing) AndAlso
                   (futurecash IsNot Nothing) AndAlso
                   (futurecash >= 0.01) AndAlso
                   (cruxvol IsNot Nothing) Then

                    Dim sigmacall As Double = futurecash.Value * cruxvol.Value
                    strikestandarddeviation = (strikecash.Value - futurecash.Value) / sigmacall
                End If
            Catch ex As Exception
                Trace.WriteLine($"ModelBase::GetStrikeStandardDeviation Error:  {ex.ToString}")
            End Try

            Return strikestandarddeviation
        End Function

        ''' <summary>
        ''' Divides by sqrt(252), about 15.875, whatever DaysInYear holds. Example: 0.2 gives about
        ''' 0.0126. Nothing gives 0.
        ''' </summary>
        Public Function GetStrikeRent(ByVal strikevolatility As Double?) As Double
            Dim rent As Double = 0
            Try
                If strikevolatility IsNot Nothing Then

                    rent = strikevolatility.Value / Math.Sqrt(252)
                End If
            Catch ex As Exception
                Trace.WriteLine($"ModelBase::GetStrikeRent Error:  {ex.ToString}")
            End Try

            Return rent
        End Function

        ''' <summary>
        ''' Text form of one cached value. Nothing, NaN and infinity give an empty string, and an
        ''' empty format is replaced by one chosen from the value's size.
        ''' </summary>
        Public Function GetDisplay(ByVal modeloutput As ModelOutputType,
                                   ByVal callput As CallPutType,
                                   ByVal futurecash As Double?,
                                   ByVal strikecash As Double?,
                                   ByVal volatility As Double?,
                                   ByVal timeinyears As Double?,
                                   ByVal pointcashvalue As Decimal?,
                                   Optional ByVal format As String = "") As String
            Dim display As String = ""

            Dim value As Double? = Nothing
            value = GetValue(modeloutput,
                             callput,
                             futurecash,
                             strikecash,
                             volatility,
                             timeinyears,
                             pointcashvalue)

            If (value IsNot Nothing) AndAlso
               (Double.IsInfinity(value.Value) = False) AndAlso
               (Double.IsNaN(value.Value) = False) Then

                Dim formatstring = ""
                If String.IsNullOrEmpty(format) Then
                    formatstring = GetAutoPrecisionFormat(value.Value)
                Else
                    formatstring = format
                End If

                display = value.Value.ToString(formatstring)
            End If

            Return display
        End Function

        ''' <summary>
        ''' Smaller positive values get more decimals. Example: 0.05 takes the three-decimal pattern
        ''' and prints .050, because # drops the leading zero. Zero, negative values and anything at
        ''' or below 0.00001 fall through to two decimals.
        ''' </summary>
        Private Function GetAutoPrecisionFormat(ByVal value As Double) As String
            Dim formatstring As String = ""
            If value > 0.1 Then
                formatstring = "##########.00"
            ElseIf value > 0.01 Then
                formatstring = "##########.000"
            ElseIf value > 0.001 Then
                formatstring = "##########.0000"
            ElseIf value > 0.0001 Then
                formatstring = "##########.00000"
            ElseIf value > 0.00001 Then
                formatstring = "##########.000000"
            Else
                formatstring = "##########.00"
            End If

            Return formatstring
        End Function

#Region "IDisposable Support"
        ''' <summary>
        ''' Set by the first Dispose so that later calls do nothing.
        ''' </summary>
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Caches are cleared only when disposing is True, but the flag is set either way.
            ' After a Dispose(False), a later Dispose(True) no longer clears.
            If Not Me.disposedValue Then
                If disposing Then
                    ClearCache()
                End If
            End If
            Me.disposedValue = True
        End Sub

        ''' <summary>
        ''' Runs the cleanup once and suppresses finalization of this instance.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

        ''' <summary>
        ''' Chooses which output GetSkewRiskForUpsideDownside compares. The Description texts are
        ''' labels, and Undefined's is empty.
        ''' </summary>
        Public Enum SkewRiskType
            <Description("")>
            Undefined = 0

            <Description("Dollars")>
            Dollars = 1

            <Description("Delta")>
            Delta = 2

            <Description("Vega")>
            Vega = 3
        End Enum


    End Class

End Namespace
