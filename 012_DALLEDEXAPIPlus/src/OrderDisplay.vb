''' <summary>
''' Contains helper properties that are useful for displaying Order properties on a UI.
''' </summary>
Public Class OrderDisplay
    ''' <summary>
    ''' Stored by the constructor; no property in this class reads it.
    ''' </summary>
    Private moHost As Host
    ''' <summary>
    ''' Source of every value below, so each getter throws if the constructor was given Nothing.
    ''' </summary>
    Private moOrder As Order
    ''' <summary>
    ''' Cached display objects for Time and SubmitTime, replaced only when the order's time changes,
    ''' so repeated reads reuse one instance.
    ''' </summary>
    Private moTime As New DateTimeDisplay
    Private moSubmitTime As New DateTimeDisplay

    'Section: Overview
    Public ReadOnly Property UniqueID() As String
        Get
            Return moOrder.UniqueID
        End Get
    End Property
    Public ReadOnly Property [Date]() As Date
        Get
            Return moOrder.Time
        End Get
    End Property

    ''' <summary>
    ''' Returns a DateTimeDisplay keeping a reference copy of the DateTime until it is modified to keep down memory usage.
    ''' </summary>
    Public ReadOnly Property Time() As DateTimeDisplay
        Get
            Dim loTime As DateTime = moOrder.Time
            ' Rebuilds the cached display only when it is still empty or holds a different
            ' instant; otherwise it returns the same object. For example, two reads in a row with
            ' an unchanged order time return one instance.
            If moTime.IsEmpty OrElse Not moTime.SystemDate.Equals(loTime) Then moTime = DateTimeDisplay.Create(loTime)
            Return moTime
        End Get
    End Property
    Public ReadOnly Property ExchangeTime() As Date
        Get
            Return moOrder.ExchangeTime
        End Get
    End Property

    ''' <summary>
    ''' Returns a DateTimeDisplay keeping a reference copy of the DateTime until it is modified to keep down memory usage.
    ''' This will automatically convert zero dates to 23:59:59 of the current day to keep sorting working correctly.
    ''' </summary>
    Public ReadOnly Property SubmitTime() As DateTimeDisplay
        Get
            Dim loTime As DateTime = moOrder.SubmitTime
            ' An order with no submit time (Ticks = 0) is shown as 23:59:59 of today's local date.
            ' This places it after every order submitted earlier today when sorting by submit
            ' time. The substitute value stays the same all day, so the cache below keeps its
            ' instance until the date rolls over.
            If moOrder.SubmitTime.Ticks = 0 Then loTime = CDate(HighResolutionDateTime.Now.ToShortDateString & " 23:59:59") 'Fix for problem with sorting working orders received today by submit time
            ' Compares against the substituted value rather than the raw zero date, so the cache
            ' check matches what was actually stored.
            If moSubmitTime.IsEmpty OrElse Not moSubmitTime.SystemDate.Equals(loTime) Then moSubmitTime = DateTimeDisplay.Create(loTime)
            Return moSubmitTime
        End Get
    End Property
    ''' <summary>
    ''' Localised text of the status enum; Status below returns the raw enum.
    ''' </summary>
    Public ReadOnly Property StatusDisplay() As String
        Get
            Return ResourceManager.GetResourceEnumString(moOrder.Status)
        End Get
    End Property
    Public ReadOnly Property Status() As OrderStatus
        Get
            Return moOrder.Status
        End Get
    End Property


    Public ReadOnly Property StatusDetail() As String
        Get
            ' With the default language the detail text is passed through untouched; the
            ' translation below runs only for other languages and needs a non-null string.
            If ResourceManager.IsDefaultLanguage Then
                Return moOrder.StatusDetail
            Else
                Dim lstrStatusDetail As String = moOrder.StatusDetail
                Dim lstrPrefix As String = ""
                ' Splits at the first colon only when it is past index 0. For "CME: Rejected 'X'"
                ' the prefix is "CME" and the rest is " Rejected 'X'". A colon at index 0, or no
                ' colon at all, leaves the prefix empty, and Case Else returns the original text.
                Dim lintPos As Integer = lstrStatusDetail.IndexOf(":")
                If lintPos > 0 Then
                    lstrPrefix = lstrStatusDetail.Substring(0, lintPos)
                    lstrStatusDetail = lstrStatusDetail.Remove(0, lintPos + 1)
                End If
                lstrStatusDetail = lstrStatusDetail.Trim()
                ' Matched case-insensitively, but the output keeps the prefix exactly as written.
                ' Each rebuilt string has no space after the colon.
                Select Case lstrPrefix.ToUpper
                    Case "CME"
                        ' Text before the first single quote is translated and the quoted tail is
                        ' kept verbatim. For "Rejected 'X'", lintPos2 is 9, giving "CME:" +
                        ' translated("Rejected") + " 'X'". A quote at index 0 or no quote sends
                        ' the whole remainder to translation.
                        Dim lintPos2 As Integer = lstrStatusDetail.IndexOf("'")
                        If lintPos2 > 0 Then
                            Dim lstrText1 As String = lstrStatusDetail.Substring(0, lintPos2).Trim
                            Return String.Format("{0}:{1} {2}", lstrPrefix, ResourceManager.GetResourceString(Me.GetType, lstrText1), lstrStatusDetail.Substring(lintPos2))
                        Else
                            Return String.Format("{0}:{1}", lstrPrefix, ResourceManager.GetResourceString(Me.GetType, lstrStatusDetail))
                        End If
                    Case "ICE"
                        ' Same rule as CME, but split at the first double quote.
                        Dim lintPos2 As Integer = lstrStatusDetail.IndexOf(ControlChars.Quote)
                        If lintPos2 > 0 Then
                            Dim lstrText1 As String = lstrStatusDetail.Substring(0, lintPos2).Trim
                            Return String.Format("{0}:{1} {2}", lstrPrefix, ResourceManager.GetResourceString(Me.GetType, lstrText1), lstrStatusDetail.Substring(lintPos2))
                        Else
                            Return String.Format("{0}:{1}", lstrPrefix, ResourceManager.GetResourceString(Me.GetType, lstrStatusDetail))
                        End If
                    ' For these prefixes the whole remainder after the colon is one resource key.
                    Case "LIFFE", "ECBOT"
                        Return String.Format("{0}:{1}", lstrPrefix, ResourceManager.GetResourceString(Me.GetType, lstrStatusDetail))
                    Case "CBOE"
                        Return String.Format("{0}:{1}", lstrPrefix, ResourceManager.GetResourceString(Me.GetType, lstrStatusDetail))
                    Case "LME"
                        Return String.Format("{0}:{1}", lstrPrefix, ResourceManager.GetResourceString(Me.GetType, lstrStatusDetail))
                    Case "EUREX"
                        ' Same as the plain cases, but passes True as the extra third argument to
                        ' GetResourceString.
                        Return String.Format("{0}:{1}", lstrPrefix, ResourceManager.GetResourceString(Me.GetType, lstrStatusDetail, True))
                    Case Else
                        ' Unknown prefixes return the untrimmed original, including its prefix.
                        Return moOrder.StatusDetail
                End Select

            End If
        End Get
    End Property

    Public ReadOnly Property WorkingVolume() As Integer
        Get
            Return moOrder.WorkingVolume
        End Get
    End Property
    Public ReadOnly Property TotalFillVolume() As Integer
        Get
            Return moOrder.TotalFillVolume
        End Get
    End Property
    Public ReadOnly Property ChangeDisplay() As String
        Get
            Return ResourceManager.GetResourceEnumString(moOrder.Change)
        End Get
    End Property
    ''' <summary>
    ''' Raw enum name; ChangeDisplay above is the localised form.
    ''' </summary>
    Public ReadOnly Property Change() As String
        Get
            Return moOrder.Change.ToString
        End Get
    End Property
    Public ReadOnly Property ResponsePending() As String
        Get
            ' This and the similar getters look up a resource keyed by the enum's type and the
            ' member name from ToString.
            Return ResourceManager.GetResourceString(GetType(ResponsePending), moOrder.ResponsePending.ToString)
        End Get
    End Property
    Public ReadOnly Property Market() As String
        Get
            Return moOrder.Market.Display.Description(True)
        End Get
    End Property

    Public ReadOnly Property Account() As String
        Get
            Return moOrder.Account.Display.FullName(False)
        End Get
    End Property
    Public ReadOnly Property AccountID() As String
        Get
            Return moOrder.Account.AccountID
        End Get
    End Property
    Public ReadOnly Property Firm() As String
        Get
            Return moOrder.Account.Firm
        End Get
    End Property
    Public ReadOnly Property BuySell() As String
        Get
            Return ResourceManager.GetResourceEnumString(moOrder.BuySell)
        End Get
    End Property
    Public ReadOnly Property BidOffer() As String
        Get
            ' Text comes from Order.GetBidOfferJoin for the order's side, not from the resource
            ' lookup used by BuySell.
            Return Order.GetBidOfferJoin(moOrder.BuySell)
        End Get
    End Property
    Public ReadOnly Property PriceType() As String
        Get
            Return ResourceManager.GetResourceString(GetType(PriceType), moOrder.PriceType.ToString)
        End Get
    End Property
    Public ReadOnly Property TimeType() As String
        Get
            Return ResourceManager.GetResourceString(GetType(TimeType), moOrder.TimeType.ToString)
        End Get
    End Property
    Public ReadOnly Property CurrentVolume() As Integer
        Get
            Return moOrder.CurrentVolume
        End Get
    End Property

    Public ReadOnly Property ContractType() As ContractType
        Get
            Return moOrder.Market.ContractType
        End Get
    End Property

    Public ReadOnly Property CurrentMaxShow() As Integer
        Get
            Return moOrder.CurrentMaxShow
        End Get
    End Property

    Public ReadOnly Property CurrentLimitPrice() As String
        Get
            Return Price.ToDisplay(moOrder.Market, moOrder.CurrentLimitPrice)
        End Get
    End Property
    Public ReadOnly Property CurrentStopPrice() As String
        Get
            Return Price.ToDisplay(moOrder.Market, moOrder.CurrentStopPrice)
        End Get
    End Property

    Public ReadOnly Property NewVolume() As Integer
        Get
            Return moOrder.NewVolume
        End Get
    End Property

    Public ReadOnly Property NewMaxShow() As Integer
        Get
            Return moOrder.NewMaxShow
        End Get
    End Property
    Public ReadOnly Property NewLimitPrice() As String
        Get
            Return Price.ToDisplay(moOrder.Market, moOrder.NewLimitPrice)
        End Get
    End Property
    Public ReadOnly Property NewStopPrice() As String
        Get
            Return Price.ToDisplay(moOrder.Market, moOrder.NewStopPrice)
        End Get
    End Property
    Public ReadOnly Property ExchangeOrderID() As String
        Get
            Return moOrder.ExchangeOrderID
        End Get
    End Property
    Public ReadOnly Property ExchangeID() As String
        Get
            Return moOrder.ExchangeID
        End Get
    End Property

    Public ReadOnly Property ContractID() As String
        Get
            Return moOrder.Market.Display.ContractID
        End Get
    End Property


    Public ReadOnly Property ExchangeLoginID() As String
        Get
            Return moOrder.ExchangeLoginID
        End Get
    End Property
    Public ReadOnly Property ExchangeLocation() As String
        Get
            Return moOrder.ExchangeLocation
        End Get
    End Property
    Public ReadOnly Property ExecutingLoginID() As String
        Get
            Return moOrder.ExecutingLoginID
        End Get
    End Property
    Public ReadOnly Property TradeDate() As Date
        Get
            Return moOrder.TradeDate
        End Get
    End Property
    Public ReadOnly Property Username() As String
        Get
            Return moOrder.Username
        End Get
    End Property
    Public ReadOnly Property UserAddress() As String
        Get
            Return moOrder.UserAddress
        End Get
    End Property
    Public ReadOnly Property OpenClose() As String
        Get
            Return ResourceManager.GetResourceString(GetType(OpenClose), moOrder.OpenClose.ToString)
        End Get
    End Property
    Public ReadOnly Property AccountNumber() As String
        Get
            ' Shows the risk account first and adds the execution account in brackets only when
            ' they differ. For example, account "A1" with order number "B2" gives "A1 (B2)".
            ' RiskAccount and ExecutionAccount expose each half on its own.
            If moOrder.AccountNumber <> moOrder.Account.AccountNumber Then
                Return moOrder.Account.AccountNumber & " (" & moOrder.AccountNumber & ")"
            Else
                Return moOrder.Account.AccountNumber
            End If
        End Get
    End Property
    Public ReadOnly Property RiskAccount() As String
        Get
            Return moOrder.Account.AccountNumber
        End Get
    End Property
    Public ReadOnly Property ExecutionAccount() As String
        Get
            Return moOrder.AccountNumber
        End Get
    End Property

    Public ReadOnly Property CTI() As String
        Get
            Return ResourceManager.GetResourceString(GetType(CTI), moOrder.CTI.ToString)
        End Get
    End Property
    Public ReadOnly Property Origin() As String
        Get
            Return ResourceManager.GetResourceString(GetType(Origin), moOrder.Origin.ToString)
        End Get
    End Property
    Public ReadOnly Property AccountCode() As String
        Get
            Return ResourceManager.GetResourceString(GetType(AccountCode), moOrder.AccountCode.ToString)
        End Get
    End Property
    Public ReadOnly Property MemberAllocation() As String
        Get
            Return moOrder.MemberAllocation
        End Get
    End Property
    Public ReadOnly Property TraderAllocation() As String
        Get
            Return moOrder.TraderAllocation
        End Get
    End Property
    Public ReadOnly Property CustomerReference() As String
        Get
            Return moOrder.CustomerReference
        End Get
    End Property
    Public ReadOnly Property BillingFee() As String
        Get
            Return ResourceManager.GetResourceString(GetType(BillingFee), moOrder.BillingFee.ToString)
        End Get
    End Property
    Public ReadOnly Property OmnibusAccount() As String
        Get
            Return moOrder.OmnibusAccount
        End Get
    End Property

    Public ReadOnly Property Tag() As String
        Get
            Return moOrder.Tag
        End Get
    End Property

    Public ReadOnly Property TrailPrice() As String
        Get
            ' Limit orders always show an empty trail price. Every other price type goes through
            ' Price.ToDisplay. Summary_OrderType reuses this string.
            If moOrder.PriceType <> DALLEDEX.PriceType.Limit Then
                Return Price.ToDisplay(moOrder.Market, moOrder.TrailPrice)
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property OrderLink() As String
        Get
            Return ResourceManager.GetResourceString(GetType(OrderLink), moOrder.OrderLink.ToString)
        End Get
    End Property
    Public ReadOnly Property OrdersLinked() As String
        Get
            Return moOrder.OrdersLinked
        End Get
    End Property
    Public ReadOnly Property Fills() As String
        Get
            ' Fill aggregate text and average fill price both come from the order's Trades
            ' collection.
            Return moOrder.Trades.Aggregates
        End Get
    End Property
    Public ReadOnly Property FillAvgPrice() As String
        Get
            Return Price.ToDisplay(moOrder.Market, moOrder.Trades.AverageFillPrice)
        End Get
    End Property

    Public ReadOnly Property OrderHostedAt() As String
        Get
            Return Order.GetOrderHostedAt(moOrder.AccountSvr, moOrder.ExchangeOrderID)
        End Get
    End Property

    Public ReadOnly Property OrderControlledBy() As String
        Get
            Return Order.GetOrderControlledBy(moOrder.OrderLink, moOrder.TrailPrice, moOrder.PriceType, moOrder.Market, moOrder.TagRelationID, moOrder.Activation)
        End Get
    End Property
    Public ReadOnly Property Summary_Status() As String
        Get
            Return Order.GetStatusSummary(moOrder.Status, moOrder.Change, moOrder.StatusDetail, moOrder.TotalFillVolume, moOrder.CurrentVolume, moOrder.PriceType, moOrder.Market.Type)
        End Get
    End Property
    Public ReadOnly Property Summary_Volume() As String
        Get
            ' Built from this class's own volume properties rather than calling moOrder directly.
            Return Order.GetVolumeSummary(TotalFillVolume, CurrentVolume)
        End Get
    End Property
    Public ReadOnly Property Summary_OrderType() As String
        Get
            ' Orders still AwaitingSubmit are summarised from their New prices and NewMaxShow.
            ' Every other status uses the Current values. Prices are passed already formatted as
            ' display strings.
            If moOrder.Status = OrderStatus.AwaitingSubmit Then
                Return Order.GetOrderTypeSummary(moOrder.PriceType, moOrder.TimeType, NewLimitPrice, NewStopPrice, moOrder.OrderLink, TrailPrice, moOrder.Activation, moOrder.NewMaxShow, moOrder.MaxVolume)
            Else
                Return Order.GetOrderTypeSummary(moOrder.PriceType, moOrder.TimeType, CurrentLimitPrice, CurrentStopPrice, moOrder.OrderLink, TrailPrice, moOrder.Activation, moOrder.CurrentMaxShow, moOrder.MaxVolume)
            End If
        End Get
    End Property
    Public ReadOnly Property ActionPriceDisplay() As String
        Get
            ' Produces text only when Settings.IsBeta is set; otherwise the result is always
            ' empty.
            If Settings.IsBeta Then
                If moOrder.IsStop Then
                    ' StopLimit shows both prices, for example "S:100 L:99" using the localised S
                    ' and L labels. Other stop types show only the stop price.
                    If moOrder.PriceType = DALLEDEX.PriceType.StopLimit Then
                        Return String.Format("{0}:{1} {2}:{3}", ResourceManager.GetResourceString(GetType(PriceType), "S"), CurrentStopPrice, ResourceManager.GetResourceString(GetType(PriceType), "L"), CurrentLimitPrice)
                    Else
                        Return String.Format("{0}:{1}", ResourceManager.GetResourceString(GetType(PriceType), "S"), CurrentStopPrice)
                    End If
                ElseIf moOrder.IsLimit Then

                    ' The limit-only form begins with a space, unlike the stop forms.
                    Return String.Format(" {0}:{1}", ResourceManager.GetResourceString(GetType(PriceType), "L"), CurrentLimitPrice)


                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        End Get

    End Property
    Public ReadOnly Property Summary_Activation() As String
        Get
            Return moOrder.Activation.ToDisplay

        End Get
    End Property

    Public ReadOnly Property Summary_ExchangeOrderRef() As String
        Get
            Dim lstrOutput As String = ""
            ' Empty when the order has no exchange order ID. The text before the first "_" in
            ' ExchangeID picks the format; for example "CME_X" selects "CME".
            If moOrder.ExchangeOrderID <> "" Then
                Try
                    Dim lastrValues() As String = Split(moOrder.ExchangeID, "_")
                    Select Case UCase(lastrValues(0))
                        Case "ECBT"
                            ' A non-numeric ID leaves the output empty for ECBT. A numeric one is
                            ' shown as grouped decimal digits plus its hexadecimal form, both
                            ' taken from ExchangeOrderRef.
                            If IsNumeric(moOrder.ExchangeOrderID) Then
                                lstrOutput = String.Format("ITM: {0} - Login: {1} - Order: {2:####-####-####-####-####} (Hex:{3})", moOrder.ExecutingLoginID, moOrder.ExchangeLoginID, Convert.ToInt64(ExchangeOrderRef), GetHexExchangeOrderID(ExchangeOrderRef))
                            End If
                        Case "CME"
                            lstrOutput = String.Format("Session: {0} - Login: {1} - Order: {2}", moOrder.ExecutingLoginID, moOrder.ExchangeLoginID, ExchangeOrderRef)
                        Case "E"
                            lstrOutput = String.Format("UserID: {0} - Order: {1}", moOrder.ExecutingLoginID, ExchangeOrderRef)
                        Case "ICE"
                            lstrOutput = String.Format("Session: {0} - Login: {1} - Order: {2}", moOrder.ExecutingLoginID, moOrder.ExchangeLoginID, ExchangeOrderRef)
                        Case Else
                            lstrOutput = String.Format("Session: {0} - Login: {1} - Order: {2}", moOrder.ExecutingLoginID, moOrder.ExchangeLoginID, ExchangeOrderRef)
                    End Select


                Catch ex As Exception
                    ' Any failure, such as an Int64 conversion overflow, is only traced. Because
                    ' lstrOutput is assigned only after String.Format succeeds, the getter then
                    ' returns an empty string.
                    Trace.WriteLine(String.Format("OrderDisplay::Summary_ExchangeOrderRef Error: {0}", ex.ToString), "Error")
                End Try
            End If

            Return lstrOutput
        End Get

    End Property

    Public ReadOnly Property Summary_Speed() As String
        Get
            ' Timings are shown only once the submission speed record reports Complete. Only the
            ' round-trip figure gets thousands separators and the "ms" suffix; the other four
            ' values follow it, separated by "|".
            If moOrder.SubmissionSpeed.Complete Then
                Return String.Format("{0:#,##0}ms|{1}|{2}|{3}|{4}", moOrder.SubmissionSpeed.APIRoundTrip, moOrder.SubmissionSpeed.ExchangeHandlerOnlyTime, moOrder.SubmissionSpeed.AccountHandlerOnlyTime, moOrder.SubmissionSpeed.UserHandlerOnlyTime, moOrder.SubmissionSpeed.APIOnlyTime)
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property Summary_FullOrderType() As String
        Get
            Return Order.GetFullOrderTypeSummary(moOrder.Market, moOrder.BuySell, moOrder.PriceType, moOrder.WorkingVolume, moOrder.CurrentLimitPrice, moOrder.CurrentStopPrice, moOrder.TimeType, moOrder.TotalFillVolume, moOrder.TrailPrice, moOrder.OrderLink, moOrder.Activation, moOrder.CurrentMaxShow, moOrder.MaxVolume)
        End Get
    End Property

    Public ReadOnly Property AppName() As String
        Get
            Return moOrder.AppName
        End Get
    End Property

    Public ReadOnly Property AccountSvr() As String
        Get
            Return moOrder.AccountSvr
        End Get
    End Property
    Public ReadOnly Property UserSvr() As String
        Get
            Return moOrder.UserSvr
        End Get
    End Property
    Public ReadOnly Property ExchangeSvr() As String
        Get
            Return moOrder.ExchangeSvr
        End Get
    End Property

    Public ReadOnly Property SMPID() As String
        Get
            Return moOrder.SMPID
        End Get
    End Property

    Public ReadOnly Property AuthorizedTraderID() As String
        Get
            Return moOrder.AuthorizedTraderID
        End Get
    End Property
    Public ReadOnly Property InstructionExtra() As String
        Get
            Dim lstrValue As String
            ' Copies the entries into a list and sorts them by key with String.CompareTo. For
            ' example, {b=2, a=1} becomes "a='1', b='2'". No entries gives an empty string.
            Dim llst_KVP_InstructionExtra = New List(Of KeyValuePair(Of String, String))(moOrder.InstructionExtra)
            llst_KVP_InstructionExtra.Sort(Function(k1, k2) k1.Key.CompareTo(k2.Key))
            Dim llstStrings As New List(Of String)
            For Each loKvp In llst_KVP_InstructionExtra
                llstStrings.Add(String.Format("{0}='{1}'", loKvp.Key, loKvp.Value))
            Next

            lstrValue = String.Join(", ", llstStrings)
            Return lstrValue
        End Get
    End Property
    Public ReadOnly Property ATSRegulatoryID() As String
        Get
            Dim llngValue As UInteger = 0
            ' A value that parses as a positive unsigned integer is shown as its
            ' ATSRegulatoryIDType name. A value that is not a defined member shows as its number.
            ' Zero, empty or non-numeric input returns the stored text unchanged.
            If UInteger.TryParse(moOrder.ATSRegulatoryID, llngValue) Then
                If llngValue > 0 Then Return CType(llngValue, ATSRegulatoryIDType).ToString
            End If
            Return moOrder.ATSRegulatoryID
        End Get
    End Property

    Public ReadOnly Property ExchangeOrderRef() As String
        Get
            ' The exchange is taken from the order's market, keyed on the text before the first
            ' "_".
            Dim lastrValues() As String = Split(moOrder.Market.Exchange.ExchangeID, "_")
            Select Case UCase(lastrValues(0))
                Case "CME", "DVCME", "L", "DVL"
                    ' Iceberg orders on these exchanges show both raw tags joined by " - ". Other
                    ' price types parse each tag as an Integer, with unparsable text becoming 0,
                    ' and convert it with ByteUtil.ToBase36. Orders on other exchanges return
                    ' ExchangeOrderID.
                    If moOrder.PriceType = DALLEDEX.PriceType.Iceberg Then
                        Return moOrder.FirstExchangeTag & " - " & moOrder.LastExchangeTag
                    Else
                        Dim llngTag1 As Integer = 0
                        Integer.TryParse(moOrder.FirstExchangeTag, llngTag1)
                        Dim llngTag2 As Integer = 0
                        Integer.TryParse(moOrder.LastExchangeTag, llngTag2)

                        Return ByteUtil.ToBase36(llngTag1) & " - " & ByteUtil.ToBase36(llngTag2)
                    End If
            End Select
            Return moOrder.ExchangeOrderID
        End Get
    End Property

    Public ReadOnly Property FirstExchangeTag() As String
        Get
            ' Same conversion as ExchangeOrderRef for one tag, but the exchange is chosen from the
            ' order's own ExchangeID rather than from its market.
            Dim lastrValues() As String = Split(moOrder.ExchangeID, "_")
            Select Case UCase(lastrValues(0))
                Case "CME", "DVCME", "L", "DVL"
                    If moOrder.PriceType = DALLEDEX.PriceType.Iceberg Then
                        Return moOrder.FirstExchangeTag
                    Else
                        Dim llngTag1 As Integer = 0
                        Integer.TryParse(moOrder.FirstExchangeTag, llngTag1)

                        Return ByteUtil.ToBase36(llngTag1)
                    End If
            End Select
            Return moOrder.FirstExchangeTag
        End Get
    End Property

    Public ReadOnly Property LastExchangeTag() As String
        Get
            ' Mirrors FirstExchangeTag for the last tag, also keyed on the order's own ExchangeID.
            Dim lastrValues() As String = Split(moOrder.ExchangeID, "_")
            Select Case UCase(lastrValues(0))
                Case "CME", "DVCME", "L", "DVL"
                    If moOrder.PriceType = DALLEDEX.PriceType.Iceberg Then
                        Return moOrder.LastExchangeTag
                    Else
                        Dim llngTag1 As Integer = 0
                        Integer.TryParse(moOrder.LastExchangeTag, llngTag1)

                        Return ByteUtil.ToBase36(llngTag1)
                    End If
            End Select
            Return moOrder.LastExchangeTag
        End Get
    End Property

    Public ReadOnly Property PIQOrders() As String
        Get
            ' Builds a new OrderPosition from the order and its market on every read. The queue
            ' figure is returned only for Working orders with a non-empty position; otherwise the
            ' result is empty.
            Dim loPosition As New OrderPosition(moOrder, moOrder.Market.GetMarketByOrder)
            If (Not loPosition.IsEmpty) AndAlso moOrder.Status = OrderStatus.Working Then
                Return loPosition.OrdersAhead
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property PIQContracts() As String
        Get
            ' Same as PIQOrders, but returns the volume ahead instead of the order count.
            Dim loPosition As New OrderPosition(moOrder, moOrder.Market.GetMarketByOrder)
            If (Not loPosition.IsEmpty) AndAlso moOrder.Status = OrderStatus.Working Then
                Return loPosition.VolumeAhead
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Formats a numeric ID as uppercase hex in groups of four counted from the left. For example,
    ''' 305419896 becomes hex "12345678", which gives "1234-5678", and "ABCDE" would become
    ''' "ABCD-E". Non-numeric input returns an empty string.
    ''' </summary>
    Private Function GetHexExchangeOrderID(ByVal pstrExchangeOrderID As String) As String
        If IsNumeric(pstrExchangeOrderID) Then
            Dim lstrOrderID As String = Convert.ToInt64(pstrExchangeOrderID).ToString("X")
            Dim lstrOutput As String = ""
            For lintCount As Integer = 1 To lstrOrderID.Length Step 4
                lstrOutput &= Mid(lstrOrderID, lintCount, 4) & "-"
            Next
            ' A non-zero Length counts as True here, so the trailing dash is stripped only when
            ' something was built.
            If lstrOutput.Length AndAlso Right(lstrOutput, 1) = "-" Then lstrOutput = Left(lstrOutput, lstrOutput.Length - 1)
            Return lstrOutput
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Only callers in this assembly can construct it. The order is kept by reference, so each
    ''' getter reflects the order's current state at the moment it is read.
    ''' </summary>
    Friend Sub New(ByVal poHost As Host, ByVal poOrder As Order)
        moHost = poHost
        moOrder = poOrder
    End Sub

End Class
