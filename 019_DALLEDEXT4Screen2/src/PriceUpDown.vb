' Provides a spinner for entering a price in a given Market's format. Assigning Market sets the
' decimal places, step and range, and enables the control. The current price is kept in moPrice
' and reaches Text only through SetPrice, which rounds it down to the market. GetPrice reparses
' Text when the user has typed something different. The up, down, page and mouse-wheel actions
' step moPrice by market increments, and every setter and stepping method must run on the GUI
' thread.
Imports DALLEDEX.APIPlus

Public Class PriceUpDown

    Public Sub New()
        InitializeComponent()
    End Sub

    Private moMarket As Market

    Public Property Market() As Market
        Get
            Return moMarket
        End Get
        Set(ByVal value As Market)
            If InvokeRequired Then
                Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            End If

            ' Reassigning the same market does nothing, while Nothing disables the control and
            ' leaves the previous range in place.
            If Not moMarket Is value Then
                moMarket = value

                If moMarket Is Nothing Then
                    Enabled = False
                Else
                    Enabled = True
                    Select Case moMarket.PriceCode
                        ' For these price codes the range comes from the market's decimals. With
                        ' Decimals 2, sNines is "999999.99", so Maximum is 999999.99 and Minimum
                        ' is 0, or -999999.99 when the market has a strategy type. With 0 decimals
                        ' the bound is plain 999999.
                        Case "", "0", "I0", "I1", "I2", "I3", "I4", "I5", "I6", "I7", "I8", "I9"
                            DecimalPlaces = moMarket.Decimals
                            Dim sNines As String = StrDup(DecimalPlaces, "9")
                            If sNines = "" Then
                                sNines = "999999"
                            Else
                                sNines = "999999." & sNines
                            End If
                            Increment = moMarket.MinPriceIncrement
                            Minimum = IIf(moMarket.StrategyType = StrategyType.None, 0, "-" & sNines)
                            Maximum = sNines

                        ' Any other price code steps in whole units within plus or minus 999999,
                        ' with the same zero floor for markets that have no strategy type.
                        Case Else
                            DecimalPlaces = 0
                            Increment = 1
                            Minimum = IIf(moMarket.StrategyType = StrategyType.None, 0, -999999)
                            Maximum = 999999

                    End Select
                End If
            End If
        End Set
    End Property

    Private moPrice As Price?

    Public Function GetPrice() As Price?
        If moMarket Is Nothing Then
            Return Nothing
        End If

        ' The cached price is reused only while Text still shows exactly its formatted form.
        ' Otherwise the typed text is parsed and stored through SetPrice, and the parsed value is
        ' returned before SetPrice's rounding.
        If moMarket IsNot Nothing AndAlso Price.ToDisplay(moMarket, moPrice).CompareTo(Text) <> 0 Then
            Dim poPrice As Price? = Price.FromDisplay(moMarket, Text)
            SetPrice(poPrice)
            Return poPrice
        Else
            Return moPrice
        End If
    End Function

    Public Sub SetPrice(ByVal poPrice As Price?)
        If InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        End If

        ' A Nothing price leaves both moPrice and Text unchanged, so this method cannot clear the
        ' control.
        If poPrice.HasValue Then
            moPrice = poPrice.GetValueOrDefault().RoundDown(moMarket)
            Text = Price.ToDisplay(moMarket, moPrice)
        End If
    End Sub

    Public Function IsPriceValid() As Boolean
        If moMarket Is Nothing Then
            Return False
        End If

        Dim poPrice As Price? = Price.FromDisplay(moMarket, Text)

        ' Valid only when Text survives a parse-and-format round trip unchanged and the parsed
        ' price passes the market's own check.
        Return Text = Price.ToDisplay(moMarket, poPrice) AndAlso poPrice.GetValueOrDefault().IsValid(moMarket)
    End Function

    Public Overrides Sub DownButton()
        If InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        End If

        If moMarket IsNot Nothing Then
            ' Steps from moPrice, or from a default Price when none is set, not from typed text,
            ' and the base stepping is not called. The whole text is then selected so the next
            ' keystroke replaces it.
            SetPrice(moPrice.GetValueOrDefault().AddIncrements(moMarket, -1))
            Me.Select(0, Text.Length)
        End If
    End Sub


    Public Sub PageDownButton()
        If InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        End If

        If moMarket IsNot Nothing Then
            ' Page steps move ten market increments instead of one.
            SetPrice(moPrice.GetValueOrDefault().AddIncrements(moMarket, -10))
            Me.Select(0, Text.Length)
        End If
    End Sub

    Public Overrides Sub UpButton()
        If InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        End If

        If moMarket IsNot Nothing Then
            SetPrice(moPrice.GetValueOrDefault().AddIncrements(moMarket, 1))
            Me.Select(0, Text.Length)
        End If
    End Sub

    Public Sub PageUpButton()
        If InvokeRequired Then
            Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        End If

        If moMarket IsNot Nothing Then
            SetPrice(moPrice.GetValueOrDefault().AddIncrements(moMarket, 10))
            Me.Select(0, Text.Length)
        End If
    End Sub

    Protected Overrides Sub UpdateEditText()
        MyBase.UpdateEditText()
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Each wheel event moves one increment whatever the delta's size, and the base wheel
        ' handling is not called.
        If (e.Delta > 0) Then
            UpButton()
        ElseIf (e.Delta < 0) Then
            DownButton()
        End If
    End Sub
End Class
