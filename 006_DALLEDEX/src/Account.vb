' Keeps the latest state of one trading account, as received over an RTD server connection, and
' passes changes on to the topics that watch it. Each Process method casts the incoming message,
' copies its fields into private members, then asks every registered account topic for a fresh
' value and raises TopicUpdate with the batch. Position messages and position topics go to
' per-market Position objects, which are created on first use and whose TopicUpdate events this
' class raises again. Adding a topic asks for account details at most once per connection and
' re-evaluates the account subscription. A verified connection repeats both steps and forces the
' subscription to be sent, and a disconnect clears the request flag so the next connection asks
' for details again.
Imports DALLEDEX.Messages

Friend Class Account

	''' <summary>
	''' Carries a batch of topic updates keyed by topic id; for position topics it is raised again
	''' from OnTopicUpdate, so the sender is then the Position rather than this account.
	''' </summary>
	Public Event TopicUpdate(ByVal sender As Object, ByVal e As TopicUpdateEventArgs)

	''' <summary>
	''' Declared WithEvents so the ConnectionVerified and Disconnected handlers at the end bind to
	''' it; it is also used to send requests and is handed to every Position this class creates.
	''' </summary>
	Private WithEvents moRTDServer As RTD
	''' <summary>
	''' Account-level topics keyed by TopicID; adding by key means adding the same id again replaces
	''' the earlier topic instead of failing.
	''' </summary>
	Private moTopicList As New Dictionary(Of Integer, TopicAccount)
	''' <summary>
	''' Guards RequestAccountDetails so the details request goes out once; only the Disconnected
	''' handler sets it back to False.
	''' </summary>
	Private mblnDetailsRequested As Boolean = False
	''' <summary>
	''' Position objects keyed by MarketID, whether that id comes from a position message or a
	''' position topic; entries are added on first sight and nothing here removes them.
	''' </summary>
	Private moPositionList As New Concurrent.ConcurrentDictionary(Of String, Position)

	Private mblnIsNotEmpty As Boolean = False

	''' <summary>
	''' The two fields below record the result of the last details request: a details message sets
	''' the flag True and clears the text, and a details response sets the flag False and stores its
	''' Text.
	''' </summary>
	Private msLastDetailsRequestResponse As String
	Private mbLastDetailsRequestComplete As Boolean

#Region "Properties Accessed by Users"

#Region "Account Fields"

	Private msAccountID As String = ""
	Private msName As String = ""
	Private msNumber As String = ""

	Private mdBalance As Double
	Private mdMargin As Double
	''' <summary>
	''' Nullable values are copied as-is from account updates, so they stay Nothing until a message
	''' supplies them.
	''' </summary>
	Private mdWorkingMargin As Nullable(Of Decimal)
	Private mdFilledMargin As Nullable(Of Decimal)
	Private mdWorkingDelta As Nullable(Of Decimal)
	Private mdFilledDelta As Nullable(Of Decimal)
	Private mdPL As Double
	Private mdOvernightUPL As Double
	Private mdRPL As Double
	Private mdUPL As Double
	Private meStatus As AccountStatus

	Private mdCash As Double
	Private mdNetEquity As Double
	Private mdMinBalance As Double
	Private mdLossLimitPercent As Double
	Private mdLossLimit As Double

	Private msFirm As String = ""

	Private miWarningMargin As Integer
	Private miWarningPL As Integer
	Private miWarningLL As Integer
	Private msWarningSummary As String = ""
	Private miWarningWorst As Integer
	Private miWarningThresholdMargin As Integer
	Private miWarningThresholdPL As Integer
	Private miWarningThresholdLL As Integer
	Private miWarningThresholdWorst As Integer

	Private miTotalWorkingOrders As Integer
	Private miTotalWorkingQuantity As Integer
	Private miTotalDayBuys As Integer
	Private miTotalDaySells As Integer

	Private meMode As AccountMode
	Private miMaxPosition As Integer
	Private mdPremium As Double
	Private mdSettlementPL As Double
	Private msPLPercent As String
	Private mdFeesAndCommissions As Double
	Private mdNetSettlementPL As Double
	Private mdNetPL As Double
	Private mdDayPL As Double

	Private mdNetLiq As Decimal
	Private mdImportedNetLiq As Decimal
	Private mdtImportedNetLiqDate As DateTime
	Private mdPrevImportedNetLiq As Decimal
	Private mdtPrevImportedNetLiqDate As DateTime
	Private mdNetEquitySettle As Nullable(Of Decimal)
	Private mdNetEquityMidPoint As Nullable(Of Decimal)
	Private mdNetEquityTheo As Nullable(Of Decimal)

	Private mdUPLPrevDayHeldSettleSettle As Nullable(Of Decimal)
	Private mdUPLCurDayHeldSettle As Nullable(Of Decimal)
	Private mdUPLTotalSettle As Nullable(Of Decimal)
	Private mdUPLPrevDayMidPrice As Nullable(Of Decimal)
	Private mdUPLCurDayMidPrice As Nullable(Of Decimal)
	Private mdUPLTotalMidPrice As Nullable(Of Decimal)
	Private mdUPLPrevDayTheo As Nullable(Of Decimal)
	Private mdUPLCurDayTheo As Nullable(Of Decimal)
	Private mdUPLTotalTheo As Nullable(Of Decimal)

	Private msLastNotification As String
	Private mbLastImportant As Boolean

#Region "Account Properties"

#Region "Processed Details"
	''' <summary>
	''' Turns True on the first account details message and never back; TryAddTopic reads it to
	''' decide on the awaiting placeholder.
	''' </summary>
	Private mblnProcessedDetails As Boolean = False
	Public ReadOnly Property ProcessedDetails As Boolean
		Get
			Return mblnProcessedDetails
		End Get
	End Property
#End Region


	Public ReadOnly Property AccountID() As String
		Get
			Return msAccountID
		End Get
	End Property

	Public ReadOnly Property Name As String
		Get

			Return msName

		End Get
	End Property

	Public ReadOnly Property AccountNumber() As String
		Get

			Return msNumber

		End Get
	End Property

	Public ReadOnly Property Firm As String
		Get
			Return msFirm
		End Get
	End Property

	Public ReadOnly Property LossLimit As Double
		Get
			Return mdLossLimit
		End Get
	End Property

	Public ReadOnly Property LossLimitPC As Double
		Get
			Return mdLossLimitPercent
		End Get
	End Property

	Public ReadOnly Property Margin As Double
		Get
			Return mdMargin
		End Get
	End Property

	''' <summary>
	''' Widens the stored Decimal to Double and passes Nothing through unchanged.
	''' </summary>
	Public ReadOnly Property WorkingMargin As Nullable(Of Double)
		Get
			If (mdWorkingMargin Is Nothing) Then
				Return Nothing
			Else
				Return Convert.ToDouble(mdWorkingMargin)
			End If
		End Get
	End Property

	Public ReadOnly Property FilledMargin As Nullable(Of Double)
		Get
			If (mdFilledMargin Is Nothing) Then
				Return Nothing
			Else
				Return Convert.ToDouble(mdFilledMargin)
			End If
		End Get
	End Property

	Public ReadOnly Property WorkingDelta As Nullable(Of Decimal)
		Get
			Return mdWorkingDelta
		End Get
	End Property

	Public ReadOnly Property FilledDelta As Nullable(Of Decimal)
		Get
			Return mdFilledDelta
		End Get
	End Property

	''' <summary>
	''' Combines what is known instead of letting one missing side null the result: filled 10 and
	''' working 4 give 14, filled 10 and working Nothing give 10, and both Nothing give Nothing.
	''' </summary>
	Public ReadOnly Property Delta As Nullable(Of Decimal)
		Get
			If (FilledDelta IsNot Nothing) AndAlso (WorkingDelta IsNot Nothing) Then
				Return FilledDelta + WorkingDelta
			ElseIf (FilledDelta IsNot Nothing) Then
				Return FilledDelta
			ElseIf (WorkingDelta IsNot Nothing) Then
				Return WorkingDelta
			End If
			Return Nothing
		End Get
	End Property

	Public ReadOnly Property MaxPosition As Integer
		Get
			Return miMaxPosition
		End Get
	End Property

	Public ReadOnly Property MinBalance As Double
		Get
			Return mdMinBalance
		End Get
	End Property

	Public ReadOnly Property Balance As Double
		Get
			Return mdBalance
		End Get
	End Property

	Public ReadOnly Property Cash As Double
		Get
			Return mdCash
		End Get
	End Property

	Public ReadOnly Property NetEquity As Double
		Get
			Return mdNetEquity
		End Get
	End Property

	Public ReadOnly Property FeesAndCommissions As Double
		Get
			Return mdFeesAndCommissions
		End Get
	End Property

	Public ReadOnly Property Premium As Double
		Get
			Return mdPremium
		End Get
	End Property

	Public ReadOnly Property OvernightUPL As Double
		Get
			Return mdOvernightUPL
		End Get
	End Property

	Public ReadOnly Property RPL As Double
		Get
			Return mdRPL
		End Get
	End Property

	Public ReadOnly Property [PL] As Double
		Get
			Return mdPL
		End Get
	End Property

	Public ReadOnly Property UPL As Double
		Get
			Return mdUPL
		End Get
	End Property

	Public ReadOnly Property Status As AccountStatus
		Get
			Return meStatus
		End Get
	End Property

	''' <summary>
	''' Returns the same field as WarningThresholdLL below; both names read miWarningThresholdLL.
	''' </summary>
	Public ReadOnly Property WarningThresholdLossLimit As Integer
		Get
			Return miWarningThresholdLL
		End Get
	End Property

	Public ReadOnly Property WarningThresholdMargin As Integer
		Get
			Return miWarningThresholdMargin
		End Get
	End Property

	Public ReadOnly Property WarningThresholdPL As Integer
		Get
			Return miWarningThresholdPL
		End Get
	End Property

	Public ReadOnly Property ImportedNetLiq As Decimal
		Get
			Return mdImportedNetLiq
		End Get
	End Property

	Public ReadOnly Property ImportedNetLiqDate As Date
		Get
			Return mdtImportedNetLiqDate
		End Get
	End Property

	Public ReadOnly Property PrevImportedNetLiq As Decimal
		Get
			Return mdPrevImportedNetLiq
		End Get
	End Property

	Public ReadOnly Property PrevImportedNetLiqDate As Date
		Get
			Return mdtPrevImportedNetLiqDate
		End Get
	End Property


	Public ReadOnly Property WarningMargin As Integer
		Get
			Return miWarningMargin
		End Get
	End Property

	Public ReadOnly Property WarningPL As Integer
		Get
			Return miWarningPL
		End Get
	End Property

	Public ReadOnly Property WarningLL As Integer
		Get
			Return miWarningLL
		End Get
	End Property

	Public ReadOnly Property WarningSummary As String
		Get
			Return msWarningSummary
		End Get
	End Property

	Public ReadOnly Property WarningWorst As Integer
		Get
			Return miWarningWorst
		End Get
	End Property

	Public ReadOnly Property WarningThresholdLL As Integer
		Get
			Return miWarningThresholdLL
		End Get
	End Property

	Public ReadOnly Property WarningThresholdWorst As Integer
		Get
			Return miWarningThresholdWorst
		End Get
	End Property

	Public ReadOnly Property TotalWorkingOrders As Integer
		Get
			Return miTotalWorkingOrders
		End Get
	End Property

	Public ReadOnly Property TotalWorkingQuantity As Integer
		Get
			Return miTotalWorkingQuantity
		End Get
	End Property

	Public ReadOnly Property TotalDayBuys As Integer
		Get
			Return miTotalDayBuys
		End Get
	End Property

	Public ReadOnly Property TotalDaySells As Integer
		Get
			Return miTotalDaySells
		End Get
	End Property

	Public ReadOnly Property Mode As AccountMode
		Get
			Return meMode
		End Get
	End Property

	Public ReadOnly Property SettlementPL As Double
		Get
			Return mdSettlementPL
		End Get
	End Property

	Public ReadOnly Property PLPercent As String
		Get
			Return msPLPercent
		End Get
	End Property

	Public ReadOnly Property NetSettlementPL As Double
		Get
			Return mdNetSettlementPL
		End Get
	End Property

	Public ReadOnly Property NetPL As Double
		Get
			Return mdNetPL
		End Get
	End Property

	Public ReadOnly Property DayPL As Double
		Get
			Return mdDayPL
		End Get
	End Property


	Public ReadOnly Property NetLiq As Decimal
		Get
			Return mdNetLiq
		End Get
	End Property

	Public ReadOnly Property NetEquitySettle As Nullable(Of Decimal)
		Get
			Return mdNetEquitySettle
		End Get
	End Property

	Public ReadOnly Property NetEquityMidPoint As Nullable(Of Decimal)
		Get
			Return mdNetEquityMidPoint
		End Get
	End Property

	Public ReadOnly Property NetEquityTheo As Nullable(Of Decimal)
		Get
			Return mdNetEquityTheo
		End Get
	End Property


	Public ReadOnly Property UPLPrevDayHeldSettleSettle As Nullable(Of Decimal)
		Get
			Return mdUPLPrevDayHeldSettleSettle
		End Get
	End Property

	Public ReadOnly Property UPLCurDayHeldSettle As Nullable(Of Decimal)
		Get
			Return mdUPLCurDayHeldSettle
		End Get
	End Property

	Public ReadOnly Property UPLTotalSettle As Nullable(Of Decimal)
		Get
			Return mdUPLTotalSettle
		End Get
	End Property

	Public ReadOnly Property UPLPrevDayMidPrice As Nullable(Of Decimal)
		Get
			Return mdUPLPrevDayMidPrice
		End Get
	End Property

	Public ReadOnly Property UPLCurDayMidPrice As Nullable(Of Decimal)
		Get
			Return mdUPLCurDayMidPrice
		End Get
	End Property

	Public ReadOnly Property UPLTotalMidPrice As Nullable(Of Decimal)
		Get
			Return mdUPLTotalMidPrice
		End Get
	End Property

	Public ReadOnly Property UPLPrevDayTheo As Nullable(Of Decimal)
		Get
			Return mdUPLPrevDayTheo
		End Get
	End Property

	Public ReadOnly Property UPLCurDayTheo As Nullable(Of Decimal)
		Get
			Return mdUPLCurDayTheo
		End Get
	End Property

	Public ReadOnly Property UPLTotalTheo As Nullable(Of Decimal)
		Get
			Return mdUPLTotalTheo
		End Get
	End Property

	Public ReadOnly Property LastNotification As String
		Get
			Return msLastNotification
		End Get
	End Property

	Public ReadOnly Property LastImportant As Boolean
		Get
			Return mbLastImportant
		End Get
	End Property

	Public ReadOnly Property LastDetailsRequestComplete As Boolean
		Get
			Return mbLastDetailsRequestComplete
		End Get
	End Property

	Public ReadOnly Property LastDetailsRequestResponse As String
		Get
			Return msLastDetailsRequestResponse
		End Get
	End Property


#End Region
#End Region

#End Region

	''' <summary>
	''' AccountID starts empty and is only filled in later from incoming details, update or notify
	''' messages.
	''' </summary>
	Friend Sub New(ByVal rtdserver As RTD, ByVal accountnumber As String)
		Try
			moRTDServer = rtdserver
			msNumber = accountnumber
		Catch ex As Exception
			Tracing.ErrorTrace("Account::New Error: " & ex.ToString)
		End Try
	End Sub


	''' <summary>
	''' Ignores any message that is not an account details message; otherwise copies identity,
	''' warning thresholds, mode, firm and max position, then refreshes the account topics.
	''' </summary>
	Friend Sub ProcessAccountDetails(ByVal poMessage As Message)
		Dim mdtyMessage As MsgRTDAccountDetails

		mdtyMessage = TryCast(poMessage, MsgRTDAccountDetails)

		If mdtyMessage IsNot Nothing Then

			' Marks the last details request as answered and drops any text stored by an earlier
			' details response.
			mbLastDetailsRequestComplete = True
			msLastDetailsRequestResponse = ""

			With mdtyMessage
				Me.msAccountID = .AccountID
				Me.msName = .Name
				Me.msNumber = .AccountNumber

				Me.miWarningThresholdMargin = .WarningThresholdMargin
				Me.miWarningThresholdPL = .WarningThresholdPL
				Me.miWarningThresholdLL = .WarningThresholdLossLimit
				Me.miWarningThresholdWorst = .WarningThresholdWorst

				Me.meMode = .Mode
				Me.msFirm = .Firm

				Me.miMaxPosition = .MaxPosition
			End With

			' Read before mblnProcessedDetails is set below, so blnInitial is True only for the
			' first details message this account receives.
			Dim blnInitial As Boolean = False
			If Not mblnProcessedDetails Then blnInitial = True

			mblnProcessedDetails = True

			' On the first details message a topic with no value still gets "--", which replaces
			' the awaiting placeholder that TryAddTopic handed out; on later messages such topics
			' are left alone.
			Dim dictTopicUpdates As New Dictionary(Of Integer, UpdateData)
			For Each topic As DALLEDEX.TopicAccount In moTopicList.Values
				Dim updateoject As UpdateData = Nothing
				If topic.TryGetTopicUpdate(Me, updateoject) Then
					dictTopicUpdates(updateoject.TopicID) = updateoject
				ElseIf blnInitial Then
					dictTopicUpdates(topic.TopicID) = New UpdateData(topic.TopicID, "--")
				End If
			Next

			' The event fires only if at least one topic produced something, so an account with no
			' topics raises nothing.
			If (dictTopicUpdates.Count > 0) Then
				RaiseEvent TopicUpdate(Me, New TopicUpdateEventArgs(dictTopicUpdates))
			End If
		End If

	End Sub

	''' <summary>
	''' Clears the completion flag before the type check, so even a message of another type marks
	''' the last request as not complete; the account topics are not refreshed here.
	''' </summary>
	Friend Sub ProcessAccountDetailsResponse(ByVal poMessage As Message)
		Dim mdtyMessage As MsgRTDAccountDetailsResponse

		mdtyMessage = TryCast(poMessage, MsgRTDAccountDetailsResponse)

		mbLastDetailsRequestComplete = False
		If mdtyMessage IsNot Nothing Then

			With mdtyMessage
				Me.msAccountID = .AccountID
				Me.msNumber = .AccountNumber
				msLastDetailsRequestResponse = .Text
			End With
		End If

	End Sub

	''' <summary>
	''' Overwrites every balance, margin, P&amp;L, warning, total and net-liquidation field from the
	''' update, including the nullable ones, and takes AccountID from the message.
	''' </summary>
	Friend Sub ProcessAccountUpdate(ByVal poMessage As Message)

		Dim mdtyMessage As MsgRTDAccountUpdate

		mdtyMessage = TryCast(poMessage, MsgRTDAccountUpdate)

		If mdtyMessage IsNot Nothing Then

			With mdtyMessage

				Me.msAccountID = .AccountID

				Me.mdBalance = .Balance
				Me.mdMargin = .Margin
				Me.mdWorkingMargin = .WorkingMargin
				Me.mdFilledMargin = .FilledMargin
				Me.mdWorkingDelta = .WorkingDelta
				Me.mdFilledDelta = .FilledDelta
				Me.mdPL = .PL
				Me.mdOvernightUPL = .OvernightUPL
				Me.mdRPL = .RPL
				Me.mdUPL = .UPL
				Me.meStatus = .Status

				Me.mdCash = .Cash
				Me.mdNetEquity = .NetEquity
				Me.mdMinBalance = .MinBalance
				Me.mdLossLimitPercent = .LossLimitPC
				Me.mdLossLimit = .LossLimit
				Me.miWarningMargin = .WarningMargin
				Me.miWarningPL = .WarningPL
				Me.miWarningLL = .WarningLL
				Me.msWarningSummary = .WarningSummary
				Me.miWarningWorst = .WarningWorst
				Me.miTotalWorkingOrders = .TotalWorkingOrders
				Me.miTotalWorkingQuantity = .TotalWorkingQuantity
				Me.miTotalDayBuys = .TotalDayBuys
				Me.miTotalDaySells = .TotalDaySells
				Me.mdPremium = .Premium
				Me.mdSettlementPL = .SettlementPL
				Me.msPLPercent = .PLPercent
				Me.mdFeesAndCommissions = .FeesAndCommissions
				Me.mdNetSettlementPL = .NetSettlementPL
				Me.mdNetPL = .NetPL
				Me.mdDayPL = .DayPL

				mdNetLiq = .NetLiq
				mdImportedNetLiq = .ImportedNetLiq
				mdtImportedNetLiqDate = .ImportedNetLiqDate
				mdPrevImportedNetLiq = .PrevImportedNetLiq
				mdtPrevImportedNetLiqDate = .PrevImportedNetLiqDate
				mdNetEquitySettle = .NetEquitySettle
				mdNetEquityMidPoint = .NetEquityMidPoint
				mdNetEquityTheo = .NetEquityTheo
				mdUPLPrevDayHeldSettleSettle = .UPLPrevDayHeldSettleSettle
				mdUPLCurDayHeldSettle = .UPLCurDayHeldSettle
				mdUPLTotalSettle = .UPLTotalSettle
				mdUPLPrevDayMidPrice = .UPLPrevDayMidPrice
				mdUPLCurDayMidPrice = .UPLCurDayMidPrice
				mdUPLTotalMidPrice = .UPLTotalMidPrice
				mdUPLPrevDayTheo = .UPLPrevDayTheo
				mdUPLCurDayTheo = .UPLCurDayTheo
				mdUPLTotalTheo = .UPLTotalTheo
			End With

			' Unlike ProcessAccountDetails, a topic that returns no update is simply skipped here,
			' with no "--" fallback.
			Dim dictTopicUpdates As New Dictionary(Of Integer, UpdateData)
			For Each topic As DALLEDEX.TopicAccount In moTopicList.Values
				Dim updateoject As UpdateData = Nothing
				If topic.TryGetTopicUpdate(Me, updateoject) Then
					dictTopicUpdates(updateoject.TopicID) = updateoject
				End If
			Next

			If (dictTopicUpdates.Count > 0) Then
				RaiseEvent TopicUpdate(Me, New TopicUpdateEventArgs(dictTopicUpdates))
			End If

		End If

	End Sub

	''' <summary>
	''' Stores the notification text and importance; the topic refresh below sits outside the If, so
	''' it runs even when the cast fails.
	''' </summary>
	Friend Sub ProcessAccountNotify(ByVal poMessage As Message)

		Dim mdtyMessage As MsgRTDAccountNotify

		mdtyMessage = TryCast(poMessage, MsgRTDAccountNotify)

		If mdtyMessage IsNot Nothing Then

			With mdtyMessage
				Me.msAccountID = .AccountID
				Me.msNumber = .AccountNumber
				Me.msLastNotification = .Text
				Me.mbLastImportant = .Important
			End With


		End If

		' Lets topics that show LastNotification or LastImportant pick up the new values, batched
		' into one event.
		Dim dictTopicUpdates As New Dictionary(Of Integer, UpdateData)
		For Each topic As DALLEDEX.TopicAccount In moTopicList.Values
			Dim updateObject As UpdateData = Nothing
			If topic.TryGetTopicUpdate(Me, updateObject) Then
				dictTopicUpdates(updateObject.TopicID) = updateObject
			End If
		Next
		If dictTopicUpdates.Count > 0 Then
			RaiseEvent TopicUpdate(Me, New TopicUpdateEventArgs(dictTopicUpdates))
		End If

	End Sub


	''' <summary>
	''' Handles a position message only when its AccountID equals this account's, so messages that
	''' arrive before AccountID is known are dropped.
	''' </summary>
	Friend Sub ProcessPositionUpdate(ByVal poMessage As Message)
		Dim mdtyMessage As MsgRTDPositionUpdate

		mdtyMessage = TryCast(poMessage, MsgRTDPositionUpdate)

		If mdtyMessage IsNot Nothing Then
			If mdtyMessage.AccountID = AccountID Then

				With mdtyMessage

					Dim objPosition As Position = Nothing
					' Creates the Position on the first message for a market and attaches its
					' event handler just once, at creation, so its updates are not forwarded
					' twice.
					If Not moPositionList.TryGetValue(mdtyMessage.MarketID, objPosition) Then
						objPosition = New Position(moRTDServer, Me)
						moPositionList(mdtyMessage.MarketID) = objPosition
						AddHandler objPosition.TopicUpdate, AddressOf OnTopicUpdate
					End If

					' The Position itself applies the message and raises its own topic updates,
					' which reach OnTopicUpdate.
					objPosition.ProcessPositionUpdate(mdtyMessage)

				End With

			End If

		End If

	End Sub

	''' <summary>
	''' Raises the Position's event again unchanged, keeping the original sender, so listeners on
	''' the account also receive position updates.
	''' </summary>
	Private Sub OnTopicUpdate(sender As Object, e As TopicUpdateEventArgs)
		RaiseEvent TopicUpdate(sender, e)
	End Sub

#Region "Topic Management"
	''' <summary>
	''' Registers an account topic and returns its first value through update; returns False only
	''' when oTopic is Nothing.
	''' </summary>
	Public Function TryAddTopic(ByVal oTopic As TopicAccount, ByRef update As UpdateData) As Boolean
		Dim blnAdded As Boolean = False

		If (oTopic IsNot Nothing) Then
			moTopicList(oTopic.TopicID) = oTopic

			' While connected, asks for details, which does nothing if already requested, and
			' re-evaluates the subscription now that the topic set has changed.
			If (moRTDServer.IsConnected) Then
				RequestAccountDetails()
				UpdateSubscription()
			End If

			' A placeholder is returned if the topic has no value or no details have arrived yet,
			' even when TryGetTopicUpdate succeeded; for example a topic with Field Balance added
			' before any details message gets "Awaiting Account Data: Account (...) Field
			' (Balance)".
			If Not oTopic.TryGetTopicUpdate(Me, update) OrElse Not ProcessedDetails Then
				update = New UpdateData(oTopic.TopicID, $"Awaiting Account Data: Account ({oTopic.AccountNumber}) Field ({oTopic.Field})")
			End If

			blnAdded = True
		End If

		Return blnAdded

	End Function

	''' <summary>
	''' Accepts a position topic only when its AccountNumber matches this account, creating the
	''' market's Position if needed; the result is whatever Position.TryAddTopic returns.
	''' </summary>
	Public Function TryAddTopic(ByVal oTopic As TopicPosition, ByRef update As UpdateData) As Boolean
		Dim blnAdded As Boolean = False

		If (oTopic IsNot Nothing) AndAlso (oTopic.AccountNumber = AccountNumber) Then
			Dim objPosition As Position = Nothing
			If Not moPositionList.TryGetValue(oTopic.MarketID, objPosition) Then
				objPosition = New Position(moRTDServer, Me)
				moPositionList(oTopic.MarketID) = objPosition
				AddHandler objPosition.TopicUpdate, AddressOf OnTopicUpdate
			End If

			If (objPosition IsNot Nothing) Then
				If (moRTDServer.IsConnected) Then
					RequestAccountDetails()
					UpdateSubscription()
				End If
				blnAdded = objPosition.TryAddTopic(oTopic, update)
			End If
		End If

		Return blnAdded
	End Function

	''' <summary>
	''' Sends MsgRTDAccountDetailsRequest only if none was sent since the last disconnect, and
	''' returns whether it sent one; the flag is set before sending.
	''' </summary>
	Private Function RequestAccountDetails() As Boolean
		Dim blnSent As Boolean = False

		If Not mblnDetailsRequested Then
			mblnDetailsRequested = True

			Dim request As New MsgRTDAccountDetailsRequest(AccountID, AccountNumber)

			moRTDServer.SendMessage(request)
			blnSent = True
		End If

		Return blnSent

	End Function

	''' <summary>
	''' The subscribe state last sent to the server, compared in UpdateSubscription so a message
	''' goes out only on change.
	''' </summary>
	Private mbSubscribe As Boolean

	''' <summary>
	''' Subscription is wanted if any Position or any account topic reports Subscribe; positions are
	''' checked first and stop at the first hit, and account topics are checked only if no position
	''' wants it.
	''' </summary>
	Private Sub UpdateSubscription(Optional force As Boolean = False)
		Dim blnSubscribe As Boolean = False
		For Each position As Position In moPositionList.Values
			If position.Subscribe Then
				blnSubscribe = True
				Exit For
			End If
		Next
		If (Not blnSubscribe) Then
			For Each topic As TopicAccount In moTopicList.Values
				If topic.Subscribe Then blnSubscribe = True
			Next
		End If
		' force resends the current state even when unchanged; the ConnectionVerified handler uses
		' it so each new connection receives it.
		If force OrElse (mbSubscribe <> blnSubscribe) Then
			mbSubscribe = blnSubscribe
			moRTDServer.SendMessage(New MsgRTDAccountSubscribe(AccountID, AccountNumber, mbSubscribe))
		End If
	End Sub

	''' <summary>
	''' Looks for the id among account topics first; if it is not there, it asks every Position to
	''' remove it without stopping at the first success, and Positions stay in the list even when
	''' left with no topics.
	''' </summary>
	Public Function RemoveTopic(ByVal topicid As Integer) As Boolean
		Dim blnRemoved As Boolean = False

		Dim objTopic As TopicAccount = Nothing
		If moTopicList.TryGetValue(topicid, objTopic) Then
			moTopicList.Remove(topicid)
			blnRemoved = True
		Else
			For Each objPosition As Position In moPositionList.Values
				If objPosition.RemoveTopic(topicid) Then
					blnRemoved = True
				End If
			Next
		End If

		' Runs whether or not anything was removed, so dropping the last subscribing topic sends
		' an unsubscribe message.
		UpdateSubscription()

		Return blnRemoved

	End Function

#End Region

	''' <summary>
	''' Counts only account-level topics; topics held by Positions are not included.
	''' </summary>
	Friend ReadOnly Property TopicCount() As Integer
		Get
			Return moTopicList.Count
		End Get
	End Property

	''' <summary>
	''' Each verified connection asks for details again, if the flag was cleared, and forces the
	''' subscription state to be sent.
	''' </summary>
	Private Sub moRTDServer_ConnectionVerified() Handles moRTDServer.ConnectionVerified
		RequestAccountDetails()
		UpdateSubscription(True)
	End Sub

	''' <summary>
	''' Only the request flag is reset; cached values and ProcessedDetails survive the disconnect.
	''' </summary>
	Private Sub moRTDServer_Disconnected(reason As String) Handles moRTDServer.Disconnected
		mblnDetailsRequested = False
	End Sub

End Class
