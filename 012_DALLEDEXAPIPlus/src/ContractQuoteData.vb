Imports T4.Collections
Imports T4.Definitions
Imports T4.Exceptions
Imports T4.Historic
Imports DALLEDEX.Messages
Imports System.Collections.ObjectModel

''' <summary>
''' A class encapsulated real-time quote data received from the server for a contract.
''' </summary>
Public Class ContractQuoteData
	''' <summary>
	''' contains parsed contract data required by the user.  
	''' </summary>
	Public ReadOnly Contract As Contract
	''' <summary>
	''' indicates the feed source for the quote
	''' </summary>
	Public ReadOnly Mode As MarketMode
	''' <summary>
	''' true if the gap is detected, otherwise false. 
	''' </summary>
	Public ReadOnly GapDetected As Boolean

	''' <summary>
	''' Quotes keep the order in which Add was called.
	''' </summary>
	Private ReadOnly moQuotes As New List(Of Market)

	''' <summary>
	''' returns a wrapper for a list of quotes data, see <see cref="Market"/> for details. 
	''' </summary>
	Public ReadOnly Property Quotes As ReadOnlyCollection(Of Market)
		Get
			' This is a read-only wrapper over the live list, not a copy, so later Add calls
			' show through it.
			Return moQuotes.AsReadOnly
		End Get
	End Property ' Quotes

	Friend Sub New(poContract As Contract,
				  poMessage As MsgContractQuoteD,
				  pbGapDetected As Boolean)
		Me.Contract = poContract
		Me.Mode = poMessage.Mode
		Me.GapDetected = pbGapDetected
	End Sub ' New

	''' <summary>
	''' Quote data built from a snapshot never reports a gap.
	''' </summary>
	Friend Sub New(poContract As Contract,
				  poMessage As ContractSnapshotData)
		Me.Contract = poContract
		Me.Mode = poMessage.Mode
		Me.GapDetected = False
	End Sub ' New

	Friend Sub New(poContract As Contract,
				  penMode As MarketMode)
		Me.Contract = poContract
		Me.Mode = penMode
		Me.GapDetected = False
	End Sub ' New

	''' <summary>
	''' Nothing is dropped silently rather than added as an empty entry.
	''' </summary>
	Friend Sub Add(ByVal poQuote As Market)
		If poQuote IsNot Nothing Then
			moQuotes.Add(poQuote)
		End If
	End Sub ' Add

End Class ' ContractQuoteData
