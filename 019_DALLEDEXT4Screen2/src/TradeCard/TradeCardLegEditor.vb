' A control for editing one leg of a trade card. It builds a TradeCardLeg from the constructor
' arguments, then lets the user switch buy or sell, step the theoretical price by market
' increments or pick it from a price-level popup, and step the quantity. Each edit follows the
' same order: change the leg, call Refresh to redraw labels and theme colours from it, then raise
' Changed. The leg is the only state the handlers share. Click handlers and Refresh trace
' exceptions instead of rethrowing them.
Imports System.ComponentModel

Imports T4.Api
Imports DALLEDEX.APIPlus

Namespace TradeCard
Friend Class TradeCardLegEditor

    Public ReadOnly Market As Market


    Private moleg As TradeCardLeg
    Public ReadOnly Property Leg() As TradeCardLeg
        Get
            Return moleg
        End Get
    End Property
    ''' <summary>
    ''' Market is set before InitializeComponent. The leg is built only afterwards, so Refresh
    ''' dereferences moleg at its first line and lands in its catch if it runs before that point.
    ''' The ratio defaults to 1.
    ''' </summary>
    Sub New(poMarket As Market, quantity As Integer, theo As Price?, description As String, buysell As BuySell, futureoption As OptionsMath.FutureOptionType, Optional ratio As Double = 1)
        Try

            Me.Market = poMarket

            InitializeComponent()
            moleg = New TradeCardLeg(poMarket, quantity, theo, description, buysell, futureoption, ratio)
            ' Quantity arrows are made visible only for option legs (type O). Other legs keep
            ' whatever visibility the designer set.
            If futureoption = OptionsMath.FutureOptionType.O Then bbQuantityUp.Visible = True : bbQuantityDown.Visible = True
            Refresh()

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private mbIsDisposed As Boolean = False

    Private Sub btnBuy_Click(sender As System.Object, e As System.EventArgs) Handles btnBuy.Click
        Try

            ' Returning early when the side is already Buy avoids a redundant redraw and a
            ' spurious Changed event.
            If moleg.BuySell = BuySell.Buy Then Exit Sub
            moleg.BuySell = BuySell.Buy
            Refresh()
            RaiseEvent Changed(Me, System.EventArgs.Empty)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub btnSell_Click(sender As Object, e As System.EventArgs) Handles btnSell.Click
        Try

            If moleg.BuySell = BuySell.Sell Then Exit Sub
            moleg.BuySell = BuySell.Sell
            Refresh()
            RaiseEvent Changed(Me, System.EventArgs.Empty)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


    Private Sub btnTheo_Click(sender As System.Object, e As System.EventArgs) Handles btnTheo.Click
        Try

            Dim oStaticPrices As New frmStaticPriceLevels
            ' The popup is anchored at the screen position of the theo button. A chosen price
            ' comes back through UpdateTheoTicks, not through this call.
            oStaticPrices.Display(Me.ParentForm, Market, moleg.TheoPrice, New Rectangle(Me.PointToScreen(btnTheo.Location), btnTheo.Size), New Action(Of Price?)(AddressOf UpdateTheoTicks), 3, Nothing, False, False, True, False, True, RoundingStyle.Always)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub btnTheoUp_Click(sender As System.Object, e As System.EventArgs) Handles btnTheoUp.Click
        Try

            ' GetValueOrDefault means a leg with no theo price steps one increment up from the
            ' default Price value.
            moleg.TheoPrice = moleg.TheoPrice.GetValueOrDefault.AddIncrements(Market, 1D)
            Refresh()
            RaiseEvent Changed(Me, System.EventArgs.Empty)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub btnTheoDown_Click(sender As System.Object, e As System.EventArgs) Handles btnTheoDown.Click
        Try

            moleg.TheoPrice = moleg.TheoPrice.GetValueOrDefault.AddIncrements(Market, -1D)
            Refresh()
            RaiseEvent Changed(Me, System.EventArgs.Empty)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub bbQuantityDown_Click(sender As Object, e As EventArgs) Handles bbQuantityDown.Click
        Try

            ' Quantity has a floor of 1: 2 steps down to 1, and further clicks do nothing. The up
            ' button has no ceiling.
            If moleg.Quantity <= 1 Then Exit Sub
            moleg.Quantity -= 1

            Refresh()
            RaiseEvent Changed(Me, System.EventArgs.Empty)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
    Private Sub bbQuantityUp_Click(sender As Object, e As EventArgs) Handles bbQuantityUp.Click
        Try

            moleg.Quantity += 1

            Refresh()
            RaiseEvent Changed(Me, System.EventArgs.Empty)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Overrides Sub Refresh()
        MyBase.Refresh()
        Try

            lblLegQuantity.Text = moleg.Quantity.ToString

            Dim sDescription As String = ""
            Dim sBuySell As String = ""
            ' When the bid and offer background colours are identical, colour cannot show the
            ' side. The localized side name is then prefixed, e.g. a sell leg reads as the Sell
            ' resource text followed by " - ".
            If Theme.Instance.Styles.BidDisplay.BackColor.Equals(Theme.Instance.Styles.OfferDisplay.BackColor) Then
                sBuySell = ResourceManager.GetResourceString(Me.GetType, moleg.BuySell.ToString) & " - "
            End If

            ' Option legs show contract ID and short market description. Others show description
            ' and ratio, e.g. description "Leg A" with ratio 2 gives "Leg A x 2".
            Select Case moleg.FutureOption
                Case OptionsMath.FutureOptionType.O
                    sDescription = String.Format("{0}{1} {2}", sBuySell, Market.Contract.ContractID, Market.Display.ShortDescription(False))
                Case Else
                    sDescription = String.Format("{0}{1} x {2}", sBuySell, moleg.Description, moleg.LegRatio)
            End Select

            lblDescription.Text = sDescription

            btnTheo.Text = Price.ToDisplay(Market, moleg.TheoPrice)

            ' The else branch resets only the back colour and leaves the fore colour as set by the
            ' last buy or sell state.
            If moleg IsNot Nothing AndAlso moleg.BuySell = BuySell.Buy Then
                Me.BackColor = Theme.Instance.Styles.BidDisplay.BackColor
                Me.ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
            ElseIf moleg IsNot Nothing AndAlso moleg.BuySell = BuySell.Sell Then
                Me.BackColor = Theme.Instance.Styles.OfferDisplay.BackColor
                Me.ForeColor = Theme.Instance.Styles.SharedBidOfferDisplay.FontColor
            Else
                Me.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
            End If


            lblDescription.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
            btnBuy.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
            btnBuy.MouseOverBackcolor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
            btnBuy.MouseDownBackcolor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
            ' Buy and sell button text takes the alternate back colours of the bid and offer
            ' styles, so the buttons keep their side colours on a flat background.
            btnBuy.ForeColor = Theme.Instance.Styles.BidDisplay.AlternateBackColor
            btnSell.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
            btnSell.MouseOverBackcolor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
            btnSell.MouseDownBackcolor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
            btnSell.ForeColor = Theme.Instance.Styles.OfferDisplay.AlternateBackColor


        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Callback from the price popup. A Nothing value leaves the leg untouched and raises no
    ''' Changed event.
    ''' </summary>
    Private Sub UpdateTheoTicks(ByVal NewPrice As Price?)
        If NewPrice.HasValue Then
            moleg.TheoPrice = NewPrice
            Refresh()
            RaiseEvent Changed(Me, System.EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Raised after every change to the leg and the matching Refresh, with this editor as sender.
    ''' </summary>
    Public Event Changed(ByVal sender As Object, ByVal e As EventArgs)
End Class
End Namespace
