' Shows a set of option and future legs as editor controls, totals the option legs into a strategy
' premium and net cash, and submits every leg as a pit order for the chosen account. Callers add
' legs through AddLeg and then call Display, which fills the totals before showing the form. The
' quantity picker, each leg's Changed event and the flip button all rewrite leg state and then
' call UpdateStrategyPrem again. The shared moLegEditors list drives the display, the quantity
' updates and the submission.
Option Strict On
Option Explicit On

Imports DALLEDEX.APIPlus

Namespace TradeCard
Friend Class frmTradeCard
    Inherits frmTheme

    ''' <summary>
    ''' Editors in the order they were added; each one is also placed in pnlLegs, so this list and
    ''' the panel hold the same legs.
    ''' </summary>
    Private moLegEditors As New List(Of TradeCardLegEditor)
    ''' <summary>
    ''' When True, LegEditor_Changed returns at once without recalculating.
    ''' </summary>
    Private mbIsDisposed As Boolean = False

    ''' <summary>
    ''' Wraps the account search combo; the submit handler takes its account from TryGetAccount.
    ''' </summary>
    Private WithEvents moAccountComboController As AccountComboController

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()


        ' Add any initialization after the InitializeComponent() call.
        Init()

        InitText()
    End Sub

    Private Sub InitText()
        Text = ResourceManager.GetResourceString(Me.GetType, "Pit Trade")

        btnCancel.Text = ResourceManager.GetResourceString(Me.GetType, "Cancel")

        btnSubmitTrade.Text = ResourceManager.GetResourceString(Me.GetType, "Submit")


        lblQuantity.Text = ResourceManager.GetResourceString(Me.GetType, "Q :")

        lblRatioPrem.Text = ResourceManager.GetResourceString(Me.GetType, "P :")

        lblNetCash.Text = ResourceManager.GetResourceString(Me.GetType, "N$ :")

        ' The value labels stay blank until UpdateStrategyPrem finds at least one option leg.
        lblRatioPremValue.Text = ""
        lblNetCashValue.Text = ""


        btnFlipBuySell.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Flip the buys and sells of the legs.")
        ' Each tooltip appears only when the global ShowTooltips option is on at the time the form
        ' is built.
        btnFlipBuySell.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips

        btnCancel.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Cancel and do not submit.")
        btnCancel.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips


        btnSubmitTrade.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Submit to fills")
        btnSubmitTrade.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips

        lblQuantity.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Total quantity for the strategy")
        lblQuantity.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips

        lblRatioPrem.ToolTipText = ResourceManager.GetResourceString(Me.GetType, " Strategy's price")
        lblRatioPrem.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips

        lblRatioPremValue.ToolTipText = ResourceManager.GetResourceString(Me.GetType, " Strategy's price")
        lblRatioPremValue.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips


        lblNetCash.ToolTipText = ResourceManager.GetResourceString(Me.GetType, " Strategy's net cash")
        lblNetCash.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips

        lblNetCashValue.ToolTipText = ResourceManager.GetResourceString(Me.GetType, " Strategy's net cash")
        lblNetCashValue.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips


        npStrategyQuantity.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Select total quantity")
        npStrategyQuantity.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
    End Sub

    Private Sub Init()
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable

        If Not Me.DesignMode Then
            ' The custom renderers are assigned only at run time; in design mode the strips keep
            ' their default renderer.
            tsTools.Renderer = APIPlus.StandardRenderer.DefaultBorderlessLabelRenderer
            tsControls.Renderer = APIPlus.StandardRenderer.DefaultBorderlessLabelRenderer
            tsNets.Renderer = APIPlus.StandardRenderer.DefaultBorderlessLabelRenderer
        End If

        tsTools.ShowItemToolTips = False

        ' The controller works with the combo's search box and the focus text box; group accounts
        ' are allowed, and the flag is set before Init runs.
        moAccountComboController = New AccountComboController(tscboAccount.AccountSearch, txtFocus.TextBox)
        moAccountComboController.ExcludeGroupAccounts = False
        moAccountComboController.Init()


        btnFlipBuySell.ImageResource = PngResource.FlipBuySell

        lblQuantity.ForeColor = Color.DarkGray
        lblNetCash.ForeColor = Color.DarkGray
        lblRatioPrem.ForeColor = Color.DarkGray

        tsControls.ShowItemToolTips = False
        tsNets.ShowItemToolTips = False

        tsTools.ShowItemToolTips = False
        ' A minimum of 1 keeps every leg quantity from becoming zero. Each text change recomputes
        ' all leg quantities and the totals.
        npStrategyQuantity.NumPicker.Minimum = 1
        AddHandler npStrategyQuantity.NumPicker.TextChanged, AddressOf UpdateAllLegsQuantity
    End Sub

    ''' <summary>
    ''' Computes the totals before showing the form. The location is applied after Show, and an
    ''' empty point keeps the default position. Returns False if anything throws, after the
    ''' exception is traced.
    ''' </summary>
    Public Function Display(ByVal location As Point) As Boolean
        Dim bResult As Boolean = False
        Try
            UpdateStrategyPrem()
            Me.Show()
            If Not location.IsEmpty Then
                Me.Location = location
            End If

            bResult = True
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Only option legs count toward the totals. Each leg adds its sign times ratio times cash
    ''' value. Example: a Buy leg with ratio 1 at cash 100 and a Sell leg with ratio 2 at cash 40
    ''' give 100 − 80 = 20, shown as Dr. With quantity 5 the net cash is $100 Dr.
    ''' </summary>
    Private Sub UpdateStrategyPrem()
        Try

            Dim dStrategyPrem As Double = 0
            Dim sStrategyPrice As String = Nothing

            Dim dPositionNetCash As Double = 0
            Dim dNoNetCash As Double = 0
            Dim sNetCashText As String = Nothing
            Dim orderMarket As Market = Nothing
            Dim quantity As Integer = CInt(npStrategyQuantity.NumPicker.Value)

            Dim sDr As String = ResourceManager.GetResourceString(Me.GetType, "Dr")
            Dim sCr As String = ResourceManager.GetResourceString(Me.GetType, "Cr")


            For Each loLegEditor As TradeCardLegEditor In moLegEditors
                If loLegEditor.Leg.FutureOption = OptionsMath.FutureOptionType.Option Then 'exclude futures
                    With loLegEditor
                        ' The sign comes from CInt(BuySell), and AddLeg rejects legs whose value
                        ' is 0. The premium ignores the quantity, while the net cash line below
                        ' scales by it.
                        dStrategyPrem += CDbl(CInt(.Leg.BuySell) * .Leg.LegRatio * Price.ToCash(.Market, .Leg.TheoPrice))
                        dNoNetCash += CDbl(CInt(.Leg.BuySell) * .Leg.LegRatio * quantity * Price.ToCash(.Market, .Leg.TheoPrice))

                        ' Prices are formatted with the first option leg's market, even if later
                        ' legs use other markets.
                        If orderMarket Is Nothing Then
                            orderMarket = .Market
                        End If
                    End With

                End If

            Next

            ' A total of exactly zero, or a negative one, is labelled Cr.
            sStrategyPrice = If(dStrategyPrem > 0, sDr, sCr)
            sNetCashText = If(dNoNetCash > 0, sDr, sCr)

            Dim absStrategyPrem As Double = System.Math.Abs(dStrategyPrem)


            ' Put the prices into the display.
            If orderMarket IsNot Nothing Then
                ' The absolute cash premium is converted back to price units for display. Net cash
                ' is shown as whole dollars. With no option legs, both labels keep their previous
                ' text.
                lblRatioPremValue.Text = String.Format("{0} {1}", Price.ToDisplay(orderMarket, Price.FromCash(orderMarket, CDec(absStrategyPrem))), sStrategyPrice)
                lblNetCashValue.Text = String.Format("${0:0} {1}", Math.Abs(dNoNetCash), sNetCashText)
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")

        End Try
    End Sub

    ''' <summary>
    ''' Legs with a non-positive ratio, no theo price or a zero buy/sell value are dropped without
    ''' any message. The leg delta defaults to 1.
    ''' </summary>
    Public Sub AddLeg(ByVal poMarket As Market, ByVal ratio As Integer, ByVal theo As Price?, ByVal description As String, ByVal buysell As BuySell, ByVal futureoption As OptionsMath.FutureOptionType, Optional ByVal legdelta As Double = 1)

        Try
            If ratio > 0 AndAlso theo.HasValue AndAlso CInt(buysell) <> 0 Then


                Dim leg As New TradeCardLegEditor(poMarket, ratio, theo, description, buysell, futureoption, legdelta)
                AddHandler leg.Changed, AddressOf LegEditor_Changed
                moLegEditors.Add(leg)
                pnlLegs.Controls.Add(leg)
                leg.Dock = DockStyle.Top
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Option legs get the strategy quantity times LegRatio. Future legs get the strategy quantity
    ''' times OriginalRatio, rounded by CInt. Legs of any other type keep their quantity. Each
    ''' editor is refreshed before the totals are recomputed.
    ''' </summary>
    Private Sub UpdateAllLegsQuantity(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            For Each editor As TradeCardLegEditor In moLegEditors
                If editor.Leg.FutureOption = OptionsMath.FutureOptionType.Option Then
                    editor.Leg.Quantity = CInt(npStrategyQuantity.NumPicker.Value) * editor.Leg.LegRatio
                ElseIf editor.Leg.FutureOption = OptionsMath.FutureOptionType.Future Then
                    editor.Leg.Quantity = CInt(npStrategyQuantity.NumPicker.Value * editor.Leg.OriginalRatio)
                End If
                editor.Refresh()
            Next

            UpdateStrategyPrem()
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Runs whenever a leg editor raises Changed, so edits inside a leg update the totals.
    ''' </summary>
    Private Sub LegEditor_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If mbIsDisposed Then Exit Sub
        Try

            UpdateStrategyPrem()
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Buy becomes Sell and a value of -1 becomes Buy; any other value is left as it is. The totals
    ''' are recomputed after each leg, so the labels match the final state only after the loop ends.
    ''' </summary>
    Private Sub btnFlipBuySell_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnFlipBuySell.MouseUp
        Try
            For Each userControl As TradeCardLegEditor In moLegEditors
                Dim loLeg As TradeCardLeg = userControl.Leg
                If loLeg.BuySell = BuySell.Buy Then
                    loLeg.BuySell = BuySell.Sell
                ElseIf CInt(loLeg.BuySell) = -1 Then
                    loLeg.BuySell = BuySell.Buy
                End If
                userControl.Refresh()
                UpdateStrategyPrem()
            Next

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
            Exit Sub
        End Try
    End Sub

    Private Sub btnCancel_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnCancel.MouseUp
        Me.Close()
    End Sub

    ''' <summary>
    ''' One pit order is added per leg, for that leg's market, side, quantity and theo price, and
    ''' the batch is submitted only if an account resolves. The form closes even when no account is
    ''' chosen. If an exception is thrown, it is traced and the form stays open.
    ''' </summary>
    Private Sub btnPitTrade_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnSubmitTrade.MouseUp
        Try

            Dim loAccount As Account = Nothing
            Dim loSubmit As OrderSubmit

            If moAccountComboController.TryGetAccount(loAccount) Then
                loSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.ScreenRight, OrderSourceMethod.Order)

                For Each userControl As TradeCardLegEditor In moLegEditors
                    Dim loLeg As TradeCardLeg = userControl.Leg
                    loSubmit.Add(loAccount, userControl.Market, loLeg.BuySell, PriceType.Pit, TimeType.None, loLeg.Quantity, loLeg.TheoPrice, New Price?, OpenClose.None, "", New Price?, Nothing, True, 0, "", 0)

                Next

                ' The form is passed as the first argument to GlobalCore.SubmitOrder, along with
                ' the batch built above.
                GlobalCore.SubmitOrder(Me, loSubmit, Nothing, False)
            End If
            Me.Close()
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
End Class
End Namespace
