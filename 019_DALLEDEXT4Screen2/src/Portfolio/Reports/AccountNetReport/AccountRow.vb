' Pairs an account's info with its results for one report row, copying the account's ID, name and
' number into their own fields so that the row's UpdateID is simply the account ID.
Namespace Portfolio.Reports.AccountNetReport
Friend Class AccountRow
    Public UpdateID As String

    Public AccountID As String
    Public AccountName As String
    Public AccountNumber As String
    Public AccountInfo As AccountInfo
    Public AccountResults As AccountResults
    Public Sub New(poAccountInfo As AccountInfo, poAccountResults As AccountResults)
        AccountID = poAccountInfo.AccountID
        AccountName = poAccountInfo.AccountName
        AccountNumber = poAccountInfo.AccountNumber
        AccountInfo = poAccountInfo
        AccountResults = poAccountResults
        ' Runs last because GetUpdateID reads AccountID, which must already be set.
        UpdateID = GetUpdateID()
    End Sub
    Private Function GetUpdateID() As String
        Return AccountID
    End Function
End Class
End Namespace
