''' <summary>
''' A firm's risk triggers (MsgFirmDetails.TriggerActionJSON): the contexts they apply in, each with
''' its triggers and the actions a trigger takes.
''' </summary>
Partial Public Class FirmTriggerActions

  Public Contexts As New List(Of TriggerContext)

  ''' <summary>True when a context of the given type has a trigger of the given type that takes the action.</summary>
  Public Function HasTriggerAction(ByVal peContextType As TriggerContextType, ByVal peTriggerType As TriggerType, ByVal peActionType As TriggerActionType) As Boolean
    For Each loContext As TriggerContext In Contexts
      If loContext.ContextType = peContextType Then
        For Each loTrigger As Trigger In loContext.Triggers
          If loTrigger.TriggerType = peTriggerType AndAlso loTrigger.Actions.Contains(peActionType) Then Return True
        Next
      End If
    Next
    Return False
  End Function

End Class

''' <summary>Where a set of triggers applies.</summary>
Public Class TriggerContext
  Public ContextType As TriggerContextType
  Public Triggers As New List(Of Trigger)
End Class

''' <summary>One risk trigger and the actions the firm takes when it fires.</summary>
Public Class Trigger
  Public TriggerType As TriggerType
  Public Actions As New List(Of TriggerActionType)
End Class

Public Enum TriggerContextType
  Firm = 0
  Account = 1
  AccountMargin = 2
End Enum

Public Enum TriggerType
  Custom = 0
  InsufficientMargin = 1
  LossLimit = 2
  MinimumEquity = 3
  MarketClose = 4
  MarketExpiration = 5
  DailyPriceLimits = 6
End Enum

Public Enum TriggerActionType
  Alert = 0
  PreventTrading = 1
  Liquidate = 2
End Enum
