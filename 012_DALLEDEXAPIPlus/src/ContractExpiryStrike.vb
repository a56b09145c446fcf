''' <summary>Provides a class to aggregate the Call and Put markets for a particular strike.</summary>
Public Class ContractExpiryStrike
    Implements IComparable
    Implements IComparable(Of ContractExpiryStrike)

    ''' <summary>
    ''' The call and put slots are filled separately, by the constructor and by AddMarket. Either
    ''' slot may stay Nothing.
    ''' </summary>
    Private moPut As Market
    Private moCall As Market
    ''' <summary>
    ''' Set once from the first market given. The strike, date and display members all read from it.
    ''' </summary>
    Public ReadOnly CallOrPutMarket As Market 'could be market call, market put

    Public ReadOnly Property PutMarket() As Market
        Get
            Return moPut
        End Get
    End Property

    Public ReadOnly Property CallMarket() As Market
        Get
            Return moCall
        End Get
    End Property

    ''' <summary>Call or Put has: SELF.StrikePrice.GetValueOrDefault</summary>
    Public ReadOnly Property StrikePrice() As Price
        Get
            ' A market with no strike price gives the default Price value.
            Return CallOrPutMarket.StrikePrice.GetValueOrDefault
        End Get
    End Property

    ''' <summary>Call or Put has: SELF.LastTradingDate</summary>
    Public ReadOnly Property LastTradingDate() As Date
        Get
            Return CallOrPutMarket.LastTradingDate
        End Get
    End Property

    ''' <summary>Call or Put has: SELF.ExpiryDate</summary>
    Public ReadOnly Property ExpiryDate() As Integer
        Get
            Return CallOrPutMarket.ExpiryDate
        End Get
    End Property

    ''' <summary>Call or Put has: SELF.GetExpiryDate</summary>
    Public Function GetExpiryDate() As Date
        Return CallOrPutMarket.GetExpiryDate
    End Function

    ''' <summary>
    ''' Any CallPutType other than Call or Put returns Nothing.
    ''' </summary>
    Public Function GetMarket(ByVal penCallPut As CallPutType) As Market
        If penCallPut = CallPutType.Call Then Return moCall
        If penCallPut = CallPutType.Put Then Return moPut
        Return Nothing
    End Function

    ''' <summary>
    ''' The strike turned into a cash value. All ordering and lookup of strikes uses this number.
    ''' </summary>
    Public ReadOnly StrikeCash As Double

    Friend Sub New(ByVal poMarket As Market)
        Me.CallOrPutMarket = poMarket

        ' A market that is neither a call nor a put leaves both slots empty, but it is still used
        ' as CallOrPutMarket.
        If poMarket.ContractType = ContractType.Call Then
            moCall = poMarket
        ElseIf poMarket.ContractType = ContractType.Put Then
            moPut = poMarket
        End If

        ' The strike is priced against the underlying market, or the market itself when there is
        ' none, so strikes on one underlying compare in one cash scale.
        Dim loPrice As Price = Price.FromStrike(poMarket.GetUnderlyingOrSelf, poMarket.StrikeDetails, poMarket.Contract.Details.Strike)
        Dim ldStrikeCash As Double = CDbl(loPrice.ToCash(poMarket.GetUnderlyingOrSelf))
        Me.StrikeCash = ldStrikeCash
    End Sub

    ''' <summary>
    ''' Fills the matching slot. A second, different market for the same side replaces the first and
    ''' only writes an error trace.
    ''' </summary>
    Friend Sub AddMarket(ByVal poMarket As Market)
        If poMarket.ContractType = ContractType.Call Then
            If moCall IsNot Nothing AndAlso moCall IsNot poMarket Then
                Trace.WriteLine(String.Format("ContractExpiryStrike::AddMarket Call already set! Existing: {0}, New: {1}", moCall.MarketID, poMarket.MarketID), "Error")
            End If
            moCall = poMarket
        ElseIf poMarket.ContractType = ContractType.Put Then
            If moPut IsNot Nothing AndAlso moPut IsNot poMarket Then
                Trace.WriteLine(String.Format("ContractExpiryStrike::AddMarket Put already set! Existing: {0}, New: {1}", moPut.MarketID, poMarket.MarketID), "Error")
            End If
            moPut = poMarket
        End If
    End Sub

    ''' <summary>Returns the expiry date and the strike display.</summary>
    Public Overrides Function ToString() As String
        Return String.Format("[{0}, {1}]", CallOrPutMarket.ExpiryDate, Price.ToStrikeDisplay(CallOrPutMarket.GetUnderlyingOrSelf, CallOrPutMarket.StrikePrice))
    End Function

    ''' <summary>
    ''' Null sorts first. Otherwise strikes order by cash value, and equal cash values compare as
    ''' equal.
    ''' </summary>
    Public Function CompareTo(ByVal other As ContractExpiryStrike) As Integer Implements IComparable(Of ContractExpiryStrike).CompareTo
        If other Is Nothing Then Return 1
        Return Me.StrikeCash.CompareTo(other.StrikeCash)
    End Function

#Region " IComparable Members:"

    ''' <summary>
    ''' Also accepts a bare Double, so a strike can be compared to a cash value directly. Null or
    ''' any other type is treated as 0.
    ''' </summary>
    Public Function CompareTo1(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim lnStrike As Double

        If TypeOf obj Is ContractExpiryStrike Then
            lnStrike = DirectCast(obj, ContractExpiryStrike).StrikeCash
        ElseIf TypeOf obj Is Double Then
            lnStrike = DirectCast(obj, Double)
        End If

        Return Me.StrikeCash.CompareTo(lnStrike)
    End Function

#End Region

    Friend Class Comparer
        Implements IComparer(Of ContractExpiryStrike)
        Implements IComparer

        ''' <summary>
        ''' Nulls sort before any strike; two nulls are equal.
        ''' </summary>
        Public Function Compare(ByVal x As ContractExpiryStrike, ByVal y As ContractExpiryStrike) As Integer Implements IComparer(Of ContractExpiryStrike).Compare
            If x Is Nothing AndAlso y Is Nothing Then Return 0
            If y Is Nothing Then Return 1
            If x Is Nothing Then Return -1
            Return x.StrikeCash.CompareTo(y.StrikeCash)
        End Function

        ''' <summary>
        ''' Works like CompareTo1 on both sides: a strike gives its StrikeCash, a Double is used as
        ''' is, and anything else counts as 0.
        ''' </summary>
        Public Function Compare1(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim lnX As Double
            Dim lnY As Double

            If TypeOf x Is ContractExpiryStrike Then
                lnX = DirectCast(x, ContractExpiryStrike).StrikeCash
            ElseIf TypeOf x Is Double Then
                lnX = DirectCast(x, Double)
            End If

            If TypeOf y Is ContractExpiryStrike Then
                lnY = DirectCast(y, ContractExpiryStrike).StrikeCash
            ElseIf TypeOf y Is Double Then
                lnY = DirectCast(y, Double)
            End If

            Return lnX.CompareTo(lnY)
        End Function

    End Class

End Class
