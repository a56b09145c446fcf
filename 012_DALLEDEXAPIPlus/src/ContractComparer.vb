''' <summary>
''' Orders contracts alphabetically by Description(True), so the delayed marker is part of the text
''' compared. The same reference compares equal, a contract sorts before any non-contract, and
''' comparing two non-contracts throws.
''' </summary>
Public Class ContractComparer
    Implements System.Collections.IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim loX As Contract
        Dim loY As Contract

        If x Is y Then
            Return 0
        ElseIf TypeOf (x) Is Contract AndAlso TypeOf (y) Is Contract Then
            loX = CType(x, Contract)
            loY = CType(y, Contract)
            Return String.Compare(loX.Display.Description(True), loY.Display.Description(True))
        ElseIf TypeOf (x) Is Contract Then
            Return -1
        ElseIf TypeOf (y) Is Contract Then
            Return 1
        Else
            Throw New Exception("ContractComparer::Compare Error - Neither object a contract.")
        End If
    End Function
End Class
