' Shows a popup column of clickable cash prices for one market, centred on a starting price, and
' reports the price the user picks back to the grid editor. The caller's action passed to the
' constructor is expected to call Init, which stores the market, level count, increment and
' special-button mode and sets the centre price. SetValue or the paging and special buttons then
' move the centre and call UpdateDisplay, which rebuilds the price buttons. A press and release on
' the same button stores its price in moPrice and closes the form, and GetValue converts moPrice
' back to cash.
Imports System.ComponentModel
Imports DALLEDEX.APIPlus.MotiveForce
Imports DALLEDEX.T4Grid.UserEdit.Editors
Imports DALLEDEX.T4Grid.UserEdit
Imports DALLEDEX.APIPlus
Imports System.Runtime.InteropServices
Imports T4.Chart
Imports DALLEDEX.OptionsMath
Imports T4.Grid


''' <summary>
''' CashPriceEditorPopupForm
''' </summary>
''' <remarks></remarks>
Public Class CashPriceEditorPopupForm
    Inherits frmThemePopup
    Implements IPopupEditorForm

    ''' <summary>
    ''' Selects what btnSpecial does; None matches no case in Init, so the button keeps the text and
    ''' visibility set by the designer.
    ''' </summary>
    Public Enum SpecialButtonType
        None = 0
        Live = 1
        Mid = 2
        ATMStrike = 3
    End Enum

    ''' <summary>
    ''' Construct a Price Edit Popup
    ''' </summary>
    ''' <param name="initializeaction"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal initializeaction As Action(Of CashPriceEditorPopupForm))
        ' Without this action Init would never run, leaving moMarket and the centre price unset,
        ' so construction is refused outright.
        If (initializeaction Is Nothing) Then
            Throw New System.Exception("CashPriceEditorPopupForm::Init initializeaction cannot be nothing")
        End If

        ' This call is required by the designer.
        InitializeComponent()
        ' Layout stays suspended while the caller's action runs, so sizes and text set in Init are
        ' laid out together when ResumeLayout is reached.
        MyBase.SuspendLayout()
        MyBase.AutoScaleMode = Windows.Forms.AutoScaleMode.None
        MyBase.Padding = New Padding(0)
        MyBase.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        MyBase.ControlBox = False
        MyBase.StartPosition = FormStartPosition.Manual
        MyBase.ShowInTaskbar = False
        Me.Text = ""
        Me.tsPrices.Renderer = StandardRenderer.DefaultRenderer
        initializeaction(Me)
        ' Add any initialization after the InitializeComponent() call.
        MyBase.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Only the height is used: it becomes the height of each price button, 20 pixels once Init has
    ''' run.
    ''' </summary>
    Private moPriceScrRect As New Rectangle(0, 0, 0, 0)
    Private moPrice As New System.Nullable(Of Price)
    Private miPriceLevels As Integer = 0
    Private miPriceItemCount As Integer
    ''' <summary>
    ''' Init overwrites this default with the mode the caller passes.
    ''' </summary>
    Private meSpecialButton As SpecialButtonType = SpecialButtonType.Live
    Private moFont As Font


    ''' <summary>
    ''' Initialize the Price Edit Popup
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Init(ByVal poMarket As DALLEDEX.APIPlus.Market, ByVal pdblDefaultCash As Double,
                           Optional ByVal piPriceLevels As Integer = 3,
                           Optional ByVal pintIncrement As Integer = 1,
                           Optional ByVal peSpecialButton As SpecialButtonType = SpecialButtonType.Live)
        Try
            miPriceLevels = piPriceLevels
            mintIncrement = pintIncrement
            meSpecialButton = peSpecialButton
            moMarket = poMarket
            If (poMarket IsNot Nothing) Then
                ' The starting cash value is rounded down to a price of the market, so every
                ' button lies on the same grid; with no market the centre price stays empty and
                ' UpdateDisplay adds no buttons.
                moCenterPrice = Price.FromCash(poMarket, pdblDefaultCash).RoundDown(moMarket)
            End If

            moPriceScrRect = New Rectangle(0, 0, 60, 20)
            Select Case peSpecialButton
                Case SpecialButtonType.Mid
                    btnSpecial.Text = "Mid"
                    btnSpecial.Visible = True
                Case SpecialButtonType.Live
                    btnSpecial.Text = "Live"
                    btnSpecial.Visible = True
                Case SpecialButtonType.ATMStrike
                    btnSpecial.Text = "ATM"
                    btnSpecial.Visible = True
            End Select
            ' The form stays hidden until the editor framework shows it.
            MyBase.Visible = False
        Catch ex As Exception
            Trace.WriteLine("frmPriceConfirm::Display Error: " & ex.ToString, "Error")
        End Try
    End Sub


    Dim mintIncrement As Integer

    ''' <summary>
    ''' Size and fill the toolstrip for the current centerd price and increments
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateDisplay()
        ' Handlers are detached before Clear so that no discarded button keeps a link to this
        ' form.
        Try
            For Each oBtn As ToolStripItem In tsPrices.Items
                RemoveHandler oBtn.MouseDown, AddressOf Me.PriceMouseDown
                RemoveHandler oBtn.MouseUp, AddressOf Me.PriceMouseUp
            Next

            tsPrices.Items.Clear()
            ' One row per level above the centre, one per level below, plus the centre itself: 3
            ' levels give 7 rows.
            miPriceItemCount = (miPriceLevels * 2) + 1

            Dim oBtnMid As ToolStripItem = Nothing
            'here we need to figure out how much space we must use to 
            Dim poGraphics As Drawing.Graphics = CreateGraphics()
            Dim oMaxPrice As System.Nullable(Of Price) = moCenterPrice.GetValueOrDefault.AddIncrements(moMarket, miPriceLevels * mintIncrement)
            Dim lng As Integer = poGraphics.MeasureString(Price.ToDisplay(moMarket, oMaxPrice), tsPrices.Font).Width + 1
            poGraphics.Dispose()
            Dim intButtonWidth As Integer = lng
            Dim intButtonHeight As Integer = moPriceScrRect.Height
            Dim intTotalHeight As Integer = intButtonHeight * miPriceItemCount
            ' Button width follows the form's current width less two pixels, and the resize below
            ' adds the two back, so the form keeps the width it already has.
            intButtonWidth = Me.Width - 2
            intTotalHeight = intButtonHeight * miPriceItemCount
            intButtonHeight = Int(intTotalHeight / (miPriceItemCount))


            ' With 7 rows of 20 pixels the toolstrip is 140 high, and the form adds the bottom
            ' panel and two pixels of border to that.
            Me.Size = New Size((intButtonWidth) + 2, (intTotalHeight) + pnlBottom.Height + 2)
            tsPrices.Size = New Drawing.Size((intButtonWidth), (intTotalHeight))
            tsPrices.Location = New Drawing.Point(0, 0)

            'find default Button
            Dim oBtnDefault As ToolStripItem = Nothing


            If (moCenterPrice.HasValue) Then
                Dim oBtnPrice As System.Nullable(Of Price) = Nothing

                ' Rows run from the highest price down: with 3 levels and an increment of 2, the
                ' top row is the centre plus 6 increments and the bottom row the centre minus 6.
                For i As Integer = miPriceLevels To -miPriceLevels Step -1
                    oBtnPrice = moCenterPrice.GetValueOrDefault.AddIncrements(moMarket, i * mintIncrement)
                    oBtnMid = tsPrices.Items.Add(Price.ToDisplay(moMarket, oBtnPrice), Nothing)
                    AddHandler oBtnMid.MouseDown, AddressOf Me.PriceMouseDown
                    AddHandler oBtnMid.MouseUp, AddressOf Me.PriceMouseUp
                    With oBtnMid
                        ' The Tag carries the row's price, and PriceMouseUp reads the chosen value
                        ' from it.
                        .Tag = oBtnPrice
                        .Margin = New Padding(0)
                        .Padding = New Padding(0)
                        .AutoSize = False
                        .ToolTipText = ""
                        .Size = New Size(intButtonWidth, intButtonHeight)
                    End With

                    If (i = 0) Then
                        'make mid
                        oBtnDefault = oBtnMid
                    End If
                Next
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' MouseDown over a price button
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private moMouseDownItem As ToolStripButton
    Private Sub PriceMouseDown(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' Remembers which button was pressed so that a release can be matched to it.
            moMouseDownItem = CType(sender, System.Windows.Forms.ToolStripButton)
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' MouseUp over a price button
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub PriceMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            Dim oItem As ToolStripButton = CType(sender, System.Windows.Forms.ToolStripButton)
            ' A release counts only on the button that was pressed; pressing one row and releasing
            ' over another selects nothing.
            If (oItem IsNot Nothing) AndAlso (oItem Is moMouseDownItem) Then
                Dim oPrice As System.Nullable(Of Price) = oItem.Tag
                ' A row without a price leaves moPrice as it was, but the form still closes.
                If (oPrice.HasValue) Then
                    moPrice = oPrice
                End If

                Me.Close()
            End If

            ' Cleared after every release so that a later release cannot match an earlier press.
            moMouseDownItem = Nothing
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


    Private Sub bbClose_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub


    Private moMarket As Market
    Private moCenterPrice As System.Nullable(Of Price)




    ''' <summary>
    ''' Move the center price up by the number of items
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub bbPriceUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles bbPriceUp.Click
        ' Shifts the centre by a whole page: with 3 levels and an increment of 1 it moves 7
        ' increments, so the new bottom row sits one increment above the old top row. An empty
        ' centre starts from the default Price.
        moCenterPrice = moCenterPrice.GetValueOrDefault().AddIncrements(moMarket, ((miPriceLevels * 2) + 1) * mintIncrement)
        UpdateDisplay()
    End Sub

    ''' <summary>
    ''' Move the center price down by the number of items
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub bbDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles bbDown.Click
        ' Mirrors paging up, moving the centre down by a full page of rows.
        moCenterPrice = moCenterPrice.GetValueOrDefault().AddIncrements(moMarket, -((miPriceLevels * 2) + 1) * mintIncrement)
        UpdateDisplay()
    End Sub

    ''' <summary>
    ''' show the current special button
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnBottom_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles btnSpecial.MouseUp
        Try
            Select Case meSpecialButton
                ' Live clears the market's UserStaticPrice and closes without changing moPrice.
                Case SpecialButtonType.Live
                    If (moMarket IsNot Nothing) Then
                        moMarket.UserStaticPrice = New System.Nullable(Of Price)
                    End If

                    Me.Close()

                ' Mid recentres the list on the market's at-the-money cash value, rounded down to
                ' a price, with no alignment to strikes; when no such value exists nothing
                ' changes.
                Case SpecialButtonType.Mid
                    If (moMarket IsNot Nothing) Then
                        Dim odblATMStrike As System.Nullable(Of Double) = modOptions.GetAtTheMoneyCash(moMarket, FuturesPriceCalculationType.BestChange, FuturesPriceCalculationScopeType.ContractMonth)
                        If (odblATMStrike.HasValue) Then
                            Dim oATMStrike As Price = Price.FromCash(moMarket, odblATMStrike.Value).RoundDown(moMarket)
                            moCenterPrice = oATMStrike
                            UpdateDisplay()
                        End If
                    End If
                Case SpecialButtonType.ATMStrike
                    If (moMarket IsNot Nothing) Then
                        Dim odblATMStrike As System.Nullable(Of Double) = modOptions.GetAtTheMoneyCash(moMarket, FuturesPriceCalculationType.BestChange, FuturesPriceCalculationScopeType.ContractMonth)
                        If (odblATMStrike.HasValue) Then
                            Dim oATMStrike As Price = Price.FromCash(moMarket, odblATMStrike.Value).RoundDown(moMarket)
                            ' The rounded price is turned back into cash so that the test against
                            ' the strike step below is done in cash.
                            Dim odblATMStrikeCash As Decimal = oATMStrike.ToCash(moMarket)
                            'now we need to roll up/down until we find a strike that is evenly divisible
                            Dim oValidStrike As Price
                            ' The test is repeated at most mintIncrement + 1 times. If one
                            ' increment were 0.25 cash, with an increment of 4 and a reference
                            ' ratio of 1, the step is 1.00, and 101.50 would rise through 101.75
                            ' to 102.00 and stop there.
                            For i As Integer = 0 To mintIncrement
                                ' Not applies to the whole comparison, so the value moves up only
                                ' while the cash is not a whole multiple of the increment step
                                ' times the strike reference ratio.
                                If Not Convert.ToDouble(odblATMStrikeCash) Mod (Convert.ToDouble(Price.IncrementsToCash(moMarket, mintIncrement)) * moMarket.Contract.Details.Strike.ReferenceRatio) = 0 Then
                                    odblATMStrikeCash += Price.IncrementsToCash(moMarket, moMarket.Contract.Details.Strike.ReferenceRatio)
                                Else
                                    Exit For
                                End If
                            Next
                            ' The aligned cash is turned back into a rounded-down price and
                            ' becomes the new centre.
                            oValidStrike = Price.FromCash(moMarket, odblATMStrikeCash).RoundDown(moMarket)
                            moCenterPrice = oValidStrike
                            UpdateDisplay()
                        End If
                    End If
            End Select
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#Region " IPriceEditPopup Interface Methods "

    Public Function ContainsExPoint(ByVal pt As System.Drawing.Point) As Boolean Implements IPopupEditorForm.ContainsExPoint
        ' Returns False for every point.
        Return False
    End Function

    Public Function GetValue() As Object Implements IPopupEditorForm.GetValue
        Try
            ' Returns the cash value of the chosen price; if the conversion throws, the error is
            ' traced and Nothing is returned.
            GetValue = Price.ToCash(moMarket, moPrice)
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
            GetValue = Nothing
        End Try
    End Function

    Public ReadOnly Property PopupResult() As PopupResult Implements IPopupEditorForm.PopupResult
        Get
            ' Reports NoChanges in every case, whatever the user picked.
            Return T4Grid.UserEdit.Editors.PopupResult.NoChanges
        End Get
    End Property

    Public Sub SetValue(ByVal val As Object) Implements IPopupEditorForm.SetValue
        Try
            If moMarket IsNot Nothing AndAlso val IsNot Nothing Then
                ' DirectCast succeeds only if val holds a boxed Double; any other type throws, and
                ' the catch below traces the error.
                Dim oDouble As Double = DirectCast(val, Double)
                moPrice = Price.FromCash(moMarket, oDouble)
                ' A zero price is still stored in moPrice but leaves the centre where Init put it;
                ' any other price recentres the list on it.
                If moPrice.HasValue AndAlso Not moPrice.Value = 0 Then
                    moCenterPrice = moPrice.Value.RoundDown(moMarket)
                End If

                ' Runs only when a market and a value are both present; otherwise the buttons are
                ' left as they were.
                UpdateDisplay()
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Event ValueUpdated As System.EventHandler Implements IPopupEditorForm.ValueUpdated

#End Region

End Class
