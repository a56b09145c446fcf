''' <summary>
''' The keyboard of a window (frmCore): Ctrl+key and Alt+key go to the window's handlers, a plain
''' key goes to OnKey unless a text field has the focus, and Print Screen copies the window's image
''' to the clipboard. The window supplies what its orders need through the Get callbacks.
''' </summary>
Public Class HotKeyController

    ''' <summary>What a window trades with: set by windows that take orders from the keyboard.</summary>
    Public Class OrderSubmitConfig
        Public ReadOnly TradingEnabled As Boolean
        Public ReadOnly Position As APIPlus.Position
        Public ReadOnly Volume As Integer
        Public ReadOnly PriceType As PriceType
        Public ReadOnly OrderLink As OrderLink
        Public ReadOnly IsTrailing As Boolean
        Public ReadOnly IsGTC As Boolean
        Public ReadOnly IsMaxShow As Boolean

        Public Sub New(ByVal pbTradingEnabled As Boolean, ByVal poPosition As APIPlus.Position, ByVal piVolume As Integer, ByVal pePriceType As PriceType, ByVal peOrderLink As OrderLink, ByVal pbIsTrailing As Boolean, ByVal pbIsGTC As Boolean, ByVal pbIsMaxShow As Boolean)
            TradingEnabled = pbTradingEnabled
            Position = poPosition
            Volume = piVolume
            PriceType = pePriceType
            OrderLink = peOrderLink
            IsTrailing = pbIsTrailing
            IsGTC = pbIsGTC
            IsMaxShow = pbIsMaxShow
        End Sub
    End Class

    ''' <summary>Set once Core has initialised the print screen facility.</summary>
    Public Shared PrintScreenEnabled As Boolean = False

    Public OnKey As Func(Of Keys, Boolean)
    Public OnControlAndKey As Func(Of Keys, Boolean)
    Public OnAltAndKey As Func(Of Keys, Boolean)
    Public OnSetOrderType As Func(Of PriceType, Boolean, OrderLink, Boolean, Boolean, Boolean, Boolean)
    Public GetOrderSubmitConfig As Func(Of OrderSubmitConfig)
    Public GetOrder As Func(Of APIPlus.Order)
    Public GetContract As Func(Of APIPlus.Contract)
    Public GetAccount As Func(Of APIPlus.Account)

    Private ReadOnly moForm As Form

    Public Sub New(ByVal poForm As Form)
        moForm = poForm
    End Sub

    ''' <summary>Keys with Ctrl or Alt, and Print Screen; True when the window handled it.</summary>
    Public Function ProcessCmdKey(ByVal peKeyData As Keys) As Boolean
        Dim leKey As Keys = peKeyData And Keys.KeyCode
        Dim leModifiers As Keys = peKeyData And Keys.Modifiers
        If leKey = Keys.ControlKey OrElse leKey = Keys.Menu OrElse leKey = Keys.ShiftKey Then Return False

        If leKey = Keys.PrintScreen AndAlso PrintScreenEnabled Then
            Return CopyFormImage()
        End If
        Select Case leModifiers
            Case Keys.Control
                If OnControlAndKey IsNot Nothing Then Return OnControlAndKey(leKey)
            Case Keys.Alt
                If OnAltAndKey IsNot Nothing Then Return OnAltAndKey(leKey)
        End Select
        Return False
    End Function

    ''' <summary>A plain key, not typed into a text field.</summary>
    Public Function ProcessKeyDown(ByVal peKeyCode As Keys, ByVal peModifiers As Keys) As Boolean
        If peModifiers <> Keys.None OrElse OnKey Is Nothing Then Return False
        If IsTextInputFocused() Then Return False
        Return OnKey(peKeyCode)
    End Function

    Public Function ProcessKeyUp(ByVal peKeyCode As Keys, ByVal peModifiers As Keys) As Boolean
        Return False
    End Function

    Private Function IsTextInputFocused() As Boolean
        Dim loControl As Control = If(moForm IsNot Nothing, moForm.ActiveControl, Nothing)
        While TypeOf loControl Is ContainerControl AndAlso DirectCast(loControl, ContainerControl).ActiveControl IsNot Nothing
            loControl = DirectCast(loControl, ContainerControl).ActiveControl
        End While
        Return TypeOf loControl Is TextBoxBase OrElse TypeOf loControl Is ComboBox OrElse TypeOf loControl Is NumericUpDown
    End Function

    Private Function CopyFormImage() As Boolean
        If moForm Is Nothing OrElse moForm.Width <= 0 OrElse moForm.Height <= 0 Then Return False
        Try
            ' Taken from the screen, as File > Print Screen does: Mono's DrawToBitmap clips to the window's own
            ' bounds and so draws nothing of a window away from the screen's corner.
            CopyScreenToClipboard(moForm.Bounds)
            Return True
        Catch ex As Exception
            Trace.WriteLine("HotKeyController Error: " & ex.ToString, "Error")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies an area of the screen to the clipboard. The bitmap stays undisposed: Mono reads the
    ''' image only when another program pastes it.
    ''' </summary>
    Friend Shared Sub CopyScreenToClipboard(ByVal poBounds As Rectangle)
        Dim loBitmap As New Bitmap(poBounds.Width, poBounds.Height)
        Using loGraphics As Graphics = Graphics.FromImage(loBitmap)
            loGraphics.CopyFromScreen(poBounds.Location, Point.Empty, poBounds.Size)
        End Using
        Clipboard.SetImage(loBitmap)
    End Sub
End Class
