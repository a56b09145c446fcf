' Represents one underlying expiry. It copies the identifiers and the price conversion definition
' from the supplied UndMarketInfo, keeps the slide, interval and AFC results, and derives its key
' strings. Its GroupID uses the same _exchange_contract pattern as ContractGroupRow, so both row
' kinds for one contract produce an equal GroupID and differ only in GroupID2, SortValue and
' UpdateID.
Namespace Portfolio.Reports.SlideReportCombined
Friend Class ContractMonthGroupRow
    Inherits GroupRowBase

    Public UndExchangeID As String
    Public UndContractID As String
    Public UndContractDescription As String

    Public UndExpiry As Integer
    Public UndMarketID As String
    Public UndMarketDescription As String
    Public UndConvDef As PriceConversionDefinition

    Public Sub New(undmarket As UndMarketInfo, slideintervals As SlideIntervalResults, slideresults As SlideResults, afcresults As AFCResults, supported As RecordSupported)

        Me.SlideResults = slideresults
        Me.AFCResults = afcresults
        Me.Supported = supported

        UndExchangeID = undmarket.uExchangeID
        UndContractID = undmarket.uContractID
        UndContractDescription = undmarket.uContractDescription
        UndExpiry = undmarket.uExpiry
        UndMarketID = undmarket.uMarketID
        UndMarketDescription = undmarket.uContractDescription
        UndConvDef = undmarket.uConvDef

        Me.SlideIntervals = slideintervals

        ' Supported must be non-null here, since GetGroupID2 reads Supported.IsNotSupported. The
        ' key calls come last because they read the fields set above.
        UpdateID = GetUpdateID()
        GroupID = GetGroupID()
        GroupID2 = GetGroupID2()
        SortValue = GetSortValue()

    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("UpdateID = {0}, GroupID = {1}, GroupID2 = {2}, AccountNumber = {3}, UndExchangeID = {4}, UndContractID = {5}, UndExpiry = {6}, Greeks = {7}",
                             UpdateID, GroupID, GroupID2, "", UndExchangeID, UndContractID, UndExpiry, Me.SlideResults.ToString)
    End Function

    Private Function GetSortValue() As String
        ' With exchange EX, contract C1 and expiry 7 the sort key is _EX_C1_7, and UpdateID is the
        ' same text followed by _Net. The expiry is written without padding.
        Return String.Format("{0}_{1}_{2}_{3}", "", UndExchangeID, UndContractID, UndExpiry)
    End Function


    Private Function GetGroupID() As String
        Return String.Format("{0}_{1}_{2}", "", UndExchangeID, UndContractID)
    End Function

    Private Function GetGroupID2() As String
        Return String.Format("{0}_{1}", UndExpiry, Supported.IsNotSupported)
    End Function

    Private Function GetUpdateID() As String
        Return String.Format("{0}_{1}_{2}_{3}_{4}", "", UndExchangeID, UndContractID, UndExpiry, "Net")
    End Function
End Class
End Namespace
