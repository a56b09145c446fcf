Partial Public Class Market

    ''' <summary>
    ''' The market as a short trading symbol: an outright is its contract, expiry code and any
    ''' details ("ES (M27)", "ES (M27) C 5250"); a strategy, which has no single expiry, its description.
    ''' </summary>
    Public ReadOnly Property SymbolDisplay As String
        Get
            If Legs IsNot Nothing AndAlso Legs.Count > 0 Then Return Display.Description(False)
            Dim sSymbol As String = Contract.ContractID & " (" & MarketUtil.GetExpiryDate(ExpiryDate, ExpiryDisplayMode.Code) & ")"
            If Not String.IsNullOrWhiteSpace(Details) Then sSymbol &= " " & Details.Trim()
            Return sSymbol
        End Get
    End Property

End Class
