Imports T4.Collections
Imports T4.Definitions
Imports T4.Exceptions
Imports DALLEDEX.Messages
Imports System.Collections.ObjectModel

''' <summary>
''' A class encapsulated real-time trade data  received from the server for a contract.
''' </summary>
Public Class ContractTradeData
	''' <summary>
	''' contains parsed contract data required by the user.  
	''' </summary>
	Public ReadOnly Contract As Contract
	''' <summary>
	''' indicates the feed source for the trade.
	''' </summary>
	Public ReadOnly Mode As MarketMode

	''' <summary>
	''' Trades keep the order in which Add was called.
	''' </summary>
	Private ReadOnly moTrades As New List(Of MarketTrade)

	''' <summary>
	''' returns a wrapper for a list of trades data. see <see cref="MarketTrade"/> for details. 
	''' </summary>
	Public ReadOnly Property Trades As ReadOnlyCollection(Of MarketTrade)
		Get
			' This is a read-only wrapper over the live list, not a copy, so later Add calls
			' show through it.
			Return moTrades.AsReadOnly
		End Get
	End Property

	Friend Sub New(poContract As Contract,
				  poMessage As MsgContractTradeD2)
		Me.Contract = poContract
		Me.Mode = poMessage.Mode
	End Sub ' New

	''' <summary>
	''' Nothing is dropped silently rather than added.
	''' </summary>
	Friend Sub Add(ByVal poTrade As MarketTrade)
		If poTrade IsNot Nothing Then
			moTrades.Add(poTrade)
		End If
	End Sub ' Add

End Class ' ContractTradeData
