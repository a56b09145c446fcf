''' <summary>
''' Base of the RTD account messages: the account they are about, by ID and number.
''' </summary>
Public MustInherit Class MsgRTDAccountBase
  Inherits Message

  ''' <summary>
  ''' The backing fields may still hold Nothing until they are first set. The getters map Nothing to
  ''' "", so callers always see a string.
  ''' </summary>
  Private msAccountID As String
  Private msAccountNumber As String

  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piMessageVersion As Short)
    MyBase.New(penType, penCategory, piMessageVersion)
  End Sub

  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piReadMessageVersion As Short, ByVal piLatestMessageVersion As Short, ByVal pbData() As Byte, Optional ByVal pbParse As Boolean = True, Optional ByVal pbKeepBinary As Boolean = False)
    MyBase.New(penType, penCategory, piReadMessageVersion, piLatestMessageVersion, pbData, pbParse, pbKeepBinary)
  End Sub

  Public Property AccountID As String
    Get
      Return If(msAccountID, "")
    End Get
    Set(ByVal value As String)
      msAccountID = If(value, "")
    End Set
  End Property

  Public Property AccountNumber As String
    Get
      Return If(msAccountNumber, "")
    End Get
    Set(ByVal value As String)
      msAccountNumber = If(value, "")
    End Set
  End Property

  ''' <summary>
  ''' Both fields are set in one call, with the same rule as the setters: Nothing is stored as "".
  ''' </summary>
  Protected Sub SetIDandNumber(ByVal psAccountID As String, ByVal psAccountNumber As String)
    msAccountID = If(psAccountID, "")
    msAccountNumber = If(psAccountNumber, "")
  End Sub
End Class
