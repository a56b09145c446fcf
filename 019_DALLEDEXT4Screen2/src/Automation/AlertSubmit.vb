' Turns a market-alert request into a submitted automation task. The constructor does all
' preparation at once: it builds a readable description onto the request's config, adds a
' "TargetPrice is Required" error for each price-based alert that has no target price, and wraps
' the config in a task definition with a fresh ID. A caller can read NeedsPrompt or
' ValidationErrors right after construction and then call Submit. Submit uses the same Host and
' definition to register the task locally and send it.
Imports DALLEDEX.Messages
Imports DALLEDEX.APIPlus
Imports DALLEDEX.APIPlus.Automation
Imports DALLEDEX.Automation
Imports DALLEDEX.Automation.TaskDef

Namespace Automation

Public Class AlertSubmit


    Private ReadOnly Args As Object
    Private AlertDefinition As AutomationTaskDef

    Friend Sub New(ByVal poArgs As SubmitMarketAlertEventArgs, ByVal poHost As APIPlus.Host)

        ' Sets the backing field of the read-only auto property Host, which Submit later uses for
        ' the user ID, the remote time, task registration and sending.
        _Host = poHost

        Args = poArgs

        CreateAlertTask(poArgs)
    End Sub

    Public Event AlertSubmitted(ByVal poAlertSubmit As AlertSubmit)

    ''' <summary>
    ''' Filled only while the constructor runs, and never cleared. Each failed check adds one
    ''' message, and an empty list means NeedsPrompt is False.
    ''' </summary>
    Public ReadOnly Property ValidationErrors As New List(Of String)
    Public ReadOnly Property Host As Host

    Private Sub CreateAlertTask(ByVal poArgs As SubmitMarketAlertEventArgs)


        '-- Create Description

        Dim loSB As New Text.StringBuilder
        ' The description always starts with the market's display text and ": ". Only the branches
        ' below add the condition text after it.
        loSB.Append(poArgs.Market.Display.Description(True))
        loSB.Append(": ")

        ' Defaults to "--" so the description can still be built when TargetPrice is Nothing. For
        ' example, a missing price with HitsFromAbove gives "... Hits -- from Above", and the
        ' validation below then flags the missing price.
        Dim endBullet = "--"

        If poArgs.Config.TargetPrice IsNot Nothing Then
            endBullet = Price.ToDisplay(poArgs.Market, poArgs.Config.TargetPrice)
        End If

        ' Any AlertOn value not listed here adds nothing, so the description stays as just the
        ' market text and ": ".
        Select Case poArgs.Config.AlertOn
            Case DALLEDEX.Automation.Alerts.MarketAlertConfig.MarketValue.LastTradePrice,
                 DALLEDEX.Automation.Alerts.MarketAlertConfig.MarketValue.BestBidPrice,
                 DALLEDEX.Automation.Alerts.MarketAlertConfig.MarketValue.BestOfferPrice,
                 DALLEDEX.Automation.Alerts.MarketAlertConfig.MarketValue.SettlementPrice

                loSB.Append(T4Grid.Configuration.ConfigUtil.GetEnumValueDescription(poArgs.Config.AlertOn, Nothing))
                loSB.Append(" ")

                ' Only the two "Hits ... from" comparisons have fixed wording. Every other
                ' comparison uses its enum description followed by the price.
                Select Case poArgs.Config.PriceComparison
                    Case DALLEDEX.Automation.Alerts.MarketAlertConfig.PriceCompare.HitsFromAbove
                        loSB.Append($"Hits {endBullet} from Above")
                    Case DALLEDEX.Automation.Alerts.MarketAlertConfig.PriceCompare.HitsFromBelow
                        loSB.Append($"Hits {endBullet} from Below")
                    Case Else
                        loSB.Append($"{T4Grid.Configuration.ConfigUtil.GetEnumValueDescription(poArgs.Config.PriceComparison, Nothing)} {endBullet}")
                End Select

            Case DALLEDEX.Automation.Alerts.MarketAlertConfig.MarketValue.HighPrice
                ' Changes needs no price and gives fixed text. Reaches includes the target price.
                ' Any other HighLowComparison value adds nothing after the market prefix.
                Select Case poArgs.Config.HighLowComparison
                    Case DALLEDEX.Automation.Alerts.MarketAlertConfig.HighLowCompare.Changes
                        loSB.Append("Hits a New High Price")
                    Case DALLEDEX.Automation.Alerts.MarketAlertConfig.HighLowCompare.Reaches
                        loSB.Append($"Reaches a High of {endBullet}")
                End Select

            Case DALLEDEX.Automation.Alerts.MarketAlertConfig.MarketValue.LowPrice
                Select Case poArgs.Config.HighLowComparison
                    Case DALLEDEX.Automation.Alerts.MarketAlertConfig.HighLowCompare.Changes
                        loSB.Append("Hits a New Low Price")
                    Case DALLEDEX.Automation.Alerts.MarketAlertConfig.HighLowCompare.Reaches
                        loSB.Append($"Reaches a Low of {endBullet}")
                End Select

            ' Volume alerts show TargetVolume directly instead of the formatted price.
            Case DALLEDEX.Automation.Alerts.MarketAlertConfig.MarketValue.OfferVolume,
                 DALLEDEX.Automation.Alerts.MarketAlertConfig.MarketValue.BidVolume
                loSB.Append(T4Grid.Configuration.ConfigUtil.GetEnumValueDescription(poArgs.Config.AlertOn, Nothing))
                loSB.Append($" {T4Grid.Configuration.ConfigUtil.GetEnumValueDescription(poArgs.Config.BidOfferVolumeComparison, Nothing)} {poArgs.Config.TargetVolume}")

            ' Both Select blocks below run one after the other. The first adds a price condition
            ' from TradedVolumePriceComparison, and the second adds a volume condition from
            ' TradedVolumeComparison, so either one, both or neither may add text.
            Case DALLEDEX.Automation.Alerts.MarketAlertConfig.MarketValue.TradedVolume
                Select Case poArgs.Config.TradedVolumePriceComparison
                    Case DALLEDEX.Automation.Alerts.MarketAlertConfig.TradedVolumePriceCompare.AtPrice
                        loSB.Append(T4Grid.Configuration.ConfigUtil.GetEnumValueDescription(poArgs.Config.AlertOn, Nothing))
                        loSB.Append($" @{endBullet}")
                    Case DALLEDEX.Automation.Alerts.MarketAlertConfig.TradedVolumePriceCompare.AtOrAbovePrice
                        loSB.Append(T4Grid.Configuration.ConfigUtil.GetEnumValueDescription(poArgs.Config.AlertOn, Nothing))
                        loSB.Append($" >={endBullet}")
                    Case DALLEDEX.Automation.Alerts.MarketAlertConfig.TradedVolumePriceCompare.AtOrBelowPrice
                        loSB.Append(T4Grid.Configuration.ConfigUtil.GetEnumValueDescription(poArgs.Config.AlertOn, Nothing))
                        loSB.Append($" <={endBullet}")
                End Select

                Select Case poArgs.Config.TradedVolumeComparison
                    Case DALLEDEX.Automation.Alerts.MarketAlertConfig.TradedVolumeCompare.AccumulatesWithin
                        loSB.Append(T4Grid.Configuration.ConfigUtil.GetEnumValueDescription(poArgs.Config.AlertOn, Nothing))
                        loSB.Append($" Accumulates {poArgs.Config.TargetVolume} Within {poArgs.Config.TargetTimeSpan}")
                    Case DALLEDEX.Automation.Alerts.MarketAlertConfig.TradedVolumeCompare.Reaches
                        loSB.Append(T4Grid.Configuration.ConfigUtil.GetEnumValueDescription(poArgs.Config.AlertOn, Nothing))
                        loSB.Append($" Reaches {poArgs.Config.TargetVolume}")
                End Select


            Case DALLEDEX.Automation.Alerts.MarketAlertConfig.MarketValue.TotalTradedVolume

                Select Case poArgs.Config.TotalTradedVolumeComparison
                    Case DALLEDEX.Automation.Alerts.MarketAlertConfig.TotalTradedVolumeCompare.AccumulatesWithin
                        loSB.Append(T4Grid.Configuration.ConfigUtil.GetEnumValueDescription(poArgs.Config.AlertOn, Nothing))
                        loSB.Append($" Accumulates {poArgs.Config.TargetVolume} Within {poArgs.Config.TargetTimeSpan}")
                    Case DALLEDEX.Automation.Alerts.MarketAlertConfig.TotalTradedVolumeCompare.RisesAbove
                        loSB.Append(T4Grid.Configuration.ConfigUtil.GetEnumValueDescription(poArgs.Config.AlertOn, Nothing))
                        loSB.Append($" Rises Above {poArgs.Config.TargetVolume}")
                End Select


        End Select

        ' Written back onto the caller's config before AlertDefinition is built, so the definition
        ' is created with a config that already holds the description.
        poArgs.Config.Description = loSB.ToString

        '-- Validate

        Select Case poArgs.Config.AlertOn
            ' Price alerts always need a target price, whatever comparison is chosen.
            Case DALLEDEX.Automation.Alerts.MarketAlertConfig.MarketValue.LastTradePrice,
                 DALLEDEX.Automation.Alerts.MarketAlertConfig.MarketValue.BestBidPrice,
                 DALLEDEX.Automation.Alerts.MarketAlertConfig.MarketValue.BestOfferPrice,
                 DALLEDEX.Automation.Alerts.MarketAlertConfig.MarketValue.SettlementPrice

                If poArgs.Config.TargetPrice Is Nothing Then
                    ValidationErrors.Add("TargetPrice is Required")
                End If

            ' High and Low alerts need a price only for Reaches. Changes passes with no price.
            Case DALLEDEX.Automation.Alerts.MarketAlertConfig.MarketValue.HighPrice, DALLEDEX.Automation.Alerts.MarketAlertConfig.MarketValue.LowPrice
                Select Case poArgs.Config.HighLowComparison
                    Case DALLEDEX.Automation.Alerts.MarketAlertConfig.HighLowCompare.Reaches
                        If poArgs.Config.TargetPrice Is Nothing Then
                            ValidationErrors.Add("TargetPrice is Required")
                        End If

                End Select
            ' Traded-volume alerts need a price for every comparison. OfferVolume, BidVolume and
            ' TotalTradedVolume alerts are never checked here.
            Case DALLEDEX.Automation.Alerts.MarketAlertConfig.MarketValue.TradedVolume
                If poArgs.Config.TargetPrice Is Nothing Then
                    ValidationErrors.Add("TargetPrice is Required")
                End If
        End Select

        ' Built even when ValidationErrors is not empty. The task ID is a new GUID in upper case,
        ' so each AlertSubmit instance gets its own ID, which Submit reuses in both messages.
        AlertDefinition = New AutomationTaskDef(Guid.NewGuid.ToString.ToUpper, AutomationTaskType.Market) With {.AlertDetailConfig = poArgs.AlertConfig, .MarketAlertConfig = poArgs.Config}


    End Sub

    Public ReadOnly Property NeedsPrompt As Boolean
        Get
            ' True once any validation check has failed, which tells the caller to prompt before
            ' submitting.
            Return ValidationErrors.Count > 0
        End Get
    End Property

    Public Function Validate() As Boolean

    End Function

    ''' <summary>
    ''' Builds a submission message that carries the serialized definition, plus a matching initial
    ''' update message. It registers a local AlertTask with the host and then sends only the
    ''' submission message.
    ''' </summary>
    Public Function Submit() As OrderSendResult

        Try

            '-- Create Automation

            Dim loSubmitAlertMessage = New Messages.MsgAutomationSubmission() With {.UserID = Host.UserData.UserID,
                                                     .AutomationID = AlertDefinition.TaskID,
                                                     .Time = Host.RemoteTime,
                                                     .AutomationTaskJSON = AlertDefinition.ToJson}

            ' Uses the same time as the submission message, so both carry one timestamp instead of
            ' reading RemoteTime twice. SequenceOrder 0, Change None and the "Submitted" status
            ' describe the task's starting state.
            Dim loAutoUpdateMessage = New Messages.MsgAutomationUpdate With {.AutomationID = AlertDefinition.TaskID,
                                                                             .UserID = Host.UserData.UserID,
                                                                             .Time = loSubmitAlertMessage.Time,
                                                                             .SequenceOrder = 0,
                                                                             .Change = Messages.AutomationChange.None,
                                                                             .StatusDetail = "Submitted"}

            ' The local task is built from the definition, the initial update and the shared
            ' submission time.
            Dim loAutomation = New APIPlus.Automation.AlertTask(AlertDefinition, loAutoUpdateMessage, loSubmitAlertMessage.Time)

            ' The task is added to the host before the message is sent.
            Host.AddNewAutomationTask(loAutomation)

            Host.SendMessage(loSubmitAlertMessage, False)

            Tracing.InfoTrace("AlertSubmit.Submit(), Submitted alert to the UH. {0}", AlertDefinition.ToPrettyJson)

            ' Accepted is returned as soon as registration and SendMessage return without
            ' throwing.
            Return OrderSendResult.Accepted

        Catch ex As Exception

            ' Any exception, whether from building the messages, registering the task or sending,
            ' is logged with the definition's JSON and the error text, and the method then falls
            ' through to return Failed.
            Tracing.ErrorTrace("AlertSubmit.Submit(), Def: {0}, Error: {1}", AlertDefinition.ToPrettyJson, ex.Message)

        End Try

        Return OrderSendResult.Failed


    End Function

End Class
End Namespace
