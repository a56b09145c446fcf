' Wrapper style object for an account for display purposes.
Public Class AccountItem
  Implements IEquatable(Of AccountItem)

  ''' <summary>
  ''' Set only by the constructor that takes an account; TryGetAccount reports whether it is
  ''' present.
  ''' </summary>
  Private moAccount As APIPlus.Account
  Private mstrAccountID As String

  Private mstrDescription As String
  Private mstrName As String
  Private mstrNumber As String
  Private meType As APIPlus.Account.AccountType
  Private mbDeleted As Boolean

#Region " Public Readonly Properties "

  Public ReadOnly Property AccountID() As String
    Get
      Return mstrAccountID
    End Get
  End Property

  Public ReadOnly Property Description() As String
    Get
      Return mstrDescription
    End Get
  End Property

  Public ReadOnly Property Name() As String
    Get
      Return mstrName
    End Get
  End Property

  Public ReadOnly Property Number() As String
    Get
      Return mstrNumber
    End Get
  End Property

  Public ReadOnly Property Type() As APIPlus.Account.AccountType
    Get
      Return meType
    End Get
  End Property

  Public ReadOnly Property Deleted() As Boolean
    Get
      Return mbDeleted
    End Get
  End Property

#End Region

#Region " New "
  ''' <summary>
  ''' Null input throws, so an item always carries an account ID once built. The ID is stored before
  ''' Update runs because Update only applies values whose ID matches the stored one.
  ''' </summary>
  Public Sub New(account As APIPlus.Account)

    If Not account Is Nothing Then
      moAccount = account
      mstrAccountID = account.AccountID
      Update(mstrAccountID, account.Display.Name, account.Display.Number, account.Display.ToString(), account.Type, account.Deleted)
    Else
      Throw New Exception("AccountItem can not be empty.")
    End If

  End Sub

  Public Sub New(accountid As String, name As String, number As String, description As String, type As APIPlus.Account.AccountType, pbDeleted As Boolean)

    ' Null or empty IDs are rejected. AccountID never changes after this, which keeps Equals and
    ' GetHashCode stable for the item's lifetime.
    If Not String.IsNullOrEmpty(accountid) Then
      ' These aren't editable, these are just for screening after all
      mstrAccountID = accountid
      Update(accountid, name, number, description, type, pbDeleted)
    Else
      Throw New Exception("AccountItem can not be empty.")
    End If

  End Sub
#End Region

#Region " Public Functions "

  ''' <summary>
  ''' Returns False and leaves the argument untouched for items built from plain strings, since
  ''' those have no underlying account.
  ''' </summary>
  Public Function TryGetAccount(ByRef account As APIPlus.Account) As Boolean
    TryGetAccount = False

    If Not moAccount Is Nothing Then
      account = moAccount
      TryGetAccount = True
    End If

  End Function

  Public Sub Update(accountid As String, name As String, number As String, description As String, type As APIPlus.Account.AccountType, pbDeleted As Boolean)
    ' Data for a different ID is silently ignored, so an update can never change which account
    ' this item stands for.
    If accountid = mstrAccountID Then
      mstrDescription = description
      mstrName = name
      mstrNumber = number
      meType = type
      mbDeleted = pbDeleted
    End If
  End Sub

  Public Sub Update(account As APIPlus.Account)
    If Not account Is Nothing Then
      Update(account.AccountID, account.Display.Name, account.Display.Number, account.Display.ToString(), account.Type, account.Deleted)
    End If
  End Sub

  ''' <summary>
  ''' The global AccountDisplay setting picks the text. For example, with AccountNumber selected,
  ''' number "1001" and the deleted flag set, the result is "1001 - Deleted". If an exception
  ''' occurs, it is traced and whatever was assigned so far is returned, which may be "".
  ''' </summary>
  Public Overrides Function ToString() As String
    ToString = ""

    Try
      Select Case GlobalCore.Settings.GlobalSettings.AccountDisplay
        Case Settings.DefaultSettings.AccountDisplayType.AccountName
          ToString = Name
        Case Settings.DefaultSettings.AccountDisplayType.AccountNumber
          ToString = Number
        Case Else
          ToString = Description
      End Select
      If mbDeleted Then
        ToString = ToString & " - Deleted"
      End If
    Catch ex As Exception
      TraceException(TraceLevel.Error, ex, "", "")
    End Try

  End Function

  Public Overrides Function Equals(obj As Object) As Boolean
    Dim moOtherAccount As AccountItem = Nothing

    moOtherAccount = TryCast(obj, AccountItem)
    ' Equality uses the account ID alone: two items with the same ID but different names or
    ' deleted flags are equal. This matches GetHashCode.
    If Not moOtherAccount Is Nothing AndAlso moOtherAccount.AccountID.Equals(AccountID) Then
      Equals = True
    Else
      Equals = False
    End If

  End Function

  Public Overrides Function GetHashCode() As Integer
    ' Items always get an ID in their constructors, but a null ID still hashes to 0 rather than
    ' throwing.
    If mstrAccountID Is Nothing Then
      Return 0
    End If
    Return mstrAccountID.GetHashCode()
  End Function

  Public Overloads Function Equals1(ByVal other As AccountItem) As Boolean Implements IEquatable(Of AccountItem).Equals
    Return Equals(other)
  End Function
#End Region

End Class
