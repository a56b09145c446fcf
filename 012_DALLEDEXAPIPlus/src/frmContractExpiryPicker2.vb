''' <summary>
''' The contract expiry picker in the form MarketData.ContractExpiryPicker calls: all contract
''' types, no clearing exchange left out; the chosen expiries go to poOutput and the result says
''' whether the user confirmed them.
''' </summary>
Friend Class frmContractExpiryPicker2
    Inherits frmContractExpiryPicker

    Friend Overloads Function DisplayContractExpiry(ByRef poHost As Host, ByRef psTitle As String, ByRef psPrompt As String, ByRef poDefault As List(Of ContractExpiry), ByRef poOutput As List(Of ContractExpiry)) As Boolean
        Dim loResult As List(Of ContractExpiry) = DisplayContractExpiry(poHost, psTitle, psPrompt, poDefault, Nothing, Nothing)
        poOutput = loResult
        ' Only OK builds a new list; any other close hands back poDefault itself.
        Return loResult IsNot Nothing AndAlso Not Object.ReferenceEquals(loResult, poDefault)
    End Function
End Class
