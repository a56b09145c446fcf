''' <summary>Placing the pad's popups (activation, market on close) on the screen; the market-on-close text.</summary>
Partial Public Module modGlobal

    ''' <summary>
    ''' Where a popup of the given size opens at the requested point (just below its button) so that
    ''' it stays on that point's screen: moved left to fit, and above the button (of height
    ''' poButton.Height) when there is no room below.
    ''' </summary>
    Public Function GetBestDisplayLocation(ByVal poPoint As Point, ByVal poSize As Size, ByVal poButton As Rectangle) As Point
        Dim loArea As Rectangle = Screen.FromPoint(poPoint).WorkingArea
        Dim liX As Integer = poPoint.X
        Dim liY As Integer = poPoint.Y
        If liX + poSize.Width > loArea.Right Then liX = loArea.Right - poSize.Width
        If liY + poSize.Height > loArea.Bottom Then liY = poPoint.Y - poButton.Height - poSize.Height
        If liX < loArea.Left Then liX = loArea.Left
        If liY < loArea.Top Then liY = loArea.Top
        Return New Point(liX, liY)
    End Function

    ''' <summary>
    ''' The lines the pad shows for a market-on-close order: how many orders, and when the first and
    ''' the last go out (seconds before the close).
    ''' </summary>
    Public Function BuildMOCDisplay(ByVal piStartSeconds As Integer, ByVal piEndSeconds As Integer, ByVal piNumberOfOrders As Integer) As String()
        Return New String() {
            String.Format(ResourceManager.GetResourceString(GetType(MarketOnClose), "Market On Close: {0} orders"), piNumberOfOrders),
            String.Format(ResourceManager.GetResourceString(GetType(MarketOnClose), "First {0} s, last {1} s before the close"), piStartSeconds, piEndSeconds)
        }
    End Function

End Module
