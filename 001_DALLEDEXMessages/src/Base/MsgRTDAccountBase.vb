''' <summary>
''' Base of the RTD account messages: the account they are about, by ID and number.
''' </summary>
Public MustInherit Class MsgRTDAccountBase
  Inherits Message

  Private msAccountID As String = ""
  Private msAccountNumber As String = ""

  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piMessageVersion As Short)
    MyBase.New(penType, penCategory, piMessageVersion)
  End Sub

  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piReadMessageVersion As Short, ByVal piLatestMessageVersion As Short, ByVal pbData() As Byte, Optional ByVal pbParse As Boolean = True, Optional ByVal pbKeepBinary As Boolean = False)
    MyBase.New(penType, penCategory, piReadMessageVersion, piLatestMessageVersion, pbData, pbParse, pbKeepBinary)
  End Sub

  Public ReadOnly Property AccountID As String
    Get
      Return msAccountID
    End Get
  End Property

  Public ReadOnly Property AccountNumber As String
    Get
      Return msAccountNumber
    End Get
  End Property

  Protected Sub SetIDandNumber(ByVal psAccountID As String, ByVal psAccountNumber As String)
    msAccountID = If(psAccountID, "")
    msAccountNumber = If(psAccountNumber, "")
  End Sub
End Class
