' Divides a total order quantity into randomized child slices, each with a volume, a time offset
' in seconds and an optional display cap. All work happens in the Slices constructor. It checks
' the inputs, spreads the quantity evenly, adds random deviations that cancel out so the total is
' kept, spaces slices across the total time with random jitter, and then sets MaxShow. IsValid
' becomes True only when every step completes, and an early exit leaves the list empty. Results
' are read through enumeration or the indexer, and Rnd makes each run differ.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Text
Imports System.Windows.Forms
Imports DALLEDEX.T4Grid.Configuration.GridEditors

Namespace OrderTemplates.Templates.Slicer
#Region " Slice "
Public Class Slice
    Public Property Volume As Integer
    Public Property TimeOffsetSeconds As Integer
    Public Property MaxShow As Integer

    Sub New(ByVal volume As Integer, ByVal timeoffsetseconds As Integer)
        Me.Volume = volume
        Me.TimeOffsetSeconds = timeoffsetseconds
        ' MaxShow stays 0 here; Slices sets it later, and only when mxpercent is positive.
        Me.MaxShow = MaxShow
    End Sub
End Class
#End Region

#Region " Slices "
Public Class Slices
    Implements IEnumerable(Of Slice)

    ''' <summary>
    ''' Holds the slice count after construction; the constructor replaces the 10.
    ''' </summary>
    Public ReadOnly bn As Integer = 10
    Public ReadOnly TotalQuantity As Integer = 0
    Public ReadOnly VolumeDeviationPercent As Double = 0
    Public ReadOnly TimeDeviationPercent As Double = 0
    Public ReadOnly TotalTimeSeconds As Integer = 0
    Public ReadOnly StartTime As TimeOfDay
    Private moSlices As New List(Of Slice)
    Private moBuilder As New StringBuilder()
    Public ReadOnly IsValid As Boolean = False

    Sub New(ByVal totalquantity As Integer, ByVal slices As Integer, ByVal volumedeviationpercent As Integer, ByVal starttime As TimeOfDay, ByVal timedeviationpercent As Integer, ByVal mxpercent As Integer, ByVal totaltimeseconds As Integer)
        Me.TotalQuantity = totalquantity
        Me.bn = slices
        Me.VolumeDeviationPercent = volumedeviationpercent
        Me.TimeDeviationPercent = timedeviationpercent
        Me.TotalTimeSeconds = totaltimeseconds
        Me.StartTime = starttime

        ' Fewer than 2 units, fewer than 2 slices, or less than one second per slice exits with no
        ' slices and IsValid False.
        If totalquantity < 2 Then
            Exit Sub
        End If
        If slices < 2 Then
            Exit Sub
        End If
        If totaltimeseconds < slices Then
            Exit Sub
        End If
        ' Int floors the share, so 23 over 5 slices gives 4. A quantity below the slice count
        ' gives 0 and exits.
        Dim baseVolume = CInt(Int(totalquantity / slices))
        If baseVolume <= 0 Then
            Exit Sub
        End If
        Dim volumes As New List(Of Integer)(slices)
        Dim allocated = 0

        For index = 0 To slices - 1
            volumes.Add(baseVolume)
            allocated += baseVolume
        Next
        ' The remainder is always below the slice count, so one pass adds 1 to the earliest
        ' slices. For example, 23 over 5 becomes 5,5,5,4,4.
        Dim remainder = totalquantity - allocated
        For i = 0 To remainder - 1
            For j = 0 To volumes.Count - 1
                volumes(j) += 1
                remainder -= 1
                If remainder = 0 Then Exit For
            Next
            If remainder = 0 Then Exit For
        Next

        Dim positiveDeviations As New List(Of Integer)
        Dim negativeDeviations As New List(Of Integer)
        Dim positiveTotal = 0
        Dim negativeTotal = 0

        For i = 0 To volumes.Count - 1
            ' maxDeviation is the floor of the volume times the percent, so 5 at 20% gives 1. The
            ' draw is uniform from 0 to that value and capped at volume - 1. Even indices feed the
            ' positive list and odd ones feed the negative list.
            Dim maxDeviation = CInt(Int(Math.Max(volumes(i) * (volumedeviationpercent / 100), 0)))
            Dim minDeviation = 0
            Dim deviation = CInt(Math.Floor((maxDeviation - minDeviation + 1) * Rnd())) + minDeviation

            deviation = Math.Min(deviation, volumes(i) - 1)
            If deviation > 0 Then
                If Int(i / 2) = i / 2 Then
                    positiveDeviations.Add(deviation)
                    positiveTotal += deviation
                Else
                    negativeDeviations.Add(-deviation)
                    negativeTotal -= deviation
                End If
            End If
        Next

        ' Removes one unit at a time from randomly picked entries on the larger side until the
        ' adjustments total zero. An entry at 1 or -1 is removed instead of becoming 0. For
        ' example, positives 2,1 and negatives -1 give an imbalance of 2, so two units come off
        ' the positives.
        Dim imbalance = positiveTotal + negativeTotal
        If imbalance > 0 Then
            For n = 0 To imbalance - 1
                Dim upper = positiveDeviations.Count - 1
                Dim lower = 0
                Dim pick = CInt(Math.Floor((upper - lower + 1) * Rnd())) + lower
                If positiveDeviations(pick) = 1 Then
                    positiveDeviations.RemoveAt(pick)
                Else
                    positiveDeviations(pick) -= 1
                End If
            Next
        ElseIf imbalance < 0 Then
            ' Runs -imbalance times; an imbalance of -2 iterates for -1 and 0.
            For i = imbalance + 1 To 0
                Dim upper = negativeDeviations.Count - 1
                Dim lower = 0
                Dim pick = CInt(Math.Floor((upper - lower + 1) * Rnd())) + lower
                If negativeDeviations(pick) = -1 Then
                    negativeDeviations.RemoveAt(pick)
                Else
                    negativeDeviations(pick) += 1
                End If
            Next
        End If

        Dim adjustments As New List(Of Integer)
        adjustments.AddRange(positiveDeviations)
        adjustments.AddRange(negativeDeviations)

        ' Positives and then negatives are added to the leading slices in list order, not to the
        ' indices they were drawn for. Their zero sum keeps the total equal to TotalQuantity.
        For i = 0 To adjustments.Count - 1
            volumes(i) += adjustments(i)
        Next

        ' Places the last of bn slices at (bn - 1) times the interval. For example, 60 seconds
        ' over 5 slices gives 15 and offsets 0, 15, 30, 45, 60.
        Dim interval = CInt(Math.Floor(TotalTimeSeconds / (bn - 1)))
        Dim offset = 0
        For i = 0 To slices - 1
            Dim sliceVolume = volumes(i)
            Dim newSlice = New Slice(volumes(i), offset)
            moSlices.Add(newSlice)
            If i < slices - 1 Then
                offset = offset + interval
            Else
                offset = interval
            End If
        Next

        For i = 0 To moSlices.Count - 1
            Dim upperShift = 0
            Dim lowerShift = 0
            If i = 0 Then
                ' The jitter range is half the interval times the time percent. The first slice
                ' may only move later, the last only earlier, and middle slices either way. For
                ' example, an interval of 15 at 40% gives 3, so a middle slice shifts by -3 to 3.
                upperShift = CInt(Int(Math.Max(interval / 2 * (timedeviationpercent / 100), 0)))
                lowerShift = 0
            ElseIf i = moSlices.Count - 1 Then
                upperShift = 0
                lowerShift = -CInt(Int(Math.Max(interval / 2 * (timedeviationpercent / 100), 0)))
            Else
                upperShift = CInt(Int(Math.Max(interval / 2 * (timedeviationpercent / 100), 0)))
                lowerShift = -upperShift
            End If

            ' The first slice is pinned to offset 0 when starttime reports IsEmpty; otherwise it
            ' is jittered like the others.
            If i <> 0 OrElse (Not starttime.IsEmpty) Then
                Dim shift = CInt(Math.Floor((upperShift - lowerShift + 1) * Rnd())) + lowerShift
                moSlices(i).TimeOffsetSeconds += shift
            Else
                moSlices(i).TimeOffsetSeconds = 0
            End If
        Next

        If mxpercent > 0 Then
            For i = 0 To moSlices.Count - 1
                ' Uses the floor of the volume times mxpercent, never below 1, so 5 at 30% gives
                ' 1.
                Dim maxShowVolume = Math.Max(1, CInt(Int(moSlices(i).Volume * (mxpercent / 100))))
                moSlices(i).MaxShow = maxShowVolume
            Next
        End If
        Me.IsValid = True
    End Sub

    ''' <summary>
    ''' Walks from the last position down to 1, swapping each with a position drawn from the whole
    ''' list.
    ''' </summary>
    Private Sub Shuffle(ByVal list As List(Of Integer))
        If list Is Nothing OrElse list.Count <= 1 Then Return
        Dim upper = list.Count - 1
        Dim lower = 0

        For i = list.Count - 1 To 1 Step -1
            Dim j = CInt(Math.Floor((upper - lower + 1) * Rnd())) + lower
            Dim temp = list(j)

            list(j) = list(i)
            list(i) = temp
        Next
    End Sub

    ''' <summary>
    ''' Writes the slices and their min, max and sum to Trace and the console, and throws when the
    ''' sum differs from TotalQuantity.
    ''' </summary>
    Private Sub TraceSlices()
        moBuilder.Clear()
        Dim total = 0
        Dim maxVolume As Integer = Integer.MinValue
        Dim minVolume As Integer = Integer.MaxValue
        For i = 0 To moSlices.Count - 1
            maxVolume = Math.Max(maxVolume, moSlices(i).Volume)
            minVolume = Math.Min(minVolume, moSlices(i).Volume)
            moBuilder.Append(moSlices(i).ToString())
            If i <> moSlices.Count - 1 Then
                moBuilder.Append(", ")
            End If
            total += moSlices(i).Volume
        Next

        If TotalQuantity <> total Then
            Trace.WriteLine(String.Format("Failed: Qty={0} Slice Count={1} Fluctuation %={2} Qty Chk={3}/{0} Slices=[{4}] Max Slice={5} Min Slice={6}", TotalQuantity, bn, VolumeDeviationPercent, total, moBuilder.ToString(), maxVolume, minVolume))
            Console.WriteLine(String.Format("Failed: Qty={0} Slice Count={1} Fluctuation %={2} Qty Chk={3}/{0} Slices=[{4}] Max Slice={5} Min Slice={6}", TotalQuantity, bn, VolumeDeviationPercent, total, moBuilder.ToString(), maxVolume, minVolume))
            Throw New Exception("Error")
        Else
            Trace.WriteLine(String.Format("Test: Qty={0} Slice Count={1} Fluctuation %={2} Qty Chk={3}/{0} Slices=[{4}] Max Slice={5} Min Slice={6}", TotalQuantity, bn, VolumeDeviationPercent, total, moBuilder.ToString(), maxVolume, minVolume))
            Console.WriteLine(String.Format("Test: Qty={0} Slice Count={1} Fluctuation %={2} Qty Chk={3}/{0} Slices=[{4}] Max Slice={5} Min Slice={6}", TotalQuantity, bn, VolumeDeviationPercent, total, moBuilder.ToString(), maxVolume, minVolume))
        End If
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of Slice) Implements IEnumerable(Of Slice).GetEnumerator
        Return (moSlices.GetEnumerator())
    End Function

    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moSlices.GetEnumerator()
    End Function

    ''' <summary>
    ''' Indexes the internal list directly, so an out-of-range index throws; the list is empty when
    ''' IsValid is False.
    ''' </summary>
    Default ReadOnly Property Item(ByVal index As Integer) As Slice
        Get
            Return moSlices(index)
        End Get
    End Property
End Class
#End Region
End Namespace
