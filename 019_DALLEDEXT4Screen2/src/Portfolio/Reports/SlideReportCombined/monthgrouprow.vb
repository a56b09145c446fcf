' Represents one option month under an underlying. Alongside the underlying fields copied from
' UndMarketInfo, it records the option's own exchange, contract, option type, expiry and days to
' expiry. Its GroupID and GroupID2 are built exactly as in ContractMonthGroupRow, so it shares
' both keys with the row for its underlying expiry, while SortValue and UpdateID add option-level
' detail.
Namespace Portfolio.Reports.SlideReportCombined
Friend Class MonthGroupRow
    Inherits GroupRowBase

    Public UndExchangeID As String
    Public UndContractID As String
    Public UndContractDescription As String

    Public UndExpiry As Integer
    Public UndMarketID As String
    Public UndMarketDescription As String
    Public UndConvDef As PriceConversionDefinition

    Public ExchangeID As String
    Public ContractID As String
    Public FutureOption As OptionsMath.FutureOptionType
    Public Expiry As Integer
    Public DTE As Double

    ''' <summary>
    ''' Leaves every key string and result field at Nothing; only the full constructor computes the
    ''' keys.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(undmarket As UndMarketInfo, exchangeid As String, contractid As String, futureoption As OptionsMath.FutureOptionType, expiry As Integer, dte As Double, _
                   slideintervals As SlideIntervalResults, slideresults As SlideResults, afcresults As AFCResults, supported As RecordSupported)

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
        Me.ExchangeID = exchangeid
        Me.ContractID = contractid
        Me.FutureOption = futureoption
        Me.Expiry = expiry
        Me.DTE = dte

        Me.Supported = supported

        UpdateID = GetUpdateID()
        GroupID = GetGroupID()
        GroupID2 = GetGroupID2()
        SortValue = GetSortValue()

    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("UpdateID = {0}, GroupID = {1}, GroupID2 = {2}, AccountNumber = {3}, ExchangeID = {4}, ContractID = {5},  FutureOption = {6}, Expiry = {7}, Greeks = {8}",
                            UpdateID, GroupID, GroupID2, "", ExchangeID, ContractID, FutureOption, Expiry, Me.SlideResults.ToString)
    End Function

    ''' <summary>
    ''' DTE is zero-padded to three integer digits and two decimals, so 12.3 becomes 012.30 and 5
    ''' becomes 005.00. This keeps text order equal to numeric order for non-negative values below
    ''' 1000.
    ''' </summary>
    Private Function GetSortValue() As String
        Return String.Format("{0}_{1}_{2}_{3}_{4}_{5:000.00}_{6}_{7}", "", UndExchangeID, UndContractID, UndExpiry, FutureOption, DTE, ExchangeID, ContractID)
    End Function


    Private Function GetGroupID() As String
        Return String.Format("{0}_{1}_{2}", "", UndExchangeID, UndContractID)
    End Function

    Private Function GetGroupID2() As String
        Return String.Format("{0}_{1}", UndExpiry, Supported.IsNotSupported)
    End Function

    Private Function GetUpdateID() As String
        ' Unlike the other row types, this key has no Net suffix and uses the option's own
        ' identifiers, for example _EX2_C2_7.
        Return String.Format("{0}_{1}_{2}_{3}", "", ExchangeID, ContractID, Expiry)
    End Function
End Class
End Namespace
