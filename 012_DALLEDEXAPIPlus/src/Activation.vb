''' <summary>
''' Represents an Activation Submission
''' </summary>
Public Class Activation

#Region "Activation Properties"

	''' <summary>
	''' The Activation Type
	''' </summary>
	Public ReadOnly Property Type() As ActivationType
		Get
			' The type has no setter and is fixed by the constructors; Clear is the only other
			' place that changes it, resetting it to None.
			Return menType
		End Get
	End Property
	Private menType As ActivationType

	''' <summary>
	''' Market will be activated in OpenUpdateState or CanCancel MarketModes
	''' Activated/Cancelled Order will enter an Open MarketMode state or CanCancel MarketMode state
	''' </summary>
	Public Property MarketMode() As MarketMode
		Get
			' MarketMode, SubmitTime, the delays, CancelTime, ActCancelTime, QueueSubmit and Price
			' all follow the same pattern: they write to moDetails and set mbChanged only when the
			' new value differs from the stored one, so assigning the current value leaves Changed
			' untouched.
			Return moDetails.Mode
		End Get
		Set(ByVal value As MarketMode)
			If moDetails.Mode <> value Then
				moDetails.Mode = value
				mbChanged = True
			End If
		End Set
	End Property

	''' <summary>
	''' Time to Submit Order
	''' </summary>
	Public Property SubmitTime() As DateTime
		Get
			Return moDetails.SubmitTime
		End Get
		Set(ByVal value As DateTime)
			If moDetails.SubmitTime <> value Then
				moDetails.SubmitTime = value
				mbChanged = True
			End If
		End Set
	End Property

	''' <summary>
	''' Time the Submit Order Order
	''' </summary>
	Public Property SubmitDelay() As Integer
		Get
			' TotalSeconds is a Double and is narrowed to Integer on return, so any fractional
			' part of the stored delay is rounded away.
			Return moDetails.SubmitDelay.TotalSeconds
		End Get
		Set(ByVal value As Integer)
			' The comparison uses whole seconds, matching what the getter returns, so assigning
			' the value just read back does not flag a change. The new span holds exactly value
			' seconds: for example, 90 becomes a delay of 1 minute 30 seconds. A negative value
			' gives a negative span, which Validate later reports.
			If CInt(moDetails.SubmitDelay.TotalSeconds) <> value Then
				moDetails.SubmitDelay = New TimeSpan(0, 0, value)
				mbChanged = True
			End If
		End Set
	End Property

	''' <summary>
	''' Time to CancelTime Activation
	''' </summary>
	Public Property ActCancelTime() As DateTime
		Get
			Return moDetails.ActCancelTime
		End Get
		Set(ByVal value As DateTime)
			If moDetails.ActCancelTime <> value Then
				moDetails.ActCancelTime = value
				mbChanged = True
			End If
		End Set
	End Property

	''' <summary>
	''' Time the CancelTime Activation
	''' </summary>
	Public Property ActCancelDelay() As Integer
		Get
			Return moDetails.ActCancelDelay.TotalSeconds
		End Get
		Set(ByVal value As Integer)
			If CInt(moDetails.ActCancelDelay.TotalSeconds) <> value Then
				moDetails.ActCancelDelay = New TimeSpan(0, 0, value)
				mbChanged = True
			End If
		End Set
	End Property

	''' <summary>
	''' Time to CancelTime Order
	''' </summary>
	Public Property CancelTime() As DateTime
		Get
			Return moDetails.CancelTime
		End Get
		Set(ByVal value As DateTime)
			If moDetails.CancelTime <> value Then
				moDetails.CancelTime = value
				mbChanged = True
			End If
		End Set
	End Property

	''' <summary>
	''' Time the CancelTime Order
	''' </summary>
	Public Property CancelDelay() As Integer
		Get
			Return moDetails.CancelDelay.TotalSeconds
		End Get
		Set(ByVal value As Integer)
			If CInt(moDetails.CancelDelay.TotalSeconds) <> value Then
				moDetails.CancelDelay = New TimeSpan(0, 0, value)
				mbChanged = True
			End If
		End Set
	End Property

	''' <summary>
	''' Set to True to Queue Market Submit to start of next trading session
	''' Set to False for Submit directly to specified Market Mode
	''' </summary>
	''' <value>Indicates whether to Queue Market Submit to start of next trading session</value>
	''' <returns>Boolean</returns>
	Public Property QueueSubmit() As Boolean
		Get
			Return moDetails.QueueSubmit
		End Get
		Set(ByVal value As Boolean)
			If moDetails.QueueSubmit <> value Then
				moDetails.QueueSubmit = value
				mbChanged = True
			End If
		End Set
	End Property

	''' <summary>
	''' The Activation Price.
	''' </summary>
	Public Property Price() As Price?
		Get
			Return moDetails.Price
		End Get
		Set(ByVal poVal As Price?)
			' Nullable Equals treats two empty prices as equal, so setting Nothing over Nothing
			' leaves Changed as it was; setting a price over Nothing counts as a change.
			If Not moDetails.Price.Equals(poVal) Then
				moDetails.Price = poVal
				mbChanged = True
			End If
		End Set
	End Property

	''' <summary>
	''' The Order Volume.
	''' </summary>
	Public Property Volume() As Integer
		Get
			Return moDetails.Volume
		End Get
		Set(ByVal piVal As Integer)
			' Unlike the setters above, Volume, BidOffer and Implied always set mbChanged, even
			' when the assigned value equals the stored one.
			moDetails.Volume = piVal
			mbChanged = True
		End Set
	End Property

	''' <summary>
	''' Identifies whether Activation Order is a Bid or Offer
	''' </summary>
	Public Property BidOffer() As BidOffer
		Get
			Return moDetails.BidOffer
		End Get
		Set(ByVal peVal As BidOffer)
			moDetails.BidOffer = peVal
			mbChanged = True
		End Set
	End Property

	''' <summary>
	''' True if Implied Order
	''' </summary>
	Public Property Implied() As Boolean
		Get
			Return moDetails.Implied
		End Get
		Set(ByVal pbVal As Boolean)
			moDetails.Implied = pbVal
			mbChanged = True
		End Set
	End Property

#End Region

#Region "Local Methods & Functions"

	''' <summary>
	''' Returns a Display format of an Activation Object
	''' </summary>
	Public Overrides Function ToString() As String
		Return moDetails.ToString
	End Function

	''' <summary>
	''' Returns the display of an Activation Object
	''' </summary>
	Public Function ToDisplay() As String
		' Formatting is done by the shared ActivationDetails helpers, which receive the type and
		' market as well as the details; here the indent is two spaces and the field separator is
		' ": ".
		Return ActivationDetails.ToDisplay(menType, moDetails, moMarket, "  ", ": ", False)
	End Function

	''' <summary>
	''' Returns the display lines of an Activation Object
	''' </summary>
	Public Function ToDisplayLines() As List(Of String)
		' Uses the same ": " separator as ToDisplay but returns one entry per line instead of a
		' single string.
		Return ActivationDetails.ToDisplayLines(menType, moDetails, moMarket, ": ", False)
	End Function

	''' <summary>
	''' Returns a serialised invariant format of the Activation Object in XML format.
	''' </summary>
	Public Function ToNonJSONFormat() As String
		Return ActivationDetails.ToNonJSONFormat(menType, moDetails, moMarket)
	End Function

	''' <summary>
	''' Returns the invariant value of the Activation Object.
	''' </summary>
	Public Function ToInvariant() As String
		' For None and Immediate the details are serialised as Nothing, so any times, price or
		' volume set on such an activation are left out of the invariant text.
		Select Case Type
			Case ActivationType.None, ActivationType.Immediate
				Return ActivationDetails.ToInvariant(Nothing)
			Case Else
				Return ActivationDetails.ToInvariant(moDetails)
		End Select
	End Function

	''' <summary>
	''' Clears the activation back to a default state
	''' </summary>
	Public Sub Clear()
		' Only the type and details are reset; the market, the Changed flag and the last
		' validation messages are kept.
		menType = ActivationType.None
		moDetails = New ActivationDetails()
	End Sub

	''' <summary>
	''' instantiates an Activation object for a market
	''' </summary>
	''' <param name="poMarket">The Market associated with the Activation.</param>
	Public Sub New(ByVal poMarket As Market)
		' A market is required because Validate reads the current time from
		' moMarket.Host.RemoteTime and the display and serialisation helpers receive moMarket.
		If poMarket Is Nothing Then
			Throw New Exception("Activation::New poMarket cannot be nothing")
		End If
		moMarket = poMarket
		menType = ActivationType.None
		moDetails = New ActivationDetails()
	End Sub

	''' <summary>
	''' instantiates a Activation object from a Activation object
	''' </summary>
	''' <param name="poActivation">The Activation to copy</param>
	Public Sub New(ByVal poActivation As Activation)
		If poActivation Is Nothing Then
			Throw New Exception("Activation::New poActivation cannot be nothing")
		End If
		' The copy refers to the same Market object but gets its own ActivationDetails built from
		' the source's details. Changed starts True again and the validation messages are not
		' carried over.
		moMarket = poActivation.moMarket
		menType = poActivation.Type
		moDetails = New ActivationDetails(poActivation.moDetails)
	End Sub

	''' <summary>
	''' instantiates an Activation object of a given type
	''' </summary>
	''' <param name="poMarket">The Market associated with the Activation.</param>
	''' <param name="penActivationType">The type of Activation</param>
	Public Sub New(ByVal poMarket As Market, ByVal penActivationType As ActivationType)
		If poMarket Is Nothing Then
			Throw New Exception("Activation::New poMarket cannot be nothing")
		End If
		moMarket = poMarket
		menType = penActivationType
		moDetails = New ActivationDetails()
	End Sub

	''' <summary>
	''' instantiates an activation object
	''' </summary>
	''' <param name="poMarket">The market associated with the order</param>
	''' <param name="penActivationType">The order type</param>
	''' <param name="psDetails">The order's details</param>
	''' <param name="psValue">Optionally this may identify the order value</param>
	Friend Sub New(ByVal poMarket As Market, ByVal penActivationType As ActivationType, _
	   ByVal psDetails As String, ByVal psValue As String)
		If poMarket Is Nothing Then
			Throw New Exception("Activation::New poMarket cannot be nothing")
		End If
		moMarket = poMarket
		menType = penActivationType
		' The details string takes priority; the value string is parsed only when the details are
		' blank and the value is not. When both are blank, the blank details still go through
		' FromInvariant.
		If String.IsNullOrWhiteSpace(psDetails) AndAlso Not String.IsNullOrWhiteSpace(psValue) Then
			moDetails = ActivationDetails.FromNonJSONFormat(penActivationType, psValue, poMarket)
		Else
			moDetails = ActivationDetails.FromInvariant(psDetails)
		End If
		' Whichever parser ran, a Nothing result is replaced with default details, so moDetails is
		' never Nothing after construction.
		If moDetails Is Nothing Then moDetails = New ActivationDetails()
	End Sub

	''' <summary>
	''' Compare this Activation with another
	''' </summary>
	''' <returns>True if equal, false if not equal</returns>
	Public Function Equals(ByVal poActivation As Activation) As Boolean
		' A Nothing argument gives False. Unlike ToInvariant, the details are compared for every
		' type, so two Immediate activations with different details are not equal here.
		If poActivation IsNot Nothing Then
			If poActivation.Type = Me.Type Then
				If ActivationDetails.ToInvariant(poActivation.moDetails) = ActivationDetails.ToInvariant(moDetails) Then
					Return True
				End If
			End If
		End If
		Return False
	End Function

#End Region

#Region "Error Checking"

	''' <summary>
	''' Each read clears and refills the instance's own message list, so ValidationMessages reflects
	''' the most recent IsValid call. Each read also fetches the remote time again, so the result
	''' can change from one read to the next as times pass.
	''' </summary>
	Public ReadOnly Property IsValid() As Boolean
		Get
			'reset validation messages
			moValidationMessages.Clear()

			Validate(moValidationMessages)

			'return validate success
			Return moValidationMessages.Count = 0
		End Get
	End Property

	''' <summary>
	''' Appends to the caller's list without clearing it, which lets a caller gather messages from
	''' several objects into one list. Types not handled below, such as None and Immediate, add no
	''' messages.
	''' </summary>
	Friend Sub Validate(ByVal poValidationMessages As ValidationMessageList)

		' The remote time is read once so every "must be in the future" check in this call
		' compares against the same instant.
		Dim datCurrentMarketTime As DateTime = moMarket.Host.RemoteTime

		Select Case menType
			Case ActivationType.MarketActivate, ActivationType.MarketAmend

				' Only PreClose, PreOpen and Open are accepted for market activations and
				' amendments; any other mode adds an exception-level message.
				If Not moDetails.Mode = MarketMode.PreClose AndAlso Not moDetails.Mode = MarketMode.PreOpen AndAlso Not moDetails.Mode = MarketMode.Open Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Activation market mode can only be Open, PreOpen or PreClosed"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				' A DateTime with zero ticks is the default, unset value, so the check is skipped.
				' A cancel time equal to the current market time fails, because the test is "less
				' than or equal".
				If moDetails.CancelTime.Ticks > 0 AndAlso moDetails.CancelTime <= datCurrentMarketTime Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Cancel Time must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				' A negative delay can only come from a negative number of seconds given to the
				' setter; zero passes.
				If moDetails.CancelDelay.Ticks < 0 Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Cancel Time lapse must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

			Case ActivationType.OrderActivate, ActivationType.OrderAmend

				' An order activation needs either a submit time or a submit delay; both being
				' zero means neither was given. If a time is given, it must also be in the future.
				If moDetails.SubmitTime.Ticks = 0 AndAlso moDetails.SubmitDelay.Ticks = 0 Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Submit time must be specified"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				If moDetails.SubmitTime.Ticks > 0 AndAlso moDetails.SubmitTime <= datCurrentMarketTime Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Submit Time must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				If moDetails.SubmitDelay.Ticks < 0 Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Submit Time lapse must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				If moDetails.CancelTime.Ticks > 0 AndAlso moDetails.CancelTime <= datCurrentMarketTime Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Cancel Time must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				If moDetails.CancelDelay.Ticks < 0 Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Cancel Time lapse must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

			Case ActivationType.StopEntry, ActivationType.StopAmend

				' The four stop variants all require a trigger price and run the same checks on
				' the activation cancel and order cancel times and delays.
				If Not moDetails.Price.HasValue Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Trigger price must be specified"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				' ActCancelTime and ActCancelDelay are checked separately from CancelTime and
				' CancelDelay, so both pairs must pass on their own.
				If moDetails.ActCancelTime.Ticks > 0 AndAlso moDetails.ActCancelTime <= datCurrentMarketTime Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Activation Cancel Time must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If
				If moDetails.ActCancelDelay.Ticks < 0 Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Activation Cancel Time lapse must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				If moDetails.CancelTime.Ticks > 0 AndAlso moDetails.CancelTime <= datCurrentMarketTime Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Cancel Time must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If
				If moDetails.CancelDelay.Ticks < 0 Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Cancel Time lapse must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

			Case ActivationType.StopLoss, ActivationType.StopLossAmend

				If Not moDetails.Price.HasValue Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Trigger price must be specified"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				If moDetails.ActCancelTime.Ticks > 0 AndAlso moDetails.ActCancelTime <= datCurrentMarketTime Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Activation Cancel Time must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				If moDetails.ActCancelDelay.Ticks < 0 Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Activation Cancel Time lapse must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				If moDetails.CancelTime.Ticks > 0 AndAlso moDetails.CancelTime <= datCurrentMarketTime Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Cancel Time must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				If moDetails.CancelDelay.Ticks < 0 Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Cancel Time lapse must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

			Case ActivationType.BaseStopEntry, ActivationType.BaseStopAmend

				If Not moDetails.Price.HasValue Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Trigger price must be specified"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				If moDetails.ActCancelTime.Ticks > 0 AndAlso moDetails.ActCancelTime <= datCurrentMarketTime Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Activation Cancel Time must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				If moDetails.ActCancelDelay.Ticks < 0 Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Activation Cancel Time lapse must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				If moDetails.CancelTime.Ticks > 0 AndAlso moDetails.CancelTime <= datCurrentMarketTime Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Cancel Time must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				If moDetails.CancelDelay.Ticks < 0 Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Cancel Time lapse must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				' The base stop variants add one rule the plain stops lack: the bid/offer side
				' must be set to something other than None.
				If moDetails.BidOffer = BidOffer.None Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Bid/Offer must be specified"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

			Case ActivationType.BaseStopLoss, ActivationType.BaseStopLossAmend

				If Not moDetails.Price.HasValue Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Trigger price must be specified"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				If moDetails.ActCancelTime.Ticks > 0 AndAlso moDetails.ActCancelTime <= datCurrentMarketTime Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Activation Cancel Time must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				If moDetails.ActCancelDelay.Ticks < 0 Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Activation Cancel Time lapse must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				If moDetails.CancelTime.Ticks > 0 AndAlso moDetails.CancelTime <= datCurrentMarketTime Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Cancel Time must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				If moDetails.CancelDelay.Ticks < 0 Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Cancel Time lapse must be in the future"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

				If moDetails.BidOffer = BidOffer.None Then
					poValidationMessages.Add( _
						ValidationMessage.ValidationType.Activation, _
						ResourceManager.GetResourceString(Me.GetType, "Bid/Offer must be specified"), _
						ValidationMessage.ValidationLevelType.Exception)
				End If

		End Select
	End Sub

#End Region

#Region "Private Members"

	''' <summary>
	''' Holds every field the properties expose; it is replaced on Clear and built fresh in each
	''' constructor.
	''' </summary>
	Private moDetails As ActivationDetails
	Private moMarket As Market

	''' <summary>
	''' Changed starts True through the field initialiser, so a new or copied activation counts as
	''' changed until a caller sets it to False.
	''' </summary>
	Public Property Changed() As Boolean
		Get
			Return mbChanged
		End Get
		Set(ByVal value As Boolean)
			mbChanged = value
		End Set
	End Property
	Private mbChanged As Boolean = True

	''' <summary>
	''' Validation Messages of last problems with Activation
	''' </summary>
	''' <remarks>An empty validation message list indicates the order is legal</remarks>
	Public ReadOnly Property ValidationMessages() As ValidationMessageList
		Get
			Return moValidationMessages
		End Get
	End Property
	''' <summary>
	''' The list belongs to this instance and is returned by reference; IsValid clears and refills
	''' it.
	''' </summary>
	Private moValidationMessages As New ValidationMessageList

#End Region

End Class

''' <summary>
''' Represents a Volume/Price order
''' </summary>
Public Class PriceVolume

#Region "Public Properties"

	''' <summary>
	''' Empty means no market or no price. A zero volume or zero order count alone does not make the
	''' object empty.
	''' </summary>
	Public ReadOnly Property IsEmpty() As Boolean
		Get
			Return Me.Market Is Nothing OrElse Not Me.Price.HasValue
		End Get
	End Property

	Public Function Cash() As Decimal?
		' Comparing the nullable price with Nothing tests whether it has a value, so conversion to
		' cash is only attempted when a price is present.
		If Price IsNot Nothing Then
			Return DALLEDEX.Price.ToCash(Me.Market, Me.Price)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Same as the parameterless Cash, except that a missing price gives the caller's fallback
	''' value instead of Nothing.
	''' </summary>
	Public Function Cash(pdecNullValue As Decimal) As Decimal
		If Price IsNot Nothing Then
			Return DALLEDEX.Price.ToCash(Me.Market, Me.Price)
		Else
			Return pdecNullValue
		End If
	End Function

	Public Function Display() As String
		' Unlike Cash, the price is passed through without a null check, so formatting of an empty
		' price is left to Price.ToDisplay.
		Return DALLEDEX.Price.ToDisplay(Me.Market, Me.Price)
	End Function

#End Region

#Region "Constructors Etc."
	''' <summary>
	''' Represents an empty PriceVolume object.
	''' </summary>
	Public Shared Empty As New PriceVolume(Nothing, Nothing, 0, 0, False)

	''' <summary>
	''' Instantiates an empty PriceVolume object
	''' </summary>
	Public Sub New()
		' Same state as the shared Empty instance: no market, no price, zero volume and orders,
		' not implied.
		Market = Nothing
		Price = Nothing
		Volume = 0
		NumOfOrders = 0
		Me.Implied = False
	End Sub
	''' <summary>
	''' Instantiates a new PriceVolume object.
	''' </summary>
	''' <param name="poMarket">The market of the quote</param>
	''' <param name="poPrice">The price of the quote</param>
	''' <param name="piVolume">The volume at the price</param>
	''' <param name="piNumOfOrders">The number of orders at the price</param>
	''' <param name="pbImplied">True if implied</param>
	Public Sub New(ByVal poMarket As Market, ByVal poPrice As Price?, ByVal piVolume As Integer, ByVal piNumOfOrders As Integer, ByVal pbImplied As Boolean)
		' The fields are ReadOnly, so these assignments are only allowed in a constructor, and the
		' object cannot change afterwards.
		Market = poMarket
		Volume = piVolume
		Price = poPrice
		NumOfOrders = piNumOfOrders
		Me.Implied = pbImplied
	End Sub

	''' <summary>
	''' The markets must be the same object, not merely equal ones. Implied is not part of the
	''' comparison, so an implied and a non-implied quote with equal values compare equal.
	''' </summary>
	Public Overloads Function Equals(ByVal poPriceVolume As PriceVolume) As Boolean
		Return ((Me.Market Is poPriceVolume.Market) _
		 AndAlso (Me.Price.Equals(poPriceVolume.Price)) _
		 AndAlso (Me.Volume = poPriceVolume.Volume) _
		 AndAlso (Me.NumOfOrders = poPriceVolume.NumOfOrders))
	End Function
	''' <summary>
	''' Override of string function to show readable order
	''' </summary>
	Public Overrides Function ToString() As String
		' An empty quote prints as "<Empty>". Otherwise, volume 5 at a price, with 3 orders and
		' Implied set, prints the volume, "@", the price's ToString, a comma, 3 and " Implied".
		If Me.IsEmpty Then
			Return "<Empty>"
		Else
			Return String.Format("{0}@{1}, {2}{3}", _
			 Volume, Price.ToString, NumOfOrders, IIf(Me.Implied, " Implied", ""))
		End If
	End Function

#End Region

	''' <summary>
	''' Public ReadOnly fields rather than properties; they are assigned only in the two
	''' constructors.
	''' </summary>
	Public ReadOnly Market As Market
	Public ReadOnly Price As Price?
	Public ReadOnly Volume As Integer
	Public ReadOnly NumOfOrders As Integer
	Public ReadOnly Implied As Boolean

End Class
