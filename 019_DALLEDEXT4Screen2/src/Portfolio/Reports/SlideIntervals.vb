' Builds slide step changes for one underlying market across the configured step range, then wraps
' them with their interval type for display. Calculate takes the interval kind and size from the
' contract's user data or from the config's percentage override, and applies the what-if factor.
' It then fills an array with interval × step for each step from the low index to the high index.
' SlideIntervalResults holds the resulting SlideResultList and passes lookups, bounds and
' formatting to it, picking a dollar, tick or percent formatter by IntervalType. Equality and
' hashing look only at the wrapped list.
Imports DALLEDEX.T4Screen2.Portfolio.Config

Namespace Portfolio.Reports
Friend Class SlideIntervalResults
    Implements IEquatable(Of SlideIntervalResults)

    ''' <summary>
    ''' These are set once at construction. IntervalType picks the formatter in TryGetValueDisplay,
    ''' and SeedInterval keeps the per-step size used to build the list, after any what-if scaling.
    ''' </summary>
    Public ReadOnly IntervalType As SlideIntervalType
    Public ReadOnly SeedInterval As Double?
    Public ReadOnly Config As DALLEDEX.T4Screen2.Portfolio.Config.AnalyzerFormConfig

    ''' <remarks>This results List includes the seedInterval</remarks>
    Private moIntervalList As SlideResultList

    ''' <summary>
    ''' Creates the default instance: Ticks type, no seed, no config and an empty list, so Length
    ''' reports 0. Calculate returns this instance when it fails.
    ''' </summary>
    Public Sub New()
        Me.IntervalType = SlideIntervalType.Ticks
        moIntervalList = New SlideResultList
    End Sub

    ''' <summary>
    ''' Stores the list as given; if intervallist is Nothing, lookups return False and the bounds
    ''' report 0.
    ''' </summary>
    Public Sub New(ByVal intervaltype As SlideIntervalType, ByVal intervallist As SlideResultList, ByVal seedinterval As Double?, config As DALLEDEX.T4Screen2.Portfolio.Config.AnalyzerFormConfig)
        Me.IntervalType = intervaltype
        Me.SeedInterval = seedinterval
        Me.Config = config
        moIntervalList = intervallist

    End Sub

    ''' <summary>
    ''' Substitutes a fresh empty list rather than returning Nothing.
    ''' </summary>
    Private Function GetResults() As SlideResultList
        Dim lList As SlideResultList = Nothing

        Try
            If moIntervalList Is Nothing Then
                lList = New SlideResultList
            Else
                lList = moIntervalList
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        Return lList
    End Function

    ''' <summary>
    ''' Compares only the wrapped lists' values and ignores IntervalType, SeedInterval and Config;
    ''' an argument of another type gives False.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim lblnEqual As Boolean = False

        Try
            Dim leviBase As SlideIntervalResults = TryCast(obj, SlideIntervalResults)
            If leviBase Is Me Then
                lblnEqual = True
            ElseIf leviBase IsNot Nothing Then
                If moIntervalList.Equals(leviBase.moIntervalList) Then lblnEqual = True
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return lblnEqual
    End Function
    Public Overloads Function Equals1(ByVal other As SlideIntervalResults) As Boolean Implements IEquatable(Of SlideIntervalResults).Equals
        Return Equals(CObj(other))
    End Function
    Public Overrides Function GetHashCode() As Integer
        Return moIntervalList.GetHashCode
    End Function
    Public Function TryGetValue(ByVal index As Integer, ByRef value As Double?) As Boolean
        Dim lblnHasValue As Boolean = False

        Try
            If moIntervalList IsNot Nothing Then
                lblnHasValue = moIntervalList.TryGetValue(index, value)

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        Return lblnHasValue
    End Function
    ''' <summary>
    ''' Only Dollar, Ticks and Percent have a formatter; any other IntervalType returns False and
    ''' leaves value untouched.
    ''' </summary>
    Public Function TryGetValueDisplay(ByVal index As Integer, ByRef value As String) As Boolean
        Dim lblnHasValue As Boolean = False

        Try
            If moIntervalList IsNot Nothing Then
                Select Case Me.IntervalType
                    Case SlideIntervalType.Dollar
                        lblnHasValue = moIntervalList.TryGetValueDisplayAsDollars(index, value)
                    Case SlideIntervalType.Ticks
                        lblnHasValue = moIntervalList.TryGetValueDisplayAsTicks(index, value)
                    Case SlideIntervalType.Percent
                        lblnHasValue = moIntervalList.TryGetValueDisplayAsPercent(index, value)
                End Select

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        Return lblnHasValue
    End Function

    ''' <summary>
    ''' Length, LowerBound and HigherBound read the wrapped list and report 0 when no list is held.
    ''' </summary>
    Public Function Length() As Integer
        Dim lintlength As Integer = 0
        Try
            If moIntervalList IsNot Nothing Then
                lintlength = moIntervalList.Length
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        Return lintlength
    End Function
    Public Function LowerBound() As Integer
        Dim lintValue As Integer = 0
        Try
            If moIntervalList IsNot Nothing Then
                lintValue = moIntervalList.LowerBound
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        Return lintValue
    End Function
    Public Function HigherBound() As Integer
        Dim lintValue As Integer = 0
        Try
            If moIntervalList IsNot Nothing Then
                lintValue = moIntervalList.HigherBound
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try

        Return lintValue
    End Function
End Class
''' <summary>
''' Represents the change in slide for all combinations of months
''' </summary>
''' <remarks>
''' This is essentially the total adjusted results minus the base prices.  
''' The total adjusted results includes the seed adjustment
''' </remarks>
Friend Class SlideIntervals

    Private moValues As SlideResultList
    Private moUndMarket As UndMarketInfo

    ''' <summary>
    ''' Delegates to Calculate, which already catches its own exceptions and returns a default
    ''' instance on failure.
    ''' </summary>
    Public Shared Function CreateSlideIntervalChangeResults(ByVal undmarketinfo As UndMarketInfo, config As DALLEDEX.T4Screen2.Portfolio.Config.AnalyzerFormConfig) As SlideIntervalResults
        Dim loRpt As SlideIntervalResults = Nothing

        Try
            loRpt = SlideIntervals.Calculate(undmarketinfo, config)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return loRpt
    End Function
    ''' <summary>
    ''' calculates the slide fee adjustment + the seed adjustment for each cycledate month
    ''' </summary>
    ''' <param name="undmarketinfo"></param>
    Public Shared Function Calculate(ByVal undmarketinfo As UndMarketInfo, config As DALLEDEX.T4Screen2.Portfolio.Config.AnalyzerFormConfig) As SlideIntervalResults

        Dim loRpt As New SlideIntervalResults

        Try

            Dim ldblinterval? As Double = Nothing
            ' The contract's user data chooses the interval kind, but a percentage override in the
            ' config forces Percent.
            Dim leIntervaltype As SlideIntervalType = undmarketinfo.uContract.UserData.SlideIntervalType

            If config.StepIntervalOverrideType = AnalyzerFormConfig.StepIntervalOverrideModeType.Percentage Then leIntervaltype = SlideIntervalType.Percent

            Select Case leIntervaltype
                Case SlideIntervalType.Dollar : ldblinterval = undmarketinfo.uContract.UserData.SlideIntervalDollars
                Case SlideIntervalType.Ticks : ldblinterval = undmarketinfo.uContract.UserData.SlideInterval
                ' The percent amount comes from the config under the override and from the
                ' contract otherwise. Amounts are fractions, so 0.005 means half a percent per
                ' step.
                Case SlideIntervalType.Percent
                    Dim ldbloverrideamount As Double = 0.005
                    If config.StepIntervalOverrideType = AnalyzerFormConfig.StepIntervalOverrideModeType.Percentage Then
                        ldbloverrideamount = config.StepIntervalOverridePercentageAmount
                    Else
                        ldbloverrideamount = undmarketinfo.uContract.UserData.SlideIntervalPercentage
                    End If
                    ldblinterval = ldbloverrideamount
            End Select

            Dim mintseedfactor As Double = 1.0

            ' The what-if factor scales the per-step interval and therefore every step value; a
            ' Nothing interval stays Nothing.
            If config.ApplyWhatIf Then
                If ldblinterval IsNot Nothing Then
                    ldblinterval = ldblinterval * config.WhatIfSlideIncrementFactor
                End If
            End If

            'we need to interject the seed interval results '0' into the list to make our api for search and 
            'interpreting the array easier.  Otherwise you have to remember that '0' index is the seed each time.
            Dim lintlength As Integer = config.GetSlideResultArrayLength
            ' Array length comes from the config separately from the bounds. The loop below needs
            ' at least HigherBound - LowerBound + 1 slots; with fewer, SetValue throws and the
            ' default empty result is returned.
            Dim lintLowerbound As Integer = config.GetSlideLowIndex
            Dim lintHigherbound As Integer = config.GetSlideHighIndex


            Dim ldblMatrixA(lintlength - 1) As Double?
            Dim ldblMatrixB(lintlength - 1) As Double?

            ' Slot k holds interval × (LowerBound + k), so the seed step 0 always maps to 0. For
            ' example, a 5-tick interval over -2..2 gives {-10, -5, 0, 5, 10}. With no interval,
            ' every slot stays Nothing.
            If ldblinterval IsNot Nothing Then
                'get the 'by X' or 'delta' for each step from the lower bound to the higher bound
                Dim index As Integer = 0
                For x As Integer = lintLowerbound To lintHigherbound
                    Dim ldblchangex = ldblinterval * x
                    ldblMatrixA.SetValue(ldblchangex, index)
                    index += 1
                Next
            End If

            'NOTE:  Any transformation on the matrix we do now also needs to be done on the price matrix otherwise this results data won't synchronize
            Dim results As New SlideResultList(lintLowerbound, ldblMatrixA)
            Dim leIntervals As New SlideIntervalResults(leIntervaltype, results, ldblinterval, config)


            loRpt = leIntervals


        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return loRpt
    End Function

End Class
End Namespace
