' Holds the key strings and result objects shared by every group row type, and resolves a display
' value for a named field by routing it to one of those result objects.
Namespace Portfolio.Reports.SlideReportCombined
Friend Class GroupRowBase

    Public UpdateID As String
    Public GroupID As String
    Public GroupID2 As String
    Public SortValue As String
    Public SlideIntervals As SlideIntervalResults
    Public SlideResults As SlideResults
    Public AFCResults As AFCResults
    Public MarginResults As MarginResults
    Public Supported As RecordSupported
    Public IsEmpty As Boolean = True

    ''' <summary>
    ''' Price reads the AFC entry of AFCResults and IntervalChange reads SlideIntervals. Any other
    ''' field tries SlideResults first, then falls back to MarginResults only when SlideResults
    ''' exists but returns False. A missing result object leaves the answer False. Any exception is
    ''' traced, and the function then returns the result reached so far.
    ''' </summary>
    Public Function TryGetValueDisplay(ByVal [field] As String, ByVal index As Integer, ByRef value As String) As Boolean
        Dim result As Boolean = False
        Dim valuedouble As String = ""
        Try
            Select Case [field]
                Case "Price"
                    If Not Me.AFCResults Is Nothing Then result = Me.AFCResults.TryGetValueDisplay("AFC", index, value)
                Case "IntervalChange"
                    If Not Me.SlideIntervals Is Nothing Then result = Me.SlideIntervals.TryGetValueDisplay(index, value)
                Case Else
                    If Not Me.SlideResults Is Nothing Then
                        result = Me.SlideResults.TryGetValueDisplay([field], index, value)
                        If Not result AndAlso Not Me.MarginResults Is Nothing Then
                            result = Me.MarginResults.TryGetValueDisplay([field], index, value)
                        End If
                    End If
            End Select
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return result
    End Function

End Class
End Namespace
