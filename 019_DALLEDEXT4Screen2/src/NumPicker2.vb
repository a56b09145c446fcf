''' <summary>
''' The rest of the number picker (NumberUpDown.vb holds its editor and arrows): a market makes it
''' a price picker (the market's decimals and price increment), the pad drops down the preset
''' quantities of the NumPicker settings, and colours and border follow the designers' settings.
''' </summary>
Partial Public Class NumPicker2

    Private moMarket As APIPlus.Market
    Private mblnUnroundedPrice As Boolean
    Private mblnEnableDropDown As Boolean
    Private meFallbackPad As PadType = PadType.First_Tab_Values
    Private WithEvents mnuPad As ContextMenuStrip

    ''' <summary>With a market the value is a price: its decimals and minimum increment step it.</summary>
    Public Property Market() As APIPlus.Market
        Get
            Return moMarket
        End Get
        Set(ByVal value As APIPlus.Market)
            moMarket = value
            If moMarket IsNot Nothing Then
                mdInterval = moMarket.MinPriceIncrement.Value
                If Not mblnUnroundedPrice Then Decimals = moMarket.Decimals
            End If
        End Set
    End Property

    ''' <summary>True keeps the value as typed, not rounded to the market's decimals.</summary>
    Public Property UnroundedPrice() As Boolean
        Get
            Return mblnUnroundedPrice
        End Get
        Set(ByVal value As Boolean)
            mblnUnroundedPrice = value
        End Set
    End Property

    ''' <summary>The value as a price; Nothing while the text is empty.</summary>
    Public Property ValueAsPrice() As Price?
        Get
            If Not Value.HasValue Then Return Nothing
            Return New Price(Value.Value)
        End Get
        Set(ByVal value As Price?)
            If value.HasValue Then Me.Value = value.Value.Value
        End Set
    End Property

    Public Property Multiline() As Boolean
        Get
            Return txtValue.Multiline
        End Get
        Set(ByVal value As Boolean)
            txtValue.Multiline = value
        End Set
    End Property

    ''' <summary>The width of the drawn border (the padding ring OnPaint draws into).</summary>
    Public Property BorderWidth() As Integer = 1
    Public Property BorderColor() As Color = Color.Gray
    Public Property HighlightOnFocus() As Boolean
    Private moBackColorDynamic As Color = Color.Empty

    ''' <summary>A back colour that stands over the editor's own (for example buy or sell); Empty gives the editor's back.</summary>
    Public Property BackColorDynamic() As Color
        Get
            Return moBackColorDynamic
        End Get
        Set(ByVal value As Color)
            If moBackColorDynamic = value Then Exit Property
            moBackColorDynamic = value
            If Not value.IsEmpty Then
                txtValue.BackColor = value
            ElseIf OverrideGlobalFlatStyle OrElse GlobalCore Is Nothing Then
                txtValue.BackColor = SystemColors.Window
            Else
                txtValue.BackColor = APIPlus.Theme.Instance.Styles.EditorDisplay.BackColor
            End If
        End Set
    End Property
    Public Property DropDownForeColor() As Color = SystemColors.ControlText
    Public Property DropDownBackColor() As Color = SystemColors.Control

    Public Property EditorForeColor() As Color
        Get
            Return txtValue.ForeColor
        End Get
        Set(ByVal value As Color)
            txtValue.ForeColor = value
        End Set
    End Property

    Public Property EditorBackColor() As Color
        Get
            Return txtValue.BackColor
        End Get
        Set(ByVal value As Color)
            txtValue.BackColor = value
        End Set
    End Property

    ''' <summary>Right-click on the value drops down the pad of preset quantities.</summary>
    Public Property EnableDropDown() As Boolean
        Get
            Return mblnEnableDropDown
        End Get
        Set(ByVal value As Boolean)
            mblnEnableDropDown = value
        End Set
    End Property

    ''' <summary>Which presets the pad shows: the first five, the last five, or the custom list.</summary>
    Public Property Pad() As PadType
        Get
            Return meFallbackPad
        End Get
        Set(ByVal value As PadType)
            meFallbackPad = value
        End Set
    End Property

    Public Property PadOrientation() As PadOrientationType = PadOrientationType.Left
    Public Property PadFixedSizeIndex() As Integer

    ''' <summary>Called once the picker is loaded, to adjust its editor.</summary>
    Public Property InitializeEditor() As Action(Of NumPicker2)

    Private moNumPickerBar As NumPickerBar2

    ''' <summary>The quantity bar that drives this picker, when a window shows one (it writes into this picker).</summary>
    Public Property NumPickerBar() As NumPickerBar2
        Get
            Return moNumPickerBar
        End Get
        Set(ByVal value As NumPickerBar2)
            moNumPickerBar = value
            If value IsNot Nothing Then value.NumPicker = Me
        End Set
    End Property

    ''' <summary>The picker's TextChanged follows its editor's text.</summary>
    Private Sub txtValue_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtValue.TextChanged
        OnTextChanged(e)
    End Sub

    Private Sub NumPicker2_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If InitializeEditor IsNot Nothing Then InitializeEditor.Invoke(Me)
    End Sub

    Private Sub txtValue_Enter_Highlight(ByVal sender As Object, ByVal e As EventArgs) Handles txtValue.Enter
        If HighlightOnFocus Then HighLight()
    End Sub

    Private Sub txtValue_Leave_Highlight(ByVal sender As Object, ByVal e As EventArgs) Handles txtValue.Leave
        If HighlightOnFocus Then UnHighLight()
    End Sub

    ''' <summary>The preset quantities for the pad, from the NumPicker settings.</summary>
    Private Function PadValues() As Integer()
        If GlobalCore Is Nothing OrElse GlobalCore.Settings Is Nothing Then Return {1, 2, 3, 4, 5}
        With GlobalCore.Settings.NumPickerSettings
            Select Case meFallbackPad
                Case PadType.Second_Tab_Values
                    Return {.Quantity6, .Quantity7, .Quantity8, .Quantity9, .Quantity10}
                Case PadType.Custom_Tab_Values
                    Dim laValues As New List(Of Integer)
                    For Each lsValue As String In .PadCustomValues
                        Dim liValue As Integer
                        If Integer.TryParse(lsValue, liValue) Then laValues.Add(liValue)
                    Next
                    Return laValues.ToArray()
                Case Else
                    Return {.Quantity1, .Quantity2, .Quantity3, .Quantity4, .Quantity5}
            End Select
        End With
    End Function

    Private Sub txtValue_MouseUp_Pad(ByVal sender As Object, ByVal e As MouseEventArgs) Handles txtValue.MouseUp
        If Not mblnEnableDropDown OrElse e.Button <> MouseButtons.Right OrElse txtValue.ReadOnly Then Exit Sub
        If mnuPad Is Nothing Then mnuPad = New ContextMenuStrip
        mnuPad.Items.Clear()
        mnuPad.BackColor = DropDownBackColor
        mnuPad.ForeColor = DropDownForeColor
        For Each liValue As Integer In PadValues()
            mnuPad.Items.Add(liValue.ToString()).Tag = liValue
        Next
        Dim loAt As New Point(If(PadOrientation = PadOrientationType.Left, 0, Width), Height)
        mnuPad.Show(Me, loAt)
    End Sub

    Private Sub mnuPad_ItemClicked(ByVal sender As Object, ByVal e As ToolStripItemClickedEventArgs) Handles mnuPad.ItemClicked
        Me.Value = CInt(e.ClickedItem.Tag)
    End Sub

End Class
