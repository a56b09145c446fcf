''' <summary>
''' The front-end's dialogs: the ones that open its own windows (order details, price ladder
''' confirmation, the strategy trade card, a sound file) and, under the same name, the client
''' API's message dialogs (APIPlus.Dialogs), which this module stands in front of.
''' </summary>
Public Module Dialogs

#Region " The client API's dialogs "
    Public Function TryGetFormCenterOnDesktop(ByVal form As Form, ByRef center As Point) As Boolean
        Return APIPlus.Dialogs.TryGetFormCenterOnDesktop(form, center)
    End Function

    Public Sub Tip(ByVal owner As Form, ByVal text As String, ByVal interval As Integer)
        APIPlus.Dialogs.Tip(owner, text, interval)
    End Sub

    Public Function Confirm(ByVal owner As Form, ByVal location As Point, ByVal text As String, ByVal title As String, Optional ByVal locatemouse As Boolean = False, Optional ByVal important As Boolean = False, Optional ByVal okonly As Boolean = False, Optional ByVal topbar As Boolean = False, Optional ByVal maxwidth As Integer = -1, Optional ByRef pblnSuppress As Boolean? = Nothing) As Boolean
        Return APIPlus.Dialogs.Confirm(owner, location, text, title, locatemouse, important, okonly, topbar, maxwidth, pblnSuppress)
    End Function

    Public Function LoginMsgBox(ByVal owner As Form, ByVal message As String, ByVal title As String, Optional ByVal sURL As String = "", Optional ByVal bHideImage As Boolean = False) As DialogResult
        Return APIPlus.Dialogs.LoginMsgBox(owner, message, title, sURL, bHideImage)
    End Function
#End Region

    ''' <summary>Confirm called without a location (the owner's centre): the same as ConfirmSmall.</summary>
    Public Function Confirm(ByVal owner As Form, ByVal text As String, ByVal title As String, Optional ByVal locatemouse As Boolean = False, Optional ByVal important As Boolean = False, Optional ByVal okonly As Boolean = False, Optional ByVal topbar As Boolean = False, Optional ByVal maxwidth As Integer = -1) As Boolean
        Return ConfirmSmall(owner, text, title, locatemouse, important, okonly, topbar, maxwidth)
    End Function

    ''' <summary>The confirmation at the owner's centre (a short message box with no location of its own).</summary>
    Public Function ConfirmSmall(ByVal owner As Form, ByVal text As String, ByVal title As String, Optional ByVal locatemouse As Boolean = False, Optional ByVal important As Boolean = False, Optional ByVal okonly As Boolean = False, Optional ByVal topbar As Boolean = False, Optional ByVal maxwidth As Integer = -1) As Boolean
        Dim loCenter As Point = Point.Empty
        If owner IsNot Nothing Then TryGetFormCenterOnDesktop(owner, loCenter)
        Return Confirm(owner, loCenter, text, title, locatemouse, important, okonly, topbar, maxwidth)
    End Function

    ''' <summary>The order's details, history and fills in their own window.</summary>
    Public Sub DisplayOrderDetails(ByVal poCore As Core, ByVal poOrder As APIPlus.Order, ByVal psTitle As String)
        If poOrder Is Nothing Then Exit Sub
        Dim lfrm As New frmOrderDetails(poCore)
        lfrm.Display(poOrder, psTitle)
    End Sub

    ''' <summary>
    ''' A single order at a price: with pbConfirm the price ladder opens over the clicked cell to
    ''' confirm or move the price, otherwise the order goes at once.
    ''' </summary>
    Public Function PriceConfirm(ByVal poOwner As Form, ByVal poMarket As APIPlus.Market, ByVal poPrice As Price?, ByVal poPriceScrRect As Rectangle, ByVal poOrderSubmit As APIPlus.OrderSubmit, ByVal piPriceLevels As Integer, ByVal poFont As Font, ByVal pbToolsRight As Boolean, ByVal pbConfirm As Boolean) As Boolean
        If poOrderSubmit Is Nothing Then Return False
        If pbConfirm Then
            Dim lfrm As New frmPriceConfirm
            If Not lfrm.Display(poOwner, poMarket, poPrice, poPriceScrRect, poOrderSubmit, piPriceLevels, poFont, pbToolsRight) Then Return False
            ' Display only lays the ladder out: it is shown here until a price is clicked or it is closed.
            lfrm.ShowDialog(poOwner)
            lfrm.Dispose()
            Return True
        End If
        Dim leResult As OrderSendResult = GlobalCore.SubmitOrder(poOwner, poOrderSubmit)
        Return leResult <> OrderSendResult.NotSent AndAlso leResult <> OrderSendResult.Failed
    End Function

    ''' <summary>The trade card of a strategy (one line a leg) at the location; modal when pbModal.</summary>
    Friend Function StrategyConfirm(ByVal poStrategy As OptionStrategies.StrategyItem, ByVal pbModal As Boolean, ByVal poLocation As Point) As Boolean
        If poStrategy Is Nothing Then Return False
        Dim lfrm As New TradeCard.frmTradeCard
        For Each loLeg As OptionStrategies.StrategyLegBase In poStrategy.Legs
            Dim leKind As OptionsMath.FutureOptionType = If(TypeOf loLeg Is OptionStrategies.StrategyOptionLeg, OptionsMath.FutureOptionType.Option, OptionsMath.FutureOptionType.NONE)
            Dim ldDelta As Double = 1
            If Not Double.TryParse(loLeg.LegDelta, ldDelta) Then ldDelta = 1
            lfrm.AddLeg(loLeg.Market, loLeg.Ratio, loLeg.TheoPrice, loLeg.Market.Display.Description(), loLeg.BuySell, leKind, ldDelta)
        Next
        If pbModal Then
            If Not poLocation.IsEmpty Then
                lfrm.StartPosition = FormStartPosition.Manual
                lfrm.Location = poLocation
            End If
            Return lfrm.ShowDialog() = DialogResult.OK
        End If
        Return lfrm.Display(poLocation)
    End Function

    ''' <summary>Asks for a .wav file (starting in the program's sound folder); the current name when cancelled.</summary>
    Public Function OpenSoundFile(ByVal poOwner As Form, ByVal psCurrent As String) As String
        Using loDialog As New OpenFileDialog With {.Filter = "Wav (*.wav)|*.wav", .DefaultExt = "wav", .CheckFileExists = True}
            If Not String.IsNullOrEmpty(psCurrent) AndAlso IO.File.Exists(psCurrent) Then
                loDialog.InitialDirectory = IO.Path.GetDirectoryName(psCurrent)
                loDialog.FileName = IO.Path.GetFileName(psCurrent)
            ElseIf IO.Directory.Exists(Audio_Path()) Then
                loDialog.InitialDirectory = Audio_Path()
            End If
            If loDialog.ShowDialog(poOwner) = DialogResult.OK Then Return loDialog.FileName
        End Using
        Return psCurrent
    End Function
End Module
