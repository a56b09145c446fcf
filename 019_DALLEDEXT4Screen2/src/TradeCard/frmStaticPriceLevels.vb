Imports DALLEDEX.APIPlus

Namespace TradeCard

    ''' <summary>How the starting price is placed on the market's ticks before the levels are listed.</summary>
    Public Enum RoundingStyle
        ''' <summary>The price is listed as it is, the levels a whole number of ticks from it.</summary>
        Never
        ''' <summary>The price is rounded to the nearest tick first.</summary>
        Always
    End Enum

    ''' <summary>
    ''' A small price ladder beside a button: the price and a number of tick levels above and below
    ''' it. The picked price goes to the callback. It closes on a pick, on Escape or when it loses
    ''' the focus.
    ''' </summary>
    Public Class frmStaticPriceLevels
        Inherits Form

        Private WithEvents lstPrices As ListBox
        Private moMarket As APIPlus.Market
        Private moCallback As Action(Of Price?)
        Private mblnCloseOnSelect As Boolean = True

        Public Sub New()
            FormBorderStyle = FormBorderStyle.None
            ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual
            KeyPreview = True
            lstPrices = New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = True, .BorderStyle = BorderStyle.FixedSingle}
            Controls.Add(lstPrices)
        End Sub

        ''' <summary>
        ''' Shows piPriceLevels levels each side of poPrice beside poScreenRect (to its right when
        ''' pblnToolsRight, else to its left; over it when pblnShiftOutside is off).
        ''' </summary>
        Public Sub Display(ByVal pOwner As Form, ByVal poMarket As APIPlus.Market, ByVal poPrice As Price?, ByVal poScreenRect As Rectangle,
                           ByVal poCallback As Action(Of Price?), Optional ByVal piPriceLevels As Integer = 3, Optional ByVal poFont As Font = Nothing,
                           Optional ByVal pblnToolsRight As Boolean = False, Optional ByVal pblnShiftOutside As Boolean = False,
                           Optional ByVal pblnLocateMouse As Boolean = False, Optional ByVal pblnEnforceScreenBounds As Boolean = False,
                           Optional ByVal pblnCloseOnSelect As Boolean = True, Optional ByVal peRounding As RoundingStyle = RoundingStyle.Always)
            If poMarket Is Nothing Then Exit Sub
            moMarket = poMarket
            moCallback = poCallback
            mblnCloseOnSelect = pblnCloseOnSelect
            If poFont IsNot Nothing Then lstPrices.Font = poFont

            Dim loCentre As Price = If(poPrice, New Price(0D))
            If peRounding = RoundingStyle.Always Then loCentre = loCentre.RoundToNearest(poMarket)
            lstPrices.Items.Clear()
            For liLevel As Integer = piPriceLevels To -piPriceLevels Step -1
                lstPrices.Items.Add(New PriceLevel(loCentre.AddIncrements(poMarket, liLevel), poMarket))
            Next
            lstPrices.SelectedIndex = piPriceLevels

            ClientSize = New Size(Math.Max(poScreenRect.Width, 90), lstPrices.ItemHeight * lstPrices.Items.Count + 4)
            Dim loLocation As Point
            If pblnLocateMouse Then
                loLocation = New Point(Cursor.Position.X - Width \ 2, Cursor.Position.Y - Height \ 2)
            ElseIf pblnShiftOutside OrElse pblnToolsRight Then
                loLocation = New Point(If(pblnToolsRight, poScreenRect.Right, poScreenRect.Left - Width), poScreenRect.Top + poScreenRect.Height \ 2 - Height \ 2)
            Else
                loLocation = New Point(poScreenRect.Left, poScreenRect.Top + poScreenRect.Height \ 2 - Height \ 2)
            End If
            If pblnEnforceScreenBounds Then
                Dim loArea As Rectangle = Screen.GetWorkingArea(loLocation)
                loLocation.X = Math.Max(loArea.Left, Math.Min(loLocation.X, loArea.Right - Width))
                loLocation.Y = Math.Max(loArea.Top, Math.Min(loLocation.Y, loArea.Bottom - Height))
            End If
            Location = loLocation
            Show(pOwner)
            lstPrices.Focus()
        End Sub

        Private Sub Pick()
            Dim loLevel As PriceLevel = TryCast(lstPrices.SelectedItem, PriceLevel)
            If loLevel Is Nothing Then Exit Sub
            If moCallback IsNot Nothing Then moCallback(loLevel.Price)
            If mblnCloseOnSelect Then Close()
        End Sub

        Private Sub lstPrices_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lstPrices.MouseClick
            Pick()
        End Sub

        Private Sub frmStaticPriceLevels_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
            Select Case e.KeyCode
                Case Keys.Enter
                    Pick()
                    e.Handled = True
                Case Keys.Escape
                    Close()
                    e.Handled = True
            End Select
        End Sub

        Private Sub frmStaticPriceLevels_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Deactivate
            Close()
        End Sub

        ''' <summary>One line of the list: the price shown in the market's format.</summary>
        Private Class PriceLevel
            Public ReadOnly Price As Price
            Private ReadOnly msText As String

            Public Sub New(ByVal poPrice As Price, ByVal poMarket As APIPlus.Market)
                Price = poPrice
                msText = DALLEDEX.Price.ToDisplay(poMarket, poPrice)
            End Sub

            Public Overrides Function ToString() As String
                Return msText
            End Function
        End Class

    End Class

End Namespace
