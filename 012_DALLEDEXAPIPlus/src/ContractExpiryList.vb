Imports System.Text
Imports DALLEDEX.Messages
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Messaging

''' <summary>Aggregates contracts by expiration date, which is probably what you are looking for at this level of abstraction.</summary>
Public Class ContractExpiryList
    Implements IEnumerable(Of ContractExpiry)

    Private moHost As Host
    Public ReadOnly Contract As Contract
    ''' <summary>
    ''' Keys are yyyymmdd integers, so the sorted order is date order and enumeration runs from
    ''' the earliest expiry to the latest.
    ''' </summary>
    Private moExpiries As New SortedDictionary(Of Integer, ContractExpiry)

    Friend Sub New(ByVal poHost As Host, ByVal poContract As Contract)
        moHost = poHost
        Me.Contract = poContract
    End Sub

    ''' <summary>Indicates how many expiries we currently have.</summary>
    Public Function Count() As Integer
        ' An empty list is logged with a stack trace but still returns 0, so callers must
        ' handle zero.
        If moExpiries.Count = 0 Then
            Tracing.ErrorTrace($"ContractExpiryList::Count [{Contract.ContractKey}] No expiries!{vbCrLf}{System.Environment.StackTrace}")
        End If

        Return moExpiries.Count
    End Function

    ''' <summary>Tries to get the 1st expiry stored by this class.</summary>
    Public Function TryGetFirstExpiry(ByRef expiry As ContractExpiry) As Boolean
        Dim lbSuccess As Boolean = False

        If moExpiries.Count > 0 Then
            ' Values come in key order, so this takes the earliest expiry.
            For Each loExpiry In moExpiries.Values
                expiry = loExpiry
                lbSuccess = True
                Exit For
            Next
        Else
            Tracing.ErrorTrace($"ContractExpiryList::TryGetFirstExpiry [{Contract.ContractKey}] No expiries!{vbCrLf}{System.Environment.StackTrace}")
        End If

        Return lbSuccess
    End Function

    ''' <summary>Adds the given market to the appropriate expiry based on Market.ExpiryDate matching the expirySetCode.</summary>
    ''' <remarks>If expirySetCode has the same expiry date as an existing expiry, poMarket is added to that expiry.  Otherwise a new expiry is created.</remarks>
    Friend Sub Add(ByVal poMarket As Market)

        ' Only independent and option-simulation markets are kept.
        Select Case poMarket.StrategyType
            Case StrategyType.None, StrategyType.Independent, StrategyType.OptionSimulation
            Case Else
                Exit Sub
        End Select

        Select Case poMarket.ContractType
            Case ContractType.Future, ContractType.Call, ContractType.Put
            Case Else
                Exit Sub
        End Select

        ' Futures pass the type check but are still dropped unless they carry a StrikePrice
        ' and an Underlying.
        If Not poMarket.StrikePrice.HasValue Then Exit Sub

        'Only add if the underlying market is known/exists.  Strategy markets don't have underlyings.
        If poMarket.Underlying Is Nothing Then Exit Sub

        'Ignore it if it isn't enabled.
        If Not poMarket.Enabled Then Exit Sub

        'Ignore any that were delisted a day ago or more.
        Dim ldtRemoteNow As Date = moHost.RemoteTime.AddDays(-1)

        ' The one-day margin keeps a market for 24 hours after delisting. One delisted at
        ' 10:00 is kept at 09:00 the next day and dropped from 10:00.
        If poMarket.DelistDate > ldtRemoteNow Then
            Dim loExpiry As ContractExpiry = Nothing

            If moExpiries.TryGetValue(poMarket.ExpiryDate, loExpiry) Then
                loExpiry.AddMarket(poMarket)
            Else
                ' The first market seen for a date creates the expiry and becomes its
                ' CallOrPutMarket.
                loExpiry = New ContractExpiry(poMarket)
                moExpiries.Add(loExpiry.ExpiryDate, loExpiry)
            End If
        End If

    End Sub

    Friend Sub AddRange(ByVal poCol As List(Of Market))

        For Each loMarket As Market In poCol
            ' Each market goes through Add's filters. Rejected markets are skipped without
            ' notice.
            Add(loMarket)
        Next

    End Sub

    ''' <summary>Returns the expiry corresponding to the given expiryDate.  Expiry dates are stored as 8-digit yyyymmdd integers.</summary>
    Default Public ReadOnly Property Item(ByVal piExpiryDate As Integer) As ContractExpiry
        Get
            Dim loExpiry As ContractExpiry = Nothing

            ' An unknown date returns Nothing rather than throwing.
            moExpiries.TryGetValue(piExpiryDate, loExpiry)

            ' The error is logged only when the list is empty, not when only the requested
            ' date is missing.
            If moExpiries.Count = 0 Then
                Tracing.ErrorTrace($"ContractExpiryList::Item [{Contract.ContractKey}] No expiries!{vbCrLf}{System.Environment.StackTrace}")
            End If

            Return loExpiry
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim lsb As New StringBuilder
        lsb.AppendFormat("ContractExpiryList: {0}\{1}", Contract.ExchangeID, Contract.ContractID)
        lsb.AppendLine()

        For Each loExpiry As ContractExpiry In moExpiries.Values
            lsb.AppendLine(loExpiry.ToString)
        Next

        Return lsb.ToString
    End Function

    Public Function GetEnumerator() As IEnumerator(Of ContractExpiry) Implements IEnumerable(Of ContractExpiry).GetEnumerator

        If moExpiries.Count = 0 Then
            Tracing.ErrorTrace($"ContractExpiryList::GetEnumerator [{Contract.ContractKey}] No expiries!{vbCrLf}{System.Environment.StackTrace}")
        End If

        Return moExpiries.Values.GetEnumerator
    End Function

    Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator

        If moExpiries.Count = 0 Then
            Tracing.ErrorTrace($"ContractExpiryList::GetEnumerator1 [{Contract.ContractKey}] No expiries!{vbCrLf}{System.Environment.StackTrace}")
        End If

        Return moExpiries.Values.GetEnumerator
    End Function
End Class
