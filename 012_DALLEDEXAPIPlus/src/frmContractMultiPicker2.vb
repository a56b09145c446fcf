''' <summary>
''' The contract picker with several contracts chosen at once (the contract grid selects more
''' than one row): MarketData.ContractMultiPicker. The chosen contracts go to poOutput and the
''' result says whether the user confirmed them.
''' </summary>
Friend Class frmContractMultiPicker2
    Inherits frmContractPicker2

    Private mbConfirmed As Boolean
    Private moSelection As New List(Of Contract)

    Friend Function DisplayContractMulti(ByRef poHost As Host, ByRef psTitle As String, ByRef psPrompt As String, ByRef poDefault As List(Of Contract),
                                         ByVal poContractTypes As List(Of ContractType), ByVal poExcludeClearingExchanges As List(Of String),
                                         ByRef poOutput As List(Of Contract)) As Boolean
        Dim loFirst As Contract = Nothing
        If poDefault IsNot Nothing AndAlso poDefault.Count > 0 Then loFirst = poDefault(0)
        mbConfirmed = False
        Dim loChosen As Contract = DisplayContract(poHost, psTitle, psPrompt, loFirst, poContractTypes, poExcludeClearingExchanges)
        ' A double-click confirms without the OK button; it shows as a contract other than the default.
        If Not mbConfirmed AndAlso loChosen IsNot Nothing AndAlso Not Object.ReferenceEquals(loChosen, loFirst) Then mbConfirmed = True
        If mbConfirmed AndAlso moSelection.Count > 0 Then
            poOutput = moSelection
            Return True
        End If
        poOutput = poDefault
        Return False
    End Function

    Private Sub cmdOK_ClickMulti(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        mbConfirmed = True
    End Sub

    ''' <summary>The rows selected when the dialog closes are the choice.</summary>
    Private Sub frmContractMultiPicker2_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        Dim loList As New List(Of Contract)
        For Each loRow In gContracts.SelectedRows()
            Dim loData As ContractRowData = TryCast(loRow.RowData, ContractRowData)
            If loData IsNot Nothing AndAlso loData.Contract IsNot Nothing AndAlso Not loList.Contains(loData.Contract) Then loList.Add(loData.Contract)
        Next
        If loList.Count > 0 OrElse moSelection.Count = 0 Then moSelection = loList
    End Sub
End Class
