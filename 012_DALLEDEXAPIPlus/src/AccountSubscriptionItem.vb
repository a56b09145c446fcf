''' <summary>
''' Wraps one Account and re-raises its events with this item as the sender, controlled by a
''' subscribed flag. Notify and details events always pass through, while account and position
''' updates pass through only while subscribed. Subscribe sets the flag and then replays every
''' current position as a PositionUpdate, so a new listener gets the existing positions before later
''' changes arrive; Unsubscribe only clears the flag. Each item is identified by the lowercased
''' account number taken when it is built.
''' </summary>
Public Class AccountSubscriptionItem

#Region "Events"

  Public Event AccountUpdate(ByVal account As AccountSubscriptionItem, ByVal duetoposition As Boolean)
  Public Event AccountDetails(ByVal account As AccountSubscriptionItem)
  Public Event AccountNotify(ByVal account As AccountSubscriptionItem, ByVal text As String, ByVal important As Boolean)
  Public Event PositionUpdate(ByVal account As AccountSubscriptionItem, ByVal position As Position)


#End Region 'Events


#Region "Objects"
  Private WithEvents moAccount As Account

#End Region 'Objects


#Region "Variables"

  Private mbSubscribed As Boolean = False
  Private mstrKey As String = ""

#End Region 'Variables


#Region "Constructors"

  Public Sub New(ByVal account As Account, ByVal subscribed As Boolean)
    If account Is Nothing Then Throw New Exception("AcocuntSubscriptionItem::New Account can not be nothing.")
    ' The key is copied once here in lower case, so it does not follow later changes to
    ' AccountNumber, and callers comparing keys must lowercase as well.
    mstrKey = account.AccountNumber.ToLower
    moAccount = account
    mbSubscribed = subscribed
  End Sub

#End Region 'Constructors


#Region "Properties"

  Public ReadOnly Property Key() As String
    Get
      Return mstrKey
    End Get
  End Property

  ReadOnly Property AccountID() As String
    Get
      Return moAccount.AccountID
    End Get
  End Property

  ReadOnly Property Account() As Account
    Get
      Return moAccount
    End Get
  End Property

  ReadOnly Property Subscribed() As Boolean
    Get
      Return mbSubscribed
    End Get
  End Property

#End Region 'Properties


#Region "Functions"

  Private Sub moAccount_AccountNotify(ByVal poAccount As Account, ByVal psText As String, ByVal pbImportant As Boolean) Handles moAccount.AccountNotify
    RaiseEvent AccountNotify(Me, psText, pbImportant)
  End Sub

  ''' <summary>
  ''' Dropped while unsubscribed; the Boolean passed on tells listeners whether a position change
  ''' caused the update.
  ''' </summary>
  Private Sub moAccount_AccountUpdate(ByVal poAccount As Account, ByVal pbDueToPosition As Boolean) Handles moAccount.AccountUpdate
    If mbSubscribed = True Then
      RaiseEvent AccountUpdate(Me, pbDueToPosition)
    End If
  End Sub

  Private Sub moAccount_AccountDetails(ByVal poAccount As Account) Handles moAccount.AccountDetails
    RaiseEvent AccountDetails(Me)
  End Sub

  ''' <summary>
  ''' Completion is re-raised as AccountDetails, so listeners handle both the same way and cannot
  ''' tell them apart.
  ''' </summary>
  Private Sub moAccount_AccountComplete(ByVal poAccount As Account) Handles moAccount.AccountComplete
    RaiseEvent AccountDetails(Me)
  End Sub

  Private Sub moAccount_PositionUpdate(ByVal poAccount As Account, ByVal poPosition As Position) Handles moAccount.PositionUpdate
    If mbSubscribed = True Then
      RaiseEvent PositionUpdate(Me, poPosition)
    End If
  End Sub

#End Region 'Functions


#Region "Methods"

  Public Sub Subscribe()
    ' The flag is set before the replay so that live position updates raised during or after the
    ' loop are also forwarded.
    mbSubscribed = True
    If Me.Account IsNot Nothing Then
      Trace.WriteLine("AccountSubscriptionItem::Subscribe Account Subscribed: " & Me.Account.AccountNumber, "RTD")

      ' Each position is sent once in the order the collection gives, with nothing sent if the
      ' account has no positions.
      For Each loPosition As Position In Me.Account.Positions
        RaiseEvent PositionUpdate(Me, loPosition)
      Next
    End If
  End Sub

  Public Sub Unsubscribe()
    mbSubscribed = False
    If Me.Account IsNot Nothing Then
      Trace.WriteLine("AccountSubscriptionItem::Subscribe Account Unsubscribed: " & Me.Account.AccountNumber, "RTD")
    End If
  End Sub

#End Region 'Methods

End Class
