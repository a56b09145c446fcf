' Flattens one position, either for a single account or for a group account across its members.
' OnRunOnce optionally confirms and optionally pulls working orders in the position's market. It
' then calls TryCreateOrderSubmit to build market orders opposite each net position, submits them,
' and marks the task complete once sending is attempted. The pull setting also shapes the orders:
' when pulling applies to a non-spreader contract, zero-quantity placeholder entries are added
' instead of market orders.
Imports DALLEDEX.APIPlus.OrderTemplates
Imports DALLEDEX.APIPlus.OrderTemplates.Templates


Namespace Automation.Local.Tasks

    Public Class PositionFlattenTask : Inherits TaskBase
        Private moPosition As Position
        Private moTemplate As FlattenPositionTemplate
        Private moConfigs As New PositionFlattenReverseConfigs

        Public Sub New(ByVal configs As PositionFlattenReverseConfigs)
            Try
                If configs Is Nothing Then Throw New ApplicationException("PositionFlattenTask::New Error:  Configs can not be nothing.")
                If configs.Position Is Nothing Then Throw New ApplicationException("PositionFlattenTask::New Error:  Position can not be nothing.")
                moConfigs = configs
                ' IDs of the form "PositionFlatten_<AccountID>_<MarketID>", which the
                ' account-level tasks use as their dictionary key.
                msUniqueID = TaskType.PositionFlatten.ToString & "_" & moConfigs.Position.Account.AccountID & "_" & moConfigs.Position.Market.MarketID
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
                ' Unlike the account tasks, errors are rethrown, so TryCreateTask returns False
                ' and leaves its task argument unchanged.
                Throw
            End Try
        End Sub

        Public Overrides ReadOnly Property TaskType As TaskType
            Get
                Return TaskType.PositionFlatten
            End Get
        End Property

        Public Shared Function TryCreateTask(ByVal configs As PositionFlattenReverseConfigs, ByRef task As TaskBase) As Boolean
            Dim lbReturn As Boolean
            Try
                task = New PositionFlattenTask(configs)
                If task IsNot Nothing Then lbReturn = True

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lbReturn

        End Function

        ''' <summary>
        ''' Returns True and sets ordersubmit only when at least one entry was added; Nothing inputs
        ''' or any exception give False.
        ''' </summary>
        Private Shared Function TryCreateOrderSubmit(ByVal configs As PositionFlattenReverseConfigs, ByVal template As FlattenPositionTemplate, ByRef ordersubmit As OrderSubmit) As Boolean
            Dim lbReturn As Boolean

            Try
                If configs IsNot Nothing AndAlso template IsNot Nothing AndAlso configs.Position IsNot Nothing Then

                    Dim loOrderSubmit As OrderSubmit = configs.Host.AccountData.OrderSubmit(configs.OrderSource, OrderSourceMethod.Implicit_Automation)
                    Dim loPosition As Position
                    Dim lbPullOnFlatten As Boolean
                    ' For a group account, each member's own position in the same market is read
                    ' and gets its own entry under that member's account.
                    If configs.Position.Account.Type = Account.AccountType.Group Then
                        ' need to create an order submit for each account members position
                        Dim loGroup As AccountGroup = CType(configs.Position.Account, AccountGroup)
                        For Each loGroupMember As GroupMember In loGroup.GroupMembers
                            loPosition = loGroupMember.Account.Positions.Item(configs.Position.Market)

                            lbPullOnFlatten = template.PullOnFlatten
                            If configs.PullOnTaskOverride IsNot Nothing Then lbPullOnFlatten = configs.PullOnTaskOverride.Value

                            ' Example: a member with Net = -3 and no pulling gets Buy 3 at market,
                            ' and Net = 4 gets Sell 4. If Net is 0, or pulling applies to a
                            ' non-spreader, the Else branch adds a placeholder, so each member
                            ' contributes exactly one entry.
                            If loPosition.Net <> 0 AndAlso (configs.IsSpreaderContract OrElse Not lbPullOnFlatten) Then
                                If loPosition.Net > 0 Then
                                    loOrderSubmit.Add(loGroupMember.Account, configs.Position.Market, BuySell.Sell, PriceType.Market, TimeType.Day, Math.Abs(loPosition.Net), , , OpenClose.None, , , Nothing, configs.IsPrimaryUser)
                                ElseIf loPosition.Net < 0 Then
                                    loOrderSubmit.Add(loGroupMember.Account, configs.Position.Market, BuySell.Buy, PriceType.Market, TimeType.Day, Math.Abs(loPosition.Net), , , OpenClose.None, , , Nothing, configs.IsPrimaryUser)
                                End If
                                'otherwise create a dummy order
                            Else
                                ' Placeholder entry: Buy, PriceType.None, quantity 0, with True as
                                ' the final argument instead of IsPrimaryUser.
                                loOrderSubmit.Add(loGroupMember.Account, configs.Position.Market, BuySell.Buy, PriceType.None, TimeType.Day, 0, , , OpenClose.None, , , Nothing, True)
                            End If
                        Next


                    Else

                        lbPullOnFlatten = template.PullOnFlatten
                        If configs.PullOnTaskOverride IsNot Nothing Then lbPullOnFlatten = configs.PullOnTaskOverride.Value


                        ' Spreader contracts always get a market order, even when working orders
                        ' were pulled.
                        If configs.IsSpreaderContract OrElse Not lbPullOnFlatten Then
                            ' Net 0 adds nothing here, so Count stays 0 and the method returns
                            ' False.
                            If configs.Position.Net > 0 Then
                                loOrderSubmit.Add(configs.Position.Account, configs.Position.Market, BuySell.Sell, PriceType.Market, TimeType.Day, Math.Abs(configs.Position.Net), , , OpenClose.None, , , Nothing, configs.IsPrimaryUser)
                            ElseIf configs.Position.Net < 0 Then
                                loOrderSubmit.Add(configs.Position.Account, configs.Position.Market, BuySell.Buy, PriceType.Market, TimeType.Day, Math.Abs(configs.Position.Net), , , OpenClose.None, , , Nothing, configs.IsPrimaryUser)
                            End If
                        Else
                            ' Unlike the group branch, a flat single-account position gets no
                            ' placeholder.
                            If configs.Position.Net <> 0 Then
                                loOrderSubmit.Add(configs.Position.Account, configs.Position.Market, BuySell.Buy, PriceType.None, TimeType.Day, 0, , , OpenClose.None, , , Nothing, True)
                            End If
                        End If

                    End If
                    If loOrderSubmit.Count > 0 Then
                        lbReturn = True
                        ordersubmit = loOrderSubmit
                    End If
                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lbReturn
        End Function

        Friend Overrides Function OnPreRun() As Boolean
            Return True
        End Function

        Friend Overrides Function OnRunOnce() As Boolean
            Dim lbReturn As Boolean = False
            Try
                Dim loTemplate As FlattenPositionTemplate = OrderTemplateManager.Instance.SystemTemplates.FlattenPositionTemplate
                Dim loOrderSubmit As OrderSubmit = Nothing
                Dim lbPrompt As Boolean = False
                Dim lbPullOnFlatten As Boolean
                Dim lbTradeConfirmed As Boolean = True

                ' Any setting other than None prompts exactly once for this position.
                If moConfigs.TradeConfirmations <> TradeConfirm.None Then
                    If moConfigs.TradeConfirmThenPull Then
                        lbTradeConfirmed = Dialogs.Confirm(moConfigs.PromptOwner, moConfigs.PromptLocation, moConfigs.Position.Market.Display.Description(True), ResourceManager.GetResourceString(Me.GetType, "Flatten Account Position?"), True, False, False, False, -1, Nothing)

                    Else
                        lbPrompt = True
                    End If
                End If

                If lbTradeConfirmed Then

                    ' The override replaces the template's PullOnFlatten; TryCreateOrderSubmit
                    ' reapplies the same rule, so the pull and the choice of orders agree.
                    lbPullOnFlatten = loTemplate.PullOnFlatten
                    If moConfigs.PullOnTaskOverride IsNot Nothing Then lbPullOnFlatten = moConfigs.PullOnTaskOverride.Value
                    If lbPullOnFlatten Then
                        '  need to pull for children as well
                        If moConfigs.Position.Account.Type = Account.AccountType.Group Then
                            Dim loGroup As AccountGroup = CType(moConfigs.Position.Account, AccountGroup)
                            For Each loGroupMember As GroupMember In loGroup.GroupMembers
                                loGroupMember.Account.PullWorkingOrders(moConfigs.Position.Market)
                            Next
                        Else
                            moConfigs.Position.Account.PullWorkingOrders(moConfigs.Position.Market)

                        End If

                    End If
                    ' When no entry is built, nothing is sent, mblnComplete stays unset and False
                    ' is returned.
                    If TryCreateOrderSubmit(moConfigs, loTemplate, loOrderSubmit) Then
                        Dim lbSend As Boolean
                        If lbPrompt Then
                            lbSend = Dialogs.Confirm(moConfigs.PromptOwner, moConfigs.PromptLocation, moConfigs.Position.Market.Display.Description(True), ResourceManager.GetResourceString(Me.GetType, "Flatten Account Position?"), True, False, False, False, -1, Nothing)
                        Else
                            lbSend = True
                        End If
                        If lbSend Then
                            ' Only OrderSendResult.Submitted yields True, but the task is marked
                            ' complete as soon as sending is attempted, whatever the result.
                            If loOrderSubmit.Submit = OrderSendResult.Submitted Then
                                lbReturn = True
                            End If
                            Me.mblnComplete = True
                        End If
                    End If
                End If

            Catch ex As Exception
                ' Exceptions are written to Trace and the method returns False.
                Trace.WriteLine("PositionFlattenTask::OnRunOnce Error: " & ex.ToString)
            End Try
            Return lbReturn
        End Function

    End Class

End Namespace
