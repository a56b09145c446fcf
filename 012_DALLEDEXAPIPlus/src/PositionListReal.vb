' Holds an account's positions and routes account messages to them by market ID. CreatePosition
' builds a real position for real markets and passes synthetic and spread markets to the host's
' spreader host. Each Process method fetches the message's position, creating it on first use, and
' hands the message to it. Nothing happens when the market ID does not resolve.
Imports T4.Objects

Public Class PositionListReal
   Inherits PositionList

   Friend Sub New(poHost As Host, poAccount As Account)
      MyBase.New(poHost, poAccount)
      Init()
   End Sub

   Private Sub Init()
   End Sub

   Protected Overrides Function CreatePosition(poMarket As Market) As Position
      Dim loPosition As Position = Nothing
      ' Any other market type, or a synthetic or spread market with no spreader host, leaves the
      ' result Nothing.
      Select Case poMarket.Type
         Case MarketType.Real
            loPosition = New PositionReal(Host, moAccount, poMarket)
         Case MarketType.Synthetic, MarketType.Spread
            If me.Host.SpreaderHost IsNot Nothing Then
               loPosition = me.Host.SpreaderHost.CreatePosition(Me.Host, moAccount, poMarket)
            Else
               Tracing.ErrorTrace($"PositionListReal.CreatePosition(), Host.SpreaderHost is not initialized, unable to create a synthetic position.")
            End If
      End Select
      Return loPosition
   End Function

   ''' <summary>
   ''' Returns the position so the caller can use it, or Nothing when the market ID does not
   ''' resolve.
   ''' </summary>
   Friend Function ProcessPosition(poMessage As DALLEDEX.Messages.MsgAccountPosition2) As Position
      Dim loPos As PositionReal = GetPosition(poMessage.MarketID)
      If loPos IsNot Nothing Then
         loPos.ProcessPosition(poMessage)
      End If
      Return loPos
   End Function

   Friend Sub ProcessDayChange(poMessage As DALLEDEX.Messages.MsgAccountDayChange)
      Dim loPos As PositionReal = GetPosition(poMessage.MarketID)
      If loPos IsNot Nothing Then loPos.ProcessDayChange(poMessage)
   End Sub

   ''' <summary>
   ''' Returns the order ID from the position, or 0 when the market is unknown, since lnOrderID
   ''' keeps its default.
   ''' </summary>
   Friend Function ProcessOrderUpdate(poMessage As Messages.MsgOrderUpdateMultiD, pbAccountComplete As Boolean) As Int64
      Dim lnOrderID As Int64
      Dim loPosition As Position = GetPosition(poMessage.MarketID)
      If loPosition IsNot Nothing Then
         lnOrderID = loPosition.ProcessOrderUpdate(poMessage)
      End If
      Return lnOrderID
   End Function

   Friend Sub ProcessOrderPerformance(poMessage As Messages.MsgOrderPerformance3, pbAccountComplete As Boolean)
      Dim loPosition As PositionReal = GetPosition(poMessage.MarketID)
      If loPosition IsNot Nothing Then loPosition.ProcessOrderPerformance(poMessage)
   End Sub

   Friend Sub ProcessOrderHistory(poMessage As Messages.MsgOrderHistory2)
      Dim loPosition As PositionReal = GetPosition(poMessage.MarketID)
      If loPosition IsNot Nothing Then loPosition.ProcessOrderHistory(poMessage)
   End Sub

End Class
