''' <summary>
''' Turns a trade date and a last trading date into a positive fraction of a year used as option
''' time. Day counts come from GetTimeInDays, which adds adjustments and, for Business counting,
''' removes weekend days found by CountWeekendDays. The year fraction then divides by a day-per-year
''' figure. Every path floors its result at 0.00000001 so that later square roots and divisions
''' never see zero or a negative. The overloads pass two calc types: one picks how days are counted
''' and the other picks the yearly divisor.
''' </summary>
Public Class TIY
    Public Shared Function GetTimeInYears(tradedate As DateTime, lasttradedate As DateTime, calctype As DaysToExpiryCalculationType, expirydatetype As ExpirationDateType, adjustdte As Double, dtecalctype As DaysToExpiryCalculationType) As Double?
        Dim tiy As Double? = 0.00000001
        Try
            Dim tid As Double = GetTimeInDays(tradedate, lasttradedate, expirydatetype, adjustdte, dtecalctype)
            tiy = GetTimeInYears(tid, calctype)
        Catch ex As Exception
            Trace.WriteLine(String.Format("TIY::GetTimeInYears Error:{0}", ex.ToString(), "Error"))
        End Try
        Return tiy
    End Function
    Public Shared Function GetTimeInYears(timeindays As Double?, calctype As DaysToExpiryCalculationType) As Double?
        Dim tiy As Double? = 0.00000001
        Dim tid As Double = 0.00000001
        Try
            If timeindays.HasValue Then
                If calctype = DaysToExpiryCalculationType.Business Then
                    ' Only Business uses 261 here; every other type, Bus252 included, divides by
                    ' 365. For example, 5 business days give 5 / 261 ≈ 0.0192.
                    tid = timeindays.Value / 261
                Else
                    tid = timeindays.Value / 365 ' for DaysToExpiryCalculationType.Calendar
                End If
            End If
            ' A missing or negative day count falls to the 0.00000001 floor.
            tiy = Math.Max(tid, 0.00000001)
        Catch ex As Exception
            Trace.WriteLine(String.Format("TIY::GetTimeInYears Error:{0}", ex.ToString(), "Error"))
        End Try
        Return tiy
    End Function
    Public Shared Function GetTimeInYears(market As Market, expirydatetype As ExpirationDateType, adjustdte As Double, dtecalctype As DaysToExpiryCalculationType, usepriortradedate As Boolean) As Double?
        Dim tiy As Double? = 0.00000001
        Dim tid As Double = 0.00000001
        Try
            Dim days As Double? = GetTimeInDays(market, expirydatetype, adjustdte, dtecalctype, usepriortradedate)
            If days.HasValue Then
                ' Unlike the overload taking days, any type other than Calendar, Default or
                ' Bus252 divides by 261 here.
                tid = days.Value / GetDaysInAYear(dtecalctype)
            End If
            tiy = Math.Max(tid, 0.00000001)
        Catch ex As Exception
            Trace.WriteLine(String.Format("TIY::GetTimeInYears Error:{0}", ex.ToString(), "Error"))
        End Try
        Return tiy
    End Function
    Public Shared Function GetTimeInDays(tradedate As DateTime, lasttradingdate As DateTime, expirydatetype As ExpirationDateType, adjustdte As Double, dtecalctype As DaysToExpiryCalculationType) As Double
        Dim tiy As Double = 0.00000001
        Try

            Dim physicalDTE As Integer = 0
            ' TimeSpan.Days keeps only whole days, so any time-of-day part is dropped.
            physicalDTE = lasttradingdate.Subtract(tradedate).Days

            ' The expiry date type is added by its numeric enum value.
            Dim additional As Double = adjustdte + expirydatetype

            Select Case dtecalctype
                Case DaysToExpiryCalculationType.Business
                    ' Counts weekend days for the Business type only. For example, Monday to the
                    ' next Monday is 7 physical days, less one Saturday and one Sunday, giving 5
                    ' when adjustdte is 0 and the expiry type's value is 0.
                    Dim numweekenddays As Integer = CountWeekendDays(tradedate, lasttradingdate)
                    additional = additional - numweekenddays
                Case Else ' Calendar Days needs no adjustment
            End Select

            tiy = Math.Max(physicalDTE + additional, 0.00000001)
        Catch ex As Exception
            Trace.WriteLine(String.Format("TIY::GetTimeInDays Error:{0}", ex.ToString(), "Error"))
        End Try

        Return tiy
    End Function
    Public Shared Function GetTimeInDays(market As Market, expirydatetype As ExpirationDateType, adjustdte As Double, dtecalctype As DaysToExpiryCalculationType, usepriortradedate As Boolean) As Double
        Dim tid As Double = 0.00000001F
        Try
            ' A Nothing market leaves the floor value, which was set from a Single literal.
            If Not market Is Nothing Then
                If usepriortradedate Then
                    tid = GetTimeInDays(market.Contract.GetPriorTradeDate(), market.DelistDate, expirydatetype, adjustdte, dtecalctype)
                Else
                    tid = GetTimeInDays(market.Contract.GetTradeDate(), market.DelistDate, expirydatetype, adjustdte, dtecalctype)
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("TIY::GetTimeInDays Error:{0}", ex.ToString(), "Error"))
        End Try
        Return tid
    End Function
    Public Shared Function CountWeekendDays(oStartDate As DateTime, oEndDate As DateTime) As Integer
        Dim actualweekenddays As Integer = 0
        Try
            'get total count of Saturdays
            Dim vSatDiff As Long?
            ' WeekOfYear DateDiff counts how many week-start days fall after the start date and up
            ' to the end date. Using Saturday and then Sunday as the week start counts the
            ' Saturdays and the Sundays. For example, Friday to Monday gives 1 + 1 = 2.
            vSatDiff = DateDiff(Microsoft.VisualBasic.DateInterval.WeekOfYear, oStartDate, oEndDate, Microsoft.VisualBasic.FirstDayOfWeek.Saturday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1)
            'get total count of Sundays
            Dim vSunDiff As Long?
            vSunDiff = DateDiff(Microsoft.VisualBasic.DateInterval.WeekOfYear, oStartDate, oEndDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1)
            'add both to get weekend day count.
            If (vSunDiff.HasValue AndAlso vSatDiff.HasValue) Then
                actualweekenddays = vSunDiff.Value + vSatDiff.Value
            End If
        Catch ex As Exception
            Trace.WriteLine(String.Format("TIY::CountWeekends Error:{0}", ex.ToString(), "Error"))
        End Try
        Return actualweekenddays
    End Function
    Public Shared Function GetDaysInAYear(dtecalctype As DaysToExpiryCalculationType) As Integer
        Dim numdays As Integer = 0
        Try
            Select Case dtecalctype
                ' Used by the market overload of GetTimeInYears, where Bus252 gives 252 and any
                ' unlisted type gives 261.
                Case DaysToExpiryCalculationType.Calendar, DaysToExpiryCalculationType.Default
                    numdays = 365
                Case DaysToExpiryCalculationType.Bus252
                    numdays = 252
                Case Else
                    numdays = 261
            End Select
        Catch ex As Exception
            Trace.WriteLine(String.Format("TIY::GetDaysInAYear Error:{0}", ex.ToString(), "Error"))
        End Try
        Return numdays
    End Function
End Class
