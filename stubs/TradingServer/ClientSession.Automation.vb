' Stand-in trading server: market alerts (the server-side automation tasks the front-end submits).
' A submitted market alert runs against its market's book; when the watched price meets the target,
' the task turns Active (the front-end flashes it) until the user dismisses or stops it.

Imports Newtonsoft.Json.Linq

Partial Public Class ClientSession

    ' MsgAutomationUpdate.State carries 013's AutomationTaskState (Running, Active, Paused, Finished) as an integer.
    Public Const TaskRunning As Integer = 0
    Public Const TaskActive As Integer = 1
    Public Const TaskPaused As Integer = 2
    Public Const TaskFinished As Integer = 3

    Private Class AlertWatch
        Public ID As String
        Public MarketID As String
        Public AlertOn As String
        Public Comparison As String
        Public Target As Decimal
        Public Last As Decimal?
        Public State As Integer = TaskRunning
    End Class
    Private ReadOnly moAlerts As New Dictionary(Of String, AlertWatch)

    Private Sub ProcessAutomationSubmission(poMsg As MsgAutomationSubmission)
        Dim oConfig = TryCast(JObject.Parse(poMsg.AutomationTaskJSON)("MarketAlertConfig"), JObject)
        If oConfig Is Nothing OrElse oConfig("TargetPrice") Is Nothing Then
            SendAutomationUpdate(New AlertWatch With {.ID = poMsg.AutomationID, .State = TaskFinished}, AutomationChange.Failed, "Only market price alerts are watched here")
            Return
        End If
        Dim oAlert As New AlertWatch With {.ID = poMsg.AutomationID, .MarketID = CStr(oConfig("MarketID")), .AlertOn = CStr(oConfig("AlertOn")),
            .Comparison = If(CStr(oConfig("PriceComparison")), "Hits"), .Target = CDec(oConfig("TargetPrice")("DecimalValue"))}
        moAlerts(oAlert.ID) = oAlert
        SendAutomationUpdate(oAlert, AutomationChange.Started, "Running")
    End Sub

    Private Sub ProcessAutomationControl(poMsg As MsgAutomationControl)
        Dim oAlert As AlertWatch = Nothing
        If Not moAlerts.TryGetValue(poMsg.AutomationID, oAlert) Then Return
        Select Case poMsg.Control
            Case AutomationControl.Pause : oAlert.State = TaskPaused : SendAutomationUpdate(oAlert, AutomationChange.Paused, "Paused")
            Case AutomationControl.Run : oAlert.State = TaskRunning : SendAutomationUpdate(oAlert, AutomationChange.Started, "Running")
            Case AutomationControl.Stop, AutomationControl.Dismiss
                oAlert.State = TaskFinished
                moAlerts.Remove(oAlert.ID)
                SendAutomationUpdate(oAlert, If(poMsg.Control = AutomationControl.Stop, AutomationChange.Stopped, AutomationChange.Finished), If(poMsg.Control = AutomationControl.Stop, "Stopped", "Dismissed"))
        End Select
    End Sub

    ''' <summary>Checks the running alerts of a market against its book after a move. Called under the server's lock.</summary>
    Private Sub CheckAlerts(poBook As MarketBook)
        For Each oAlert In moAlerts.Values.Where(Function(a) a.State = TaskRunning AndAlso a.MarketID = poBook.Market.MarketID).ToList
            Dim dValue As Decimal? = If(oAlert.AlertOn = "BestBidPrice", poBook.BestBid, If(oAlert.AlertOn = "BestOfferPrice", poBook.BestOffer, If(oAlert.AlertOn = "LastTradePrice", poBook.LastTradePrice, Nothing)))
            If Not dValue.HasValue Then Continue For
            Dim dPrev As Decimal = If(oAlert.Last, dValue.Value)
            Dim dNow As Decimal = dValue.Value, dTarget As Decimal = oAlert.Target
            Dim bHit As Boolean
            Select Case oAlert.Comparison
                Case "RisesAbove" : bHit = dNow > dTarget
                Case "FallsBelow" : bHit = dNow < dTarget
                Case "HitsFromBelow" : bHit = oAlert.Last.HasValue AndAlso dPrev < dTarget AndAlso dNow >= dTarget
                Case "HitsFromAbove" : bHit = oAlert.Last.HasValue AndAlso dPrev > dTarget AndAlso dNow <= dTarget
                Case "Crosses" : bHit = oAlert.Last.HasValue AndAlso Math.Sign(dPrev - dTarget) <> Math.Sign(dNow - dTarget)
                Case "ChangesFrom" : bHit = oAlert.Last.HasValue AndAlso dPrev = dTarget AndAlso dNow <> dTarget
                Case Else : bHit = dNow = dTarget
            End Select
            oAlert.Last = dNow
            If bHit Then
                oAlert.State = TaskActive
                SendAutomationUpdate(oAlert, AutomationChange.Triggered, "Triggered at " & dNow.ToString(Globalization.CultureInfo.InvariantCulture))
            End If
        Next
    End Sub

    Private Sub SendAutomationUpdate(poAlert As AlertWatch, penChange As AutomationChange, psDetail As String)
        Send(New MsgAutomationUpdate With {.AutomationID = poAlert.ID, .UserID = moUser.UserID, .MarketID = poAlert.MarketID, .State = poAlert.State,
             .Change = penChange, .StatusDetail = psDetail, .Time = Date.UtcNow, .SubmitTime = Date.UtcNow})
    End Sub

End Class
