Imports T4.Collections
Imports T4.Exceptions
Imports DALLEDEX.Messages
Imports System.Linq
Imports System.Collections.Generic

''' <summary>
''' Class holds a collection of related contracts. The collection exposes to the user the interface
''' needed to traverse the related contracts. 
''' </summary>
Public Class ContractRelationList

	#Region "Member Variables"

	Private moHost As Host
	Private moContract As Contract
	''' <summary>
	''' A non-generic SortedList keyed by Priority. Index order is ascending priority, and a
	''' relation replaces any earlier one with the same priority.
	''' </summary>
	Private moCol As New System.Collections.SortedList
	#End Region ' Member Variables

#Region "Constructor"

	Friend Sub New( poHost As Host, poContract As Contract, poMessage As MsgContractDetails2 )
		moHost = poHost
		moContract = poContract
		ProcessContractRelationDetails( poMessage )

	End Sub

	Public Sub New( poHost As Host, poContract As Contract )
		moHost = poHost
		moContract = poContract

	End Sub ' New

#End Region

#Region "Public Properties"

	Public ReadOnly Property Host As Host
		Get
			Return moHost

		End Get
	End Property


	Public ReadOnly Property Contract As Contract
		Get
			Return moContract

		End Get
	End Property


	' retrieves the ContractRelation object stored in the specified index of this collection.
	' To retrieve a ContractRelation by its exchange and contract use the string indexer: thiscollection(exchangeID, contractID)
	Default Public ReadOnly Property Item( Index As Integer ) As ContractRelation
		Get
			' Index is a position in priority order, not a priority value. An index out of
			' range throws.
			Return moCol.GetByIndex( Index )

		End Get
	End Property

	' retrieves the ContractRelation object for which the ExchangeId and ContractId match the specified
	' exchangeID and contractID values.
	Default Public ReadOnly Property Item( ExchangeID As String, ContractID As String ) As ContractRelation
		Get
			' A linear scan that returns the first match in priority order, or Nothing if none
			' matches.
			For Each o As ContractRelation In moCol.Values
				If o.ExchangeID = ExchangeID AndAlso o.ContractID = ContractID Then
					Return o

				End If
			Next
			Return Nothing

		End Get
	End Property


	' Determines whether the collection contains a specific item
	Public Function Contains( ExchangeID As String, ContractID As String ) _
	  As Boolean
		For Each o As ContractRelation In moCol.Values
			If o.ExchangeID = ExchangeID AndAlso o.ContractID = ContractID Then
				Return True

			End If
		Next
		Return False

	End Function


	' Gets the number of elements actually contained in the collection
	Public ReadOnly Property Count As Integer
		Get
			Return moCol.Count

		End Get
	End Property


	' Returns the enumerator for the collection
	Public Function GetEnumerator() As System.Collections.IEnumerator
		Return moCol.Values.GetEnumerator

	End Function ' GetEnumerator

	''' <summary>
	''' Copies the elements of the collection to a Array, starting at a particular index.
	''' </summary>
	Public Sub CopyTo( array As Array, index As Integer)
		' Copies DictionaryEntry key and value pairs, not bare ContractRelation objects.
		moCol.CopyTo(array, index)

	End Sub

	' Gets a value indicating whether access to the collection is synchronized (thread-safe)
	Public ReadOnly Property IsSynchronized As Boolean
		Get
			' The list is created unsynchronized and never replaced, so this returns False.
			Return moCol.IsSynchronized

		End Get
	End Property

#End Region ' Public Properties

#Region "Friend Methods"

	''' <summary>
	''' Processes contract details message that contains the list of related contract IDs. 
	''' </summary>
	''' <param name="poMessage">Contract details 2.0 message</param>
	Friend Sub ProcessContractRelationDetails( ByVal poMessage As MsgContractDetails2 )

		' An entry with the same priority is overwritten. Relations missing from the message
		' stay in the list, because nothing is removed.
		For Each loRelation As MsgContractDetails2.Relation In poMessage.Relations
			Dim loNewRelation As New ContractRelation( loRelation )
			moCol( loNewRelation.Priority ) = loNewRelation

		Next

	End Sub ' ProcessContractRelationDetails


	Friend Function GetUnderlyingFuture() As ContractRelation

		' Returns the lowest-priority EFP relation that is active at the host's remote time
		' and has priority 5 or above.
		For Each o As ContractRelation In Me
			If o.ContractType = ContractType.InterCommodityEFP AndAlso
			  o.StartDate < moHost.RemoteTime AndAlso
			  o.EndDate > moHost.RemoteTime AndAlso
			  o.Priority >= 5 Then
				Return o

			End If
		Next
		Return Nothing

	End Function

       Public Function GetOptionsRelations() As List(Of ContractRelation)

           Dim result As List(Of ContractRelation) = New List(Of ContractRelation)
           ' Unlike the other lookups, this one does not check dates.
           For Each o As ContractRelation In Me
               If o.ContractType = ContractType.Option AndAlso
                 o.Priority >= 5 Then
                   result.Add(o)
               End If
           Next
           Return result

       End Function


       Friend Function GetUnderlyingOption(isweekly As Boolean) As ContractRelation


           ' Only the weekly case searches; otherwise Nothing is returned.
           If (isweekly) Then
               For Each o As ContractRelation In Me
                   If o.ContractType = ContractType.Option AndAlso
                     o.StartDate < moHost.RemoteTime AndAlso
                     o.EndDate > moHost.RemoteTime AndAlso
                     o.Priority >= 5 Then
                       Return o

                   End If
               Next
               Return Nothing
           End If

           Return Nothing

       End Function

#End Region ' Friend Methods

#Region "Public Methods"
       ''' <summary>
       ''' return a list of a contract relation that has the same ContractType as its own. 
       ''' Use in contract, particularly for EFP contract relation. 
       ''' </summary>
       ''' <returns>List of contract relations of the same ContractType</returns>
       Public Function GetChartDataRelations() As List(Of ContractRelation)
           Dim result As List(Of ContractRelation) = New List(Of ContractRelation)
           ' Only InterCommodityEFP contracts get entries; any other contract type gets an empty
           ' list. Kept relations have priority below 5 and end before 1 Jan 2100.
           If (moContract.ContractType = ContractType.InterCommodityEFP) Then
               For Each cr As ContractRelation In Me
                   If (moContract.ContractType = cr.ContractType AndAlso
                     cr.EndDate < CDate("1 jan 2100") AndAlso
                     cr.Priority < 5) Then

                       result.Add(cr)
                   End If
               Next
           End If

           Return result

       End Function
#End Region
   End Class ' ContractRelationList
