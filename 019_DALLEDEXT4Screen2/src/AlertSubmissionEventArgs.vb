''' <summary>
''' Carries one flag, AlertSubmission, which starts as False.
''' </summary>
Public Class AlertSubmissionEventArgs
    Public Sub New()
        AlertSubmission = False
    End Sub

    Public Property AlertSubmission() As Boolean
End Class
