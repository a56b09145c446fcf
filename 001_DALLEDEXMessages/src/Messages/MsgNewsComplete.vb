''' <summary>
''' The end of the news a subscription starts with (categories and stories): from here on the client
''' raises an event for each change (012 NewsData). It carries no fields, so Message's empty body and
''' bare XML element serve it.
''' </summary>
Public Class MsgNewsComplete
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public Sub New()
    MyBase.New(MessageType.eMsgNewsComplete, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.eMsgNewsComplete, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
  End Sub

End Class
