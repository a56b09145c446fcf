' Represents the portfolio-wide total row and holds only slide and margin results. Its keys are
' constants that do not depend on any input: GroupID and SortValue are empty strings, GroupID2 is
' Net and UpdateID is _PortfolioNet.
Namespace Portfolio.Reports.SlideReportCombined
Friend Class PortfolioGroupRow
    Inherits GroupRowBase

    Public Sub New(slideresults As SlideResults, marginresults As MarginResults, supported As RecordSupported)

        Me.SlideResults = slideresults
        Me.MarginResults = marginresults
        Me.Supported = supported

        UpdateID = GetUpdateID()
        GroupID = GetGroupID()
        GroupID2 = GetGroupID2()
        SortValue = GetSortValue()

    End Sub

    Public Overrides Function ToString() As String
        ' The ToString labels mirror MonthGroupRow, with empty strings filling the exchange,
        ' contract, option type and expiry slots.
        Return String.Format("UpdateID = {0}, GroupID = {1}, GroupID2 = {2}, AccountNumber = {3}, ExchangeID = {4}, ContractID = {5},  FutureOption = {6}, Expiry = {7}, Greeks = {8}",
                             UpdateID, GroupID, GroupID2, "", "", "", "", "", Me.SlideResults.ToString)
    End Function

    Private Function GetSortValue() As String
        Return String.Format("{0}", "")
    End Function


    Private Function GetGroupID() As String
        Return String.Format("{0}", "")
    End Function

    Private Function GetGroupID2() As String
        Return "Net"
    End Function

    Private Function GetUpdateID() As String
        Return String.Format("{0}_{1}", "", "PortfolioNet")
    End Function
End Class

End Namespace
