Imports T4.Collections
Imports T4.Collections.SortedList
Imports T4.Exceptions
Imports DALLEDEX.Messages
''' <summary>
''' ContractRelation is a data structure to hold contract relations. 
''' It models a contract relation to a contract for the duration of its running. 
''' </summary>
Public Class ContractRelation

	#Region "Members"

	''' <summary>
	''' Wraps one relation entry from a contract details message; every property reads straight
	''' from it.
	''' </summary>
	Private moRelation As MsgContractDetails2.Relation
	#End Region ' Members


	#Region "Constructor"

	Friend Sub New( poRelation As MsgContractDetails2.Relation)
		moRelation = poRelation

	End Sub ' New


	#End Region ' Constructor


	#Region "Public properties"

	''' <summary>
	''' Exchange on which the contract trades.
	''' </summary>
	Public ReadOnly Property ExchangeID As String
		Get
			Return moRelation.ExchangeID

		End Get
	End Property ' ExchangeID


	''' <summary>
	''' Contract ID that will be used to create the contract relation to
	''' other contracts.
	''' </summary>
	Public ReadOnly Property ContractID As String
		Get
			Return moRelation.ContractID

		End Get
	End Property ' ContractID


	''' <summary>
	''' The begin date for the index or related contract
	''' </summary>
	Public ReadOnly Property StartDate As DateTime
		Get
			' Relation lookups require StartDate and EndDate to lie strictly either side of
			' the host's remote time.
			Return moRelation.StartDate

		End Get
	End Property


	''' <summary>
	''' The end date for the index or related contract
	''' </summary>
	Public ReadOnly Property EndDate As DateTime
		Get
			Return moRelation.EndDate

		End Get
	End Property


	''' <summary>
	''' ContractType for the index or related contract
	''' </summary>
	Public ReadOnly Property ContractType As ContractType
		Get
			Return moRelation.ContractType

		End Get
	End Property

	''' <summary>
	''' The priority level of the related index or front contract.
	''' </summary>
	Public ReadOnly Property Priority As Integer
		Get
			' Priority is the key in ContractRelationList, so two relations with the same
			' priority cannot both be held. Lookups treat priority 5 and above apart from
			' priority below 5.
			Return moRelation.Priority

		End Get
	End Property

	''' <summary>
	''' Passed through as the raw string, unparsed.
	''' </summary>
	Public ReadOnly Property Details As String
		Get
			Return moRelation.Details

		End Get
	End Property

#End Region ' Public properties

End Class ' ContractRelation
