' Bundles the account, position and order update list that describe an order update, plus a silent
' flag; GroupMemberList passes these args on unchanged from each member account's OrderUpdate
' event.
Option Explicit On
Option Strict On

Public Class OrderUpdateEventArgs
	Inherits EventArgs

	''' <summary>
	''' With this overload, Silent always stays False.
	''' </summary>
	Public Sub New(ByVal account As Account, ByVal position As Position, _
	ByVal updatelist As OrderList.UpdateList)
		moAccount = account
		moPosition = position
		moUpdateList = updatelist
	End Sub

	''' <summary>
	''' Account is read from the position, so position must not be Nothing here.
	''' </summary>
	Public Sub New(ByVal position As Position, _
	ByVal updatelist As OrderList.UpdateList, ByVal silent As Boolean)
		moPosition = position
		moAccount = moPosition.Account
		moUpdateList = updatelist
		mbSilent = silent
	End Sub

	Public ReadOnly Property Account() As Account
		Get
			Return moAccount
		End Get
	End Property

	Public ReadOnly Property Position() As Position
		Get
			Return moPosition
		End Get
	End Property

	Public ReadOnly Property UpdateList() As OrderList.UpdateList
		Get
			Return moUpdateList
		End Get
	End Property

	Public ReadOnly Property Silent() As Boolean
		Get
			Return mbSilent
		End Get
	End Property

	Private moAccount As Account
	Private moPosition As Position
	Private moUpdateList As OrderList.UpdateList
	Private mbSilent As Boolean
End Class
