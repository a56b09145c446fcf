' Turns expiry items from four message types into one shape with the same five properties, so
' callers can treat them alike. Each constructor copies fields one to one from its source item.
Imports DALLEDEX.Messages
Public Class ExpiryMessageInfo
  Sub New(msgexpiry As MsgUserContractDataHistory.ExpiryItem)
    Data = msgexpiry.Data
    Deleted = msgexpiry.Deleted
    ExpiryDate = msgexpiry.ExpiryDate
    TradeDate = msgexpiry.TradeDate
    UpdateTime = msgexpiry.UpdateTime
  End Sub
  Sub New(msgexpiry As MsgFirmContractDataHistory.ExpiryItem)
    Data = msgexpiry.Data
    Deleted = msgexpiry.Deleted
    ExpiryDate = msgexpiry.ExpiryDate
    TradeDate = msgexpiry.TradeDate
    UpdateTime = msgexpiry.UpdateTime
  End Sub
  ''' <summary>
  ''' Items from the current-data messages (this one and MsgUserContractData) carry no trade date,
  ''' so TradeDate keeps its Nothing default.
  ''' </summary>
  Sub New(msgexpiry As MsgFirmContractData.ExpiryItem)
    Data = msgexpiry.Data
    Deleted = msgexpiry.Deleted
    ExpiryDate = msgexpiry.ExpiryDate
    UpdateTime = msgexpiry.UpdateTime
  End Sub


  Sub New(msgexpiry As MsgUserContractData.ExpiryItem)
    Data = msgexpiry.Data
    Deleted = msgexpiry.Deleted
    ExpiryDate = msgexpiry.ExpiryDate
    UpdateTime = msgexpiry.UpdateTime
  End Sub

  Public Property Data As String
  Public Property ExpiryDate As Integer
  Public Property TradeDate As Date? = Nothing
  ''' <summary>
  ''' Starts at the enum's zero value and UpdateTime at DateTime.MinValue; every constructor
  ''' overwrites both, so these defaults only matter if more constructors are added.
  ''' </summary>
  Public Property Deleted As Deleted = CType(0, Deleted)
  Public Property UpdateTime As DateTime = DateTime.MinValue
End Class
