Imports System.Windows.Forms
Imports DALLEDEX.APIPlus
Imports DALLEDEX.OptionsMath

Namespace ModelManagement.GridEditors

    ''' <summary>
    ''' Small popup that moves a profile's volatility knots. In Manual mode it shows the crux
    ''' volatility; in Straddle mode the at-the-money straddle price. OK shifts every knot by the
    ''' volatility change the entered value asks for (for a straddle, the volatility it implies at
    ''' the at-the-money strike less the curve's volatility there).
    ''' </summary>
    Friend Class KnotsEditorPopupForm
        Inherits Form

        ''' <summary>
        ''' Manual edits the crux volatility itself. Straddle edits the at-the-money straddle price,
        ''' which is turned back into a volatility on OK.
        ''' </summary>
        Public Enum KnotEditorMode
            Manual
            Straddle
        End Enum

        Private ReadOnly moProfile As VolatilityProfileBase
        ''' <summary>
        ''' Used only in Straddle mode to convert between cash and display prices. With Nothing, the
        ''' field starts blank and OK is refused.
        ''' </summary>
        Private ReadOnly moMarket As Market
        Private ReadOnly mdblATMCash As Double?
        ''' <summary>
        ''' The strike and the ATM cash are passed together to the curve and to the model, both to
        ''' price the shown straddle and to imply a volatility from the entered one.
        ''' </summary>
        Private ReadOnly mdblStrikeCash As Double?
        Private ReadOnly meMode As KnotEditorMode
        Private ReadOnly txtValue As New TextBox
        Private ReadOnly lblValue As New Label
        Private ReadOnly btnOK As New Button
        Private ReadOnly btnCancel As New Button

        Public Sub New(ByVal poProfile As VolatilityProfileBase, ByVal poMarket As Market, ByVal pdblATMCash As Double?, ByVal pdblStrikeCash As Double?, ByVal peMode As KnotEditorMode)
            moProfile = poProfile
            moMarket = poMarket
            mdblATMCash = pdblATMCash
            mdblStrikeCash = pdblStrikeCash
            meMode = peMode

            FormBorderStyle = FormBorderStyle.FixedToolWindow
            ShowInTaskbar = False
            ClientSize = New Size(200, 58)
            Text = If(peMode = KnotEditorMode.Straddle, "ATM Straddle", "Volatility")
            lblValue.SetBounds(4, 8, 80, 20)
            lblValue.Text = Text
            txtValue.SetBounds(88, 5, 108, 20)
            btnOK.SetBounds(40, 30, 75, 24)
            btnOK.Text = "OK"
            btnCancel.SetBounds(121, 30, 75, 24)
            btnCancel.Text = "Cancel"
            ' Only Cancel closes through its own DialogResult. OK has none, so the form stays open
            ' until btnOK_Click accepts the value.
            btnCancel.DialogResult = DialogResult.Cancel
            AcceptButton = btnOK
            CancelButton = btnCancel
            Controls.AddRange(New Control() {lblValue, txtValue, btnOK, btnCancel})
            AddHandler btnOK.Click, AddressOf btnOK_Click

            ' Shows the current value, so OK on unchanged text moves the knots by almost nothing.
            ' For example, a crux of 0.23456 shows as 0.2346, which shifts every knot by about
            ' 0.00004.
            txtValue.Text = GetValueText()
        End Sub

        ''' <summary>The curve's volatility at the at-the-money strike.</summary>
        Private Function GetATMVolatility() As Double?
            ' This curve volatility prices the shown straddle and is the baseline subtracted in
            ' Straddle mode.
            Return moProfile.VolCalc.GetVolatility(mdblStrikeCash, mdblATMCash)
        End Function

        Private Function GetValueText() As String
            If meMode = KnotEditorMode.Manual Then
                Dim ldblCrux As Double? = moProfile.VolCalc.GetCruxVolatility()
                Return If(ldblCrux.HasValue, ldblCrux.Value.ToString("0.####"), "")
            End If
            ' The straddle is priced at the curve's current ATM volatility, then converted from
            ' cash to a price and on to display text.
            Dim ldblStraddle As Double? = moProfile.Model.GetStraddleCash(mdblATMCash, mdblStrikeCash, GetATMVolatility(), False)
            If Not ldblStraddle.HasValue OrElse moMarket Is Nothing Then Return ""
            Return Price.ToDisplay(moMarket, Price.FromCash(moMarket, ldblStraddle.Value))
        End Function

        ''' <summary>
        ''' The volatility change the text asks for, or Nothing when it is not a value (or no
        ''' volatility can be implied from it).
        ''' </summary>
        Friend Function GetVolatilityIncrement(ByVal text As String) As Double?
            ' In Manual mode the increment is the entered value less the crux. For example, a crux
            ' of 0.25 and an entry of 0.28 give +0.03 to every knot.
            If meMode = KnotEditorMode.Manual Then
                Dim ldblNew As Double
                Dim ldblCrux As Double? = moProfile.VolCalc.GetCruxVolatility()
                If Not ldblCrux.HasValue OrElse Not Double.TryParse(text, ldblNew) Then Return Nothing
                Return ldblNew - ldblCrux.Value
            End If
            ' The text must be numeric before it is converted from display text to a price and
            ' then to cash.
            If moMarket Is Nothing OrElse String.IsNullOrWhiteSpace(text) OrElse Not IsNumeric(text) Then Return Nothing
            Dim ldblStraddleCash As Double = CDbl(Price.ToCash(moMarket, Price.FromDisplay(moMarket, text)))
            Dim ldblImplied As Double? = moProfile.Model.GetImpliedVolatility(mdblATMCash, mdblStrikeCash, ldblStraddleCash, False)
            Dim ldblCurrent As Double? = GetATMVolatility()
            If Not ldblImplied.HasValue OrElse Not ldblCurrent.HasValue Then Return Nothing
            ' For example, an implied volatility of 0.31 against a curve value of 0.29 shifts
            ' every knot by +0.02.
            Return ldblImplied.Value - ldblCurrent.Value
        End Function

        ''' <summary>
        ''' With text that gives no increment, the text is selected and the popup stays open.
        ''' Otherwise every knot is shifted and DialogResult OK closes it.
        ''' </summary>
        Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs)
            Dim ldblIncrement As Double? = GetVolatilityIncrement(txtValue.Text)
            If Not ldblIncrement.HasValue Then
                txtValue.SelectAll()
                Return
            End If
            moProfile.VolCalc.IncrementKnotsVolatility(ldblIncrement)
            DialogResult = DialogResult.OK
        End Sub

    End Class

End Namespace
