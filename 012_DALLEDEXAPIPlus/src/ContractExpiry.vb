Imports System.Text
Imports DALLEDEX.T4Grid.Types

''' <summary>Provides a class to aggregate contracts by ExpiryDate, usually for one PutCall.</summary>
''' <remarks>ExchangeCodes within the ExpirySetCodes should only vary by StrikePrices.  See PriceVariation and StrategyType to determine how.</remarks>
Public Class ContractExpiry
    Implements IEnumerable(Of ContractExpiryStrike)

    Public ReadOnly Contract As Contract
    Public ReadOnly ExpiryDate As Integer
    ''' <summary>
    ''' Strikes are ordered and found by StrikeCash. Markets whose strikes convert to the same
    ''' cash value share one ContractExpiryStrike, which is how a call and its put are paired.
    ''' </summary>
    Private moStrikes As New TreeSet(Of ContractExpiryStrike)(New ContractExpiryStrike.Comparer)
    Public ReadOnly UnderlyingMarket As Market
    Public ReadOnly CallOrPutMarket As Market
    Public ReadOnly ContractExpiryID As String

    ''' <summary>Returns the common attributes of the ExpirySetCodes.</summary>
    Public ReadOnly Property ExpiryDateDisplay() As String
        Get
            If CallOrPutMarket IsNot Nothing Then Return CallOrPutMarket.Display.ExpiryDate
            Return ""
        End Get
    End Property

    ''' <summary>Delist date for this expiry.</summary>
    Public ReadOnly Property DelistDate() As Date
        Get
            Return CallOrPutMarket.DelistDate
        End Get
    End Property

    Friend Sub New(ByVal poMarket As Market)
        ' The first market fixes Contract, ExpiryDate, UnderlyingMarket and CallOrPutMarket.
        ' Later markets only add or fill strikes.
        Me.Contract = poMarket.Contract
        Me.ExpiryDate = poMarket.ExpiryDate
        Me.UnderlyingMarket = poMarket.Underlying
        Me.CallOrPutMarket = poMarket
        AddMarket(poMarket)
        ' For a ContractKey K and expiry 20240315 the ID is "K_20240315".
        Me.ContractExpiryID = String.Format("{0}_{1}", Contract.ContractKey, ExpiryDate)
    End Sub

    Friend Sub AddMarket(ByVal poMarket As Market)
        Dim loStrike As ContractExpiryStrike = Nothing
        ' The cash value must be computed the same way as in ContractExpiryStrike's
        ' constructor. Otherwise the lookup misses and a second strike is made for the same
        ' price.
        Dim loStrikePrice As Price = Price.FromStrike(poMarket.GetUnderlyingOrSelf, poMarket.StrikeDetails, poMarket.Contract.Details.Strike)
        Dim ldStrikeCash As Double = CDbl(loStrikePrice.ToCash(poMarket.GetUnderlyingOrSelf))

        ' Exact Double equality of the cash value decides whether the strike already exists.
        If moStrikes.TryFindValue(ldStrikeCash, loStrike) Then 'We have already added a strike to this expiry with this price.
            loStrike.AddMarket(poMarket)
        Else
            loStrike = New ContractExpiryStrike(poMarket)
            moStrikes.Add(loStrike)

        End If
    End Sub

    ''' <summary>Returns the contract display followed by the expiry date display.</summary>
    Public Overrides Function ToString() As String
        Dim loSb As New StringBuilder
        loSb.Append(Contract.Display)
        loSb.Append(" ")
        loSb.Append(ExpiryDateDisplay)
        Return loSb.ToString
    End Function

    Public Function GetEnumerator() As IEnumerator(Of ContractExpiryStrike) Implements IEnumerable(Of ContractExpiryStrike).GetEnumerator
        Return moStrikes.GetEnumerator
    End Function

    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moStrikes.GetEnumerator
    End Function

    ''' <summary>Get the lowest strike in this expiry.</summary>
    Public Function GetFirstStrike() As ContractExpiryStrike
        ' The constructor always adds a strike, so moStrikes has at least one entry here.
        Return moStrikes(0)
    End Function

    ''' <summary>Get the highest strike in this expiry.</summary>
    Public Function GetLastStrike() As ContractExpiryStrike
        Return moStrikes(moStrikes.Count - 1)
    End Function

    ''' <summary>Gets the closest strikes in this expiry to the given strikeCash parameter.</summary>
    Public Function GetClosestStrikeGroup(ByVal strikecash As Double?) As ContractExpiryStrike
        ' Returns Nothing when no cash value is given or the expiry has no underlying market.
        If Not strikecash.HasValue OrElse UnderlyingMarket Is Nothing Then Return Nothing
        Dim loRange As New Range(Of ContractExpiryStrike)
        moStrikes.TryFindNearestItems(strikecash.Value, loRange)

        If loRange.IsEmpty Then
            Return Nothing
        Else

            ' The same strike at both ends needs no distance check.
            If Object.ReferenceEquals(loRange.Start, loRange.End) Then
                Return loRange.Start
            Else

                'Find the strike that is closest in cash value.
                If Math.Abs(strikecash.Value - loRange.Start.StrikeCash) <= Math.Abs(strikecash.Value - loRange.End.StrikeCash) Then
                    Return loRange.Start
                Else
                    Return loRange.End
                End If

            End If

        End If

    End Function

    Public Function GetDescription() As String
        Dim lsDescription As String
        Dim loMarket As Market
        Dim loStrike As VolatilityProfileBase = Nothing

        lsDescription = Me.ExpiryDateDisplay
        loMarket = Me.CallOrPutMarket

        If loMarket IsNot Nothing Then
            ' Without a volatility profile for this expiry, or without a time value, the
            ' description is just the expiry date display.
            If Me.Contract.TradeSeries.TryGetProfile(Me.ExpiryDate, loStrike) Then

                Dim lnTim As Double? = loStrike.Model.GetTimeInDays(False)

                If lnTim.HasValue Then
                    Dim lsTim As String = ""
                    Dim lsExpiry As String
                    ' Times at or below 1e-10 leave the day count blank instead of showing 0.
                    ' Otherwise 12.34567 prints as "12.3457" and 0.5 as ".5".
                    If lnTim > 0.0000000001 Then lsTim = String.Format("{0:.####}", lnTim.Value)
                    lsExpiry = loMarket.Display.LastTradingDate
                    lsDescription = String.Format("{0} ( {1} days until {2} )", Me.ExpiryDateDisplay, lsTim, lsExpiry)
                End If

            End If
        End If

        Return lsDescription
    End Function

End Class
