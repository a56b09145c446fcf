' Holds one read-only row of the monthly slide report for a single contract. The constructor
' copies the contract, result and support data it is given, and takes the underlying contract's
' ID, exchange, description, expiry and strategy type from the UndMarketInfo. It then builds four
' string keys from those fields. UpdateID identifies the row, GroupID picks the group the row sits
' in, GroupID2 gives a per-expiry subgroup for non-futures rows, and SortValue orders rows.
Namespace Portfolio.Reports.SlideReportMonth
Friend Class GroupRow
  Public ReadOnly UpdateID As String
  Public ReadOnly GroupID As String
  Public ReadOnly GroupID2 As String
  Public ReadOnly SortValue As String

  Public ReadOnly ExchangeID As String
  Public ReadOnly ContractID As String
  Public ReadOnly ContractDescription As String
  Public ReadOnly Expiry As Integer
  Public ReadOnly FutureOption As OptionsMath.FutureOptionType
  Public ReadOnly UndExchangeID As String
  Public ReadOnly UndContractID As String
  Public ReadOnly UndContractDescription As String
  Public ReadOnly UndExpiry As Integer
  Public ReadOnly SlideIntervals As SlideIntervalResults
  Public ReadOnly SlideResults As SlideResults
  Public ReadOnly AFCResults As AFCResults
  Public ReadOnly Supported As RecordSupported
  Public ReadOnly UndMarket As UndMarketInfo
  Public ReadOnly UndStrategyType As StrategyType

  Public Sub New(ByVal undmarket As UndMarketInfo,
                 ByVal exchangeid As String, ByVal contractid As String, ByVal contractdesc As String, ByVal expiry As Integer, ByVal futureoption As OptionsMath.FutureOptionType,
                 ByVal slideintervals As SlideIntervalResults, ByVal slideresults As SlideResults, ByVal afcresults As AFCResults, ByVal supported As RecordSupported)

    Me.UndMarket = undmarket
    ' undmarket is dereferenced here and again below, so it must not be Nothing or the constructor
    ' throws.
    Me.UndStrategyType = undmarket.uStrategyType
    Me.ExchangeID = exchangeid
    Me.ContractID = contractid
    Me.ContractDescription = contractdesc
    Me.Expiry = expiry
    Me.FutureOption = futureoption
    Me.SlideIntervals = slideintervals
    Me.SlideResults = slideresults
    Me.AFCResults = afcresults
    Me.UndContractID = undmarket.uContract.ContractID
    Me.UndContractDescription = undmarket.uContract.Display.Description(True)
    Me.UndExchangeID = undmarket.uContract.ExchangeID
    Me.UndExpiry = undmarket.uExpiry
    Me.Supported = supported
    ' The key builders read the fields set above, so these calls must stay last; moved earlier,
    ' they would format Nothing or 0 into the keys.
    Me.UpdateID = GetUpdateID()
    Me.GroupID = GetGroupID()
    Me.GroupID2 = GetGroupID2()
    Me.SortValue = GetSortValue()
  End Sub

  ''' <summary>
  ''' The key starts with the underlying contract, so rows order by underlying first. Expiry is
  ''' formatted without padding here.
  ''' </summary>
  Private Function GetSortValue() As String
    Return String.Format("{0}_{1}_{2}_{3}_{4}", Me.UndContractID, Me.ExchangeID, Me.ContractID, Me.Expiry, Me.UndStrategyType)
  End Function
  ''' <summary>
  ''' A FuturesAndCash row groups under its own exchange and contract; any other type groups under
  ''' its underlying. For example, exchange X, contract C and strategy S give "X_C_S".
  ''' </summary>
  Private Function GetGroupID() As String
    If Me.FutureOption = OptionsMath.FutureOptionType.FuturesAndCash Then
      Return String.Format("{0}_{1}_{2}",
                           Me.ExchangeID,
                           Me.ContractID,
                           Me.UndStrategyType)
    Else
      Return String.Format("{0}_{1}_{2}",
                           Me.UndExchangeID,
                           Me.UndContractID,
                           Me.UndStrategyType)
    End If
  End Function
  ''' <summary>
  ''' FuturesAndCash rows get an empty subgroup key. Other rows add the expiry padded to eight
  ''' digits, so 123 becomes "00000123".
  ''' </summary>
  Private Function GetGroupID2() As String
    If Me.FutureOption = OptionsMath.FutureOptionType.FuturesAndCash Then
      Return ""
    Else
      Return String.Format("{0}_{1}_{2}_{3}",
                           Me.Expiry.ToString("00000000"),
                           Me.ExchangeID,
                           Me.ContractID,
                           Me.UndStrategyType)
    End If
  End Function
  ''' <summary>
  ''' Exchange, contract, padded expiry and strategy make up the row's identity. Rows that differ
  ''' only in description or results share one UpdateID.
  ''' </summary>
  Private Function GetUpdateID() As String
    Return String.Format("{0}_{1}_{2}_{3}",
                         Me.ExchangeID,
                         Me.ContractID,
                         Me.Expiry.ToString("00000000"),
                         Me.UndStrategyType)
  End Function

  Public Overrides Function ToString() As String
    Dim s As String = ""
    Try
      ' AFCResults, Supported and UndExpiry are not part of this text. If SlideIntervals or
      ' SlideResults is Nothing, the .ToString calls throw.
      s = String.Format("UpdateID = {0}, " &
                        "GroupID = {1}, " &
                        "GroupID2 = {2}, " &
                        "SortValue = {3}, " &
                        "ExchangeID = {4}, " &
                        "ContractID = {5}, " &
                        "ContractDescription = {6}, " &
                        " Expiry = {7}, " &
                        "FutureOption = {8}, " &
                        "UndExchangeID = {9}, " &
                        "UndContractID = {10}, " &
                        "UndContractDescription = {11}, " &
                        " SlideIntervalChange = {12}, " &
                        "Results = {13}",
          Me.UpdateID, Me.GroupID, Me.GroupID2, Me.SortValue, Me.ExchangeID, Me.ContractID, Me.ContractDescription, Me.Expiry, Me.FutureOption, Me.UndExchangeID, Me.UndContractID, Me.UndContractDescription, Me.SlideIntervals.ToString, Me.SlideResults.ToString)
    Catch ex As Exception
      ' A formatting failure is traced at Error level, and the method returns the empty string it
      ' started with.
      modTrace.TraceException(TraceLevel.Error, ex, "", "")
    End Try
    Return s
  End Function
End Class

End Namespace
