' Decides whether a market, or an account paired with a market, can be handled, and turns each
' failure into a grouped row for the report. RecordSupported is built only through its factory
' methods. It runs the account check first and then the market checks, stopping at the first
' failure. For that failure it records a reason, a message in Detail, a Market or Account type and
' an UpdateID key. ExclusionRow wraps a RecordSupported, grouping by its type name, and
' MarketExclusionRow fills the second group key, the sort key and the header text from the market
' and its underlying.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports DALLEDEX.APIPlus
Imports DALLEDEX.OptionsMath
Imports DALLEDEX.OptionsMath.Util.Modeling


Namespace Portfolio.Reports
''' <summary>
''' Both constructors are private, so instances come only from CreateRecordSupported, and their
''' state is assigned only while being constructed.
''' </summary>
Friend Class RecordSupported
    Implements IEquatable(Of RecordSupported)

    ''' <summary>
    ''' False means supported; through ToString this name also becomes ExclusionRow.GroupID.
    ''' </summary>
    Public Enum NotSupportedType
        [False]
        Market
        Account
    End Enum
    ''' <summary>
    ''' GetEnumAttributeDescription reads these Description attributes to build the leading words of
    ''' Detail.
    ''' </summary>
    Public Enum ReasonType
        [False]
        <Description("Underlying Futures Price")> UndMarket
        <Description("Analysis Series")> AnalysisSeriesRequired
        <Description("Configure Month's Volatility")> ConfigureMonthsVolatility
        <Description("CSO")> CSO
        <Description("Skew Required")> NoSkew
    End Enum

    Private mbNotSupported As Boolean = False
    Private meReason As ReasonType = ReasonType.False
    Private msDetail As String = ""
    ''' <summary>
    ''' Stays empty for supported records, because every branch that assigns it also flags the
    ''' record as not supported; Equals and GetHashCode depend on this.
    ''' </summary>
    Private msUpdateID As String = ""
    Private msMarketDescription As String = ""
    Private meNotSupportedType As NotSupportedType = NotSupportedType.False

    Public Shared Function CreateRecordSupported(marketinfo As MarketInfo) As RecordSupported
        Return New RecordSupported(marketinfo)
    End Function
    Public Shared Function CreateRecordSupported(accountinfo As AccountInfo, marketinfo As MarketInfo) As RecordSupported
        Return New RecordSupported(accountinfo, marketinfo)
    End Function
    Private Sub New(marketinfo As MarketInfo)
        InitMarketInfo(marketinfo)
    End Sub
    Private Sub New(accountinfo As AccountInfo, marketinfo As MarketInfo)
        InitAccountInfo(accountinfo)
        ' An account in By Market mode ends the checks, so the market is never examined and Detail
        ' keeps the account message.
        If IsNotSupported Then Return
        InitMarketInfo(marketinfo)
    End Sub
    ''' <summary>
    ''' If an exception is thrown here, for example because accountinfo is Nothing, it is traced and
    ''' swallowed, and the record stays marked as supported.
    ''' </summary>
    Private Sub InitAccountInfo(accountinfo As AccountInfo)
        Try
            If accountinfo.Mode = AccountMode.ByMarket Then
                msUpdateID = accountinfo.AccountID
                msDetail = String.Format(ResourceManager.GetResourceString(Me.GetType,"{0} ({1}) account mode ""By Market"" is not supported."), accountinfo.AccountNumber, accountinfo.AccountName)
                meNotSupportedType = NotSupportedType.Account
                mbNotSupported = True
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
    Private Sub InitMarketInfo(marketinfo As MarketInfo)
        Try
            If marketinfo IsNot Nothing Then
                msMarketDescription = marketinfo.Description
                ' This is the default text for a supported record, and whichever check below fails
                ' overwrites it.
                msDetail = "Record Supported " + marketinfo.Description
                ' Only futures-style options have their volatility profile checked. If
                ' TryGetProfile finds no profile for the expiry, none of the three profile reasons
                ' applies.
                If Not mbNotSupported AndAlso marketinfo.FutureOption = FutureOptionType.FuturesStyle Then
                    Dim profile As APIPlus.VolatilityProfileBase = Nothing
                    If marketinfo.Contract.AnalyzerSeries.TryGetProfile(marketinfo.Expiry, profile) Then
                        ' A missing or empty profile is reported per contract under the key
                        ' ExchangeID_ContractID, so every expiry of that contract shares one
                        ' UpdateID.
                        If profile Is Nothing OrElse profile.IsEmpty Then
                            msUpdateID = marketinfo.ExchangeID + "_" + marketinfo.ContractID
                            meReason = ReasonType.AnalysisSeriesRequired
                            Dim sReason As String = String.Format("{0} required for", APIPlus.Util.GetEnumAttributeDescription(meReason))
                            msDetail = String.Format("{0} {1}", ResourceManager.GetResourceString(Me.GetType(), sReason), marketinfo.ContractDescription)
                            meNotSupportedType = NotSupportedType.Market
                            mbNotSupported = True
                        Else
                            ' An auto series with no knots counts as having no skew. Because this
                            ' test runs before IsConfigured, a profile that fails both tests is
                            ' reported as NoSkew.
                            If profile.Series.IsAuto AndAlso profile.Config.Knots.Count = 0 Then
                                msUpdateID = marketinfo.MarketID
                                meReason = ReasonType.NoSkew
                                Dim sReason As String = String.Format("{0} for", APIPlus.Util.GetEnumAttributeDescription(meReason))
                                msDetail = String.Format("Series {0} / {1} {2} ( {3} )", _
                                      profile.Series.Config.Name, _
                                      ResourceManager.GetResourceString(Me.GetType(), sReason), _
                                      GetExpiryDateDisplay(marketinfo.Expiry), _
                                      marketinfo.Description)
                                meNotSupportedType = NotSupportedType.Market
                                mbNotSupported = True
                            ElseIf Not profile.IsConfigured Then
                                msUpdateID = marketinfo.MarketID
                                meReason = ReasonType.ConfigureMonthsVolatility
                                Dim sReason As String = String.Format("{0} for", APIPlus.Util.GetEnumAttributeDescription(meReason))
                                msDetail = String.Format("Series {0} / {1} {2} ( {3} )", _
                                    profile.Series.Config.Name, _
                                    ResourceManager.GetResourceString(Me.GetType(), sReason), _
                                    GetExpiryDateDisplay(marketinfo.Expiry), _
                                    marketinfo.Description)
                                meNotSupportedType = NotSupportedType.Market
                                mbNotSupported = True
                            End If
                        End If
                    End If
                End If

                ' This runs for any market type that has passed so far: if the underlying has no
                ' at-the-money cash price, the record is flagged and keyed by the underlying
                ' market ID. Unlike the other reasons, the leading text here does not go through
                ' the resource lookup; only the trailing advice does.
                If Not mbNotSupported AndAlso Not GetAtTheMoneyCash(marketinfo.UndMarketID).HasValue Then
                    msUpdateID = marketinfo.UndMarketID
                    meReason = ReasonType.UndMarket
                    Dim sReason As String = String.Format("{0} required for", APIPlus.Util.GetEnumAttributeDescription(ReasonType.UndMarket))
                    msDetail = String.Format("{0} {1}. {2}", sReason, marketinfo.UndMarketID, ResourceManager.GetResourceString(Me.GetType(), "Set futures price manually"))
                    meNotSupportedType = NotSupportedType.Market
                    mbNotSupported = True
                End If
            End If
        Catch ex As Exception
            ' If a call fails part way through, any fields already assigned keep their values, so
            ' Detail may still hold the default text.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
    Public ReadOnly Property IsNotSupported() As Boolean
        Get
            Return mbNotSupported
        End Get
    End Property
    Public ReadOnly Property Type() As NotSupportedType
        Get
            Return meNotSupportedType
        End Get
    End Property
    Public ReadOnly Property Reason() As ReasonType
        Get
            Return meReason
        End Get
    End Property
    Public ReadOnly Property Detail() As String
        Get
            Return msDetail
        End Get
    End Property
    Public ReadOnly Property UpdateID() As String
        Get
            Return msUpdateID
        End Get
    End Property
    Public ReadOnly Property MarketDescription() As String
        Get
            Return msMarketDescription
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return msDetail
    End Function
    ''' <summary>
    ''' Returns true for the same instance, when neither record is flagged not supported, or when
    ''' the UpdateIDs match. So all supported records compare equal, and they also hash alike
    ''' because their UpdateID stays empty. Two unsupported records keyed M1 are equal even when
    ''' their reasons differ.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim bResult As Boolean = False
        Try
            If obj IsNot Nothing Then
                Dim supported = TryCast(obj, RecordSupported)
                If supported IsNot Nothing AndAlso _
                    (Not (supported IsNot Me AndAlso (supported.IsNotSupported OrElse Me.IsNotSupported)) OrElse _
                    supported.UpdateID.Equals(UpdateID)) Then
                    bResult = True
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return bResult
    End Function
    ''' <summary>
    ''' Passes through the Object overload so that both equality paths give the same answer.
    ''' </summary>
    Public Overloads Function Equals1(other As RecordSupported) As Boolean Implements IEquatable(Of RecordSupported).Equals
        Return Me.Equals(CType(other, Object))
    End Function
    Public Overrides Function GetHashCode() As Integer
        Return UpdateID.GetHashCode
    End Function
End Class

''' <summary>
''' Base for report rows that list excluded records. GroupID groups rows by the type name, Market or
''' Account, while GroupID2 and SortValue come from the subclass.
''' </summary>
Friend MustInherit Class ExclusionRow
    Implements IEquatable(Of ExclusionRow)

    Public ReadOnly GroupID2 As String
    Public ReadOnly SortValue As String
    Public ReadOnly Supported As RecordSupported

    Public MustOverride ReadOnly Property GroupHeader1 As String
    Public MustOverride ReadOnly Property GroupHeader2 As String

    Public ReadOnly Property UpdateID As String
        Get
            Return Supported.UpdateID
        End Get
    End Property
    Public ReadOnly Property GroupID As String
        Get
            Return Supported.Type.ToString
        End Get
    End Property
    Protected Sub New(poSupported As RecordSupported, psGroupID2 As String, psSortValue As String)
        Supported = poSupported
        GroupID2 = psGroupID2
        SortValue = psSortValue
    End Sub
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim row = TryCast(obj, ExclusionRow)
        Return Me.Equals1(row)
    End Function
    ''' <summary>
    ''' Equality uses Type and Detail, not UpdateID, so rows with the same message merge even when
    ''' their keys differ. Equal rows share a Detail, which keeps GetHashCode consistent with this.
    ''' </summary>
    Public Overloads Function Equals1(other As ExclusionRow) As Boolean Implements IEquatable(Of ExclusionRow).Equals
        If other IsNot Nothing Then
            Return Supported.Type.Equals(other.Supported.Type) AndAlso Supported.Detail.Equals(other.Supported.Detail)
        End If
        Return False
    End Function
    Public Overrides Function GetHashCode() As Integer
        Return Supported.Detail.GetHashCode
    End Function
End Class
Friend Class MarketExclusionRow
    Inherits ExclusionRow

    Public ReadOnly ExchangeID As String
    Public ReadOnly ContractID As String
    Public ReadOnly ContractDescription As String
    Public ReadOnly FutureOption As FutureOptionType
    Public ReadOnly ExpiryDate As Integer
    Public ReadOnly UndExchangeID As String
    Public ReadOnly UndContractID As String
    Public ReadOnly UndContractDescription As String
    Public ReadOnly UndExpiryDate As Integer
    Public ReadOnly ProfileInfo As String

    Public Sub New(market As MarketInfo, und As UndMarketInfo, poSupported As RecordSupported, psProfileInfo As String)
        ' GroupID2 is uExchangeID_uContractID, and SortValue is
        ' uContractID_ExchangeID_ContractID_expiry with the expiry zero-padded to eight digits.
        ' For example, an expiry of 123 becomes 00000123, so sorting the text follows numeric
        ' order for non-negative values of up to eight digits.
        MyBase.New(poSupported, String.Format("{0}_{1}", und.uExchangeID, und.uContractID), String.Format("{0}_{1}_{2}_{3:00000000}", und.uContractID, market.ExchangeID, market.ContractID, market.Expiry))
        ExchangeID = market.ExchangeID
        ContractID = market.ContractID
        ContractDescription = market.ContractDescription
        FutureOption = market.FutureOption
        ExpiryDate = market.Expiry
        UndExchangeID = und.uExchangeID
        UndContractID = und.uContractID
        UndContractDescription = und.uContractDescription
        UndExpiryDate = und.uExpiry
        Me.ProfileInfo = psProfileInfo

    End Sub

    Public Sub New(contract As APIPlus.Contract, piExpiryDate As Integer, und As UndMarketInfo, poSupported As RecordSupported, psProfileInfo As String)
        ' Builds the same keys from a contract and an explicit expiry, taking the description from
        ' the contract's display and mapping its ContractType through GetFutureOption.
        MyBase.New(poSupported, String.Format("{0}_{1}", und.uExchangeID, und.uContractID), String.Format("{0}_{1}_{2}_{3:00000000}", und.uContractID, contract.ExchangeID, contract.ContractID, piExpiryDate))
        ExchangeID = contract.ExchangeID
        ContractID = contract.ContractID
        ContractDescription = contract.Display.Description(True)
        FutureOption = GetFutureOption(contract.ContractType)
        ExpiryDate = piExpiryDate
        UndExchangeID = und.uExchangeID
        UndContractID = und.uContractID
        UndContractDescription = und.uContractDescription
        UndExpiryDate = und.uExpiry
        Me.ProfileInfo = psProfileInfo
    End Sub
    Public Overrides Function ToString() As String
        Return String.Format("UpdateID = {0}, GroupID = {1}, GroupID2 = {2},  ExchangeID = {3}, ContractID = {4},  FutureOption = {5}, Expiry = {6},  UndExchangeID = {7}, UndContractID = {8}, UndExpiry = {9}", _
                  UpdateID, GroupID, GroupID2, ExchangeID, ContractID, FutureOption, ExpiryDate, UndExchangeID, UndContractID, UndExpiryDate)
    End Function

    Public Overrides ReadOnly Property GroupHeader1 As String
        Get
            Return ResourceManager.GetResourceString(Me.GetType, "Markets")
        End Get
    End Property
    Public Overrides ReadOnly Property GroupHeader2 As String
        Get
            ' A missing underlying price is headed by the underlying contract only, with a
            ' localized Underlying prefix.
            If Supported.Reason = RecordSupported.ReasonType.UndMarket Then
                Return String.Format("{2} - {0}({1})", _
                                     UndContractDescription, UndContractID, ResourceManager.GetResourceString(Me.GetType,"Underlying")).Trim
            Else
                Dim sFutureOption As String = ""
                ' Unless the style is NotApplicable, the header starts with the localized option
                ' style name followed by " - ".
                If FutureOption <> FutureOptionType.NotApplicable Then
                    sFutureOption = String.Format("{0} - ", ResourceManager.GetResourceString(Me.GetType,FutureOption.ToString))
                End If
                ' When the contract description is blank, the underlying's description, ID and
                ' expiry are used instead. An expiry of zero or less leaves out the date, and Trim
                ' removes the trailing space left when ProfileInfo is empty.
                If Not String.IsNullOrWhiteSpace(ContractDescription) Then
                    If (ExpiryDate > 0) Then
                        Return String.Format("{0}{1}({2}) {3} {4}", sFutureOption, ContractDescription, ContractID, GetExpiryDateDisplay(ExpiryDate), ProfileInfo).Trim
                    Else
                        Return String.Format("{0}{1}({2}) {3}", sFutureOption, ContractDescription, ContractID, ProfileInfo).Trim
                    End If
                Else
                    If (UndExpiryDate > 0) Then
                        Return String.Format("{0}{1}({2}) {3} {4}", sFutureOption, UndContractDescription, UndContractID, GetExpiryDateDisplay(UndExpiryDate), ProfileInfo).Trim
                    Else
                        Return String.Format("{0}{1}({2}) {3}", sFutureOption, UndContractDescription, UndContractID, ProfileInfo).Trim
                    End If
                End If

            End If

        End Get
    End Property
End Class
End Namespace
