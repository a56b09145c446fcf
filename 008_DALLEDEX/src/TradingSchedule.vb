Imports System.Globalization

''' <summary>
''' A contract's weekly trading sessions. The text is a ';'-separated list of sessions
''' "Days HH:mm-HH:mm", the days a range or list of day names ("Mon-Fri", "Sun,Tue"); a close
''' earlier than the open closes on the next day (an overnight session).
''' </summary>
Public Class TradingSchedule

    Private Structure Session
        Public Day As DayOfWeek
        Public Open As TimeSpan
        Public Close As TimeSpan
    End Structure

    Private Shared ReadOnly msDays() As String = {"sun", "mon", "tue", "wed", "thu", "fri", "sat"}
    Private ReadOnly moSessions As New List(Of Session)

    Public Sub New(ByVal psSchedule As String)
        If String.IsNullOrWhiteSpace(psSchedule) Then Return
        For Each lsEntry As String In psSchedule.Split(";"c)
            Dim lsParts() As String = lsEntry.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If lsParts.Length <> 2 Then Continue For
            Dim lsTimes() As String = lsParts(1).Split("-"c)
            Dim ltsOpen, ltsClose As TimeSpan
            If lsTimes.Length <> 2 OrElse Not TimeSpan.TryParseExact(lsTimes(0), "hh\:mm", CultureInfo.InvariantCulture, ltsOpen) OrElse
               Not TimeSpan.TryParseExact(lsTimes(1), "hh\:mm", CultureInfo.InvariantCulture, ltsClose) Then Continue For
            For Each leDay As DayOfWeek In ParseDays(lsParts(0))
                moSessions.Add(New Session With {.Day = leDay, .Open = ltsOpen, .Close = ltsClose})
            Next
        Next
    End Sub

    Private Shared Function ParseDays(ByVal psDays As String) As List(Of DayOfWeek)
        Dim loDays As New List(Of DayOfWeek)
        For Each lsItem As String In psDays.Split(","c)
            Dim lsRange() As String = lsItem.Split("-"c)
            Dim liFrom As Integer = Array.IndexOf(msDays, lsRange(0).Trim().ToLowerInvariant())
            Dim liTo As Integer = If(lsRange.Length > 1, Array.IndexOf(msDays, lsRange(1).Trim().ToLowerInvariant()), liFrom)
            If liFrom < 0 OrElse liTo < 0 Then Continue For
            Dim i As Integer = liFrom
            Do
                loDays.Add(CType(i, DayOfWeek))
                If i = liTo Then Exit Do
                i = (i + 1) Mod 7
            Loop
        Next
        Return loDays
    End Function

    ''' <summary>
    ''' The first session close after pdNow, no later than the end of the last trading date
    ''' (when one is given); a DateTime of zero ticks when there is none.
    ''' </summary>
    Public Function GetNextClosedTime(ByVal pdNow As DateTime, ByVal pdLastTradingDate As DateTime) As DateTime
        Dim ldBest As DateTime = Nothing
        For liDay As Integer = -1 To 7
            Dim ldDate As DateTime = pdNow.Date.AddDays(liDay)
            For Each loSession As Session In moSessions
                If loSession.Day <> ldDate.DayOfWeek Then Continue For
                Dim ldClose As DateTime = ldDate.Add(loSession.Close)
                If loSession.Close <= loSession.Open Then ldClose = ldClose.AddDays(1)
                If ldClose <= pdNow Then Continue For
                If pdLastTradingDate.Ticks <> 0 AndAlso ldClose.Date > pdLastTradingDate.Date Then Continue For
                If ldBest.Ticks = 0 OrElse ldClose < ldBest Then ldBest = ldClose
            Next
        Next
        Return ldBest
    End Function

End Class
