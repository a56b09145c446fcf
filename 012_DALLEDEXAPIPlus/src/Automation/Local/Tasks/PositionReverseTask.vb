' Reverses an open position in one account and market in two steps: a flatten order goes first,
' and a reverse order of the same side and size is sent only once the flatten fills completely.
' TryCreateTask builds the task for a non-zero position, and TaskManager then calls PreRun and
' RunOnce. OnPreRun refuses with a dialog for a duplicate reverse, a group account, or a run too
' soon after the last one. OnRunOnce handles confirmation and pulling, builds the actions and
' submits the flatten. OnOrderUpdate and OnOrderRemoved finish the task and report through the
' TaskUpdate callback so the manager removes it.
#Region " Imports "

Imports DALLEDEX.APIPlus.Automation
Imports DALLEDEX.APIPlus.Automation.Local
Imports DALLEDEX.APIPlus.Automation.Local.Tasks
Imports DALLEDEX.APIPlus.OrderTemplates
Imports DALLEDEX.APIPlus.OrderTemplates.Templates
Imports DALLEDEX.Management

#End Region

Namespace Automation.Local.Tasks
Public Class PositionReverseTask
    Inherits TaskBase
    Private moPosition As Position
    Private moTemplate As ReversePositionTemplate
    ''' <summary>
    ''' Replaced by the constructor's argument. Every step reads the position, host, prompts and
    ''' overrides from it.
    ''' </summary>
    Private moConfigs As New PositionFlattenReverseConfigs

    ''' <summary>
    ''' Flatten and reverse actions together with their order events, built in OnRunOnce.
    ''' </summary>
    Private moAccountActions As AccountActions
    ''' <summary>
    ''' Caches a passed OnPreRun. Without it, the second check made by RunOnce would see this task
    ''' already registered in TaskManager and show the duplicate-reverse dialog.
    ''' </summary>
    Private mblnPreRun As Boolean = False

    ''' <summary>
    ''' Builds UniqueID from the task type, account ID and market ID, so TaskManager allows one
    ''' reverse per account and market. Errors are traced and not rethrown, leaving UniqueID unset.
    ''' </summary>
    Public Sub New(ByVal configs As PositionFlattenReverseConfigs)
        Try
            If (configs Is Nothing) Then Throw New ApplicationException("PositionReverseTask::New Error:  Configs can not be nothing.")
            If (configs.Position Is Nothing) Then Throw New ApplicationException("PositionReverseTask::New Error:  Position can not be nothing.")

            moConfigs = configs
            msUniqueID = TaskType.ToString &
                            Trace_Delimiter & moConfigs.Position.Account.AccountID &
                            Trace_Delimiter & moConfigs.Position.Market.MarketID
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    Public Overrides ReadOnly Property TaskType As TaskType
        Get
            Return TaskType.ReversePosition
        End Get
    End Property

    ''' <summary>
    ''' Creates a task only for a non-zero net position. A flat position returns False and leaves
    ''' task untouched; a missing position raises an exception that is caught, and also returns
    ''' False.
    ''' </summary>
    Public Shared Function TryCreateTask(ByVal configs As PositionFlattenReverseConfigs, ByRef task As TaskBase) As Boolean
        Dim bln As Boolean = False
        Try
            If (configs.Position.Net <> 0) Then
                task = New PositionReverseTask(configs)
                If (task IsNot Nothing) Then _
                    bln = True
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return bln
    End Function

    ''' <summary>
    ''' Builds the flatten and reverse actions, both sized to the absolute net and placed on the
    ''' side opposite the position. Example: Net = +3 gives a flatten Sell 3 at market and a reverse
    ''' Sell 3 at market, taking the position from +3 to 0 and then to -3. Returns False for missing
    ''' inputs or a flat position, and builds nothing for group accounts.
    ''' </summary>
    Private Shared Function TryCreateAccountOrderActions(
                    ByVal configs As PositionFlattenReverseConfigs,
                    ByVal template As ReversePositionTemplate,
                    ByRef accountactions As AccountActions) As Boolean
        Dim bln As Boolean = False
        Try
            If (configs IsNot Nothing AndAlso
                template IsNot Nothing AndAlso
                configs.Position IsNot Nothing AndAlso
                configs.Position.Net <> 0) Then

                If (configs.Position.Account.Type = Account.AccountType.Group) Then
                    ' Not Supported
                Else
                    Dim bsReversePos As BuySell = BuySell.Undefined
                    ' Net is non-zero here, so one of the two branches always sets the side.
                    If (configs.Position.Net > 0) Then _
                        bsReversePos = BuySell.Sell _
                    Else If (configs.Position.Net < 0) Then _
                        bsReversePos = BuySell.Buy

                    Dim oFlatten As OrderSubmitAction
                    Dim oReverse As OrderSubmitAction

                    ' Spreader contracts always flatten with a market order; the pull setting is
                    ' not consulted.
                    If (configs.IsSpreaderContract) Then
                        oFlatten = New OrderSubmitAction(configs.Host, configs.Position.Account, configs.Position.Market)
                        With oFlatten
                            .BuySell = bsReversePos
                            .PriceType = PriceType.Market
                            .TimeType = TimeType.Day
                            .Volume = Math.Abs(configs.Position.Net)
                            .PrimaryUser = configs.IsPrimaryUser
                        End With

                        oReverse = New OrderSubmitAction(configs.Host, configs.Position.Account, configs.Position.Market)
                        With oReverse
                            .BuySell = bsReversePos
                            .PriceType = PriceType.Market
                            .TimeType = TimeType.Day
                            .Volume = Math.Abs(configs.Position.Net)
                            .PrimaryUser = configs.IsPrimaryUser
                        End With

                        accountactions = New AccountActions(configs, oFlatten, oReverse)
                    Else

                        ' The template's PullOnReverse is the default, and a value in
                        ' PullOnTaskOverride takes precedence.
                        Dim blnPullOnReverse As Boolean = template.PullOnReverse
                        If (configs.PullOnTaskOverride.HasValue) Then _
                            blnPullOnReverse = configs.PullOnTaskOverride.Value

                        ' With pulling, the flatten action is a PullWorkingOrder request carrying
                        ' no side or volume.
                        If (blnPullOnReverse) Then
                            oFlatten = New OrderSubmitAction(configs.Host, configs.Position.Account, configs.Position.Market)
                            With oFlatten
                                .PriceType = PriceType.PullWorkingOrder
                                .TimeType = TimeType.Day
                                .PrimaryUser = configs.IsPrimaryUser
                            End With
                        Else
                            oFlatten = New OrderSubmitAction(configs.Host, configs.Position.Account, configs.Position.Market)
                            With oFlatten
                                .BuySell = bsReversePos
                                .PriceType = PriceType.Market
                                .TimeType = TimeType.Day
                                .Volume = Math.Abs(configs.Position.Net)
                                .PrimaryUser = configs.IsPrimaryUser
                            End With
                        End If

                        oReverse = New OrderSubmitAction(configs.Host, configs.Position.Account, configs.Position.Market)
                        With oReverse
                            .BuySell = bsReversePos
                            .PriceType = PriceType.Market
                            .TimeType = TimeType.Day
                            .Volume = Math.Abs(configs.Position.Net)
                            .PrimaryUser = configs.IsPrimaryUser
                        End With

                        accountactions = New AccountActions(configs, oFlatten, oReverse)
                    End If
                End If

                If (accountactions IsNot Nothing) Then _
                    bln = True
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return bln
    End Function

    ''' <summary>
    ''' Shows a dialog and returns False at the first failing check. Throttle example: with
    ''' BlockNextSeconds = 10 and a last run 4 seconds ago, last run plus 10 seconds is still 6
    ''' seconds ahead, so the reverse is refused. A key that never ran yields DateTime.MinValue and
    ''' passes.
    ''' </summary>
    Friend Overrides Function OnPreRun() As Boolean
        Dim bln As Boolean = False

        If (mblnPreRun) Then
            bln = True
        Else
            Dim oTemplate As ReversePositionTemplate = OrderTemplateManager.Instance.SystemTemplates.ReversePositionTemplate
            ' On the first check this can only match another task with the same account and
            ' market, since TaskManager has not yet registered this one when it calls PreRun.
            If (TaskManager.Instance.ContainsKey(msUniqueID)) Then
                Dialogs.Confirm( _
                            moConfigs.PromptOwner, _
                            moConfigs.PromptLocation, _
                            ResourceManager.GetResourceString(GetType(TaskBase), "Only one reverse per position allowed at a time."), _
                            ResourceManager.GetResourceString(GetType(TaskBase), "Position Reverse Error!"), _
                            True, False, True, False, -1, Nothing)
            ElseIf (moConfigs.Position.Account.Type = Account.AccountType.Group) Then
                Dialogs.Confirm( _
                            moConfigs.PromptOwner, _
                            moConfigs.PromptLocation, _
                            ResourceManager.GetResourceString(GetType(TaskBase), "Reverse position feature is not supported with group accounts."), _
                            ResourceManager.GetResourceString(GetType(TaskBase), "Not Supported!"), _
                            True, False, True, False, -1, Nothing)
            ElseIf (oTemplate.BlockNextSeconds > 0 AndAlso
                    TaskManager.Instance.GetLastRun(UniqueID).AddSeconds(oTemplate.BlockNextSeconds) > HighResolutionDateTime.Now) Then
                Dialogs.Confirm( _
                            moConfigs.PromptOwner, _
                            moConfigs.PromptLocation, _
                            CStr(oTemplate.BlockNextSeconds) & " " & ResourceManager.GetResourceString(GetType(TaskBase), "seconds must pass between reversals."), _
                            ResourceManager.GetResourceString(GetType(TaskBase), "Too Soon!"), _
                            True, False, True, False, -1, Nothing)
            Else
                mblnPreRun = True
                bln = True
            End If
        End If

        Return bln
    End Function

    ''' <summary>
    ''' Returns True when the flatten order is pending and leaves the rest to OnOrderUpdate. False
    ''' means nothing was sent, and TaskManager then removes the task.
    ''' </summary>
    Friend Overrides Function OnRunOnce() As Boolean
        Dim bln As Boolean = False
        Dim oTemplate As ReversePositionTemplate = OrderTemplateManager.Instance.SystemTemplates.ReversePositionTemplate
        ' Replaces the expiry passed to RunOnce with the template's window. TaskManager uses that
        ' expiry to drop a task whose flatten never fills.
        mdtExpires = HighResolutionDateTime.Now.AddSeconds(oTemplate.ExpiresSeconds)

        Dim oOrderSubmit As OrderSubmit = Nothing
        Dim blnDoPrompt As Boolean = False
        Dim blnDo As Boolean = True
        ' With TradeConfirmThenPull the user confirms before any orders are pulled; otherwise the
        ' confirmation waits until after pulling and building the actions.
        If (moConfigs.TradeConfirmations <> TradeConfirm.None) Then
            If moConfigs.TradeConfirmThenPull Then
                blnDo = Dialogs.Confirm(moConfigs.PromptOwner, moConfigs.PromptLocation, _
                                    moConfigs.Position.Market.Display.Description(True),
                                    ResourceManager.GetResourceString(Me.GetType(), "Reverse Account Position?"),
                                    True, False, False, False, -1, Nothing)
            Else
                blnDoPrompt = True
            End If
        End If

        If (blnDo) Then

            ' support pull order on removal for reverse orders
            Dim blnPullOnReverse As Boolean = oTemplate.PullOnReverse
            If (moConfigs.PullOnTaskOverride.HasValue) Then _
                            blnPullOnReverse = moConfigs.PullOnTaskOverride.Value

            ' Working orders are pulled here, before the flatten is submitted.
            If (blnPullOnReverse) Then _
                moConfigs.Position.Account.PullWorkingOrders(moConfigs.Position.Market)

            If (TryCreateAccountOrderActions(moConfigs, oTemplate, moAccountActions)) Then

                ' Hooked before the flatten is sent, so no order event for it is missed.
                AddHandler moAccountActions.OrderUpdate, AddressOf OnOrderUpdate
                AddHandler moAccountActions.OrderRemoved, AddressOf OnOrderRemoved

                If (Not blnDoPrompt OrElse Dialogs.Confirm(moConfigs.PromptOwner, moConfigs.PromptLocation, _
                                    moConfigs.Position.Market.Display.Description(True),
                                    ResourceManager.GetResourceString(GetType(TaskBase), "Reverse Account Position?"),
                                    True, False, False, False, -1, Nothing)) Then

                    oOrderSubmit = moConfigs.Host.AccountData.OrderSubmit(moConfigs.OrderSource, OrderSourceMethod.Unknown) ' lock the order source to prevent possible conflicts
                    oOrderSubmit.Add(moAccountActions.FlattenAction)

                    If (oOrderSubmit.Submit() = OrderSendResult.SentPendingNotification) Then
                        ' we'll check for the reverse after notification from the pending order
                        bln = True
                    Else
                        ' Any other result ends the task now: it is marked complete, no reverse is
                        ' sent, and the callback lets TaskManager remove it.
                        mblnComplete = True

                        RemoveHandler moAccountActions.OrderUpdate, AddressOf OnOrderUpdate
                        RemoveHandler moAccountActions.OrderRemoved, AddressOf OnOrderRemoved
                        If (TaskUpdate IsNot Nothing) Then TaskUpdate.Invoke(Me)
                    End If
                End If
            End If
        End If

        Return bln
    End Function

    ''' <summary>
    ''' Sends the reverse only once the flatten order has no working volume and is Filled. A partial
    ''' fill waits for later updates.
    ''' </summary>
    Private Sub OnOrderUpdate(ByVal accountactions As AccountActions)
        If (Not IsDisposed AndAlso Not Complete) Then
            If (accountactions.FlattenAction IsNot Nothing AndAlso
                accountactions.FlattenOrder.WorkingVolume = 0 AndAlso
                accountactions.FlattenOrder.Status = OrderStatus.Filled) Then

                ' Set before submitting, because this method ignores updates once Complete, so the
                ' reverse cannot be sent a second time.
                mblnComplete = True
                RemoveHandler accountactions.OrderUpdate, AddressOf OnOrderUpdate
                RemoveHandler accountactions.OrderRemoved, AddressOf OnOrderRemoved

                Dim oOrderSubmit As OrderSubmit = moConfigs.Host.AccountData.OrderSubmit(moConfigs.OrderSource, OrderSourceMethod.Unknown) ' lock the order source to prevent possible conflicts
                oOrderSubmit.Add(accountactions.ReverseAction)
                ' The submit result is not checked; the task is finished either way.
                oOrderSubmit.Submit()
                If (TaskUpdate IsNot Nothing) Then TaskUpdate.Invoke(Me)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A removed flatten order ends the task without sending the reverse.
    ''' </summary>
    Private Sub OnOrderRemoved(ByVal accountactions As AccountActions)
        If (Not IsDisposed) Then
            mblnComplete = True
            RemoveHandler accountactions.OrderUpdate, AddressOf OnOrderUpdate
            RemoveHandler accountactions.OrderRemoved, AddressOf OnOrderRemoved
            If (TaskUpdate IsNot Nothing) Then TaskUpdate.Invoke(Me)
        End If
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
        If (Not IsDisposed) Then
            If (moAccountActions IsNot Nothing) Then
                moAccountActions.Dispose()
            End If
        End If
    End Sub


End Class
End Namespace
