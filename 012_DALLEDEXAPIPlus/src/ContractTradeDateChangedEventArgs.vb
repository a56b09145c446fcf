''' <summary>
''' Event argument for a contract trade date change
''' </summary>
Public Class ContractTradeDateChangedEventArgs
    Inherits EventArgs

#Region "Read-only members"

    Public ReadOnly Contract As Contract
    ''' <summary>
    ''' The only constructor always assigns both dates, so DateTime.MinValue appears only when a
    ''' caller passes it.
    ''' </summary>
    Public ReadOnly OldTradeDate As DateTime = DateTime.MinValue
    Public ReadOnly NewTradeDate As DateTime = DateTime.MinValue

#End Region 'Read-only members

#Region "Constructors"

    Public Sub New(contract As Contract,
                   oldtradedate As DateTime,
                   newtradedate As DateTime)
        Me.Contract = contract
        Me.OldTradeDate = oldtradedate
        Me.NewTradeDate = newtradedate
    End Sub

#End Region 'Constructors

End Class
