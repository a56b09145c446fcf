Namespace OrderTemplates
''' <summary>
''' Represents a leg that is used within an <see cref="OrderSubmissionTemplateBase">order submission template</see>
''' </summary>
''' <remarks>An order submission template can contain one or more legs.</remarks>
Public Class OrderTemplateLeg

    ''' <summary>
    ''' Get the volume of the <see cref="OrderTemplateLeg"/>
    ''' </summary>
    Public ReadOnly Volume As Integer = 0

    ''' <summary>
    ''' Get the <see cref="BuySell">direction</see> of the <see cref="OrderTemplateLeg"/>
    ''' </summary>
    Public ReadOnly BuySell As BuySell = Nothing

    ''' <summary>
    ''' Get the <see cref="PriceType"/> for the <see cref="OrderTemplateLeg"/>
    ''' </summary>
    Public ReadOnly PriceType As PriceType = CType(-1, PriceType)

    ''' <summary>
    ''' Return the pricelevel for the limit price
    ''' </summary>
    Public ReadOnly PriceLevel As Integer = 0

    ''' <summary>
    ''' Get the <see cref="PriceLevel"/> for the stoplimit in a stop-limit order
    ''' </summary>
    Public ReadOnly StopLimitLevel As Integer = 0

    ''' <summary>
    ''' Get the <see cref="TimeType"/> of the <see cref="OrderTemplateLeg"/>
    ''' </summary>
    Public ReadOnly TimeType As TimeType = Nothing

    ''' <summary>
    ''' Return flag for trailing based PriceType
    ''' </summary>
    Public ReadOnly IsTrailing As Boolean = False

    ''' <summary>
    ''' Get the max shown volume size for the <see cref="OrderTemplateLeg"/>. Same as the volume to display.
    ''' </summary>
    Public ReadOnly MaxShow As Integer = 0

    ''' <summary>
    ''' Get the time offset value in seconds
    ''' </summary>
    ''' <remarks>Used for relative time orders</remarks>
    Public ReadOnly TimeSecondsOffset As Integer = 0

    ''' <summary>
    ''' Last message issued when attempting a validation call. 
    ''' This is empty if no message is issued (such as a passing validation test)
    ''' </summary>
    Private mstrLastValidationMessage As String = ""

    ''' <summary>
    ''' Create a basic template leg with only the buysell specified.
    ''' This shell template leg is used to create an order submission template
    ''' </summary>
    ''' <param name="buysell">Buy or sell specification</param>
    Public Sub New(buysell As BuySell, pricelevel As Integer)
        ' This shell leaves Volume at 0 and PriceType at -1, so IsValid returns False and ToString
        ' returns an empty string for it.
        Me.BuySell = buysell
        Me.PriceLevel = pricelevel
    End Sub

    ''' <summary>
    ''' Create a template leg
    ''' </summary>
    ''' <param name="volume">Volume for the order (optional for MKT order). 0 specifies use the default volume.</param>
    ''' <param name="buysell">Buy or sell specification</param>
    ''' <param name="pricelevel">The price level specified (Limit price (or Limit portion of SSL), or Market price, or Relative 'time' value for MKT/MIT)</param>
    ''' <param name="timesecondsoffset">Number of seconds time offset, when using a relative time offset price type</param>
    ''' <param name="pricetype"><see cref="PriceType">Price format</see> for the order at this leg</param>
    ''' <param name="timetype"><see cref="TimeType">Time type</see>. If pricetype is not MKT/MIT, or if relative is negative, then Now. If relative is 0 then CV. Otherwise GTC.</param>
    ''' <param name="stoplimitlevel">The price level specifed for a Stop-Limit price (or the Stop portion of an SSL)</param>
    ''' <param name="istrailing">Flag to specify if this is a trailing price order.</param>
    ''' <param name="maxshow">The maxshow volume size if different that the display volume size of 'Volume'. (For iceberg order types)
    ''' </param>
    Public Sub New(volume As Integer, buysell As BuySell, pricelevel As Integer, timesecondsoffset As Integer,
                   pricetype As PriceType, Optional timetype As TimeType = Nothing, Optional stoplimitlevel As Integer = 0, Optional istrailing As Boolean = False, Optional maxshow As Integer = 0)
        ' A volume of 0 fails IsValid, which requires Volume > 0, so ToString returns an empty
        ' string for such a leg.
        Me.Volume = volume
        Me.BuySell = buysell
        Me.PriceType = pricetype
        Me.TimeType = timetype
        Me.TimeSecondsOffset = timesecondsoffset
        Me.PriceLevel = pricelevel
        Me.StopLimitLevel = stoplimitlevel
        Me.IsTrailing = istrailing
        Me.MaxShow = maxshow
    End Sub

    Public Overrides Function ToString() As String
        ' An incomplete leg yields an empty string rather than a partial summary.
        If IsValid() Then
            Return GetOrderTypeSummary(BuySell, Volume, PriceType, TimeType,
                                       PriceLevel.ToString(), StopLimitLevel.ToString(), IsTrailing, MaxShow)
        Else
            Return ""
        End If
    End Function

    Public Function IsValid() As Boolean
        ' PriceType -1 is the unset marker, matching the field default and the "-1" default used
        ' when loading from XML.
        If Volume > 0 AndAlso BuySell <> Nothing AndAlso PriceType <> -1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Perform validation check that this template is valid relative to the given market
    ''' </summary>
    ''' <param name="market"></param>
    ''' <param name="validationmessage">If not a valid template for this market, return an explanantory message</param>
    ''' <returns></returns>
    Public Function IsValidForMarket(market As Market, ByRef validationmessage As String) As Boolean
        ' The result stays True unless one of the checks below fails.
        Dim blnReturn As Boolean = True
        Try
            ' Cleared first so that a passing check leaves an empty message.
            mstrLastValidationMessage = ""

            If market IsNot Nothing Then
                ' Select Case True takes only the first matching case, so the market-order check
                ' wins over the max-show check and only one message is reported.
                Select Case True
                    Case PriceType = PriceType.Market AndAlso Not market.IsOrderTypeSupported(OrderType.Market)
                        mstrLastValidationMessage = ResourceManager.GetResourceString(Me.GetType(), "Market orders not supported for market:") &
                                                    " " & market.Display.Description(True)
                        blnReturn = False

                    ' Only checked when a shown size is set; a MaxShow of 0 never fails here.
                    Case MaxShow > 0 AndAlso Not market.IsOrderTypeSupported(OrderType.MaxShow)
                        mstrLastValidationMessage = ResourceManager.GetResourceString(Me.GetType(),
                                                                                      "Max show is not supported for market: ") &
                                                    " " & market.Display.Description(True)
                        blnReturn = False
                End Select
            Else
                mstrLastValidationMessage = ResourceManager.GetResourceString(Me.GetType(), "No valid market.")
                blnReturn = False
            End If
            validationmessage = mstrLastValidationMessage
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return blnReturn
    End Function

    Private Function GetOrderTypeSummary(buysell As BuySell, quantity As Integer, pricetype As PriceType,
                                         timetype As TimeType, pricelevel As String, stoplimitlevel As String,
                                         istrailing As Boolean, maxshow As Integer) As String
        Dim retOrderDesc As String = ""

        ' For example, if the resources return "Buy", "SL", "GTC" and "MX", a StopLimit leg with
        ' volume 5, stop-limit level 12 and max show 2 gives "Buy 5, SL:12, GTC, MX:2".
        retOrderDesc = String.Format("{0} {1}", ResourceManager.GetResourceString(GetType(OrderTemplateLeg), buysell.ToString), quantity)

        ' Only StopLimit shows a level. Price types not listed here add nothing.
        Select Case pricetype
            Case PriceType.Limit
                retOrderDesc = String.Format("{0}, {1}", retOrderDesc, ResourceManager.GetResourceString(GetType(PriceType), "L"))
            Case PriceType.Market
                retOrderDesc = String.Format("{0}, {1}", retOrderDesc, ResourceManager.GetResourceString(GetType(PriceType), "Market"))
            Case PriceType.MIT
                retOrderDesc = String.Format("{0}, {1}", retOrderDesc, ResourceManager.GetResourceString(GetType(PriceType), "MIT"))
            Case PriceType.StopLimit
                retOrderDesc = String.Format("{0}, {1}:{2}", retOrderDesc, ResourceManager.GetResourceString(GetType(PriceType), "SL"),
                                             stoplimitlevel)
            Case PriceType.Stop
                retOrderDesc = String.Format("{0}, {1}", retOrderDesc, ResourceManager.GetResourceString(GetType(PriceType), "S"))
            Case PriceType.SynSL
                retOrderDesc = String.Format("{0}, {1}", retOrderDesc, ResourceManager.GetResourceString(GetType(PriceType), "SSL"))
        End Select
        ' The trailing marker always follows the price type part.
        If istrailing Then
            retOrderDesc = String.Format("{0}, {1}", retOrderDesc, ResourceManager.GetResourceString(GetType(PriceType), "T"))
        End If
        Dim strTimeType As String = ""
        ' Time types not listed here, including an unset value, add nothing to the summary.
        Select Case timetype
            Case TimeType.CancelNoAdjust
                retOrderDesc = String.Format("{0}, {1}", retOrderDesc, ResourceManager.GetResourceString(GetType(TimeType), "CV"))
            Case TimeType.GoodtillCancel
                retOrderDesc = String.Format("{0}, {1}", retOrderDesc, ResourceManager.GetResourceString(GetType(TimeType), "GTC"))
            Case TimeType.ImmediateCancel
                retOrderDesc = String.Format("{0}, {1}", retOrderDesc, ResourceManager.GetResourceString(GetType(TimeType), "IC"))
            Case TimeType.MarketOpen
                retOrderDesc = String.Format("{0}, {1}", retOrderDesc, ResourceManager.GetResourceString(GetType(TimeType), "MOO"))
        End Select
        ' The shown size is appended only when it is positive.
        If maxshow > 0 Then
            retOrderDesc = String.Format("{0}, {1}:{2}", retOrderDesc, ResourceManager.GetResourceString(GetType(PriceType), "MX"), CStr(maxshow))
        End If
        Return retOrderDesc
    End Function

End Class

End Namespace
