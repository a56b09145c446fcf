Imports DALLEDEX.Messages

''' <summary>
''' Represents a Currency Object
''' </summary>
Public Class Currency

	Public Event RateChange(ByVal poCurrency As Currency)

	''' <summary>
	''' This constructor is used internally by the API. Do not use in user application code.
	''' </summary>
	''' <param name="poMessage">The account currency message</param>
	Friend Sub New(ByVal poMessage As MsgAccountCurrency)
		' mbHasRate stays False here, so the first ProcessCurrency call will not raise
		' RateChange even if the rate differs.
		moDetails = poMessage
	End Sub

	Friend Sub New(ByVal psCurrency As String)

		' moDetails already exists from its field initializer, which runs before this body.
		' The upper-cased code matches the CurrencyList keys. Rate and ImportFactor stay 1
		' until a message arrives.
		moDetails.Currency = psCurrency.ToUpper
		moDetails.Rate = 1
		moDetails.ImportFactor = 1
	End Sub

	''' <summary>
	''' Process Account Currency Message
	''' </summary>
	''' <param name="poMessage">The incoming account currency message</param>
	''' <returns>True If Rate has changed</returns>
	Friend Function ProcessCurrency(ByVal poMessage As MsgAccountCurrency) As Boolean

		' A rate change counts only once a rate has already been received. The first message
		' sets the rate silently.
		Dim bRateChanged As Boolean = moDetails.Rate <> poMessage.Rate AndAlso mbHasRate

		moDetails = poMessage
		mbHasRate = True

		If bRateChanged Then
			RaiseEvent RateChange(Me)
		End If

		Return bRateChanged
	End Function

	Private moDetails As New MsgAccountCurrency
	Private mbHasRate As Boolean = False

	Public ReadOnly Property iv() As String
		Get
			Return moDetails.Currency
		End Get
	End Property


	Public ReadOnly Property Rate() As Decimal
		Get
			Return CDec(moDetails.Rate)
		End Get
	End Property

	Public Function ToUSD(ByVal pdecValue As Decimal) As Decimal
		' This comparison is case-sensitive, and only the string constructor upper-cases the
		' code.
		If moDetails.Currency = "USD" Then
			Return pdecValue
		End If
		Try

			' Example: with a rate of 1.25, 100 becomes 125 USD. On any conversion error the
			' value is logged and returned unconverted.
			Return pdecValue * Rate
		Catch ex As Exception
			Trace.WriteLine("Currency::ToUSD Error converting " & moDetails.Currency & " " & pdecValue & " using rate " & moDetails.Rate, "Error")
			Return pdecValue
		End Try
	End Function

	Public Function FromUSD(ByVal pdecValue As Decimal) As Decimal
		If moDetails.Currency = "USD" Then
			Return pdecValue
		End If
		Try
			' Example: with a rate of 1.25, 125 USD becomes 100. A zero rate throws
			' DivideByZeroException, which is caught, and the input is returned unchanged.
			Return pdecValue / Rate
		Catch ex As Exception
			Trace.WriteLine("Currency::FromUSD Error converting " & moDetails.Currency & " " & pdecValue & " using rate " & moDetails.Rate, "Error")
			Return pdecValue
		End Try
	End Function
End Class

''' <summary>
''' Holds a collection of currency objects for the Account
''' </summary>
Public Class CurrencyList
	Public Event RateChange(ByVal poCurrency As Currency)

	Private moHash As New Concurrent.ConcurrentDictionary(Of String, Currency)

	''' <summary>
	''' This constructor is used internally by the API. Do not use in user application code.
	''' </summary>
	Friend Sub New()
	End Sub

	''' <summary>
	''' This method is used internally by the API. Do not use in user application code.
	''' </summary>
	''' <param name="poMessage">The account currency message</param>
	Friend Sub ProcessAccountCurrency(ByVal poMessage As MsgAccountCurrency)
		Dim loCurrency As Currency = GetCurrency(poMessage.Currency)
		' Both the Currency and this list raise RateChange for the same change, the Currency
		' first.
		Dim lbRateChange As Boolean = loCurrency.ProcessCurrency(poMessage)
		Trace.WriteLine(String.Format("CurrencyList::ProcessCurrency [{0}], Rate: [{1}]", poMessage.Currency, loCurrency.Rate), "T4APIPlus")
		If lbRateChange = True Then
			RaiseEvent RateChange(loCurrency)
		End If
	End Sub

	''' <summary>
	''' Used to retrieve a currency from the collection. If the requested currency does not exist, this
	''' function will create a new instance and add it to the collection before returning it. Returned
	''' currency object will have a rate of 1 until a message for the requested currency is received 
	''' from the Trader4 server.
	''' </summary>
	''' <param name="psCurrency">The currency code</param>
	Public Function GetCurrency(ByVal psCurrency As String) As Currency
		' Keys are upper-cased, so lookups ignore case.
		Dim lsCurrency As String = psCurrency.ToUpper
		Dim loCurrency As Currency = Nothing
		If moHash.TryGetValue(lsCurrency, loCurrency) Then
			Return loCurrency
		Else
			'Attempt to add a new currency
			Return moHash.GetOrAdd(lsCurrency, New Currency(lsCurrency))
		End If

	End Function


End Class

Friend Class ContractExpiryRowData
	Implements DALLEDEX.T4Grid.IGridDataObject

	''' <summary>
	''' These values are the indices accepted by Item. FieldCount must equal the number of
	''' members.
	''' </summary>
	Public Enum DataIndex
		UniqueID = 0
		ContractSort = 1
		ContractExpiry = 2
		ExchangeDescription = 3
		ExchangeID = 4
		ContractDescription = 5
		ContractID = 6
		ContractExpiryDescription = 7
	End Enum

	Public ReadOnly ContractSort As ContractSortItem
	Public ReadOnly ContractExpiry As ContractExpiry

	Private mstrExchangeDescription As String = ""
	Private mstrContractExpiryDescription As String = ""
	Private mstrContractDescription As String = ""
	Private mstrUniqueKey As String = ""

	Public Sub New(ByVal poContractSort As ContractSortItem, ByVal poContractExpiry As ContractExpiry)

		ContractSort = poContractSort
		Me.ContractExpiry = poContractExpiry

		' The descriptions are computed once here. A "Loading Markets..." text stays until the
		' row is rebuilt.
		mstrExchangeDescription = ContractSort.Contract.Exchange.Display.ExchangeDescription
		mstrContractExpiryDescription = GetContractExpiryDescription()
		mstrContractDescription = ContractSort.Contract.Display.FullDetailedDescription

		' With no expiry the key is the contract key alone. Otherwise it matches the
		' ContractExpirySortItem.UniqueKey format for the same expiry.
		If Me.ContractExpiry Is Nothing Then
			mstrUniqueKey = ContractSort.Contract.UniqueKey
		Else
			mstrUniqueKey = Me.ContractExpiry.Contract.UniqueKey + "_" + Me.ContractExpiry.ExpiryDate.ToString

		End If

	End Sub

	Public ReadOnly Property Contract() As Contract
		Get
			Return Me.ContractSort.Contract
		End Get
	End Property

	Private Function GetContractExpiryDescription() As String
		Dim lstrRet As String = ""
		If Me.ContractExpiry IsNot Nothing Then
			lstrRet = Me.ContractExpiry.GetDescription
		Else
			' The description stays blank when the market list is complete and has markets.
			If Me.Contract.MarketListComplete Then
				If Me.Contract.Markets.Count = 0 Then
					lstrRet = ResourceManager.GetResourceString(Me.GetType, "No Markets Found")
				End If
			Else
				lstrRet = ResourceManager.GetResourceString(Me.GetType, "Loading Markets...")
			End If
		End If
		Return lstrRet
	End Function

#Region " IGridDataObject interface "

	Public Property Item(ByVal idx As Integer) As Object Implements T4Grid.IGridDataObject.Item
		Get
			' An index outside 0 to 7 returns Nothing.
			Select Case CType(idx, DataIndex)
				Case DataIndex.UniqueID : Return mstrUniqueKey
				Case DataIndex.ContractSort : Return ContractSort
				Case DataIndex.ContractExpiry : Return Me.ContractExpiry
				Case DataIndex.ExchangeDescription : Return mstrExchangeDescription
				Case DataIndex.ExchangeID : Return Me.ContractSort.Contract.ExchangeID
				Case DataIndex.ContractDescription : Return mstrContractDescription
				Case DataIndex.ContractID : Return Me.ContractSort.Contract.ContractID
				Case DataIndex.ContractExpiryDescription : Return mstrContractExpiryDescription
			End Select
		End Get
		Set(ByVal Value As Object)
		End Set
	End Property

	Public ReadOnly Property FieldCount() As Integer Implements T4Grid.IGridDataObject.FieldCount
		Get
			Return 8
		End Get
	End Property

	Public Sub UpdateData(ByVal dataobject As T4Grid.IGridDataObject) Implements T4Grid.IGridDataObject.UpdateData

	End Sub

#End Region

End Class

Friend Class ContractExpirySortItem
	Public ReadOnly SortIndex As Integer
	Public ReadOnly UniqueKey As String
	Public ReadOnly ContractExpiry As ContractExpiry

	''' <summary>
	''' poContractExpiry is dereferenced for the key, so it must not be Nothing.
	''' </summary>
	Public Sub New(ByVal poContractExpiry As ContractExpiry, ByVal piSortIndex As Integer)
		SortIndex = piSortIndex
		Me.ContractExpiry = poContractExpiry
		UniqueKey = poContractExpiry.Contract.UniqueKey _
					 & "_" & poContractExpiry.ExpiryDate.ToString
	End Sub
End Class
