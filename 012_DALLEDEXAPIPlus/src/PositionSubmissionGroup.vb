''' <summary>
''' Process for handling group submissions
''' </summary>
Public Class PositionSubmissionGroup
    Inherits PositionSubmission

    ''' <summary>
    ''' RFQ actions already handed to a group member. Once an action is added, later members skip
    ''' it, so an RFQ goes only to the first eligible member in iteration order. The list belongs to
    ''' this instance and is never cleared, so it also carries over to later Submit calls.
    ''' </summary>
    Private moRFQs As New List(Of OrderSubmitAction)

    Friend Sub New(ByVal poHost As Host, ByVal poPosition As Position)
        MyBase.New(poHost, poPosition)
    End Sub

    ''' <summary>
    ''' Fans every queued action out to each group member through that member's own submission.
    ''' Success is returned if at least one member submission succeeded; otherwise NoChanges is
    ''' returned, even when some members failed. If the first action is a sell and the group has
    ''' SellReverse set, members run last to first. For example, with 3 members a sell goes to
    ''' indices 2, 1, 0 and a buy goes to 0, 1, 2.
    ''' </summary>
    Public Overrides Function Submit() As OrderSendResult

        If Host.Settings.SubmissionRevisionDisabled Then
            Trace.WriteLine(String.Format("PositionSubmissionGroup::Submit Error: Settings.SubmissionRevisionDisabled = True"), "Error")
            Return OrderSendResult.NotAllowedByAPI
        End If

        If Me.Count = 0 Then Return OrderSendResult.NoChanges

        ' CType throws InvalidCastException if the position's account is not an AccountGroup.
        Dim loGroup As AccountGroup = CType(Position.Account, AccountGroup)
        ' Computed once for the whole group; it decides which filter rule SubmitGroupMember
        ' applies.
        Dim lbHasContractFilters As Boolean = loGroup.HasContractFiltersFor(Position.Market)

        Dim loRes As OrderSendResult = OrderSendResult.NoChanges

        ' Only the side of the first action decides the order, even when later actions differ.
        If Me(0).BuySell = BuySell.Sell AndAlso loGroup.SellReverse Then
            For liIndex As Integer = loGroup.GroupMembers.Count - 1 To 0 Step -1
                If SubmitGroupMember(loGroup, liIndex, lbHasContractFilters) = OrderSendResult.Success Then
                    loRes = OrderSendResult.Success
                End If
            Next
        Else
            For liIndex As Integer = 0 To loGroup.GroupMembers.Count - 1
                If SubmitGroupMember(loGroup, liIndex, lbHasContractFilters) = OrderSendResult.Success Then
                    loRes = OrderSendResult.Success
                End If
            Next
        End If

        Return loRes

    End Function

    ''' <summary>
    ''' Copies the group's actions onto one member's position submission, scaled by the member's
    ''' volume, and submits them. Members excluded by contract filters, member type or RFQ
    ''' de-duplication add nothing. If nothing is added, the result is NoChanges.
    ''' </summary>
    Private Function SubmitGroupMember(ByVal poGroup As AccountGroup, ByVal piGroupIndex As Integer, pbHasContractFilters As Boolean) As OrderSendResult

        If Host.Settings.SubmissionRevisionDisabled Then
            Trace.WriteLine(String.Format("PositionSubmissionGroup::Revise Error: Settings.SubmissionRevisionDisabled = True"), "Error")
            Return OrderSendResult.NotAllowedByAPI
        End If

        Dim loGroupMember As GroupMember = poGroup.GroupMembers(piGroupIndex)
        Dim loPosition As Position = loGroupMember.Account.Positions(Position.Market)

        ' If the group has filters for this market, only members whose filter includes it take
        ' part. Otherwise only catch-all members, those with no contracts listed, take part.
        If pbHasContractFilters Then
            If Not loGroupMember.Contracts.IsInFilter(Position.Market) Then
                Trace.TraceInformation("ProcessSubmissionGroup::SubmitGroupMember [{0}] Member [{1}] Market [{2}] not in filter.", poGroup.AccountNumber, loGroupMember.Account.AccountNumber, Position.Market.MarketID)
                Return OrderSendResult.NoChanges
            End If
        Else
            If loGroupMember.Contracts.Count > 0 Then
                Trace.TraceInformation("ProcessSubmissionGroup::SubmitGroupMember [{0}] Member [{1}] is not catch-all for Market [{2}]", poGroup.AccountNumber, loGroupMember.Account.AccountNumber, Position.Market.MarketID)
                Return OrderSendResult.NoChanges
            End If
        End If

        Dim loSubm As PositionSubmission = loPosition.Submission

        ' The member submission takes the group's link and source settings, so its orders are
        ' linked and attributed like the group request.
        loSubm.OrderLink = OrderLink
        loSubm.OrderSource = OrderSource
        loSubm.OrderSourceMethod = OrderSourceMethod

        For Each loNewAction As OrderSubmitAction In Me

            Dim lbAct As Boolean = True

            ' ElectronicOnly members take every price type except pit, and PitOnly members take
            ' only pit. Any other member type takes everything.
            Select Case loGroupMember.MemberType
                Case AccountGroup.MemberType.ElectronicOnly
                    lbAct = (loNewAction.PriceType <> PriceType.PitPriceType)
                Case AccountGroup.MemberType.PitOnly
                    lbAct = (loNewAction.PriceType = PriceType.PitPriceType)
            End Select

            If lbAct AndAlso loNewAction.PriceType = PriceType.RFQ Then
                If moRFQs.Contains(loNewAction) Then
                    lbAct = False
                Else
                    moRFQs.Add(loNewAction)
                End If
            End If

            If lbAct Then

                Trace.TraceInformation("ProcessSubmissionGroup::SubmitGroupMember [{0}] Member [{1}] Market [{2}] Submitting PriceType [{3}] for member type [{4}]", poGroup.AccountNumber, loGroupMember.Account.AccountNumber, Position.Market.MarketID, loNewAction.PriceType, loGroupMember.MemberType)

                Dim loSubmSide As New OrderSubmitAction(Host, loPosition.Account, loPosition.Market)

                loSubmSide.BuySell = loNewAction.BuySell
                loSubmSide.PriceType = loNewAction.PriceType
                loSubmSide.TimeType = loNewAction.TimeType
                loSubmSide.LimitPrice = loNewAction.LimitPrice
                loSubmSide.StopPrice = loNewAction.StopPrice
                loSubmSide.OpenClose = loNewAction.OpenClose
                loSubmSide.TrailPrice = loNewAction.TrailPrice
                loSubmSide.Activation = loNewAction.Activation
                loSubmSide.MaxShow = loNewAction.MaxShow
                loSubmSide.MaxVolume = loNewAction.MaxVolume
                ' Group volume is multiplied per member. For example, an action of 2 for a member
                ' with volume 3 sends 6.
                loSubmSide.Volume = loNewAction.Volume * loGroupMember.Volume

                ' For the second of three members this gives "<group account>: Act 2 of 3". A
                ' non-empty action tag is appended after a further ": ".
                loSubmSide.Tag = String.Format("{0}: Act {1} of {2}", poGroup.AccountNumber, piGroupIndex + 1, poGroup.GroupMembers.Count)

                If loNewAction.Tag <> "" Then loSubmSide.Tag &= ": " & loNewAction.Tag

                loSubm.Add(loSubmSide)

            Else

                Trace.TraceInformation("ProcessSubmissionGroup::SubmitGroupMember [{0}] Member [{1}] Market [{2}] PriceType [{3}] does not match member type [{4}]", poGroup.AccountNumber, loGroupMember.Account.AccountNumber, Position.Market.MarketID, loNewAction.PriceType, loGroupMember.MemberType)

            End If

        Next

        Dim loRes As OrderSendResult = OrderSendResult.NoChanges
        ' Orders the member submission reports as submitted are also collected into this group
        ' submission's own list.
        If loSubm.Count > 0 Then
            loRes = loSubm.Submit()
            moSubmittedOrders.AddRange(loSubm.SubmittedOrders)
        End If

        Return loRes

    End Function
End Class
