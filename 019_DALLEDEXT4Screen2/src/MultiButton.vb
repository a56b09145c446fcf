' Implements a custom-drawn strip of clickable rectangular items, each shown as text, an arrow
' glyph or an image, with checkbox or option-button state and a repeating tick while a spinner
' item is held. Items are kept twice: a list gives paint and hit-test order, and a Hashtable
' indexes them by name for lookup. The mouse handlers share two fields, the item under the pointer
' in moMouseItem and a control-wide state in moButtonState, and OnPaint reads both to choose each
' item's colors. BeginUpdate and EndUpdate suppress the Refresh that Add, Clear, setters and mouse
' handlers would otherwise make, and EndUpdate repaints once.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Controls

Public Class MultiButton
    Implements IEnumerable(Of MultiButtonItem)

#Region " Interface and class members"
    ''' <summary>
    ''' Raised from OnMouseUp only when the button is released over the same enabled item that was
    ''' pressed, after any check change on that item.
    ''' </summary>
    Public Event ItemClicked(ByVal poItem As MultiButtonItem, ByVal peMouseButton As MouseButtons)
    ''' <summary>
    ''' Raised by the spinner timer while a spinner item stays pressed under the pointer; the range
    ''' starts Normal and switches to Fast after enough ticks.
    ''' </summary>
    Public Event ItemTicked(ByVal poItem As MultiButtonItem, ByVal peScrollSpeedRange As ScrollSpeedRangeType)
    Public Event CheckedChanged(ByVal poItem As MultiButtonItem)
    ''' <summary>
    ''' Raised once per item on every paint; a handler sets handled to True to replace the item's
    ''' back color and border color through the ByRef arguments, otherwise its changes are
    ''' discarded.
    ''' </summary>
    Public Event ItemCustomColor(ByVal item As MultiButtonItem, ByVal state As ButtonState, ByRef backcolor As Color, ByRef bordercolor As Color, ByRef handled As Boolean)

    ''' <summary>
    ''' Insertion order is paint order, so later items draw over earlier ones; GetItem searches from
    ''' the end so the topmost drawn item wins a hit test.
    ''' </summary>
    Private mcolItems As New List(Of MultiButtonItem)
    ''' <summary>
    ''' Name index for the default Item property; names must be unique, because Hashtable.Add throws
    ''' on a duplicate key, and this add runs after the item is already in the list.
    ''' </summary>
    Private mhashItems As New Hashtable
    ''' <summary>
    ''' The Both template defaults to 200x200 at the origin, while the Height and Width templates
    ''' default to an empty size and point until their setters are called.
    ''' </summary>
    Private moScaleBothTemplateSize As Size = New Size(200, 200)
    Private moScaleBothTemplateOffset As Point = New Point(0, 0)
    Private moScaleHeightTemplateSize As Size
    Private moScaleHeightTemplateOffset As Point
    Private moScaleWidthTemplateSize As Size
    Private moScaleWidthTemplateOffset As Point
    Private moBorderColor As Color = Drawing.Color.Gray
    Private moCheckedBackColor As Color = System.Drawing.Color.FromArgb(221, 221, 248)
    Private moMouseDownBackColor As Color = System.Drawing.Color.FromArgb(133, 146, 181)
    Private moMouseOverBackColor As Color = System.Drawing.Color.FromArgb(182, 189, 210)
    Private moTextAlign As ContentAlignment = Drawing.ContentAlignment.MiddleLeft
    Private mblnAutoScaleText As Boolean = False
    Private mblnAutoScaleImage As Boolean = False
    ''' <summary>
    ''' Shared pointer state: Pushed while a button is down, Inactive while hovering, Normal when
    ''' the pointer is outside; OnPaint applies it only to moMouseItem.
    ''' </summary>
    Private moButtonState As ButtonState = ButtonState.Normal
    ''' <summary>
    ''' The item that was pressed or is hovered; Nothing when the pointer is over no item or has
    ''' left the control.
    ''' </summary>
    Private moMouseItem As MultiButtonItem = Nothing
    Private mblnBorder As Boolean = False
    ''' <summary>
    ''' Single flag, not a counter: nested BeginUpdate calls are ended by the first EndUpdate.
    ''' </summary>
    Private blnUpdating As Boolean = False

    ''' <summary>
    ''' Pixels left free on each side of an item when AutoScaleText fits the text to the item.
    ''' </summary>
    Private miAutoScalePadding As Integer = 1
    Private mblnTimerStarted As Boolean
    ''' <summary>
    ''' Tick count since the spinner started; ItemTicked is raised only after it passes 6.
    ''' </summary>
    Private miTicks As Integer
    Private meScrollSpeedRange As ScrollSpeedRangeType
    ''' <summary>
    ''' WithEvents so that tmrTicker_Tick can bind to the timer through its Handles clause.
    ''' </summary>
    Private WithEvents mtmrTicker As New Timer
    Private mbIsDisposed As Boolean
    Private mblnOverrideGlobalFlatStyle As Boolean = False
    ''' <summary>
    ''' Color.Empty means unused; any other value makes OnPaint derive every state color from it,
    ''' ahead of the theme and the own color properties.
    ''' </summary>
    Private moBackColorDynamic As Color = Drawing.Color.Empty

    Public Sub New()
        Me.MinimumSize = New Size(5, 5)
        ' ResizeRedraw repaints on every resize, and AllPaintingInWmPaint together with
        ' DoubleBuffered lets the whole strip render off-screen, so redrawing every item on each
        ' mouse move does not flicker.
        Me.SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint, True)
        Me.DoubleBuffered = True

        mtmrTicker.Interval = 100
    End Sub

    ''' <summary>
    ''' A Nothing item is ignored; unlike the other overloads, this one does not apply any checked
    ''' state, so CheckedChanged is not raised here.
    ''' </summary>
    Public Sub Add(ByVal poItem As MultiButtonItem)
        If Not poItem Is Nothing Then
            mcolItems.Add(poItem)
            mhashItems.Add(poItem.Name, poItem)
            If Not blnUpdating Then Refresh()
        End If
    End Sub

    Public Sub BeginUpdate()
        blnUpdating = True
    End Sub

    ''' <summary>
    ''' Always repaints, even when no change was made while updating.
    ''' </summary>
    Public Sub EndUpdate()
        blnUpdating = False
        Refresh()
    End Sub

    ''' <summary>
    ''' Builds a text item and returns it, or returns Nothing and adds nothing when the rectangle is
    ''' empty (zero or negative width or height). CheckItem runs after the item is listed, so a
    ''' checked OptionButton item unchecks the others and CheckedChanged fires during Add; with
    ''' CheckModeType.Undefined, pblnChecked has no effect.
    ''' </summary>
    Public Function Add(ByVal pstrName As String, ByVal poRect As RectangleF, ByVal pstrText As String, Optional ByVal poTag As Object = Nothing, Optional ByVal pblnBold As Boolean = False, Optional ByVal peCheckMode As CheckModeType = CheckModeType.Undefined, Optional ByVal pblnChecked As Boolean = False, Optional ByVal peScaleMode As MultiButtonItem.ScaleModeType = MultiButtonItem.ScaleModeType.Both, Optional ByVal pblnSpinner As Boolean = False, Optional ByVal pblnRotateText As Boolean = False) As MultiButtonItem
        Add = Nothing
        If poRect.IsEmpty = False Then
            Dim loItem As New MultiButtonItem(Me, pstrName, poRect, pstrText, poTag, pblnBold, peCheckMode, peScaleMode, pblnSpinner, pblnRotateText)
            mcolItems.Add(loItem)
            mhashItems.Add(pstrName, loItem)
            CheckItem(loItem, pblnChecked)
            If Not blnUpdating Then Refresh()
            Add = loItem
        End If
    End Function

    ''' <summary>
    ''' Same as the text overload, but the item draws an arrow glyph in place of text, in the
    ''' direction chosen by peSpecialButton.
    ''' </summary>
    Public Function Add(ByVal pstrName As String, ByVal poRect As RectangleF, ByVal peSpecialButton As MultiButtonItem.SpecialButtonType, Optional ByVal poTag As Object = Nothing, Optional ByVal peCheckMode As CheckModeType = CheckModeType.Undefined, Optional ByVal pblnChecked As Boolean = False, Optional ByVal peScaleMode As MultiButtonItem.ScaleModeType = MultiButtonItem.ScaleModeType.Both, Optional ByVal pblnSpinner As Boolean = False, Optional ByVal pblnRotateText As Boolean = False) As MultiButtonItem
        Add = Nothing
        If poRect.IsEmpty = False Then
            Dim loItem As New MultiButtonItem(Me, pstrName, poRect, peSpecialButton, poTag, peCheckMode, peScaleMode, pblnSpinner, pblnRotateText)
            mcolItems.Add(loItem)
            mhashItems.Add(pstrName, loItem)
            CheckItem(loItem, pblnChecked)
            If Not blnUpdating Then Refresh()
            Add = loItem
        End If
    End Function

    ' Add ImageResource for checked
    Public Function Add(ByVal pstrName As String, ByVal poRect As RectangleF, ByVal peImage As PngResource, Optional ByVal peImageChecked As PngResource = Nothing, Optional ByVal poTag As Object = Nothing, Optional ByVal peCheckMode As CheckModeType = CheckModeType.Undefined, Optional ByVal pblnChecked As Boolean = False, Optional ByVal peScaleMode As MultiButtonItem.ScaleModeType = MultiButtonItem.ScaleModeType.Both, Optional ByVal pblnSpinner As Boolean = False, Optional ByVal pblnRotateText As Boolean = False, Optional ByVal peImageAsThemeForecolor As DynamicImageMode = DynamicImageMode.False) As MultiButtonItem
        Add = Nothing
        If poRect.IsEmpty = False Then
            Dim loItem As New MultiButtonItem(Me, pstrName, poRect, peImage, peImageChecked, poTag, peCheckMode, peScaleMode, pblnSpinner, pblnRotateText, peImageAsThemeForecolor)
            mcolItems.Add(loItem)
            mhashItems.Add(pstrName, loItem)
            CheckItem(loItem, pblnChecked)
            If Not blnUpdating Then Refresh()
            Add = loItem
        End If
    End Function

    ''' <summary>
    ''' moMouseItem is not cleared here, so it can still reference a removed item until the next
    ''' mouse move or leave.
    ''' </summary>
    Public Sub Clear()
        mcolItems.Clear()
        mhashItems.Clear()
        If Not blnUpdating Then Refresh()
    End Sub

    ''' <summary>
    ''' Returns the topmost item whose rectangle contains the point, or Nothing. For example, if
    ''' item 0 covers (0,0)-(100,20) and item 1 covers (50,0)-(100,20), the point (60,10) returns
    ''' item 1, because the loop runs from the last index down.
    ''' </summary>
    Private Function GetItem(ByVal X As Integer, ByVal Y As Integer) As MultiButtonItem
        GetItem = Nothing

        Dim loItem As MultiButtonItem = Nothing
        Dim lRect As RectangleF = Nothing
        For liNext As Integer = mcolItems.Count - 1 To 0 Step -1
            loItem = mcolItems(liNext)
            If loItem.GetRect.Contains(X, Y) Then
                GetItem = loItem
                Exit For
            End If
        Next
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return mcolItems.Count
        End Get
    End Property

    ''' <summary>
    ''' The three template setters only store the location and size and repaint; nothing in this
    ''' class reads the stored values back except their read-only properties.
    ''' </summary>
    Public Sub SetScaleBothTemplate(ByVal poLocation As Point, ByVal poSize As Size)
        moScaleBothTemplateSize = poSize
        moScaleBothTemplateOffset = poLocation
        If Not blnUpdating Then Refresh()
    End Sub

    Public ReadOnly Property ScaleBothTemplateSize() As Size
        Get
            Return moScaleBothTemplateSize
        End Get
    End Property

    Public ReadOnly Property ScaleBothTemplateOffset() As Point
        Get
            Return moScaleBothTemplateOffset
        End Get
    End Property

    Public Sub SetScaleHeightTemplate(ByVal poLocation As Point, ByVal poSize As Size)
        moScaleHeightTemplateSize = poSize
        moScaleHeightTemplateOffset = poLocation
        If Not blnUpdating Then Refresh()
    End Sub

    Public ReadOnly Property ScaleHeightTemplateSize() As Size
        Get
            Return moScaleHeightTemplateSize
        End Get
    End Property

    Public ReadOnly Property ScaleHeightTemplateOffset() As Point
        Get
            Return moScaleHeightTemplateOffset
        End Get
    End Property

    Public Sub SetScaleWidthTemplate(ByVal poLocation As Point, ByVal poSize As Size)
        moScaleWidthTemplateSize = poSize
        moScaleWidthTemplateOffset = poLocation
        If Not blnUpdating Then Refresh()
    End Sub

    Public ReadOnly Property ScaleWidthTemplateSize() As Size
        Get
            Return moScaleWidthTemplateSize
        End Get
    End Property

    Public ReadOnly Property ScaleWidthTemplateOffset() As Point
        Get
            Return moScaleWidthTemplateOffset
        End Get
    End Property

    ''' <summary>
    ''' The border color serves both the outer frame and the per-item side borders; when it is
    ''' Color.Empty, OnPaint draws neither.
    ''' </summary>
    Public Property BorderColor() As Color
        Get
            Return moBorderColor
        End Get
        Set(ByVal Value As Color)
            moBorderColor = Value
            If Not blnUpdating Then Refresh()
        End Set
    End Property

    Public Property Border() As Boolean
        Get
            Return mblnBorder
        End Get
        Set(ByVal Value As Boolean)
            mblnBorder = Value
            If Not blnUpdating Then Refresh()
        End Set
    End Property

    Public Property CheckedBackColor() As Color
        Get
            Return moCheckedBackColor
        End Get
        Set(ByVal Value As Color)
            moCheckedBackColor = Value
            If Not blnUpdating Then Refresh()
        End Set
    End Property

    Public Property MouseDownBackColor() As Color
        Get
            Return moMouseDownBackColor
        End Get
        Set(ByVal Value As Color)
            moMouseDownBackColor = Value
            If Not blnUpdating Then Refresh()
        End Set
    End Property

    Public Property MouseOverBackColor() As Color
        Get
            Return moMouseOverBackColor
        End Get
        Set(ByVal Value As Color)
            moMouseOverBackColor = Value
            If Not blnUpdating Then Refresh()
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing for an unknown name, because the Hashtable indexer yields Nothing for a
    ''' missing key; a Nothing name throws from the Hashtable.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal pstrName As String) As MultiButtonItem
        Get
            Item = Nothing
            If Not mhashItems Is Nothing Then
                Item = CType(mhashItems.Item(pstrName), MultiButtonItem)
            End If
        End Get
    End Property

    'Inherits BackColor
    'Inherits ForeColor
    'Inherits Font

    Public Property TextAlign() As ContentAlignment
        Get
            TextAlign = moTextAlign
        End Get
        Set(ByVal Value As ContentAlignment)
            ' Repaints only when the value actually changes; the same guard is used by
            ' AutoScaleText and AutoScaleImage.
            If moTextAlign <> Value Then
                moTextAlign = Value
                If Not blnUpdating Then Refresh()
            End If
        End Set
    End Property

    Public Property AutoScaleText() As Boolean
        Get
            AutoScaleText = mblnAutoScaleText
        End Get
        Set(ByVal Value As Boolean)
            If mblnAutoScaleText <> Value Then
                mblnAutoScaleText = Value
                If Not blnUpdating Then Refresh()
            End If
        End Set
    End Property

    Public Property AutoScaleImage() As Boolean
        Get
            AutoScaleImage = mblnAutoScaleImage
        End Get
        Set(ByVal Value As Boolean)
            If mblnAutoScaleImage <> Value Then
                mblnAutoScaleImage = Value
                If Not blnUpdating Then Refresh()
            End If
        End Set
    End Property

    ''' <summary>
    ''' When False and a GlobalCore exists, OnPaint takes its colors from the theme styles; this
    ''' setter does not repaint, so the change appears on the next paint.
    ''' </summary>
    <System.ComponentModel.DefaultValue(False)>
    Public Property OverrideGlobalFlatStyle() As Boolean
        Get
            Return mblnOverrideGlobalFlatStyle
        End Get
        Set(ByVal value As Boolean)
            mblnOverrideGlobalFlatStyle = value
        End Set
    End Property

    ''' <summary>
    ''' Does not repaint on set; OnPaint reads the value on the next paint.
    ''' </summary>
    Public Property BackColorDynamic() As Color
        Get
            Return moBackColorDynamic
        End Get
        Set(ByVal value As Color)
            moBackColorDynamic = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Draws the optional outer frame, then each item in list order: background fill, then an
    ''' arrow, text or image, then its chosen side borders. Any exception is traced and ends
    ''' painting of the remaining items, and the Finally block restores the saved Graphics state,
    ''' which undoes the smoothing mode and clip changes made per item.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        Dim lostate As Drawing2D.GraphicsState = e.Graphics.Save()
        Try
            e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.None
            Dim loBackColorNormal As Color = Me.BackColor
            Dim loForeColorNormal As Color = Me.ForeColor
            Dim loMouseDownBackColor As Color = moMouseDownBackColor
            Dim loMouseOverBackColor As Color = moMouseOverBackColor
            Dim loCheckedBackColor As Color = moCheckedBackColor
            Dim loBorderColor As Color = moBorderColor
            Dim loBackColor As Color = Me.BackColor

            ' Three palettes in order of priority. BackColorDynamic gives hover Draw.Darken by 20,
            ' pressed Draw.Lighten by 20 and checked Draw.Lighten by 40, and keeps Me.ForeColor.
            ' Otherwise the theme styles are used when GlobalCore exists and
            ' OverrideGlobalFlatStyle is False. Otherwise the control's own colors are used.
            If Not BackColorDynamic.IsEmpty Then
                loBackColorNormal = BackColorDynamic
                loMouseOverBackColor = Draw.Darken(BackColorDynamic, 20)
                loMouseDownBackColor = Draw.Lighten(BackColorDynamic, 20)
                loCheckedBackColor = Draw.Lighten(BackColorDynamic, 40)
                loBorderColor = BorderColor
            ElseIf GlobalCore IsNot Nothing AndAlso OverrideGlobalFlatStyle = False Then
                loBackColorNormal = Theme.Instance.Styles.FlatStyleDisplay.BackColor
                loMouseDownBackColor = Theme.Instance.Styles.FlatStyleDownDisplay.BackColor
                loMouseOverBackColor = Theme.Instance.Styles.FlatStyleOverDisplay.BackColor
                loBorderColor = Theme.Instance.Styles.FlatStyleDisplay.BorderColor
                ' Only the theme branch varies the text color with Enabled; the other branches
                ' keep Me.ForeColor.
                If Me.Enabled Then
                    loForeColorNormal = Theme.Instance.Styles.FlatStyleDisplay.FontColor
                Else
                    loForeColorNormal = Theme.Instance.Styles.FlatStyleDisabledDisplay.FontColor
                End If
                loCheckedBackColor = Theme.Instance.Styles.FlatStyleCheckedDisplay.BackColor
            Else
                loBackColorNormal = Me.BackColor
                loMouseDownBackColor = moMouseDownBackColor
                loMouseOverBackColor = moMouseOverBackColor
                loBorderColor = Me.BorderColor
            End If

            'Draw border
            If mblnBorder AndAlso Me.BorderColor.IsEmpty = False Then
                Using loBorderPen As New Pen(loBorderColor)
                    e.Graphics.DrawRectangle(loBorderPen, Me.ClientRectangle.X, Me.ClientRectangle.Y, Me.ClientRectangle.Width - 1, Me.ClientRectangle.Height - 1)
                End Using
            End If

            'overwrite bordercolor with contrast from backcolor if this panel is covered by outer panel. Used in groupbars.
            If Me.OverrideGlobalFlatStyle = True AndAlso Me.Parent.BackColor.Equals(Me.BackColor) Then
                loBorderColor = Draw.GetContrastForeColor(loBorderColor, loBackColorNormal, Me.Enabled)
            End If

            ' Only moMouseItem, and only while both the control and the item are enabled, gets
            ' pointer colors: Pushed uses the pressed color, Normal uses the checked or normal
            ' color, and hover uses the hover color even for a checked item. Every other item
            ' shows the checked or normal color.
            For Each loItem As MultiButtonItem In mcolItems
                Dim leState As ButtonState = ButtonState.Normal
                If Enabled AndAlso loItem Is moMouseItem AndAlso loItem.Enabled Then
                    Select Case moButtonState
                        Case ButtonState.Pushed
                            loBackColor = loMouseDownBackColor
                            leState = ButtonState.Pushed
                        Case ButtonState.Normal
                            If loItem.Checked Then
                                loBackColor = loCheckedBackColor
                            Else
                                loBackColor = loBackColorNormal
                            End If
                            leState = ButtonState.Normal
                        Case Else 'Out = Hover
                            loBackColor = loMouseOverBackColor
                            leState = ButtonState.Inactive
                    End Select
                Else
                    If loItem.Checked Then
                        loBackColor = loCheckedBackColor
                    Else
                        loBackColor = loBackColorNormal
                    End If
                End If

                ' The handler receives the normal back color and not the state color just chosen;
                ' if it does not set handled, lbc is reset, so any border change it made is
                ' dropped.
                Dim lbHandled As Boolean = False
                Dim lbgc As Color = loBackColorNormal
                Dim lbc As Color = loBorderColor
                RaiseEvent ItemCustomColor(loItem, leState, lbgc, lbc, lbHandled)
                If lbHandled Then
                    loBackColor = lbgc
                Else
                    lbc = loBorderColor
                End If

                Using loBackColorBrush As New SolidBrush(loBackColor)
                    Using loBorderColorPen As New Pen(lbc)
                        Using loForeColorBrush As New SolidBrush(loForeColorNormal)
                            Dim lRect As RectangleF = loItem.GetRect()
                            e.Graphics.FillRectangle(loBackColorBrush, lRect)
                            ' The arrow starts as a triangle in a box of side loMin = min(width,
                            ' height) - 4. For a 30x20 item, loMin = 16, loWidth2 = 8 and loWidth4
                            ' = 4, so the points are (0,8), (8,0) and (16,8): an upward triangle
                            ' 16 wide and 8 tall.
                            If loItem.SpecialButton <> 0 Then
                                Dim loPointsF(2) As PointF
                                Using loPath As New Drawing2D.GraphicsPath
                                    Dim loMin As Single
                                    Dim loWidth2 As Single
                                    Dim loWidth4 As Single
                                    loMin = System.Math.Min(lRect.Width, lRect.Height) - 4
                                    loWidth2 = loMin / 2
                                    loWidth4 = loMin / 4
                                    loPointsF(0) = New PointF(CSng(0), loWidth2)
                                    loPointsF(1) = New PointF(loWidth2, CSng(0))
                                    loPointsF(2) = New PointF(loMin, loWidth2)
                                    loPath.AddPolygon(loPointsF)
                                    Select Case loItem.SpecialButton
                                        Case MultiButtonItem.SpecialButtonType.Up
                                            Using loMatrix As New Drawing2D.Matrix
                                                ' For the 30x20 item at (X,Y), the shift is (X+7,
                                                ' Y+6), which centers the 16x8 triangle: it spans
                                                ' X+7..X+23 and Y+6..Y+14.
                                                loMatrix.Translate(lRect.X + (lRect.Width - loMin) / 2, lRect.Y + (lRect.Height - loWidth2) / 2)
                                                loPath.Transform(loMatrix)
                                            End Using
                                        Case MultiButtonItem.SpecialButtonType.Down
                                            ' Matrix.Translate prepends by default, so each point
                                            ' is shifted first and then flipped by y' = 8 - y.
                                            ' With a shift of (X+7, -Y-6), the apex (8,0) lands at
                                            ' (X+15, Y+14) and the base at Y+6, which points down
                                            ' in the same band as the Up arrow.
                                            Using loMatrix As New Drawing2D.Matrix(1, 0, 0, -1, 0, loWidth2)
                                                loMatrix.Translate(lRect.X + (lRect.Width - loMin) / 2, -lRect.Y - (lRect.Height - loWidth2) / 2)
                                                loPath.Transform(loMatrix)
                                            End Using
                                        Case MultiButtonItem.SpecialButtonType.Left
                                            ' This matrix rotates each point after the shift to x'
                                            ' = y + ty and y' = 8 - (x + tx). For the 30x20 item,
                                            ' the apex lands at (X+11, Y+10) and the base at x =
                                            ' X+19 spans Y+2..Y+18, a left-pointing arrow centered
                                            ' in the item.
                                            Using loMatrix As New Drawing2D.Matrix(0, -1, 1, 0, 0, loWidth2)
                                                loMatrix.Translate(-lRect.Y - loWidth4 - (lRect.Height - loWidth2) / 2, lRect.X + (lRect.Width - loWidth2) / 2)
                                                loPath.Transform(loMatrix)
                                            End Using
                                        Case MultiButtonItem.SpecialButtonType.Right
                                            ' This matrix rotates each point after the shift to x'
                                            ' = -(y + ty) and y' = x + tx + 8. For the 30x20 item,
                                            ' the apex lands at (X+19, Y+10) and the base at x =
                                            ' X+11 spans Y+2..Y+18, so it mirrors the Left arrow.
                                            Using loMatrix As New Drawing2D.Matrix(0, +1, -1, 0, 0, loWidth2)
                                                loMatrix.Translate(lRect.Y + (lRect.Height - loWidth2) / 2 - (loWidth2 + loWidth4), -lRect.X - (lRect.Width - loWidth2) / 2 - loWidth2)
                                                loPath.Transform(loMatrix)
                                            End Using
                                    End Select
                                    ' Only the arrow fill uses HighQuality pixel offset; the
                                    ' previous mode is put back so the side borders drawn later
                                    ' are not shifted by half a pixel.
                                    Dim loPixelOffsetMode As Drawing2D.PixelOffsetMode = e.Graphics.PixelOffsetMode
                                    e.Graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
                                    Using loBrush As New SolidBrush(loForeColorNormal)
                                        e.Graphics.FillPath(loBrush, loPath)
                                    End Using
                                    e.Graphics.PixelOffsetMode = loPixelOffsetMode
                                End Using
                            ElseIf loItem.Text <> "" Then
                                Using loStringFormat As New StringFormat
                                    ' Only MiddleCenter is handled as its own case; any other
                                    ' TextAlign value gives left-aligned text centered vertically,
                                    ' and for rotated vertical text the two alignments swap.
                                    If moTextAlign = ContentAlignment.MiddleCenter Then
                                        loStringFormat.LineAlignment = StringAlignment.Center
                                        loStringFormat.Alignment = StringAlignment.Center
                                    Else
                                        If loItem.RotateText Then
                                            loStringFormat.LineAlignment = StringAlignment.Near
                                            loStringFormat.Alignment = StringAlignment.Center
                                        Else
                                            loStringFormat.LineAlignment = StringAlignment.Center
                                            loStringFormat.Alignment = StringAlignment.Near
                                        End If

                                    End If

                                    ' NoWrap and NoClip keep the text on one line and let it
                                    ' overflow the item rectangle rather than being cut off.
                                    loStringFormat.FormatFlags = StringFormatFlags.FitBlackBox Or StringFormatFlags.NoWrap Or StringFormatFlags.NoClip
                                    If loItem.RotateText Then loStringFormat.FormatFlags = loStringFormat.FormatFlags Or StringFormatFlags.DirectionVertical
                                    loStringFormat.Trimming = StringTrimming.None
                                    Dim loFont As Font
                                    ' The text is measured at the control font with a 9999 layout
                                    ' width so it does not wrap, and it is scaled by the tighter
                                    ' of the two ratios. For example, a 60x20 item with text
                                    ' measuring 100x15 gives a height ratio of 18/15 = 1.2 and a
                                    ' width ratio of 58/100 = 0.58, so scale = 0.58 and a 10pt
                                    ' font becomes 5.8pt.
                                    If AutoScaleText Then
                                        Dim loSizeF As SizeF = e.Graphics.MeasureString(loItem.Text, Me.Font, 9999, loStringFormat)
                                        Dim Scale As Double = 1
                                        If loSizeF.Width > 0 AndAlso loSizeF.Height > 0 Then
                                            If (lRect.Height - 2 * miAutoScalePadding) / loSizeF.Height < (lRect.Width - 2 * miAutoScalePadding) / loSizeF.Width Then
                                                Scale = (lRect.Height - 2 * miAutoScalePadding) / loSizeF.Height
                                            Else
                                                Scale = (lRect.Width - 2 * miAutoScalePadding) / loSizeF.Width
                                            End If
                                        End If
                                        ' The floor of 0.01 keeps the font size positive, because
                                        ' the Font constructor rejects a size of zero or less; a
                                        ' zero-sized measurement leaves the scale at 1.
                                        Scale = System.Math.Max(0.01, Scale)
                                        If loItem.Bold Then
                                            loFont = New Font(Font.FontFamily, CSng(Font.Size * Scale), FontStyle.Bold)
                                        Else
                                            loFont = New Font(Font.FontFamily, CSng(Font.Size * Scale), FontStyle.Regular)
                                        End If
                                    Else
                                        If loItem.Bold Then
                                            loFont = New Font(Font.FontFamily, Font.Size, FontStyle.Bold)
                                        Else
                                            loFont = Me.Font
                                        End If
                                    End If
                                    e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                                    e.Graphics.DrawString(loItem.Text, loFont, loForeColorBrush, lRect, loStringFormat)
                                    ' Disposes only the fonts created in this block; Me.Font
                                    ' belongs to the control and is left alone.
                                    If loFont IsNot Me.Font Then loFont.Dispose()
                                End Using
                            ElseIf loItem.ImageResource.Equals(CType(Nothing, PngResource)) = False Then
                                Dim bmpImage As Image = loItem.GetThemeImage
                                Dim cr As Rectangle = e.ClipRectangle
                                ' The image is stretched into the largest centered square. For a
                                ' 40x20 item at (X,Y), that is a 20x20 square at (X+10, Y), and
                                ' the drawing is clipped to it.
                                If AutoScaleImage Then
                                    Dim lRectf As RectangleF = loItem.GetRect()
                                    'Scale image to fit in displayed rectangle
                                    Dim lSize As Single = System.Math.Min(lRectf.Height, lRectf.Width)
                                    If lSize > 0 Then
                                        Dim lNewLocation As PointF = New PointF(lRectf.X + (lRectf.Width - lSize) / 2, lRectf.Y + (lRectf.Height - lSize) / 2)
                                        Dim loRectF As New RectangleF(lNewLocation, New SizeF(lSize, lSize))
                                        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                                        e.Graphics.SetClip(loRectF)
                                        e.Graphics.DrawImage(bmpImage, loRectF)
                                    End If
                                Else
                                    'Center image within displayed rectangle
                                    Dim lRectf As RectangleF = loItem.GetRect()
                                    ' The image is drawn at its own size and centered using its
                                    ' shorter side on both axes, then clipped to the item. For
                                    ' example, a 16x16 image in a 40x20 item is placed at (X+12,
                                    ' Y+2).
                                    Dim lSize As Single = System.Math.Min(bmpImage.Height, bmpImage.Width)
                                    Dim loPoint As Point = New Point(CInt(lRectf.X + (lRectf.Width - lSize) / 2), CInt(lRectf.Y + (lRectf.Height - lSize) / 2))
                                    e.Graphics.SetClip(lRectf)
                                    e.Graphics.DrawImageUnscaled(bmpImage, loPoint)
                                End If
                                ' Restores the clip saved from e.ClipRectangle so the next item is
                                ' not clipped to this item's rectangle.
                                e.Graphics.SetClip(cr)
                            End If
                            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.None
                            ' Side borders depend on the control's BorderColor being non-empty,
                            ' even though they use lbc. The right and bottom edges are drawn at -1
                            ' so the lines stay inside the item rectangle.
                            If BorderColor.IsEmpty = False Then
                                If loItem.LeftBorder Then e.Graphics.DrawLine(loBorderColorPen, New PointF(lRect.Left, lRect.Top), New PointF(lRect.Left, lRect.Bottom - 1))
                                If loItem.RightBorder Then e.Graphics.DrawLine(loBorderColorPen, New PointF(lRect.Right - 1, lRect.Top), New PointF(lRect.Right - 1, lRect.Bottom - 1))
                                If loItem.TopBorder Then e.Graphics.DrawLine(loBorderColorPen, New PointF(lRect.Left, lRect.Top), New PointF(lRect.Right - 1, lRect.Top))
                                If loItem.BottomBorder Then e.Graphics.DrawLine(loBorderColorPen, New PointF(lRect.Left, lRect.Bottom - 1), New PointF(lRect.Right - 1, lRect.Bottom - 1))
                            End If
                        End Using
                    End Using
                End Using
            Next

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            e.Graphics.Restore(lostate)
        End Try
    End Sub

    ''' <summary>
    ''' Takes focus, records Pushed and the item under the pointer for any mouse button (the item
    ''' may be Nothing), and starts the spinner timer when that item is a spinner.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        If Enabled AndAlso Not Focused Then Focus()
        MyBase.OnMouseDown(e)
        Try
            If Me.IsHandleCreated Then
                moButtonState = ButtonState.Pushed
                moMouseItem = GetItem(e.X, e.Y)
                If Not blnUpdating Then Refresh()
                If moMouseItem IsNot Nothing AndAlso moMouseItem.Spinner Then
                    StartTimer()
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Sets hover state without choosing an item; moMouseItem is set by the next mouse move.
    ''' </summary>
    Protected Overrides Sub OnMouseEnter(ByVal eventargs As EventArgs)
        MyBase.OnMouseEnter(eventargs)
        Try
            If Me.IsHandleCreated Then
                moButtonState = ButtonState.Inactive
                If Not blnUpdating Then Refresh()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Clears both the state and the item, so no item keeps pointer colors once the pointer has
    ''' left.
    ''' </summary>
    Protected Overrides Sub OnMouseLeave(ByVal eventargs As EventArgs)
        MyBase.OnMouseLeave(eventargs)
        Try
            If Me.IsHandleCreated Then
                moButtonState = ButtonState.Normal
                moMouseItem = Nothing
                If Not blnUpdating Then Refresh()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' While over the pressed item with the left button held, the item shows as pushed and the
    ''' spinner resumes; StartTimer does nothing if the spinner is already running. Dragging off
    ''' with the left button keeps moMouseItem on the pressed item but shows hover, so releasing
    ''' elsewhere does not click. Without the left button, the hovered item is followed. The control
    ''' repaints on every move unless updating.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal mevent As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseMove(mevent)
        Try
            If Me.IsHandleCreated Then
                Dim leButtonState As ButtonState = ButtonState.Normal
                Dim loMouseItem As MultiButtonItem = GetItem(mevent.X, mevent.Y)
                If loMouseItem Is moMouseItem Then
                    If mevent.Button = Windows.Forms.MouseButtons.Left Then
                        leButtonState = ButtonState.Pushed
                        If moMouseItem IsNot Nothing AndAlso moMouseItem.Spinner Then StartTimer()
                    Else
                        leButtonState = ButtonState.Inactive
                    End If
                Else
                    If mevent.Button = Windows.Forms.MouseButtons.Left Then
                        leButtonState = ButtonState.Inactive
                    Else
                        moMouseItem = loMouseItem
                        leButtonState = ButtonState.Inactive
                    End If
                End If
                ' Equivalent to a plain assignment; the comparison has no other effect.
                If moButtonState <> leButtonState Then
                    moButtonState = leButtonState
                End If
                If Not blnUpdating Then Refresh()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when a check state changed. It does nothing for a Nothing or disabled
    ''' item, for an unchanged value or for CheckModeType.Undefined. A CheckBox item takes the value
    ''' as given. An OptionButton item can only be switched on, and switching it on unchecks every
    ''' other checked OptionButton item in the control.
    ''' </summary>
    Friend Function CheckItem(ByVal poItem As MultiButtonItem, ByVal pblnValue As Boolean, Optional ByVal pblnSupressEvents As Boolean = False) As Boolean
        CheckItem = False
        Try
            If Not poItem Is Nothing AndAlso poItem.Checked <> pblnValue Then
                If poItem.Enabled Then
                    If poItem.CheckMode = CheckModeType.CheckBox Then
                        CheckItem = True
                        poItem.Checked = pblnValue
                        ' Exceptions from CheckedChanged handlers are caught and traced below, so
                        ' a failing handler leaves the return value as already set.
                        OnCheckedChanged(poItem)
                    ElseIf poItem.CheckMode = CheckModeType.OptionButton Then
                        If poItem.Checked = False Then
                            CheckItem = True
                            poItem.Checked = True
                            ' The new item's event fires before the others are unchecked, so a
                            ' handler running here still sees the previous option as checked. For
                            ' example, with A checked, checking B raises the event for B and then
                            ' for A.
                            OnCheckedChanged(poItem)
                            For Each loMember As MultiButtonItem In mcolItems
                                If Not loMember Is poItem AndAlso loMember.Checked AndAlso loMember.CheckMode = CheckModeType.OptionButton Then
                                    loMember.Checked = False
                                    OnCheckedChanged(loMember)
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Function

    ''' <summary>
    ''' Stops the spinner before anything else. A click counts only if the button is released over
    ''' the enabled item that was pressed: a CheckBox item toggles, any other item is asked to
    ''' become checked, and ItemClicked is raised after that. Releasing over a different item makes
    ''' it moMouseItem without a click. The base handler runs last, so MouseUp subscribers see the
    ''' updated state.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        Try
            If Me.IsHandleCreated Then
                StopTimer()
                If Me.Enabled Then
                    Dim lblnUpdate As Boolean = False
                    Dim loItem As MultiButtonItem = GetItem(e.X, e.Y)
                    If Not loItem Is Nothing AndAlso loItem.Enabled Then
                        If Not loItem Is Nothing AndAlso loItem Is moMouseItem Then
                            If loItem.CheckMode = CheckModeType.CheckBox Then
                                lblnUpdate = CheckItem(loItem, Not loItem.Checked)
                            Else
                                lblnUpdate = CheckItem(loItem, True)
                            End If
                            OnItemClicked(loItem, e.Button)
                        Else
                            moMouseItem = loItem
                        End If
                        Dim lePrevButtonState As ButtonState
                        Dim loPoint As Point = PointToClient(MousePosition)
                        ' Uses the current pointer position rather than e. A point strictly inside
                        ' the control, with 0 counted as outside, gives hover state; any other
                        ' point gives Normal.
                        If loPoint.X < Me.Width And loPoint.Y < Me.Height And loPoint.X > 0 And loPoint.Y > 0 Then
                            lePrevButtonState = ButtonState.Inactive
                        Else
                            lePrevButtonState = ButtonState.Normal
                        End If

                        ' Repaints only when the state changes or a check state changed, so a
                        ' plain click on an item with CheckModeType.Undefined can skip a repaint.
                        If Not lePrevButtonState.Equals(moButtonState) OrElse lblnUpdate Then
                            moButtonState = lePrevButtonState
                            If Not blnUpdating Then Refresh()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        MyBase.OnMouseUp(e)
    End Sub

    ''' <summary>
    ''' Overridable so a derived control can react before or instead of raising ItemClicked;
    ''' OnItemTicked and OnCheckedChanged follow the same pattern.
    ''' </summary>
    Public Overridable Sub OnItemClicked(ByVal poItem As MultiButtonItem, ByVal peMouseButtons As MouseButtons)
        RaiseEvent ItemClicked(poItem, peMouseButtons)
    End Sub

    Public Overridable Sub OnItemTicked(ByVal poItem As MultiButtonItem, ByVal peScrollSpeedRange As ScrollSpeedRangeType)
        RaiseEvent ItemTicked(poItem, peScrollSpeedRange)
    End Sub

    Public Overridable Sub OnCheckedChanged(ByVal poItem As MultiButtonItem)
        RaiseEvent CheckedChanged(poItem)
    End Sub

#Region "Spinner"
    ''' <summary>
    ''' Resets the count, interval and speed only when the spinner is not already running, so
    ''' repeated calls from OnMouseMove do not restart the acceleration.
    ''' </summary>
    Private Sub StartTimer()
        If mblnTimerStarted = False Then
            mblnTimerStarted = True
            miTicks = 0
            mtmrTicker.Interval = 100
            meScrollSpeedRange = ScrollSpeedRangeType.Normal
            mtmrTicker.Start()
        End If
    End Sub

    Private Sub StopTimer()
        mtmrTicker.Stop()
        mblnTimerStarted = False
    End Sub


    ''' <summary>
    ''' The timer is stopped while handling a tick and restarted only if the pointer is still over
    ''' the pressed item; otherwise the spinner pauses until a move with the left button held calls
    ''' StartTimer, which resets the count. At 100 ms, ticks 1 to 6 are silent, tick 7 (about 700
    ''' ms) raises the first Normal ItemTicked, and from tick 19 the interval drops to 40 ms and the
    ''' range becomes Fast.
    ''' </summary>
    Private Sub tmrTicker_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mtmrTicker.Tick
        Try
            If mbIsDisposed = False Then
                StopTimer()
                Dim loPoint As Point = PointToClient(MousePosition)
                Dim loItem As MultiButtonItem = GetItem(loPoint.X, loPoint.Y)
                If Not loItem Is Nothing AndAlso loItem Is moMouseItem Then
                    miTicks += 1
                    If miTicks > 6 Then
                        If miTicks > 18 Then
                            mtmrTicker.Interval = 40
                            meScrollSpeedRange = ScrollSpeedRangeType.Fast
                        End If
                        OnItemTicked(loItem, meScrollSpeedRange)
                    End If
                    ' Restarted directly rather than through StartTimer, so miTicks and the
                    ' current interval carry over between ticks.
                    mtmrTicker.Start()
                    mblnTimerStarted = True
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
#End Region

#Region "IEnumerable Implementation"

    ''' <summary>
    ''' Enumerates the items in insertion order, which is also paint order; adding or clearing items
    ''' during a For Each over the control makes the List enumerator throw.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of MultiButtonItem) Implements System.Collections.Generic.IEnumerable(Of MultiButtonItem).GetEnumerator
        Return mcolItems.GetEnumerator
    End Function

    Public Function GetEnumerator2() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mcolItems.GetEnumerator
    End Function

#End Region

End Class
