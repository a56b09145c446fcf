' Collects the responses to one or more snapshot requests for a contract. AddRequest records each
' outstanding request ID. ProcessResponse clears that ID, resolves returned market IDs against the
' contract's market list and stores the response's result. Complete becomes True once no IDs
' remain, and Result merges the per-response results.
Imports T4.Collections
Imports DALLEDEX.Messages
Imports T4.Definitions

Public Class ContractSnapshotData
    Public ReadOnly Contract As Contract
    Public ReadOnly ExpiryDate As Integer
    Public ReadOnly StrategyType As StrategyType
    Public ReadOnly [Include] As SnapshotInclude

    ''' <summary>
    ''' Outstanding request IDs. Adding a duplicate ID is ignored, so each ID needs only one
    ''' response.
    ''' </summary>
    Private moRequests As New List(Of String)
    Private moMarkets As New Dictionary(Of String, Market)
    Private menResults As New List(Of SnapshotResult)

    Private menMode As MarketMode

    Friend Sub New(ByVal poContract As Contract, piExpiryDate As Integer, penStrategyType As StrategyType, ByVal penInclude As SnapshotInclude)
        Me.Contract = poContract
        Me.ExpiryDate = piExpiryDate
        Me.StrategyType = penStrategyType
        Me.Include = penInclude
    End Sub ' New

    Friend Sub AddRequest(ByVal poMessage As MsgContractSnapshotRequest)
        If Not moRequests.Contains(poMessage.RequestID) Then
            moRequests.Add(poMessage.RequestID)
        End If
    End Sub ' AddRequest

    Friend Sub ProcessResponse(ByVal poMessage As MsgContractSnapshotResponseD)
        If moRequests.Contains(poMessage.RequestID) Then
            moRequests.Remove(poMessage.RequestID)
        End If

        ' Overwritten by each response, so Mode reflects the most recently processed one.
        menMode = poMessage.Mode

        ' Market IDs not found in the contract's market list are skipped. A market returned by
        ' several responses is stored only once.
        For Each loSnapshot As MsgContractSnapshotResponseD.Market In poMessage.Markets.Values
            If Not moMarkets.ContainsKey(loSnapshot.MarketID) Then
                Dim loMarket As Market = Me.Contract.Markets(loSnapshot.MarketID)
                If loMarket IsNot Nothing Then
                    moMarkets.Add(loSnapshot.MarketID, loMarket)
                End If
            End If
        Next
        ' Appended for every response, even one whose ID was not pending.
        menResults.Add(poMessage.Result)

    End Sub ' ProcessResponse

    Public ReadOnly Property Complete As Boolean
        Get
            Return (moRequests.Count = 0)
        End Get
    End Property ' Complete

    ''' <summary>
    ''' One result is returned as is. Otherwise the first result that is neither Success nor
    ''' ImpliedEmpty wins, and ImpliedEmpty is returned only when every result is ImpliedEmpty. For
    ''' example, [Success, ImpliedEmpty] gives Success. With no results, 0 equals 0, so ImpliedEmpty
    ''' is returned.
    ''' </summary>
    Public ReadOnly Property Result As SnapshotResult
        Get
            If menResults.Count = 1 Then
                Return menResults(0)

            Else
                Dim liImpliedEmpty As Integer = 0
                For Each lenResult As SnapshotResult In menResults
                    Select Case lenResult
                        Case SnapshotResult.ImpliedEmpty
                            liImpliedEmpty = liImpliedEmpty + 1
                        Case SnapshotResult.Success
                        Case Else
                            Return lenResult
                    End Select
                Next
                If liImpliedEmpty = menResults.Count Then
                    Return SnapshotResult.ImpliedEmpty
                Else
                    Return SnapshotResult.Success
                End If
            End If
        End Get
    End Property ' Result

    Public ReadOnly Property Count As Integer
        Get
            Return moMarkets.Count
        End Get
    End Property ' Count

    ''' <summary>
    ''' Returns Nothing for an unknown market ID instead of throwing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal psMarketID As String) As Market
        Get
            Dim loMarket As Market = Nothing
            moMarkets.TryGetValue(psMarketID, loMarket)
            Return loMarket
        End Get
    End Property ' Item

    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return moMarkets.Values.GetEnumerator
    End Function ' GetEnumerator

    Public ReadOnly Property Mode As MarketMode
        Get
            Return menMode
        End Get
    End Property ' Mode

End Class ' ContractSnapshotData
