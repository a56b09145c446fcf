' Holds one row of the account inventory report, built from a contract, its expiry and strike,
' call/put/net counts, underlying market info and greek results. The constructor copies these
' inputs into public fields, then derives four string keys from them: UpdateID, GroupID, GroupID2
' and SortValue. The keys read the already-assigned fields, so they must be computed last.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.OptionsMath.Util

Namespace Portfolio.Reports.AccountInventoryReport

    Friend Class GroupRow

        Public Sub New(contractValue As Contract, expiryDateValue As Integer, lastTradingDateValue As Date, strikeDisplayValue As String, strikeCashValue As Double?, callsValue As Integer, putsValue As Integer, netValue As Integer, undmarket As UndMarketInfo, greeksValue As GreekResults, supportedValue As RecordSupported)
            Contract = contractValue
            ExchangeID = contractValue.ExchangeID
            ContractID = contractValue.ContractID
            FutureOption = OptionsMath.Util.Modeling.GetFutureOption(contractValue.ContractType)
            ContractDescription = contractValue.Display.Description(True)
            ExpiryDate = expiryDateValue
            LastTradingDate = lastTradingDateValue
            StrikeDisplay = strikeDisplayValue
            StrikeCash = strikeCashValue
            Calls = callsValue
            Puts = putsValue
            Net = netValue
            UndContractID = undmarket.uContractID
            UndContractDescription = undmarket.uContractDescription
            UndExchangeID = undmarket.uExchangeID
            UndMarketID = undmarket.uMarketID
            UndMarketDescription = undmarket.uDescription
            UndStrategyType = undmarket.uStrategyType
            Greeks = greeksValue
            Supported = supportedValue
            ' These four calls read ExchangeID, FutureOption, ExpiryDate, StrikeCash and the Und*
            ' fields, so moving them above the assignments would build keys from empty values.
            UpdateID = GetUpdateID()
            GroupID = GetGroupID()
            GroupID2 = GetGroupID2()
            SortValue = GetSortValue()
        End Sub

        Public Contract As Contract

        Public Overrides Function ToString() As String
            ' AccountNumber is always printed empty, because the row carries no account field.
            Return $"UpdateID = {UpdateID}, GroupID = {GroupID}, GroupID2 = {GroupID2}, AccountNumber = {""}, ExchangeID = {ExchangeID}, ContractID = {ContractID},  FutureOption = {FutureOption}, Expiry = {ExpiryDate}, StrikeDisplay = {StrikeDisplay}, StrikeCash = {StrikeCash}, Calls = {Calls}, Puts = {Puts}, Net = {Net}, Greeks = {Greeks.ToString()}, UndExchangeID = {UndExchangeID}, UndContractID = {UndContractID}"
        End Function

        Public UpdateID As String
        Public GroupID As String
        Public GroupID2 As String
        Public SortValue As String
        Public ExchangeID As String
        Public ContractID As String
        Public ContractDescription As String
        Public FutureOption As OptionsMath.FutureOptionType
        Public ExpiryDate As Integer
        Public LastTradingDate As Date
        Public StrikeDisplay As String
        Public StrikeCash As Double?
        Public Calls As Integer
        Public Puts As Integer
        Public Net As Integer
        Public Greeks As GreekResults

        Public Supported As RecordSupported
        Public UndContractID As String
        Public UndContractDescription As String
        Public UndExchangeID As String
        Public UndMarketID As String
        Public UndMarketDescription As String
        Public UndStrategyType As StrategyType

        ''' <summary>
        ''' Zero-padding gives fixed widths, so string order matches numeric order for non-negative
        ''' values that fit. For example, ExpiryDate 315 becomes "00000315" and a strike of 12.5
        ''' becomes "0000000012.50". A null StrikeCash sorts as 0.
        ''' </summary>
        Private Function GetSortValue() As String
            Return $"{UndExchangeID}_{UndContractID}_{UndStrategyType}_{FutureOption}_{ExchangeID}_{ContractID}_{ExpiryDate.ToString("00000000")}_{StrikeCash.GetValueOrDefault.ToString("0000000000.00")}"
        End Function

        ''' <summary>
        ''' Rows that share the underlying exchange, contract and strategy type get the same
        ''' GroupID.
        ''' </summary>
        Private Function GetGroupID() As String
            Return $"{UndExchangeID}_{UndContractID}_{UndStrategyType}"
        End Function

        ''' <summary>
        ''' Futures and options get different prefixes, F_ and O_. Option keys embed the last
        ''' trading date in yyyy-MM-dd HH:mm:ss form, so string order follows date order.
        ''' </summary>
        Private Function GetGroupID2() As String
            If FutureOption = OptionsMath.FutureOptionType.FutureType Then
                Return $"F_{ExchangeID}_{ContractID}"
            Else
                Return $"O_{LastTradingDate.ToString("yyyy-MM-dd HH:mm:ss")}_{ExchangeID}_{ContractID}"
            End If
        End Function

        ''' <summary>
        ''' A future's key leaves out the strike, so each future expiry gets one key. An option's
        ''' key adds StrikeDisplay, so each strike gets its own key.
        ''' </summary>
        Private Function GetUpdateID() As String
            If FutureOption = OptionsMath.FutureOptionType.FutureType Then
                Return $"{ExchangeID}_{ContractID}_{ExpiryDate}"
            Else
                Return $"{ExchangeID}_{ContractID}_{ExpiryDate}_{StrikeDisplay}"
            End If
        End Function

    End Class

End Namespace
