''' <summary>
''' Wraps one Position together with the Host so a view can bind to flat, read-only values. Nothing
''' is cached here: every getter reads the Position again each time it is called. Two host settings
''' steer the figures. UPLCalculation chooses between the bid/offer-based and the trade-based profit
''' fields. AvgPriceCalculation chooses which fills feed the average price, the net and the
''' long/short averages. Markets on exchange ID "SYN" bypass AvgPriceCalculation and get fixed
''' choices instead.
''' </summary>
Public Class PositionDisplay
    Private moHost As Host
    Private moPosition As Position

    Public ReadOnly Property MarketID As String
        Get
            Return moPosition.Market.MarketID
        End Get
    End Property

    Public ReadOnly Property Market As String
        Get
            Return moPosition.Market.Display.Description(True)
        End Get
    End Property

    ''' <summary>
    ''' Each profit getter with a Trade variant uses the bid/offer field only when UPLCalculation is
    ''' BestBidOffer. Any other setting value falls to the Trade field. RPL, DayRPL and OvernightUPL
    ''' have no such pair and ignore the setting.
    ''' </summary>
    Public ReadOnly Property PL As Decimal
        Get
            If moHost.Settings.UPLCalculation = Settings.UPLCalculationType.BestBidOffer Then Return moPosition.PL Else Return moPosition.PLTrade
        End Get
    End Property


    Public ReadOnly Property RPL As Decimal
        Get
            Return moPosition.RPL
        End Get
    End Property

    Public ReadOnly Property UPL As Decimal
        Get
            If moHost.Settings.UPLCalculation = Settings.UPLCalculationType.BestBidOffer Then Return moPosition.UPL Else Return moPosition.UPLTrade
        End Get
    End Property

    Public ReadOnly Property DayPL As Decimal
        Get
            If moHost.Settings.UPLCalculation = Settings.UPLCalculationType.BestBidOffer Then Return moPosition.DayPL Else Return moPosition.DayPLTrade
        End Get
    End Property

    Public ReadOnly Property DayRPL As Decimal
        Get
            Return moPosition.DayRPL
        End Get
    End Property

    Public ReadOnly Property DayUPL As Decimal
        Get
            If moHost.Settings.UPLCalculation = Settings.UPLCalculationType.BestBidOffer Then Return moPosition.DayUPL Else Return moPosition.DayUPLTrade
        End Get
    End Property

    Public ReadOnly Property OvernightUPL As Decimal
        Get
            Return moPosition.OvernightUPL
        End Get
    End Property

    ''' <summary>
    ''' Implied positions are wrapped in parentheses, and a caret marks an implied position that is
    ''' not balanced. For Net 5: a plain position gives "5", an implied balanced one gives "(5)",
    ''' and an implied unbalanced one gives "(5^)".
    ''' </summary>
    Public ReadOnly Property NetFormatted As String
        Get
            If moPosition.IsImplied Then
                If moPosition.ImpliedBalanced Then
                    Return String.Format("({0})", Net)
                Else
                    Return String.Format("({0}^)", Net)
                End If
            Else
                Return String.Format("{0}", Net)
            End If
        End Get
    End Property
    Public ReadOnly Property Net As Integer
        Get
            Return moPosition.Net
        End Get
    End Property
    Public ReadOnly Property Buys As Integer
        Get
            Return moPosition.Buys
        End Get
    End Property
    Public ReadOnly Property Sells As Integer
        Get
            Return moPosition.Sells
        End Get
    End Property

    Public ReadOnly Property DayNetFormatted As String
        Get
            Return String.Format("{0}", DayNet)

        End Get
    End Property
    Public ReadOnly Property DayNet As Integer
        Get
            Return moPosition.DayNet
        End Get
    End Property
    Public ReadOnly Property DayBuys As Integer
        Get
            Return moPosition.DayBuys
        End Get
    End Property
    Public ReadOnly Property DaySells As Integer
        Get
            Return moPosition.DaySells
        End Get
    End Property

    Public ReadOnly Property WorkingBuys() As Integer
        Get
            Return moPosition.WorkingBuys
        End Get
    End Property

    Public ReadOnly Property WorkingSells() As Integer
        Get
            Return moPosition.WorkingSells
        End Get
    End Property

    Public ReadOnly Property Margin As Decimal
        Get
            Return moPosition.Margin
        End Get
    End Property

    Public ReadOnly Property PrevMargin As Decimal
        Get
            Return moPosition.PrevMargin
        End Get
    End Property

    Public ReadOnly Property AutoLiqAlertingMargin As Decimal
        Get
            Return moPosition.AutoLiqAlertingMargin
        End Get
    End Property

    Public ReadOnly Property Worst As Integer
        Get
            Return moPosition.Worst
        End Get
    End Property

    ''' <summary>
    ''' Shows the risk status through Util.GetEnumAttributeDescription rather than the raw enum
    ''' name.
    ''' </summary>
    Public ReadOnly Property RiskStatus As String
        Get
            Return Util.GetEnumAttributeDescription(moPosition.RiskStatus)
        End Get
    End Property

    ''' <summary>
    ''' Divides the summed overnight price by the absolute overnight size, so a short position still
    ''' yields a positive price: a total of 300 over a position of -3 gives 100. Returns Nothing
    ''' when there is no total or the position is zero, which avoids a divide by zero.
    ''' </summary>
    Public ReadOnly Property AverageOvernightPrice As Price?
        Get
            If moPosition.TotalOvernightPrice IsNot Nothing AndAlso moPosition.OvernightPosition <> 0 Then
                Return moPosition.TotalOvernightPrice / Math.Abs(moPosition.OvernightPosition)
            Else
                Return Nothing
            End If
        End Get
    End Property


    Public ReadOnly Property AveragePrice As Price?
        Get
            ' Markets on exchange ID "SYN" ignore AvgPriceCalculation and report the average open
            ' price.
            If moPosition.Market.Exchange.ExchangeID = "SYN" Then
                Return moPosition.AverageOpenPrice
            End If
            Select Case moHost.Settings.AvgPriceCalculation
                Case Settings.AvgPriceCalculationType.Open
                    Return moPosition.AverageOpenPrice
                ' Averages over open volume only. With no open volume there is nothing to divide
                ' by, so Nothing is returned.
                Case Settings.AvgPriceCalculationType.OpenUntilClosed
                    If moPosition.TotalOpenVolume > 0 Then
                        Return moPosition.TotalOpenPrice / moPosition.TotalOpenVolume
                    Else
                        Return Nothing
                    End If

                ' Buy fill totals minus sell fill totals, divided by the signed day net, so shorts
                ' still give a positive price. Buys 100, sells 315 and DayNet -2 give (100-315)/-2
                ' = 107.5. A flat day returns Nothing.
                Case Settings.AvgPriceCalculationType.Day
                    Return If(moPosition.DayNet <> 0, (moPosition.DayTotalBuyFillPrice - moPosition.DayTotalSellFillPrice) / moPosition.DayNet, CType(Nothing, Price?))
            End Select
            ' Any setting not matched above uses the same formula over all fills. A buy total of
            ' 300, a sell total of 105 and Net 2 give (300-105)/2 = 97.5. A flat net returns
            ' Nothing.
            Return If(moPosition.Net <> 0, (moPosition.TotalBuyFillPrice - moPosition.TotalSellFillPrice) / moPosition.Net, CType(Nothing, Price?))
        End Get
    End Property

    Public ReadOnly Property AverageOpenPrice As Price?
        Get
            Return moPosition.AverageOpenPrice
        End Get
    End Property

    ''' <summary>
    ''' Same formula as the Day branch of AveragePrice, but computed regardless of the setting.
    ''' </summary>
    Public ReadOnly Property AverageDayPrice As Price?
        Get
            If moPosition.DayNet <> 0 Then
                Dim dayAOP As Price = (moPosition.DayTotalBuyFillPrice - moPosition.DayTotalSellFillPrice) / moPosition.DayNet
                Return dayAOP
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Pairs with AveragePrice. Under the Day setting it returns DayNet; under every other setting,
    ''' and for any "SYN" market, it returns Net.
    ''' </summary>
    Public ReadOnly Property AverageNet As Integer
        Get
            If moPosition.Market.Exchange.ExchangeID = "SYN" Then
                Return moPosition.Net
            End If
            Select Case moHost.Settings.AvgPriceCalculation
                Case Settings.AvgPriceCalculationType.Day
                    Return moPosition.DayNet
            End Select
            Return moPosition.Net
        End Get
    End Property

    ''' <summary>
    ''' Under the Day setting it returns the day long average. Every other setting, and any "SYN"
    ''' market, gets the all-fills long average. AverageShortPrice below follows the same rule.
    ''' </summary>
    Public ReadOnly Property AverageLongPrice As Price?
        Get
            If moPosition.Market.Exchange.ExchangeID = "SYN" Then
                Return moPosition.AverageLongPrice
            End If
            Select Case moHost.Settings.AvgPriceCalculation
                Case Settings.AvgPriceCalculationType.Day
                    Return moPosition.DayAverageLongPrice
            End Select
            Return moPosition.AverageLongPrice
        End Get
    End Property

    Public ReadOnly Property AverageShortPrice As Price?
        Get
            If moPosition.Market.Exchange.ExchangeID = "SYN" Then
                Return moPosition.AverageShortPrice
            End If
            Select Case moHost.Settings.AvgPriceCalculation
                Case Settings.AvgPriceCalculationType.Day
                    Return moPosition.DayAverageShortPrice
            End Select
            Return moPosition.AverageShortPrice
        End Get
    End Property

    ''' <summary>
    ''' The All and Day getters below bypass AvgPriceCalculation and expose both figures
    ''' unconditionally.
    ''' </summary>
    Public ReadOnly Property AllAverageLongPrice As Price?
        Get
            Return moPosition.AverageLongPrice
        End Get
    End Property

    Public ReadOnly Property AllAverageShortPrice As Price?
        Get
            Return moPosition.AverageShortPrice
        End Get
    End Property

    Public ReadOnly Property DayAverageLongPrice As Price?
        Get
            Return moPosition.DayAverageLongPrice
        End Get
    End Property

    Public ReadOnly Property DayAverageShortPrice As Price?
        Get
            Return moPosition.DayAverageShortPrice
        End Get
    End Property

    ''' <summary>
    ''' The chosen PL field minus OvernightUPL, which has no Trade variant and is subtracted in both
    ''' modes. PL 500 with OvernightUPL 120 gives 380.
    ''' </summary>
    Public ReadOnly Property SettlementPL As Decimal
        Get
            If moHost.Settings.UPLCalculation = Settings.UPLCalculationType.BestBidOffer Then
                Return moPosition.PL - moPosition.OvernightUPL
            Else
                Return moPosition.PLTrade - moPosition.OvernightUPL
            End If

        End Get
    End Property


    ''' <summary>
    ''' Friend, so only code in this assembly can construct one. The host is dereferenced by the
    ''' profit and average getters on every call, so it must not be Nothing.
    ''' </summary>
    Friend Sub New(poHost As Host, poPosition As Position)
        moHost = poHost
        moPosition = poPosition
    End Sub

End Class
