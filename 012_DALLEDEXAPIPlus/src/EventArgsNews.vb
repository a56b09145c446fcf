' Keeps a client-side view of a news feed. NewsData receives each incoming message through Message
' and routes it by type to the category list, the story list, the indicator list or the per-source
' indicator calendar, then raises an event for whatever changed. Stories and indicators are keyed
' by ID2 and replaced only when the new message differs. They are reported to listeners only after
' the feed's completion message has arrived. A plain subscription and a DirectNews subscription
' are tracked by separate flags so that InitialiseConnectionData can send them again.
Option Strict On
Option Explicit On

Imports System.IO
Imports DALLEDEX.Messages
Imports System.Collections.Generic
Imports System.Collections.Immutable

Public Class NewsData

#Region "Events"

	Public Event NewsStory(ByVal poStory As NewsStory)
       ''' <summary>
       ''' Raised for every indicator list message, including those that arrive before completion.
       ''' The report ID is empty for a snapshot, and the sequence holds only the indicators in that
       ''' message, not the merged calendar.
       ''' </summary>
       Public Event NewsIndicatorCalendarUpdated(ByVal psReportID As String, ByVal poIndicators As IEnumerable(Of MsgNewsIndicatorList.Indicator))
       Public Event NewsIndicator(ByVal poIndicator As NewsIndicator)
	Public Event NewsCategories()
	Public Event NewsComplete()

#End Region

#Region "Members"

	Private moHost As Host
	''' <summary>
	''' True only while the last plain subscribe send returned True. InitialiseConnectionData reads
	''' it to decide whether to subscribe again.
	''' </summary>
	Private mbSubscribed As Boolean = False
       ''' <summary>
       ''' Same role as mbSubscribed, for the subscription sent with DirectNews set.
       ''' </summary>
       Private mbSubscribed2 As Boolean = False
       Private moStories As NewsStoryList = New NewsStoryList(Me)
       ''' <summary>
       ''' Calendar entries grouped by source ID. Every change builds a new immutable dictionary and
       ''' swaps it in, so a sequence already returned by IndicatorCalendar keeps the contents it
       ''' had when it was read.
       ''' </summary>
       Private moNewsIndicatorCalendarsBySource As ImmutableDictionary(Of String, ImmutableList(Of MsgNewsIndicatorList.Indicator)) = ImmutableDictionary(Of String, ImmutableList(Of MsgNewsIndicatorList.Indicator)).Empty
       Private moIndicators As NewsIndicatorList = New NewsIndicatorList(Me)
	Private moCategories As NewsCategoryList = New NewsCategoryList(Me)
       ''' <summary>
       ''' Stays False until a news-complete message arrives, and Subscribe and Unsubscribe reset
       ''' it. While it is False, stories, indicators and categories are still stored, but their
       ''' events are suppressed.
       ''' </summary>
       Private mbComplete As Boolean = False

#End Region

#Region "Constructor"

	Friend Sub New(ByVal poHost As Host)

		MyBase.New()

		moHost = poHost

	End Sub

#End Region

#Region "Connection"

	''' <summary>
	''' Sends a subscribe message again for each subscription flagged as active, so a new connection
	''' receives the same feeds. The flags are left unchanged whatever SendMessage returns.
	''' </summary>
	Friend Sub InitialiseConnectionData()

		' Need to resubscribe?
		If mbSubscribed Then

			Dim oMsg As MsgNewsSubscribe
			oMsg = New MsgNewsSubscribe

			oMsg.Subscribe = True
			moHost.SendMessage(oMsg, False)

		End If

           If mbSubscribed2 Then

               Dim oMsg As MsgNewsSubscribe
               oMsg = New MsgNewsSubscribe

               oMsg.Subscribe = True
               oMsg.DirectNews = True
               moHost.SendMessage(oMsg, False)

           End If

       End Sub

	Friend Sub DeInitialiseConnectionData()

	End Sub

#End Region

#Region "Message"

	''' <summary>
	''' Message types not listed here are ignored without error.
	''' </summary>
	Friend Sub Message(ByVal poMessage As Message)

		Select Case poMessage.MessageType

			Case MessageType.eMsgNewsCategoryList
				ProcessCategoryList(poMessage)

			Case MessageType.eMsgNewsStory
				ProcessStory(poMessage)

			Case MessageType.eMsgNewsIndicator
				ProcessIndicator(poMessage)

			Case MessageType.eMsgNewsComplete
				' The flag is set before the event is raised, so handlers that read Complete see
				' True, and every later change raises its own event.
				mbComplete = True
				RaiseEvent NewsComplete()

               Case MessageType.eMsgNewsIndicatorList
                   ProcessNewsIndicatorList(DirectCast(poMessage, MsgNewsIndicatorList))

           End Select

	End Sub

	Private Sub ProcessCategoryList(ByVal poMessage As Message)

		Dim oMsgNewsCategoryList As MsgNewsCategoryList
		oMsgNewsCategoryList = DirectCast(poMessage, MsgNewsCategoryList)

		' Process returns True when the category list changed, but NewsCategories is raised only
		' once the feed is complete.
		If moCategories.Process(oMsgNewsCategoryList) Then
			If mbComplete Then RaiseEvent NewsCategories()
		End If

	End Sub

	Private Sub ProcessStory(ByVal poMessage As Message)

		Dim oMsgNewsStory As MsgNewsStory
		oMsgNewsStory = DirectCast(poMessage, MsgNewsStory)

		' Returns Nothing when the story is unchanged or when processing failed, so no event is
		' raised in either case.
		Dim oNewStory As NewsStory = moStories.Process(oMsgNewsStory, moCategories)
		If oNewStory IsNot Nothing Then
			If mbComplete Then RaiseEvent NewsStory(oNewStory)
		End If

	End Sub

	Private Sub ProcessIndicator(ByVal poMessage As Message)

		Dim oMsgNewsIndicator As MsgNewsIndicator
		oMsgNewsIndicator = DirectCast(poMessage, MsgNewsIndicator)

		Dim oNewIndicator As NewsIndicator = moIndicators.Process(oMsgNewsIndicator)
		If oNewIndicator IsNot Nothing Then
			If mbComplete Then RaiseEvent NewsIndicator(oNewIndicator)
		End If

	End Sub

       Private Sub ProcessNewsIndicatorList(ByVal poMsg As MsgNewsIndicatorList)

           Tracing.InfoTrace("NewsData.ProcessNewsIndicatorList(), Received news indicator update: {0}", poMsg.ToXML)

           ' A source seen for the first time is stored as if the message were a snapshot, because
           ' an incremental update would have nothing to merge into.
           If poMsg.IsSnapshot OrElse Not moNewsIndicatorCalendarsBySource.ContainsKey(poMsg.SourceID) Then
               ' Received snapshot update, just replace what we have for this source's indicators.
               Dim modifiedCalendarsBySource = moNewsIndicatorCalendarsBySource.Remove(poMsg.SourceID)
               ' The Remove is needed before Add, because ImmutableDictionary.Add rejects a key
               ' that already holds a different value. Each call returns a new dictionary, which
               ' is why the result is reassigned.
               modifiedCalendarsBySource = modifiedCalendarsBySource.Add(poMsg.SourceID, poMsg.Indicators.ToImmutableList())
               moNewsIndicatorCalendarsBySource = modifiedCalendarsBySource
           Else
               ' Received a partial, incremental update, since we have a snapshot already, just update what's already here for 
               ' this source's indicators with whatever we received (except for what we received has the potential to delete 
               ' existing indicators).
               Dim oIndicatorList As ImmutableList(Of MsgNewsIndicatorList.Indicator) = ImmutableList(Of MsgNewsIndicatorList.Indicator).Empty
               If moNewsIndicatorCalendarsBySource.TryGetValue(poMsg.SourceID, oIndicatorList) Then
                   ' Keeps every stored indicator whose ReportID differs from the update's and
                   ' appends the update's indicators. For example, if source S holds indicators
                   ' for reports A and B and a message for report B brings two indicators, the
                   ' result is A's entries followed by those two. Any B entry the message leaves
                   ' out is dropped.
                   Dim existingIndicatorsNotInUpdate = oIndicatorList.Where(Function(i) i.ReportID <> poMsg.ReportID).Select(Function(i) i)
                   Dim newIndicatorList = existingIndicatorsNotInUpdate.Concat(poMsg.Indicators)
                   Dim modifiedCalendarsBySource = moNewsIndicatorCalendarsBySource.Remove(poMsg.SourceID)
                   modifiedCalendarsBySource = modifiedCalendarsBySource.Add(poMsg.SourceID, newIndicatorList.ToImmutableList())
                   moNewsIndicatorCalendarsBySource = modifiedCalendarsBySource
               End If
           End If

           OnNewsIndicatorUpdate(poMsg)
       End Sub

       Private Sub OnNewsIndicatorUpdate(ByVal poMsg As MsgNewsIndicatorList)
           ' An empty report ID tells listeners that the whole calendar for the source was
           ' replaced. Otherwise the ID names the report whose entries changed.
           Dim sReportID = If(poMsg.IsSnapshot, "", poMsg.ReportID)

           RaiseEvent NewsIndicatorCalendarUpdated(sReportID, poMsg.Indicators)
       End Sub

#End Region

#Region "Subscriptions"

       ''' <summary>
       ''' Requires the news role. It sends a subscribe message only when not already subscribed and
       ''' stores SendMessage's result as the flag. It returns the flag, so an existing subscription
       ''' reports True without sending, and a user without the role gets the current flag back.
       ''' mbComplete is reset first, so events stay suppressed until the new feed completes.
       ''' </summary>
       Public Function Subscribe() As Boolean

           If moHost.UserData.InRoleNews Then

               If Not mbSubscribed Then

                   ' Set status of complete to false
                   mbComplete = False

                   Dim oMsg As MsgNewsSubscribe
                   oMsg = New MsgNewsSubscribe

                   oMsg.Subscribe = True

                   ' Send the message
                   mbSubscribed = moHost.SendMessage(oMsg, False)

               End If

           Else

               Trace.WriteLine("NewsData::Subscribe No permission for news data", "Error")

           End If

           Return mbSubscribed

       End Function

       ''' <summary>
       ''' Works like Subscribe but sends DirectNews and leaves mbComplete unchanged, so the event
       ''' gating from the plain subscription continues to apply.
       ''' </summary>
       Public Function Subscribe2() As Boolean

           If moHost.UserData.InRoleNews Then

               If Not mbSubscribed2 Then

                   'New Subscribe
                   Dim oMsg As MsgNewsSubscribe
                   oMsg = New MsgNewsSubscribe
                   oMsg.Subscribe = True
                   oMsg.DirectNews = True

                   ' Send the message
                   mbSubscribed2 = moHost.SendMessage(oMsg, False)

               End If

           Else

               Trace.WriteLine("NewsData::Subscribe No permission for news data", "Error")

           End If

           Return mbSubscribed2

       End Function

	''' <summary>
	''' Sends only when subscribed. It clears the flag and mbComplete whatever SendMessage returns,
	''' so InitialiseConnectionData will not subscribe again.
	''' </summary>
	Private Sub Unsubscribe()

		If mbSubscribed Then

			Dim oMsg As MsgNewsSubscribe
			oMsg = New MsgNewsSubscribe

			oMsg.Subscribe = False

			moHost.SendMessage(oMsg, False)

			mbSubscribed = False
               mbComplete = False

           End If

       End Sub

       ''' <summary>
       ''' Sends the DirectNews unsubscribe and clears its flag, and leaves mbComplete untouched.
       ''' </summary>
       Private Sub Unsubscribe2()

           If mbSubscribed2 Then

               Dim oMsg As MsgNewsSubscribe
               oMsg = New MsgNewsSubscribe

               oMsg.Subscribe = False
               oMsg.DirectNews = True

               moHost.SendMessage(oMsg, False)

               mbSubscribed2 = False

           End If

       End Sub

#End Region

#Region "Properties"

       Public ReadOnly Property Stories() As NewsStoryList
           Get
               Stories = moStories
           End Get
       End Property

       Public ReadOnly Property IndicatorCalendar() As IEnumerable(Of MsgNewsIndicatorList.Indicator)
           Get
               ' Flattens every source's list into one sequence. It is built over the dictionary
               ' held at the time of the call, so later messages do not alter a sequence already
               ' obtained.
               IndicatorCalendar = moNewsIndicatorCalendarsBySource.Values.SelectMany(Function(i) i)
           End Get
       End Property

       Public ReadOnly Property Indicators() As NewsIndicatorList
           Get
               Indicators = moIndicators
           End Get
       End Property

	Public ReadOnly Property Categories() As NewsCategoryList
		Get
			Categories = moCategories
		End Get
	End Property

	Public ReadOnly Property Host() As Host
		Get
			Host = moHost
		End Get
	End Property

	Public ReadOnly Property Complete() As Boolean
		Get
			Complete = mbComplete
		End Get
	End Property

#End Region

End Class

''' <summary>
''' Wraps the most recent MsgNewsIndicator for one ID2, with its per-value breakdown in a
''' NewsIndicatorValueList that is updated in place.
''' </summary>
Public Class NewsIndicator

#Region "Members"

	Private moMsg As MsgNewsIndicator
	Private moData As NewsData
	Private moValues As NewsIndicatorValueList
       ''' <summary>
       ''' Cached display objects, rebuilt on demand by the release properties when the message's
       ''' values change.
       ''' </summary>
       Private moActualRelease As DateTimeDisplay = New DateTimeDisplay
       Private moScheduledRelease As DateTimeDisplay = New DateTimeDisplay

#End Region

#Region "Constructor"

	Friend Sub New(ByVal poMsg As MsgNewsIndicator, ByVal poData As NewsData)

		MyBase.New()

		moMsg = poMsg
		moData = poData
		' The value list is filled from the first message here, and Update refills it from each
		' changed message.
		moValues = New NewsIndicatorValueList(moData)
		moValues.Process(moMsg)

	End Sub

#End Region

#Region "Update"

	''' <summary>
	''' Returns True only when the raw message bytes differ. When they are identical the function
	''' returns the Boolean default False and keeps the old message.
	''' </summary>
	Friend Function Update(ByVal poMsg As MsgNewsIndicator) As Boolean

		' Comparing the Base64 text of the two byte arrays checks them byte for byte, including
		' length.
		If Convert.ToBase64String(moMsg.Bytes) <> Convert.ToBase64String(poMsg.Bytes) Then

			moMsg = poMsg
			moValues.Process(moMsg)

			Update = True

		End If

	End Function

#End Region

#Region "Properties"

       <Obsolete("This property is no longer supported and may not be unique. Use ID2 instead.")>
       Public ReadOnly Property ID() As Integer
           Get
               ' Always 0. Lookups by identity use ID2.
               ID = 0
           End Get
	End Property

	Public ReadOnly Property ID2() As String
		Get
			ID2 = moMsg.ID2
		End Get
	End Property

	Public ReadOnly Property Country() As String
		Get
			Country = moMsg.Country
		End Get
	End Property

       Public ReadOnly Property ActualRelease() As DateTimeDisplay
           Get
               ' Rebuilds the cache when it is empty or when Equals reports it no longer matches
               ' the message. A changed release time after Update therefore shows up on the next
               ' read.
               If (moActualRelease.IsEmpty OrElse Not moActualRelease.Equals(moMsg.ActualRelease)) Then
                   moActualRelease = DateTimeDisplay.Create(moMsg.ActualRelease)
               End If

               Return moActualRelease
           End Get
       End Property

       Public ReadOnly Property ScheduledRelease() As DateTimeDisplay
           Get
               If (moScheduledRelease.IsEmpty OrElse Not moScheduledRelease.Equals(moMsg.ScheduledRelease)) Then
                   moScheduledRelease = DateTimeDisplay.Create(moMsg.ScheduledRelease)
               End If

               Return moScheduledRelease
           End Get
       End Property

       Public ReadOnly Property Deleted() As Boolean
		Get
			Deleted = moMsg.Deleted
		End Get
	End Property

	Public ReadOnly Property Name() As String
		Get
			Name = moMsg.Name
		End Get
	End Property

	Public ReadOnly Property Values() As NewsIndicatorValueList
		Get
			Values = moValues
		End Get
	End Property

#End Region

End Class

''' <summary>
''' Holds the indicators keyed by ID2 and decides whether an incoming message is new, changed or a
''' repeat.
''' </summary>
Public Class NewsIndicatorList

#Region "Members"

	Private moData As NewsData
	Private moHA As HashArrayList = New HashArrayList()

#End Region

#Region "Constructor"

	Friend Sub New(ByVal poData As NewsData)

		MyBase.New()

		moData = poData

	End Sub

#End Region

#Region "Properties"

	Default Public ReadOnly Property Item(ByVal index As Integer) As NewsIndicator
		Get
			Item = DirectCast(moHA.Item(index), NewsIndicator)
		End Get
	End Property

	Public Function Contains(ByVal ID As Integer) As Boolean
		Return moHA.Contains(Convert.ToString(ID))
	End Function

	Public ReadOnly Property Count() As Integer
		Get
			Count = moHA.Count
		End Get
	End Property

	Public Function GetEnumerator() As System.Collections.IEnumerator
		Return moHA.GetEnumerator
	End Function

	Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer)
		moHA.CopyTo(array, index)
	End Sub

	Public ReadOnly Property IsSynchronized() As Boolean
		Get
			IsSynchronized = False
		End Get
	End Property

	Friend Function Process(ByVal poMessage As MsgNewsIndicator) As NewsIndicator

		Try

			Dim bNew As Boolean = False
			' The Is Nothing check below treats a missing ID2 as a new indicator.
			Dim oIndicator As NewsIndicator = DirectCast(moHA.Item(poMessage.ID2), NewsIndicator)

			If oIndicator Is Nothing Then

				oIndicator = New NewsIndicator(poMessage, moData)

				moHA.Add(oIndicator, oIndicator.ID2)

				' Once the list holds more than 100 indicators, Remove(0) is called to trim it.
				If moHA.Count > 100 Then
					moHA.Remove(0)
				End If

				bNew = True

			Else

				bNew = oIndicator.Update(poMessage)

			End If

			' Only a new or changed indicator is returned, and NewsData raises its event only for
			' a non-Nothing result.
			If bNew Then
				Process = oIndicator
			Else
				Process = Nothing
			End If

		Catch oExcept As Exception
			' Any exception is logged and reported as no change, so one bad message cannot stop
			' NewsData's dispatch.
			Trace.WriteLine(String.Format("NewsIndicatorList::Process Error: {0}", oExcept.ToString), "Error")
			Process = Nothing
		End Try

	End Function

#End Region


End Class

''' <summary>
''' Thin view of one message value. Update swaps the underlying value, so references already handed
''' out show the new numbers.
''' </summary>
Public Class NewsIndicatorValue

#Region "Members"

	Private moValue As DALLEDEX.Messages.MsgNewsIndicator.Indicator

#End Region

#Region "Constructor"

	Friend Sub New(ByVal poValue As DALLEDEX.Messages.MsgNewsIndicator.Indicator)
		MyBase.New()
		moValue = poValue
	End Sub

#End Region

#Region "Update"

	Friend Sub Update(ByVal poValue As DALLEDEX.Messages.MsgNewsIndicator.Indicator)
		moValue = poValue
	End Sub

#End Region

#Region "Properties"

	Public ReadOnly Property ID() As String
		Get
			ID = moValue.ID
		End Get
	End Property

	Public ReadOnly Property Description() As String
		Get
			Description = moValue.Description
		End Get
	End Property

	Public ReadOnly Property Previous() As Double
		Get
			Previous = moValue.Previous
		End Get
	End Property

	Public ReadOnly Property HasPrevious() As Boolean
		Get
			HasPrevious = moValue.HasPrevious
		End Get
	End Property

	Public ReadOnly Property Consensus() As Double
		Get
			Consensus = moValue.Consensus
		End Get
	End Property

	Public ReadOnly Property HasConsensus() As Boolean
		Get
			HasConsensus = moValue.HasConsensus
		End Get
	End Property

	Public ReadOnly Property Actual() As Double
		Get
			Actual = moValue.Actual
		End Get
	End Property

	Public ReadOnly Property HasActual() As Boolean
		Get
			HasActual = moValue.HasActual
		End Get
	End Property

#End Region

End Class

''' <summary>
''' Values are keyed by their ID in a SortedList, so indexing and enumeration follow the sort order
''' of the IDs.
''' </summary>
Public Class NewsIndicatorValueList

#Region "Members"

	Private moData As NewsData
	Private moSL As System.Collections.SortedList = New SortedList

#End Region

#Region "Constructor"

	Friend Sub New(ByVal poData As NewsData)

		MyBase.New()

		moData = poData

	End Sub

#End Region

#Region "Add"

	Friend Sub Add(ByVal poIndicatorValue As NewsIndicatorValue)

		' SortedList.Add throws if the ID is already present.
		moSL.Add(poIndicatorValue.ID, poIndicatorValue)

	End Sub

#End Region

#Region "Properties"

	''' <summary>
	''' The index is a position in ID sort order, not arrival order.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal index As Integer) As NewsIndicatorValue
		Get
			Item = DirectCast(moSL.GetByIndex(index), NewsIndicatorValue)
		End Get
	End Property

	Public Function Contains(ByVal id As Integer) As Boolean
		Return moSL.Contains(Convert.ToString(id))
	End Function

	Public ReadOnly Property Count() As Integer
		Get
			Count = moSL.Count
		End Get
	End Property

	Public Function GetEnumerator() As System.Collections.IEnumerator
		Return moSL.Values.GetEnumerator
	End Function

	Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer)
		moSL.Values.CopyTo(array, index)
	End Sub

	Public ReadOnly Property IsSynchronized() As Boolean
		Get
			IsSynchronized = False
		End Get
	End Property

	''' <summary>
	''' Adds each value whose ID is new and replaces the contents of existing ones. Values absent
	''' from the message are kept. An exception is logged and leaves the remaining values of that
	''' message unprocessed.
	''' </summary>
	Friend Sub Process(ByVal poMessage As MsgNewsIndicator)

		Try

			For Each oIndicator As DALLEDEX.Messages.MsgNewsIndicator.Indicator In poMessage

				' SortedList returns Nothing for a missing key, which marks the value as new.
				Dim oLocalIndicatorValue As NewsIndicatorValue = DirectCast(moSL.Item(oIndicator.ID), NewsIndicatorValue)

				If oLocalIndicatorValue Is Nothing Then

					oLocalIndicatorValue = New NewsIndicatorValue(oIndicator)

					moSL.Add(oLocalIndicatorValue.ID, oLocalIndicatorValue)

				Else

					oLocalIndicatorValue.Update(oIndicator)

				End If

			Next

		Catch oExcept As Exception
			Trace.WriteLine(String.Format("NewsIndicatorValueList::Process Error: {0}", oExcept.ToString), "Error")
		End Try

       End Sub

#End Region

   End Class

   ''' <summary>
   ''' Wraps the latest MsgNewsStory for one ID2 together with its categories, which are resolved
   ''' from NewsData's master category list.
   ''' </summary>
   Public Class NewsStory

#Region "Members"

       Private moMsg As MsgNewsStory
       Private moCategories As NewsCategoryList
       Private moDateCreated As DateTimeDisplay = New DateTimeDisplay
#End Region

#Region "Constructor"

       Friend Sub New(ByVal poMsg As MsgNewsStory, ByVal poCategories As NewsCategoryList, ByVal poData As NewsData)
           MyBase.New()
           moMsg = poMsg
           UpdateCategories(poCategories, poData)
       End Sub

#End Region

#Region "Update"

       Friend Function Update(ByVal poMsg As MsgNewsStory, ByVal poCategories As NewsCategoryList, ByVal poData As NewsData) As Boolean

           ' The last test parses as (moMsg.Deleted = poMsg.Deleted) = False, so it is true when
           ' the Deleted flags differ. For example, a story that goes from not deleted to deleted
           ' counts as changed even with the same text. If nothing differs, the function returns
           ' False.
           If moMsg.Title <> poMsg.Title OrElse
               moMsg.Description <> poMsg.Description OrElse
               moMsg.Author <> poMsg.Author OrElse
               moMsg.Deleted = poMsg.Deleted = False Then

               moMsg = poMsg
               UpdateCategories(poCategories, poData)

               Update = True

           End If

       End Function

#End Region

#Region "UpdateCategories"

       ''' <summary>
       ''' Rebuilds the list from scratch on every change and skips category IDs not yet in the
       ''' master list. A category that arrives later is attached only when the story is next
       ''' updated.
       ''' </summary>
       Private Sub UpdateCategories(ByVal poCategories As NewsCategoryList, ByVal poData As NewsData)

           ' Need to rebuild the categories
           moCategories = New NewsCategoryList(poData)

           Dim oCatID As String
           For Each oCatID In moMsg.Categories

               Dim oCat As NewsCategory
               oCat = poCategories.Item(oCatID)

               If oCat IsNot Nothing Then
                   moCategories.Add(oCat)
               End If

           Next

       End Sub

#End Region

#Region "Properties"

       <Obsolete("This property is no longer supported and may not be unique. Use ID2 instead.")>
       Public ReadOnly Property ID() As Integer
           Get
               ID = 0
           End Get
       End Property

       Public ReadOnly Property ID2() As String
           Get
               ID2 = moMsg.ID2
           End Get
       End Property

       Public ReadOnly Property Author() As String
           Get
               Author = moMsg.Author
           End Get
       End Property

       ''' <summary>
       ''' Recreated only when empty or no longer equal to the message's creation date, so the value
       ''' tracks the current message after an Update.
       ''' </summary>
       Public ReadOnly Property DateCreated() As DateTimeDisplay
           Get
               If (moDateCreated.IsEmpty OrElse Not moDateCreated.Equals(moMsg.DateCreated)) Then
                   moDateCreated = DateTimeDisplay.Create(moMsg.DateCreated)
               End If

               Return moDateCreated
           End Get
       End Property

       Public ReadOnly Property Deleted() As Boolean
           Get
               Deleted = moMsg.Deleted
           End Get
       End Property

       Public ReadOnly Property Description() As String
           Get
               Description = moMsg.Description
           End Get
       End Property

       Public ReadOnly Property Title() As String
           Get
               Title = moMsg.Title
           End Get
       End Property

	Public ReadOnly Property Categories() As NewsCategoryList
		Get
			Categories = moCategories
		End Get
	End Property


#End Region

End Class

''' <summary>
''' Holds the stories keyed by ID2, with the same new, changed or repeat logic as NewsIndicatorList.
''' </summary>
Public Class NewsStoryList

#Region "Members"

	Private moData As NewsData
	Private moHA As HashArrayList = New HashArrayList()

#End Region

#Region "Constructor"

	Friend Sub New(ByVal poData As NewsData)

		MyBase.New()

		moData = poData

	End Sub

#End Region

#Region "Properties"

	Default Public ReadOnly Property Item(ByVal index As Integer) As NewsStory
		Get
			Item = DirectCast(moHA.Item(index), NewsStory)
		End Get
	End Property

	Public Function Contains(ByVal ID As Integer) As Boolean
		Return moHA.Contains(Convert.ToString(ID))
	End Function

	Public ReadOnly Property Count() As Integer
		Get
			Count = moHA.Count
		End Get
	End Property

	Public Function GetEnumerator() As System.Collections.IEnumerator
		Return moHA.GetEnumerator
	End Function

	Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer)
		moHA.CopyTo(array, index)
	End Sub

	Public ReadOnly Property IsSynchronized() As Boolean
		Get
			IsSynchronized = False
		End Get
	End Property

	''' <summary>
	''' Returns the story when it is new or changed. It returns Nothing for an unchanged repeat or
	''' after a logged exception, and NewsData raises NewsStory only for a non-Nothing result.
	''' </summary>
	Friend Function Process(ByVal poMessage As MsgNewsStory, ByVal poCategories As NewsCategoryList) As NewsStory

		Try

               Dim bNew As Boolean = False
               Dim oStory As NewsStory = DirectCast(moHA.Item(poMessage.ID2), NewsStory)

               If oStory Is Nothing Then

                   oStory = New NewsStory(poMessage, poCategories, moData)

                   moHA.Add(oStory, oStory.ID2)

				' Once more than 100 stories are held, Remove(0) is called to trim the list.
				If moHA.Count > 100 Then
					moHA.Remove(0)
				End If

				bNew = True

			Else

				bNew = oStory.Update(poMessage, poCategories, moData)

			End If

			If bNew Then
				Process = oStory
			Else
				Process = Nothing
			End If

		Catch oExcept As Exception
			Trace.WriteLine(String.Format("NewsStoryList::Process Error: {0}", oExcept.ToString), "Error")
			Process = Nothing
		End Try

	End Function

#End Region

End Class
