Imports DALLEDEX.Messages
Imports T4.Collections
Imports T4.Definitions
Imports System.Runtime.CompilerServices
Imports System


''' <summary>
''' ContractSkewData is a data structure to hold contract skew data. 
''' </summary>
Public Class ContractSkewData


	#Region "Read-only Members"

	''' <summary>
	''' Every property below reads straight from this expiry; nothing is cached in this class.
	''' </summary>
	Private ReadOnly Expiry As MsgContractSkew2.Expiry
	#End Region ' Read-only Members


	#Region "Constructor"

	''' <summary>
	''' Only code in this assembly creates instances, each wrapping one expiry from a skew
	''' message.
	''' </summary>
	Friend Sub New( poExpiry As MsgContractSkew2.Expiry )
		Expiry = poExpiry

	End Sub ' New


	#End Region ' Constructor


	#Region "Public properties"


	''' <summary>
	''' Expiration date in yyyyMMdd format
	''' </summary>
	Public ReadOnly Property ExpiryDate As Integer
		Get
			Return Expiry.ExpiryDate

		End Get
	End Property


	''' <summary>
	''' Regular, binary or daily expiration
	''' </summary>
	Public ReadOnly Property ExpiryType As SkewExpiryType
		Get
			Return Expiry.ExpiryType

		End Get
	End Property


	''' <summary>
	''' Last trade date
	''' </summary>
	Public ReadOnly Property TradeDate As DateTime
		Get
			Return Expiry.TradeDate

		End Get
	End Property


	''' <summary>
	''' Last trade time HHmmss:fff
	''' </summary>
	Public ReadOnly Property Time As DateTime
		Get
			Return Expiry.Time

		End Get
	End Property


	''' <summary>
	''' Time in years from last trade date to expiration 
	''' </summary>
	Public ReadOnly Property TimeInYears As Double
		Get
			Return Expiry.TimeInYears

		End Get
	End Property


	''' <summary>
	''' Underlying price used in theo price calculation for cash discount/premium.
	''' </summary>
	Public ReadOnly Property UnderlyingCash As Double
		Get
			Return Expiry.UnderlyingCash

		End Get
	End Property


	''' <summary>
	''' Skew Values
	''' </summary>
	Public ReadOnly Property BaseKnots As SortedDictionary(Of Double, Double?)
		Get
			' Keys are Double and values are nullable, so a knot can be present with no value.
			Return Expiry.BaseKnots

		End Get
	End Property

	#End Region ' Public properties

End Class ' ContractSkewData
