' Builds net greek report rows at four levels: portfolio, underlying contract, contract month and
' single instrument month. Each level inherits the one above and derives four string keys from its
' own fields: an update key, two grouping keys and a sort key. Every constructor first runs its
' base constructor, which fills the keys using the base class's private helpers. It then assigns
' its extra fields and recomputes all four keys with its own helpers, so the most derived class's
' values are what remain. Greeks and support status pass unchanged down to the root.
Namespace Portfolio.Reports.VerticalGreekNetReport

    Friend Class PortfolioGroupRow

        Public UpdateID As String
        Public GroupID As String
        Public GroupID2 As String
        Public SortValue As String
        Public Greeks As GreekResults

        Public Supported As RecordSupported

        Public Sub New(ByVal greeks As GreekResults, ByVal supported As RecordSupported)
            Me.Greeks = greeks
            Me.Supported = supported


            ' These helpers are private, so each call binds to this class's version; derived
            ' constructors overwrite all four keys after this runs.
            Me.UpdateID = Me.GetUpdateID()
            Me.GroupID = GetGroupID()
            Me.GroupID2 = GetGroupID2()
            Me.SortValue = Me.GetSortValue


        End Sub


        Public Overrides Function toString() As String
            ' Account, exchange, contract, option type and expiry print blank here because the
            ' portfolio level holds none of them.
            Return String.Format("UpdateID = {0}, GroupID = {1}, GroupID2 = {2}, AccountNumber = {3}, ExchangeID = {4}, ContractID = {5},  FutureOption = {6}, Expiry = {7}, Greeks = {8}", Me.UpdateID, Me.GroupID, Me.GroupID2, "", "", "", "", "", Me.Greeks.toString)
        End Function

        Private Function GetSortValue() As String
            Return String.Format("0_{0}", "")
        End Function

        Private Function GetGroupID() As String
            Return String.Format("{0}", "")
        End Function


        Private Function GetGroupID2() As String
            Return "Net"
        End Function

        ''' <summary>
        ''' Every portfolio row gets the same update key, with the text PortfolioNet after an
        ''' underscore.
        ''' </summary>
        Private Function GetUpdateID() As String
            Return String.Format("{0}_{1}", "", "PortfolioNet")

        End Function
    End Class

    Friend Class ContractGroupRow
        Inherits PortfolioGroupRow
        Public UndExchangeID As String
        Public UndContractID As String
        Public UndContractDescription As String
        Public UndStrategyType As StrategyType

        Public Sub New(undexchangeid As String, undcontractid As String, undcontractdescription As String, undstrategytype As StrategyType, ByVal greeks As GreekResults, ByVal supported As RecordSupported)
            MyBase.New(greeks, supported)
            Me.UndExchangeID = undexchangeid
            Me.UndContractID = undcontractid
            Me.UndContractDescription = undcontractdescription
            Me.UndStrategyType = undstrategytype

            ' The base constructor built its keys before the underlying fields existed, so the
            ' keys are rebuilt here, after the four assignments above.
            Me.UpdateID = Me.GetUpdateID()
            Me.GroupID = GetGroupID()
            Me.GroupID2 = GetGroupID2()
            Me.SortValue = Me.GetSortValue

        End Sub

        Public Overrides Function toString() As String
            Return String.Format("UpdateID = {0}, GroupID = {1}, GroupID2 = {2}, AccountNumber = {3}, UndExchangeID = {4}, UndContractID = {5}, Greeks = {6}", Me.UpdateID, Me.GroupID, Me.GroupID2, "", Me.UndExchangeID, Me.UndContractID, Me.Greeks.toString)
        End Function

        Private Function GetSortValue() As String
            ' The enum formats by name, so exchange X and contract C give 0_Future_X_C_0.
            Return String.Format("0_{0}_{1}_{2}_{3}", CType(OptionsMath.FutureOptionType.Future, OptionsMath.FutureOptionType), Me.UndExchangeID, Me.UndContractID, 0)
        End Function

        Private Function GetGroupID() As String
            ' This value is reproduced by both deeper levels, so all rows for one underlying and
            ' strategy share this group key.
            Return String.Format("{0}_{1}_{2}", Me.UndExchangeID, Me.UndContractID, Me.UndStrategyType)
        End Function

        Private Function GetGroupID2() As String
            ' This is always 0_True, since a Boolean True formats as True.
            Return String.Format("0_{0}", True)
        End Function

        Private Function GetUpdateID() As String
            Return String.Format("{0}_{1}_{2}_{3}", Me.UndExchangeID, Me.UndContractID, Me.UndStrategyType, "Net")

        End Function
    End Class


    Friend Class ContractMonthGroupRow
        Inherits ContractGroupRow

        Public UndExpiry As Integer
        Public UndShortDescription As String

        Public Sub New(undexchangeid As String, undcontractid As String, undcontractdescription As String, undstrategytype As StrategyType, undshortdescription As String, undexpiry As Integer, ByVal greeks As GreekResults, ByVal supported As RecordSupported)
            MyBase.New(undexchangeid, undcontractid, undcontractdescription, undstrategytype, greeks, supported)

            Me.UndExpiry = undexpiry
            Me.UndShortDescription = undshortdescription

            ' The keys are recomputed after UndExpiry and UndShortDescription are set, replacing
            ' the contract-level keys set by the base constructor.
            Me.UpdateID = Me.GetUpdateID
            Me.GroupID = Me.GetGroupID()
            Me.GroupID2 = Me.GetGroupID2()
            Me.SortValue = Me.GetSortValue

        End Sub

        Public Overrides Function toString() As String
            Return String.Format("UpdateID = {0}, GroupID = {1}, GroupID2 = {2}, AccountNumber = {3}, UndExchangeID = {4}, UndContractID = {5}, UndExpiry = {6}, Greeks = {7}", Me.UpdateID, Me.GroupID, Me.GroupID2, "", Me.UndExchangeID, Me.UndContractID, Me.UndExpiry, Me.Greeks.toString)
        End Function

        Private Function GetSortValue() As String
            ' Padding UndExpiry to eight digits keeps text order equal to numeric order for
            ' non-negative expiries below 100000000; for example, 123 becomes 00000123.
            Return String.Format("0_{0}_{1}_{2}_{3}_{4}", CType(OptionsMath.FutureOptionType.Future, OptionsMath.FutureOptionType), Me.UndExchangeID, Me.UndContractID, Me.UndStrategyType, Me.UndExpiry.ToString("00000000"))
        End Function

        Private Function GetGroupID() As String
            Return String.Format("{0}_{1}_{2}", Me.UndExchangeID, Me.UndContractID, Me.UndStrategyType)
        End Function

        Private Function GetGroupID2() As String
            ' Support status is part of this key, so supported and unsupported rows of one expiry
            ' land in separate groups.
            Return String.Format("{0}_{1}_{2}", Me.UndExpiry, Me.UndShortDescription, Me.Supported.IsNotSupported)
        End Function

        Private Function GetUpdateID() As String
            ' The short description separates this update key from the contract-level one, which
            ' otherwise has the same pieces.
            Return String.Format("{0}_{1}_{2}_{3}_{4}", Me.UndExchangeID, Me.UndContractID, Me.UndShortDescription, Me.UndStrategyType, "Net")

        End Function

    End Class

    Friend Class MonthGroupRow
        Inherits ContractMonthGroupRow

        Public ExchangeID As String
        Public ContractID As String
        Public FutureOption As OptionsMath.FutureOptionType
        Public Expiry As Integer
        Public DTE As Nullable(Of Double)

        ''' <summary>
        ''' Instrument fields are kept apart from underlying fields: the underlying ones feed
        ''' grouping and sorting, and the instrument ones feed the update key.
        ''' </summary>
        Public Sub New(exchangeid As String, contractid As String, futureoption As OptionsMath.FutureOptionType, expiry As Integer, undexchangeid As String, undcontractid As String, undcontractdescription As String, undstrategytype As StrategyType, undshortdescription As String, undexpiry As Integer, dte As Nullable(Of Double), ByVal greeks As GreekResults, ByVal supported As RecordSupported)
            MyBase.New(undexchangeid, undcontractid, undcontractdescription, undstrategytype, undshortdescription, undexpiry, greeks, supported)

            Me.DTE = dte
            Me.ExchangeID = exchangeid
            Me.ContractID = contractid
            Me.FutureOption = futureoption
            Me.Expiry = expiry
            Me.Supported = supported

            Me.UpdateID = Me.GetUpdateID
            Me.GroupID = Me.GetGroupID()
            Me.GroupID2 = Me.GetGroupID2()
            Me.SortValue = Me.GetSortValue

        End Sub


        Public Overrides Function toString() As String
            Return String.Format("UpdateID = {0}, GroupID = {1}, GroupID2 = {2}, AccountNumber = {3}, ExchangeID = {4}, ContractID = {5},  FutureOption = {6}, Expiry = {7}, Greeks = {8}", Me.UpdateID, Me.GroupID, Me.GroupID2, "", Me.ExchangeID, Me.ContractID, Me.FutureOption, Me.Expiry, Me.Greeks.toString)
        End Function
        Private Function GetSortValue() As String
            ' Unlike the upper levels, this key starts with the instrument's own option type, not
            ' a 0 prefix. A null DTE sorts as zero, and 45.5 formats as 0000000045.5000, so
            ' numeric order holds for non-negative values.
            Return String.Format("{0}_{1}_{2}_{3}_{4}_{5}", Me.FutureOption, Me.UndExchangeID, Me.UndContractID, Me.UndStrategyType, Me.UndExpiry.ToString("00000000"), Me.DTE.GetValueOrDefault().ToString("0000000000.0000"))
        End Function
        ''' <summary>
        ''' This and GroupID2 match ContractMonthGroupRow exactly, so instrument rows fall under
        ''' their contract-month group.
        ''' </summary>
        Private Function GetGroupID() As String
            Return String.Format("{0}_{1}_{2}", Me.UndExchangeID, Me.UndContractID, Me.UndStrategyType)
        End Function
        Private Function GetGroupID2() As String
            Return String.Format("{0}_{1}_{2}", Me.UndExpiry, Me.UndShortDescription, Me.Supported.IsNotSupported)
        End Function
        Private Function GetUpdateID() As String
            ' The update key uses the instrument's identifiers with no Net suffix; exchange E,
            ' contract K and expiry 7 give E_K_7.
            Return String.Format("{0}_{1}_{2}", Me.ExchangeID, Me.ContractID, Me.Expiry)

        End Function
    End Class

End Namespace
