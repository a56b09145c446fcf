Imports DALLEDEX.T4Screen2.OptionStrategies
Imports DALLEDEX.T4Screen2.OptionSheet

Namespace OptionStrategySolver

    ''' <summary>
    ''' One leg of the solver: the leg's market, its side (click to turn), its ratio, and for a
    ''' futures leg the leg price and delta; the cross removes the leg. Changed is raised when the
    ''' side, ratio, price or delta change, Remove when the cross is clicked.
    ''' </summary>
    Friend Class StrategyLegEditor
        Inherits UserControl

        Public Event Changed(ByVal sender As Object, ByVal e As System.EventArgs)
        Public Event Remove(ByVal sender As Object, ByVal e As System.EventArgs)

        Private ReadOnly moLeg As StrategyLegBase
        Private ReadOnly meInitialBuySell As BuySell
        Private ReadOnly miInitialRatio As Integer

        Private WithEvents btnBuySell As New Button With {.FlatStyle = FlatStyle.Flat, .Width = 44, .Dock = DockStyle.Left}
        Private WithEvents nudRatio As New NumericUpDown With {.Minimum = 1, .Maximum = 1000, .Width = 50, .Dock = DockStyle.Left}
        Private ReadOnly lblMarket As New Label With {.AutoSize = False, .AutoEllipsis = True, .TextAlign = ContentAlignment.MiddleLeft, .Dock = DockStyle.Fill}
        Private WithEvents txtPrice As New TextBox With {.Width = 70, .Dock = DockStyle.Right}
        Private WithEvents txtDelta As New TextBox With {.Width = 50, .Dock = DockStyle.Right}
        Private ReadOnly lblTheo As New Label With {.AutoSize = False, .Width = 70, .TextAlign = ContentAlignment.MiddleRight, .Dock = DockStyle.Right}
        Private WithEvents btnRemove As New Button With {.Text = "X", .FlatStyle = FlatStyle.Flat, .Width = 24, .Dock = DockStyle.Right}

        Private mbUpdating As Boolean = False

        Public Sub New(ByVal market As APIPlus.Market, ByVal buysell As BuySell, ByVal ratio As Integer, ByVal futurespricescope As APIPlus.FuturesPriceCalculationScopeType, ByVal legprice As Price?, ByVal legdelta As String)
            meInitialBuySell = buysell
            miInitialRatio = Math.Max(1, ratio)
            If OptionsMath.Util.Modeling.GetFutureOption(market.ContractType) = OptionsMath.FutureOptionType.Futures Then
                moLeg = New StrategyFutureLeg(market, buysell, miInitialRatio, futurespricescope, legprice, legdelta)
            Else
                moLeg = New StrategyOptionLeg(market, buysell, miInitialRatio, futurespricescope)
            End If

            Height = 24
            ' Docked controls are laid out from the last added, so the fill label goes first.
            Controls.Add(lblMarket)
            Controls.Add(txtPrice)
            Controls.Add(txtDelta)
            Controls.Add(lblTheo)
            Controls.Add(btnRemove)
            Controls.Add(nudRatio)
            Controls.Add(btnBuySell)
            ' Leg price and delta are the futures leg's own; an option leg is priced by the model.
            txtPrice.Visible = moLeg.IsFuture
            txtDelta.Visible = moLeg.IsFuture
            RefreshLeg()
        End Sub

        ''' <summary>The leg this editor edits.</summary>
        Public ReadOnly Property Leg As StrategyLegBase
            Get
                Return moLeg
            End Get
        End Property

        ''' <summary>Starts loading and calculating the leg on the solver's timer.</summary>
        Public Sub Init(ByVal timer As CalculationTimer)
            moLeg.Init(timer)
        End Sub

        ''' <summary>Puts the side and ratio back to those the editor was made with.</summary>
        Public Sub Reset()
            moLeg.BuySell = meInitialBuySell
            moLeg.Ratio = miInitialRatio
            RefreshLeg()
        End Sub

        ''' <summary>
        ''' The row grows with its font (the solver gives the legs the tab display font): a button whose
        ''' text line does not fit draws no text, and the 10-point font in the 24-pixel row left the
        ''' Buy/Sell and remove buttons blank.
        ''' </summary>
        Protected Overrides Sub OnFontChanged(e As System.EventArgs)
            MyBase.OnFontChanged(e)
            Height = Math.Max(24, Font.Height + 10)
        End Sub

        Public Overrides Sub Refresh()
            RefreshLeg()
            MyBase.Refresh()
        End Sub

        ''' <summary>The width that shows every part of the editor and the whole market text.</summary>
        Public Function GetPreferredWidth() As Integer
            Dim width As Integer = TextRenderer.MeasureText(lblMarket.Text, lblMarket.Font).Width + lblMarket.Padding.Horizontal + 8
            For Each c As Control In Controls
                If c IsNot lblMarket AndAlso c.Visible Then width += c.Width
            Next
            Return width
        End Function

        Private Sub RefreshLeg()
            mbUpdating = True
            Try
                Select Case moLeg.BuySell
                    Case BuySell.Buy
                        btnBuySell.Text = "Buy"
                        btnBuySell.ForeColor = Color.Blue
                    Case BuySell.Sell
                        btnBuySell.Text = "Sell"
                        btnBuySell.ForeColor = Color.Red
                    Case Else
                        btnBuySell.Text = "-"
                        btnBuySell.ForeColor = ForeColor
                End Select
                nudRatio.Value = Math.Max(nudRatio.Minimum, Math.Min(nudRatio.Maximum, moLeg.Ratio))
                lblMarket.Text = moLeg.DescriptionFull
                If moLeg.TheoPrice.HasValue Then
                    lblTheo.Text = moLeg.DisplayTheo
                Else
                    lblTheo.Text = ""
                End If
                If moLeg.IsFuture Then
                    If Not txtPrice.Focused Then txtPrice.Text = If(moLeg.LegPrice.HasValue, Price.ToDisplay(moLeg.Market, moLeg.LegPrice), "")
                    If Not txtDelta.Focused Then txtDelta.Text = moLeg.LegDelta
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            Finally
                mbUpdating = False
            End Try
        End Sub

        Private Sub btnBuySell_Click(sender As Object, e As System.EventArgs) Handles btnBuySell.Click
            moLeg.BuySell = If(moLeg.BuySell = BuySell.Buy, BuySell.Sell, BuySell.Buy)
            RefreshLeg()
            RaiseEvent Changed(Me, System.EventArgs.Empty)
        End Sub

        Private Sub nudRatio_ValueChanged(sender As Object, e As System.EventArgs) Handles nudRatio.ValueChanged
            If mbUpdating Then Return
            moLeg.Ratio = CInt(nudRatio.Value)
            RaiseEvent Changed(Me, System.EventArgs.Empty)
        End Sub

        Private Sub txtPrice_Validated(sender As Object, e As System.EventArgs) Handles txtPrice.Validated
            If mbUpdating Then Return
            Dim newPrice As Price? = Nothing
            If txtPrice.Text.Trim <> "" Then
                newPrice = Price.FromDisplay(moLeg.Market, txtPrice.Text.Trim)
                If Not newPrice.HasValue Then
                    RefreshLeg()
                    Return
                End If
            End If
            moLeg.LegPrice = newPrice
            RefreshLeg()
            RaiseEvent Changed(Me, System.EventArgs.Empty)
        End Sub

        Private Sub txtDelta_Validated(sender As Object, e As System.EventArgs) Handles txtDelta.Validated
            If mbUpdating Then Return
            moLeg.LegDelta = txtDelta.Text.Trim
            RaiseEvent Changed(Me, System.EventArgs.Empty)
        End Sub

        Private Sub btnRemove_Click(sender As Object, e As System.EventArgs) Handles btnRemove.Click
            RaiseEvent Remove(Me, System.EventArgs.Empty)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then moLeg.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
