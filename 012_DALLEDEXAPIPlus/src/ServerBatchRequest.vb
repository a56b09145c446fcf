''' <summary>
''' Holds a server request ID and its date range, together with a PerformanceTimer created with True
''' at construction.
''' </summary>
Friend Class ServerBatchRequest
    Public ReadOnly RequestID As String
    Public ReadOnly RequestDates As DateRange
    Public ReadOnly Timer As PerformanceTimer
    Public Sub New(ByVal psReqID As String, ByVal poReqDates As DateRange)
        RequestID = psReqID
        RequestDates = poReqDates
        Timer = New PerformanceTimer(True)
    End Sub
End Class
