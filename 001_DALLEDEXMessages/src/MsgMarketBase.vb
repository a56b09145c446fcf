''' <summary>
''' Abstract base that adds MarketID and MarketIdent to Message. One protected constructor builds
''' new messages at a given version. The other takes received bytes with read and latest versions
''' plus optional parse and keep-binary flags, and both pass everything unchanged to Message.
''' </summary>
Public MustInherit Class MsgMarketBase
    Inherits Message

    Public MarketID As String
    Public MarketIdent As Integer

    Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piMessageVersion As Short)
      MyBase.New(penType, penCategory, piMessageVersion)
    End Sub

    Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piReadMessageVersion As Short, ByVal piLatestMessageVersion As Short, ByVal pbData() As Byte, Optional ByVal pbParse As Boolean = True, Optional ByVal pbKeepBinary As Boolean = False)
      MyBase.New(penType, penCategory, piReadMessageVersion, piLatestMessageVersion, pbData, pbParse, pbKeepBinary)
    End Sub

  End Class
