Imports DALLEDEX.Messages
Imports Xunit

''' <summary>
''' Messages (001): a firm's risk triggers as the server sends them (MsgFirmDetails.TriggerActionJSON),
''' read by the front-end's auto-liquidation settings and account board; and the network monitor
''' beacon's two server times.
''' </summary>
Public Class FirmTriggerActionsTests

    ''' <summary>A trigger action counts only in its own context, for its own trigger type and action.</summary>
    <Fact>
    Public Sub HasTriggerAction_MatchesContextTriggerAndAction()
        ' Account margin: a custom trigger that prevents trading; firm: a loss limit that liquidates.
        Dim loActions As FirmTriggerActions = FirmTriggerActions.FromInvariant(
            "{""Contexts"":[{""ContextType"":2,""Triggers"":[{""TriggerType"":0,""Actions"":[1]}]}," &
            "{""ContextType"":0,""Triggers"":[{""TriggerType"":2,""Actions"":[2]}]}]}")

        Assert.True(loActions.HasTriggerAction(TriggerContextType.AccountMargin, TriggerType.Custom, TriggerActionType.PreventTrading))
        Assert.False(loActions.HasTriggerAction(TriggerContextType.Firm, TriggerType.Custom, TriggerActionType.PreventTrading))
        Assert.False(loActions.HasTriggerAction(TriggerContextType.AccountMargin, TriggerType.Custom, TriggerActionType.Liquidate))
        Assert.True(loActions.HasTriggerAction(TriggerContextType.Firm, TriggerType.LossLimit, TriggerActionType.Liquidate))
        Assert.Equal(TriggerType.LossLimit, loActions.Contexts(1).Triggers(0).TriggerType)

        ' No JSON: no contexts, nothing matches.
        Assert.False(FirmTriggerActions.FromInvariant("").HasTriggerAction(TriggerContextType.Firm, TriggerType.LossLimit, TriggerActionType.Liquidate))
    End Sub

    ''' <summary>The beacon carries the server's time now and at the previous beacon, both kept to the tick.</summary>
    <Fact>
    Public Sub NetworkMonitorBeacon_KeepsBothServerTimes()
        Dim loBeacon As New MsgNetworkMonitorBeacon With {.Now = New Date(2026, 12, 15, 9, 30, 0, 250), .Last = New Date(2026, 12, 15, 9, 29, 59, 250)}
        Dim loCopy = DirectCast(Message.GetMessageFromMessageType(CShort(loBeacon.MessageType), loBeacon.MessageVersion, loBeacon.Bytes), MsgNetworkMonitorBeacon)
        Assert.Equal(loBeacon.Now, loCopy.Now)
        Assert.Equal(loBeacon.Last, loCopy.Last)
        Assert.Equal(TimeSpan.FromSeconds(1), loCopy.Now - loCopy.Last)
    End Sub

End Class
