' Represents one underlying contract's aggregate row. It stores the contract identifiers, slide
' and margin results, a maintenance-to-initial percentage and a spread charge, then derives four
' key strings from the identifiers. The constructor must assign the identifier fields before the
' Get functions run, because each key is built from them.
Namespace Portfolio.Reports.SlideReportCombined
Friend Class ContractGroupRow
    Inherits GroupRowBase

    Public UndExchangeID As String
    Public UndContractID As String
    Public UndContractDescription As String
    Public MaintToInitialPerc As Double
    Public SpreadCharge As Double

    Public Sub New(undexchangeid As String, undcontractid As String, undcontractdescription As String, slideresults As SlideResults, marginresults As MarginResults, mainttoinitialperc As Double, spreadcharge As Double, supported As RecordSupported)

        Me.SlideResults = slideresults
        Me.Supported = supported

        Me.UndExchangeID = undexchangeid
        Me.UndContractID = undcontractid
        Me.UndContractDescription = undcontractdescription
        Me.MarginResults = marginresults
        Me.MaintToInitialPerc = mainttoinitialperc
        Me.SpreadCharge = spreadcharge

        ' Each key begins with an underscore because an empty string fills the first slot. For
        ' exchange EX and contract C1 this gives UpdateID _EX_C1_Net, while GroupID and SortValue
        ' are both _EX_C1.
        UpdateID = GetUpdateID()
        GroupID = GetGroupID()
        GroupID2 = GetGroupID2()
        SortValue = GetSortValue()

    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("UpdateID = {0}, GroupID = {1}, GroupID2 = {2}, AccountNumber = {3}, UndExchangeID = {4}, UndContractID = {5}, Greeks = {6}",
                             UpdateID, GroupID, GroupID2, "", UndExchangeID, UndContractID, Me.SlideResults.ToString)
    End Function

    Private Function GetSortValue() As String
        Return String.Format("{0}_{1}_{2}", "", UndExchangeID, UndContractID)
    End Function


    Private Function GetGroupID() As String
        Return String.Format("{0}_{1}_{2}", "", UndExchangeID, UndContractID)
    End Function

    Private Function GetGroupID2() As String
        ' Boolean True formats as text, so every contract row gets the constant GroupID2 0_True.
        Return String.Format("0_{0}", True)
    End Function

    Private Function GetUpdateID() As String
        Return String.Format("{0}_{1}_{2}_{3}", "", UndExchangeID, UndContractID, "Net")
    End Function

End Class
End Namespace
