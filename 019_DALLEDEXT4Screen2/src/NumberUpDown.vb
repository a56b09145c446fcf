''' <summary>
''' A numeric entry control that pairs a text box with a two-button arrow strip, keeping the number
''' within Minimum and Maximum and formatted to a set number of decimals. The Value setter is the
''' main path that writes formatted text and raises ValueChanged; Text, Decimals, Minimum, Maximum,
''' the arrow handlers and ProcessCmdKey all feed into it. Flags armed on Enter are consumed by the
''' first mouse down and up, so clicking into the box leaves the whole number selected. mblnIgnore
''' stops that select-all while the arrows hand focus back to the text box. Many setters throw when
''' called off the UI thread instead of marshalling.
''' </summary>
Public Class NumPicker2
    Inherits ctlCoreBase  

    'Observations 2015
    '****************** 
    '   Use Me.Invoke in set properties to prevent cross thread exceptions.
    '    and/or Control.InvokeRequired
    '   Classic example of trap:
    '    Don't use CoreSettings events to set the state of flags used by properties and events

#Region " Declarations "
    ''' <summary>
    ''' Raised only when the text box content actually changes: by the Value setter, by clearing to
    ''' Nothing, or by the Validating reformat.
    ''' </summary>
    Public Event ValueChanged(sender As Object, e As EventArgs)
    
    ''' <summary>
    ''' Used as the width of each arrow and as the square scale template in DisplayArrows.
    ''' </summary>
    Public Const DEF_HEIGHT As Integer = 20
    ''' <summary>
    ''' Used as the height of each arrow and as the Down arrow's top offset, so the two arrows stack
    ''' exactly into DEF_HEIGHT.
    ''' </summary>
    Public Const DEF_FONTSIZE As Integer = 10

    ''' <summary>
    ''' Raised from the text box GotFocus handler, except while mblnIgnore is set by an arrow step.
    ''' </summary>
    Public Event GotFocus(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Cached copy of the alignment; the getter returns this rather than reading the text box.
    ''' </summary>
    Private mwhaTextAlign As HorizontalAlignment

    ''' <summary>
    ''' Record the selection most recently applied by SelectAll or SelectNothing.
    ''' </summary>
    Private miSelStart As Integer
    Private miSelLen As Integer

    ''' <summary>
    ''' Set on Enter and cleared by the first MouseDown, which selects all.
    ''' </summary>
    Private mblnNewFocus As Boolean
    ''' <summary>
    ''' Cleared by the first MouseUp after Enter, which reapplies select-all if the click collapsed
    ''' the selection.
    ''' </summary>
    Private mblnNewFocusConfirm As Boolean = True

    Private mblnKeyboardEntry As Boolean

    ''' <summary>
    ''' Composite format applied by Value and Validating; Decimals rebuilds it, e.g. 2 gives
    ''' "{0:0.00}".
    ''' </summary>
    Private msDisplayFormat As String = "{0:0}"

    ''' <summary>
    ''' True only while an arrow step refocuses the text box, so its GotFocus handler neither
    ''' selects all nor raises GotFocus.
    ''' </summary>
    Private mblnIgnore As Boolean = False
    Private moType As Type

    ''' <summary>
    ''' The default range is 0 to 99999; a zero Minimum also means the minus key is swallowed in
    ''' KeyPress.
    ''' </summary>
    Private mdMaximum As Decimal = 99999
    Private mdMinimum As Decimal = 0D

#End Region


#Region " Constructor / Initialiser "
    ''' <summary>
    ''' Builds the designer parts, then sets border and padding through MyBase, because this class's
    ''' own BorderStyle and Padding ignore their value; the control draws its frame itself in
    ''' OnPaint.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()

        Me.SuspendLayout()

        ' Captures the designer alignment so the TextAlign getter is right before any set.
        mwhaTextAlign = Me.txtValue.TextAlign

        ' The frame is drawn at Width-1 and Height-1, so it must be repainted whenever the size
        ' changes.
        Me.SetStyle(ControlStyles.ResizeRedraw, True)

        Me.txtValue.TabStop = True
        Me.txtValue.TabIndex = 0


        MyBase.BorderStyle = Windows.Forms.BorderStyle.None
        MyBase.Padding = New System.Windows.Forms.Padding(1)

        Me.Value = 0R

        Me.ResumeLayout(False)

    End Sub

#End Region

#Region " Public properties / methods "

    ''' <summary>
    ''' Blocks typing only; the arrows and the Up/Down keys still change the value. Being read-only
    ''' also sends focus to the arrows and affects the border colour.
    ''' </summary>
    Public Property [ReadOnly]() As Boolean
        Get
            Return txtValue.ReadOnly
        End Get
        Set(value As Boolean)
            If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            Me.txtValue.ReadOnly = value
        End Set
    End Property

    ''' <summary>
    ''' The theme colour is used only when GlobalCore exists; otherwise light yellow is the
    ''' fallback.
    ''' </summary>
    Public Sub HighLight()
        If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        If GlobalCore IsNot Nothing Then
            Me.txtValue.BackColor = APIPlus.Theme.Instance.Styles.GridRowHighlightDisplay.BackColor
        Else
            Me.txtValue.BackColor = Color.LightYellow
        End If
    End Sub

    ''' <summary>
    ''' Restores the theme editor colour, or white when GlobalCore is absent.
    ''' </summary>
    Public Sub UnHighLight()
        If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        If GlobalCore IsNot Nothing Then
            Me.txtValue.BackColor = APIPlus.Theme.Instance.Styles.EditorDisplay.BackColor
        Else
            Me.txtValue.BackColor = Color.White
        End If
    End Sub

    ''' <summary>
    ''' The width left for the text after the arrows and padding, e.g. width 100, arrows 18, padding
    ''' 1+1 gives 80; the setter is the exact inverse.
    ''' </summary>
    Public Property TextFieldWidth() As Integer
        Get
            Return Me.Width - (Me.mbArrows.Width + Me.Padding.Left + Me.Padding.Right)
        End Get
        Set(value As Integer)
            If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            Me.Width = value + Me.Padding.Right + Me.Padding.Left + Me.mbArrows.Width
        End Set
    End Property

    Public Property TextAlign() As HorizontalAlignment
        Get
            Return Me.mwhaTextAlign
        End Get
        Set(value As HorizontalAlignment)
            If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            mwhaTextAlign = value
            Me.txtValue.TextAlign = mwhaTextAlign
        End Set
    End Property

    ''' <summary>
    ''' Raising Minimum pulls the current text up through Text and Value, e.g. "3" becomes "5" for
    ''' Minimum 5. Unparseable text counts as 0, so an empty box also becomes 5.
    ''' </summary>
    Public Property Minimum() As Decimal
        Get
            Return mdMinimum
        End Get
        Set(value As Decimal)
            If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            mdMinimum = value
            Dim dCheck As Decimal = 0.0D
            Decimal.TryParse(txtValue.Text, dCheck)
            If dCheck < mdMinimum Then
                Me.Text = mdMinimum.ToString
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lowering Maximum pulls the current text down the same way, e.g. "120" becomes "100" for
    ''' Maximum 100.
    ''' </summary>
    Public Property Maximum() As Decimal
        Get
            Return mdMaximum
        End Get
        Set(value As Decimal)
            If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            mdMaximum = value
            Dim dCheck As Decimal = 0.0D
            Decimal.TryParse(txtValue.Text, dCheck)
            If dCheck > mdMaximum Then
                Me.Text = mdMaximum.ToString
            End If
        End Set
    End Property

    Private Sub txtValue_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtValue.KeyPress

        ' A key is kept only if IsNumeric accepts the character, it is Backspace, it is the
        ' decimal separator in a picker with decimals (a price picker), or it is the minus sign in a
        ' picker whose Minimum is below zero; everything else is swallowed.
        If Not IsNumeric(e.KeyChar) AndAlso e.KeyChar <> Chr(Keys.Back) AndAlso
            Not (miDecimals > 0 AndAlso e.KeyChar.ToString() = Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator) AndAlso
            Not (mdMinimum < 0 AndAlso e.KeyChar.ToString() = Globalization.NumberFormatInfo.CurrentInfo.NegativeSign) Then
            ' Marking the key handled stops it reaching the text box, so the text and caret stay
            ' as they were.
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Puts the caret at the end with nothing selected. Arrow steps use it so repeated ticks don't
    ''' leave the number highlighted.
    ''' </summary>
    Public Sub SelectNothing()
        If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
        Me.miSelStart = Me.txtValue.Text.Length
        Me.miSelLen = 0
        Me.txtValue.SelectionStart = Me.miSelStart
        Me.txtValue.SelectionLength = Me.miSelLen
    End Sub

    Public Sub SelectAll()

        If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")

        ' A read-only box never shows a selection.
        If txtValue.ReadOnly Then
            SelectNothing()
        Else
            ' Skipped when the whole text is already selected, so repeated focus and mouse events
            ' don't reset it.
            If txtValue.SelectionLength <> txtValue.Text.Length Then
                Me.txtValue.SelectionStart = 0
                Me.txtValue.SelectionLength = txtValue.Text.Length
                Me.txtValue.SelectAll()
                Me.miSelStart = Me.txtValue.SelectionStart
                Me.miSelLen = Me.txtValue.SelectionLength
            End If
        End If
    End Sub


    Private Sub txtValue_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles txtValue.MouseDown

        ' Only the first click after entering selects all; later clicks position the caret
        ' normally.
        If mblnNewFocus Then
            Me.SelectAll()
            mblnNewFocus = False
        End If

    End Sub

    Private Sub txtValue_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles txtValue.MouseUp

        If mblnNewFocusConfirm Then
            mblnNewFocusConfirm = False
            ' Reselects only if the mouse-up left a partial selection or a bare caret.
            If txtValue.SelectionLength <> txtValue.Text.Length Then
                Me.SelectAll()
            End If
        End If
    End Sub


#End Region


#Region " Private methods "
    Private Sub txtValue_Enter(sender As Object, e As System.EventArgs) Handles txtValue.Enter
        ' Enter arms both flags for the mouse handlers that follow.
        mblnNewFocus = True
        mblnNewFocusConfirm = True
    End Sub

    Private Sub txtValue_GotFocus(sender As Object, e As System.EventArgs) Handles txtValue.GotFocus
        If Not mblnIgnore Then
            If Not txtValue.ReadOnly Then
                Me.SelectAll()
            Else
                ' A read-only box passes focus to the arrow strip and clears its selection.
                Me.mbArrows.Focus()
                SelectNothing()
            End If
            RaiseEvent GotFocus(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the arrow strip inside BeginUpdate/EndUpdate. Finally ensures EndUpdate runs even
    ''' if adding an item throws, and errors are traced, not rethrown. The item names "Up" and
    ''' "Down" are the keys matched by the click and tick handlers and by ProcessCmdKey.
    ''' </summary>
    Private Sub DisplayArrows()

        Me.mbArrows.BeginUpdate()

        Try

            Me.mbArrows.Clear()
            Me.mbArrows.TextAlign = ContentAlignment.MiddleCenter
            Me.mbArrows.Border = False

            Me.mbArrows.Width = 18
            Me.mbArrows.SetScaleBothTemplate(New Point(0, 0), New Size(DEF_HEIGHT, DEF_HEIGHT))

            ' Up occupies y 0 to 10 and Down y 10 to 20 of the 20 by 20 template, scaled both ways
            ' onto the 18-pixel strip.
            Dim oItem As MultiButtonItem = Me.mbArrows.Add("Up", New Rectangle(0, 0, NumPicker2.DEF_HEIGHT, DEF_FONTSIZE), MultiButtonItem.SpecialButtonType.Up, Nothing, CheckModeType.Undefined, False, MultiButtonItem.ScaleModeType.Both, True, False)
            oItem.SetBorders(False, False, False, True)

            oItem = Me.mbArrows.Add("Down", New Rectangle(0, DEF_FONTSIZE, NumPicker2.DEF_HEIGHT, DEF_FONTSIZE), MultiButtonItem.SpecialButtonType.Down, Nothing, CheckModeType.Undefined, False, MultiButtonItem.ScaleModeType.Both, True, False)
            oItem.SetBorders(True, False, False, True)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            Me.mbArrows.EndUpdate()
        End Try
    End Sub

    <System.ComponentModel.DefaultValue(False)>
    Public Overrides Property OverrideGlobalFlatStyle As Boolean
        Get
            Return MyBase.OverrideGlobalFlatStyle
        End Get
        Set(value As Boolean)
            ' Passed on to the arrows so both parts share one style.
            MyBase.OverrideGlobalFlatStyle = value
            Me.mbArrows.OverrideGlobalFlatStyle = value
            'Changes colours with and without override
            If GlobalCore IsNot Nothing AndAlso Not value Then
                txtValue.BackColor = APIPlus.Theme.Instance.Styles.EditorDisplay.BackColor
                txtValue.ForeColor = APIPlus.Theme.Instance.Styles.EditorDisplay.FontColor
            Else
                Me.txtValue.BackColor = SystemColors.Window
                Me.txtValue.ForeColor = SystemColors.WindowText
            End If
            Me.Invalidate(True)
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the format and then assigns Value to itself so the shown text is reformatted at
    ''' once, e.g. "3" becomes "3.00" for 2 decimals. Unparseable text reads as Nothing, so it is
    ''' cleared. A negative count makes the String constructor throw.
    ''' </summary>
    Public Property Decimals As Integer
        Get
            Return Me.miDecimals
        End Get
        Set(value As Integer)
            Me.miDecimals = value
            Dim sDecimals As New String("0"c, Me.miDecimals)
            msDisplayFormat = "{0:0." & sDecimals & "}"
            Me.Value = Me.Value
        End Set
    End Property

    ''' <summary>
    ''' The step added or subtracted by each arrow click, tick or Up/Down key.
    ''' </summary>
    Public Property Increment() As Decimal

        Get
            Return mdInterval
        End Get
        Set(value As Decimal)
            mdInterval = value
        End Set
    End Property
    ''' <summary>
    ''' The getter parses the text as Double, falls back to 0 when it can't, clamps to the range and
    ''' logs each fallback with a stack trace. The number is returned as a string, so "abc" with
    ''' Minimum 5 reads as "5". The setter sends any unparseable input through Value as 0, which is
    ''' then clamped.
    ''' </summary>
    Public Property Text() As String
        Get
            Dim dblValue As Double = 0R
            If Not Double.TryParse(txtValue.Text, dblValue) Then
                Trace.TraceError("NumPicker2::Text Cannot parse '{0}' to double, returning 0. StackTrace: {1}", txtValue.Text, Environment.StackTrace)
            End If
            If (dblValue > Me.Maximum) Then
                Trace.TraceError("NumPicker2::Text Value '{0}' > Maximum {1}, returning maximum. StackTrace: {2}", dblValue, Me.Maximum, Environment.StackTrace)
                dblValue = Me.Maximum
            ElseIf (dblValue < Me.Minimum) Then
                Trace.TraceError("NumPicker2::Text Value '{0}' < Minimum {1}, returning minimum. StackTrace: {2}", dblValue, Me.Minimum, Environment.StackTrace)
                dblValue = Me.Minimum
            End If
            Return dblValue
        End Get
        Set(value As String)
            If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            Dim dblValue As Double = 0R
            Double.TryParse(value, dblValue)
            Me.Value = dblValue
        End Set
    End Property

    Public Property Value() As Decimal?
        Get
            Dim dValue As Decimal = 0D
            ' Empty or unparseable text reads as Nothing; the getter doesn't clamp.
            If Not Decimal.TryParse(txtValue.Text, dValue) Then Return Nothing
            Return dValue
        End Get

        Set(value As Decimal?)
            If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            ' Nothing clears the box and raises ValueChanged once, only if text was there.
            If Not value.HasValue Then
                If txtValue.Text <> "" Then
                    txtValue.Text = ""
                    RaiseEvent ValueChanged(Me, EventArgs.Empty)
                End If
                Exit Property
            End If
            ' Clamped before formatting, e.g. Maximum 100, 1 decimal, 123.45 gives "100.0".
            value = Math.Min(value.Value, Me.Maximum)
            value = Math.Max(value.Value, Me.Minimum)

            ' Formatting rounds to the set decimals, e.g. 1.234 with 2 decimals gives "1.23".
            Dim sValue As String = String.Format(msDisplayFormat, value)

            ' Comparing with the current text means ValueChanged fires only on a visible change.
            If Not txtValue.Text.Equals(sValue) Then
                txtValue.Text = sValue
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
            End If


        End Set
    End Property


    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' keyData carries modifiers, so only plain Up and Down match. Returning True stops the
        ' text box caret from moving. Other keys go to the base.
        Select Case keyData
            Case Keys.Up
                mbArrows_ItemTicked(Me.mbArrows("Up"), ScrollSpeedRangeType.Normal)
                Return True
            Case Keys.Down
                mbArrows_ItemTicked(Me.mbArrows("Down"), ScrollSpeedRangeType.Normal)
                Return True
            Case Else
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function

    ''' <summary>
    ''' Focus on the composite control is passed to the text box unless it is read-only.
    ''' </summary>
    Private Sub NumPicker_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus
        Me.txtValue.SelectAll()
        If Not Me.txtValue.ReadOnly Then
            Me.txtValue.Focus()
        End If
    End Sub

    Protected Overrides Sub OnCoreSettingsChanged(SettingType As Settings.DefaultSettings.SettingType)
        Try
            ' Re-applies the theme colours only when settings exist and the override is off; any
            ' error is traced.
            If GlobalCore IsNot Nothing AndAlso GlobalCore.Settings IsNot Nothing Then

                If Not Me.OverrideGlobalFlatStyle Then
                    txtValue.BackColor = APIPlus.Theme.Instance.Styles.EditorDisplay.BackColor
                    txtValue.ForeColor = APIPlus.Theme.Instance.Styles.EditorDisplay.FontColor
                End If

                Me.Invalidate(True)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    Private Sub NumPicker_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Applies all settings, then creates the arrow items.
        OnCoreSettingsChanged(DALLEDEX.T4Screen2.Settings.DefaultSettings.SettingType.All)
        DisplayArrows()
    End Sub

    Private Sub txtValue_KeyDown(sender As Object, e As KeyEventArgs) Handles txtValue.KeyDown

    End Sub

    Private Sub mbArrows_Leave(sender As Object, e As EventArgs) Handles mbArrows.Leave
        ' Repaints so OnPaint's focus-based border colour updates when focus leaves the arrows.
        If Me.txtValue.ReadOnly Then
            Me.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Default step of 1. miDecimals starts at 0 to match the default format "{0:0}".
    ''' </summary>
    Private mdInterval As Decimal = 1D
    Private miDecimals As Integer = 0
    ''' <summary>
    ''' Raised after each arrow step, even when clamping left the value unchanged.
    ''' </summary>
    Public Event TickUp()
    Public Event TickDown()

    ''' <summary>
    ''' Reads the clamped Text, steps it by Increment, caps it and assigns Value, which clamps again
    ''' and raises ValueChanged if the text changes. For example Maximum 10, "9", Increment 2 gives
    ''' 11 and then "10". The box is refocused under mblnIgnore and the caret is put at the end.
    ''' </summary>
    Private Sub mbArrows_ItemClicked(poItem As MultiButtonItem, peMouseButton As MouseButtons) Handles mbArrows.ItemClicked
        Debug.Print(poItem.Name & " arrow clicked")
        Select Case poItem.Name
            Case "Up"
                Dim dblValue As Double = 0
                Double.TryParse(Me.Text, dblValue)
                dblValue += Me.Increment
                Me.Value = Math.Min(mdMaximum, dblValue)
                If Not txtValue.ReadOnly Then
                    mblnIgnore = True
                    txtValue.Focus()
                    mblnIgnore = False
                End If
                Me.SelectNothing()
                RaiseEvent TickUp()
            Case "Down"
                Dim dblValue As Double = 0
                Double.TryParse(Me.Text, dblValue)
                dblValue -= Me.Increment
                Me.Value = Math.Max(mdMinimum, dblValue)
                If Not txtValue.ReadOnly Then
                    mblnIgnore = True
                    txtValue.Focus()
                    mblnIgnore = False
                End If
                Me.SelectNothing()
                RaiseEvent TickDown()
        End Select
    End Sub

    ''' <summary>
    ''' Same stepping as a click; ProcessCmdKey also calls it for the arrow keys.
    ''' </summary>
    Private Sub mbArrows_ItemTicked(poItem As MultiButtonItem, peScrollSpeedRange As ScrollSpeedRangeType) Handles mbArrows.ItemTicked

        Debug.Print(poItem.Name & " arrow ticked")
        If poItem.Name = "Up" Then
            Dim dblValue As Decimal = 0
            Decimal.TryParse(Me.Text, dblValue)
            dblValue += Me.Increment
            Me.Value = Math.Min(mdMaximum, dblValue)
            If Not txtValue.ReadOnly Then
                mblnIgnore = True
                txtValue.Focus()
                mblnIgnore = False
            End If
            Me.SelectNothing()
            RaiseEvent TickUp()
        ElseIf poItem.Name = "Down" Then
            Dim dblValue As Double = 0
            Double.TryParse(Me.Text, dblValue)
            dblValue -= Me.Increment
            Me.Value = Math.Max(mdMinimum, dblValue)
            If Not txtValue.ReadOnly Then
                mblnIgnore = True
                txtValue.Focus()
                mblnIgnore = False
            End If
            Me.SelectNothing()
            RaiseEvent TickDown()
        End If
    End Sub

    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        MyBase.OnPaintBackground(e)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)

        Try
            'Non flat style i.e. dialogs
            Dim clrBorder As Color
            ' Without the override the theme border colour is used. With it, the border is black
            ' while a read-only control has focus in either part, and gray otherwise.
            If Not OverrideGlobalFlatStyle Then
                clrBorder = APIPlus.Theme.Instance.Styles.FlatStyleDisplay.BorderColor
            Else
                If txtValue.ReadOnly AndAlso (txtValue.Focused OrElse mbArrows.Focused) Then
                    clrBorder = Color.Black
                Else
                    clrBorder = Color.Gray
                End If
            End If

            Using pCoreBorder As New Pen(clrBorder, 1.0F)
                ' Width-1 and Height-1 keep the one-pixel pen inside the client area, within the
                ' one-pixel padding ring.
                e.Graphics.DrawRectangle(pCoreBorder, New Rectangle(0, 0, Me.Width - 1, Me.Height - 1))
            End Using
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

#Region "Hide Undesirable Properties"

    ''' <summary>
    ''' Any assigned value is ignored; the border is kept at None because OnPaint draws the frame.
    ''' </summary>
    Public Overloads Property BorderStyle As Windows.Forms.BorderStyle
        Get
            Return MyBase.BorderStyle
        End Get
        Set(value As Windows.Forms.BorderStyle)
            If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
            If Not MyBase.BorderStyle = Windows.Forms.BorderStyle.None Then
                MyBase.BorderStyle = Windows.Forms.BorderStyle.None
            End If
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Any assigned value is ignored; padding stays one pixel on every side, the ring the frame is
    ''' drawn in.
    ''' </summary>
    Public Overloads Property Padding As System.Windows.Forms.Padding
        Get
            Return MyBase.Padding
        End Get
        Set(value As System.Windows.Forms.Padding)

            If Me.InvokeRequired Then Throw New ApplicationException("**** NOT ON GUI THREAD. ****")

            Const iWhitePadding As Integer = 1
            Dim pNewPadding As New System.Windows.Forms.Padding(iWhitePadding)
            If Not MyBase.Padding.Equals(pNewPadding) Then
                MyBase.Padding = pNewPadding
            End If
            Me.Invalidate()

        End Set
    End Property

#End Region

    ''' <summary>
    ''' Reformats whatever was typed when focus leaves, e.g. "1.5" with 2 decimals becomes "1.50".
    ''' Unparseable text becomes 0 formatted, and ValueChanged fires only if the text changes.
    ''' </summary>
    Private Sub txtValue_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtValue.Validating
        Dim dCurrentValue As Decimal = 0D
        Decimal.TryParse(Me.txtValue.Text, dCurrentValue)
        Dim sFormatValue As String = String.Format(msDisplayFormat, dCurrentValue)
        If Not txtValue.Text.Equals(sFormatValue) Then
            txtValue.Text = sFormatValue
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End If

    End Sub
End Class
