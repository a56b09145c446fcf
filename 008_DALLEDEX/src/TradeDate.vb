Imports System.Globalization

''' <summary>
''' Works out the trade date of a time for a contract. The trade date rolls to the next day at the
''' day change time (e.g. 18:00: a trade at 18:30 Monday belongs to Tuesday). Exceptions are
''' "key=value" pairs separated by ';', the key a day name (Mon..Sun) or a date (yyyyMMdd):
''' "N" means no trading on that day (the trade date moves on to the next trading day), "A" means
''' that day changes at the alternate time. A day change time of midnight means no evening session.
''' </summary>
Public Class TradeDate

    Private ReadOnly mtsDayChange As TimeSpan
    Private ReadOnly mtsDayChangeAlt As TimeSpan
    Private ReadOnly moExceptions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal pdDayChangeTime As DateTime, ByVal psDayChangeTimeExceptions As String, ByVal pdDayChangeTimeAlt As DateTime)
        mtsDayChange = pdDayChangeTime.TimeOfDay
        mtsDayChangeAlt = pdDayChangeTimeAlt.TimeOfDay
        If Not String.IsNullOrEmpty(psDayChangeTimeExceptions) Then
            For Each lsPart As String In psDayChangeTimeExceptions.Split(";"c)
                Dim lsPair() As String = lsPart.Split("="c)
                If lsPair.Length = 2 AndAlso lsPair(0).Trim() <> "" Then moExceptions(lsPair(0).Trim()) = lsPair(1).Trim().ToUpperInvariant()
            Next
        End If
    End Sub

    Private Function GetException(ByVal pdDate As DateTime) As String
        Dim lsValue As String = Nothing
        If moExceptions.TryGetValue(pdDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture), lsValue) Then Return lsValue
        If moExceptions.TryGetValue(pdDate.ToString("ddd", CultureInfo.InvariantCulture), lsValue) Then Return lsValue
        Return ""
    End Function

    Public Function IsTradingDay(ByVal pdDate As DateTime) As Boolean
        Return GetException(pdDate.Date) <> "N"
    End Function

    ''' <summary>The trade date the given time belongs to.</summary>
    Public Function GetTradeDate(ByVal pdTime As DateTime) As DateTime
        Dim ldDate As DateTime = pdTime.Date
        Dim ltsChange As TimeSpan = If(GetException(ldDate) = "A", mtsDayChangeAlt, mtsDayChange)
        If ltsChange > TimeSpan.Zero AndAlso pdTime.TimeOfDay >= ltsChange Then ldDate = ldDate.AddDays(1)
        Dim liGuard As Integer = 0
        While Not IsTradingDay(ldDate) AndAlso liGuard < 14
            ldDate = ldDate.AddDays(1)
            liGuard += 1
        End While
        Return ldDate
    End Function

    ''' <summary>The trading day before the trade date of the given time.</summary>
    Public Function GetPriorTradeDate(ByVal pdTime As DateTime) As DateTime
        Dim ldDate As DateTime = GetTradeDate(pdTime).AddDays(-1)
        Dim liGuard As Integer = 0
        While Not IsTradingDay(ldDate) AndAlso liGuard < 14
            ldDate = ldDate.AddDays(-1)
            liGuard += 1
        End While
        Return ldDate
    End Function

End Class
