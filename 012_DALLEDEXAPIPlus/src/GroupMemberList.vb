Option Explicit On
Option Strict On

Imports System.Xml
Imports T4.Collections

''' <summary>
''' Holds the members of one group account, keyed by AccountID, and re-raises each member
''' account's events as its own. Group accounts are never accepted as members.
''' </summary>
Public Class GroupMemberList
	''' <summary>
	''' Only the account's host is kept, for its lock. The account itself is not stored.
	''' </summary>
	Friend Sub New(ByVal poAccount As Account)
		moHost = poAccount.Host
	End Sub

	''' <summary>
	''' When the AccountID is already present, the existing member is returned as it is, and the
	''' volume and member type given here are ignored. A group account is traced and gets
	''' Nothing.
	''' </summary>
	Public Function Add(ByVal poAccount As Account, ByVal piVolume As Integer, ByVal penMemberType As AccountGroup.MemberType) As GroupMember
		If poAccount.Type <> Account.AccountType.Group Then
			' The write lock covers both the lookup and the insert, so two callers cannot both
			' add the same AccountID. The events below are raised while the lock is still
			' held.
			moHost.EnterWriteLock("GroupMemberList::Add", -1)
			Try
				Dim loMember As GroupMember = Me(poAccount.AccountID)

				If loMember Is Nothing Then
					loMember = New GroupMember(poAccount, piVolume, penMemberType)
					' Handlers are attached before the member is listed or announced, so no
					' event from the account is missed after it appears.
					AddHandlers(loMember)
					moHA.Add(loMember, poAccount.AccountID)
					RaiseEvent AccountDetails(loMember.Account)

					' An account that completed before it was subscribed will not raise
					' AccountComplete through the handler, so it is raised here instead.
					If poAccount.Complete Then
						RaiseEvent AccountComplete(poAccount)
					End If
				End If

				Return loMember
			Finally
				moHost.ExitLock("GroupMemberList::Add")
			End Try
		Else
			Trace.WriteLine(String.Format("GroupMemberList::Add Error adding account [{0}] to group: Member account cannot be a group account", poAccount.AccountNumber), "Error")
			Return Nothing
		End If
	End Function

	''' <summary>
	''' This overload follows the same rules as the one above, but builds the member from an XML
	''' node.
	''' </summary>
	Friend Function Add(ByVal poAccount As Account, ByVal poNode As XmlNode) As GroupMember
		If poAccount.Type <> Account.AccountType.Group Then
			moHost.EnterWriteLock("GroupMemberList::Add", -1)
			Try
				Dim loMember As GroupMember = Me(poAccount.AccountID)

				If loMember Is Nothing Then
					loMember = New GroupMember(poAccount, poNode)
					AddHandlers(loMember)
					moHA.Add(loMember, poAccount.AccountID)
					RaiseEvent AccountDetails(loMember.Account)

					If poAccount.Complete Then
						RaiseEvent AccountComplete(poAccount)
					End If
				End If

				Return loMember
			Finally
				moHost.ExitLock("GroupMemberList::Add")
			End Try
		Else
			Trace.WriteLine(String.Format("GroupMemberList::Add Error adding account [{0}] to group: Member account cannot be a group account", poAccount.AccountNumber), "Error")
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Every subscription here must have a match in RemoveHandlers. Otherwise a removed member
	''' keeps forwarding its events to this list.
	''' </summary>
	Private Sub AddHandlers(ByVal poGM As GroupMember)
		AddHandler poGM.Account.OrderFill, AddressOf OrderFillHandler
		AddHandler poGM.Account.OrderFillLeg, AddressOf OrderFillLegHandler
		AddHandler poGM.Account.OrderAdded, AddressOf OrderAddedHandler
		AddHandler poGM.Account.OrderRemoved, AddressOf OrderRemovedHandler
		AddHandler poGM.Account.OrderUpdate, AddressOf OrderUpdateHandler
		AddHandler poGM.Account.AccountNotify, AddressOf AccountNotifyHandler
		AddHandler poGM.Account.AccountComplete, AddressOf AccountCompleteHandler
		AddHandler poGM.Account.AccountDetails, AddressOf AccountDetailsHandler
		AddHandler poGM.Account.AccountUpdate, AddressOf AccountUpdateHandler
		AddHandler poGM.Account.PositionUpdate, AddressOf PositionUpdateHandler
	End Sub

	Private Sub RemoveHandlers(ByVal poGM As GroupMember)
		RemoveHandler poGM.Account.OrderFill, AddressOf OrderFillHandler
		RemoveHandler poGM.Account.OrderFillLeg, AddressOf OrderFillLegHandler
		RemoveHandler poGM.Account.OrderAdded, AddressOf OrderAddedHandler
		RemoveHandler poGM.Account.OrderRemoved, AddressOf OrderRemovedHandler
		RemoveHandler poGM.Account.OrderUpdate, AddressOf OrderUpdateHandler
		RemoveHandler poGM.Account.AccountNotify, AddressOf AccountNotifyHandler
		RemoveHandler poGM.Account.AccountComplete, AddressOf AccountCompleteHandler
		RemoveHandler poGM.Account.AccountDetails, AddressOf AccountDetailsHandler
		RemoveHandler poGM.Account.AccountUpdate, AddressOf AccountUpdateHandler
		RemoveHandler poGM.Account.PositionUpdate, AddressOf PositionUpdateHandler
	End Sub

	''' <summary>
	''' Find the member in the list
	''' </summary>
	''' <param name="index">The index of the member</param>
	''' <value>The member.</value>
	''' <returns>The member at the given index, or nothing</returns>
	Default Public ReadOnly Property Item(ByVal index As Integer) As GroupMember
		Get
			If index < 0 OrElse index >= moHA.Count Then Return Nothing
			Return CType(moHA(index), GroupMember)
		End Get
	End Property

	''' <summary>
	''' Find the member in the list
	''' </summary>
	''' <param name="AccountID">The AccountID of the member account</param>
	''' <value>The member.</value>
	''' <returns>The member with the given KEY, or nothing</returns>
	Default Public ReadOnly Property Item(ByVal AccountID As String) As GroupMember
		Get
			Return CType(moHA(AccountID), GroupMember)
		End Get
	End Property

	''' <summary>
	''' Removes the member from the list
	''' </summary>
	''' <param name="index">The index of the member</param>
	''' <remarks>Use care when removing objects to avoid orphans and runaway incoming feeds</remarks>
	Public Sub Remove(ByVal index As Integer)
		' The lookup and the removal share one write lock, so the member cannot change between
		' them.
		moHost.EnterWriteLock("GroupMemberList::Remove", -1)
		Try
			Dim loMember As GroupMember = Item(index)

			If Not loMember Is Nothing Then
				' Handlers are detached first, so nothing more is forwarded for a member that
				' has left the list.
				RemoveHandlers(loMember)
				moHA.Remove(index)
				' Passing Nothing signals a change to the list without naming an account, as
				' the event's remarks describe.
				RaiseEvent AccountDetails(Nothing)
			End If
		Finally
			moHost.ExitLock("GroupMemberList::Remove")
		End Try
	End Sub

	''' <summary>
	''' Removes the member from the list
	''' </summary>
	''' <param name="AccountID">The AccountID of the member account</param>
	''' <remarks>Use care when removing objects to avoid orphans and runaway incoming feeds</remarks>
	Public Sub Remove(ByVal AccountID As String)
		moHost.EnterWriteLock("GroupMemberList::Remove", -1)
		Try
			Dim loMember As GroupMember = Item(AccountID)

			If Not loMember Is Nothing Then
				' The same order applies here: detach the handlers, then remove by key.
				RemoveHandlers(loMember)
				moHA.Remove(AccountID)
				RaiseEvent AccountDetails(Nothing)
			End If
		Finally
			moHost.ExitLock("GroupMemberList::Remove")
		End Try
	End Sub

	''' <summary>
	''' Removes all members in the list
	''' </summary>
	Public Sub Clear()
		moHost.EnterWriteLock("GroupMemberList::Clear", -1)
		Try
			Dim loMember As GroupMember

			' Handlers are detached for every member before the clear, because once the list
			' is empty the members can no longer be reached to unsubscribe.
			For Each loMember In moHA
				RemoveHandlers(loMember)
			Next

			moHA.Clear()
			' This is raised even when the list was already empty.
			RaiseEvent AccountDetails(Nothing)
		Finally
			moHost.ExitLock("GroupMemberList::Clear")
		End Try
	End Sub

	''' <summary>
	''' Makes a clone of this list
	''' </summary>
	Public Function Clone() As ArrayList
		Return moHA.CloneArrayPreserve()
	End Function

	Public Function Contains(ByVal AccountID As String) As Boolean
		Return moHA.Contains(AccountID)
	End Function

	''' <summary>
	''' The number of members in the list
	''' </summary>
	Public ReadOnly Property Count() As Integer
		Get
			Return moHA.Count
		End Get
	End Property

	''' <summary>
	''' Returns an enumerator to walk the collection sequentially
	''' </summary>
	''' <exclude/>
	Public Function GetEnumerator() As IEnumerator
		Return moHA.GetEnumerator
	End Function

	''' <summary>
	''' Copies the collection to a one dimensional array
	''' </summary>
	''' <exclude/>
	Public Sub CopyTo(ByVal array As Array, ByVal index As Integer)
		moHA.CopyTo(array, index)
	End Sub

	''' <summary>
	''' Gets a flag indicating if the collection is synchronized
	''' </summary>
	''' <exclude/>
	Public ReadOnly Property IsSynchronized() As Boolean
		Get
			Return moHA.IsSynchronized
		End Get
	End Property

	''' <summary>
	''' Returns Nothing when Item(0) yields no member.
	''' </summary>
	Friend Function FirstAccount() As Account
		Dim loGM As GroupMember = Item(0)

		If Not loGM Is Nothing Then
			Return loGM.Account
		Else
			Return Nothing
		End If
	End Function

	Friend Function FirstElectronicAccount() As Account
		Dim loGM As GroupMember

		' Returns the first member in enumeration order whose type is Electronic or Both.
		' Other types are skipped, and an empty list or no match gives Nothing.
		For Each loGM In moHA
			Select Case loGM.MemberType
				Case AccountGroup.MemberType.Electronic, AccountGroup.MemberType.Both
					Return loGM.Account
				Case Else
			End Select
		Next

		Return Nothing
	End Function

	#Region " Events "
	Public Event AccountComplete(ByVal poAccount As Account)

	''' <summary>Raised when new account information is available</summary>
	''' <remarks>The account member variable will be set to the current account unless null is passed in</remarks>
	Public Event AccountDetails(ByVal poAccount As Account)

	''' <summary>Raised whenever the account is updated</summary>
	''' <param name="pbDueToPosition">indicates if this update was caused by a fill or settlement price</param>
	Public Event AccountUpdate(ByVal poAccount As Account, ByVal pbDueToPosition As Boolean)

	''' <summary>Raised whenever there is a new message from the API server</summary>
	Public Event AccountNotify(ByVal poAccount As Account, ByVal psText As String, ByVal pbImportant As Boolean)

	''' <summary>Raised whenever a position field updates</summary>
	Public Event PositionUpdate(ByVal poAccount As Account, ByVal poPosition As Position)

	''' <summary>Raised when a new order is added</summary>
	Public Event OrderAdded(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)

	''' <summary>Raised whenever the order list is updated</summary>
	Public Event OrderUpdate(ByVal sender As Object, ByVal e As OrderUpdateEventArgs)

	''' <summary>Raised when an order is removed from the list.  Effective immediatly order no longer live.</summary>
	Public Event OrderRemoved(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)

	''' <summary>Raised when an order is filled</summary>
	Public Event OrderFill(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Trade)

	''' <summary>Raised when an order leg is filled</summary>
	Public Event OrderFillLeg(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg)

	''' <summary>
	''' Each handler re-raises the member account's event with the same arguments, so listeners
	''' receive the member account, not the group.
	''' </summary>
	Private Sub AccountCompleteHandler(ByVal poAccount As Account)
		RaiseEvent AccountComplete(poAccount)
	End Sub

	Private Sub AccountDetailsHandler(ByVal poAccount As Account)
		RaiseEvent AccountDetails(poAccount)
	End Sub

	Private Sub AccountUpdateHandler(ByVal poAccount As Account, ByVal pbDueToPosition As Boolean)
		RaiseEvent AccountUpdate(poAccount, pbDueToPosition)
	End Sub

	Private Sub PositionUpdateHandler(ByVal poAccount As Account, ByVal poPosition As Position)
		RaiseEvent PositionUpdate(poAccount, poPosition)
	End Sub

	Private Sub AccountNotifyHandler(ByVal poAccount As Account, ByVal psText As String, ByVal pbImportant As Boolean)
		RaiseEvent AccountNotify(poAccount, psText, pbImportant)
	End Sub

	Private Sub OrderAddedHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
		RaiseEvent OrderAdded(poAccount, poPosition, poOrders)
	End Sub

	''' <summary>
	''' The original sender is passed through, not this list.
	''' </summary>
	Private Sub OrderUpdateHandler(ByVal sender As Object, ByVal e As OrderUpdateEventArgs)
		RaiseEvent OrderUpdate(sender, e)
	End Sub

	Private Sub OrderRemovedHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrders As OrderList.UpdateList)
		RaiseEvent OrderRemoved(poAccount, poPosition, poOrders)
	End Sub

	Private Sub OrderFillHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTrade As Trade)
		RaiseEvent OrderFill(poAccount, poPosition, poOrder, poTrade)
	End Sub

	Private Sub OrderFillLegHandler(ByVal poAccount As Account, ByVal poPosition As Position, ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg)
		RaiseEvent OrderFillLeg(poAccount, poPosition, poOrder, poTradeLeg)
	End Sub

	#End Region


	#Region " Private members "
	''' <exclude/>
	Private moHA As New HashArrayList

	''' <exclude/>
	Private moHost As Host
	#End Region
End Class
