' Carries the contract, profile use, and old and new model series for a series-change event. All
' fields are fixed by the constructor.
Imports T4.Historic
''' <summary>
''' Event argument for a contract series change
''' </summary>
Public Class ContractSeriesChangedEventArgs
	Inherits EventArgs

	#Region "Read-only members"

	Public ReadOnly Contract As Contract
	''' <summary>
	''' These defaults never survive, because the only constructor always overwrites every field.
	''' </summary>
	Public ReadOnly ProfileUse As ProfileUseType = ProfileUseType.Undefined
	Public ReadOnly OldSeries As ModelSeriesBase = Nothing
	Public ReadOnly NewSeries As ModelSeriesBase = Nothing

	#End Region 'Read-only members

	#Region "Constructors"

	Public Sub New( contract As Contract,
				 profileuse As ProfileUseType,
				 oldseries As ModelSeriesBase,
				 newseries As ModelSeriesBase )
		Me.Contract = contract
		Me.ProfileUse = profileuse
		Me.OldSeries = oldseries
		Me.NewSeries = newseries

	End Sub


	#End Region 'Constructors

End Class
