' Holds one report row for an underlying contract: its identifiers, price conversion definition,
' slide interval and slide results, AFC results and support flag, all fixed once constructed. The
' constructor stores every argument first and only then builds four underscore-joined string keys
' from those fields. Each key combines exchange, contract, market, expiry and strategy type at a
' different level of detail, for grouping, sorting and matching updates.
Imports DALLEDEX.Common

Namespace Portfolio.Reports.SlideReportContractMonth

    Friend Class GroupRow
        Public ReadOnly UpdateID As String
        Public ReadOnly GroupID As String
        Public ReadOnly GroupID2 As String
        Public ReadOnly SortValue As String
        Public ReadOnly UndConvDef As PriceConversionDefinition

        Public ReadOnly SlideIntervals As SlideIntervalResults
        Public ReadOnly Results As SlideResults

        Public ReadOnly UndExchangeID As String
        Public ReadOnly UndContractID As String
        Public ReadOnly UndMarketID As String
        Public ReadOnly UndStrategyType As StrategyType
        Public ReadOnly UndContDesc As String
        Public ReadOnly UndMarketDesc As String
        Public ReadOnly UndExpiry As Integer

        Public ReadOnly Supported As RecordSupported

        Public ReadOnly AFCResults As AFCResults

        Public Sub New(pundexchangeid As String,
                       pundcontractid As String, pundmarketid As String, pundstrategytype As StrategyType,
                       undcontractdescription As String, unddescription As String, pundexpiry As Integer,
                       pundconvdef As PriceConversionDefinition, slideintervalchangeresults As SlideIntervalResults,
                       slideresults As SlideResults, pafcresults As AFCResults, psupported As RecordSupported)
            SlideIntervals = slideintervalchangeresults
            Results = slideresults
            UndExchangeID = pundexchangeid
            UndContractID = pundcontractid
            UndMarketID = pundmarketid
            UndStrategyType = pundstrategytype
            UndContDesc = undcontractdescription
            UndMarketDesc = unddescription
            UndExpiry = pundexpiry
            UndConvDef = pundconvdef
            AFCResults = pafcresults
            Supported = psupported

            ' The key builders read the fields assigned above, so they must run last; called
            ' earlier they would see Nothing and a zero expiry.
            UpdateID = GetUpdateID()
            GroupID = GetGroupID()
            GroupID2 = GetGroupID2()
            SortValue = GetSortValue()
        End Sub

        Public Overrides Function ToString() As String
            Dim s As String = ""
            Try
                ' Calls ToString on the conversion definition, interval and result objects, so if
                ' any of them is Nothing the exception is traced and an empty string is returned.
                s = $"UpdateID = {UpdateID}, GroupID = {GroupID}, GroupID2 = {GroupID2}, SortValue = {SortValue}, UndExchangeID = {UndExchangeID}, " & _
                    $"UndContractID = {UndContractID}, UndContractDescription = {UndContDesc}, UndExpiry = {UndExpiry}, UndMarketDescription = {UndMarketDesc}, " & _
                    $"ConvDef = {UndConvDef.ToString()}, SlideIntervalChange = {SlideIntervals.ToString()}, Results = {Results.ToString()}"
            Catch ex As Exception
                TraceException(System.Diagnostics.TraceLevel.Error, ex, "", "")
            End Try
            Return s
        End Function

        Private Function GetSortValue() As String
            ' The expiry is padded to eight digits so that string order follows numeric order,
            ' e.g. expiry 202403 becomes "00202403" and sorts before 20240315.
            Return $"{UndExchangeID}_{UndContractID}_{UndExpiry.ToString("00000000")}_{UndStrategyType}"
        End Function

        Private Function GetGroupID() As String
            ' Leaves out market and expiry, so every row for the same exchange, contract and
            ' strategy type shares this key.
            Return $"{UndExchangeID}_{UndContractID}_{UndStrategyType}"
        End Function

        Private Function GetGroupID2() As String
            ' Keyed by expiry and market only, without exchange or contract.
            Return $"{UndExpiry}_{UndMarketID}_{UndStrategyType}"
        End Function

        Private Function GetUpdateID() As String
            ' Separates rows by market but not by expiry.
            Return $"{UndExchangeID}_{UndContractID}_{UndMarketID}_{UndStrategyType}"
        End Function

    End Class
End Namespace
