' Defines two account-wide tasks: one flattens and one reverses every position of an account. Each
' constructor builds per-position child configs with trade confirmation turned off and stores one
' child task per position, keyed by the child's UniqueID. OnRunOnce asks for confirmation at most
' once for the whole account and optionally pulls working orders in each position's market. It
' then runs the children: the flatten task runs them directly, and the reverse task hands them to
' TaskManager to run asynchronously. The reverse task also gates its first run in OnPreRun and
' disposes its children when it is disposed.
Imports DALLEDEX.APIPlus.OrderTemplates
Imports DALLEDEX.APIPlus.OrderTemplates.Templates
Imports System.Windows.Forms

Namespace Automation.Local.Tasks

    Public Class AccountFlattenTask : Inherits TaskBase

        Private moAccount As Account
        Private moTemplate As FlattenAccountTemplate
        ''' <summary>
        ''' Replaced by the constructor argument; the initial empty instance stays only if
        ''' validation throws first.
        ''' </summary>
        Private moConfigs As New AccountFlattenReverseConfigs

        ''' <summary>
        ''' Keys are child UniqueIDs of the form
        ''' "PositionFlatten_&lt;AccountID&gt;_&lt;MarketID&gt;", so two positions in one market
        ''' would share one entry, and the later one would overwrite the earlier.
        ''' </summary>
        Private moTasks As New Dictionary(Of String, TaskBase) '  Has all the flatten position tasks

        Public Sub New(ByVal configs As AccountFlattenReverseConfigs)
            ' Failures, including the Nothing checks, are traced and swallowed, so construction
            ' still yields an object, possibly with no children; TryCreateTask detects that case
            ' through the child count.
            Try
                If configs Is Nothing Then Throw New ApplicationException("AccountFlattenTask::New Error:  Configs can not be nothing.")
                If configs.Account Is Nothing Then Throw New ApplicationException("AccountFlattenTask::New Error:  Account can not be nothing.")
                moConfigs = configs
                ' Produces IDs such as "AccountFlatten_<AccountID>" from the enum name, identical
                ' for every flatten task on the same account.
                msUniqueID = TaskType.AccountFlatten.ToString & "_" & moConfigs.Account.AccountID

                Dim lo As TaskBase = Nothing
                Dim loConfigs As New PositionFlattenReverseConfigs
                For Each lo_position As Position In configs.Account.Positions
                    ' Children get TradeConfirm.None so they never prompt on their own; the
                    ' parent's single prompt covers all positions. A position whose contract is a
                    ' ContractSynthetic is flagged as a spreader contract.
                    If PositionFlattenReverseConfigs.TryCreate(configs.Host, configs.PromptOwner, configs.PromptLocation, TradeConfirm.None, False, lo_position, configs.IsPrimaryUser, TypeOf lo_position.Market.Contract Is ContractSynthetic, configs.OrderSource, False, loConfigs) Then
                        ' A child is stored only when both creation steps succeed; lo is reused
                        ' across iterations and is read only after a successful create.
                        If PositionFlattenTask.TryCreateTask(loConfigs, lo) Then
                            moTasks(lo.UniqueID) = lo
                        End If
                    End If
                Next

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides ReadOnly Property TaskType As TaskType
            Get
                Return TaskType.AccountFlatten
            End Get
        End Property

        Friend Overrides Function GetChildTaskCount() As Integer
            Return moTasks.Count
        End Function

        ''' <summary>
        ''' Returns True only when at least one child task was built. task is assigned before that
        ''' check, so a caller may still receive a task with zero children alongside False.
        ''' </summary>
        Public Shared Function TryCreateTask(ByVal configs As AccountFlattenReverseConfigs, ByRef task As TaskBase) As Boolean
            Dim lbReturn As Boolean
            Try
                task = New AccountFlattenTask(configs)
                If task IsNot Nothing AndAlso task.GetChildTaskCount > 0 Then
                    lbReturn = True
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lbReturn
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return moTasks.Count
            End Get
        End Property

        Friend Overrides Function OnPreRun() As Boolean
            Return True
        End Function

        Friend Overrides Function OnRunOnce() As Boolean
            Dim lbReturn, lbPrompt, lbTradeConfirmed As Boolean
            Dim loOrderSubmit As OrderSubmit = Nothing

            'Initialize
            lbReturn = False
            lbPrompt = False
            lbTradeConfirmed = True

            Dim leTradeConfirm As TradeConfirm = moConfigs.TradeConfirmations
            ' All and One both collapse to One: the account-level task asks once, however many
            ' positions it covers.
            If leTradeConfirm = TradeConfirm.All OrElse leTradeConfirm = TradeConfirm.One Then leTradeConfirm = TradeConfirm.One

            If leTradeConfirm <> TradeConfirm.None Then
                ' With TradeConfirmThenPull the question comes before any orders are pulled, and a
                ' No stops everything. Otherwise pulling happens first, and the question is asked
                ' just before the children run.
                If moConfigs.TradeConfirmThenPull Then
                    lbTradeConfirmed = Dialogs.Confirm(moConfigs.PromptOwner, moConfigs.PromptLocation, moConfigs.Account.ToString, ResourceManager.GetResourceString(Me.GetType, "Flatten Account?"), True, False, False, False, -1, Nothing)
                Else
                    lbPrompt = True
                End If
            End If

            If lbTradeConfirmed Then
                Dim loTemplate As FlattenAccountTemplate = OrderTemplateManager.Instance.SystemTemplates.FlattenAccountTemplate
                Dim lbPullOnFlatten As Boolean = loTemplate.PullOnFlatten
                ' A non-Nothing PullOnTaskOverride wins over the system template's PullOnFlatten
                ' setting.
                If moConfigs.PullOnTaskOverride IsNot Nothing Then lbPullOnFlatten = moConfigs.PullOnTaskOverride.Value

                If lbPullOnFlatten Then
                    ' Working orders are pulled in the market of each account position, before any
                    ' child task runs.
                    For Each lo As Position In moConfigs.Account.Positions
                        moConfigs.Account.PullWorkingOrders(lo.Market)
                    Next
                End If

                Dim lbSend As Boolean
                If lbPrompt Then
                    lbSend = Dialogs.Confirm(moConfigs.PromptOwner, moConfigs.PromptLocation, moConfigs.Account.ToString, ResourceManager.GetResourceString(GetType(TaskBase), "Flatten Account?"), True, False, False, False, -1, Nothing)
                Else
                    lbSend = True
                End If

                If lbSend Then
                    For Each loTask As PositionFlattenTask In moTasks.Values
                        ' Children run synchronously on this thread, each given a time three
                        ' seconds ahead of now; each child's OnRunOnce then builds and submits
                        ' orders for its single position.
                        loTask.RunOnce(HighResolutionDateTime.Now.AddSeconds(3))
                    Next
                End If
                ' True whenever confirmation passed or was not required, even if the user declined
                ' at the later prompt and nothing was sent.
                lbReturn = True

            End If
            Return lbReturn
        End Function

    End Class

    Public Class AccountReverseTask : Inherits TaskBase

        Private moAccount As Account
        Private moTemplate As ReversePositionTemplate
        Private moConfigs As New AccountFlattenReverseConfigs
        Private moTasks As New Dictionary(Of String, TaskBase)
        ''' <summary>
        ''' Remembers that OnPreRun passed once, so later calls return True without repeating the
        ''' checks or showing dialogs.
        ''' </summary>
        Private mblnPreRun As Boolean = False

        Public Sub New(ByVal configs As AccountFlattenReverseConfigs)
            Try
                If configs Is Nothing Then Throw New ApplicationException("AccountReverseTask::New Error:  Configs can not be nothing.")
                If configs.Account Is Nothing Then Throw New ApplicationException("AccountReverseTask::New Error:  Account can not be nothing.")
                moConfigs = configs
                ' IDs of the form "AccountReverse_<AccountID>"; OnPreRun looks this key up in
                ' TaskManager to allow only one reverse per account.
                msUniqueID = TaskType.AccountReverse.ToString & "_" & moConfigs.Account.AccountID

                Dim lo As TaskBase = Nothing
                Dim loConfigs As New PositionFlattenReverseConfigs
                For Each lo_position As Position In configs.Account.Positions
                    ' Same child setup as the flatten task, except that PositionReverseTask
                    ' children are built.
                    If PositionFlattenReverseConfigs.TryCreate(configs.Host, configs.PromptOwner, configs.PromptLocation, TradeConfirm.None, False, lo_position, configs.IsPrimaryUser, TypeOf lo_position.Market.Contract Is ContractSynthetic, configs.OrderSource, False, loConfigs) Then
                        If PositionReverseTask.TryCreateTask(loConfigs, lo) Then
                            moTasks(lo.UniqueID) = lo
                        End If
                    End If
                Next

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Overrides ReadOnly Property TaskType As TaskType
            Get
                Return TaskType.AccountReverse
            End Get
        End Property

        Friend Overrides Function GetChildTaskCount() As Integer
            Return moTasks.Count
        End Function

        ''' <summary>
        ''' Same contract as AccountFlattenTask.TryCreateTask: True only with at least one child,
        ''' and task may be set even when False is returned.
        ''' </summary>
        Public Shared Function TryCreateTask(ByVal configs As AccountFlattenReverseConfigs, ByRef task As TaskBase) As Boolean
            Dim lbReturn As Boolean
            Try
                task = New AccountReverseTask(configs)
                If task IsNot Nothing AndAlso task.GetChildTaskCount > 0 Then
                    lbReturn = True
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lbReturn
        End Function

        Friend Overrides Function OnPreRun() As Boolean
            Dim lbReturn As Boolean = False
            If mblnPreRun Then
                lbReturn = True
            Else
                'exclude these account on more than one reverse account at a time
                Dim loTemplate As ReversePositionTemplate = OrderTemplateManager.Instance.SystemTemplates.ReversePositionTemplate

                ' Checks run in order, and the first one that fails shows its message and leaves
                ' the result False: an existing TaskManager entry under this UniqueID, then a
                ' group account, then the cooldown.
                If TaskManager.Instance.ContainsKey(msUniqueID) Then
                    Dialogs.Confirm(moConfigs.PromptOwner, moConfigs.PromptLocation, ResourceManager.GetResourceString(GetType(TaskBase), "Only one reverse per account allowed at a time."), ResourceManager.GetResourceString(GetType(TaskBase), "Position Reverse Error!"), True, False, True, False, -1, Nothing)
                ElseIf moConfigs.Account.Type = Account.AccountType.Group Then
                    Dialogs.Confirm(moConfigs.PromptOwner, moConfigs.PromptLocation, ResourceManager.GetResourceString(GetType(TaskBase), "Reverse account feature is not supported with group accounts."), ResourceManager.GetResourceString(GetType(TaskBase), "Not Supported!"), True, False, True, False, -1, Nothing)
                ElseIf loTemplate.BlockNextSeconds > 0 AndAlso TaskManager.Instance.GetLastRun(Me.UniqueID).AddSeconds(loTemplate.BlockNextSeconds) > HighResolutionDateTime.Now Then
                    Dialogs.Confirm(moConfigs.PromptOwner, moConfigs.PromptLocation, CStr(loTemplate.BlockNextSeconds) & " " & ResourceManager.GetResourceString(GetType(TaskBase), "seconds must pass between reversals."), ResourceManager.GetResourceString(GetType(TaskBase), "Too Soon!"), True, False, True, False, -1, Nothing)
                Else
                    mblnPreRun = True
                    lbReturn = True
                End If
            End If
            Return lbReturn
        End Function

        Friend Overrides Function OnRunOnce() As Boolean
            Dim lbReturn, lbPrompt, lbTradeConfirmed As Boolean
            Dim loOrderSubmit As OrderSubmit = Nothing

            'Initialize
            lbReturn = False
            lbPrompt = False
            lbTradeConfirmed = True

            Dim leTradeConfirm As TradeConfirm = moConfigs.TradeConfirmations
            ' As in the flatten task, a single prompt covers the whole account.
            If leTradeConfirm = TradeConfirm.All OrElse leTradeConfirm = TradeConfirm.One Then leTradeConfirm = TradeConfirm.One

            If leTradeConfirm <> TradeConfirm.None Then
                If moConfigs.TradeConfirmThenPull Then
                    lbTradeConfirmed = Dialogs.Confirm(moConfigs.PromptOwner, moConfigs.PromptLocation, moConfigs.Account.ToString, ResourceManager.GetResourceString(Me.GetType, "Reverse Account?"), True, False, False, False, -1, Nothing)
                Else
                    lbPrompt = True
                End If
            End If

            If lbTradeConfirmed Then
                Dim loTemplate As ReverseAccountTemplate = OrderTemplateManager.Instance.SystemTemplates.ReverseAccountTemplate
                Dim lbPullOnReverse As Boolean = loTemplate.PullOnReverse
                ' The override beats ReverseAccountTemplate.PullOnReverse; note that the pre-run
                ' cooldown reads ReversePositionTemplate instead.
                If moConfigs.PullOnTaskOverride IsNot Nothing Then lbPullOnReverse = moConfigs.PullOnTaskOverride.Value

                If lbPullOnReverse Then
                    For Each lo As Position In moConfigs.Account.Positions
                        moConfigs.Account.PullWorkingOrders(lo.Market)
                    Next
                End If

                Dim lbSend As Boolean
                If lbPrompt Then
                    lbSend = Dialogs.Confirm(moConfigs.PromptOwner, moConfigs.PromptLocation, moConfigs.Account.ToString, ResourceManager.GetResourceString(GetType(TaskBase), "Reverse Account?"), True, False, False, False, -1, Nothing)
                Else
                    lbSend = True
                End If

                If lbSend Then
                    For Each loTask As PositionReverseTask In moTasks.Values
                        ' Unlike the flatten task, each child is queued on TaskManager to run
                        ' asynchronously with a time three seconds ahead, so this method returns
                        ' before the children finish.
                        TaskManager.Instance.RunOnceAsync(loTask, HighResolutionDateTime.Now.AddSeconds(3))
                    Next
                End If
                lbReturn = True

            End If
            Return lbReturn
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)

            If Not IsDisposed Then
                If moTasks IsNot Nothing Then
                    ' The cast to PositionReverseTask matches what the constructor stores in
                    ' moTasks.
                    For Each lo As PositionReverseTask In moTasks.Values
                        lo.Dispose()
                    Next
                End If
            End If

        End Sub


    End Class

End Namespace
