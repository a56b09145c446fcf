' A user control that shows an editable limit price under a resource-driven label. It passes the
' stop price and buy/sell side through unchanged. Init stores the stop price and side, loads the
' market and limit price into the numeric editor, and colours the control from the current theme.
' The properties report these values back through IPriceConfirmParam, so they stay Nothing until
' Init has run.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.Plugin

Partial Public Class StopLimitParam
	Implements IPriceConfirmParam

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()
		' This must run after InitializeComponent, because that call creates lblLimit.
		InitializeScreenText()
		Me.MinimumSize = New Size(78, 20)
	End Sub

	Protected Sub InitializeScreenText()
        lblLimit.Text = ResourceManager.GetResourceString(Me.GetType, "SL", ResourceStringFormatType.GENERAL_LETTER_CAPTION)
	End Sub

	Private moStopPrice As Price? = Nothing
    Private moLimitPrice As Price? = Nothing
    Private meBuySell As BuySell = Nothing

    Public Sub Init(ByVal poMarket As Price.IMarketConversion, ByVal poLimitPrice As Price?, ByVal poStopPrice As Price?, ByVal peBuySell As BuySell) Implements IPriceConfirmParam.Init
        Try
            ' No editor exists for the stop price, so StopPrice returns exactly this argument.
            moStopPrice = poStopPrice
            meBuySell = peBuySell
            numLimit.Market = poMarket
            numLimit.Value = poLimitPrice

            ' With bid/offer styling, only the editor is tinted by side. Otherwise the whole
            ' control takes the flat display colours.
            If Theme.Instance.Styles.TicketsUseBidOffer Then
                Dim loBackColor As Color = Color.Empty
                Dim loForeColor As Color = Color.Empty

                ' Any side other than Buy gets the sell colours.
                If Me.meBuySell = BuySell.Buy Then
                    loBackColor = Theme.Instance.Styles.BuyOrderTicketDisplay.BackColor
                    loForeColor = Theme.Instance.Styles.BuyOrderTicketDisplay.FontColor
                Else
                    loBackColor = Theme.Instance.Styles.SellOrderTicketDisplay.BackColor
                    loForeColor = Theme.Instance.Styles.SellOrderTicketDisplay.FontColor
                End If

                numLimit.BackColorDynamic = loBackColor
                numLimit.BorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
                numLimit.ForeColor = loForeColor
            Else
                Me.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor
                Me.ForeColor = Theme.Instance.Styles.FlatStyleDisplay.FontColor
            End If
        Catch ex As Exception
            ' Exceptions are traced and swallowed, so a failed Init can leave some fields set and
            ' others not.
            TraceException(TraceLevel.Error, ex)
        End Try
	End Sub

	Public ReadOnly Property LimitPrice() As Price? Implements IPriceConfirmParam.LimitPrice
		Get
            ' This reads the editor, so it reflects user edits rather than the value passed to
            ' Init.
            Return numLimit.ValueAsPrice
		End Get
	End Property

	Public ReadOnly Property StopPrice() As Price? Implements IPriceConfirmParam.StopPrice
		Get
			Return moStopPrice
		End Get
	End Property

    Public ReadOnly Property BuySell() As BuySell Implements IPriceConfirmParam.BuySell
        Get
            Return meBuySell
        End Get
    End Property
End Class
