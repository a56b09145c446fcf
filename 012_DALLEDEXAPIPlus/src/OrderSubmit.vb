' Holds a list of OrderSubmitAction items that are meant to go to the exchange together, checks
' them against the rules of the chosen OrderLink, and sends them grouped by market and account.
' Validation is cached: property setters, Add, Remove and Clear raise a dirty flag, and IsValid
' reruns Validate only when that flag or an item's own change flag is set. Submit builds one
' PositionSubmission per market/account pair, merges their results and appends the orders they
' sent to SubmittedOrders. Between BeginPriceChecking and EndPriceChecking, instant fill and
' trigger events from the items are re-raised as this object's own events.
Imports System.Collections.ObjectModel
Imports System.Drawing

Public Class OrderSubmit
	Implements IDisposable, ICollection
	''' <summary>
	''' Host passed in by the constructor; Submit reads its settings and every action built by the
	''' long Add overload receives it.
	''' </summary>
	Private moHost As Host
#Region " Events "
       Public Event OrderSubmitSent(poOrderSubmit As OrderSubmit)
       ''' <summary>
       ''' Relayed from an item's InstantFillChanged, but only while the item was registered during
       ''' price checking.
       ''' </summary>
       Public Event InstantFillChanged(poOrderAction As OrderAction)
       Public Event InstantTriggerChanged(poOrderAction As OrderAction)
#End Region

#Region " Properties "
       ''' <summary>
       ''' Backing store for the collection; every entry is an OrderSubmitAction, since both Add
       ''' overloads are the only members that insert and the indexer casts each entry back to that
       ''' type.
       ''' </summary>
       Private moCol As New ArrayList
       Private menOrderLink As OrderLink = 0
       Private menOrderSource As OrderSource = 0
       Private menOrderSourceMethod As OrderSourceMethod = 0
       ''' <summary>
       ''' Dirty flag for the submission-level settings and the item list; it starts True so the
       ''' first IsValid call always runs Validate.
       ''' </summary>
       Private mbChanged As Boolean = True
       Private moValidationMessages As New ValidationMessageList()
       ''' <summary>
       ''' Cached result of the last Validate run; IsValid returns it directly while nothing has
       ''' changed.
       ''' </summary>
       Private mbIsValid As Boolean
       ''' <summary>
       ''' Gates RegisterOrderSubmitAction, so items added while this is False get no event
       ''' handlers.
       ''' </summary>
       Private blnPriceChecking As Boolean
       Private menAppType As ApplicationType = 0
       Private msATSRegulatoryID As String = ""
       ''' <summary>
       ''' A list of submitted orders in correct order.
       ''' </summary>
       ''' <remarks></remarks>
       Private moSubmittedOrders As New List(Of Order)

       ''' <summary>
       ''' Gets a list of the orders that were submitted in the correct order as a ReadOnlyCollection.
       ''' </summary>
       ''' <value></value>
       ''' <remarks></remarks>
       Public ReadOnly Property SubmittedOrders() As ReadOnlyCollection(Of Order)
           Get
               ' Submit only appends to this list and no member of the class clears it, so
               ' repeated Submit calls keep adding to it.
               Return moSubmittedOrders.AsReadOnly
           End Get
       End Property

       ''' <summary>
       ''' Gets a list of validation errors.
       ''' </summary>
       ''' <value>List of validation errors.</value>
       ''' <remarks></remarks>
       Public ReadOnly Property ValidationMessages() As ValidationMessageList
           Get
               Return moValidationMessages
           End Get
       End Property


	''' <summary>
       ''' Gets or sets how the orders are sent to the exchange (OCO, AOCO, plain).
       ''' </summary>
       ''' <value>The order link type.</value>
       ''' <remarks></remarks>
       Public Property OrderLink() As OrderLink
           Get
               Return menOrderLink
           End Get
           Set(ByVal value As OrderLink)
               ' Assigning the value it already holds leaves the dirty flag alone, so the cached
               ' validation result survives the call.
               If menOrderLink <> value Then
                   menOrderLink = value
                   mbChanged = True
               End If
           End Set
       End Property

       ''' <summary>
       ''' Gets or sets the source of the order submission, i.e. T4, GMI, DMA, etc
       ''' </summary>
       ''' <value>The source.</value>
       ''' <remarks></remarks>
       Public Property OrderSource() As OrderSource
           Get
               Return menOrderSource
           End Get
           Set(ByVal value As OrderSource)
               If menOrderSource <> value Then
                   menOrderSource = value
                   mbChanged = True
               End If
           End Set
       End Property

       ''' <summary>
       ''' Gets or sets the source method of the order submission
       ''' </summary>
       ''' <value>The source method types.</value>
       ''' <remarks></remarks>
       Public Property OrderSourceMethod() As OrderSourceMethod
           Get
               Return menOrderSourceMethod
           End Get
           Set(ByVal value As OrderSourceMethod)
               If menOrderSourceMethod <> value Then
                   menOrderSourceMethod = value
                   mbChanged = True
               End If
           End Set
       End Property

       Public Property AppType As ApplicationType
           Get
               Return menAppType
           End Get
           Set(value As ApplicationType)
               If menAppType <> value Then
                   menAppType = value
                   mbChanged = True
               End If
           End Set
       End Property

       Public Property ATSRegulatoryID As String
           Get
               Return msATSRegulatoryID
           End Get
           Set(value As String)
               If msATSRegulatoryID <> value Then
                   msATSRegulatoryID = value
                   mbChanged = True
               End If
           End Set
       End Property

#End Region

#Region " Submit Message Properties "

       ''' <summary>
       ''' If the Validations Message collections contains messages, this function returns the first.
       ''' </summary>
       ''' <value></value>
       ''' <remarks></remarks>
       Public ReadOnly Property FirstMessage() As ValidationMessage
           Get
               ' Submission-level messages take priority; only when there are none are the items
               ' searched in collection order, and the first message of the first item that has
               ' any is returned.
               If ValidationMessages.Count > 0 Then Return ValidationMessages(0)
               For i As Integer = 0 To Count - 1
                   If Me(i).ValidationMessages.Count > 0 Then
                       Return Me(i).ValidationMessages(0)
                   End If
               Next
               Return Nothing
           End Get
       End Property

       ''' <summary>
       ''' Returns the test of the message from the FirstMessage method
       ''' </summary>
       ''' <value></value>
       ''' <remarks></remarks>
       Public ReadOnly Property FirstMessageText() As String
           Get
               ' Turns a missing message into an empty string, so callers can show the text
               ' without a null check.
               Dim loMessage As ValidationMessage = FirstMessage
               If loMessage Is Nothing Then Return ""
               Return loMessage.Message
           End Get
       End Property

	Public Function GetAllValidationMessages() As ValidationMessageList

		' The new list starts from the submission-level messages, and each item's own messages are
		' then appended in collection order.
		Dim loValidationMessageList As New ValidationMessageList(ValidationMessages)
		For i As Integer = 0 To Count - 1
			loValidationMessageList.Add(Me(i).ValidationMessages)
		Next

		Return loValidationMessageList
	End Function


	''' <summary>
	''' Gets a list of all validation warning messages for the submission and underlying actions.
	''' </summary>
	Public Function GetAllValidationWarningMessages() As ValidationMessageList

		' Unlike GetAllValidationMessages, this starts empty and gathers warnings from the items
		' only, not from the submission itself.
		Dim loValidationMessageList As New ValidationMessageList()
		For i As Integer = 0 To Count - 1
			loValidationMessageList.Add(Me(i).ValidationWarningMessages)
		Next

		Return loValidationMessageList
	End Function

#End Region

#Region " New "
	''' <summary>
	''' Writes the fields directly instead of going through the setters; mbChanged is already True
	''' from its initializer, so the first IsValid still validates.
	''' </summary>
	Friend Sub New(ByVal poHost As Host, ByVal penOrderSource As OrderSource, Optional ByVal penOrderSourceMethod As OrderSourceMethod = 0)
		MyBase.New()
		moHost = poHost
		menOrderSource = penOrderSource
		menOrderSourceMethod = penOrderSourceMethod
	End Sub
#End Region

#Region " Dispose "
       ''' <summary>
       ''' Each item's handlers are detached before that item is disposed, so a disposed action can
       ''' no longer raise events into this object.
       ''' </summary>
       Public Sub Dispose() Implements IDisposable.Dispose

           If moCol Is Nothing Then Exit Sub

           ' Iterate through the collection and dispose of each item.
           Dim item As OrderSubmitAction
           For i As Integer = 0 To moCol.Count - 1
               item = CType(moCol(i), OrderSubmitAction)
               UnregisterOrderSubmitAction(item)
               item.Dispose()
           Next
       End Sub
#End Region

#Region " BeginPriceChecking "
       ''' <summary>
       ''' The flag is set before the loop because RegisterOrderSubmitAction does nothing while it
       ''' is False; actions added later are registered by Add for the same reason.
       ''' </summary>
       Public Sub BeginPriceChecking()
           blnPriceChecking = True
           If moCol Is Nothing Then Exit Sub
           ' Register and Begin Price Check for each item in the collection.
           Dim item As OrderSubmitAction
           For i As Integer = 0 To moCol.Count - 1
               item = CType(moCol(i), OrderSubmitAction)
               ' The item starts its own price checking before its handlers are attached here.
               item.BeginPriceChecking()
               Me.RegisterOrderSubmitAction(item)
           Next
       End Sub
#End Region

#Region " EndPriceChecking "
       Public Sub EndPriceChecking()
           ' Clearing the flag first means actions added after this call are not registered;
           ' detaching handlers that were never attached has no effect.
           blnPriceChecking = False
           If moCol Is Nothing Then Exit Sub
           'Unregister and End Price Check for each item in the collection.
           Dim item As OrderSubmitAction
           For i As Integer = 0 To moCol.Count - 1
               item = CType(moCol(i), OrderSubmitAction)
               item.EndPriceChecking()
               UnregisterOrderSubmitAction(item)
           Next
       End Sub
#End Region

#Region " Submit "
       Public Function Submit() As OrderSendResult

           ' When the host setting disables submission, nothing is grouped or sent and no
           ' OrderSubmitSent event is raised.
           If moHost.Settings.SubmissionRevisionDisabled = True Then
               Trace.WriteLine(String.Format("OrderSubmit::Submit Error: Settings.SubmissionRevisionDisabled = True"), "Error")
               Return OrderSendResult.Disabled
           End If

           Try

			' Keyed collection of one PositionSubmission per market/account pair, so actions for
			' the same position travel together in a single submission.
			Dim loPosSubmissions As New HashArrayList
			Dim loPosSubmission As PositionSubmission

			Dim lenResult As OrderSendResult
			Dim loItem As OrderSubmitAction
               For i As Integer = 0 To moCol.Count - 1
                   loItem = Me(i)
				' The key joins the two IDs with an underscore, for example market ID 12 and
				' account ID 7 give "12_7"; a key not yet seen gives Nothing and a new group is
				' created.
				loPosSubmission = loPosSubmissions(String.Format("{0}_{1}", loItem.Market.MarketID, loItem.Account.AccountID))
				If loPosSubmission Is Nothing Then
                       ' The first action seen for a pair creates the group from that account's
                       ' position in the market and copies the link, source, source method, app
                       ' type and ATS ID onto it.
                       Dim loPos = loItem.Account.Positions(loItem.Market)
					loPosSubmission = loPos.Submission()
					loPosSubmission.OrderLink = menOrderLink
					loPosSubmission.OrderSource = menOrderSource
					loPosSubmission.OrderSourceMethod = menOrderSourceMethod
					loPosSubmission.AppType = menAppType
                       loPosSubmission.ATSRegulatoryID = msATSRegulatoryID
					loPosSubmissions.Add(loPosSubmission, String.Format("{0}_{1}", loItem.Market.MarketID, loItem.Account.AccountID))
				End If
				' Actions are added in collection order, so the trigger-first layout that the
				' AutoOCO and Spark checks require is kept inside each group.
				loPosSubmission.Add(loItem)
			Next

			' Starts from success and lets each group's result override it: a Failed or Queued
			' result replaces the running value and any other result leaves it as it is. For
			' example, groups returning Failed then Queued give Queued, while Queued then Failed
			' give Failed.
			lenResult = OrderSendResult.Successfull
			For i As Integer = 0 To loPosSubmissions.Count - 1
				loPosSubmission = TryCast(loPosSubmissions(i), PositionSubmission)
				If Not loPosSubmission Is Nothing Then
					Select Case loPosSubmission.Submit()
						Case OrderSendResult.Failed
							lenResult = OrderSendResult.Failed
						Case OrderSendResult.Queued
							lenResult = OrderSendResult.Queued
					End Select
				End If
				' Orders are appended group by group in the order the groups were created, which
				' is the order SubmittedOrders exposes.
				moSubmittedOrders.AddRange(loPosSubmission.SubmittedOrders)
			Next

               ' Raised once for the whole submission after every group has been submitted,
               ' whatever the merged result.
               RaiseEvent OrderSubmitSent(Me)

			Return lenResult

		Catch ex As Exception
			' Any exception while grouping or submitting is written to the trace and reported as
			' Failed, and OrderSubmitSent is not raised.
			Trace.WriteLine(String.Format("OrderSubmit::Submit Error: {0}", ex.ToString), "Error")
			Return OrderSendResult.Failed
		End Try

	End Function
#End Region

#Region " IsValid "
       Public Function IsValid() As Boolean
           ' The flags are reset only after Validate has run, so a change made during validation
           ' would not be noticed on the next call.
           If HasChanged() Then
               Validate()
               ResetChangedFlag()
           End If
           Return mbIsValid
       End Function
#End Region

#Region " HasChanged "
       ''' <summary>
       ''' Returns True as soon as the submission or any single item reports a change; when none
       ''' does, the function ends without an explicit Return and VB yields False.
       ''' </summary>
       Private Function HasChanged() As Boolean
           If mbChanged Then Return True
           Dim item As OrderSubmitAction
		' For Each goes through GetEnumerator on moCol, so the list must not be changed while this
		' loop runs.
		For Each item In Me
			If item.HasChanged() Then Return True
		Next
       End Function
#End Region

#Region " ResetChangedFlag "
       Private Sub ResetChangedFlag()
		' Clears the submission flag and then each item's flag, so every part counts as unchanged
		' until it is edited again.
		mbChanged = False
		Dim item As OrderSubmitAction
		For Each item In Me
			item.ResetChangedFlag()
		Next
       End Sub
#End Region

#Region " Validate "
       Private Sub Validate()

           ' Submission-level messages are rebuilt from scratch on every run, so stale errors from
           ' an earlier link type do not survive.
           Me.moValidationMessages.Clear()
           Dim item As OrderSubmitAction

           ' Each linked order type has its own structural checks; any other link value only asks
           ' each item to validate itself.
           Select Case menOrderLink
               Case OrderLink.OCO
                   mbIsValid = ValidateOCO()

               Case OrderLink.AutoOCO, OrderLink.NonStandardAutoOCO
                   mbIsValid = ValidateAutoOCO()

               Case OrderLink.NonStandardAutoOCOm, OrderLink.PrimeAutoOCO
                   mbIsValid = ValidateAutoOCOm()

               Case OrderLink.Spark
                   mbIsValid = ValidateSpark()

               Case Else
                   mbIsValid = True
                   For Each item In Me
                       ' And rather than AndAlso is used, so every item's Validate still runs
                       ' after one fails and each item collects its own messages.
                       mbIsValid = mbIsValid And item.Validate(Me.OrderLink)
                   Next
           End Select


       End Sub


       ''' <summary>
       ''' Requires exactly two actions, a stop and a limit on the same side, with equal volume, the
       ''' same time type (GTC or 0) and no activation. For example, a Buy Stop 5 GTC with a Buy
       ''' Limit 5 GTC passes these checks, while a Buy Stop with a Sell Limit adds a buy/sell
       ''' message.
       ''' </summary>
       Private Function ValidateOCO() As Boolean

           ' Assume failure
           ValidateOCO = False

           ' Any other count adds a single message and returns False without calling Validate on
           ' the items.
           If Count = 2 Then
               ' Two stop/limit orders
               Dim loOrder1 As OrderSubmitAction = Me(0)
               Dim loOrder2 As OrderSubmitAction = Me(1)
               If ((loOrder1.IsStop AndAlso loOrder2.IsLimit) OrElse (loOrder1.IsLimit AndAlso loOrder2.IsStop)) = False Then
                   moValidationMessages.Add(ValidationMessage.ValidationType.OCORequiresStopAndLimit, ResourceManager.GetResourceString(Me.GetType(), "OCO orders must comprise both a stop and limit type order"), ValidationMessage.ValidationLevelType.Exception)
               End If

               If loOrder1.BuySell <> loOrder2.BuySell Then
                   moValidationMessages.Add(ValidationMessage.ValidationType.OCOOrdersBuySell, ResourceManager.GetResourceString(Me.GetType(), "OCO orders must comprise of either two buy orders or two sell orders"), ValidationMessage.ValidationLevelType.Exception)
               End If

               If loOrder1.Volume <> loOrder2.Volume Then
                   moValidationMessages.Add(ValidationMessage.ValidationType.OCOVolumesNotEqual, ResourceManager.GetResourceString(Me.GetType(), "OCO orders must have the same volume"), ValidationMessage.ValidationLevelType.Exception)
               End If

               If loOrder1.TimeType <> loOrder2.TimeType Then
                   moValidationMessages.Add(ValidationMessage.ValidationType.OCOOrdersTimeType, ResourceManager.GetResourceString(Me.GetType(), "OCO orders must have the same time type"), ValidationMessage.ValidationLevelType.Exception)
               End If

               ' Checking only the first order is enough for this rule, because the check above
               ' has already flagged any difference between the two time types.
               If loOrder1.TimeType <> TimeType.GoodTillCancel AndAlso loOrder1.TimeType <> 0 Then
                   moValidationMessages.Add(ValidationMessage.ValidationType.OCOOrdersTimeType, ResourceManager.GetResourceString(Me.GetType(), "OCO orders can only be either GTC or normal time type"), ValidationMessage.ValidationLevelType.Exception)
               End If

               ' Check actications.
               If loOrder1.Activation.Type <> ActivationType.None OrElse _
                  loOrder2.Activation.Type <> ActivationType.None Then
                   moValidationMessages.Add(ValidationMessage.ValidationType.OCOActivationOrder, ResourceManager.GetResourceString(Me.GetType(), "OCO orders cannot be activation orders"), ValidationMessage.ValidationLevelType.Exception)
               End If

               ' Submission-level success needs an empty message list; the items are then
               ' validated with the non-short-circuit And, so both items still record their own
               ' messages.
               ValidateOCO = (moValidationMessages.Count = 0)
               ValidateOCO = ValidateOCO And loOrder1.Validate(Me.OrderLink)
               ValidateOCO = ValidateOCO And loOrder2.Validate(Me.OrderLink)

           Else
               ' Ensure one and only pair of stop/limit orders
               moValidationMessages.Add(ValidationMessage.ValidationType.OCORequiresTwoOrders, ResourceManager.GetResourceString(Me.GetType(), "OCO's require two orders"), ValidationMessage.ValidationLevelType.Exception)
           End If

       End Function


#Region " ValidateAutoOCO "
       ''' <summary>
       ''' Expects exactly three actions: a trigger first, followed by two held orders that form a
       ''' stop/limit OCO on the side opposite the trigger, each with zero volume.
       ''' </summary>
       Private Function ValidateAutoOCO() As Boolean

           ' Assume failure
           ValidateAutoOCO = False

           ' A count other than three adds one message and returns False without validating the
           ' items.
           If Count = 3 Then
               ' Trigger + OCO
               Dim loOrder1 As OrderSubmitAction = Me.Item(0)
               Dim loOrder2 As OrderSubmitAction = Me.Item(1)
               Dim loOrder3 As OrderSubmitAction = Me.Item(2)
               ' The trigger at index 0 must not be held, while indexes 1 and 2 must both be held;
               ' for example, a trigger followed by a held stop and a held limit passes.
               If Not ((loOrder1.Activation.Type <> ActivationType.Hold AndAlso _
                   loOrder2.Activation.Type = ActivationType.Hold) AndAlso _
                   loOrder3.Activation.Type = ActivationType.Hold) Then
                   moValidationMessages.Add(ValidationMessage.ValidationType.AOCOTriggerRequired, ResourceManager.GetResourceString(Me.GetType(), "AutoOCO's require a trigger order and a held OCO"), ValidationMessage.ValidationLevelType.Exception)
               End If

               ' The trigger is compared only with the second order, and the third is held to the
               ' second's side further down, so both held orders end up opposite the trigger.
               If loOrder1.BuySell = loOrder2.BuySell Then
                   moValidationMessages.Add(ValidationMessage.ValidationType.AOCOTriggerBuySell, ResourceManager.GetResourceString(Me.GetType(), "OCO orders must comprise of either two buy orders or two sell orders"), ValidationMessage.ValidationLevelType.Exception)
               End If

               ' Combined with the equal time type check below, a GTC trigger forces both held
               ' orders to be GTC.
               If loOrder1.TimeType = TimeType.GoodTillCancel AndAlso loOrder2.TimeType <> TimeType.GoodTillCancel Then
                   moValidationMessages.Add(ValidationMessage.ValidationType.AOCOOrdersTimeType, ResourceManager.GetResourceString(Me.GetType(), "OCO orders must also be GTC's if trigger is a GTC order"), ValidationMessage.ValidationLevelType.Exception)
               End If

               If Not ((loOrder2.IsStop AndAlso loOrder3.IsLimit) OrElse (loOrder2.IsLimit AndAlso loOrder3.IsStop)) Then
                   moValidationMessages.Add(ValidationMessage.ValidationType.OCORequiresStopAndLimit, ResourceManager.GetResourceString(Me.GetType(), "OCO orders must comprise both a stop and limit type order"), ValidationMessage.ValidationLevelType.Exception)
               End If

               If loOrder2.BuySell <> loOrder3.BuySell Then
                   moValidationMessages.Add(ValidationMessage.ValidationType.OCOOrdersBuySell, ResourceManager.GetResourceString(Me.GetType(), "OCO orders must comprise of either two buy orders or two sell orders"), ValidationMessage.ValidationLevelType.Exception)
               End If

               ' Held legs must carry zero volume; any nonzero volume on either leg adds the
               ' message once.
               If loOrder2.Volume <> 0 OrElse loOrder3.Volume <> 0 Then
                   moValidationMessages.Add(ValidationMessage.ValidationType.AOCOVolumesMustBeZero, ResourceManager.GetResourceString(Me.GetType(), "AutoOCO held orders must have zero volume"), ValidationMessage.ValidationLevelType.Exception)
               End If

			If loOrder2.TimeType <> loOrder3.TimeType Then
				moValidationMessages.Add(ValidationMessage.ValidationType.OCOOrdersTimeType, ResourceManager.GetResourceString(Me.GetType(), "OCO orders must have the same time type"), ValidationMessage.ValidationLevelType.Exception)
			End If

               If loOrder2.TimeType <> TimeType.GoodTillCancel AndAlso loOrder2.TimeType <> 0 Then
                   moValidationMessages.Add(ValidationMessage.ValidationType.OCOOrdersTimeType, ResourceManager.GetResourceString(Me.GetType(), "OCO orders can only be either GTC or normal time type"), ValidationMessage.ValidationLevelType.Exception)
               End If

               ' Check actications.
               If loOrder2.Activation.Type <> ActivationType.Hold OrElse _
                   loOrder3.Activation.Type <> ActivationType.Hold Then
                   moValidationMessages.Add(ValidationMessage.ValidationType.AOCOActivationOrder, ResourceManager.GetResourceString(Me.GetType(), "AutoOCO's require a trigger order and a held OCO"), ValidationMessage.ValidationLevelType.Exception)
               End If

               ' As in ValidateOCO, the submission-level result comes from the message count and
               ' each of the three items is still validated with And.
               ValidateAutoOCO = (moValidationMessages.Count = 0)
               ValidateAutoOCO = ValidateAutoOCO And loOrder1.Validate(Me.OrderLink)
               ValidateAutoOCO = ValidateAutoOCO And loOrder2.Validate(Me.OrderLink)
               ValidateAutoOCO = ValidateAutoOCO And loOrder3.Validate(Me.OrderLink)

           Else
               ' Ensure one trigger order and pair of stop/limit orders
               moValidationMessages.Add(ValidationMessage.ValidationType.AOCORequiresTriggerAndOCO, ResourceManager.GetResourceString(Me.GetType(), "AutoOCO's require three orders"), ValidationMessage.ValidationLevelType.Exception)
           End If

       End Function
#End Region


#Region " AOCO2 Validate (Multiple Held Orders) "

       ''' <summary>
       ''' Variant allowing any number of held orders after the trigger: index 0 is the trigger and
       ''' every later action must be held, opposite in side, zero in volume and GTC or 0 in time
       ''' type.
       ''' </summary>
       Private Function ValidateAutoOCOm() As Boolean
           ' Assume failure
           ValidateAutoOCOm = False
           ' Trigger + OCO
           If Count > 1 Then
               ' The gate above lets any count of two or more reach this point, so a trigger with
               ' a single held order is checked like any other.
               Dim loTriggerOrder As OrderSubmitAction = Me.Item(0)
               If Not (loTriggerOrder.Activation.Type <> ActivationType.Hold) Then
                   moValidationMessages.Add(ValidationMessage.ValidationType.AOCOTriggerRequired, ResourceManager.GetResourceString(Me.GetType(), "AutoOCO's require a trigger order and at least two held orders that make up the OCO."), ValidationMessage.ValidationLevelType.Exception)
               End If
               ' Trigger Order can not be GTC
               If loTriggerOrder.TimeType = TimeType.GoodTillCancel Then
                   ' A GTC trigger is flagged here regardless of the held orders, unlike
                   ' ValidateAutoOCO, which accepts a GTC trigger.
                   moValidationMessages.Add(ValidationMessage.ValidationType.TimeType, ResourceManager.GetResourceString(Me.GetType(), "GTC's are not supported for this order type"), ValidationMessage.ValidationLevelType.Exception)
               End If

               ' Every held order is checked on its own, so one bad leg can add several messages
               ' and several bad legs repeat them.
               For i As Integer = 1 To Count - 1
                   Dim loHeldOrder As OrderSubmitAction = Me.Item(i)
                   If Not (loHeldOrder.Activation.Type = ActivationType.Hold) Then
                       moValidationMessages.Add(ValidationMessage.ValidationType.AOCOTriggerRequired, ResourceManager.GetResourceString(Me.GetType(), "AutoOCO's require a trigger order and a held OCO"), ValidationMessage.ValidationLevelType.Exception)
                   End If
                   If loTriggerOrder.BuySell = loHeldOrder.BuySell Then
                       moValidationMessages.Add(ValidationMessage.ValidationType.AOCOTriggerBuySell, ResourceManager.GetResourceString(Me.GetType(), "OCO orders must comprise of either two buy orders or two sell orders"), ValidationMessage.ValidationLevelType.Exception)
                   End If
                   If loTriggerOrder.TimeType = TimeType.GoodTillCancel AndAlso loHeldOrder.TimeType <> TimeType.GoodTillCancel Then
                       moValidationMessages.Add(ValidationMessage.ValidationType.AOCOOrdersTimeType, ResourceManager.GetResourceString(Me.GetType(), "OCO orders must also be GTC's if trigger is a GTC order"), ValidationMessage.ValidationLevelType.Exception)
                   End If
                   If loHeldOrder.Volume <> 0 Then
                       moValidationMessages.Add(ValidationMessage.ValidationType.AOCOVolumesMustBeZero, ResourceManager.GetResourceString(Me.GetType(), "AutoOCO held orders must have zero volume"), ValidationMessage.ValidationLevelType.Exception)
                   End If
                   If loHeldOrder.TimeType <> TimeType.GoodTillCancel AndAlso loHeldOrder.TimeType <> 0 Then
                       moValidationMessages.Add(ValidationMessage.ValidationType.OCOOrdersTimeType, ResourceManager.GetResourceString(Me.GetType(), "OCO orders can only be either GTC or normal time type"), ValidationMessage.ValidationLevelType.Exception)
                   End If
               Next

               ' After the structural checks, every action including the trigger is validated with
               ' And, so each one records its own messages.
               ValidateAutoOCOm = (moValidationMessages.Count = 0)
               Dim loOrder As OrderSubmitAction
               For Each loOrder In Me
                   ValidateAutoOCOm = ValidateAutoOCOm And loOrder.Validate(Me.OrderLink)
               Next
           Else
               ' Ensure one trigger order and pair of stop/limit orders
               moValidationMessages.Add(ValidationMessage.ValidationType.AOCORequiresTriggerAndOCO, ResourceManager.GetResourceString(Me.GetType(), "AutoOCO's require at least three orders"), ValidationMessage.ValidationLevelType.Exception)
           End If
       End Function

#End Region

#Region " ValidateSpark "
       ''' <summary>
       ''' Accepts two to six actions: the first must not be held and every later one must be held.
       ''' For example, a count of 7 adds only the over-maximum message and returns False without
       ''' validating any item.
       ''' </summary>
       Private Function ValidateSpark() As Boolean

           ' Assume failure
           ValidateSpark = False

           If Count < 2 Then
               ' Error
               moValidationMessages.Add(ValidationMessage.ValidationType.SparkUnderMinLegs, ResourceManager.GetResourceString(Me.GetType(), "Spark orders require at least 2 orders"), ValidationMessage.ValidationLevelType.Exception)
           ElseIf Count > 6 Then
               ' Error
               moValidationMessages.Add(ValidationMessage.ValidationType.SparkOverMaxLegs, ResourceManager.GetResourceString(Me.GetType(), "Spark orders cannot have more that 6 orders"), ValidationMessage.ValidationLevelType.Exception)
           Else
               ' A held first order means there is no trigger, which is the only condition this
               ' check rejects.
               If Me(0).Activation.Type = ActivationType.Hold Then
                   moValidationMessages.Add(ValidationMessage.ValidationType.SparkTriggerRequired, ResourceManager.GetResourceString(Me.GetType(), "Spark orders require a trigger order and at least one held order"), ValidationMessage.ValidationLevelType.Exception)
               End If
               ' One Trigger and multiple held orders
               For i As Integer = 1 To Count - 1
                   If Me(i).Activation.Type <> ActivationType.Hold Then
                       moValidationMessages.Add(ValidationMessage.ValidationType.SparkActivationOrder, ResourceManager.GetResourceString(Me.GetType(), "Spark orders require a trigger order and at least one held order"), ValidationMessage.ValidationLevelType.Exception)
                       ' Only the first non-held later order is reported, so several such orders
                       ' still produce a single message.
                       Exit For
                   End If
               Next

               ' Success needs no submission-level messages; every item is then validated with And
               ' so each records its own messages.
               ValidateSpark = (moValidationMessages.Count = 0)
               Dim loOrder As OrderSubmitAction
               For Each loOrder In Me
                   ValidateSpark = ValidateSpark And loOrder.Validate(Me.OrderLink)
               Next
           End If

       End Function
#End Region

#End Region

#Region " Add "
       Public Sub Add(ByVal poSubmitAction As OrderSubmitAction)
           ' Nothing and an action already in the list are ignored without error, and in that case
           ' the dirty flag is left as it is.
           If poSubmitAction Is Nothing OrElse moCol.Contains(poSubmitAction) Then Return
           moCol.Add(poSubmitAction)
           RegisterOrderSubmitAction(poSubmitAction)
           mbChanged = True
       End Sub

       ''' <summary>
       ''' Adds an order action to the collection
       ''' </summary>
       ''' <param name="poAccount">The account containing the position with the market.</param>
       ''' <param name="poMarket">The market in which to trade on.</param>
       ''' <param name="penBuySell">Buy or Sell.</param>
       ''' <param name="penPriceType">Market|Limit|Stop.</param>
       ''' <param name="penTimeType">Normal|GTC|Fill|FillKill|Limit.</param>
       ''' <param name="piVolume">Number of contracts.</param>
       ''' <param name="poLimitPrice">Limit price, can be null if there is not a (Market price type).</param>
       ''' <param name="poStopPrice">Stop price, can be null if there is not a stop price.</param>
       ''' <param name="penOpenClose">Open/Close indicator (set to Closing if trading to close position) or set to open to stop automatic target setting, or nothing to leave to defaults.</param>
       ''' <param name="psTag">Order Tag Reference</param>
       ''' <param name="poActivation">Activation settings to copy; if nothing, a default activation for the market is used.</param>
       ''' <remarks></remarks>
       Public Function Add(ByVal poAccount As Account _
         , ByVal poMarket As Market _
         , ByVal penBuySell As BuySell _
         , ByVal penPriceType As PriceType _
         , ByVal penTimeType As TimeType _
         , ByVal piVolume As Integer _
         , Optional ByVal poLimitPrice As Price? = Nothing _
         , Optional ByVal poStopPrice As Price? = Nothing _
         , Optional ByVal penOpenClose As OpenClose = -1 _
         , Optional ByVal psTag As String = "" _
         , Optional ByVal poTrailPrice As Price? = Nothing _
         , Optional ByVal poActivation As Activation = Nothing _
         , Optional ByVal pbPrimaryUser As Boolean = True _
	  , Optional ByVal piMaxShow As Integer = 0 _
	  , Optional ByVal psTagRelationID As String = "" _
	  , Optional ByVal piMaxVolume As Integer = 0 _
         ) As OrderSubmitAction

           ' Creates the action for the given account and market, copies each argument onto it,
           ' and then adds it the same way the other overload does.
           Dim lo As New OrderSubmitAction(moHost, poAccount, poMarket)
           lo.BuySell = penBuySell
           lo.PriceType = penPriceType
           lo.TimeType = penTimeType
           lo.Volume = piVolume
           lo.LimitPrice = poLimitPrice
           lo.StopPrice = poStopPrice
           lo.OpenClose = penOpenClose
           lo.Tag = psTag
		lo.TagRelationID = psTagRelationID
           lo.TrailPrice = poTrailPrice
           ' Without an activation argument the action gets one built from the market; with one, a
           ' new Activation is built from it instead of storing the argument itself.
           If poActivation Is Nothing Then
               lo.Activation = New Activation(poMarket)
           Else
               lo.Activation = New Activation(poActivation)
           End If
           lo.PrimaryUser = pbPrimaryUser
		lo.MaxShow = piMaxShow
		lo.MaxVolume = piMaxVolume
           ' No duplicate check is needed here because the action was just created.
           moCol.Add(lo)
           RegisterOrderSubmitAction(lo)
           mbChanged = True
           Return lo
       End Function
#End Region

#Region " Item "
       Default Public ReadOnly Property Item(ByVal index As Integer) As OrderSubmitAction
           Get
               ' An index outside the list throws from ArrayList, so callers must keep the index
               ' between 0 and Count - 1.
               Return CType(moCol(index), OrderSubmitAction)
           End Get
       End Property
#End Region

#Region " Remove "
       Public Sub Remove(ByVal order As OrderSubmitAction)
           ' The flag is raised even when the action is not in the list, which only forces the
           ' next IsValid to run Validate again.
           mbChanged = True
           moCol.Remove(order)
           UnregisterOrderSubmitAction(order)
       End Sub
       Public Sub Remove(ByVal index As Integer)
           mbChanged = True
           Dim loOrderSub As OrderSubmitAction = Me(index)
           ' Me(index) has already thrown for an index out of range, so this check only skips a
           ' Nothing entry.
           If loOrderSub Is Nothing Then Return
           moCol.RemoveAt(index)
           UnregisterOrderSubmitAction(loOrderSub)
       End Sub
#End Region

#Region " Clear "
       Public Sub Clear()
           mbChanged = True
           ' Handlers are detached while the actions can still be reached through moCol, because
           ' once it is cleared the references are gone.
           For i As Integer = 0 To moCol.Count - 1
               UnregisterOrderSubmitAction(CType(moCol(i), OrderSubmitAction))
           Next
           moCol.Clear()
       End Sub
#End Region

#Region " CopyTo "
       Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
           ' Copies the stored actions directly into the caller's array, starting at index.
           moCol.CopyTo(array, index)
       End Sub
#End Region

#Region " ToArray "
       ''' <summary>
       ''' Returns a new array each time, with zero length for an empty collection; a copy failure
       ''' is traced and the array built so far is still returned.
       ''' </summary>
       Public Function ToArray() As OrderAction()
           Dim loOrderAction() As OrderAction = New OrderAction() {}
           Try
               If moCol.Count > 0 Then
                   ReDim loOrderAction(moCol.Count - 1)
                   ' ArrayList.CopyTo into an OrderAction array works because the stored
                   ' OrderSubmitAction entries are assignable to OrderAction.
                   moCol.CopyTo(loOrderAction, 0)
               End If
           Catch ex As Exception
               Trace.WriteLine(String.Format("OrderRevise::Submit Error: {0}", ex.ToString), "Error")
           End Try
           Return loOrderAction
       End Function
#End Region

#Region " Count "
       Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
           Get
               Return moCol.Count
           End Get
       End Property
#End Region

#Region " IsSynchronized "
       Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
           Get
               ' Reports the state of the inner ArrayList, which is created as a plain list, so
               ' callers wanting thread safety should lock on SyncRoot.
               Return moCol.IsSynchronized
           End Get
       End Property
#End Region

#Region " SyncRoot "
       Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
           Get
               Return moCol.SyncRoot
           End Get
       End Property
#End Region

#Region " GetEnumerator "
       Public Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
		' Enumerates the inner ArrayList directly, so adding or removing actions during a For Each
		' over this object throws.
		Return moCol.GetEnumerator
       End Function
#End Region


#Region " Private Methods "

#Region " Register / Unregister OrderSubmitAction "
       ''' <summary>
       ''' Handlers are attached only while price checking is on, which keeps instant price events
       ''' from being relayed outside BeginPriceChecking and EndPriceChecking.
       ''' </summary>
       Private Sub RegisterOrderSubmitAction(ByVal poOrderSubmitAction As OrderSubmitAction)
           If blnPriceChecking = True Then
               AddHandler poOrderSubmitAction.InstantFillChanged, AddressOf Me.OnInstantFillChanged
               AddHandler poOrderSubmitAction.InstantTriggerChanged, AddressOf Me.OnInstantTriggerChanged
           End If
       End Sub

       ''' <summary>
       ''' Runs without checking the flag, because removing a handler that was never attached has no
       ''' effect.
       ''' </summary>
       Private Sub UnregisterOrderSubmitAction(ByVal poOrderSubmitAction As OrderSubmitAction)
           RemoveHandler poOrderSubmitAction.InstantFillChanged, AddressOf Me.OnInstantFillChanged
           RemoveHandler poOrderSubmitAction.InstantTriggerChanged, AddressOf Me.OnInstantTriggerChanged
       End Sub
#End Region

#Region " Instant Price OnChanged Events "
       ''' <summary>
       ''' Re-raises the item's event with the same argument, so a subscriber to this object hears
       ''' from every registered item without subscribing to each one.
       ''' </summary>
       Private Sub OnInstantFillChanged(ByVal poOrderAction As OrderAction)
           RaiseEvent InstantFillChanged(poOrderAction)
       End Sub

       Private Sub OnInstantTriggerChanged(ByVal poOrderAction As OrderAction)
           RaiseEvent InstantTriggerChanged(poOrderAction)
       End Sub
#End Region


#End Region

End Class
