''' <summary>
''' Process for handling single account submissions
''' </summary>
Public Class PositionSubmissionReal
    Inherits PositionSubmission

    ''' <summary>
    ''' Messages hold at most this many orders; longer requests are split across several messages.
    ''' </summary>
    Private Const mciMaxBatchOrders As Integer = 16  'Max orders per submission message

    Friend Sub New(ByVal poHost As Host, ByVal poPosition As Position)
        MyBase.New(poHost, poPosition)
    End Sub

    ''' <summary>
    ''' Turns each queued action into a new OrderReal, packs them into messages of up to 16 orders,
    ''' and registers all orders with the host before sending any message. Any exception is traced
    ''' and returns ServerError instead of propagating. Orders already added to moSubmittedOrders
    ''' before a failure stay there.
    ''' </summary>
    Public Overrides Function Submit() As OrderSendResult

        If Host.Settings.SubmissionRevisionDisabled Then
            Trace.WriteLine(String.Format("OrderSubmit::Submit Error: Settings.SubmissionRevisionDisabled = True"), "Error")
            Return OrderSendResult.NotAllowedByAPI
        End If

        Try
            ' Each message gets its own OrdersLinked Guid, so linked orders must fit in one
            ' message. For example, 17 actions with a link throw here, and the Catch turns that
            ' into ServerError.
            If OrderLink <> OrderLink.None AndAlso Me.Count > mciMaxBatchOrders Then
                Throw New Exception("ProcessSubmissionReal::Submit Batch size cannot be > " & mciMaxBatchOrders & " if OrderLink <> None")
            End If

            Dim loOrders As New OrderList.UpdateList(Position.Account, Position.Market)

            Dim loPackets As New ArrayList
            Dim loCurrentPacket As DALLEDEX.Messages.MsgOrderSubmission2 = Nothing

            For liIndex As Integer = 0 To Me.Count - 1

                Dim loAction As OrderSubmitAction = Me(liIndex)

                ' Starts a new message once the current one is full. For example, 40 actions are
                ' sent as messages of 16, 16 and 8.
                If loCurrentPacket IsNot Nothing AndAlso loCurrentPacket.Count >= mciMaxBatchOrders Then
                    loCurrentPacket = Nothing
                End If

                If loCurrentPacket Is Nothing Then
                    loCurrentPacket = New DALLEDEX.Messages.MsgOrderSubmission2
                    loCurrentPacket.AccountID = Me.Position.Account.AccountID
                    loCurrentPacket.MarketID = Me.Position.Market.MarketID
                    loCurrentPacket.ExchangeID = Me.Position.Market.Exchange.ExchangeID
                    loCurrentPacket.Time = HighResolutionDateTime.Now
                    loCurrentPacket.OrderLink = Me.OrderLink
                    loCurrentPacket.OrdersLinked = Guid.NewGuid.ToString
                    loCurrentPacket.OrderSource = Me.OrderSource
                    loCurrentPacket.OrderSourceMethod = Me.OrderSourceMethod
                    loCurrentPacket.AppType = AppType
                    loCurrentPacket.ATSRegulatoryID = ATSRegulatoryID
                    loCurrentPacket.HasDecimalPrices = True
                    loPackets.Add(loCurrentPacket)
                End If

                Dim loNew As New OrderReal(Host, Position.Account, Position.Market, Nothing)
                loNew.CreateSubmit(loAction, OrderSource, OrderSourceMethod, AppType, ATSRegulatoryID)
                loOrders.Add(loNew)
                moSubmittedOrders.Add(loNew)

                Select Case Me.OrderLink

                    ' Cancel To Close is a range over the enum's numeric values. In a linked
                    ' request the first order activates on stop if its own activation is IfTouched
                    ' or Contingent, and none otherwise; every later order is IfTouched.
                    Case OrderLink.Group, OrderLink.Link, OrderLink.Cancel To OrderLink.Close

                        Dim loActivateType As ActivationType
                        If liIndex > 0 Then
                            loActivateType = ActivationType.IfTouched
                        Else
                            If loAction.Activation.Type = ActivationType.IfTouched OrElse _
                                loAction.Activation.Type = ActivationType.Contingent Then
                                loActivateType = ActivationType.StopActivate
                            Else
                                loActivateType = ActivationType.None
                            End If
                        End If
                        loNew.AddSubmissionOrder(loCurrentPacket, loActivateType)

                    Case Else

                        loNew.AddSubmissionOrder(loCurrentPacket, ActivationType.None)

                End Select

            Next

            ' Orders are handed to the host first; only after that loop are any messages sent.
            Host.AddNewOrders(Position.Account.AccountID, Position.Market.MarketID, loOrders)

            For Each loPacket As DALLEDEX.Messages.MsgOrderSubmission2 In loPackets
                If loPacket.Count > 0 Then
                    If goSwitchTrace.TraceVerbose Then Trace.WriteLine("PositionSubmissionReal::Submit Submitting orders: " & loPacket.ToXML, "T4APIPlus")
                    Host.SendMessage(loPacket, False)
                End If
            Next

            Return OrderSendResult.Success

        Catch loEx As Exception
            Trace.WriteLine("PositionSubmissionReal::Submit Error: " & loEx.ToString, "Error")
            Return OrderSendResult.ServerError
        End Try

    End Function

End Class
