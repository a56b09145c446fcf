' Holds one read-only row for a group of in-portfolio records: the underlying exchange, contract,
' description, strategy type, slide results and support state. The constructor stores these inputs
' and then derives four text keys from the exchange, contract and strategy type. No member can
' change after construction. ToString builds a diagnostic summary and, if that fails, traces the
' exception instead of throwing.
Imports DALLEDEX.T4TraceListener

Namespace Portfolio.Reports.SlideReportContract

    ''' <summary>
    ''' An entry in a GroupBox of In-Portfolio records
    ''' </summary>
    Friend Class GroupRow

#Region " Private Data "

        ''' <summary>
        ''' UpdateID, GroupID2 and SortValue all hold the same exchange_contract_strategy text.
        ''' GroupID leaves out the strategy, so rows for one contract share a GroupID but are split
        ''' by strategy under GroupID2.
        ''' </summary>
        Public ReadOnly UpdateID As String
        Public ReadOnly GroupID As String
        Public ReadOnly GroupID2 As String
        Public ReadOnly SortValue As String
        Public ReadOnly UndExchangeID As String
        Public ReadOnly UndContractID As String
        Public ReadOnly UndContractDesription As String
        Public ReadOnly UndStrategyType As StrategyType
        Public ReadOnly SlideIntervals As SlideIntervalResults
        Public ReadOnly SlideResults As SlideResults
        Public ReadOnly Supported As RecordSupported

#End Region

#Region " Construction "

        Public Sub New(ByVal undexchangeid As String, _
                       ByVal undcontractid As String, _
                       ByVal undcontractdescription As String, _
                       ByVal undstrategytype As StrategyType, _
                       ByVal slideintervals As SlideIntervalResults, _
                       ByVal slideresults As SlideResults, _
                       ByVal supported As RecordSupported)
            Me.SlideIntervals = slideintervals
            Me.SlideResults = slideresults
            Me.UndContractID = undcontractid
            Me.UndExchangeID = undexchangeid
            Me.UndContractDesription = undcontractdescription
            Me.UndStrategyType = undstrategytype
            Me.Supported = supported
            ' The keys are derived last because each Get function reads UndExchangeID,
            ' UndContractID and UndStrategyType, which would still be unset if these lines moved
            ' above the assignments.
            Me.UpdateID = GetUpdateID()
            Me.GroupID = GetGroupID()
            Me.GroupID2 = GetGroupID2()
            Me.SortValue = GetSortValue()
        End Sub

        Private Function GetSortValue() As String
            Return String.Format("{0}_{1}_{2}", UndExchangeID, UndContractID, UndStrategyType)
        End Function

        Private Function GetGroupID() As String
            ' Exchange "E" and contract "C" give "E_C".
            Return String.Format("{0}_{1}", UndExchangeID, UndContractID)
        End Function

        Private Function GetGroupID2() As String
            ' With the same inputs and strategy type S, this gives "E_C_S", where S is the default
            ' string form of UndStrategyType.
            Return String.Format("{0}_{1}_{2}", UndExchangeID, UndContractID, UndStrategyType)
        End Function

        Private Function GetUpdateID() As String
            Return String.Format("{0}_{1}_{2}", UndExchangeID, UndContractID, UndStrategyType)
        End Function

#End Region

#Region " Public Interface "

        Public Overrides Function ToString() As String
            ' Starting empty means any failure below returns "" rather than a partial string.
            Dim s = ""
            Try
                ' If SlideIntervals or SlideResults is Nothing, its ToString call throws, and the
                ' Catch traces the exception at Error level.
                s = String.Format("UpdateID = {0}, GroupID = {1}, GroupID2 = {2},  SortValue = {3}, " & _
                                  "UndExchangeID = {4}, UndContractID = {5}, UndContractDescription = {6}, " & _
                                  "SlideIntervalChangeResults = {7}, Results = {8}", UpdateID, GroupID, GroupID2, SortValue, _
                                  UndExchangeID, UndContractID, UndContractDesription, _
                                  SlideIntervals.ToString, SlideResults.ToString)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return s
        End Function

#End Region

    End Class

End Namespace
